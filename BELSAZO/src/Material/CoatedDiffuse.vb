' Defines a material made of a rough dielectric coat over a diffuse base, with two render paths.
' GetBxDF samples the roughness, eta, opacity, colour, thickness, G and albedo inputs and stacks a
' Dielectric interface over a Diffuse base inside a Layered BxDF. Get_SurfaceScanLine instead sums
' direct lights and environment lookups, then splits diffuse and specular with a Fresnel-based
' weight from UseEnergyPreserving. The map fields are created and registered in m_colMap by
' Initialize, which Clear reruns after the base reset. SetSchemas, WriteAttributes and
' ReadAttributes cover XML persistence, including older file versions.
Imports BELSAZO.BRDF
Imports BELSAZO.Instance
Imports BELSAZO.Map
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Resources
Imports System.ComponentModel

Namespace Material

''' <summary>
''' Adds the coat-specific maps and settings to the inherited colour, opacity and bump maps; the
''' colour map acts as the diffuse base's colour.
''' </summary>
<Browsable(True)> _
Public Class CoatedDiffuse
    Inherits BELSAZO.Material.NewMaterial

#Region " Attributes "

    ''' <summary>
    ''' Roughness of the coat in U and V; GetBxDF clamps both to 0..1, and the scanline path passes
    ''' both maps to the environment reflection lookup.
    ''' </summary>
    Protected m_Interface_URoughnessMap As Map.Single
    Protected m_Interface_VRoughnessMap As Map.Single
    ''' <summary>
    ''' Created and registered like the others, but with CanSave off and no read in GetBxDF or the
    ''' scanline path.
    ''' </summary>
    Protected m_Diffuse_RoughnessMap As Map.Single
    ''' <summary>
    ''' Sampled unclamped in GetBxDF and passed to Layered as the layer thickness.
    ''' </summary>
    Protected m_TicknessMap As Map.Single
    ''' <summary>
    ''' Scalar G passed as the last Layered argument, alongside the albedo colour.
    ''' </summary>
    Protected m_GMap As Map.Single
    ''' <summary>
    ''' Colour albedo handed to Layered with G; its intensity starts at 0.
    ''' </summary>
    Protected m_AlbedoMap As Map.Color

    ''' <summary>
    ''' Passed unchecked to Layered as its depth limit; 10 after Initialize.
    ''' </summary>
    Private m_maxdepth As Integer
    ''' <summary>
    ''' Passed unchecked to Layered as its sample count; 1 after Initialize.
    ''' </summary>
    Private m_nsamples As Integer
    ''' <summary>
    ''' When True, GetBxDF converts the clamped roughness values through
    ''' TrowbridgeReitzDistribution_RoughnessToAlpha before building the Dielectric.
    ''' </summary>
    Private m_RemapRoughness As Boolean
    ''' <summary>
    ''' Forwarded to the roughness-to-alpha conversion and to the scanline reflection lookup; it has
    ''' no effect in GetBxDF unless m_RemapRoughness is True.
    ''' </summary>
    Private m_CustomAlpha As Boolean

    ''' <summary>
    ''' Holds the coat's refractive index state: the preset choice, a scalar Eta and an Eta
    ''' spectrum. Fresnel reads the scalar Eta, while GetBxDF asks for a per-session spectral eta.
    ''' </summary>
    Private WithEvents m_InterfacePresets As DielectricPresetsType

#End Region

#Region " Constructor "

    ''' <summary>
    ''' All setup is in Initialize so that Clear can repeat it.
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub

#End Region

    ''' <summary>
    ''' Sets every coat-specific default and rebuilds each map. It is safe to call on a live object:
    ''' any existing map is first removed from m_colMap by name and disposed before a new one is
    ''' added under the same name.
    ''' </summary>
    Private Sub Initialize()
        Try
            ' Default diffuse colour is a light grey, 215 on each channel.
            m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(215, 215, 215)))
            ' White opacity with intensity 0.1; GetBxDF reads this map twice, once with intensity
            ' and once without, plus the intensity on its own.
            m_OpacityMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 255, 255)))
            m_OpacityMap.Intensity = 0.1

#Region " Interface "

            ' On first construction the field is Nothing and this branch is skipped; when called
            ' from Clear it drops the old map so the name is not registered twice.
            If Not m_Interface_URoughnessMap Is Nothing Then
                m_colMap.Remove("InterfaceRoughnessU")
                m_Interface_URoughnessMap.Dispose() : m_Interface_URoughnessMap = Nothing
            End If
            ' Each map is registered under the "co" prefix with a fixed name, and the returned
            ' object is kept in the field, so the field and the m_colMap entry are the same map.
            m_Interface_URoughnessMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedDiffuse"), "InterfaceRoughnessU", Nothing), Map.Single)
            ' Both coat roughness maps default to 0.25.
            m_Interface_URoughnessMap.Intensity = 0.25

            If Not m_Interface_VRoughnessMap Is Nothing Then
                m_colMap.Remove("InterfaceRoughnessV")
                m_Interface_VRoughnessMap.Dispose() : m_Interface_VRoughnessMap = Nothing
            End If
            m_Interface_VRoughnessMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedDiffuse"), "InterfaceRoughnessV", Nothing), Map.Single)
            m_Interface_VRoughnessMap.Intensity = 0.25

            If Not m_TicknessMap Is Nothing Then
                m_colMap.Remove("Tickness")
                m_TicknessMap.Dispose() : m_TicknessMap = Nothing
            End If
            m_TicknessMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedDiffuse"), "Tickness", Nothing), Map.Single)
            ' Default thickness intensity is 0.01.
            m_TicknessMap.Intensity = 0.01

#End Region

#Region " Diffuse "

            If Not m_Diffuse_RoughnessMap Is Nothing Then
                m_colMap.Remove("DiffuseRoughness")
                m_Diffuse_RoughnessMap.Dispose() : m_Diffuse_RoughnessMap = Nothing
            End If
            ' Must keep the name "DiffuseRoughness" in step with the Remove call above, or a Clear
            ' would leave a stale entry.
            m_Diffuse_RoughnessMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedDiffuse"), "DiffuseRoughness", Nothing), Map.Single)
            m_Diffuse_RoughnessMap.Intensity = 0
            ' This map is excluded from saving, unlike the other five.
            m_Diffuse_RoughnessMap.CanSave = False

            If Not m_GMap Is Nothing Then
                m_colMap.Remove("G")
                m_GMap.Dispose() : m_GMap = Nothing
            End If
            ' G and albedo both start at intensity 0.
            m_GMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedDiffuse"), "G", Nothing), Map.Single)
            m_GMap.Intensity = 0

            If Not m_AlbedoMap Is Nothing Then
                m_colMap.Remove("Albedo")
                m_AlbedoMap.Dispose() : m_AlbedoMap = Nothing
            End If
            m_AlbedoMap = CType(m_colMap.Add(New Map.Color, New XML.NameSpace("co", "BELSAZO.Material.CoatedDiffuse"), "Albedo", Nothing), Map.Color)
            m_AlbedoMap.Intensity = 0

#End Region

            ' A fresh preset object replaces any previous one, so edits to eta or spectrum are
            ' discarded by Clear.
            m_InterfacePresets = New DielectricPresetsType(Dielectric.DielectricPresetsEnum.Glass_soda_lime)
            m_maxdepth = 10
            m_nsamples = 1
            m_RemapRoughness = False
            m_CustomAlpha = False

        Catch ex As System.Exception
            ' Any failure is rethrown wrapped in the project's Exception type, keeping the
            ' original as its inner cause.
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base reset runs first and Initialize second, so the coat defaults are applied on top of
    ''' whatever the base restores.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            Initialize()

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

#Region "IDispose"

    ''' <summary>
    ''' Standard dispose pattern: maps are disposed only on an explicit Dispose, but the fields are
    ''' cleared in both cases, and only on the first call thanks to m_Disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                If Not m_Interface_URoughnessMap Is Nothing Then m_Interface_URoughnessMap.Dispose()
                If Not m_Interface_VRoughnessMap Is Nothing Then m_Interface_VRoughnessMap.Dispose()
                If Not m_TicknessMap Is Nothing Then m_TicknessMap.Dispose()
                If Not m_Diffuse_RoughnessMap Is Nothing Then m_Diffuse_RoughnessMap.Dispose()
                If Not m_GMap Is Nothing Then m_GMap.Dispose()
                If Not m_AlbedoMap Is Nothing Then m_AlbedoMap.Dispose()
            End If

            m_Interface_URoughnessMap = Nothing
            m_Interface_VRoughnessMap = Nothing
            m_TicknessMap = Nothing
            m_Diffuse_RoughnessMap = Nothing
            m_GMap = Nothing
            m_AlbedoMap = Nothing
        End If

        ' The base is always called, even on a repeated call; m_Disposed is set only afterwards.
        MyBase.Dispose(disposing)

        Me.m_Disposed = True
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Fixed at False whatever the opacity map holds, and hidden from the property grid.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides ReadOnly Property Trasparent() As Boolean
        Get
            Return False
        End Get
    End Property

    <Category("Maps")> _
    Public ReadOnly Property Interface_URoughnessMap() As Map.Single
        Get
            Return m_Interface_URoughnessMap
        End Get
    End Property

    <Category("Maps")> _
    Public ReadOnly Property Interface_VRoughnessMap() As Map.Single
        Get
            Return m_Interface_VRoughnessMap
        End Get
    End Property

    ''' <summary>
    ''' Edited through the presets converter and editor in the property grid. The setter swaps the
    ''' whole object, so the eta properties below then act on the new one.
    ''' </summary>
    <Category("Maps"), _
    TypeConverter(GetType(Properties.Presets.PresetsConverter)), _
    Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property InterfacePresets() As DielectricPresetsType
        Get
            Return m_InterfacePresets
        End Get
        Set(value As DielectricPresetsType)
            m_InterfacePresets = value
        End Set
    End Property

    <Category("Maps")> _
    Public ReadOnly Property TicknessMap() As Map.Single
        Get
            Return m_TicknessMap
        End Get
    End Property

    <Category("Maps")> _
    Public ReadOnly Property GMap() As Map.Single
        Get
            Return m_GMap
        End Get
    End Property

    <Category("Maps")> _
    Public ReadOnly Property AlbedoMap() As Map.Color
        Get
            Return m_AlbedoMap
        End Get
    End Property

    ''' <summary>
    ''' Pass-through to the preset's scalar Eta; this is the value Fresnel uses.
    ''' </summary>
    Public Property Interface_eta As Single
        Get
            Return Me.m_InterfacePresets.Eta
        End Get
        Set(value As Single)
            Me.m_InterfacePresets.Eta = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to the preset's spectrum; written to XML only when the preset is Custom.
    ''' </summary>
    Public Property Interface_EtaSpectrum As PiecewiseLinearSpectrum
        Get
            Return Me.m_InterfacePresets.EtaSpectrum
        End Get
        Set(value As PiecewiseLinearSpectrum)
            Me.m_InterfacePresets.EtaSpectrum = value
        End Set
    End Property

    ''' <summary>
    ''' No range check; the value goes straight to Layered and to XML.
    ''' </summary>
    Public Property MaxDepth As Integer
        Get
            Return m_maxdepth
        End Get
        Set(value As Integer)
            m_maxdepth = value
        End Set
    End Property

    ''' <summary>
    ''' No range check; the value goes straight to Layered and to XML.
    ''' </summary>
    Public Property NumSamples As Integer
        Get
            Return m_nsamples
        End Get
        Set(value As Integer)
            m_nsamples = value
        End Set
    End Property

    ''' <summary>
    ''' Changes both GetBxDF and the scanline reflection lookup.
    ''' </summary>
    Public Property RemapRoughness As Boolean
        Get
            Return m_RemapRoughness
        End Get
        Set(value As Boolean)
            m_RemapRoughness = value
        End Set
    End Property

    Public Property CustomAlpha As Boolean
        Get
            Return m_CustomAlpha
        End Get
        Set(value As Boolean)
            m_CustomAlpha = value
        End Set
    End Property

#End Region

#Region " Methods "


    ''' <summary>
    ''' Adds up the direct lighting for the scanline path. For each light with a positive, non-zero
    ''' colour, Get_SurfaceBRDF fills LightColorBxDF, which is then scaled by that light's colour
    ''' and added to DColor. SColor is reset to zero and never added to, so all direct light is
    ''' treated as diffuse.
    ''' </summary>
    Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As Color.ColorF)
        Dim LightColor As Color.ColorF
        ' Overwritten by Get_SurfaceBRDF for each lit light before use, so no value carries over
        ' from one light to the next.
        Dim LightColorBxDF As Color.ColorF = Color.ColorF.Zero
        Dim i As Integer

        Dim glossyTerm As Color.ColorF = Color.ColorF.Zero

        ' Both outputs are zeroed first, so a Nothing light array yields black.
        DColor = Color.ColorF.Zero
        SColor = Color.ColorF.Zero

        If Not arLights Is Nothing Then
            For i = 0 To arLights.Length - 1
                LightColor = arLights(i).Get_SurfaceLight(r_RenderSession)
                ' Lights with zero or negative colour are skipped without calling Get_SurfaceBRDF.
                If LightColor.CheckPositiveNoZero Then

                    Get_SurfaceBRDF(r_RenderSession, LightColorBxDF)

                    LightColorBxDF *= LightColor
                    DColor += LightColorBxDF

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Scanline shading. The normal is normalized and optionally bumped, then direct light and the
    ''' prefiltered environment feed the diffuse sum. A mirror-direction environment lookup, blurred
    ''' by the coat roughness, feeds the specular sum. The two are weighted by Kd and Ks, and only
    ''' the diffuse part is tinted by the colour map.
    ''' </summary>
    Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.ColorF
        Dim DColor, SDColor, cBxDFColor As Color.ColorF
        Dim cReflectionColor As Color.ColorF
        Dim cColor As Color.ColorF

        DColor = Color.ColorF.Zero
        cBxDFColor = Color.ColorF.Zero

        With r_RenderSession
            'Init
            .BxDF = Nothing

            'Valore di N normalizzato
            .N.Normalize()
            ' Keeps the unbumped normal before the bump map can change N.
            .NOld = .N

            'Bump Mapping
            If m_BumpMap.Intensity > 0 AndAlso Not m_BumpMap.InConnectionLinked Is Nothing Then .N += m_BumpMap.Get_Value(r_RenderSession) : .N.Normalize()

            ' Sampled after bumping, so it uses the final N.
            cColor = m_ColorMap.Get_Value(r_RenderSession)

            ' Shadows are computed before the light sum; with an empty array both sums stay zero.
            If arLights.Length > 0 Then
                Get_ShadowScanLine(r_RenderSession, arLights)
                Get_SurfaceLights(r_RenderSession, arLights, DColor, cBxDFColor)
            Else
                DColor = Color.ColorF.Zero
                cBxDFColor = Color.ColorF.Zero
            End If

            'COLORE DELLA LUCE AMBIENTE
            SDColor = Color.ColorF.Zero
            ' Ambient diffuse comes from the prefiltered environment in the direction of the
            ' reversed normal, mapped through the camera's Get_OriginNormalCamera; it is added
            ' only when an environment map is linked.
            If Not .Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                Dim r_Point As Point3D = -.N
                r_Point = .Viewport.Camera.Get_OriginNormalCamera(r_Point)
                SDColor = .Scene.EnvMap.Get_HDRValue_Prefilter(r_Point)
            End If

            ' Ambient light joins direct light before the Kd weight and colour tint are applied.
            DColor += SDColor

            'COLORE DELL'ILLUMINAZIONE INDIRETTA SPECULARE
            cReflectionColor = Color.ColorF.Zero
            ' Coat reflection, again only when an environment map is linked.
            If Not .Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                ' The reflected ray and V are written into this clone rather than into
                ' r_RenderSession.
                Dim r_ReflectionSession As RenderSession = .Clone()
                ' A dummy ray from the origin along V gives Ray.Reflection its input; the result
                ' becomes both the clone's ray and its view vector.
                r_ReflectionSession.Ray = New Ray(Point3D.Zero, .V, Ray.RayType.Dummy)
                Dim r_ReflectionRay As Ray = Ray.Reflection(r_ReflectionSession)
                r_ReflectionSession.Ray = r_ReflectionRay
                r_ReflectionSession.V = r_ReflectionRay.D
                ' The coat's roughness maps, remap flag and custom-alpha flag are passed here so
                ' the reflection blur follows the same roughness as GetBxDF.
                cReflectionColor = Conductor.ScanlineEnvMapColor(r_ReflectionSession, m_Interface_URoughnessMap, m_Interface_VRoughnessMap, m_RemapRoughness, m_CustomAlpha, 1)
            End If

            cBxDFColor += cReflectionColor
        End With

        Dim Kd As Single
        Dim Ks As Single

        ' Fills Kd and Ks, which weight the diffuse and specular sums below.
        UseEnergyPreserving(r_RenderSession, Kd, Ks, Color.ColorF.Null)

        ' Worked example: with Fresnel 0.04 the override below gives Kd about 0.9615 and Ks about
        ' 0.0385, so the base keeps most of the light.
        DColor *= Kd          'Diffuse
        cBxDFColor *= Ks      'Specular

        ' The colour map tints only the diffuse part; the coat reflection stays untinted.
        DColor *= cColor

        Return DColor + cBxDFColor

    End Function

    ''' <summary>
    ''' Unpolarized Fresnel reflectance for a dielectric with relative index sIOR and cosine C. With
    ''' g = sqrt(sIOR² + C² − 1), it returns 0.5·((g−C)/(g+C))²·(1 + ((C(g+C)−1)/(C(g−C)+1))²),
    ''' clamped to 0..1. Example: sIOR 1.5, C 1 gives g 1.5, c1 0.04, c2 1, result 0.04. Example: C
    ''' 0 gives c1 1, c2 −1, result 1.
    ''' </summary>
    Private Function FresnelDielectric(ByVal sIOR As Single, ByVal C As Single) As Single
        Dim g As Single = sIOR * sIOR + C * C - 1.0F

        ' A negative radicand occurs only when sIOR² < 1 − C², i.e. sIOR below 1; in that case g
        ' is forced to 1 instead of taking a square root.
        If g < 0 Then g = 1 Else g = CType(Math.Sqrt(g), Single)

        Dim c1 As Single = (g - C) * (g - C) / ((g + C) * (g + C))
        Dim c2 As Single = (C * (g + C) - 1.0F) / (C * (g - C) + 1.0F)

        ' The clamp keeps the result a usable weight for GetEnergyPreserving.
        Return Clamp(c1 * (1 + c2 * c2) * 0.5F, 0, 1)
    End Function

    ''' <summary>
    ''' Takes the cosine between the normal and the view vector and evaluates FresnelDielectric with
    ''' the preset's scalar Eta, not the spectral eta used in GetBxDF.
    ''' </summary>
    Private Function Fresnel(ByVal r_RenderSession As RenderSession) As Single
        Dim s As Point3D = r_RenderSession.N
        s.Normalize()
        Dim u As Point3D = r_RenderSession.V
        u.Normalize()
        ' The absolute value gives a view from behind the surface the same cosine as one from the
        ' front.
        Dim cos1 As Single = Math.Abs(s.DOT(u))

        Return FresnelDielectric(m_InterfacePresets.Eta, cos1)
    End Function

    ''' <summary>
    ''' Rescales the three weights so their sum is at most 1, leaving them unchanged when the sum is
    ''' already 1 or less. Example: Kd 1, Ks 0.04, Kt 0 sum to 1.04 and become about 0.9615, 0.0385
    ''' and 0.
    ''' </summary>
    Private Sub GetEnergyPreserving(ByRef Kd As Single, ByRef Ks As Single, ByRef Kt As Single)
        'Energy Conserving
        Dim Sum As Single = Kd + Ks + Kt

        ' The Sum <> 0 test can never fail once Sum > 1 holds, so the reciprocal never divides by
        ' zero.
        If Sum > 1 AndAlso Sum <> 0 Then
            Sum = 1 / Sum

            Kd *= Sum
            Ks *= Sum
            Kt *= Sum
        End If
    End Sub

    ''' <summary>
    ''' Sets only D and S; the other outputs are left as passed in. S is the Fresnel reflectance and
    ''' D starts at 1, so after normalizing D becomes 1/(1+F) and S becomes F/(1+F).
    ''' </summary>
    Public Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As Color.ColorF)

        S = Fresnel(r_RenderSession)
        D = 1
        ' Kt is fixed at 0, so only diffuse and specular share the budget.
        GetEnergyPreserving(D, S, 0)

    End Sub

    ''' <summary>
    ''' Builds the layered BxDF for the current hit. The top layer is a Dielectric made from the
    ''' clamped and optionally remapped coat roughness, the spectral eta and the opacity inputs. The
    ''' bottom layer is a Diffuse made from the colour map. Thickness, depth, sample count, albedo
    ''' and G go to Layered.
    ''' </summary>
    Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BxDF_Type
        ' Map values outside 0..1 are clamped before any remapping, so the roughness-to-alpha
        ' conversion only sees values in that range.
        Dim Interface_URoughness As Single = Clamp(m_Interface_URoughnessMap.Get_Value(r_RenderSession), 0, 1)
        Dim Interface_VRoughness As Single = Clamp(m_Interface_VRoughnessMap.Get_Value(r_RenderSession), 0, 1)

        ' Both axes are remapped together, using the same custom-alpha flag.
        If m_RemapRoughness Then
            Interface_URoughness = BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(Interface_URoughness, m_CustomAlpha)
            Interface_VRoughness = BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(Interface_VRoughness, m_CustomAlpha)
        End If

        'DIELECTRIC
        Dim INTERFACE_ETA As Single = m_InterfacePresets.getSpectralEta(r_RenderSession)

        'Opacity Map
        Dim Opacity_Color As Color.ColorF = Color.ColorF.FromColorMapFun(m_OpacityMap, r_RenderSession)

        'Intensità della diffusione
        Dim mainopacity As Color.ColorF = Color.ColorF.FromColorMapNoIntensityFun(m_OpacityMap, r_RenderSession)
        Dim OpacityIntensity As Single = m_OpacityMap.Intensity

        ' Opacity is passed three ways: the colour with intensity, the colour without intensity,
        ' and the raw intensity.
        Dim INTERFACE_BxDF As New BRDF.Dielectric(r_RenderSession, Interface_URoughness, Interface_VRoughness, INTERFACE_ETA, Opacity_Color, mainopacity, OpacityIntensity)

        'DIFFUSE
        'Color Map
        Dim Diffuse_Color As Color.ColorF = Color.ColorF.FromColorMapFun(m_ColorMap, r_RenderSession)

        ' The base layer takes its colour from the inherited colour map, the same input the
        ' scanline path uses as cColor.
        Dim DIFFUSE_BxDF As New BELSAZO.BRDF.Diffuse(r_RenderSession, Diffuse_Color)

        ' Thickness, G and albedo are passed unclamped, unlike the roughness values.
        Dim Thickness As Single = Me.m_TicknessMap.Get_Value(r_RenderSession)
        Dim G As Single = Me.m_GMap.Get_Value(r_RenderSession)
        Dim g_a As Color.ColorF = Color.ColorF.FromColorMapFun(m_AlbedoMap, r_RenderSession)

        ' The interface BxDF is the first layer argument and the diffuse BxDF the second, followed
        ' by the fixed True flag, then thickness, m_maxdepth, m_nsamples, albedo and G in that
        ' order.
        Return New Layered(r_RenderSession, INTERFACE_BxDF, DIFFUSE_BxDF, True, Thickness, m_maxdepth, m_nsamples, g_a, G)
    End Function

#Region "Schemas"

    ''' <summary>
    ''' Registers six schema versions of this material, from 1.5 down to 1.0, all with the "cc"
    ''' prefix. Each carries the same eleven inner schemas, except that only 1.5 uses BaseMaterial
    ''' 2.1 and NewMaterial 1.1.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        Dim Schema As XML.SchemaType
        Dim InnerSchemas As List(Of XML.SchemaType)

        ' Newest version first; each block builds a fresh inner list before adding its schema.
        Schema = New XML.SchemaType("BELSAZO.Material.CoatedDiffuse", "Schemas/BELSAZO.Material.CoatedDiffuse.v1.5.xsd", Resources.Schemas.ResourceManager, 1.5F, "cc")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        InnerSchemas = Schema.InnerSchemas
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
        ' These two entries are the only ones that change between 1.5 and the older versions
        ' below.
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, "mat"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "su"))

        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(Schema)

        ' Versions 1.4 through 1.0 share identical inner schema lists.
        Schema = New XML.SchemaType("BELSAZO.Material.CoatedDiffuse", "Schemas/BELSAZO.Material.CoatedDiffuse.v1.4.xsd", Resources.Schemas.ResourceManager, 1.4F, "cc")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        InnerSchemas = Schema.InnerSchemas
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))

        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(Schema)

        Schema = New XML.SchemaType("BELSAZO.Material.CoatedDiffuse", "Schemas/BELSAZO.Material.CoatedDiffuse.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "cc")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        InnerSchemas = Schema.InnerSchemas
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))

        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(Schema)

        Schema = New XML.SchemaType("BELSAZO.Material.CoatedDiffuse", "Schemas/BELSAZO.Material.CoatedDiffuse.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "cc")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        InnerSchemas = Schema.InnerSchemas
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))

        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(Schema)

        Schema = New XML.SchemaType("BELSAZO.Material.CoatedDiffuse", "Schemas/BELSAZO.Material.CoatedDiffuse.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "cc")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        InnerSchemas = Schema.InnerSchemas
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))

        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(Schema)

        Schema = New XML.SchemaType("BELSAZO.Material.CoatedDiffuse", "Schemas/BELSAZO.Material.CoatedDiffuse.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "cc")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        InnerSchemas = Schema.InnerSchemas
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))

        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(Schema)

    End Sub

#End Region

#Region "XML Schema"

#Region "CoatedDiffuse v2.8"

    ''' <summary>
    ''' Base attributes are written first, then the coat settings. Numbers use the English culture,
    ''' and booleans and spectra are lowercased.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)

        MyBase.WriteAttributes(Attributes)

        ' A Custom preset stores its scalar eta and spectrum explicitly; any other preset stores
        ' only its enum name.
        If m_InterfacePresets.Presets = Dielectric.DielectricPresetsEnum.Custom Then
            Attributes.Add(New XML.Attribute("interface_eta", m_InterfacePresets.Eta.ToString(File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("interface_eta_spectrum", m_InterfacePresets.EtaSpectrum.ToString(File.FileManager.EngCultureInfo).ToLower))
        Else
            ' Stored by name, so ReadAttributes can rebuild it with Enum.Parse.
            Attributes.Add(New XML.Attribute("interface_preset", [Enum].GetName(GetType(Dielectric.DielectricPresetsEnum), m_InterfacePresets.Presets)))
        End If
        ' Integers use the default ToString with no culture argument, unlike eta.
        Attributes.Add(New XML.Attribute("maxdepth", m_maxdepth.ToString))
        Attributes.Add(New XML.Attribute("nsamples", m_nsamples.ToString))
        ' Lowercased "true" or "false", which Boolean.Parse accepts when reading back.
        Attributes.Add(New XML.Attribute("remap_roughness", m_RemapRoughness.ToString(File.FileManager.EngCultureInfo).ToLower))
        Attributes.Add(New XML.Attribute("custom_alpha", m_CustomAlpha.ToString(File.FileManager.EngCultureInfo).ToLower))
    End Sub

    ''' <summary>
    ''' Reads the coat settings and then hands off to the base. Each attribute is looked up only
    ''' when Attributes.Contains returns False for its name, and applied only when Read returns a
    ''' value. Parse failures from Single, Integer, Boolean or Enum parsing propagate to the caller.
    ''' m_FileVersion is read here, so it must already be set when this runs.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)

        Dim Value As String

        If Not Attributes.Contains("interface_eta") Then

            Value = Attributes.Read("interface_eta", False)
            If Not Value Is Nothing Then
                m_InterfacePresets.Eta = Single.Parse(Value, File.FileManager.EngCultureInfo)

                ' Version migration: a file older than 1.3 whose eta is exactly 2 loads as 1.6592
                ' instead; from 1.3 on, 2 stays 2.
                If m_InterfacePresets.Eta = 2 And m_FileVersion < 1.3F Then
                    m_InterfacePresets.Eta = 1.6592F
                End If
            End If

        End If

        ' Spectrum and preset are read only from files of version 1.4 or later; older files keep
        ' the default preset apart from the scalar eta.
        If m_FileVersion >= 1.4F Then

            If Not Attributes.Contains("interface_eta_spectrum") Then

                Value = Attributes.Read("interface_eta_spectrum", False)
                ' An empty spectrum object serves only as the target for parsing the stored
                ' string.
                Dim emptySpectrum As New PiecewiseLinearSpectrum(True) 'Just for creating an empty spectrum so I can parse a string.
                If Not Value Is Nothing Then
                    m_InterfacePresets.EtaSpectrum = emptySpectrum.Parse(Value, File.FileManager.EngCultureInfo)
                End If

            End If

            ' Read after eta and spectrum, so the preset is the last of the three to be applied to
            ' m_InterfacePresets.
            If Not Attributes.Contains("interface_preset") Then
                Value = Attributes.Read("interface_preset", False)
                If Value IsNot Nothing Then
                    m_InterfacePresets.Presets = DirectCast([Enum].Parse(GetType(Dielectric.DielectricPresetsEnum), Value), Dielectric.DielectricPresetsEnum)
                End If
            End If

        End If


        ' Attributes that are absent leave the values set by Initialize, so maxdepth stays 10 and
        ' nsamples stays 1.
        If Not Attributes.Contains("maxdepth") Then
            Value = Attributes.Read("maxdepth", False)
            If Not Value Is Nothing Then m_maxdepth = Integer.Parse(Value)
        End If

        If Not Attributes.Contains("nsamples") Then
            Value = Attributes.Read("nsamples", False)
            If Not Value Is Nothing Then m_nsamples = Integer.Parse(Value)
        End If

        ' Boolean.Parse ignores case, so both the lowercased form written here and "True" are
        ' accepted.
        If Not Attributes.Contains("remap_roughness") Then
            Value = Attributes.Read("remap_roughness", False)
            If Not Value Is Nothing Then m_RemapRoughness = Boolean.Parse(Value)
        End If

        If Not Attributes.Contains("custom_alpha") Then
            Value = Attributes.Read("custom_alpha", False)
            If Not Value Is Nothing Then m_CustomAlpha = Boolean.Parse(Value)
        End If

        ' The base reads its attributes last, the reverse of the order in WriteAttributes.
        MyBase.ReadAttributes(Attributes)

    End Sub
#End Region

#End Region

#End Region

End Class

End Namespace
