' Builds a coated-conductor material: a rough dielectric interface over a rough conductor, with
' thickness, G and albedo maps for the medium between them. Initialize creates or rebuilds this
' class's nine maps in the inherited m_colMap collection and sets defaults, and both the
' constructor and Clear run through it. For layered rendering, GetBxDF samples the maps at the hit
' point and combines a Dielectric and a Conductor into a Layered BxDF. The scanline path instead
' sums direct and environment reflections and scales them by a Fresnel term built from the
' averaged conductor eta and k maps. The conductor and interface optical constants live in two
' preset objects, which WriteAttributes and ReadAttributes persist either as a preset name or as
' custom values.
Imports BELSAZO.Render
Imports XML
Imports BELSAZO.Color
Imports BELSAZO.BRDF
Imports BELSAZO.Map
Imports BELSAZO.Scene
Imports BELSAZO.Instance
Imports BELSAZO.Node.Connection
Imports BELSAZO.File

Namespace Material

    ''' <summary>
    ''' The maps themselves belong to the base class's m_colMap collection. The fields below only
    ''' keep typed references to the entries added in Initialize, so the collection entry and the
    ''' field must always be replaced together.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    Public Class CoatedConductor
        Inherits BELSAZO.Material.NewMaterial

        'Interface maps
        Protected m_Interface_URoughnessMap As Map.Single
        ''' <summary>
        ''' Interface roughness pair, defaulting to intensity 0.25. GetBxDF clamps the samples to
        ''' 0..1, optionally remaps them to alpha, and hands them to the Dielectric lobe.
        ''' </summary>
        Protected m_Interface_VRoughnessMap As Map.Single

        'Conductor maps
        Protected m_Conductor_URoughnessMap As Map.Single
        ''' <summary>
        ''' Conductor roughness pair. GetBxDF uses it for the Conductor lobe, and
        ''' Get_SurfaceScanLine uses it to blur the environment reflection.
        ''' </summary>
        Protected m_Conductor_VRoughnessMap As Map.Single

        'Layered maps
        Protected m_TicknessMap As Map.Single
        ''' <summary>
        ''' m_TicknessMap and m_GMap are sampled in GetBxDF without clamping and passed to the
        ''' Layered BxDF. G starts at intensity 0 and m_TicknessMap at 0.01.
        ''' </summary>
        Protected m_GMap As Map.Single
        ''' <summary>
        ''' Albedo of the medium between the layers. It is read unclamped through
        ''' ColorF.FromColorMapFun and starts at intensity 0.
        ''' </summary>
        Protected m_AlbedoMap As Map.Color

        ''' <summary>
        ''' Passed unchanged to the Layered BxDF and saved as maxdepth; defaults to 10.
        ''' </summary>
        Private m_maxdepth As Int32
        ''' <summary>
        ''' Passed unchanged to the Layered BxDF and saved as nsamples; defaults to 1.
        ''' </summary>
        Private m_nsamples As Int32
        ''' <summary>
        ''' When True, GetBxDF converts both roughness pairs to alpha through
        ''' TrowbridgeReitzDistribution_RoughnessToAlpha. The flag is also forwarded to
        ''' ScanlineEnvMapColor.
        ''' </summary>
        Private m_RemapRoughness As Boolean
        ''' <summary>
        ''' Second argument of every RoughnessToAlpha call, also forwarded to ScanlineEnvMapColor;
        ''' saved as custom_alpha.
        ''' </summary>
        Private m_CustomAlpha As Boolean


        ''' <summary>
        ''' The base constructor runs implicitly first, then Initialize, so every typed map field is
        ''' set before any property can be read.
        ''' </summary>
        Public Sub New()
            Me.Initialize()
        End Sub

        ''' <summary>
        ''' Each block removes the old entry from m_colMap by key and disposes it before adding a
        ''' fresh map. Because of that, a second call from Clear replaces the maps instead of adding
        ''' them again or leaving the old instances alive. Any exception is rethrown wrapped in
        ''' BELSAZO.Exception.Exception.
        ''' </summary>
        Private Sub Initialize()
            Try
                '''' Clear diffuse and opacity map

                Me.m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 255, 255)))
                ' Colour and opacity inputs start as white. The opacity intensity of 0.1 is the
                ' value GetBxDF later passes to the Dielectric as l_intensity.
                Me.m_OpacityMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 255, 255)))

                Me.m_OpacityMap.Intensity = 0.1

                '''' Interface Roughness maps
                If Not Me.m_Interface_URoughnessMap Is Nothing Then
                    Me.m_colMap.Remove("InterfaceRoughnessU")
                    Me.m_Interface_URoughnessMap.Dispose()
                    Me.m_Interface_URoughnessMap = Nothing
                End If

                ' Each map is added under the co namespace prefix with a fixed key. The Remove
                ' call in the same block must use that identical key, or a rebuild would leave the
                ' old entry in the collection.
                Me.m_Interface_URoughnessMap = Me.m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "InterfaceRoughnessU")
                Me.m_Interface_URoughnessMap.Intensity = 0.25

                If Not Me.m_Interface_VRoughnessMap Is Nothing Then
                    Me.m_colMap.Remove("InterfaceRoughnessV")
                    Me.m_Interface_VRoughnessMap.Dispose()
                    Me.m_Interface_VRoughnessMap = Nothing
                End If

                Me.m_Interface_VRoughnessMap = Me.m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "InterfaceRoughnessV")
                Me.m_Interface_VRoughnessMap.Intensity = 0.25

                '''' Conductor Tickness Map
                If Not Me.m_TicknessMap Is Nothing Then
                    Me.m_colMap.Remove("Tickness")
                    Me.m_TicknessMap.Dispose()
                    Me.m_TicknessMap = Nothing
                End If

                Me.m_TicknessMap = Me.m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "Tickness")
                Me.m_TicknessMap.Intensity = 0.01

                '''' Conductor Roughness maps

                If Not Me.m_Conductor_URoughnessMap Is Nothing Then
                    Me.m_colMap.Remove("ConductorRoughnessU")
                    Me.m_Conductor_URoughnessMap.Dispose()
                    Me.m_Conductor_URoughnessMap = Nothing
                End If

                Me.m_Conductor_URoughnessMap = Me.m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "ConductorRoughnessU")
                Me.m_Conductor_URoughnessMap.Intensity = 0.25

                If Not Me.m_Conductor_VRoughnessMap Is Nothing Then
                    Me.m_colMap.Remove("ConductorRoughnessV")
                    Me.m_Conductor_VRoughnessMap.Dispose()
                    Me.m_Conductor_VRoughnessMap = Nothing
                End If

                Me.m_Conductor_VRoughnessMap = Me.m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "ConductorRoughnessV")
                Me.m_Conductor_VRoughnessMap.Intensity = 0.25


                '''' Conductor Maps

                'm_Conductor_EtaMap, m_Conductor_KMap: they will contain the averaged values of the current spectrum
                'they will be overwritten if presets are used
                If Not Me.m_Conductor_EtaMap Is Nothing Then
                    Me.m_colMap.Remove("ConductorEta")
                    Me.m_Conductor_EtaMap.Dispose()
                    Me.m_Conductor_EtaMap = Nothing
                End If

                ' Assigning to a WithEvents field also attaches the onMapValueChanged handlers at
                ' the end of the class to the new map. CanSave is turned off for both the eta and
                ' k maps, and their values reach the file through WriteAttributes from
                ' m_ConductorPresets.
                Me.m_Conductor_EtaMap = Me.m_colMap.Add(New Map.Color, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "ConductorEta")
                Me.m_Conductor_EtaMap.CanSave = False

                If Not Me.m_Conductor_KMap Is Nothing Then
                    Me.m_colMap.Remove("ConductorK")
                    Me.m_Conductor_KMap.Dispose()
                    Me.m_Conductor_KMap = Nothing
                End If

                Me.m_Conductor_KMap = Me.m_colMap.Add(New Map.Color, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "ConductorK")
                Me.m_Conductor_KMap.CanSave = False

                '' Layered Maps
                If Not Me.m_GMap Is Nothing Then
                    Me.m_colMap.Remove("G")
                    Me.m_GMap.Dispose()
                    Me.m_GMap = Nothing
                End If

                Me.m_GMap = Me.m_colMap.Add(New Map.Single, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "G")
                Me.m_GMap.Intensity = 0.0

                If Not Me.m_AlbedoMap Is Nothing Then
                    Me.m_colMap.Remove("Albedo")
                    Me.m_AlbedoMap.Dispose()
                    Me.m_AlbedoMap = Nothing
                End If

                Me.m_AlbedoMap = Me.m_colMap.Add(New Map.Color, New XML.NameSpace("co", "BELSAZO.Material.CoatedConductor"), "Albedo")
                Me.m_AlbedoMap.Intensity = 0.0

                'initialize elements properties
                Me.m_maxdepth = 10
                Me.m_nsamples = 1
                Me.m_RemapRoughness = False
                Me.m_CustomAlpha = False
                ' The preset objects are replaced by new Silver and Glass_soda_lime presets on
                ' every Initialize, so Clear discards any custom eta, k or spectra set earlier.
                Me.m_ConductorPresets = New ConductorPresetsType(Conductor.ConductorPresetsEnum.Silver)
                Me.m_InterfacePresets = New DielectricPresetsType(Dielectric.DielectricPresetsEnum.Glass_soda_lime)


            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the base reset first and only then Initialize, so this class's white colour and
        ''' opacity defaults and its fresh maps are applied after whatever MyBase.Clear sets.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                Me.Initialize()

            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Maps are disposed only when disposing is True, but all nine fields are set to Nothing on
        ''' any first call. MyBase.Dispose runs on every call. m_Disposed is set afterwards, so a
        ''' repeated call skips straight to the base.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    '' dispose managed resources
                    If Not Me.m_Interface_URoughnessMap Is Nothing Then
                        Me.m_Interface_URoughnessMap.Dispose()
                    End If
                    If Not Me.m_Interface_VRoughnessMap Is Nothing Then
                        Me.m_Interface_VRoughnessMap.Dispose()
                    End If
                    If Not Me.m_TicknessMap Is Nothing Then
                        Me.m_TicknessMap.Dispose()
                    End If
                    If Not Me.m_Conductor_URoughnessMap Is Nothing Then
                        Me.m_Conductor_URoughnessMap.Dispose()
                    End If
                    If Not Me.m_Conductor_VRoughnessMap Is Nothing Then
                        Me.m_Conductor_VRoughnessMap.Dispose()
                    End If
                    If Not Me.m_Conductor_EtaMap Is Nothing Then
                        Me.m_Conductor_EtaMap.Dispose()
                    End If
                    If Not Me.m_Conductor_KMap Is Nothing Then
                        Me.m_Conductor_KMap.Dispose()
                    End If
                    If Not Me.m_GMap Is Nothing Then
                        Me.m_GMap.Dispose()
                    End If
                    If Not Me.m_AlbedoMap Is Nothing Then
                        Me.m_AlbedoMap.Dispose()
                    End If
                End If
                '' release unmanaged resources
                Me.m_Interface_URoughnessMap = Nothing
                Me.m_Interface_VRoughnessMap = Nothing
                Me.m_TicknessMap = Nothing
                Me.m_Conductor_URoughnessMap = Nothing
                Me.m_Conductor_VRoughnessMap = Nothing
                Me.m_Conductor_EtaMap = Nothing
                Me.m_Conductor_KMap = Nothing
                Me.m_GMap = Nothing
                Me.m_AlbedoMap = Nothing
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

        ''' <summary>
        ''' Always reports the material as opaque; in this class the opacity map feeds interface
        ''' absorption in GetBxDF instead.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property Trasparent() As Boolean
            Get
                Return False
            End Get
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property Interface_URoughnessMap() As Map.Single
            Get
                Return Me.m_Interface_URoughnessMap
            End Get
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property Interface_VRoughnessMap() As Map.Single
            Get
                Return Me.m_Interface_VRoughnessMap
            End Get
        End Property

        ''' <summary>
        ''' The setter replaces the whole preset object. Interface_eta and Interface_EtaSpectrum
        ''' then read and write the new object.
        ''' </summary>
        <System.ComponentModel.Category("Maps")> _
        <System.ComponentModel.TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter))> _
        <System.ComponentModel.Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property InterfacePresets() As DielectricPresetsType
            Get
                Return Me.m_InterfacePresets
            End Get
            Set(ByVal value As DielectricPresetsType)
                Me.m_InterfacePresets = value
            End Set
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property TicknessMap() As Map.Single
            Get
                Return Me.m_TicknessMap
            End Get
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property Conductor_URoughnessMap() As Map.Single
            Get
                Return Me.m_Conductor_URoughnessMap
            End Get
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property Conductor_VRoughnessMap() As Map.Single
            Get
                Return Me.m_Conductor_VRoughnessMap
            End Get
        End Property

        ''' <summary>
        ''' Conductor_eta, Conductor_k and both spectrum properties forward to this object, so
        ''' replacing it changes what they all see.
        ''' </summary>
        <System.ComponentModel.Category("Maps")> _
        <System.ComponentModel.TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter))> _
        <System.ComponentModel.Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property ConductorPresets() As ConductorPresetsType
            Get
                Return Me.m_ConductorPresets
            End Get
            Set(ByVal value As ConductorPresetsType)
                Me.m_ConductorPresets = value
            End Set
        End Property

        ''' <summary>
        ''' Forwards to the conductor preset. The eta map's change handler also writes this value,
        ''' so whichever writer runs last determines what GetBxDF and WriteAttributes use.
        ''' </summary>
        Public Property Conductor_eta() As Color.ColorF
            Get
                Return Me.m_ConductorPresets.Eta
            End Get
            Set(ByVal Value As Color.ColorF)
                Me.m_ConductorPresets.Eta = Value
            End Set
        End Property

        ''' <summary>
        ''' Spectral form of the conductor index. It is written as conductor_eta_spectrum only when
        ''' the conductor preset is Custom.
        ''' </summary>
        Public Property Conductor_EtaSpectrum() As PiecewiseLinearSpectrum
            Get
                Return Me.m_ConductorPresets.EtaSpectrum
            End Get
            Set(ByVal Value As PiecewiseLinearSpectrum)
                Me.m_ConductorPresets.EtaSpectrum = Value
            End Set
        End Property

        ''' <summary>
        ''' Forwards to the preset's K, which the k map's change handler also overwrites.
        ''' </summary>
        Public Property Conductor_k() As Color.ColorF
            Get
                Return Me.m_ConductorPresets.K
            End Get
            Set(ByVal Value As Color.ColorF)
                Me.m_ConductorPresets.K = Value
            End Set
        End Property

        ''' <summary>
        ''' Written as conductor_k_spectrum only for a Custom conductor preset, and read back only
        ''' from files of version 1.4 or later.
        ''' </summary>
        Public Property Conductor_KSpectrum() As PiecewiseLinearSpectrum
            Get
                Return Me.m_ConductorPresets.KSpectrum
            End Get
            Set(ByVal Value As PiecewiseLinearSpectrum)
                Me.m_ConductorPresets.KSpectrum = Value
            End Set
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property GMap() As Map.Single
            Get
                Return Me.m_GMap
            End Get
        End Property

        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property AlbedoMap() As Map.Color
            Get
                Return Me.m_AlbedoMap
            End Get
        End Property

        ''' <summary>
        ''' Scalar interface index held by m_InterfacePresets. GetBxDF does not read this value; it
        ''' asks the preset for getSpectralEta.
        ''' </summary>
        Public Property Interface_eta() As Single
            Get
                Return Me.m_InterfacePresets.Eta
            End Get
            Set(ByVal Value As Single)
                Me.m_InterfacePresets.Eta = Value
            End Set
        End Property

        ''' <summary>
        ''' Saved as interface_eta_spectrum only when the interface preset is Custom.
        ''' </summary>
        Public Property Interface_EtaSpectrum() As PiecewiseLinearSpectrum
            Get
                Return Me.m_InterfacePresets.EtaSpectrum
            End Get
            Set(ByVal Value As PiecewiseLinearSpectrum)
                Me.m_InterfacePresets.EtaSpectrum = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored without any range check. The value reaches the Layered BxDF and the maxdepth
        ''' attribute as is.
        ''' </summary>
        Public Property MaxDepth() As Int32
            Get
                Return Me.m_maxdepth
            End Get
            Set(ByVal Value As Int32)
                Me.m_maxdepth = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored without any range check. A zero or negative count goes unchanged to the Layered
        ''' constructor.
        ''' </summary>
        Public Property NumSamples() As Int32
            Get
                Return Me.m_nsamples
            End Get
            Set(ByVal Value As Int32)
                Me.m_nsamples = Value
            End Set
        End Property

        ''' <summary>
        ''' Affects both GetBxDF and the scanline environment lookup, so toggling it changes both
        ''' render paths.
        ''' </summary>
        Public Property RemapRoughness() As Boolean
            Get
                Return Me.m_RemapRoughness
            End Get
            Set(ByVal Value As Boolean)
                Me.m_RemapRoughness = Value
            End Set
        End Property

        Public Property CustomAlpha() As Boolean
            Get
                Return Me.m_CustomAlpha
            End Get
            Set(ByVal Value As Boolean)
                Me.m_CustomAlpha = Value
            End Set
        End Property

        ''' <summary>
        ''' Only the specular result is built. DColor is reset to zero and left there, while SColor
        ''' sums Get_SurfaceBRDF multiplied by each light's surface value. If arLights is Nothing,
        ''' both outputs stay zero.
        ''' </summary>
        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As Color.ColorF)
            Dim l_SurfaceLight As Color.ColorF
            Dim m_BRDFValue As Color.ColorF = Color.ColorF.Zero
            Dim l_COsTheta As Color.ColorF = Color.ColorF.Zero
            Dim i As Int32

            DColor = Color.ColorF.Zero
            SColor = Color.ColorF.Zero
            If Not arLights Is Nothing Then
                For i = 0 To arLights.Length - 1
                    l_SurfaceLight = arLights(i).Get_SurfaceLight(r_RenderSession)
                    ' Lights whose contribution is not strictly positive are skipped, so the BRDF
                    ' is not evaluated for them.
                    If l_SurfaceLight.CheckPositiveNoZero Then
                        ' The same m_BRDFValue variable receives each light's BRDF value and is
                        ' then scaled in place before being added.
                        Me.Get_SurfaceBRDF(r_RenderSession, m_BRDFValue)
                        m_BRDFValue *= l_SurfaceLight
                        SColor += m_BRDFValue
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Scanline shading proceeds in four steps: perturb the normal, gather direct specular
        ''' light, add a blurred environment reflection, then tint the sum by the colour map and
        ''' weight it by the Fresnel result from UseEnergyPreserving.
        ''' </summary>
        Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light) As Color.ColorF
            Get_SurfaceScanLine = Color.ColorF.Zero
            r_RenderSession.BxDF = Nothing

            r_RenderSession.N.Normalize()
            ' NOld keeps the unperturbed, normalised normal before bump mapping changes N.
            r_RenderSession.NOld = r_RenderSession.N

            'Normal Perturbation
            If Me.m_BumpMap.Intensity > 0 AndAlso Not Me.m_BumpMap.InConnectionLinked Is Nothing Then
                Dim l_N As Point3D = Me.m_BumpMap.Get_Value(r_RenderSession)
                'Computernormal
                r_RenderSession.N += l_N
                r_RenderSession.N.Normalize()
            End If

            Dim l_DiffuseColor As Color.ColorF = Me.m_ColorMap.Get_Value(r_RenderSession)

            Dim l_SpecularColor As Color.ColorF

            ' arLights must not be Nothing here, because Length is read without a check. An empty
            ' array skips shadows and direct lighting and starts the specular sum at zero.
            If arLights.Length > 0 Then
                Me.Get_ShadowScanLine(r_RenderSession, arLights)

                Me.Get_SurfaceLights(r_RenderSession, arLights, Color.ColorF.Zero, l_SpecularColor)

            Else
                l_SpecularColor = Color.ColorF.Zero
            End If

            Dim l_ColorEnvMap As Color.ColorF = Color.ColorF.Zero
            ' The environment is sampled only when the scene's environment map has a linked input
            ' and the colour map intensity is positive. The work happens on a clone, so the
            ' caller's session keeps its ray and view vector.
            If Not r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing AndAlso Me.m_ColorMap.Intensity > 0 Then
                Dim l_NewRenderSession As RenderSession = r_RenderSession.Clone
                ' A dummy ray from Point3D.Zero along V gives Ray.Reflection its incoming
                ' direction. The reflected ray then becomes both the clone's ray and its view
                ' vector.
                l_NewRenderSession.Ray = New Ray(Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)
                Dim l_RefColorRay As Ray = Ray.Reflection(l_NewRenderSession)
                l_NewRenderSession.Ray = l_RefColorRay
                l_NewRenderSession.V = l_RefColorRay.D
                ' The environment lookup is blurred by the conductor roughness maps, not the
                ' interface ones, and uses the colour map intensity as its scale.
                l_ColorEnvMap = Conductor.ScanlineEnvMapColor(l_NewRenderSession, Me.m_Conductor_URoughnessMap, Me.m_Conductor_VRoughnessMap, m_RemapRoughness, m_CustomAlpha, Me.m_ColorMap.Intensity)
            End If

            l_SpecularColor += l_ColorEnvMap

            'get energy preserving coefficients
            Dim l_D As Single
            Dim l_S As Single
            Dim l_T As Color.ColorF = Color.ColorF.Null
            ' The final colour depends only on l_S from this call.
            Me.UseEnergyPreserving(r_RenderSession, l_D, l_S, l_T)

            'get final color
            Dim l_Color As Color.ColorF = Me.m_ColorMap.Get_Value(r_RenderSession)
            ' The colour map value tints the summed specular light, then l_S weights it. For
            ' example, a white map with l_S = 0.25 turns a specular sum of 0.8 into 0.2.
            l_SpecularColor *= l_Color
            l_SpecularColor *= l_S

            Get_SurfaceScanLine = l_SpecularColor
        End Function

        ''' <summary>
        ''' Unpolarised conductor Fresnel reflectance. f is
        ''' ((n²+k²)cos²−2n·cos+1)/((n²+k²)cos²+2n·cos+1), and the return adds
        ''' (n²+k²−2n·cos+cos²)/(n²+k²+2n·cos+cos²) and halves the sum. At normal incidence with n =
        ''' 2 and k = 0, both terms are 1/9, so the result is about 0.111. With n = 1 and k = 0 the
        ''' result is 0.
        ''' </summary>
        Public Function FresnelConductor(ByRef N_dot_L As Single, ByVal nt As Single, ByVal k As Single) As Single
            Dim a As Single
            Dim b As Single
            Dim c As Single
            Dim d As Single
            Dim e As Single
            Dim f As Single
            Dim g As Single

            a = nt * nt
            b = k * k
            ' N_dot_L is passed ByRef but only read. No clamping happens here, so callers must
            ' supply a cosine in 0..1, as Fresnel does.
            c = 2.0F * nt * N_dot_L
            d = N_dot_L * N_dot_L
            e = (a + b) * d
            f = (e - c + 1.0F) / (e + c + 1.0F)
            g = a + b
            FresnelConductor = ((g - c + d) / (g + c + d) + f) * 0.5F
        End Function

        ''' <summary>
        ''' The colour channels of the conductor eta and k maps are averaged into a single n and k.
        ''' The cosine is taken as an absolute value, so hits from either side of the surface give
        ''' the same reflectance.
        ''' </summary>
        Private Function Fresnel(ByVal r_RenderSession As RenderSession) As Single

            Dim up_No As Point3D = r_RenderSession.N
            up_No.Normalize()
            Dim up_Ni As Point3D = r_RenderSession.V
            up_Ni.Normalize()

            Dim costheta As Single = Math.Abs(up_No.DOT(up_Ni))

            'get spectral properties
            Dim nt As Single = Me.m_Conductor_EtaMap.Get_Value(r_RenderSession).Average
            Dim k As Single = Me.m_Conductor_KMap.Get_Value(r_RenderSession).Average
            Fresnel = FresnelConductor(costheta, nt, k)

        End Function

        ''' <summary>
        ''' Only S is set, to the Fresnel reflectance at the current hit. D, T and the k and m
        ''' outputs keep whatever the caller passed in.
        ''' </summary>
        Public Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As Color.ColorF)
            'calculate fresnel
            S = Fresnel(r_RenderSession)
        End Sub

        ''' <summary>
        ''' Builds the layered BxDF at the hit point from a rough Dielectric, a rough Conductor and
        ''' the medium parameters between them. Unlike the scanline path, the conductor's eta and k
        ''' come from the spectral presets here, not from the averaged eta and k maps.
        ''' </summary>
        Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BxDF_Type

            Dim l_alphaX As Single
            Dim l_alphaY As Single

            '''' Interface BxDF
            l_alphaX = Clamp(Me.m_Interface_URoughnessMap.Get_Value(r_RenderSession), 0, 1)
            ' Roughness is clamped to 0..1 before any remap; for example, a map value of 1.4
            ' becomes 1 and −0.2 becomes 0. Without the remap, the clamped values are used
            ' directly as alpha.
            l_alphaY = Clamp(Me.m_Interface_VRoughnessMap.Get_Value(r_RenderSession), 0, 1)

            'destrutturazione TrowbridgeReitz
            If Me.m_RemapRoughness Then
                ' The Dielectric's Trowbridge-Reitz helper is also used for the conductor pair
                ' further down, with the same CustomAlpha flag.
                l_alphaX = BELSAZO.BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(l_alphaX, Me.m_CustomAlpha)
                l_alphaY = BELSAZO.BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(l_alphaY, Me.m_CustomAlpha)
            End If

            'get spectral ior
            Dim l_eta As Single = Me.m_InterfacePresets.getSpectralEta(r_RenderSession)

            'get opacities for absorption at interface
            Dim l_sigma_a As Color.ColorF = ColorF.FromColorMapFun(Me.m_OpacityMap, r_RenderSession) 'colors are unclamped
            ' sigma_a and sigma_s both come from the opacity map, through FromColorMapFun and
            ' FromColorMapNoIntensityFun respectively. The map's intensity is also passed to the
            ' Dielectric as a separate argument.
            Dim l_sigma_s As Color.ColorF = ColorF.FromColorMapNoIntensityFun(Me.m_OpacityMap, r_RenderSession)

            Dim l_intensity As Single = Me.m_OpacityMap.Intensity

            Dim itop As New BELSAZO.BRDF.Dielectric(r_RenderSession, l_alphaX, l_alphaY, l_eta, l_sigma_a, l_sigma_s, l_intensity)

            '''' Conductor BxDf
            l_alphaX = Clamp(Me.m_Conductor_URoughnessMap.Get_Value(r_RenderSession), 0, 1)
            ' l_alphaX and l_alphaY are reused for the conductor only after the Dielectric has
            ' been constructed. Moving this block above that constructor would give the interface
            ' the conductor's roughness.
            l_alphaY = Clamp(Me.m_Conductor_VRoughnessMap.Get_Value(r_RenderSession), 0, 1)

            'destrutturazione TrowbridgeReitz
            If Me.m_RemapRoughness Then
                l_alphaX = BELSAZO.BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(l_alphaX, Me.m_CustomAlpha)
                l_alphaY = BELSAZO.BRDF.Dielectric.TrowbridgeReitzDistribution_RoughnessToAlpha(l_alphaY, Me.m_CustomAlpha)
            End If

            'get spectral properties
            Dim l_ConductorEta As Color.ColorF = Me.m_ConductorPresets.getSpectralEta(r_RenderSession)
            Dim l_ConductorK As Color.ColorF = Me.m_ConductorPresets.getSpectralK(r_RenderSession)

            ' The colour map supplies the conductor's unclamped l_Ks tint.
            Dim l_Ks As Color.ColorF = ColorF.FromColorMapFun(Me.m_ColorMap, r_RenderSession) 'colors are unclamped

            Dim cb As New BELSAZO.BRDF.Conductor(r_RenderSession, l_Ks, l_alphaX, l_alphaY, l_ConductorEta, l_ConductorK)

            ' Thickness, g and albedo are not range-checked, so whatever the maps produce,
            ' including zero or negative values, reaches the Layered constructor.
            Dim l_thickness As Single = Me.m_TicknessMap.Get_Value(r_RenderSession) 'not clamped strictly positive
            Dim l_g As Single = Me.m_GMap.Get_Value(r_RenderSession) 'not clamped
            Dim l_albedo As Color.ColorF = ColorF.FromColorMapFun(Me.m_AlbedoMap, r_RenderSession) 'colors are unclamped

            '''' LayeredBxDF
            Dim l As New BELSAZO.BRDF.Layered(r_RenderSession, itop, cb, True, l_thickness, Me.m_maxdepth, Me.m_nsamples, l_albedo, l_g)

            ' The Layered object takes itop and cb in that order, with True as its fourth
            ' argument, and m_maxdepth and m_nsamples as stored.
            Return l
        End Function

        ''' <summary>
        ''' Registers one schema per supported file version, newest first, from 1.5 down to 1.0.
        ''' Each schema uses prefix cc, is loaded from BELSAZO.Resources.Schemas.ResourceManager,
        ''' and carries eleven inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim myschema As XML.SchemaType

            'new schema
            myschema = New XML.SchemaType("BELSAZO.Material.CoatedConductor", "Schemas/BELSAZO.Material.CoatedConductor.v1.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.5, "cc")

            ' Version 1.5 differs from the others only in its inner list, which uses BaseMaterial
            ' 2.1 and NewMaterial 1.1 instead of 2.0 and 1.0.
            myschema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, "mat"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "su"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(myschema)

            'new schema
            myschema = New XML.SchemaType("BELSAZO.Material.CoatedConductor", "Schemas/BELSAZO.Material.CoatedConductor.v1.4.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.4, "cc")

            ' Versions 1.4 through 1.0 have identical inner schema lists; only the outer file name
            ' and version number change from block to block.
            myschema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "su"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(myschema)

            'new schema
            myschema = New XML.SchemaType("BELSAZO.Material.CoatedConductor", "Schemas/BELSAZO.Material.CoatedConductor.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, "cc")

            myschema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "su"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(myschema)

            'new schema
            myschema = New XML.SchemaType("BELSAZO.Material.CoatedConductor", "Schemas/BELSAZO.Material.CoatedConductor.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "cc")

            myschema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "su"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(myschema)

            'new schema
            myschema = New XML.SchemaType("BELSAZO.Material.CoatedConductor", "Schemas/BELSAZO.Material.CoatedConductor.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "cc")

            myschema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "su"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(myschema)

            'new schema
            myschema = New XML.SchemaType("BELSAZO.Material.CoatedConductor", "Schemas/BELSAZO.Material.CoatedConductor.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "cc")

            myschema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "su"))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            myschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(myschema)

            'End schema
        End Sub


        ''' <summary>
        ''' Base attributes are written first. A Custom conductor preset writes four lowercased
        ''' values formatted with FileManager.EngCultureInfo; any other preset writes only its enum
        ''' name. The interface follows the same rule with its eta and eta spectrum.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            If Me.m_ConductorPresets.Presets = Conductor.ConductorPresetsEnum.Custom Then
                'uses Custom conductor material scattering constants
                Attributes.Add(New Attribute("conductor_eta", Me.m_ConductorPresets.Eta.ToString(FileManager.EngCultureInfo).ToLower))
                Attributes.Add(New Attribute("conductor_eta_spectrum", Me.m_ConductorPresets.EtaSpectrum.ToString(FileManager.EngCultureInfo).ToLower))
                Attributes.Add(New Attribute("conductor_k", Me.m_ConductorPresets.K.ToString(FileManager.EngCultureInfo).ToLower))
                Attributes.Add(New Attribute("conductor_k_spectrum", Me.m_ConductorPresets.KSpectrum.ToString(FileManager.EngCultureInfo).ToLower))
            Else
                'uses a preset from the list
                Attributes.Add(New Attribute("conductor_preset", System.Enum.GetName(GetType(Conductor.ConductorPresetsEnum), Me.m_ConductorPresets.Presets)))
            End If

            If Me.m_InterfacePresets.Presets = Dielectric.DielectricPresetsEnum.Custom Then
                'uses Custom interface material
                Attributes.Add(New Attribute("interface_eta", Me.m_InterfacePresets.Eta.ToString(FileManager.EngCultureInfo)))
                Attributes.Add(New Attribute("interface_eta_spectrum", Me.m_InterfacePresets.EtaSpectrum.ToString(FileManager.EngCultureInfo).ToLower))
            Else
                'uses a preset from the list
                Attributes.Add(New Attribute("interface_preset", System.Enum.GetName(GetType(Dielectric.DielectricPresetsEnum), Me.m_InterfacePresets.Presets)))
            End If
            ' These four settings are written for every preset. The Booleans come out lowercased
            ' as true or false, and Boolean.Parse in ReadAttributes accepts those forms.
            Attributes.Add(New Attribute("maxdepth", Me.m_maxdepth.ToString))
            Attributes.Add(New Attribute("nsamples", Me.m_nsamples.ToString))
            Attributes.Add(New Attribute("remap_roughness", Me.m_RemapRoughness.ToString(FileManager.EngCultureInfo).ToLower))
            Attributes.Add(New Attribute("custom_alpha", Me.m_CustomAlpha.ToString(FileManager.EngCultureInfo).ToLower))

        End Sub

        ''' <summary>
        ''' Reads this class's attributes before calling MyBase.ReadAttributes. Each value is
        ''' fetched with Attributes.Read(name, False) and applied only when the result is not
        ''' Nothing. Parse failures from ColorF, PiecewiseLinearSpectrum, Enum, Single, Int32 or
        ''' Boolean propagate to the caller.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim s As String

            'ConductorPresets
            If Me.m_FileVersion >= 1.4F Then
                If Not Attributes.Contains("conductor_eta") Then
                    s = Attributes.Read("conductor_eta", False)
                    If Not s Is Nothing Then
                        Me.m_ConductorPresets.Eta = Color.ColorF.Zero.Parse(s, FileManager.EngCultureInfo)
                    End If
                End If
                If Not Attributes.Contains("conductor_eta_spectrum") Then
                    s = Attributes.Read("conductor_eta_spectrum", False)
                    ' A fresh PiecewiseLinearSpectrum(True) serves only as the instance whose
                    ' Parse result is stored.
                    Dim empty_pls As New PiecewiseLinearSpectrum(True)
                    If Not s Is Nothing Then
                        Me.m_ConductorPresets.EtaSpectrum = empty_pls.Parse(s, FileManager.EngCultureInfo)
                    End If
                End If
                If Not Attributes.Contains("conductor_k") Then
                    s = Attributes.Read("conductor_k", False)
                    If Not s Is Nothing Then
                        Me.m_ConductorPresets.K = Color.ColorF.Zero.Parse(s, FileManager.EngCultureInfo)
                    End If
                End If
                If Not Attributes.Contains("conductor_k_spectrum") Then
                    s = Attributes.Read("conductor_k_spectrum", False)
                    Dim empty_pls As New PiecewiseLinearSpectrum(True)
                    If Not s Is Nothing Then
                        Me.m_ConductorPresets.KSpectrum = empty_pls.Parse(s, FileManager.EngCultureInfo)
                    End If
                End If

                If Not Attributes.Contains("conductor_preset") Then
                    s = Attributes.Read("conductor_preset", False)
                    If Not s Is Nothing Then
                        Me.m_ConductorPresets.Presets = DirectCast([Enum].Parse(GetType(Conductor.ConductorPresetsEnum), s), Conductor.ConductorPresetsEnum)
                    End If
                End If
            End If

            'InterfacePresets
            If Not Attributes.Contains("interface_eta") Then
                s = Attributes.Read("interface_eta", False)
                If Not s Is Nothing Then
                    Me.m_InterfacePresets.Eta = Single.Parse(s, FileManager.EngCultureInfo)
                    ' Legacy adjustment: in files older than 1.3, an interface eta of exactly 2 is
                    ' loaded as 1.6592. Any other value, or the same value in a newer file, is
                    ' kept as read.
                    If Me.m_InterfacePresets.Eta = 2 And m_FileVersion < 1.3F Then
                        Me.m_InterfacePresets.Eta = 1.6592
                    End If
                End If
            End If
            ' The interface spectrum and preset are read only for version 1.4 and up, while
            ' interface_eta above is read for every version.
            If Me.m_FileVersion >= 1.4F Then
                'conversion between versions is impossible!
                If Not Attributes.Contains("interface_eta_spectrum") Then
                    s = Attributes.Read("interface_eta_spectrum", False)
                    Dim empty_pls As New PiecewiseLinearSpectrum(True)
                    If Not s Is Nothing Then
                        Me.m_InterfacePresets.EtaSpectrum = empty_pls.Parse(s, FileManager.EngCultureInfo)
                    End If
                End If

                If Not Attributes.Contains("interface_preset") Then
                    s = Attributes.Read("interface_preset", False)
                    If Not s Is Nothing Then
                        Me.m_InterfacePresets.Presets = DirectCast([Enum].Parse(GetType(Dielectric.DielectricPresetsEnum), s), Dielectric.DielectricPresetsEnum)
                    End If
                End If
            End If

            ' The sampling and roughness settings are read for any file version.
            If Not Attributes.Contains("maxdepth") Then
                s = Attributes.Read("maxdepth", False)
                If Not s Is Nothing Then
                    Me.m_maxdepth = Int32.Parse(s)
                End If
            End If
            If Not Attributes.Contains("nsamples") Then
                s = Attributes.Read("nsamples", False)
                If Not s Is Nothing Then
                    Me.m_nsamples = Int32.Parse(s)
                End If
            End If
            If Not Attributes.Contains("remap_roughness") Then
                s = Attributes.Read("remap_roughness", False)
                If Not s Is Nothing Then
                    Me.m_RemapRoughness = Boolean.Parse(s)
                End If
            End If
            If Not Attributes.Contains("custom_alpha") Then
                s = Attributes.Read("custom_alpha", False)
                If Not s Is Nothing Then
                    Me.m_CustomAlpha = Boolean.Parse(s)
                End If
            End If

            MyBase.ReadAttributes(Attributes)
        End Sub

        'utility functions
        Private Sub m_Conductor_EtaMap_onMapValueChanged() Handles m_Conductor_EtaMap.onMapValueChanged
            ' Keeps the conductor preset's eta in step with the eta map whenever the map reports a
            ' change. This class does not push edits made through Conductor_eta back to the map.
            Me.m_ConductorPresets.Eta = Me.m_Conductor_EtaMap.NodeValue
        End Sub
        ''' <summary>
        ''' Same for k: a change to the k map updates the conductor preset's K.
        ''' </summary>
        Private Sub m_Conductor_KMap_onMapValueChanged() Handles m_Conductor_KMap.onMapValueChanged
            Me.m_ConductorPresets.K = Me.m_Conductor_KMap.NodeValue
        End Sub

        ''' <summary>
        ''' Preset holders. Initialize and the ConductorPresets and InterfacePresets setters replace
        ''' them as whole objects.
        ''' </summary>
        Private WithEvents m_ConductorPresets As ConductorPresetsType
        Private WithEvents m_InterfacePresets As DielectricPresetsType

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses above attach to whichever map Initialize
        ''' assigns. Fresnel averages their values per channel on the scanline path.
        ''' </summary>
        Protected WithEvents m_Conductor_EtaMap As Map.Color
        Protected WithEvents m_Conductor_KMap As Map.Color

    End Class
End Namespace
