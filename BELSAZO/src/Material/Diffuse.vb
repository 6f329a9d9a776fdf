' Defines a diffuse-only surface material on top of NewMaterial. Initialize sets a default colour
' and adds a hidden "Roughness" map, and Clear and Dispose keep that map in step with the shared
' map collection. During scanline shading, Get_SurfaceScanLine fixes the normal and applies bump,
' then samples the colour map. It gathers light through Get_ShadowScanLine, Get_SurfaceLights and
' the environment map, and scales the sum by UseEnergyPreserving. GetBxDF supplies the per-hit
' diffuse distribution that the inherited Get_SurfaceBRDF caches in the render session, and
' SetSchemas registers the XML schema versions this material can be read from.
Namespace Material

#Region "Material Diffuse"

    ''' <summary>
    ''' Visible in property grids, while NewMaterial itself is hidden; it inherits the bump and
    ''' displacement maps and the shading hooks it overrides here.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    Public Class Diffuse : Inherits NewMaterial

#Region "Variables"
        ''' <summary>
        ''' Registered in the shared map collection under the key "Roughness" with the "df"
        ''' namespace. Kept at intensity 0 and never saved; the shading code in this class doesn't
        ''' read it.
        ''' </summary>
        Dim m_RoughnessMap As Map.Single
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Initialize is Private, so this call binds to the Diffuse version, which runs after
        ''' NewMaterial's constructor has already added bump and displacement.
        ''' </summary>
        Public Sub New()
            Me.Initialize()
        End Sub
#End Region

#Region "Function"

        ''' <summary>
        ''' Sets the default colour and (re)creates the roughness map; any exception is rewrapped in
        ''' the project's Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' Default surface colour, used when nothing is linked into the colour map's input.
                Me.m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(150, 175, 200)))

                ' Only true when called again from Clear; removing the old entry first keeps the
                ' collection from holding two "Roughness" keys and releases the old map.
                If Not (Me.m_RoughnessMap Is Nothing) Then
                    Me.m_colMap.Remove("Roughness")
                    Me.m_RoughnessMap.Dispose()
                    Me.m_RoughnessMap = Nothing
                End If

                ' The "df" prefix matches the prefix given to every Diffuse schema in SetSchemas.
                m_RoughnessMap = DirectCast(m_colMap.Add(New Map.Single, New XML.NameSpace("df", "BELSAZO.Material.Diffuse"), "Roughness", Nothing), Map.Single)
                m_RoughnessMap.Name = "Roughness"
                m_RoughnessMap.Intensity = 0.0F
                ' Excluded from saving, so a file never carries this map and reloading always
                ' recreates it here.
                m_RoughnessMap.CanSave = False

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Order matters: the base Clear resets the inherited state and NewMaterial's own maps
        ''' first, then this class's defaults and roughness map are put back on top.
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
        ''' Releases the roughness map only on an explicit dispose; the reference is dropped in both
        ''' cases. A repeat call skips this block but still forwards to the base.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    If Not (Me.m_RoughnessMap Is Nothing) Then : Me.m_RoughnessMap.Dispose() : End If
                End If

                Me.m_RoughnessMap = Nothing
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Exposes the inherited opacity map in code while hiding it from the property grid.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property OpacityMap As BELSAZO.Map.Color
            Get
                Return Me.m_OpacityMap
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Sums the diffuse light over all lights and returns it in DColor; SColor is reset to zero
        ''' and left there. For each light whose surface contribution passes CheckPositiveNoZero,
        ''' the cached BRDF is multiplied by that light colour and added. Example: lights (1,1,1)
        ''' and (0.5,0,0) with BRDF (0.3,0.3,0.3) give DColor (0.45,0.3,0.3).
        ''' </summary>
        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession,
                                          ByRef arLights() As Instance.Light,
                                          ByRef DColor As Color.ColorF,
                                          ByRef SColor As Color.ColorF)

            Dim tmpCol_Bdrf As Color.ColorF
            Dim Col_LSurface As Color.ColorF
            Dim Col_LCamera As Color.ColorF = Color.ColorF.Zero

            tmpCol_Bdrf = Color.ColorF.Zero

            DColor = Color.ColorF.Zero
            SColor = Color.ColorF.Zero

            If Not arLights Is Nothing Then
                For i As Integer = 0 To arLights.Length - 1
                    Col_LSurface = arLights(i).Get_SurfaceLight(r_RenderSession)

                    ' Lights that contribute nothing are skipped, which also avoids building the
                    ' BSDF when no light reaches the point.
                    If Col_LSurface.CheckPositiveNoZero() Then
                        ' The first call on a hit builds the BSDF from GetBxDF, and later lights
                        ' reuse it, so the BRDF value is the same for every light here.
                        Get_SurfaceBRDF(r_RenderSession, tmpCol_Bdrf)
                        tmpCol_Bdrf = tmpCol_Bdrf * Col_LSurface

                        DColor = DColor + tmpCol_Bdrf

                    End If

                Next i
            End If

        End Sub

        ''' <summary>
        ''' Computes the final scanline colour for one hit: (direct diffuse light + prefiltered
        ''' environment) × energy factor × colour-map sample.
        ''' </summary>
        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession,
                                                      ByRef arLights() As Instance.Light) As Color.ColorF

            Dim DColor As Color.ColorF = Color.ColorF.Zero
            Dim SColor As Color.ColorF = Color.ColorF.Zero
            Dim Col_TextureMap As Color.ColorF

            Dim tmpD, tmpS As Single
            Dim tmpT As Color.ColorF

            Dim Col_LSphere As Color.ColorF

            ' Clears the per-hit BSDF so that Get_SurfaceBRDF builds a fresh one for this point
            ' instead of reusing the previous surface's.
            r_RenderSession.BxDF = Nothing

            r_RenderSession.N.Normalize()
            ' Keeps the unperturbed normal before bump is added.
            r_RenderSession.NOld = r_RenderSession.N

            ' Bump only applies when it has weight and something is linked into its input.
            If Me.m_BumpMap.Intensity > 0 AndAlso Not Me.m_BumpMap.InConnectionLinked Is Nothing Then
                ' scan del Bump Map
                Dim Point = Me.m_BumpMap.Get_Value(r_RenderSession)

                ' Adds the bump map's offset to the normal and renormalizes, so lighting and the
                ' environment lookup below use the bumped direction.
                r_RenderSession.N += Point
                r_RenderSession.N.Normalize()
            End If

            Col_TextureMap = Me.m_ColorMap.Get_Value(r_RenderSession)

            If arLights.Length > 0 Then

                ' Shadows are resolved per light before the light sum, which is the order this
                ' method always uses.
                Get_ShadowScanLine(r_RenderSession, arLights)
                Get_SurfaceLights(r_RenderSession, arLights, DColor, SColor)
            Else
                DColor = Color.ColorF.Zero
                SColor = Color.ColorF.Zero

            End If

            Col_LSphere = Color.ColorF.Zero
            ' The environment term is added only when the scene's environment map has a linked
            ' input. The lookup direction is the negated normal transformed by the camera.
            If Not r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                Dim EmisVec = -r_RenderSession.N
                EmisVec = r_RenderSession.Viewport.Camera.Get_OriginNormalCamera(EmisVec)
                Col_LSphere = r_RenderSession.Scene.EnvMap.Get_HDRValue_Prefilter(EmisVec)
            End If

            ' Environment light is added to direct light before the energy factor and texture
            ' scale both of them.
            DColor += Col_LSphere

            tmpT = Color.ColorF.Null
            ' Uses the short overload, which forwards to the override below; that override sets
            ' tmpD to 1, so the next line leaves DColor unchanged.
            UseEnergyPreserving(r_RenderSession, tmpD, tmpS, tmpT)

            DColor *= tmpD

            ' Example: light 0.4 + environment 0.1 gives 0.5 grey; with tmpD 1 and texture
            ' (0.6,0.7,0.8), the result is (0.3,0.35,0.4).
            DColor *= Col_TextureMap
            Return DColor

        End Function

        ''' <summary>
        ''' A diffuse material keeps the full energy in the diffuse lobe: only D and kD are set to
        ''' 1. S, T and the other outputs are left as the caller passed them.
        ''' </summary>
        Public Overrides Sub UseEnergyPreserving(r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As Color.ColorF)
            D = 1.0F
            kD = D
        End Sub

        ''' <summary>
        ''' Evaluates the colour map at the current hit and wraps it in a diffuse distribution;
        ''' Get_SurfaceBRDF stores the result in the render session.
        ''' </summary>
        Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BELSAZO.BRDF.BxDF_Type
            Dim tmpColorMap As Color.ColorF = Color.ColorF.FromColorMapFun(Me.m_ColorMap, r_RenderSession)
            Return New BRDF.Diffuse(r_RenderSession, tmpColorMap)
        End Function

        ''' <summary>
        ''' Registers three schema versions, newest first: 1.2, 1.1 and 1.0. Each one lists the
        ''' inner schemas it depends on. Only 1.2 refers to BaseMaterial 2.1 and NewMaterial 1.1;
        ''' the older two refer to 2.0 and 1.0.
        ''' </summary>
        Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim cLib As XML.SchemaType

            cLib = New XML.SchemaType("BELSAZO.Material.Diffuse", "Schemas/BELSAZO.Material.Diffuse.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2, "df")
            cLib.InnerSchemas = New List(Of XML.SchemaType)
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1, "mat"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "su"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(cLib)

            ' Version 1.1 has the same inner list as 1.2 except for the older BaseMaterial and
            ' NewMaterial schema versions.
            cLib = New XML.SchemaType("BELSAZO.Material.Diffuse", "Schemas/BELSAZO.Material.Diffuse.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "df")
            cLib.InnerSchemas = New List(Of XML.SchemaType)
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "mat"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "su"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(cLib)

            ' Version 1.0 uses the same inner schemas as 1.1, so files of either version resolve
            ' the same dependencies.
            cLib = New XML.SchemaType("BELSAZO.Material.Diffuse", "Schemas/BELSAZO.Material.Diffuse.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "df")
            cLib.InnerSchemas = New List(Of XML.SchemaType)
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "mat"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "su"))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            cLib.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(cLib)

        End Sub

#Region "Writer"
#End Region

#Region "Reader"
#End Region

    End Class

#End Region

End Namespace
