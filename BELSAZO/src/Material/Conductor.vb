' Defines a metal (conductor) material: it owns two roughness maps and two color maps for the
' complex index of refraction (eta and k), plus a preset object that holds the eta and k values
' and spectra. The scanline path first bends the normal with the bump map. It then sums light
' contributions through the inherited surface BRDF and adds an environment reflection blurred by
' roughness. Finally it scales that sum by the color map and by a Fresnel term computed from the
' Eta and K maps. GetBxDF builds a BRDF.Conductor from the same roughness and color and from the
' preset's spectral eta and k. Initialize creates the maps and runs from both the constructor and
' Clear, Dispose releases them, and WriteAttributes and ReadAttributes persist either the preset
' choice or custom eta and k, along with the two roughness flags.
#Region "Imports"

Imports System.Xml.XPath

Imports BELSAZO.Node.Connection
Imports BELSAZO.Color
Imports BELSAZO.Map
Imports BELSAZO.Exception

Imports BELSAZO.Properties.Presets

#End Region

Namespace Material

    <System.ComponentModel.Browsable(True)>
    Public Class Conductor
        Inherits BELSAZO.Material.NewMaterial

#Region "Variables"

        ''' <summary>
        ''' Roughness along the U and V directions; every read clamps them to 0..1, and Initialize
        ''' gives both an intensity of 0.25.
        ''' </summary>
        Protected m_RoughnessUMap As Map.Single
        Protected m_RoughnessVMap As Map.Single

        ''' <summary>
        ''' When True, ScanlineEnvMapColor and GetBxDF pass each clamped roughness through
        ''' BRDF.Conductor.TrowbridgeReitzDistribution_RoughnessToAlpha before using it.
        ''' </summary>
        Private m_RemapRoughness As Boolean

        ''' <summary>
        ''' Only passed as the second argument of that remap, so it has no effect while
        ''' m_RemapRoughness is False.
        ''' </summary>
        Private m_CustomAlpha As Boolean

        ''' <summary>
        ''' Holds the preset choice and the eta/k values and spectra; the eta, EtaSpectrum, k and
        ''' KSpectrum properties forward to it, so it must not be Nothing when they are used.
        ''' </summary>
        Private WithEvents m_ConductorPresets As ConductorPresetsType

        ''' <summary>
        ''' Declared WithEvents so the onMapValueChanged handlers at the end of the class copy each
        ''' new value into m_ConductorPresets; reassigning these fields in Initialize moves the
        ''' handler to the new map instance.
        ''' </summary>
        Protected WithEvents m_EtaMap As Map.Color
        Protected WithEvents m_KMap As Map.Color

#End Region

#Region "Enumerations"

        ''' <summary>
        ''' Preset names are written to and read from the "preset" attribute with Enum.GetName and
        ''' Enum.Parse, so renaming a member changes the saved text and makes files holding the old
        ''' name fail to parse; Custom (-1) instead stores raw eta/k values, and no member uses 0.
        ''' </summary>
        Public Enum ConductorPresetsEnum As Integer
            Custom = -1

            ''' <summary>
            ''' The Description texts are only display strings; saving uses the member names, not
            ''' these texts.
            ''' </summary>
            <System.ComponentModel.Description("Aluminium (Al)")>
            Aluminium = 1

            <System.ComponentModel.Description("Brass (CuZn)")>
            Brass = 2

            <System.ComponentModel.Description("Copper (Cu)")>
            Copper = 3

            <System.ComponentModel.Description("Gold (Au)")>
            Gold = 4

            <System.ComponentModel.Description("Iron (Fe)")>
            Iron = 5

            <System.ComponentModel.Description("Lead (Pb)")>
            Lead = 6

            <System.ComponentModel.Description("Magnesium (MgO)")>
            Magnesium = 7

            <System.ComponentModel.Description("Mercury (Hg)")>
            Mercury = 8

            <System.ComponentModel.Description("Platinum (Pt)")>
            Platinum = 9

            <System.ComponentModel.Description("Silver (Ag)")>
            Silver = 10

            <System.ComponentModel.Description("Titanium (Ti)")>
            Titanium = 11
        End Enum

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()

            Me.Initialize()
        End Sub

#End Region

#Region "Initialize"

        ''' <summary>
        ''' Builds this class's maps and resets its defaults; because Clear also runs it on a live
        ''' object, each map already present is removed from m_colMap by its key and disposed before
        ''' a new one is added under the same key, so no stale map stays registered. Any exception
        ''' is rewrapped in Exception.Exception.
        ''' </summary>
        Private Sub Initialize()

            Try

                ' VALUES

                Me.m_ColorMap.InConnection.SetValue(ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 255, 255)))

                If Me.m_RoughnessUMap IsNot Nothing Then
                    Me.m_colMap.Remove("RoughnessU") : Me.m_RoughnessUMap.Dispose() : Me.m_RoughnessUMap = Nothing
                End If
                ' The "co" prefix used for these map keys is the same prefix given to the
                ' Conductor schema entries in SetSchemas.
                Me.m_RoughnessUMap = Me.m_colMap.Add(New Map.Single(), New XML.NameSpace("co", "BELSAZO.Material.Conductor"), "RoughnessU", Nothing)
                ' If both roughness maps evaluate to 0.25 and no remap is on, ScanlineEnvMapColor
                ' computes smoothness 1 - (0.25 + 0.25) / 2 = 0.75.
                Me.m_RoughnessUMap.Intensity = 0.25F

                If Me.m_RoughnessVMap IsNot Nothing Then
                    Me.m_colMap.Remove("RoughnessV") : Me.m_RoughnessVMap.Dispose() : Me.m_RoughnessVMap = Nothing
                End If
                Me.m_RoughnessVMap = Me.m_colMap.Add(New Map.Single(), New XML.NameSpace("co", "BELSAZO.Material.Conductor"), "RoughnessV", Nothing)
                Me.m_RoughnessVMap.Intensity = 0.25F

                If Me.m_EtaMap IsNot Nothing Then
                    Me.m_colMap.Remove("Eta") : Me.m_EtaMap.Dispose() : Me.m_EtaMap = Nothing
                End If
                Me.m_EtaMap = Me.m_colMap.Add(New Map.Color(), New XML.NameSpace("co", "BELSAZO.Material.Conductor"), "Eta", Nothing)
                ' With CanSave off for Eta and K, their values are persisted through
                ' WriteAttributes, which writes eta and k from the presets only when the preset is
                ' Custom.
                Me.m_EtaMap.CanSave = False

                If Me.m_KMap IsNot Nothing Then
                    Me.m_colMap.Remove("K") : Me.m_KMap.Dispose() : Me.m_KMap = Nothing
                End If
                Me.m_KMap = Me.m_colMap.Add(New Map.Color(), New XML.NameSpace("co", "BELSAZO.Material.Conductor"), "K", Nothing)
                Me.m_KMap.CanSave = False


                Me.m_RemapRoughness = False
                Me.m_CustomAlpha = False

                ' Every Initialize, and so every Clear, replaces the presets object with a fresh
                ' Silver preset, discarding any custom eta/k values.
                Me.m_ConductorPresets = New ConductorPresetsType(ConductorPresetsEnum.Silver)

            Catch Ex As System.Exception
                Throw New Exception.Exception(Ex)
            End Try

        End Sub

        ''' <summary>
        ''' Base state is cleared first, then Initialize rebuilds this class's maps, flags and
        ''' presets; errors are rewrapped as in Initialize.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                Call MyBase.Clear()

                Call Me.Initialize()
            Catch Ex As System.Exception
                Throw New Exception.Exception(Ex)
            End Try
        End Sub

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Maps are disposed only on an explicit dispose (disposing True), but the fields are set
        ''' to Nothing in both cases; the base Dispose always runs, and m_Disposed being set
        ''' afterwards makes a repeat call skip this class's part.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Me.m_Disposed = False Then
                If disposing = True Then
                    If Me.m_RoughnessUMap IsNot Nothing Then Me.m_RoughnessUMap.Dispose()
                    If Me.m_RoughnessVMap IsNot Nothing Then Me.m_RoughnessVMap.Dispose()

                    If Me.m_EtaMap IsNot Nothing Then Me.m_EtaMap.Dispose()
                    If Me.m_KMap IsNot Nothing Then Me.m_KMap.Dispose()

                End If

                Me.m_RoughnessUMap = Nothing
                Me.m_RoughnessVMap = Nothing

                Me.m_EtaMap = Nothing
                Me.m_KMap = Nothing
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#End Region

#Region "Propertys"

        ''' <summary>
        ''' Hidden from the property grid; gives read-only access to the inherited m_OpacityMap.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property OpacityMap() As Map.Color
            Get
                Return Me.m_OpacityMap
            End Get
        End Property

        <System.ComponentModel.Category("Maps")>
        Public ReadOnly Property RoughnessUMap As Map.Single
            Get
                Return Me.m_RoughnessUMap
            End Get
        End Property

        <System.ComponentModel.Category("Maps")>
        Public ReadOnly Property RoughnessVMap As Map.Single
            Get
                Return Me.m_RoughnessVMap
            End Get
        End Property

        ''' <summary>
        ''' The converter and editor types control how the preset is shown and edited in a property
        ''' grid; the setter stores the given object as is, so the shortcut properties below then
        ''' read and write that same object.
        ''' </summary>
        <System.ComponentModel.Category("Maps")>
        <System.ComponentModel.TypeConverter(GetType(PresetsConverter))>
        <System.ComponentModel.Editor(GetType(PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property ConductorPresets() As ConductorPresetsType
            Get
                Return Me.m_ConductorPresets
            End Get
            Set(value As ConductorPresetsType)
                Me.m_ConductorPresets = value
            End Set
        End Property

#End Region

#Region "Shortcuts"

        ''' <summary>
        ''' These shortcuts forward to m_ConductorPresets and keep no state of their own; the eta
        ''' and k setters change the presets but not m_EtaMap or m_KMap.
        ''' </summary>
        Public Property eta As ColorF
            Get
                Return Me.m_ConductorPresets.Eta
            End Get
            Set(value As ColorF)
                Me.m_ConductorPresets.Eta = value
            End Set
        End Property
        Public Property EtaSpectrum As PiecewiseLinearSpectrum
            Get
                Return Me.m_ConductorPresets.EtaSpectrum
            End Get
            Set(value As PiecewiseLinearSpectrum)
                Me.m_ConductorPresets.EtaSpectrum = value
            End Set
        End Property

        Public Property k As ColorF
            Get
                Return Me.m_ConductorPresets.K
            End Get
            Set(value As ColorF)
                Me.m_ConductorPresets.K = value
            End Set
        End Property
        Public Property KSpectrum As PiecewiseLinearSpectrum
            Get
                Return Me.m_ConductorPresets.KSpectrum
            End Get
            Set(value As PiecewiseLinearSpectrum)
                Me.m_ConductorPresets.KSpectrum = value
            End Set
        End Property

#End Region

#Region "Properties"

        Public Property RemapRoughness As Boolean
            Get
                Return Me.m_RemapRoughness
            End Get
            Set(ByVal value As Boolean)
                Me.m_RemapRoughness = value
            End Set
        End Property

        Public Property CustomAlpha As Boolean
            Get
                Return Me.m_CustomAlpha
            End Get
            Set(ByVal value As Boolean)
                Me.m_CustomAlpha = value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Accumulates only the specular part: DColor is reset to zero and left there, while SColor
        ''' sums, over the lights, each light's surface contribution times the value Get_SurfaceBRDF
        ''' puts in BRDF. A Nothing array returns both outputs as zero, and a light whose
        ''' contribution fails CheckPositiveNoZero is skipped without evaluating the BRDF.
        ''' </summary>
        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession,
                                      ByRef arLights() As Instance.Light,
                                      ByRef DColor As ColorF, ByRef SColor As ColorF)

            Dim SL As ColorF
            Dim BRDF As ColorF = ColorF.Zero
            Dim ML As ColorF = ColorF.Zero
            DColor = ColorF.Zero
            SColor = ColorF.Zero

            If arLights Is Nothing Then Return

            For IndexLight As Integer = 0 To arLights.Length - 1
                SL = arLights(IndexLight).Get_SurfaceLight(r_RenderSession)
                If SL.CheckPositiveNoZero() = False Then Continue For
                Call Me.Get_SurfaceBRDF(r_RenderSession, BRDF)
                BRDF *= SL : SColor += BRDF
            Next

        End Sub

        ''' <summary>
        ''' Produces the scanline color for a hit in four steps: normal preparation and bump, the
        ''' light sum, the environment reflection, then scaling by the color map and the Fresnel
        ''' factor S. Unlike Get_SurfaceLights, it reads arLights.Length directly, so callers must
        ''' pass an empty array rather than Nothing when there are no lights.
        ''' </summary>
        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession,
                                              ByRef arLights() As Instance.Light) As ColorF

            Dim L_Value As ColorF = ColorF.Zero

            ' Clears any BxDF left on the session and stores the normalized, unbumped normal in
            ' NOld before the bump map changes N.
            r_RenderSession.BxDF = Nothing
            r_RenderSession.N.Normalize()
            r_RenderSession.NOld = r_RenderSession.N

            ' The bump is applied only when its intensity is positive and an input is linked; the
            ' bump vector is added to N and the sum is normalized again.
            If Me.m_BumpMap.Intensity > 0 AndAlso Me.m_BumpMap.InConnectionLinked IsNot Nothing Then
                Dim B As Point3D = Me.m_BumpMap.Get_Value(r_RenderSession)
                r_RenderSession.N += B
                r_RenderSession.N.Normalize()
            End If

            Dim D_Value = Me.m_ColorMap.Get_Value(r_RenderSession)

            If arLights.Length > 0 Then

                ' Get_ShadowScanLine runs on the same session before the light sum; only the
                ' specular output of Get_SurfaceLights is kept, and the diffuse output is
                ' discarded.
                Me.Get_ShadowScanLine(r_RenderSession, arLights)

                Call Me.Get_SurfaceLights(r_RenderSession, arLights, ColorF.Zero, L_Value)

            Else

                L_Value = ColorF.Zero

            End If

#Region "Environment"

            Dim V_Value As ColorF = ColorF.Zero

            ' The reflection is added only when the scene's environment map has a linked input and
            ' the color map intensity is positive, because ScanlineEnvMapColor scales its result
            ' by that intensity.
            If (
                        r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing _
                    AndAlso Me.m_ColorMap.Intensity > 0 _
                    ) Then

                Dim ReflexionRay As Ray
                Dim SamplingRenderSession As RenderSession

                '------------------------------
                SamplingRenderSession = r_RenderSession.Clone
                ' Ray and V are changed on the object returned by Clone, not on r_RenderSession; a
                ' dummy ray from the origin along V is set as the clone's ray, Ray.Reflection is
                ' computed from it, and the reflected direction becomes the clone's V for the
                ' lookup.
                SamplingRenderSession.Ray = New Ray(Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)
                ReflexionRay = Ray.Reflection(SamplingRenderSession)
                SamplingRenderSession.Ray = ReflexionRay
                SamplingRenderSession.V = ReflexionRay.D
                '------------------------------

                V_Value = Conductor.ScanlineEnvMapColor(SamplingRenderSession, m_RoughnessUMap, m_RoughnessVMap, m_RemapRoughness, m_CustomAlpha, m_ColorMap.Intensity)
            End If

            ' V_Value stays zero when the environment condition fails, so this addition then
            ' changes nothing.
            L_Value += V_Value

#End Region

            Dim D As Single, S As Single
            ' The four-argument UseEnergyPreserving is inherited and only S is used here; this
            ' class's override assigns S the Fresnel reflectance derived from the Eta and K maps.
            Call Me.UseEnergyPreserving(r_RenderSession, D, S, ColorF.Null)

            ' The color map is evaluated on the possibly bumped session and tints the whole sum,
            ' lights and environment alike.
            Dim ColorMap_Value As ColorF = Me.m_ColorMap.Get_Value(r_RenderSession)

            L_Value *= ColorMap_Value

            ' Example: lights plus environment of 0.8 per channel, a white color map and S = 0.923
            ' give about 0.74 per channel.
            L_Value *= S

            Dim GlowColor As ColorF = ColorF.Zero

            L_Value += GlowColor

            Return L_Value

        End Function

        ''' <summary>
        ''' Returns the environment color along r_RenderSession.V, which the caller has already set
        ''' to the reflected direction, blurred by roughness. Both roughness values are clamped to
        ''' 0..1 and optionally remapped to alpha, then averaged into smoothness = 1 - (U + V) / 2,
        ''' which is clamped again so the remap cannot push it outside 0..1.
        ''' </summary>
        Public Shared Function ScanlineEnvMapColor(r_RenderSession As RenderSession,
                                               v_RoughnessUMap As Map.Single,
                                               v_RoughnessVMap As Map.Single,
                                               v_RemapRoughness As Boolean,
                                               v_CustomAlpha As Boolean,
                                               Optional ColorMapIntensity As Single = 1.0F) As ColorF

            Dim L_Value As ColorF

            Dim RoughnessU As Single = Clamp(v_RoughnessUMap.Get_Value(r_RenderSession), 0, 1)
            Dim RoughnessV As Single = Clamp(v_RoughnessVMap.Get_Value(r_RenderSession), 0, 1)

            If v_RemapRoughness = True Then
                RoughnessU = BRDF.Conductor.TrowbridgeReitzDistribution_RoughnessToAlpha(
                RoughnessU, v_CustomAlpha)
                RoughnessV = BRDF.Conductor.TrowbridgeReitzDistribution_RoughnessToAlpha(
                RoughnessV, v_CustomAlpha)
            End If

            Dim Smoothness As Single = Clamp(CSng(1 - (RoughnessU + RoughnessV) * 0.5), 0, 1)

            ' Smoothness of 0.9999 or more samples the environment map directly with the session;
            ' anything rougher goes through the mip-mapped EnvMap lookup.
            If Smoothness >= 0.9999 Then
                ' Full Mirror 
                L_Value = r_RenderSession.Scene.EnvironmentMap.Get_Value(r_RenderSession)
            Else
                Dim ReflectionDir As Point3D = r_RenderSession.V
                ' Only this branch converts the direction with the camera's
                ' Get_OriginNormalCamera; the mirror branch above passes the session directly.
                ReflectionDir = r_RenderSession.Viewport.Camera.Get_OriginNormalCamera(ReflectionDir)

                ' The blur level grows with the cube root of roughness: smoothness 0.75 gives
                ' 0.25^(1/3) / 6 - 0.035 ≈ 0.070, smoothness 0 gives 1/6 - 0.035 ≈ 0.132, and
                ' above about 0.991 the level is negative (0.999 gives ≈ -0.018).
                Dim mipmapModel As Single = CSng(Math.Pow(1.0F - Smoothness, 1.0F / 3.0F) / 6 - 0.035)
                L_Value = r_RenderSession.Scene.EnvMap.MipMapValue(ReflectionDir, mipmapModel, Nothing)
            End If

            ' ColorMapIntensity defaults to 1, which leaves the color unscaled.
            Return L_Value * ColorMapIntensity
        End Function

        ''' <summary>
        ''' Unpolarized Fresnel reflectance of a conductor with index nt and extinction k at cosine
        ''' N_dot_L, using the common approximation that averages the s and p terms. Example: nt =
        ''' 0.2, k = 3, N_dot_L = 1 give nt² + k² = 9.04 and 2·nt·cos = 0.4, so Rs = Rp = 9.64 /
        ''' 10.44 ≈ 0.923; nt = 1, k = 0 at normal incidence give 0. N_dot_L is ByRef but never
        ''' written.
        ''' </summary>
        Public Function FresnelConductor(ByRef N_dot_L As Single, nt As Single, k As Single) As Single
            Dim i As Single = nt * nt
            Dim j As Single = k * k

            Dim Two_Eta_Dot_N_Dot_L As Single = 2.0F * nt * N_dot_L
            Dim Cos2thelta As Single = N_dot_L * N_dot_L
            Dim K_1 As Single = (i + j) * Cos2thelta
            Dim Rs As Single = (K_1 - Two_Eta_Dot_N_Dot_L + 1.0F) / (K_1 + Two_Eta_Dot_N_Dot_L + 1.0F)
            Dim K_2 As Single = i + j
            Dim Rp As Single = (K_2 - Two_Eta_Dot_N_Dot_L + Cos2thelta) / (K_2 + Two_Eta_Dot_N_Dot_L + Cos2thelta)
            Return (Rs + Rp) * 0.5F
        End Function

        ''' <summary>
        ''' Feeds FresnelConductor with the absolute cosine between the normalized N and V, so a
        ''' back-facing view gives the same result as a front-facing one. It also reduces eta and k
        ''' to one number each by averaging the color channels of the Eta and K maps.
        ''' </summary>
        Private Function Fresnel(r_RenderSession As RenderSession) As Single
            Dim N As Point3D = r_RenderSession.N
            N.Normalize()
            Dim V As Point3D = r_RenderSession.V
            V.Normalize()

            Dim LdotH As Single = Math.Abs(N.DOT(V))
            Dim n1 As Single = Me.m_EtaMap.Get_Value(r_RenderSession).Average()
            Dim k As Single = Me.m_KMap.Get_Value(r_RenderSession).Average()

            Return Me.FresnelConductor(LdotH, n1, k)
        End Function

        ''' <summary>
        ''' Only S is assigned; every other ByRef output keeps whatever value the caller passed in.
        ''' </summary>
        Public Overrides Sub UseEnergyPreserving(r_RenderSession As RenderSession,
                                       ByRef D As Single,
                                       ByRef S As Single,
                                       ByRef T As ColorF,
                                       ByRef kD As Single,
                                       ByRef kS As Single,
                                       ByRef kT As Single,
                                       ByRef mD As Single,
                                       ByRef mS As Single,
                                       ByRef mT As ColorF)

            S = Fresnel(r_RenderSession)
        End Sub

        ''' <summary>
        ''' The roughness clamp and optional remap repeat those in ScanlineEnvMapColor, so changes
        ''' to one belong in the other. Eta and k come from the presets' spectral getters rather
        ''' than from m_EtaMap and m_KMap, which the Fresnel helper uses.
        ''' </summary>
        Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
            Dim v_RoughnessU As Single = Clamp(Me.m_RoughnessUMap.Get_Value(r_RenderSession), 0, 1)
            Dim v_RoughnessV As Single = Clamp(Me.m_RoughnessVMap.Get_Value(r_RenderSession), 0, 1)
            If Me.m_RemapRoughness = True Then
                v_RoughnessU = BRDF.Conductor.TrowbridgeReitzDistribution_RoughnessToAlpha(
                v_RoughnessU, Me.m_CustomAlpha)
                v_RoughnessV = BRDF.Conductor.TrowbridgeReitzDistribution_RoughnessToAlpha(
                v_RoughnessV, Me.m_CustomAlpha)
            End If
            Dim v_Spectrum As ColorF = ColorF.FromColorMapFun(Me.m_ColorMap, r_RenderSession)

            Dim eta As ColorF = m_ConductorPresets.getSpectralEta(r_RenderSession)
            Dim k As ColorF = m_ConductorPresets.getSpectralK(r_RenderSession)

            Return New BRDF.Conductor(r_RenderSession, v_Spectrum, v_RoughnessU, v_RoughnessV, eta, k)
        End Function


#End Region

#Region "Schema managment"

        ''' <summary>
        ''' Registers every Conductor schema version from 1.4 (newest, added first) down to 1.0,
        ''' each with the inner schemas it depends on. Only 1.4 differs in its inner list, which
        ''' refers to BaseMaterial v2.1 and NewMaterial v1.1 instead of v2.0 and v1.0.
        ''' </summary>
        Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of XML.SchemaType))

            Dim SchemaType As XML.SchemaType

            SchemaType = New XML.SchemaType("BELSAZO.Material.Conductor", "Schemas/BELSAZO.Material.Conductor.v1.4.xsd", Resources.Schemas.ResourceManager, 1.4F, "co")
            SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, "mat"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "su"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(SchemaType)

            SchemaType = New XML.SchemaType("BELSAZO.Material.Conductor", "Schemas/BELSAZO.Material.Conductor.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "co")
            SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(SchemaType)

            SchemaType = New XML.SchemaType("BELSAZO.Material.Conductor", "Schemas/BELSAZO.Material.Conductor.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "co")
            SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(SchemaType)

            SchemaType = New XML.SchemaType("BELSAZO.Material.Conductor", "Schemas/BELSAZO.Material.Conductor.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "co")
            SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(SchemaType)

            SchemaType = New XML.SchemaType("BELSAZO.Material.Conductor", "Schemas/BELSAZO.Material.Conductor.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "co")
            SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, "mat"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "su"))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(SchemaType)

        End Sub

#End Region

#Region "Save & Load"

        ''' <summary>
        ''' Base attributes are written first. A Custom preset stores eta, k and their spectra as
        ''' lowercase text in the file manager's English culture; any other preset stores only its
        ''' enum name. The two flags are always written as "true" or "false".
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            Call MyBase.WriteAttributes(Attributes)

            If Me.m_ConductorPresets.Presets = ConductorPresetsEnum.Custom Then
                Attributes.Add(New XML.Attribute("eta", Me.m_ConductorPresets.Eta.ToString(File.FileManager.EngCultureInfo).ToLower()))
                Attributes.Add(New XML.Attribute("eta_spectrum", Me.m_ConductorPresets.EtaSpectrum.ToString(File.FileManager.EngCultureInfo).ToLower()))

                Attributes.Add(New XML.Attribute("k", Me.m_ConductorPresets.K.ToString(File.FileManager.EngCultureInfo).ToLower()))
                Attributes.Add(New XML.Attribute("k_spectrum", Me.m_ConductorPresets.KSpectrum.ToString(File.FileManager.EngCultureInfo).ToLower()))
            Else
                Attributes.Add(New XML.Attribute("preset", [Enum].GetName(GetType(ConductorPresetsEnum), Me.m_ConductorPresets.Presets)))
            End If
            Attributes.Add(New XML.Attribute("remap_roughness", Me.m_RemapRoughness.ToString(File.FileManager.EngCultureInfo).ToLower()))
            Attributes.Add(New XML.Attribute("custom_alpha", Me.m_CustomAlpha.ToString(File.FileManager.EngCultureInfo).ToLower()))

        End Sub

        ''' <summary>
        ''' Preset, eta and k attributes are read only for file version 1.3 or later, so older files
        ''' leave m_ConductorPresets as it was, while remap_roughness and custom_alpha are read for
        ''' every version. Each value is applied only when Read returns a string that is not
        ''' Nothing, and this class's attributes are handled before the base class reads its own.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim S As String

            If Me.m_FileVersion >= 1.3F Then
                If Attributes.Contains("eta") = False Then
                    S = Attributes.Read("eta", False)
                    If S IsNot Nothing Then
                        Me.m_ConductorPresets.Eta = ColorF.Zero.Parse(S, File.FileManager.EngCultureInfo)
                    End If
                End If
                If Attributes.Contains("eta_spectrum") = False Then
                    S = Attributes.Read("eta_spectrum", False)
                    ' Parse is called on a fresh PiecewiseLinearSpectrum built with True, and its
                    ' return value is what gets stored.
                    Dim zeroSpectrum As New PiecewiseLinearSpectrum(True)

                    If S IsNot Nothing Then
                        Me.m_ConductorPresets.EtaSpectrum = zeroSpectrum.Parse(S, File.FileManager.EngCultureInfo)
                    End If
                End If

                If Attributes.Contains("k") = False Then
                    S = Attributes.Read("k", False)
                    If S IsNot Nothing Then
                        Me.m_ConductorPresets.K = ColorF.Zero.Parse(S, File.FileManager.EngCultureInfo)
                    End If
                End If
                If Attributes.Contains("k_spectrum") = False Then
                    S = Attributes.Read("k_spectrum", False)
                    Dim zeroSpectrum As New PiecewiseLinearSpectrum(True)

                    If S IsNot Nothing Then
                        Me.m_ConductorPresets.KSpectrum = zeroSpectrum.Parse(S, File.FileManager.EngCultureInfo)
                    End If
                End If
                ' The preset is applied after eta and k; Enum.Parse throws for a name that is not
                ' a member of ConductorPresetsEnum.
                If Attributes.Contains("preset") = False Then
                    S = Attributes.Read("preset", False)
                    If S IsNot Nothing Then
                        Me.m_ConductorPresets.Presets = CType([Enum].Parse(GetType(ConductorPresetsEnum), S), ConductorPresetsEnum)
                    End If
                End If
            End If
            If Attributes.Contains("remap_roughness") = False Then
                S = Attributes.Read("remap_roughness", False)
                ' Boolean.Parse accepts the lowercase "true" or "false" that WriteAttributes
                ' writes and throws on any other text.
                If S IsNot Nothing Then Me.m_RemapRoughness = Boolean.Parse(S)
            End If
            If Attributes.Contains("custom_alpha") = False Then
                S = Attributes.Read("custom_alpha", False)
                If S IsNot Nothing Then Me.m_CustomAlpha = Boolean.Parse(S)
            End If

            Call MyBase.ReadAttributes(Attributes)
        End Sub

        ''' <summary>
        ''' Keeps the presets in step with the Eta map: every value change on m_EtaMap is copied
        ''' into m_ConductorPresets.Eta, which WriteAttributes saves for a Custom preset.
        ''' </summary>
        Private Sub m_EtaMap_onMapValueChanged() Handles m_EtaMap.onMapValueChanged
            Me.m_ConductorPresets.Eta = Me.m_EtaMap.NodeValue
        End Sub

        ''' <summary>
        ''' Does the same for the K map, copying its value into m_ConductorPresets.K.
        ''' </summary>
        Private Sub m_KMap_onMapValueChanged() Handles m_KMap.onMapValueChanged
            Me.m_ConductorPresets.K = Me.m_KMap.NodeValue
        End Sub

#End Region

    End Class

End Namespace
