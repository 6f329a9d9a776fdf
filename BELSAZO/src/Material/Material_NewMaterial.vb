' Provides a material base class that adds bump and displacement maps to the shared map collection
' and routes rendering. Ray-traced sampling goes to the render engine, while scanline shading uses
' hooks that subclasses such as Diffuse fill in. Get_SurfaceBRDF caches the BSDF built from the
' overridable GetBxDF in the render session, so all lights on a hit share it. Schema registration,
' writer tags and forwarding of displacement changes complete the class. FresnelPresetsType is a
' preset type with a single "No Fresnel" option.
Namespace Material

#Region "NewMaterial"

    <ComponentModel.Browsable(False)>
    Partial Public Class NewMaterial : Inherits BaseMaterial

#Region "Variables"
        ''' <summary>
        ''' Stored in the map collection as "Bump" under the "su" namespace; intensity 1 by default,
        ''' and scanline shading applies it only when its input is linked.
        ''' </summary>
        Protected m_BumpMap As Map.Bump
        ''' <summary>
        ''' Declared WithEvents so that m_DisplacementMap_onMapChanged receives its value and link
        ''' events.
        ''' </summary>
        Protected WithEvents m_DisplacementMap As Map.Displacement
#End Region

#Region "Constructors"
#End Region

#Region "Function"
        ''' <summary>
        ''' Calls this class's Private Initialize; a subclass constructor runs its own Initialize
        ''' afterwards.
        ''' </summary>
        Public Sub New()
            Me.Initialize()
        End Sub

        ''' <summary>
        ''' Creates the bump and displacement maps, first removing and disposing any earlier ones so
        ''' that a call from Clear doesn't leave duplicate keys.
        ''' </summary>
        Private Sub Initialize()
            Try

                If Not (Me.m_BumpMap Is Nothing) Then
                    Me.m_colMap.Remove("Bump")
                    Me.m_BumpMap.Dispose()
                    Me.m_BumpMap = Nothing
                End If

                ' The "su" prefix matches the prefix of the NewMaterial schemas in SetSchemas.
                Me.m_BumpMap = DirectCast(Me.m_colMap.Add(New Map.Bump, New XML.NameSpace("su", "BELSAZO.Material.NewMaterial"), "Bump", Nothing), Map.Bump)
                Me.m_BumpMap.Intensity = 1.0F

                If Not (Me.m_DisplacementMap Is Nothing) Then
                    Me.m_colMap.Remove("Displacement")
                    Me.m_DisplacementMap.Dispose()
                    Me.m_DisplacementMap = Nothing
                End If

                Me.m_DisplacementMap = DirectCast(Me.m_colMap.Add(New Map.Displacement, New XML.NameSpace("su", "BELSAZO.Material.NewMaterial"), "Displacement", Nothing), Map.Displacement)
                ' Displacement starts with no effect: both intensity and node value are zero.
                Me.m_DisplacementMap.Intensity = 0.0F
                Me.m_DisplacementMap.NodeValue = 0

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Resets the base first, then rebuilds this class's maps; subclass Clear overrides call
        ''' this before their own Initialize.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Disposes the maps only on an explicit dispose, drops the references either way, then
        ''' forwards to the base.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    If Not (Me.m_BumpMap Is Nothing) Then : Me.m_BumpMap.Dispose() : End If
                    If Not (Me.m_DisplacementMap Is Nothing) Then : Me.m_DisplacementMap.Dispose() : End If
                End If

                Me.m_BumpMap = Nothing
                Me.m_DisplacementMap = Nothing
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
#End Region

#Region "Properties"

        <ComponentModel.Category("Maps")>
        Public ReadOnly Property BumpMap() As BELSAZO.Map.Bump
            Get
                Return Me.m_BumpMap
            End Get
        End Property

        <ComponentModel.Category("Maps")>
        Public ReadOnly Property DisplacementMap As BELSAZO.Map.Displacement
            Get
                Return Me.m_DisplacementMap
            End Get
        End Property
#End Region

        ''' <summary>
        ''' The empty body leaves DColor and SColor as passed; Diffuse overrides it.
        ''' </summary>
        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession,
                                          ByRef arLights() As Instance.Light,
                                          ByRef DColor As Color.ColorF,
                                          ByRef SColor As Color.ColorF)
        End Sub

        ''' <summary>
        ''' The empty body returns the default value of ColorF; Diffuse overrides it.
        ''' </summary>
        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession,
                                                      ByRef arLights() As Instance.Light) As Color.ColorF
        End Function

        ''' <summary>
        ''' Diffuse doesn't override this one, so it inherits this empty body and its default return
        ''' value.
        ''' </summary>
        Public Overrides Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession,
                                                                 ByVal ZValue As Single,
                                                                 ByRef BackGround As Color.ColorF,
                                                                 ByRef arLights() As Instance.Light) As Color.ColorF
        End Function
        ''' <summary>
        ''' Builds the BSDF lazily from GetBxDF once per hit and stores it in the session; D
        ''' receives its BRDF value. Callers that reset BxDF beforehand get a fresh distribution for
        ''' each new point.
        ''' </summary>
        Public Sub Get_SurfaceBRDF(ByRef r_RenderSession As RenderSession, ByRef D As Color.ColorF)
            If r_RenderSession.BxDF.IsEmpty Then
                r_RenderSession.BxDF = New BRDF.BSDF(Me.GetBxDF(r_RenderSession))
            End If

            D = r_RenderSession.BxDF.BRDF
        End Sub

        ''' <summary>
        ''' Subclasses override this to supply their distribution; the base returns Nothing.
        ''' </summary>
        Friend Overridable Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
            Return Nothing
        End Function

        ''' <summary>
        ''' Lets each light compute its shadow state for the current hit, but only when the viewport
        ''' has shadows enabled.
        ''' </summary>
        Public Sub Get_ShadowScanLine(ByRef r_RenderSession As RenderSession,
                                      ByRef arLights() As Instance.Light)
            If r_RenderSession.Viewport.Shadow Then
                For i = 0 To arLights.Length - 1
                    arLights(i).Get_ShadowScanLine(r_RenderSession)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Ray-traced path: the scene's render engine does the sampling and receives this material
        ''' so it can call back into it.
        ''' </summary>
        Public Overrides Function Get_SurfaceRender(ByVal PreviousRay As Ray, ByVal v_RTParameters As Scene.RT_Parameters,
                                                    ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.RTColor
            Return v_RTParameters.RenderEngine.GetSampleColor(PreviousRay, v_RTParameters, r_RenderSession, arLights, Me)
        End Function

        ''' <summary>
        ''' Forwards literals for the extra outputs; since they are passed by reference as
        ''' temporaries, whatever the override writes to them is discarded.
        ''' </summary>
        Public Sub UseEnergyPreserving(r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF)
            Me.UseEnergyPreserving(r_RenderSession, D, S, T, 0, 0, 0, 0, 0, Color.ColorF.Zero)
        End Sub

        ''' <summary>
        ''' Overridable hook that splits energy into diffuse, specular and transmission terms; the
        ''' empty base leaves every output untouched.
        ''' </summary>
        Public Overridable Sub UseEnergyPreserving(r_RenderSession As RenderSession,
                                                   ByRef D As Single,
                                                   ByRef S As Single,
                                                   ByRef T As Color.ColorF,
                                                   ByRef kD As Single,
                                                   ByRef kS As Single,
                                                   ByRef kT As Single,
                                                   ByRef mD As Single,
                                                   ByRef mS As Single,
                                                   ByRef mT As Color.ColorF)
        End Sub

        ''' <summary>
        ''' Registers NewMaterial schema versions 1.1 and 1.0, newest first, with the "su" prefix.
        ''' Only 1.1 depends on BaseMaterial 2.1.
        ''' </summary>
        Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim cLib As XML.SchemaType

            cLib = New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "su")
            cLib.InnerSchemas = New List(Of XML.SchemaType)
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1, "mat"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(cLib)

            cLib = New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "su")
            cLib.InnerSchemas = New List(Of XML.SchemaType)
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "mat"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(cLib)

        End Sub

#Region "Writer"
        ''' <summary>
        ''' Ignores its arguments and always writes the main element as "node" in the "bn" prefix
        ''' with the BaseNode type name as namespace, typed via "mt:material".
        ''' </summary>
        Protected Overrides Sub SetWriterMainTag(v_MainElementTag As String, v_MainElementPrefix As String, v_MainElementNS As String, v_XSITypeValue As String, v_XSITypePrefix As String, v_MainElementWriteClass As Boolean)
            MyBase.SetWriterMainTag("node", "bn", GetType(BELSAZO.Node.BaseNode).ToString, "mt:material", "mt", True)
        End Sub

        Protected Overrides Sub SetWriterConnectionsTag(v_ConnectionsTag As Node.BaseNode.ConnectionsTagType)
            ' The connections tag always uses prefix "mt" and the schema name of the highest
            ' registered version.
            MyBase.SetWriterConnectionsTag(New Node.BaseNode.ConnectionsTagType("mt", GetN3DSchemaByVersion(GetMaxVersion()).SchemaName))
        End Sub
#End Region

#Region "Reader"
        Protected Overrides Sub SetReaderMainTag(v_MainElementTag As String)
            MyBase.SetReaderMainTag(v_MainElementTag)
        End Sub
#End Region

        ''' <summary>
        ''' Both value changes and connection-link updates of the displacement map raise the same
        ''' change-map notification.
        ''' </summary>
        Private Sub m_DisplacementMap_onMapChanged() Handles m_DisplacementMap.onMapValueChanged, m_DisplacementMap.onConnectionLinkUpdated
            RaiseEvent_onChangeMap(m_DisplacementMap)
        End Sub

    End Class

#End Region

#Region "FresnelPresetsType"
    ''' <summary>
    ''' A preset type offering a single option; every instance displays as "No Fresnel".
    ''' </summary>
    Public Class FresnelPresetsType : Implements Properties.Presets.iPresets
#Region "Variables"
        Public Event onChange()
#End Region


        ''' <summary>
        ''' Ignores the argument and always returns a new instance.
        ''' </summary>
        Public Overridable Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
            Return New FresnelPresetsType
        End Function

        Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
            Return "No Fresnel"
        End Function

        ''' <summary>
        ''' Returns False whenever either side is Nothing, even when both are. Otherwise it uses
        ''' Equals, which this class doesn't override, so two separate instances are never equal.
        ''' </summary>
        Public Shared Operator =(ByVal A As FresnelPresetsType, ByVal B As FresnelPresetsType) As Boolean
            If A Is Nothing Or B Is Nothing Then
                Return False
            Else
                Return A.Equals(B)
            End If
        End Operator

        ''' <summary>
        ''' The exact negation of = above, including returning True when both sides are Nothing.
        ''' </summary>
        Public Shared Operator <>(ByVal A As FresnelPresetsType, ByVal B As FresnelPresetsType) As Boolean
            If A Is Nothing Or B Is Nothing Then
                Return True
            Else
                Return Not A.Equals(B)
            End If
        End Operator

        ''' <summary>
        ''' Lets derived classes raise onChange.
        ''' </summary>
        Protected Sub Fire_onChanged()
            RaiseEvent onChange()
        End Sub
    End Class

#End Region

#Region "Enumerated"
#End Region

#Region "Structures"
#End Region

End Namespace
