' Implements a surface material that holds a fixed set of maps (bump, diffuse, specular, light,
' index of refraction, ambient, reflect, specular color and displacement) and three input
' connections through which diffuse, specular and transmission BRDF nodes are linked. Initialize
' runs from both the constructor and Clear. It disposes and recreates every map with its default
' values and rebuilds the connections, and the onLinked handlers then keep the BRDF fields in step
' with whatever node each connection is linked to. At render time the scanline methods normalize
' and bump the normal, gather shadows and per-light BRDF terms, and add ambient and reflection.
' They then weight everything with the energy-preserving coefficients and add the light map on
' top. The energy-preserving mode is undoable and is written to and read from XML as an attribute,
' next to a list of schema versions used when loading older files.
Namespace Material
''' <summary>
''' Represents a surface material type which often contains maps and BRDFs
''' </summary>
<System.ComponentModel.Browsable(False)> _
Public Class Surface
    Inherits BaseMaterial
    Implements Undo.IUndo(Of UndoAction)
    Implements ILightMaterial

#Region "   Datas "

    ''' <summary>
    ''' Represents the energy preserving state
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum EnergyPreservingEnum
        ''' <summary>
        ''' No energy preserving
        ''' </summary>
        None
        ''' <summary>
        ''' Conductor material (more black as specular then diffuse)
        ''' </summary>
        Conductor
        ''' <summary>
        ''' Not conductor material
        ''' </summary>
        Dielectric
    End Enum

    ''' <summary>
    ''' Represent the possible action maded on the object used for undo/redo operations
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum UndoAction As Integer
        ''' <summary>
        ''' Change the name of the material
        ''' </summary>
        name
        ''' <summary>
        ''' Change the energy preserving state of the surface
        ''' </summary>
        ''' <remarks></remarks>
        energypreserve
    End Enum

    ' Indicates the bump map
    Protected m_BumpMap As Map.Bump

    ' Indicates the diffuse ==> color of the surface depend on the angle of incidence
    Protected m_DiffuseMap As Map.Single
    ' Indicates the specular brightness on the surface
    Protected m_SpecularMap As Map.Single
    ' Indicates the light map
    Protected m_LightMap As Map.Light
    ' Indicates the refraction ==> Index of Refraction
    Protected m_IORMap As Map.Single
    ''' <summary>
    ''' Ambient color map, created with a zero color; the scanline methods sample it with the view
    ''' direction temporarily set to the reversed normal.
    ''' </summary>
    Protected m_AmbientMap As Map.Color
    ''' <summary>
    ''' Reflect color map, created with a zero color. When the scene environment map is linked, only
    ''' its Intensity is used, as a multiplier on the environment sample; otherwise its value is
    ''' sampled along the reflected view direction.
    ''' </summary>
    Protected m_ReflectMap As Map.Color
    ''' <summary>
    ''' Specular color map, created with ColorF.One, which multiplies the whole specular sum in the
    ''' scanline methods.
    ''' </summary>
    Protected m_SpecularColorMap As Map.Color
    ''' <summary>
    ''' Declared WithEvents so that m_DisplacementMap_onMapChanged forwards its value and link
    ''' changes; each new instance assigned in Initialize is wired to the handler automatically.
    ''' </summary>
    Protected WithEvents m_DisplacementMap As Map.Displacement

    ' Contains BRDFD variable when the CONNECTION are updated
    Protected m_BRDFD As BRDF.BaseBRDFD
    ' Contains BRDFS variable when the CONNECTIONS are updated
    Protected m_BRDFS As BRDF.BaseBRDFS
    ' Contains BTDF variable when the CONNECTIONS are updated
    Protected m_BTDF As BRDF.BaseBTDF
    ' BRDFD CONNECTION to the material
    Private WithEvents m_ConnBRDFD As Node.Connection.BaseBRDFD
    ' BRDFS CONNECTION to the material
    Private WithEvents m_ConnBRDFS As Node.Connection.BaseBRDFS
    ' BTDF CONNECTION to the material
    Private WithEvents m_ConnBTDF As Node.Connection.BaseBTDF

    ' Indicates the energy preserving state
    Protected m_EnergyPreserving As EnergyPreservingEnum

    ' Indicates the color space of the image of a AREA LIGHT
    Private m_imageColorSpace As RGBColorSpace
    ' Indicates the scale of the color space of the image of a AREA LIGHT
    Private m_ScaleColorSpace As Single

    ' Indicates the color space of the image of a AREA LIGHT
    Friend ReadOnly Property imageColorSpace As RGBColorSpace Implements ILightMaterial.imageColorSpace
        Get
            ' Stays at its default until isAreaLight is read while the light map intensity is
            ' positive; that getter fills it from the image metadata the first time.
            Return m_imageColorSpace
        End Get
    End Property
    ' Indicates the scale of the color space of the image of a AREA LIGHT
    Friend ReadOnly Property ScaleColorSpace As Single Implements ILightMaterial.ScaleColorSpace
        Get
            ' Set to 1 together with imageColorSpace inside isAreaLight; before that it holds the
            ' Single default of 0.
            Return m_ScaleColorSpace
        End Get
    End Property

#End Region

#Region "   Constructor "

    ''' <summary>
    ''' Create a new instance of the surface
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' All maps and in-connections are built here, so after a successful construction every map
        ' property returns an instance.
        Initialize()
    End Sub

    ''' <summary>
    ''' Create the new instance of the required maps
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Initialize()
        ' On the first call from the constructor every map field is Nothing, so the removal
        ' branches only run when Clear re-initializes an existing surface. Any failure is rethrown
        ' wrapped in Exception.Exception.
        Try

            ' Initialize the energy preserving
            m_EnergyPreserving = EnergyPreservingEnum.None

            ' BumpMap
            If (Not m_BumpMap Is Nothing) Then
                ' The old map leaves the collection under the same key that the replacement is
                ' added under just below, and is then disposed, so the collection does not keep a
                ' reference to the disposed map.
                m_colMap.Remove("Bump")
                m_BumpMap.Dispose()
                m_BumpMap = Nothing
            End If

            ' Creates the bump map
            m_BumpMap = CType(m_colMap.Add(New Map.Bump(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Bump", Nothing), Map.Bump)
            ' Bump starts at full intensity, but the scanline methods only perturb the normal when
            ' the bump map also has a linked input connection.
            m_BumpMap.Intensity = 1.0!

            ' SpecularMap
            If (Not m_SpecularMap Is Nothing) Then
                m_colMap.Remove("Specular")
                m_SpecularMap.Dispose()
                m_SpecularMap = Nothing
            End If
            ' Creates the Specular Map
            m_SpecularMap = CType(m_colMap.Add(New Map.Single(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Specular", Nothing), Map.Single)
            ' The Single maps get their Name set through the BaseMap cast; the Bump, Light, Color
            ' and Displacement maps here keep whatever name their constructors give.
            CType(m_SpecularMap, Map.BaseMap).Name = "Specular"
            m_SpecularMap.Intensity = 1.0!

            ' DiffuseMap
            If (Not m_DiffuseMap Is Nothing) Then
                m_colMap.Remove("Diffuse")
                m_DiffuseMap.Dispose()
                m_DiffuseMap = Nothing
            End If
            ' Creates the Diffuse Map
            m_DiffuseMap = CType(m_colMap.Add(New Map.Single(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Diffuse", Nothing), Map.Single)
            CType(m_DiffuseMap, Map.BaseMap).Name = "Diffuse"
            ' Diffuse and specular intensities of 1 become kD and kS in UseEnergyPreserving; with
            ' an opacity intensity of 1 (kT = 0) they sum to 2, so Conductor mode halves both.
            m_DiffuseMap.Intensity = 1.0!

            ' LightMap
            If (Not m_LightMap Is Nothing) Then
                m_colMap.Remove("Light")
                m_LightMap.Dispose()
                m_LightMap = Nothing
            End If
            ' Creates the Light Map
            m_LightMap = CType(m_colMap.Add(New Map.Light(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Light", Nothing), Map.Light)
            ' Light map intensity 0 keeps isAreaLight False until a positive intensity is set; the
            ' light map value is the last term both scanline methods add.
            m_LightMap.Intensity = 0.0!

            ' IORMap
            If (Not m_IORMap Is Nothing) Then
                m_colMap.Remove("IOR")
                m_IORMap.Dispose()
                m_IORMap = Nothing
            End If
            ' Creates the IOR Map
            m_IORMap = CType(m_colMap.Add(New Map.Single(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "IOR", Nothing), Map.Single)
            CType(m_IORMap, Map.BaseMap).Name = "IOR"
            m_IORMap.Intensity = 1.0!
            ' The IOR map value is the second index handed to Ray.Refraction in
            ' Get_SurfaceScanLineTransparent; 1.55 is its starting node value.
            m_IORMap.NodeValue = 1.55!

            ' AmbientMap
            If (Not m_AmbientMap Is Nothing) Then
                m_colMap.Remove("Ambient")
                m_AmbientMap.Dispose()
                m_AmbientMap = Nothing
            End If
            ' Creates the Ambient Map
            m_AmbientMap = CType(m_colMap.Add(New Map.Color(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Ambient", Nothing), Map.Color)
            m_AmbientMap.Intensity = 1.0!
            ' Ambient starts as a zero color and is later added to the diffuse light sum.
            m_AmbientMap.NodeValue = Color.ColorF.Zero

            ' ReflectMap
            If (Not m_ReflectMap Is Nothing) Then
                m_colMap.Remove("Reflect")
                m_ReflectMap.Dispose()
                m_ReflectMap = Nothing
            End If
            ' Creates the Reflect Map
            m_ReflectMap = CType(m_colMap.Add(New Map.Color(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Reflect", Nothing), Map.Color)
            m_ReflectMap.Intensity = 1.0!
            m_ReflectMap.NodeValue = Color.ColorF.Zero

            ' SpecularColorMap
            If (Not m_SpecularColorMap Is Nothing) Then
                m_colMap.Remove("SpecularColor")
                m_SpecularColorMap.Dispose()
                m_SpecularColorMap = Nothing
            End If
            ' Creates the SpecularColor Map
            m_SpecularColorMap = CType(m_colMap.Add(New Map.Color(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "SpecularColor", Nothing), Map.Color)
            m_SpecularColorMap.Intensity = 1.0!
            ' Specular color starts at ColorF.One, the factor that multiplies the combined light
            ' and reflection specular sum.
            m_SpecularColorMap.NodeValue = Color.ColorF.One

            ' DisplacementMap
            If (Not m_DisplacementMap Is Nothing) Then
                m_colMap.Remove("Displacement")
                m_DisplacementMap.Dispose()
                m_DisplacementMap = Nothing
            End If
            ' Creates the Displacement Map
            m_DisplacementMap = CType(m_colMap.Add(New Map.Displacement(), New XML.NameSpace("su", "BELSAZO.Material.Surface"), "Displacement", Nothing), Map.Displacement)
            m_DisplacementMap.Intensity = 0.0!
            m_DisplacementMap.NodeValue = 0.0!

            ' Creates the BRDFD CONNECTION
            m_colInConnection.Remove("BRDFD")
            ' Each Initialize rebuilds the three in-connections: the old entry is removed by key,
            ' then a new connection owned by this material is created and added under the same
            ' key. Because the fields are WithEvents, assigning the new connection moves the
            ' onLinked handlers onto it.
            m_ConnBRDFD = New Node.Connection.BaseBRDFD(Me)
            m_colInConnection.Add(m_ConnBRDFD, "BRDFD", False)

            ' Creates the BRDFS CONNECTION
            m_colInConnection.Remove("BRDFS")
            m_ConnBRDFS = New Node.Connection.BaseBRDFS(Me)
            m_colInConnection.Add(m_ConnBRDFS, "BRDFS", False)

            ' Creates the BTDF CONNECTION
            m_colInConnection.Remove("BTDF")
            m_ConnBTDF = New Node.Connection.BaseBTDF(Me)
            m_colInConnection.Add(m_ConnBTDF, "BTDF", False)

            ' Clears the BRDF InConnections
            m_BRDFD?.Clear()
            m_BRDFS?.Clear()
            m_BTDF?.Clear()

        Catch Ex As System.Exception
            Throw New Exception.Exception(Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear all variables contained in the instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Clear()
        ' The base state is cleared first. Initialize then disposes and recreates every map with
        ' its defaults, rebuilds the in-connections, resets the energy-preserving mode to None and
        ' clears any linked BRDF nodes.
        Try
            MyBase.Clear()
            Initialize()
        Catch Ex As System.Exception
            Throw New Exception.Exception(Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispose the instance
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The m_Disposed guard means owned objects go through disposal once; repeated calls skip
        ' straight to the base Dispose and set the flag again. Members are disposed only when
        ' disposing is True, but the references are dropped in both cases. The linked BRDF nodes
        ' are disposed along with the maps, so disposing a surface also disposes the BRDF nodes it
        ' currently links.
        If Not m_Disposed Then
            If disposing Then
                ' Dispose only used variables
                m_BRDFS?.Dispose()
                m_BTDF?.Dispose()
                m_BRDFD?.Dispose()

                m_BumpMap?.Dispose()

                m_SpecularMap?.Dispose()
                m_DiffuseMap?.Dispose()
                m_LightMap?.Dispose()
                m_IORMap?.Dispose()
                m_AmbientMap?.Dispose()
                m_ReflectMap?.Dispose()
                m_SpecularColorMap?.Dispose()
                m_DisplacementMap?.Dispose()
            End If

            ' Set to nothing the variables
            m_BRDFS = Nothing
            m_BTDF = Nothing
            m_BRDFD = Nothing
            m_BumpMap = Nothing
            m_SpecularMap = Nothing
            m_DiffuseMap = Nothing
            m_LightMap = Nothing
            m_IORMap = Nothing
            m_AmbientMap = Nothing
            m_ReflectMap = Nothing
            m_SpecularColorMap = Nothing
            m_DisplacementMap = Nothing
        End If

        ' The element is now disposed
        MyBase.Dispose(disposing)
        ' The flag is set after the base call, on every call, including repeated ones.
        m_Disposed = True
    End Sub
#End Region

#Region "   Properties "
    ''' <summary>
    ''' Represents the bump map
    ''' </summary>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property BumpMap As Map.Bump
        Get
            Return m_BumpMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the specular map
    ''' </summary>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property SpecularMap As Map.Single
        Get
            Return m_SpecularMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the diffuse map
    ''' </summary>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property DiffuseMap As Map.Single
        Get
            Return m_DiffuseMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the light map
    ''' </summary>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property LightMap As Map.Light Implements ILightMaterial.LightMap
        Get
            ' Also exposed through ILightMaterial; its intensity decides isAreaLight.
            Return m_LightMap
        End Get
    End Property

    ''' <summary>
    ''' Represents the ambient map
    ''' </summary>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property AmbientMap As Map.Color
        Get
            Return m_AmbientMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the reflect map
    ''' </summary>
    <System.ComponentModel.Category("Maps")>
    Public ReadOnly Property ReflectMap() As Map.Color
        Get
            Return m_ReflectMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the specular color map
    ''' </summary>
    <System.ComponentModel.Category("Maps")>
    Public ReadOnly Property SpecularColorMap() As Map.Color
        Get
            Return m_SpecularColorMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the displacement map
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property DisplacementMap As Map.Displacement
        Get
            Return m_DisplacementMap
        End Get
    End Property
    ''' <summary>
    ''' Represents the specular BRDF
    ''' </summary>
    <System.ComponentModel.Category("Material")>
    Public Property BRDFS() As BRDF.BaseBRDFS
        Get
            ' Returns the node last stored by m_ConnBRDFS_onLinked; the setter below never writes
            ' m_BRDFS directly.
            Return m_BRDFS
        End Get
        Set(ByVal value As BRDF.BaseBRDFS)
            ' Nothing unlinks the in-connection. Otherwise the connection is linked to the value's
            ' out-connection keyed "BRDFS", and DirectCast throws if that entry is another type.
            ' The field follows only when the connection's onLinked event reaches the handler.
            If (value Is Nothing) Then
                Me.m_ConnBRDFS.LinkedConnection = Nothing
            Else
                Me.m_ConnBRDFS.LinkedConnection = DirectCast(value.OutConnections.Item("BRDFS"), Node.Connection.BaseBRDFS)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Represents the transparency BTDF
    ''' </summary>
    <System.ComponentModel.Category("Material")>
    Public Property BTDF() As BRDF.BaseBTDF
        Get
            Return m_BTDF
        End Get
        Set(ByVal value As BRDF.BaseBTDF)
            ' Same pattern as BRDFS: the link goes to the value's "BTDF" out-connection, and
            ' m_BTDF follows through the onLinked handler.
            If (value Is Nothing) Then
                Me.m_ConnBTDF.LinkedConnection = Nothing
            Else
                Me.m_ConnBTDF.LinkedConnection = DirectCast(value.OutConnections.Item("BTDF"), Node.Connection.BaseBTDF)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Represents the diffuse BRDF
    ''' </summary>
    <System.ComponentModel.Category("Material")>
    Public Property BRDFD() As BRDF.BaseBRDFD
        Get
            Return m_BRDFD
        End Get
        Set(ByVal value As BRDF.BaseBRDFD)
            ' Same pattern for the diffuse BRDF, through the "BRDFD" out-connection and
            ' m_ConnBRDFD_onLinked.
            If (value Is Nothing) Then
                Me.m_ConnBRDFD.LinkedConnection = Nothing
            Else
                Me.m_ConnBRDFD.LinkedConnection = DirectCast(value.OutConnections.Item("BRDFD"), Node.Connection.BaseBRDFD)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Represents the Index Or Refraction
    ''' </summary>
    <System.ComponentModel.Category("Maps")> _
    Public ReadOnly Property IORMap() As Map.Single
        Get
            Return m_IORMap
        End Get
    End Property

    ''' <summary>
    ''' Represents the energy preserved of the surface
    ''' </summary>
    <System.ComponentModel.Category("Material")> _
    Public Property EnergyPreserving As EnergyPreservingEnum
        Get
            Return m_EnergyPreserving
        End Get
        Set(ByVal value As EnergyPreservingEnum)
            ' The action starts before the field changes, so a snapshot taken through PushUndo,
            ' which stores m_EnergyPreserving as a string, holds the previous mode. PushActionEnd
            ' closes it with the handle returned here.
            Dim v_Handle As Integer = PushActionStart(UndoAction.energypreserve)
            m_EnergyPreserving = value
            PushActionEnd(v_Handle)
        End Set
    End Property

#End Region

#Region "   Methods "

    ''' <summary>
    ''' Shades one opaque scanline sample. The normal is normalized and saved before bumping, and
    ''' the color map is sampled on the bumped normal. Shadows are computed for every light before
    ''' Get_SurfaceLights accumulates diffuse and specular light, and V is restored after each
    ''' temporary change so later lookups see the original view direction. The result is diffuse
    ''' times PhongD times color map, plus specular times specular color times PhongS, plus the
    ''' light map.
    ''' </summary>
    Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.ColorF
        Dim v_ColorDiffuse As Color.ColorF = Color.ColorF.Zero
        Dim v_ColorSpecular As Color.ColorF = Color.ColorF.Zero
        Dim v_PhongD, v_PhongS As Single
        Dim v_Factor As Color.ColorF

        Dim v_Intensity As Color.ColorF

        ' NOld keeps the unbumped unit normal; the bump below then changes only N.
        r_RenderSession.N.Normalize()
        r_RenderSession.NOld = r_RenderSession.N

        ' The bump Map
        If (m_BumpMap.Intensity > 0.0! AndAlso Not m_BumpMap.InConnectionLinked Is Nothing) Then
            Dim v_Bump As Point3D = m_BumpMap.Get_Value(r_RenderSession)
            r_RenderSession.N += v_Bump
            r_RenderSession.N.Normalize()
        End If

        ' The color Map
        Dim v_ColorMap As Color.ColorF = m_ColorMap.Get_Value(r_RenderSession)

        ' Lights
        If (arLights.Length > 0) Then
            Me.Get_ShadowScanLine(r_RenderSession, arLights)
            Me.Get_SurfaceLights(r_RenderSession, arLights, v_ColorDiffuse, v_ColorSpecular)
        Else
            v_ColorDiffuse = Color.ColorF.Zero
            v_ColorSpecular = Color.ColorF.Zero
        End If

        ' V is swapped for the reversed normal only for the ambient lookup and restored right
        ' after, so ambient is sampled looking along -N.
        Dim ViewKeep As Point3D = r_RenderSession.V
        r_RenderSession.V = -r_RenderSession.N
        Dim v_Ambient As Color.ColorF = m_AmbientMap.Get_Value(r_RenderSession)
        r_RenderSession.V = ViewKeep

        ' Ambient joins the light sum before the PhongD weighting, so energy preserving scales it
        ' as well.
        v_ColorDiffuse += v_Ambient

        ' Reflect
        Dim v_ReflectColor As Color.ColorF = Color.ColorF.Zero

        ' There are two reflection paths. With a linked scene environment map and a positive
        ' ReflectMap intensity, a cloned session carries a dummy ray from the origin along V.
        ' Ray.Reflection builds the reflected ray, and the environment is sampled along it and
        ' scaled by the intensity; the clone leaves the real session untouched. With no linked
        ' environment, V is reflected about N, the reflect map is sampled and V is restored.
        If Not r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
            If Me.ReflectMap.Intensity > 0 Then
                Dim rs As RenderSession = r_RenderSession.Clone
                rs.Ray = New Ray(Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)
                Dim ReflectRay As Ray = Ray.Reflection(rs)
                rs.Ray = ReflectRay
                rs.V = ReflectRay.D
                v_ReflectColor = r_RenderSession.Scene.EnvironmentMap.Get_Value(rs) * Me.ReflectMap.Intensity
            End If
        Else
            r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)
            v_ReflectColor = m_ReflectMap.Get_Value(r_RenderSession)
            r_RenderSession.V = ViewKeep
        End If

        ' Reflection becomes part of the specular sum, so it is later multiplied by the specular
        ' color and PhongS.
        v_ColorSpecular += v_ReflectColor

        v_Factor = Color.ColorF.Null
        ' Fills the diffuse and specular weights from the diffuse, specular and opacity maps
        ' according to the energy-preserving mode.
        Me.UseEnergyPreserving(r_RenderSession, v_PhongD, v_PhongS, v_Factor)

        ' Diffuse Color
        v_ColorDiffuse *= v_PhongD

        ' Specular Color
        Dim v_SpecularColor As Color.ColorF = m_SpecularColorMap.Get_Value(r_RenderSession)
        ' The specular color and PhongS multiply the combined light-plus-reflection specular sum,
        ' not the light term alone.
        v_ColorSpecular *= v_SpecularColor
        v_ColorSpecular *= v_PhongS

        ' Diffuse color multiply by the color of material
        v_ColorDiffuse *= v_ColorMap

        ' Light map
        v_Intensity = m_LightMap.Get_Value(r_RenderSession)

        ' The light map value is added last and unweighted, so it appears regardless of lights,
        ' energy preserving or color map.
        Return v_ColorDiffuse + v_ColorSpecular + v_Intensity

    End Function

    ''' <summary>
    ''' Runs only when the viewport has shadows on. Each light's Get_ShadowScanLine is called on the
    ''' shared session before Get_SurfaceLights queries the same lights.
    ''' </summary>
    Public Sub Get_ShadowScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light)

        If (r_RenderSession.Viewport.Shadow) Then
            For i As Integer = 0 To arLights.Length - 1
                arLights(i).Get_ShadowScanLine(r_RenderSession)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Resets both output colors. Then, for each light whose Get_SurfaceLight intensity passes
    ''' CheckPositiveNoZero, it evaluates the BRDF pair, scales both terms by that intensity and
    ''' adds them to the totals. A Nothing array leaves both outputs at zero. Get_SurfaceBRDF runs
    ''' after that light's Get_SurfaceLight call on the same session, so it sees whatever that call
    ''' left in it.
    ''' </summary>
    Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As Color.ColorF)
        Dim v_Intensity As Color.ColorF
        Dim v_SurfaceD As Color.ColorF = Color.ColorF.Zero
        Dim v_SurfaceS As Color.ColorF = Color.ColorF.Zero

        DColor = Color.ColorF.Zero
        SColor = Color.ColorF.Zero

        If Not arLights Is Nothing Then
            For i As Integer = 0 To arLights.Length - 1
                v_Intensity = arLights(i).Get_SurfaceLight(r_RenderSession)

                ' Lights that fail the check add nothing and skip the BRDF evaluation entirely.
                If (v_Intensity.CheckPositiveNoZero) Then
                    Get_SurfaceBRDF(r_RenderSession, v_SurfaceD, v_SurfaceS)
                    v_SurfaceD *= v_Intensity
                    v_SurfaceS *= v_Intensity

                    DColor = DColor + v_SurfaceD
                    SColor = SColor + v_SurfaceS
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' A missing BRDF contributes zero: set_Values fills the ByRef output with 0 instead of leaving
    ''' the caller's previous value in it.
    ''' </summary>
    Public Sub Get_SurfaceBRDF(ByRef r_RenderSession As RenderSession, ByRef D As Color.ColorF, ByRef S As Color.ColorF)
        If Not Me.m_BRDFD Is Nothing Then
            D = m_BRDFD.BRDF(r_RenderSession)
        Else
            D.set_Values(0.0!)
        End If

        If Not Me.m_BRDFS Is Nothing Then
            S = m_BRDFS.BRDF(r_RenderSession)
        Else
            S.set_Values(0.0!)
        End If
    End Sub

    ''' <summary>
    ''' Transparent counterpart of Get_SurfaceScanLine, identical up to the light map. The
    ''' color-mapped diffuse term is then blended with BackGround using the opacity weight from
    ''' UseEnergyPreserving, and specular and light map are added unblended. BackGround is ByRef, so
    ''' when the refracted environment sample replaces it the caller sees the new value.
    ''' </summary>
    Public Overrides Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As Color.ColorF, ByRef arLights() As Instance.Light) As Color.ColorF
        Dim v_ColorDiffuse As Color.ColorF = Color.ColorF.Zero
        Dim v_ColorSpecular As Color.ColorF = Color.ColorF.Zero
        Dim v_PhongD, v_PhongS As Single
        Dim v_Factor As Color.ColorF

        Dim v_Intensity As Color.ColorF

        r_RenderSession.N.Normalize()
        r_RenderSession.NOld = r_RenderSession.N

        ' The bump Map
        If (m_BumpMap.Intensity > 0.0! AndAlso Not m_BumpMap.InConnectionLinked Is Nothing) Then
            ' Same bump rule as the opaque path: a positive intensity and a linked input are both
            ' required before N is moved and renormalized.
            r_RenderSession.N += m_BumpMap.Get_Value(r_RenderSession)
            r_RenderSession.N.Normalize()
        End If

        ' The color Map
        Dim v_ColorMap As Color.ColorF = m_ColorMap.Get_Value(r_RenderSession)

        ' Lights
        If (arLights.Length > 0) Then
            Get_ShadowScanLine(r_RenderSession, arLights)
            Get_SurfaceLights(r_RenderSession, arLights, v_ColorDiffuse, v_ColorSpecular)
        Else
            v_ColorDiffuse = Color.ColorF.Zero
            v_ColorSpecular = Color.ColorF.Zero
        End If

        Dim ViewKeep As Point3D = r_RenderSession.V
        r_RenderSession.V = -r_RenderSession.N
        Dim v_Ambient As Color.ColorF = m_AmbientMap.Get_Value(r_RenderSession)
        r_RenderSession.V = ViewKeep

        ' As in the opaque path, ambient is added before the PhongD weighting.
        v_ColorDiffuse += v_Ambient

        ' Reflect
        Dim v_ReflectColor As Color.ColorF = Color.ColorF.Zero

        If Not r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
            If Me.ReflectMap.Intensity > 0 Then
                Dim rs As RenderSession = r_RenderSession.Clone
                rs.Ray = New Ray(Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)
                Dim ReflectRay As Ray = Ray.Reflection(rs)
                rs.Ray = ReflectRay
                rs.V = ReflectRay.D
                v_ReflectColor = r_RenderSession.Scene.EnvironmentMap.Get_Value(rs) * Me.ReflectMap.Intensity
            End If
        Else
            r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)
            v_ReflectColor = m_ReflectMap.Get_Value(r_RenderSession)
            r_RenderSession.V = ViewKeep
        End If

        v_ColorSpecular += v_ReflectColor

        v_Factor = Color.ColorF.Null
        ' v_Factor receives the opacity weight T, which later drives the Blend between the surface
        ' color and the background.
        Me.UseEnergyPreserving(r_RenderSession, v_PhongD, v_PhongS, v_Factor)

        ' Diffuse Color
        v_ColorDiffuse *= v_PhongD

        ' Specular Color
        Dim v_SpecularColor As Color.ColorF = m_SpecularColorMap.Get_Value(r_RenderSession)
        v_ColorSpecular *= v_SpecularColor
        v_ColorSpecular *= v_PhongS

        ' Light map
        v_Intensity = m_LightMap.Get_Value(r_RenderSession)


        ' Taking the Refract into account when Z is at its free space value
        If Not r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing And ZValue = -1.6947395E+38! Then

            ' The background is replaced only when the environment map is linked and ZValue
            ' exactly equals the literal in the condition. A refraction ray is built with 1.0003
            ' and the IOR map value as the two indices, a session clone follows it, and the
            ' environment is sampled along it. Any other ZValue keeps the caller's BackGround.
            Dim RefractRay As Ray = Ray.Refraction(r_RenderSession, False, 1.0003!, m_IORMap.Get_Value(r_RenderSession))
            Dim rs As RenderSession = r_RenderSession.Clone
            rs.Ray = RefractRay
            rs.V = RefractRay.D
            BackGround = r_RenderSession.Scene.EnvironmentMap.Get_Value(rs)

        End If
        ' Here the color map multiplies the diffuse sum inside the blend rather than earlier, so
        ' only the blended part carries the material color; specular and light map stay outside
        ' the blend.
        Return Color.ColorF.Blend((v_ColorMap * v_ColorDiffuse), BackGround, v_Factor) + v_ColorSpecular + v_Intensity

    End Function

    ''' <summary>
    ''' Determines if the surface receive irradiance from lights
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property isAreaLight() As Boolean
        Get
            ' The getter has a side effect. The first read with a positive light map intensity
            ' fills imageColorSpace from imageMetadata and sets ScaleColorSpace to 1, and later
            ' reads keep those values. An intensity of 0 or below returns False and leaves them
            ' untouched.
            If Me.m_LightMap.Intensity > 0 Then
                If IsNothing(m_imageColorSpace) Then
                    m_imageColorSpace = imageMetadata.GetColorSpace
                    m_ScaleColorSpace = 1
                End If
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the color of the ray for the object
    ''' </summary>
    ''' <param name="PreviousRay">Previous ray</param>
    ''' <param name="v_RTParameters">Parameters of the render</param>
    ''' <param name="r_RenderSession">Information about the context on the rays</param>
    ''' <param name="arLights">List of lights</param>
    ''' <returns>Color of the ray at the pixel</returns>
    ''' <remarks></remarks>
    Public Overrides Function Get_SurfaceRender(ByVal PreviousRay As Ray, ByVal v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, ByRef arLights As Instance.Light()) As Color.RTColor
        ' Returns the color of the ray for the object
        Return v_RTParameters.RenderEngine.GetSampleColor(PreviousRay, v_RTParameters, r_RenderSession, arLights, Me)
    End Function

    ''' <summary>
    ''' Evaluate the coefficients of the material with its energy preserving
    ''' </summary>
    ''' <param name="r_RenderSession">Information about the context on the rays</param>
    ''' <param name="D">Coefficient of the diffuse color</param>
    ''' <param name="S">Coefficient of the specular color</param>
    ''' <param name="T">Color of the opacity</param>
    ''' <remarks></remarks>
    Public Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF)
        ' Short form for callers that need only the final weights. The literals passed to the
        ' ByRef k and m parameters become temporaries in VB, so those outputs are discarded.
        UseEnergyPreserving(r_RenderSession, D, S, T, 0, 0, 0, 0, 0, Color.ColorF.Zero)

    End Sub
    ''' <summary>
    ''' Reads the diffuse, specular and opacity map values without intensity, along with their
    ''' intensities, and turns the opacity intensity into a transparency weight kT = 1 - intensity.
    ''' The mode decides whether GetEnergyPreserving normalizes the weights before
    ''' ApplyMapAttributes combines each map value with its weight. Example in Conductor mode: kD 1,
    ''' kS 0.5 and an opacity intensity of 0.25 give kT 0.75 and a sum of 2.25. The weights scale to
    ''' 0.444, 0.222 and 0.333, and T receives 1 - 0.333 = 0.667.
    ''' </summary>
    Public Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As Color.ColorF)

        mD = m_DiffuseMap.Get_ValueNoIntensity(r_RenderSession)
        mS = m_SpecularMap.Get_ValueNoIntensity(r_RenderSession)
        mT = m_OpacityMap.Get_ValueNoIntensity(r_RenderSession)

        kD = m_DiffuseMap.Intensity
        kS = m_SpecularMap.Intensity
        kT = 1 - m_OpacityMap.Intensity

        Select Case m_EnergyPreserving
            ' Conductor normalizes the plain intensities first, then applies each map with its
            ' normalized weight.
            Case EnergyPreservingEnum.Conductor
                GetEnergyPreserving(kD, kS, kT)

                D = m_DiffuseMap.ApplyMapAttributes(mD, kD)
                S = m_SpecularMap.ApplyMapAttributes(mS, kS)
                T = m_OpacityMap.ApplyMapAttributes(mT, 1 - kT)

            Case EnergyPreservingEnum.Dielectric
                ' Dielectric applies the specular map first and normalizes with that result, so
                ' the specular map value itself competes with diffuse and transparency. S takes
                ' the normalized value directly, without a second ApplyMapAttributes.
                kS = m_SpecularMap.ApplyMapAttributes(mS, kS)
                GetEnergyPreserving(kD, kS, kT)

                D = m_DiffuseMap.ApplyMapAttributes(mD, kD)
                S = kS
                T = m_OpacityMap.ApplyMapAttributes(mT, 1 - kT)

            ' None applies each map with its raw intensity, so the three weights may sum above 1.
            Case EnergyPreservingEnum.None
                D = m_DiffuseMap.ApplyMapAttributes(mD, kD)
                S = m_SpecularMap.ApplyMapAttributes(mS, kS)
                T = m_OpacityMap.ApplyMapAttributes(mT, 1 - kT)
        End Select
    End Sub

    ''' <summary>
    ''' Scales the three weights so they sum to 1, but only when their sum exceeds 1; smaller sums
    ''' pass through unchanged. Example: 1, 1 and 0 sum to 2, so each is multiplied by 0.5, giving
    ''' 0.5, 0.5 and 0. Weights of 0.3, 0.2 and 0.1 sum to 0.6 and stay as they are.
    ''' </summary>
    Private Sub GetEnergyPreserving(ByRef Kd As Single, ByRef Ks As Single, ByRef Kt As Single)
        Dim v_Sum As Single = Kd + Ks + Kt

        If v_Sum > 1.0F AndAlso v_Sum <> 0.0F Then
            v_Sum = 1.0F / v_Sum

            Kd = Kd * v_Sum
            Ks = Ks * v_Sum
            Kt = Kt * v_Sum
        End If
    End Sub

    ''' <summary>
    ''' Manages changes of InConnection for BRDFD
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <remarks></remarks>
    Private Sub m_ConnBRDFD_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnBRDFD.onLinked
        ' An unlinked connection clears the field. A link to a node that is not a BaseBRDFD leaves
        ' the previous m_BRDFD in place.
        If Source.LinkedConnection Is Nothing Then
            m_BRDFD = Nothing
            Return
        End If
        If TypeOf (Source.LinkedConnection.Node) Is BRDF.BaseBRDFD Then
            m_BRDFD = DirectCast(Source.LinkedConnection.Node, BRDF.BaseBRDFD)
        End If
    End Sub

    ''' <summary>
    ''' Manages changes of InConnection for BRDFS
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <remarks></remarks>
    Private Sub m_ConnBRDFS_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnBRDFS.onLinked
        ' An unlinked connection clears m_BRDFS. A linked node of any type other than BaseBRDFS
        ' leaves the old value.
        If Source.LinkedConnection Is Nothing Then
            m_BRDFS = Nothing
            Return
        End If
        If TypeOf (Source.LinkedConnection.Node) Is BRDF.BaseBRDFS Then
            m_BRDFS = DirectCast(Source.LinkedConnection.Node, BRDF.BaseBRDFS)
        End If
    End Sub

    ''' <summary>
    ''' Manages changes of InConnection for BRDFT
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <remarks></remarks>
    Private Sub m_ConnBRDFT_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnBTDF.onLinked
        ' An unlinked connection clears m_BTDF. A linked node that is not a BaseBTDF leaves the
        ' old value.
        If Source.LinkedConnection Is Nothing Then
            m_BTDF = Nothing
            Return
        End If
        If TypeOf (Source.LinkedConnection.Node) Is BRDF.BaseBTDF Then
            m_BTDF = DirectCast(Source.LinkedConnection.Node, BRDF.BaseBTDF)
        End If
    End Sub

#Region "   Undo "

    ''' <summary>
    ''' Add an action to the stack and the current transaction
    ''' </summary>
    ''' <param name="v_UndoAction">Action type</param>
    ''' <returns>Unique id for the action</returns>
    ''' <remarks></remarks>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
        ' The cast to System.Enum makes overload resolution pick the PushActionStart that takes
        ' System.Enum, instead of calling this overload again.
        Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function
    ''' <summary>
    ''' Reads the last save undo value
    ''' </summary>
    ''' <param name="r_UndoValue">Save undo value</param>
    ''' <remarks></remarks>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
        ' Energy-preserving undo parses the name stored by PushUndo back into the enum and assigns
        ' it through the property; every other action, such as name, goes to the base class.
        Select Case CType(r_UndoValue.ActionEnum, UndoAction)
            Case UndoAction.energypreserve
                EnergyPreserving = CType([Enum].Parse(GetType(EnergyPreservingEnum), r_UndoValue.Value), EnergyPreservingEnum)
            Case Else
                MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub
    ''' <summary>
    ''' Add an action to the global transaction stack
    ''' </summary>
    ''' <param name="v_UndoAction">Details about action type</param>
    ''' <returns>Details about the undo action</returns>
    ''' <remarks></remarks>
    Protected Overloads Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue
        ' For energypreserve the current mode is stored by its enum name, with a description built
        ' from m_Name; other actions return the base class's value instead.
        Dim v_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.energypreserve
                v_UndoValue.Value = m_EnergyPreserving.ToString
                v_UndoValue.Description = "EnergyPreserve '" & m_Name & "'"
            Case Else
                Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return v_UndoValue
    End Function

#End Region

#Region "   XML "

    ''' <summary>
    ''' Registers every Surface schema version from 2.5 down to 1.0, each under the "su" prefix that
    ''' Initialize also uses for its maps, and each with the inner schemas it depends on. Each later
    ''' entry differs from the one before only in the dependencies noted at its block.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As Generic.List(Of XML.SchemaType))
        Dim v_SchemaType As XML.SchemaType

        ' Schema : BELSAZO.Material.Surface.v2.5.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.5.xsd", Resources.Schemas.ResourceManager, 2.5, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v2.4.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.4.xsd", Resources.Schemas.ResourceManager, 2.4, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v2.3.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v2.2.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.2.xsd", Nothing, 2.2, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v2.1.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.1.xsd", Nothing, 2.1, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v2.0.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.0.xsd", Nothing, 2, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v1.1.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.1.xsd", Nothing, 1.1, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        Schemas.Add(v_SchemaType)

        ' Schema : BELSAZO.Material.Surface.v1.0.xsd
        v_SchemaType = New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.0.xsd", Nothing, 1, "su")
        v_SchemaType.InnerSchemas = New Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.0.xsd", Nothing, 1, "mat"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1))
        Schemas.Add(v_SchemaType)
    End Sub

    ''' <summary>
    ''' Sets the main tag for the writer
    ''' </summary>
    ''' <param name="v_MainElementTag">Tag of the main XML element</param>
    ''' <param name="v_MainElementPrefix">Prefix of the main XML element tag</param>
    ''' <param name="v_MainElementNS">Namespace of the main XML element</param>
    ''' <param name="v_XSITypeValue">Value of the XSI type for the main tag</param>
    ''' <param name="v_XSITypePrefix">Prefix of the XSI Type</param>
    ''' <param name="v_MainElementWriteClass">Determines if the main tag have to write Class information in the XMLNode</param>
    ''' <remarks></remarks>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' The incoming arguments are ignored: the surface is always written as a "node" element in
        ' the BaseNode namespace, with the xsi type "mt:material" and class information switched
        ' on.
        MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "mt:material", "mt", True)
    End Sub

    Protected Overrides Sub SetWriterConnectionsTag(v_ConnectionsTag As Node.BaseNode.ConnectionsTagType)
        ' The connections tag always uses the "mt" prefix and the schema name of the version that
        ' GetMaxVersion returns from the list built in SetSchemas.
        MyBase.SetWriterConnectionsTag(New Node.BaseNode.ConnectionsTagType("mt", GetN3DSchemaByVersion(GetMaxVersion).SchemaName))
    End Sub

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        ' Adds nothing to the base behaviour; the tag passes straight through.
        MyBase.SetReaderMainTag(v_MainElementTag)
    End Sub

    ''' <summary>
    ''' Write data of the object in XML file
    ''' </summary>
    ''' <param name="Attributes">List of attributes used to write the data</param>
    ''' <remarks></remarks>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' Base attributes go first. The mode is written by its enum name, the same form that
        ' ReadAttributes and PopUndo parse back.
        MyBase.WriteAttributes(Attributes)

        ' Energy Preserving
        Attributes.Add(New XML.Attribute("energypreserving", m_EnergyPreserving.ToString))

    End Sub

    ''' <summary>
    ''' Reads XML data of this object 
    ''' </summary>
    ''' <param name="Attributes">List of attributes on the readed element</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Dim v_EnergyPreserving As String

        ' A missing attribute leaves the current mode unchanged. [Enum].Parse is case-sensitive
        ' here and throws on an unknown name. This attribute is read before the base class reads
        ' the rest.
        v_EnergyPreserving = Attributes.Read("energypreserving", False)
        If Not v_EnergyPreserving Is Nothing Then
            m_EnergyPreserving = CType([Enum].Parse(GetType(EnergyPreservingEnum), v_EnergyPreserving), EnergyPreservingEnum)
        End If

        MyBase.ReadAttributes(Attributes)

    End Sub

#End Region

    ''' <summary>
    ''' Notifies the changes of the displacement map
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_DisplacementMap_onMapChanged() Handles m_DisplacementMap.onMapValueChanged, m_DisplacementMap.onConnectionLinkUpdated
        ' Both a value change and a link update on the displacement map are reported as a single
        ' map change carrying that map.
        RaiseEvent_onChangeMap(m_DisplacementMap)
    End Sub

#End Region

    ''' <summary>
    ''' Contains samples for the brdf with multi RT
    ''' </summary>
    Public Structure RTBrdfSamples
        ''' <summary>
        ''' The constructor builds ux, uy and uz from the normal, with uz equal to the normal.
        ''' </summary>
        Public ux As Point3D
        Public uy As Point3D
        Public uz As Point3D
        ''' <summary>
        ''' Discretized height angle for the normal vector
        ''' </summary>
        Public nt As Integer
        ''' <summary>
        ''' Discretized azimut angle for the normal vector
        ''' </summary>
        Public np As Integer
        ''' <summary>
        ''' Normal vector
        ''' </summary>
        Public N As Point3D

        Public Samples() As BRDF.SampleType
        Public SampleNumber As Integer

        ''' <summary>
        ''' Create a new sample BRDF for the RT
        ''' </summary>
        ''' <param name="v_SampleNumber">Samples number</param>
        ''' <param name="v_N">Normal ray of the current object point</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_SampleNumber As Integer, ByRef v_N As Point3D)
            ' nt and np split the sample count so that nt times np roughly matches it, with np
            ' about pi times nt. Example: 100 samples give Math.Sqrt(100 / pi), about 5.64, which
            ' plus 0.5 rounds to nt = 6; pi times 6 is about 18.85, which plus 0.5 rounds to np =
            ' 19, for 114 cells.
            nt = CInt(Math.Sqrt(v_SampleNumber / Math.PI) + 0.5)
            np = CInt(Math.PI * nt + 0.5)

            uz.X = v_N.X
            uz.Y = v_N.Y
            uz.Z = v_N.Z

            ' uy takes the first axis, X then Y then Z, on which the normal's component lies
            ' strictly between -0.6 and 0.6. For a unit normal one axis always qualifies, because
            ' three components of magnitude 0.6 or more would give a squared length of at least
            ' 1.08. Example: N = (0, 0, 1) selects X.
            uy.X = 0
            uy.Y = 0
            uy.Z = 0
            If uz.X < 0.6 And uz.X > -0.6 Then
                uy.X = 1
            ElseIf uz.Y < 0.6 And uz.Y > -0.6 Then
                uy.Y = 1
            ElseIf uz.Z < 0.6 And uz.Z > -0.6 Then
                uy.Z = 1
            End If
            ' ux comes from uy and uz through the Point3D * operator and is normalized, then uy is
            ' recomputed from uz and ux, so the final uy depends on the normalized ux rather than
            ' on the chosen axis.
            ux = uy * uz
            ux.Normalize()
            uy = uz * ux

            ' N keeps the normal as passed, the same value that was copied component by component
            ' into uz.
            N = v_N
            SampleNumber = v_SampleNumber
            ' An upper bound of v_SampleNumber - 1 allocates exactly v_SampleNumber slots; a count
            ' of 0 gives an empty array.
            ReDim Samples(v_SampleNumber - 1)

        End Sub
    End Structure

End Class
End Namespace
