' Renders a transparent dielectric material, such as glass or water, whose Fresnel reflectance
' decides how light is split between specular reflection and transmission. Index of refraction
' values come from a shared preset object. Two roughness maps feed both the microfacet BxDF and
' the environment lookups. The transparent scanline path builds shading in a fixed order: bump the
' normal, add the lights and the reflected environment color, get the energy weights, then blend
' with a background that may be replaced by a refracted environment lookup. Loading and saving
' store either a named preset or custom eta values, plus the roughness flags, and register the
' versioned XML schemas.
Imports BELSAZO.BRDF
Imports BELSAZO.Map
Imports BELSAZO.Color
Imports BELSAZO.Instance
Imports BELSAZO.Node.Connection
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports BELSAZO.Properties.Presets
Imports System.Drawing.Design

Namespace Material

''' <summary>
''' Hidden members are marked per property, so the grid shows the roughness maps, the preset and the
''' eta values, and hides ColorMap.
''' </summary>
<Browsable(True)> _
Public Class Dielectric
    Inherits NewMaterial

    ''' <summary>
    ''' Custom is -1 and no member has the value 0. The Description texts are only display labels:
    ''' WriteAttributes stores the member name through Enum.GetName, so Glass_SF5 is written, not
    ''' "Glass F5".
    ''' </summary>
    Public Enum DielectricPresetsEnum

        Custom = -1

        <Description("Air")> _
        Air = 1

        <Description("Diamond")> _
        Diamond = 2

        <Description("Glass BK7 Crown")> _
        Glass_BK7_Crown = 3

        <Description("Glass BAF10 Flint")> _
        Glass_BAF10_Flint = 4

        <Description("Glass FK51A")> _
        Glass_FK51A = 5

        <Description("Glass LASF9")> _
        Glass_LASF9 = 6

        <Description("Glass F5")> _
        Glass_SF5 = 7

        <Description("Glass F10")> _
        Glass_SF10 = 8

        <Description("Glass F11")> _
        Glass_SF11 = 9

        <Description("Glass soda-lime")> _
        Glass_soda_lime = 10

        <Description("Ice")> _
        Ice = 11

        <Description("Quartz")> _
        Quartz = 12

        <Description("Plastic")> _
        Plastic = 13

        <Description("Sapphire")> _
        Sapphire = 14

        <Description("Silicon")> _
        Silicon = 15

        <Description("Water")> _
        Water = 16

    End Enum

    ''' <summary>
    ''' Holds the preset choice together with its eta and eta spectrum. The eta and EtaSpectrum
    ''' properties, Fresnel, GetBxDF and serialization all read through this one object, so
    ''' replacing it changes all of them at once.
    ''' </summary>
    Private WithEvents m_DielectricPresets As DielectricPresetsType

    ''' <summary>
    ''' Initialize expects m_OpacityMap and m_colMap to exist already, because it uses them without
    ''' creating them.
    ''' </summary>
    Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Sets this material's defaults. Clear calls it again after the base reset, so every step must
    ''' be safe to repeat on an object that already has maps.
    ''' </summary>
    Private Sub Initialize()
        Try

            ' A white opacity input with intensity 0.01 gives kT = 1 - 0.01 = 0.99 in
            ' UseEnergyPreserving, so a new material starts almost fully transmissive.
            m_OpacityMap.InConnection.SetValue(ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 255, 255)))

            m_OpacityMap.Intensity = 0.01

            ' A new material defaults to the soda-lime glass preset.
            m_DielectricPresets = New DielectricPresetsType(DielectricPresetsEnum.Glass_soda_lime)

            ' On a repeat call the old map is removed from the map collection and disposed first,
            ' so the collection never holds two "RoughnessU" entries.
            If m_RoughnessUMap IsNot Nothing Then
                m_colMap.Remove("RoughnessU")
                m_RoughnessUMap.Dispose()
                m_RoughnessUMap = Nothing
            End If
            ' The map is registered under the "di" prefix, the same prefix SetSchemas gives the
            ' Dielectric schema, so the map is written and read within this class's namespace.
            m_RoughnessUMap = DirectCast(m_colMap.Add(New Map.Single(), New XML.NameSpace("di", "BELSAZO.Material.Dielectric"), "RoughnessU"), Map.Single)
            ' A roughness intensity of 0.25 is the starting value that GetBxDF reads and then
            ' clamps to the range 0 to 1.
            m_RoughnessUMap.Intensity = 0.25

            If m_RoughnessVMap IsNot Nothing Then
                m_colMap.Remove("RoughnessV")
                m_RoughnessVMap.Dispose()
                m_RoughnessVMap = Nothing
            End If
            m_RoughnessVMap = DirectCast(m_colMap.Add(New Map.Single(), New XML.NameSpace("di", "BELSAZO.Material.Dielectric"), "RoughnessV"), Map.Single)
            m_RoughnessVMap.Intensity = 0.25

            ' Both flags start off, so roughness values reach the BxDF unchanged until
            ' RemapRoughness is set.
            m_RemapRoughness = False
            m_CustomAlpha = False

        Catch ex As System.Exception
            ' Any failure is wrapped in the program's own exception type, so callers only have to
            ' catch that one type.
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base Clear runs first and Initialize second, so this class's defaults win over whatever
    ''' the base reset leaves behind.
    ''' </summary>
    Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Owned maps are disposed only when disposing is True, but the references are cleared in both
    ''' cases. m_Disposed guards against a second run of this block, and the base Dispose is still
    ''' called every time.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If m_RoughnessUMap IsNot Nothing Then m_RoughnessUMap.Dispose()
                If m_RoughnessVMap IsNot Nothing Then m_RoughnessVMap.Dispose()
            End If
            m_RoughnessUMap = Nothing
            m_RoughnessVMap = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Hidden from the property grid because this material takes its color from the opacity map,
    ''' not from ColorMap.
    ''' </summary>
    <Browsable(False)> _
    Overrides ReadOnly Property ColorMap() As Map.Color
        Get
            Return m_ColorMap
        End Get
    End Property

    ''' <summary>
    ''' Roughness along the U direction. It is clamped to the range 0 to 1 in GetBxDF and passed raw
    ''' to Conductor.ScanlineEnvMapColor.
    ''' </summary>
    Protected m_RoughnessUMap As Map.Single
    <Category("Maps")> _
    ReadOnly Property RoughnessUMap() As Map.Single
        Get
            Return m_RoughnessUMap
        End Get
    End Property

    Protected m_RoughnessVMap As Map.Single
    <Category("Maps")> _
    ReadOnly Property RoughnessVMap() As Map.Single
        Get
            Return m_RoughnessVMap
        End Get
    End Property

    ''' <summary>
    ''' The converter and editor let the property grid show and pick the presets. Setting this
    ''' property replaces the whole object, so eta and EtaSpectrum then read from the new one.
    ''' </summary>
    <Category("Maps")> _
    <TypeConverter(GetType(Properties.Presets.PresetsConverter))> _
    <Editor(GetType(Properties.Presets.PresetsEditor), GetType(UITypeEditor))> _
    Property DielectricPresets() As DielectricPresetsType
        Set(ByVal value As DielectricPresetsType)
            m_DielectricPresets = value
        End Set
        Get
            Return m_DielectricPresets
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the preset object directly, so it throws if DielectricPresets has been set
    ''' to Nothing.
    ''' </summary>
    Property eta() As Single
        Set(ByVal value As Single)
            m_DielectricPresets.Eta = value
        End Set
        Get
            Return m_DielectricPresets.Eta
        End Get
    End Property

    Property EtaSpectrum() As PiecewiseLinearSpectrum
        Set(ByVal value As PiecewiseLinearSpectrum)
            m_DielectricPresets.EtaSpectrum = value
        End Set
        Get
            Return m_DielectricPresets.EtaSpectrum
        End Get
    End Property

    ''' <summary>
    ''' When True, GetBxDF converts the clamped roughness values to an alpha value through
    ''' TrowbridgeReitzDistribution_RoughnessToAlpha.
    ''' </summary>
    Private m_RemapRoughness As Boolean
    Public Property RemapRoughness() As Boolean
        Set(ByVal value As Boolean)
            m_RemapRoughness = value
        End Set
        Get
            Return m_RemapRoughness
        End Get
    End Property

    ''' <summary>
    ''' Passed to the roughness-to-alpha conversion and to the environment lookups. In GetBxDF it
    ''' has an effect only while RemapRoughness is True.
    ''' </summary>
    Private m_CustomAlpha As Boolean
    Public Property CustomAlpha() As Boolean
        Set(ByVal value As Boolean)
            m_CustomAlpha = value
        End Set
        Get
            Return m_CustomAlpha
        End Get
    End Property

    ''' <summary>
    ''' DColor is always returned as zero: a dielectric here has no diffuse term. SColor sums BRDF
    ''' times light intensity over the lights that give a strictly positive intensity. A Nothing
    ''' light array returns both colors as zero.
    ''' </summary>
    Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As ColorF)

        Dim LightIntens As ColorF = ColorF.Zero
        Dim L As ColorF = ColorF.Zero
        Dim BRDF As ColorF = ColorF.Zero
        DColor = ColorF.Zero
        SColor = ColorF.Zero

        If arLights Is Nothing Then Exit Sub

        For LightIndex As Integer = 0 To arLights.Length - 1
            LightIntens = arLights(LightIndex).Get_SurfaceLight(r_RenderSession)
            If LightIntens.CheckPositiveNoZero Then
                ' The BRDF is fetched again for each light, after that light's Get_SurfaceLight
                ' call.
                Me.Get_SurfaceBRDF(r_RenderSession, BRDF)
                BRDF = BRDF * LightIntens
                SColor = SColor + BRDF
            End If
        Next

    End Sub

    ''' <summary>
    ''' The opaque scanline path contributes nothing. This material's shading is produced in
    ''' Get_SurfaceScanLineTransparent.
    ''' </summary>
    Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As ColorF
        Return ColorF.Zero
    End Function

    ''' <summary>
    ''' Produces the final transparent color. BackGround is ByRef and may be replaced by a refracted
    ''' environment color, so the caller sees the changed value. arLights must not be Nothing,
    ''' because its Length is read directly.
    ''' </summary>
    Overrides Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As ColorF, ByRef arLights() As Instance.Light) As ColorF

        Dim DColor As ColorF = ColorF.Zero
        Dim SColor As ColorF = ColorF.Zero

        ' Each call starts with a new BSDF in the session, so no scattering state carries over
        ' from the previous pixel.
        r_RenderSession.BxDF = New BSDF()

        r_RenderSession.N.Normalize()
        ' The normal is saved before bumping, so NOld keeps the geometric normal while N carries
        ' the bumped one.
        r_RenderSession.NOld = r_RenderSession.N

        ' Bump is applied only when it has a positive intensity and a linked input. The sum is
        ' normalized again because adding the map offset changes the length.
        If m_BumpMap.Intensity > 0.0F AndAlso m_BumpMap.InConnectionLinked IsNot Nothing Then
            Dim NMap As Point3D = m_BumpMap.Get_Value(r_RenderSession)
            r_RenderSession.N += NMap
            r_RenderSession.N.Normalize()
        End If

        ' Shadows are evaluated before the lights, so Get_SurfaceLights sees the shadow state for
        ' this point.
        If arLights.Length > 0 Then
            Me.Get_ShadowScanLine(r_RenderSession, arLights)
            Me.Get_SurfaceLights(r_RenderSession, arLights, DColor, SColor)
        Else
            DColor = ColorF.Zero
            SColor = ColorF.Zero
        End If

        Dim EnvMapColor As ColorF = ColorF.Zero

        ' The reflection is computed on a cloned session, so changing Ray and V for the lookup
        ' leaves the caller's view ray intact for the refraction step below.
        If r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing Then
            Dim EnvRS = r_RenderSession.Clone
            ' The reflection is built from a Dummy ray at the origin along the view direction, so
            ' only its direction matters. EnvRS.V is then set to the reflected direction.
            EnvRS.Ray = New Ray(Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)
            Dim Reflection_Ray As Ray = Ray.Reflection(EnvRS)
            EnvRS.Ray = Reflection_Ray
            EnvRS.V = Reflection_Ray.D
            ' The environment lookup is shared with the Conductor material and uses the same
            ' roughness maps and flags, so rough glass blurs its reflections the same way.
            EnvMapColor = Conductor.ScanlineEnvMapColor(EnvRS, Me.m_RoughnessUMap, Me.m_RoughnessVMap, m_RemapRoughness, m_CustomAlpha, 1.0F)
        End If

        SColor += EnvMapColor

        Dim kD As Single = 0
        Dim kS As Single = 0
        Dim kT As ColorF = ColorF.Null

        ' kD and kS scale the diffuse and specular sums, and kT is the blend weight toward the
        ' background in the final line.
        Me.UseEnergyPreserving(r_RenderSession, kD, kS, kT)
        DColor *= kD
        SColor *= kS

        ' Refraction is looked up only when an environment map is linked and ZValue equals this
        ' exact constant. Any other ZValue keeps the BackGround the caller passed. The
        ' non-short-circuit And evaluates both sides.
        If r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing And ZValue = -1.6947395E+38F Then
            ' Ray.Refraction gets 1.0003 as the first index and the preset's eta as the second.
            Dim Refraction_Ray As Ray = Ray.Refraction(r_RenderSession, False, 1.0003F, m_DielectricPresets.Eta)
            Dim EnvRS = r_RenderSession.Clone
            EnvRS.Ray = Refraction_Ray
            EnvRS.V = Refraction_Ray.D
            BackGround = Conductor.ScanlineEnvMapColor(EnvRS, Me.m_RoughnessUMap, Me.m_RoughnessVMap, m_RemapRoughness, m_CustomAlpha, 1.0F)
        End If

        ' DColor is zero after Get_SurfaceLights, so the result is mostly the background weighted
        ' by kT plus the reflected specular and environment light.
        Return ColorF.Blend(DColor, BackGround, kT) + SColor

    End Function

    ''' <summary>
    ''' Gives a dielectric reflectance in the range 0 to 1 from the index sIOR and the cosine C. A
    ''' negative radicand sets tsq to 1 instead of taking a square root. Example: sIOR = 1.5, C = 1
    ''' gives tsq = sqrt(2.25) = 1.5, rs = 0.25 / 6.25 = 0.04, rp = 1.5 / 1.5 = 1, result 0.04 × 2 ×
    ''' 0.5 = 0.04.
    ''' </summary>
    Private Function FresnelDielectric(ByVal sIOR As Single, ByVal C As Single) As Single

        Dim tsq As Single = sIOR * sIOR + C * C - 1.0F
        ' Math.Sqrt returns a Double, which is narrowed back into the Single tsq.
        If tsq < 0 Then tsq = 1 Else tsq = Math.Sqrt(tsq)

        Dim rs As Single = (tsq - C) * (tsq - C) / ((tsq + C) * (tsq + C))
        Dim rp As Single = (C * (tsq + C) - 1) / (C * (tsq - C) + 1)

        ' The clamp keeps the value in the range 0 to 1 at extreme angles and indices, where rs
        ' and rp can grow.
        Return Clamp(rs * (1 + rp * rp) * 0.5F, 0.0F, 1.0F)

    End Function

    ''' <summary>
    ''' The absolute cosine makes a hit from inside the surface give the same reflectance as one
    ''' from outside. This uses the single eta value, not the spectral one that GetBxDF uses.
    ''' </summary>
    Private Function Fresnel(ByVal r_RenderSession As RenderSession) As Single
        Dim _N As Point3D = r_RenderSession.N
        _N.Normalize()
        Dim _V As Point3D = r_RenderSession.V
        _V.Normalize()
        Dim c As Single = (Math.Abs(_N.DOT(_V)))
        Return FresnelDielectric(m_DielectricPresets.Eta, c)
    End Function

    ''' <summary>
    ''' Weights are rescaled only when their sum is above 1; a sum at or below 1 leaves them
    ''' unchanged. Example: kD = 0, kS = 0.6, kT = 0.8 gives a sum of 1.4 and a factor of about
    ''' 0.714, so kS ≈ 0.43 and kT ≈ 0.57.
    ''' </summary>
    Private Sub GetEnergyPreserving(ByRef kD As Single, ByRef kS As Single, ByRef kT As Single)
        Dim kSum As Single
        kSum = kD + kS + kT
        If Not (kSum <= 1 OrElse kSum = 0) Then
            kSum = 1.0F / kSum
            kD *= kSum
            kS *= kSum
            kT *= kSum
        End If
    End Sub

    ''' <summary>
    ''' Writes only S, kT, mT and T; the other ByRef arguments keep the values the caller passed.
    ''' With the default opacity intensity of 0.01 and a Fresnel value of 0.04, the sum 0.04 + 0.99
    ''' = 1.03 is rescaled to S ≈ 0.039 and kT ≈ 0.961.
    ''' </summary>
    Overloads Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As ColorF)

        S = Fresnel(r_RenderSession)
        kT = 1.0F - m_OpacityMap.Intensity
        Dim kSum As Single = 0.0F
        ' A zero local takes the diffuse slot, so only the Fresnel value and the transmission
        ' share the budget.
        GetEnergyPreserving(kSum, S, kT)
        ' The cast relies on GetBxDF below always returning a BRDF.Dielectric.
        Dim bxdf As BRDF.Dielectric = CType(GetBxDF(r_RenderSession), BRDF.Dielectric)

        mT = bxdf.color_NoIntensity
        ' The opacity map's attributes are applied with weight 1 - kT to the color without
        ' intensity, which gives the transmitted tint T.
        T = m_OpacityMap.ApplyMapAttributes(mT, 1.0F - kT)

    End Sub

    ''' <summary>
    ''' Builds a new BRDF.Dielectric for the current shading point. Eta comes from the preset's
    ''' spectral lookup for this session, and roughness comes from both maps, clamped to the range 0
    ''' to 1 and optionally remapped to alpha.
    ''' </summary>
    Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BxDF_Type
        Dim eta As Single = m_DielectricPresets.getSpectralEta(r_RenderSession)
        Dim u_roughness As Single = Clamp(m_RoughnessUMap.Get_Value(r_RenderSession), 0, 1)
        Dim v_roughness As Single = Clamp(m_RoughnessVMap.Get_Value(r_RenderSession), 0, 1)

        If m_RemapRoughness Then
            u_roughness = BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(u_roughness, m_CustomAlpha)
            v_roughness = BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(v_roughness, m_CustomAlpha)
        End If

        ' The opacity color is passed both with and without its intensity, together with the raw
        ' intensity, so the BxDF can use either form.
        Dim color As ColorF = ColorF.FromColorMapFun(m_OpacityMap, r_RenderSession)
        Dim color_NoIntensity As ColorF = ColorF.FromColorMapNoIntensityFun(m_OpacityMap, r_RenderSession)
        Dim intensity As Single = m_OpacityMap.Intensity

        Return _
        New BRDF.Dielectric(r_RenderSession,
                       u_roughness,
                       v_roughness,
                       eta,
                       color,
                       color_NoIntensity,
                       intensity)

    End Function

    Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))

        ' Registers five versions of the Dielectric schema, newest first: 1.4, 1.3, 1.2, 1.1 and
        ' 1.0, all under the "di" prefix.
        Dim CurrentSchema As XML.SchemaType
        '##########################################################################################################################
        CurrentSchema = New XML.SchemaType("BELSAZO.Material.Dielectric", "Schemas/BELSAZO.Material.Dielectric.v1.4.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.4, "di")
        CurrentSchema.InnerSchemas = New List(Of XML.SchemaType)
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, "mat"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "su"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        Schemas.Add(CurrentSchema)
        '##########################################################################################################################
        CurrentSchema = New XML.SchemaType("BELSAZO.Material.Dielectric", "Schemas/BELSAZO.Material.Dielectric.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, "di")
        CurrentSchema.InnerSchemas = New List(Of XML.SchemaType)
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, "mat"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "su"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        Schemas.Add(CurrentSchema)
        '##########################################################################################################################
        CurrentSchema = New XML.SchemaType("BELSAZO.Material.Dielectric", "Schemas/BELSAZO.Material.Dielectric.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "di")
        CurrentSchema.InnerSchemas = New List(Of XML.SchemaType)
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, "mat"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "su"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        Schemas.Add(CurrentSchema)
        '##########################################################################################################################
        CurrentSchema = New XML.SchemaType("BELSAZO.Material.Dielectric", "Schemas/BELSAZO.Material.Dielectric.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "di")
        CurrentSchema.InnerSchemas = New List(Of XML.SchemaType)
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, "mat"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "su"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        Schemas.Add(CurrentSchema)
        '##########################################################################################################################
        CurrentSchema = New XML.SchemaType("BELSAZO.Material.Dielectric", "Schemas/BELSAZO.Material.Dielectric.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "di")
        CurrentSchema.InnerSchemas = New List(Of XML.SchemaType)
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, "mat"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "su"))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        Schemas.Add(CurrentSchema)
        '##########################################################################################################################
    End Sub

    ''' <summary>
    ''' The base attributes are written first. A Custom preset saves the eta values themselves; any
    ''' other preset saves only its enum name, so on load the values come from the preset.
    ''' </summary>
    Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)

        MyBase.WriteAttributes(Attributes)
        Dim NewAttribute As XML.Attribute

        If m_DielectricPresets.Presets = DielectricPresetsEnum.Custom Then
            NewAttribute = New XML.Attribute("eta", m_DielectricPresets.Eta.ToString(BELSAZO.File.FileManager.EngCultureInfo))
            Attributes.Add(NewAttribute)
            ' The spectrum text is written in the English culture and lowercased, the same culture
            ' PiecewiseLinearSpectrum.Parse uses when reading it back.
            NewAttribute = New XML.Attribute("eta_spectrum", m_DielectricPresets.EtaSpectrum.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower)
            Attributes.Add(NewAttribute)
        Else
            NewAttribute = New XML.Attribute("preset", System.Enum.GetName(GetType(DielectricPresetsEnum), CType(m_DielectricPresets.Presets, DielectricPresetsEnum)))
            Attributes.Add(NewAttribute)
        End If

        ' Booleans are written as "true" or "false". Boolean.Parse in ReadAttributes accepts
        ' either case.
        NewAttribute = New XML.Attribute("remap_roughness", m_RemapRoughness.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower)
        Attributes.Add(NewAttribute)

        NewAttribute = New XML.Attribute("custom_alpha", m_CustomAlpha.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower)
        Attributes.Add(NewAttribute)

    End Sub

    ''' <summary>
    ''' Each attribute is read only if its Contains check returns False and Read returns a value.
    ''' The base attributes are read last, after this class has set its own fields.
    ''' </summary>
    Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)

        Dim Value As String

        If Not Attributes.Contains("eta") Then
            Value = Attributes.Read("eta", False)
            If Value IsNot Nothing Then
                m_DielectricPresets.Eta = Single.Parse(Value, BELSAZO.File.FileManager.EngCultureInfo)
                ' In files older than version 1.2, an eta of exactly 2.0 is replaced with 1.6592.
                ' Every eta read here also resets EtaSpectrum to a new
                ' PiecewiseLinearSpectrum(True).
                If m_DielectricPresets.Eta = 2.0F And m_FileVersion < 1.2F Then m_DielectricPresets.Eta = 1.6592
                m_DielectricPresets.EtaSpectrum = New PiecewiseLinearSpectrum(True)
            End If
        End If

        ' Files before version 1.3 have no spectrum or preset attributes, so the preset keeps its
        ' current value.
        If m_FileVersion >= 1.3F Then

            If Not Attributes.Contains("eta_spectrum") Then
                Value = Attributes.Read("eta_spectrum", False)
                Dim sEta = New PiecewiseLinearSpectrum(True)
                If Value IsNot Nothing Then
                    m_DielectricPresets.EtaSpectrum = sEta.Parse(Value, BELSAZO.File.FileManager.EngCultureInfo)
                End If
            End If

            If Not Attributes.Contains("preset") Then
                Value = Attributes.Read("preset", False)
                If Value IsNot Nothing Then
                    ' Enum.Parse is case-sensitive here and throws ArgumentException for a name
                    ' that is not a DielectricPresetsEnum member.
                    m_DielectricPresets.Presets = DirectCast(System.Enum.Parse(GetType(DielectricPresetsEnum), Value), DielectricPresetsEnum)
                End If
            End If

        End If

        If Not Attributes.Contains("remap_roughness") Then
            Value = Attributes.Read("remap_roughness", False)
            If Value IsNot Nothing Then
                ' Boolean.Parse throws FormatException for any text other than true or false, in
                ' any case.
                m_RemapRoughness = Boolean.Parse(Value)
            End If
        End If

        If Not Attributes.Contains("custom_alpha") Then
            Value = Attributes.Read("custom_alpha", False)
            If Value IsNot Nothing Then
                m_CustomAlpha = Boolean.Parse(Value)
            End If
        End If

        MyBase.ReadAttributes(Attributes)

    End Sub

End Class

End Namespace
