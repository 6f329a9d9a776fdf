' Renders a whole image by Metropolis sampling of bidirectional light paths. Precalc gathers the
' direct lights and builds a power-weighted light distribution; RenderSamples then runs Render
' once for the entire frame rather than per sample. Render first evaluates many seeded bootstrap
' paths through L at every depth and turns their luminances into a distribution whose integral
' sets the image scale. It then runs nChains parallel chains that start from bootstrap seeds,
' propose mutated paths, splat current and proposed contributions into the viewport Multichannel
' weighted by the acceptance probability, and accept or reject. L splits each path into s light
' and t camera vertices, builds both subpaths with RandomWalk, joins them in ConnectBDPT and
' weights the result with MisWeight; the nested PathVertex structure holds throughput, forward and
' reverse densities and microfacet data, and reads the Shared flags directly.
Imports System.ComponentModel
Imports System.Drawing.Design

Imports BELSAZO.Node.Connection

Namespace Engine.Render
''' <summary>
''' Inherits the direct light list, depth-of-field settings, channel fields and Get_DOFSample from
''' MonteCarlo and implements IMetropolis. The attribute hides the engine itself from the property
''' grid. Most members below are hidden the same way, while the NewMetro_ switches marked
''' Browsable(True) stay visible.
''' </summary>
<Browsable(False)>
Public Class MetropolisML8c
    Inherits MonteCarlo
    Implements IMetropolis

#Region "Shared properties"
    ''' <summary>
    ''' Shared rather than per instance because the nested PathVertex structure has no reference to
    ''' its engine and reads these flags directly. In Le, when this is true and the previous vertex
    ''' reflected or refracted, environment radiance comes from Environment.MipMapValue at a
    ''' roughness-based level instead of the scene environment map.
    ''' </summary>
    Public Shared shared_EnvMapMipMap As Boolean = True
    ''' <summary>
    ''' Scale for the older level-of-detail formula in PathVertex.Le, lod = (1 − Glossy)² × this
    ''' value; e.g. Glossy 0.5 gives 0.25 × 0.035 = 0.00875. The newer formula is used instead when
    ''' the matching NewReflect or NewRefraction flag is on.
    ''' </summary>
    Public Shared shared_EnvMapMipMapCoeff As Single = 0.035F
    ''' <summary>
    ''' Chooses between the microfacet dielectric code in PathVertex (BxDF_Sample_f_pbrt4,
    ''' bsdf_f_pbrt4) and the older BTDF shader path through Get_BrdfSamples and BTDFS. It applies
    ''' both in RandomWalk and when PathVertex.f evaluates a refraction vertex, and it also selects
    ''' the mip-level formula in Le.
    ''' </summary>
    Public Shared shared_NewMetro_NewRefraction As Boolean = True
    ''' <summary>
    ''' When true, Refract_pbrt4 asks Ray.GetRefractionIor for the inner and outer indices and sets
    ''' eta to iorOut / iorIn, in place of the material eta or its reciprocal.
    ''' </summary>
    Public Shared shared_NewMetro_NewRefractionIor As Boolean = False
    ''' <summary>
    ''' Selects the alternative branch in Refract_pbrt4 that builds the transmitted vector from the
    ''' ratio iorIn / iorOut with explicit cosines, instead of the default eta-based formula.
    ''' </summary>
    Public Shared shared_NewMetro_NewRefractionNew As Boolean = False
    ''' <summary>
    ''' Checked first in Refract_pbrt4: when true, the whole refraction is handed to
    ''' Ray.GetRefractionRay and the other two refraction flags have no effect there.
    ''' </summary>
    Public Shared shared_NewMetro_NewRefractionNew2 As Boolean = False
    ''' <summary>
    ''' Chooses microfacet conductor sampling and evaluation in PathVertex versus the older BRDFS
    ''' shader samples for Reflect vertices. It has the same double role as the refraction flag,
    ''' including the mip-level formula in Le.
    ''' </summary>
    Public Shared shared_NewMetro_NewReflect As Boolean = True
    ''' <summary>
    ''' Only affects the older shader evaluation in PathVertex.BRDFS and BTDFS: true calls the
    ''' shader's F method, false its BRDFS method.
    ''' </summary>
    Public Shared shared_NewMetro_f_pdf As Boolean = False

#End Region

#Region "Variables"
    ''' <summary>
    ''' Backing field of MaxDepth. Render evaluates depths 0 to this value for every bootstrap
    ''' index, so bootstrap storage grows by a factor of MaxDepth + 1.
    ''' </summary>
    Private m_MaxDepth As Integer
    Protected m_RTClipArea As ClipArea
    Private m_NumSamples As Long
    Private m_SamplesDone As Long
    ''' <summary>
    ''' width and height receive the screen size through ResetMetropolis during Precalc.
    ''' </summary>
    Private width As Integer
    Private height As Integer

    ''' <summary>
    ''' Reset in Precalc; its SamplePerPixel value is what IMetropolis.SamplePerPixel reports.
    ''' </summary>
    <Browsable(False)>
    Public Property Status As BELSAZO.Engine.AA.Sampling.RTStatus
#End Region

#Region "Properties"

    ''' <summary>
    ''' Reported to callers through IMetropolis.SaveBackUp.
    ''' </summary>
    <Browsable(False)>
    Public Property SaveHDRBackUp As Boolean = True

    ''' <summary>
    ''' These channel overrides return the MonteCarlo backing fields unchanged and carry
    ''' Browsable(False).
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property Diffusion As ChannelAttributes
        Get
            Return m_Diffusion
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property Reflection As ChannelAttributes
        Get
            Return m_Reflection
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property ReflectionInternal As ChannelAttributes
        Get
            Return m_ReflectionInternal
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property Refraction As ChannelAttributes
        Get
            Return m_Refraction
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property [Shadows] As ChannelAttributes
        Get
            Return m_Shadows
        End Get
    End Property

    <Browsable(False)>
    Public Overrides Property Mutual As Boolean = False
    <Browsable(False)>
    Public Overrides Property PDFTryDirect As Integer = 100
    <Browsable(False)>
    Public Overrides Property NoCausticByDiffusion As Boolean
        Get
            Return m_NoCausticByDiffusion
        End Get
        Set(value As Boolean)
            m_NoCausticByDiffusion = value
        End Set
    End Property
    <Browsable(False)>
    Public Overrides Property AdjustSampleByIntensity As Boolean
        Get
            Return m_AdjustSampleByIntensity
        End Get
        Set(value As Boolean)
            m_AdjustSampleByIntensity = value
        End Set
    End Property
    ''' <summary>
    ''' Forwards to m_DepthOfField.Enable. When on, camera rays come from Get_DOFSample. Camera_We,
    ''' Camera_Sample_Wi and PathVertex.PerspectiveCamera_PDF_We then use the lens area
    ''' π·m_sLensRadius² and the focal distance m_sFocalDistance, instead of area 1 and focus 1.
    ''' </summary>
    Public Property DepthOfField As Boolean
        Get
            Return m_DepthOfField.Enable
        End Get
        Set(value As Boolean)
            m_DepthOfField.Enable = value
        End Set
    End Property
    <Browsable(False)>
    Public Overridable Property MaxDepth As Integer
        Get
            Return m_MaxDepth
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 0..100, e.g. 150 becomes 100 and −3 becomes 0. With 0, every bootstrap
            ' index and chain uses only depth 0, the single split s = 0, t = 2.
            m_MaxDepth = Clamp(value, 0, 100)
        End Set
    End Property

#End Region

#Region "Initialization"
    ''' <summary>
    ''' Construction runs the same Initialize that Clear uses, so a new engine and a cleared one
    ''' start from identical defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Sets defaults in a fixed order. The filter table must be allocated before Filter is
    ''' assigned, because the Filter setter fills it at once through PrecalcFilter.
    ''' </summary>
    Private Sub Initialize()
        Try
            Me.m_Sampling = MonteCarlo.Sampling.Custom
            MaxDepth = 10
            ' Removes the AAEngine input connection inherited from the base; getNextSamples and
            ' RenderSamples here do not use anti-aliasing samples.
            Me.m_colInConnection.Remove("AAEngine")
            m_Quality = New HaltonPresetsType(HaltonPresets.Medium)
            ' An upper bound of 10000 gives 10001 entries, matching the loop 0 To 10000 in
            ' PrecalcFilter: one entry per step of 1/10000 over [0,1].
            m_arFilter = New Single(10000) {}
            Filter = Filters.MitchellNetravali
            Me.Status = New BELSAZO.Engine.AA.Sampling.RTStatus
            Reset()
        Catch ex As System.Exception
            ' Any failure during setup is rethrown as the engine's exception type, with the caught
            ' exception passed to its constructor.
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            ' Base state is cleared first; Initialize then restores this engine's defaults (depth
            ' 10, Mitchell-Netravali filter, medium quality) on top of it.
            MyBase.Clear()
            Me.Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Set"
    <Browsable(False)>
    Public Overrides Property AAEngine As BELSAZO.Engine.AA.BaseAAEngine
        Get
            Return MyBase.AAEngine
        End Get
        Set(value As AA.BaseAAEngine)
            MyBase.AAEngine = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field of Quality. The presets structure keeps a preset name and a sample count
    ''' consistent with each other.
    ''' </summary>
    Protected m_Quality As HaltonPresetsType
#End Region

#Region "PreCalc And LightSampling"
    ''' <summary>
    ''' Built in Precalc, passed by Render to every L call, and read directly by the s = 1
    ''' connection. It is valid only after Precalc, and Render never writes it, so the parallel
    ''' chains only read it.
    ''' </summary>
    Private m_lightDistribution As Distribution.Distribution1D

    ''' <summary>
    ''' Must run before Render. It refreshes m_DirectLights and the light distribution from the
    ''' current scene, stores the screen size and resets status. The timers and the g_MSPathWrong
    ''' counter are recreated for this frame.
    ''' </summary>
    Public Overrides Sub Precalc(v_RTParameters As Scene.RT_Parameters)
        MyBase.Precalc(v_RTParameters)
        g_Time_CheckPolyIntersect = New Stopwatch()
        g_Time_Traversal = New Stopwatch()
        g_Time_Shader = New Stopwatch()
        g_MSPathWrong = 0
        '-----------------------------------
        With v_RTParameters.ViewPort
            m_DirectLights = GetDirectLights(v_RTParameters)
            ' Depends on m_DirectLights from the previous line: the distribution has one entry per
            ' direct light in that list's order, and that entry index is the lightIndex stored in
            ' vertices.
            m_lightDistribution = ComputeLightSamplingCDF()
            Call Me.ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)
            Me.Status.Reset()
        End With
    End Sub

    ''' <summary>
    ''' Returns a one-element array holding a sample at (0,0), whatever the task index. The image is
    ''' produced by Render when RenderSamples is called.
    ''' </summary>
    Public Overrides Function getNextSamples(TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters) As AA.Sample()
        Dim arSamples(-1) As AA.Sample
        Return New AA.Sample() {New AA.Sample(New PointF2D(0, 0))}
    End Function

    ''' <summary>
    ''' Does not draw the incoming samples. It only asks the Multichannel to refresh with scale 1
    ''' and count 1, because splatting already happens inside Render.
    ''' </summary>
    Public Overrides Sub DrawSamples(v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As AA.Sample, ByRef arSamplesOut() As AA.Sample)
        With v_RTParameters.ViewPort
            .Multichannel.RefreshAllValues(1, 1, True)
        End With
    End Sub

    ''' <summary>
    ''' Ignores the task index and both sample arrays, and runs the complete bootstrap and Markov
    ''' chain render for the viewport.
    ''' </summary>
    Public Overrides Sub RenderSamples(TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByRef Results() As AA.Sample)
        Call Render(v_RTParameters)
    End Sub

#End Region

#Region "SampleLighting"

    ''' <summary>
    ''' m_SamplesDone and m_NumSamples are Long; CULng raises an overflow exception if one of them
    ''' is negative.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property SampleIndex As ULong
        Get
            Return CULng(Me.m_SamplesDone)
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property SampleNumber As ULong
        Get
            Return CULng(Me.m_NumSamples)
        End Get
    End Property

    ''' <summary>
    ''' Returns an independent uniform number from RandUnit; the Metropolis sampler is not
    ''' consulted.
    ''' </summary>
    Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
        Return RandUnit()
    End Function

    ''' <summary>
    ''' Only stores the dimensions in width and height.
    ''' </summary>
    Public Sub ResetMetropolis(v_width As Integer, v_height As Integer)
        width = v_width
        height = v_height
    End Sub

    ''' <summary>
    ''' Edited through the presets converter and editor; assigning replaces the whole structure
    ''' value.
    ''' </summary>
    <TypeConverterAttribute(GetType(BELSAZO.Properties.Presets.PresetsConverter)),
     Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(UITypeEditor))>
    Public Property Quality As HaltonPresetsType
        Get
            Return m_Quality
        End Get
        Set(value As HaltonPresetsType)
            m_Quality = value
        End Set
    End Property

#End Region

#Region "Render"

    ''' <summary>
    ''' Builds the discrete light-selection weights. Each non-environment light with a material
    ''' weighs Intensity × Area × π, e.g. intensity 2 over area 0.5 gives π ≈ 3.14. The environment
    ''' weighs as much as all other lights together. Lights without a material keep weight 0.
    ''' </summary>
    Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
        Dim nLights As Integer = (m_DirectLights.Count)
        Dim lightPower() As Single = New Single(nLights - 1) {}
        Dim areaRef As Single = 1
        'Get the area of the biggest light object
        For Each light As DirectLight In m_DirectLights
            Dim area_current As Single = light.objInstance.Shape.Area(light.objInstance)
            If (area_current > areaRef) Then
                areaRef = area_current
            End If
        Next light
        'Sum all powers
        Dim lightPowerSum As Single = 0
        Dim maxLightPower As Single = 0
        For i As Integer = 0 To nLights - 1
            Dim objInstance As BELSAZO.Instance.BaseInstance = m_DirectLights(i).objInstance
            If TypeOf objInstance Is BELSAZO.Instance.Environment Then Continue For
            If objInstance.Material IsNot Nothing Then
                ' The material is cast to Surface, so a light whose material is another type makes
                ' this cast throw.
                Dim Intensity As Single = CType(objInstance.Material, BELSAZO.Material.Surface).LightMap.Intensity
                lightPower(i) = CSng(Intensity * objInstance.Shape.Area(objInstance) * modCommons.Pi)
            End If
            lightPowerSum += lightPower(i)
            maxLightPower = Math.Max(maxLightPower, lightPower(i))
        Next i
        ' If nothing else emits (for example, only an environment light is present), the sum is
        ' forced to 1. The environment then still gets a positive weight, and the distribution is
        ' not all zero.
        If (lightPowerSum <= 0) Then
            lightPowerSum = 1
        End If
        ' Only the first environment light receives the combined weight; with two area lights of
        ' weight 2 and 6, it gets 8, half of the total of 16.
        For i As Integer = 0 To nLights - 1
            If (TypeOf m_DirectLights(i).objInstance Is BELSAZO.Instance.Environment) Then
                lightPower(i) = lightPowerSum
                Exit For
            End If
        Next i
        ' Entry order matches m_DirectLights, so a sampled index can be used directly as an index
        ' into that list.
        Return New Distribution.Distribution1D(lightPower, nLights)
    End Function

    ''' <summary>
    ''' Instance wrapper over the Shared field, so setting it on one engine changes every engine and
    ''' every PathVertex.Le evaluation.
    ''' </summary>
    <Browsable(False)>
    Public Property EnvMapMipMap As Boolean
        Get
            Return shared_EnvMapMipMap
        End Get
        Set(value As Boolean)
            shared_EnvMapMipMap = value
        End Set
    End Property

    ''' <summary>
    ''' Same Shared-wrapper behaviour as EnvMapMipMap: the coefficient is global to all engines.
    ''' </summary>
    <Browsable(False)>
    Public Property EnvMapMipMapCoeff As Single
        Get
            Return shared_EnvMapMipMapCoeff
        End Get
        Set(value As Single)
            shared_EnvMapMipMapCoeff = value
        End Set
    End Property

    ''' <summary>
    ''' Produces the radiance of one bidirectional sample for a given depth, plus the raster point
    ''' to splat to and the channel and opacity of the first camera hit. With depth d there are d +
    ''' 2 ways to split the path. One split is drawn uniformly and its result is multiplied by d + 2
    ''' to compensate for picking only one of them.
    ''' </summary>
    Private Function L(v_RTParameters As Scene.RT_Parameters, lightDistr As Distribution.Distribution1D, sampler As MetroSampler8c, depth As Integer, ByRef pRaster As PointF2D, ByRef channel As Ray.RayType, ByRef opacity As Color.ColorF) As Color.ColorF
        ' The camera stream feeds the strategy choice, the raster position and the camera subpath.
        ' The light subpath and the connection then draw from streams 1 and 2, started in that
        ' order below.
        sampler.StartStream(cameraStreamIndex)
        Dim nStrategies As Integer
        Dim s, t As Integer
        If (depth = 0) Then
            nStrategies = 1
            s = 0
            t = 2
        Else
            nStrategies = depth + 2
            ' s is uniform over 0..d+1 and t = d + 2 − s, so s + t always equals d + 2. E.g. depth
            ' 3 and Get1D 0.43 give floor(2.15) = 2, so s = 2 and t = 3. Min keeps s below d + 2
            ' if the product reaches it.
            s = Math.Min(CInt(Fix(sampler.Get1D() * nStrategies)), (nStrategies - 1))
            t = nStrategies - s
            ' A debug strategy overrides depth, strategy count and split regardless of the depth
            ' passed in. Each preset keeps nStrategies = depth + 2 = s + t, so the multiplication
            ' below stays consistent. Depth 0 is never overridden because this branch is skipped
            ' for it.
            If NewMetro_StrategyDebug = StrategyDebug.S1_T2 Then
                depth = 1
                nStrategies = 3
                s = 1
                t = 2
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S1_T3 Then
                depth = 2
                nStrategies = 4
                s = 1
                t = 3
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S1_T4 Then
                depth = 3
                nStrategies = 5
                s = 1
                t = 4
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S1_T5 Then
                depth = 4
                nStrategies = 6
                s = 1
                t = 5
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S0_T3 Then
                depth = 1
                nStrategies = 3
                s = 0
                t = 3
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S0_T4 Then
                depth = 2
                nStrategies = 4
                s = 0
                t = 4
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S0_T5 Then
                depth = 3
                nStrategies = 5
                s = 0
                t = 5
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S2_T2 Then
                depth = 2
                nStrategies = 4
                s = 2
                t = 2
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S2_T3 Then
                depth = 3
                nStrategies = 5
                s = 2
                t = 3
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S2_T1 Then
                depth = 1
                nStrategies = 3
                s = 2
                t = 1
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S3_T1 Then
                depth = 2
                nStrategies = 4
                s = 3
                t = 1
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S4_T1 Then
                depth = 3
                nStrategies = 5
                s = 4
                t = 1
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S3_T2 Then
                depth = 3
                nStrategies = 5
                s = 3
                t = 2
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S3_T3 Then
                depth = 4
                nStrategies = 6
                s = 3
                t = 3
            End If
        End If
        ' The array holds exactly t camera vertices, all starting as zeroed structures.
        Dim cameraVertices(t - 1) As PathVertex

        '-------------------------
        Dim objViewport As Viewport = v_RTParameters.ViewPort
        ' A clip area is used only when it lies inside the screen; the raster point is then spread
        ' over the clip rectangle. E.g. left 100, top 50, width 200, height 100 and Get2D (0.5,
        ' 0.25) give (200, 75). Otherwise the whole screen is sampled.
        If (NewMetro_Clip.Right > 0 And NewMetro_Clip.Down > 0 And NewMetro_Clip.Top >= 0 And NewMetro_Clip.Left >= 0 And NewMetro_Clip.Width <= objViewport.ScreenSize.X And NewMetro_Clip.Height <= objViewport.ScreenSize.Y) Then
            Dim ff As New PointF2D(NewMetro_Clip.Width, NewMetro_Clip.Height)
            pRaster = sampler.Get2D() * ff
            pRaster += New PointF2D(NewMetro_Clip.Left, NewMetro_Clip.Top)
        Else
            pRaster = sampler.Get2D() * objViewport.ScreenSize
        End If
        '-------------------------

        If (Me.GenerateCameraSubpath(v_RTParameters, sampler, t, pRaster, cameraVertices) <> t) Then Return Color.ColorF.Zero
        ' Reached only when the camera subpath has exactly t vertices; a shorter walk (escape,
        ' absorption, zero pdf) already returned zero, because each split is defined for that
        ' exact length.
        sampler.StartStream(lightStreamIndex)
        Dim lightVertices(s - 1) As PathVertex
        ' With s = 0 the generator returns 0 at once and lightVertices is an empty array.
        ' Otherwise the light subpath must reach exactly s vertices, or the sample is zero.
        If (Me.GenerateLightSubpath(v_RTParameters, sampler, s, Nothing, lightDistr, lightVertices) <> s) Then Return Color.ColorF.Zero
        sampler.StartStream(connectionStreamIndex)
        ' The connection may overwrite pRaster (t = 1 reprojects the light vertex onto the film),
        ' so the returned splat position is the one the connection produced.
        Dim L_Radiance As Color.ColorF = Me.ConnectBDPT(v_RTParameters, lightVertices, cameraVertices, s, t, lightDistr, sampler, pRaster) * nStrategies
        ' Vertex 1 is the first surface or environment vertex of the camera path; Render tags the
        ' splat with its ray type and opacity. With t = 1 no such vertex exists, so Dummy and full
        ' opacity are used.
        channel = If(t > 1, cameraVertices(1).RType, Ray.RayType.Dummy)
        opacity = If(t > 1, cameraVertices(1).Opacity, Color.ColorF.One)
        Return L_Radiance
    End Function

#Region "BootStrap"
    ''' <summary>
    ''' When true, Render splats every bootstrap path straight into the image, uses nBootstrap
    ''' without scaling to image size, and returns before any Markov chain runs.
    ''' </summary>
    <Browsable(True)>
    Public Property NewMetro_BootstrapDemo As Boolean = False
    ''' <summary>
    ''' None, S1_T2, S1_T3, S1_T4, S1_T5, S0_T3, S0_T4, S0_T5, S2_T2, S2_T3, S2_T1, S3_T1, S4_T1, S3_T2, S3_T3
    ''' </summary>
    <Browsable(True)>
    Public Property NewMetro_StrategyDebug As StrategyDebug = StrategyDebug.None
    ''' <summary>
    ''' These four switches make ConnectBDPT return zero for, in order, s = 0, t = 1, s = 1 and all
    ''' other splits.
    ''' </summary>
    <Browsable(True)>
    Public Property NewMetro_NoS0 As Boolean = False
    <Browsable(True)>
    Public Property NewMetro_NoT1 As Boolean = False
    <Browsable(True)>
    Public Property NewMetro_NoS1 As Boolean = False
    <Browsable(True)>
    Public Property NewMetro_NoOthers As Boolean = False
    ''' <summary>
    ''' MisWeight is still computed when this is off; only the multiplication is skipped, so every
    ''' strategy is added at full weight.
    ''' </summary>
    <Browsable(True)>
    Public Property NewMetro_MisWeight As Boolean = True
    ''' <summary>
    ''' When true, the connection result is replaced by a grey colour equal to the MIS weight, so
    ''' the image shows weights instead of radiance.
    ''' </summary>
    <Browsable(True)>
    Public Property NewMetro_MisWeight_Test As Boolean = False
    ''' <summary>
    ''' Read by L; it is used only when its bounds fit inside the screen.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_Clip As ClipArea
    ''' <summary>
    ''' The NewMetro_ refraction, reflection and f_pdf properties are instance views of the Shared
    ''' flags above, so changing one through any engine affects all of them.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_NewRefraction As Boolean
        Get
            Return shared_NewMetro_NewRefraction
        End Get
        Set(ByVal value As Boolean)
            shared_NewMetro_NewRefraction = value
        End Set
    End Property
    <Browsable(False)>
    Public Property NewMetro_NewRefractionIor As Boolean
        Get
            Return shared_NewMetro_NewRefractionIor
        End Get
        Set(ByVal value As Boolean)
            shared_NewMetro_NewRefractionIor = value
        End Set
    End Property
    <Browsable(False)>
    Public Property NewMetro_NewRefractionNew As Boolean
        Get
            Return shared_NewMetro_NewRefractionNew
        End Get
        Set(ByVal value As Boolean)
            shared_NewMetro_NewRefractionNew = value
        End Set
    End Property
    <Browsable(False)>
    Public Property NewMetro_NewRefractionNew2 As Boolean
        Get
            Return shared_NewMetro_NewRefractionNew2
        End Get
        Set(ByVal value As Boolean)
            shared_NewMetro_NewRefractionNew2 = value
        End Set
    End Property
    <Browsable(False)>
    Public Property NewMetro_NewReflect As Boolean
        Get
            Return shared_NewMetro_NewReflect
        End Get
        Set(ByVal value As Boolean)
            shared_NewMetro_NewReflect = value
        End Set
    End Property
    <Browsable(False)>
    Public Property NewMetro_f_pdf As Boolean
        Get
            Return shared_NewMetro_f_pdf
        End Get
        Set(ByVal value As Boolean)
            shared_NewMetro_f_pdf = value
        End Set
    End Property
    ''' <summary>
    ''' Selects which Shape.Sample overload DiffuseAreaLight_Sample_Le uses. True takes point,
    ''' normal and pdfPos from the shape call directly; false transforms an object-space sample to
    ''' world space and uses 1/area as pdfPos.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_DiffuseArea_Test_Sample As Boolean = False
    ''' <summary>
    ''' Each LimitRefractBeta switch serves one connection case (t = 1, general, s = 1). When on, it
    ''' drops a connection whose product of endpoint throughputs is 1 or brighter and involves a
    ''' refraction vertex.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_T1_LimitRefractBeta As Boolean = True
    <Browsable(False)>
    Public Property NewMetro_OTHERS_LimitRefractBeta As Boolean = True
    <Browsable(False)>
    Public Property NewMetro_S1_LimitRefractBeta As Boolean = True
    ''' <summary>
    ''' For s = 1 only: instead of dropping such a connection, the throughput product is divided by
    ''' its RGB vector length and multiplied with the BSDF value, so the product's length becomes 1.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_S1_ReduceRefractBeta As Boolean = True
    ''' <summary>
    ''' When true, Render adds one traced camera path to the scene as a polyline object and stops
    ''' without rendering.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_ShowRay As Boolean = False
    ''' <summary>
    ''' When true, vertices sampled with the older shader code take their reverse density from the
    ''' shader PDF methods through BTDFS_PDF, instead of PathVertex.bsdf_pdf.
    ''' </summary>
    <Browsable(False)>
    Public Property NewMetro_OldBrdf_PDF As Boolean = False
    ''' <summary>
    ''' Once any diffuse bounce has happened on a path, later reflect or refract vertices get their
    ''' roughness widened by TrowbridgeReitzDistribution_Regularize.
    ''' </summary>
    <Browsable(False)>
    Public Property RegularizeBSDF As Boolean = True
#End Region

    ''' <summary>
    ''' Joins the last light vertex and the last camera vertex into one full path and returns its
    ''' MIS-weighted contribution. s = 0 uses emission at the camera endpoint; t = 1 samples a
    ''' camera point seen from the light endpoint; s = 1 samples a fresh light point seen from the
    ''' camera endpoint; any other split links two existing vertices through G. The freshly sampled
    ''' vertex reaches MisWeight through sampled.
    ''' </summary>
    Private Function ConnectBDPT(v_RTParameters As Scene.RT_Parameters, ByRef lightVertices() As PathVertex, ByRef cameraVertices() As PathVertex, lightPathLength As Integer, cameraPathLength As Integer, lightDistr As Distribution.Distribution1D, ByRef sampler As MetroSampler8c, ByRef pRaster As PointF2D) As Color.ColorF
        ':= s
        Dim pLength As Integer = lightPathLength
        ':= t
        Dim qLength As Integer = cameraPathLength

        ' A camera subpath that escaped and ended on the environment vertex is counted only
        ' through s = 0; when light vertices are present, this split returns zero.
        If ((qLength > 1) And (pLength <> 0) And (cameraVertices((qLength - 1)).type = VertexType.Light)) Then
            Return Color.ColorF.Zero
        End If

        Dim L As New Color.ColorF
        Dim objViewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BELSAZO.Instance.BaseCamera = objViewport.Camera
        Dim objScene As Scene = v_RTParameters.Scene
        Dim sampled As New PathVertex()

        If (pLength = 0) Then
            '--- s = 0: the camera path hits a light
            If NewMetro_NoS0 Then Return Color.ColorF.Zero

            ' Needs t ≥ 2, which L guarantees for s = 0 (depth 0 gives t = 2, other depths t =
            ' depth + 2). Emission is taken toward the previous camera vertex and multiplied by
            ' the accumulated throughput.
            Dim pt As PathVertex = cameraVertices((qLength - 1))
            If (pt.IsLight) Then
                L = (pt.Le(v_RTParameters, cameraVertices((qLength - 2))) * pt.beta)
            End If
        ElseIf (qLength = 1) Then
            '--- t = 1: connect the light path to the camera
            If NewMetro_NoT1 Then Return Color.ColorF.Zero

            ' The light endpoint must be connectible. Camera_Sample_Wi returns importance and a
            ' solid-angle pdf; its raster output replaces pRaster, so the splat lands where this
            ' light vertex projects.
            Dim qt As PathVertex = lightVertices((pLength - 1))
            If qt.IsConnectible Then
                Dim lightWeight As Color.ColorF
                Dim wi As Point3D
                Dim ptPdf As Single = 0
                Dim vis As Ray = Nothing
                lightWeight = Camera_Sample_Wi(v_RTParameters, qt, sampler.Get2D(), wi, ptPdf, pRaster, vis)
                If ((ptPdf > 0) And (Not lightWeight = Color.ColorF.Zero)) Then
                    ' The camera vertex's throughput is importance divided by pdf, so beta carries
                    ' the camera sampling weight.
                    sampled = PathVertex.CreateCamera(objScene, camera, objViewport, vis, (lightWeight / ptPdf))
                    Dim coeff As Color.ColorF = qt.beta * sampled.beta
                    ' The connection is dropped only when limiting is on, the throughput product
                    ' has luminance 1 or more, and the light endpoint is a refraction vertex.
                    If (Not NewMetro_T1_LimitRefractBeta) Or (coeff.Luminance() < 1 Or qt.RType <> Ray.RayType.Refraction) Then
                        L = qt.beta * qt.f(sampled, TransportMode.Importance) * sampled.beta
                    End If
                    ' The cosine at the light endpoint uses its shading normal ns, which is the
                    ' normal before bump mapping.
                    If qt.IsOnSurface Then L = L * Math.Abs(wi.DOT(qt.ns))
                    If Not L = Color.ColorF.Zero Then
                        ' Visibility is tested from the camera vertex. force_p0 is needed because
                        ' camera vertices have a zero normal and are not on a surface.
                        L *= Integrator_Tr_pbrt4(sampled, qt, True, False)
                    End If
                End If
            End If
        ElseIf (pLength = 1) Then
            '--- s = 1: sample a point on a light
            If NewMetro_NoS1 Then Return Color.ColorF.Zero

            ' The light is chosen with m_lightDistribution from the connection stream. Its choice
            ' pdf lightPdf becomes part of the new light vertex's throughput, Le / (lightSamplPDF
            ' × lightPdf).
            Dim pt As PathVertex = cameraVertices((qLength - 1))
            If pt.IsConnectible Then
                ' Guards the index lookup below when the scene has no direct lights.
                If m_DirectLights.Length() = 0 Then Return Color.ColorF.Zero
                Dim lightWeight As Color.ColorF
                Dim sampled_TEMP As New PathVertex
                Dim lightPdf As Single
                Dim lightNum As Integer = m_lightDistribution.SampleDiscrete(sampler.Get1D(), lightPdf)
                Dim light As DirectLight = m_DirectLights(lightNum)
                Dim lightSampl As Point3D = Nothing
                Dim lightSamplPDF As Single = 0.0F

                If light.LightType = DirectLightType.Environment Then
                    ' Both light kinds fill lightSampl with the direction toward the light and
                    ' sampled_TEMP with the sampled position, normal and pdf.
                    lightWeight = InfiniteAreaLight_Sample_Li(pt.newRay, sampler.Get2D(), lightSampl, lightSamplPDF, sampled_TEMP, light.objInstance, v_RTParameters)
                Else
                    lightWeight = DiffuseAreaLight_Sample_Li(pt.newRay, pt.objRenderSession.P, pt.N, sampler.Get2D(), lightSampl, lightSamplPDF, sampled_TEMP, light.objInstance,
                                                             light.objLightMaterial, v_RTParameters)
                End If
                If ((lightSamplPDF > 0) And Not (lightWeight = Color.ColorF.Zero)) Then
                    '--- Add ray to path
                    Dim newray As New Ray(sampled_TEMP.Sample.Sample, lightSampl, If(light.LightType = DirectLightType.Environment, Ray.RayType.Environment, Ray.RayType.Direct))
                    ' The light vertex is built from a ray that starts at the sampled light point,
                    ' typed Environment or Direct so IsLight and IsInfiniteLight recognise it. Its
                    ' normal is the sampled light normal, which is zero for the environment.
                    newray.N = sampled_TEMP.N
                    sampled = PathVertex.CreateLight(objScene, camera, objViewport, newray, lightWeight / (lightSamplPDF * lightPdf), 0, light, lightNum, pt)
                    ' pdfFwd is replaced by the density of starting a light subpath at this point,
                    ' which MisWeight needs for the s = 1 split.
                    sampled.pdfFwd = sampled.PdfLightOrigin(v_RTParameters, pt, lightDistr)
                    Dim coeff As Color.ColorF = pt.beta * sampled.beta
                    ' Same limit as for t = 1, but tested on the average RGB of the throughput
                    ' product and on the camera endpoint's ray type.
                    If (Not NewMetro_S1_LimitRefractBeta) Or (coeff.Average() < 1 Or pt.RType <> Ray.RayType.Refraction) Then
                        L = pt.beta * pt.f(sampled, TransportMode.Radiance) * sampled.beta
                    ElseIf NewMetro_S1_ReduceRefractBeta Then
                        ' Example: a product of (3, 4, 0) has length 5 and becomes (0.6, 0.8, 0);
                        ' the BSDF is then applied without the separate throughputs.
                        Dim luminanza As Single = CSng(Math.Sqrt(coeff.R * coeff.R + coeff.G * coeff.G + coeff.B * coeff.B))
                        coeff /= luminanza
                        L = pt.f(sampled, TransportMode.Radiance) * coeff
                    End If
                    ' The cosine uses the sampled direction lightSampl against the camera
                    ' endpoint's shading normal.
                    If pt.IsOnSurface Then L = L * Math.Abs(lightSampl.DOT(pt.ns))
                    If Not L = Color.ColorF.Zero Then
                        ' Occlusion is tested from the camera endpoint with two_sides on; a
                        ' shadowed connection contributes zero.
                        L *= Integrator_Tr_pbrt4(pt, sampled, False, True)
                    End If
                End If
            End If
        Else
            '--- Others (BDPT)
            If NewMetro_NoOthers Then Return Color.ColorF.Zero

            Dim lt As PathVertex = lightVertices((pLength - 1))
            Dim qt As PathVertex = cameraVertices((qLength - 1))
            ' Both endpoints must be connectible. Each BSDF is evaluated toward the other vertex,
            ' the light one in importance mode and the camera one in radiance mode.
            If (lt.IsConnectible And qt.IsConnectible) Then
                Dim coeff As Color.ColorF = lt.beta * qt.beta
                ' In VB, And binds tighter than Or, so the test passes when limiting is off, the
                ' product luminance is below 1, or neither endpoint is a refraction vertex.
                If (Not NewMetro_OTHERS_LimitRefractBeta) Or (coeff.Luminance() < 1 Or lt.RType <> Ray.RayType.Refraction And qt.RType <> Ray.RayType.Refraction) Then
                    L = lt.beta * lt.f(qt, TransportMode.Importance) * qt.f(lt, TransportMode.Radiance) * qt.beta
                End If
                If Not L = Color.ColorF.Zero Then
                    ' G carries 1/distance², the cosines at surface endpoints, and visibility.
                    L *= G(lt, qt)
                End If
            End If
        End If

        If Not L = Color.ColorF.Zero Then
            ' Skipped for zero contributions. Otherwise the weight is always computed, even when
            ' only the test switch uses it.
            Dim misW As Single = Me.MisWeight(v_RTParameters, lightVertices, cameraVertices, sampled, pLength, qLength, lightDistr)
            If NewMetro_MisWeight Then L *= misW
            If NewMetro_MisWeight_Test Then L = New Color.ColorF(misW, misW, misW)
        End If
        ' A NaN from any factor is turned into zero here, before the value reaches splatting and
        ' the acceptance ratio in Render.
        If Single.IsNaN(L.Luminance()) Then
            L = Color.ColorF.Zero
        End If
        Return L
    End Function

    '--- Light sampling
    Private Function InfiniteAreaLight_Sample_Li(myRTRay As Ray, u As PointF2D, ByRef wi As Point3D, ByRef pdf As Single, ByRef DirectVertex As PathVertex, instance As BELSAZO.Instance.BaseInstance, v_RTParameters As Scene.RT_Parameters) As Color.ColorF
        ' The environment's own sampler returns radiance, direction and a solid-angle pdf. The
        ' direction is then converted from the environment's axis order (Y and Z swapped, one sign
        ' flipped) into camera space.
        Dim L As Color.ColorF = (DirectCast(instance, BELSAZO.Instance.Environment)).InfiniteLight_Sample_Li(u, wi, pdf, Nothing)
        wi = New Point3D(wi.X, wi.Z, -wi.Y)
        wi = v_RTParameters.ViewPort.Camera.Get_TransformNormal(wi)
        ' The light point is placed 2 × 1.25 × WorldRadius from the ray origin along wi, e.g.
        ' WorldRadius 10 puts it 25 units away. The zero normal makes IsOnSurface false, so no
        ' cosine is applied at it.
        Dim WorldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25F
        DirectVertex.Sample.Sample = myRTRay.O + wi * (2.0F * WorldRadius)
        DirectVertex.N = Point3D.Zero
        DirectVertex.Sample.PDF = pdf
        Return L
    End Function

    ''' <summary>
    ''' Samples a point on an area light relative to the shading point; wi points from the ray
    ''' origin to that point. The returned radiance is the light map evaluated at the sample with
    ''' view direction −wi.
    ''' </summary>
    Private Function DiffuseAreaLight_Sample_Li(myRTRay As Ray, IntersP As Point3D, IntersN As Point3D, u As PointF2D, ByRef wi As Point3D, ByRef pdf As Single, ByRef DirectVertex As PathVertex, instance As BELSAZO.Instance.BaseInstance, material As BELSAZO.Material.Surface, v_RTParameters As Scene.RT_Parameters) As Color.ColorF
        '--- Area light (meshes and primitives)
        Dim n As Point3D
        Dim ps As Point3D

        ' The shape sampler fills the normal n, the point ps and the pdf; the SampleType passes it
        ' the shading point and normal.
        instance.Shape.Sample(IntersP, u, n, ps, pdf, instance, New BELSAZO.Shape.SampleType(IntersP, IntersN, 0))

        wi = (ps - myRTRay.O).NormalizeFun()

        DirectVertex.Sample.Sample = ps
        DirectVertex.N = n
        DirectVertex.Sample.PDF = pdf

        Dim objSession As RenderSession = New RenderSession(ps, n, n, -wi, 0, v_RTParameters.ViewPort, v_RTParameters.ViewPort.Camera, v_RTParameters.Scene, instance, material, myRTRay, Nothing)

        Return material.LightMap.Get_Value(objSession)
    End Function

    ''' <summary>
    ''' Samples a lens point as seen from ref: the pinhole origin, or a point on a disk of radius
    ''' m_sLensRadius when depth of field is on. Returns importance toward ref and the solid-angle
    ''' pdf dist² / (|cos| × lensArea); e.g. dist 4, cos 0.8 and a pinhole give 20.
    ''' </summary>
    Private Function Camera_Sample_Wi(v_RTParameters As Scene.RT_Parameters, ref As PathVertex, u As PointF2D, ByRef wi As Point3D, ByRef pdf As Single, ByRef pRaster As PointF2D, ByRef visibray As Ray) As Color.ColorF
        Dim pLens As Point3D = Point3D.Zero
        If (DepthOfField) Then
            Dim ff As PointF2D = m_sLensRadius * PointF2D.SampleUniformDiskConcentric(u)
            pLens = New Point3D(ff.X, ff.Y, 0)
        End If
        Dim pCamera As Point3D = pLens
        Dim pTarget As New Point3D(0, 0, -1)
        visibray = New Ray(pCamera, pTarget, Ray.RayType.Screen)
        wi = pCamera - ref.P
        Dim dist As Single = wi.Length()
        wi = wi * (1 / dist)
        '--- pdf calculation
        Dim metro As MetropolisML8c = DirectCast(v_RTParameters.Scene.RenderEngine, MetropolisML8c)
        ' Depth of field and lens radius are read from the scene's render engine, which must be a
        ' MetropolisML8c for this cast to succeed.
        Dim lensArea As Single = If(metro.DepthOfField, CSng(Math.PI * Sqr(metro.m_sLensRadius)), 1.0F)
        pdf = (dist * dist) / (Math.Abs(pTarget.DOT(wi)) * lensArea)

        '--- Radiance calculation
        Dim rayG As Ray = Ray.GetRayByNewDirection(pCamera, -wi, Ray.RayType.Screen)
        ' The reversed direction −wi runs from the camera toward ref; Camera_We projects it to
        ' find the raster point.
        rayG.N = pTarget
        Return Me.Camera_We(v_RTParameters, rayG, pRaster)
    End Function

    ''' <summary>
    ''' Importance of a camera ray. It is zero behind the camera or when the ray lands outside the
    ''' screen; otherwise 1 / (A × lensArea × cos⁴), where A is the image-plane area spanned by the
    ''' screen corners. E.g. cos 1, A 0.5 and a pinhole give 2.
    ''' </summary>
    Private Function Camera_We(v_RTParameters As Scene.RT_Parameters, RTRay As Ray, ByRef pRaster2 As PointF2D) As Color.ColorF
        Dim camVector As Point3D = New Point3D(0, 0, -1)
        Dim cosTheta As Single = (RTRay.D.DOT(camVector))
        If (cosTheta <= 0) Then
            Return Color.ColorF.Zero
        End If
        ' The focus point is where the ray reaches the focal depth (1 for a pinhole) along the
        ' view axis. Projecting it gives the raster point, which is also returned through
        ' pRaster2.
        Dim pFocus As Point3D = (RTRay.O + (RTRay.D * (If(DepthOfField, m_sFocalDistance, 1.0F) / cosTheta)))
        Dim pRaster As PointF2D = Get_Perspective2Raster(v_RTParameters.ViewPort.Camera, pFocus)
        pRaster2 = pRaster

        If (pRaster.X < 0) Or (pRaster.X >= v_RTParameters.ViewPort.ScreenSize.X) Or (pRaster.Y < 0) Or (pRaster.Y >= v_RTParameters.ViewPort.ScreenSize.Y) Then
            Return Color.ColorF.Zero
        End If
        Dim lensArea As Single
        lensArea = If(DepthOfField, CSng(Math.PI * Sqr(m_sLensRadius)), 1.0F)
        Dim p_RenderFromCamera As Point3D, px_RenderFromCamera As Point3D
        p_RenderFromCamera = Me.RenderFromCamera(v_RTParameters.ViewPort.Camera, New PointF2D(0, 0))
        px_RenderFromCamera = Me.RenderFromCamera(v_RTParameters.ViewPort.Camera, New PointF2D(v_RTParameters.ViewPort.ScreenSize.X, v_RTParameters.ViewPort.ScreenSize.Y))
        ' Scaling each corner direction by 1/Z puts both corners on the same depth plane, so their
        ' X and Y spans give the area A.
        p_RenderFromCamera *= 1 / p_RenderFromCamera.Z
        px_RenderFromCamera *= 1 / px_RenderFromCamera.Z
        Dim A As Single = Math.Abs((px_RenderFromCamera.X - p_RenderFromCamera.X) * (px_RenderFromCamera.Y - p_RenderFromCamera.Y))
        Dim cos2 As Single = (cosTheta * cosTheta)

        Return New Color.ColorF(CSng(1 / (A * lensArea * cos2 * cos2)))
    End Function

    ''' <summary>
    ''' Returns the normalized direction of the camera ray through a raster position; the origin is
    ''' discarded.
    ''' </summary>
    Private Function RenderFromCamera(camera As BELSAZO.Instance.BaseCamera, pRaster As PointF2D) As Point3D
        Dim dCamera As New Point3D()
        Dim oCamera As New Point3D()
        '--- Evaluate ray passing through pixel (px, py)
        camera.RT_GetPerspectiveRay(pRaster.X, pRaster.Y, dCamera, oCamera)
        dCamera.Normalize()
        Return dCamera
    End Function

    ''' <summary>
    ''' Projects a camera-space point to raster coordinates. The point is moved to depth −1,
    ''' transformed by the transpose adjoint of the projection matrix, negated, and shifted by half
    ''' the screen size.
    ''' </summary>
    Private Function Get_Perspective2Raster(camera As BELSAZO.Instance.BaseCamera, P As Point3D) As PointF2D
        P *= 1 / (-P.Z)
        Dim pCamera As Point3D = (-Matrix4.Transpose_adjoint(camera.ProjectionMatrix).VertexMultiply(P))
        Return New PointF2D(pCamera.X + CSng(camera.ScreenSize.X / 2), pCamera.Y + CSng(camera.ScreenSize.Y / 2))
    End Function

    ''' <summary>
    ''' Geometric term between two vertices: 1/distance², times |cos| at each endpoint that lies on
    ''' a surface, times visibility. E.g. distance 2 with cosines 1 and 0.5 gives 0.25 × 0.5 =
    ''' 0.125.
    ''' </summary>
    Private Function G(v0 As PathVertex, v1 As PathVertex) As Color.ColorF
        Dim d As Point3D = (v0.P - v1.P)
        Dim gg As Single = (1.0F / d.LengthSquared())
        d *= CSng(Math.Sqrt(gg))
        If v0.IsOnSurface Then gg *= Math.Abs(v0.ns.DOT(d))
        If v1.IsOnSurface Then gg *= Math.Abs(v1.ns.DOT(d))
        Return gg * Integrator_Tr_pbrt4(v1, v0, False, True)
    End Function

    '--- MIS Weights (balance heuristic)
    Private Function MisWeight(v_RTParameters As Scene.RT_Parameters, ByRef lightVertices() As PathVertex, ByRef cameraVertices() As PathVertex, ByRef sampled As PathVertex, s As Integer, t As Integer, lightDistr As Distribution.Distribution1D) As Single
        If s + t = 2 Then Return 1

        Dim sumRi As Single = 0

        ' Zero densities are treated as 1 so delta or unset values do not turn ratios into 0 or
        ' infinity; e.g. pdfRev 0 over pdfFwd 0.5 gives 2.
        Dim remap0 As remap0Delegate = Function(f As Single) As Single
                                           Return If(f <> 0, f, 1.0F)
                                       End Function

        ' Structure copies of the endpoints and their predecessors, or Nothing where the index
        ' would be out of range; the flags record which ones exist.
        Dim qs As PathVertex = If(s > 0, lightVertices((s - 1)), Nothing)
        Dim useqsPrev As Boolean = (s > 0)
        Dim pt As PathVertex = If(t > 0, cameraVertices((t - 1)), Nothing)
        Dim useptPrev As Boolean = (t > 0)
        Dim qsPrev As PathVertex = If(s > 1, lightVertices((s - 2)), Nothing)
        Dim useqsPrev_ As Boolean = (s > 1)
        Dim ptPrev As PathVertex = If(t > 1, cameraVertices((t - 2)), Nothing)
        Dim useptPrev_ As Boolean = (t > 1)

        '--- 1) Temporarily update the vertex properties for the current strategy
        Dim sv As ScopedAssignment(Of PathVertex) = Nothing
        Dim tPrev_delta As ScopedAssignment(Of Boolean) = Nothing
        Dim tv_delta As ScopedAssignment(Of Boolean) = Nothing
        Dim ssPdfRev As ScopedAssignment(Of Single) = Nothing
        Dim tPdfRev As ScopedAssignment(Of Single) = Nothing
        Dim sPdfRev As ScopedAssignment(Of Single) = Nothing
        Dim sPrevPdfRev As ScopedAssignment(Of Single) = Nothing

        ' Step 1 overwrites array elements in place through ScopedAssignment. With s = 1 or t = 1,
        ' the freshly sampled vertex replaces the stored endpoint; the endpoints lose their delta
        ' flag; and the four pdfRev values around the connection are recomputed for this split.
        If (s = 1) Then
            sv = New ScopedAssignment(Of PathVertex)(lightVertices((s - 1)), sampled)
        ElseIf (t = 1) Then
            sv = New ScopedAssignment(Of PathVertex)(cameraVertices((t - 1)), sampled)
        End If
        If (useptPrev) Then
            tPrev_delta = New ScopedAssignment(Of Boolean)(cameraVertices((t - 1)).delta, False)
        End If
        If (useqsPrev) Then
            tv_delta = New ScopedAssignment(Of Boolean)(lightVertices((s - 1)).delta, False)
        End If
        If (useptPrev) Then
            ' Reverse density of the camera endpoint: the density of reaching it from the light
            ' endpoint, or, for s = 0, of starting a light subpath there.
            ssPdfRev = New ScopedAssignment(Of Single)(cameraVertices((t - 1)).pdfRev, If((s > 0), lightVertices((s - 1)).Pdf(v_RTParameters, qsPrev, cameraVertices((t - 1))), cameraVertices((t - 1)).PdfLightOrigin(v_RTParameters, ptPrev, lightDistr)))
        End If
        If (useptPrev_) Then
            ' Reverse density of the camera predecessor: reached from the camera endpoint given
            ' the light endpoint, or, for s = 0, from the endpoint treated as a light.
            tPdfRev = New ScopedAssignment(Of Single)(cameraVertices((t - 2)).pdfRev, If((s > 0), cameraVertices((t - 1)).Pdf(v_RTParameters, lightVertices((s - 1)), ptPrev), cameraVertices((t - 1)).PdfLight(v_RTParameters, ptPrev)))
            ' ptPrev is a value copy of the structure, so it is updated by hand to match the array
            ' element changed just above before the next Pdf call uses it.
            ptPrev.pdfRev = cameraVertices((t - 2)).pdfRev
        End If
        If (useqsPrev) Then
            sPdfRev = New ScopedAssignment(Of Single)(lightVertices((s - 1)).pdfRev, cameraVertices((t - 1)).Pdf(v_RTParameters, ptPrev, lightVertices((s - 1))))
        End If
        If (useqsPrev_) Then
            sPrevPdfRev = New ScopedAssignment(Of Single)(lightVertices((s - 2)).pdfRev, lightVertices((s - 1)).Pdf(v_RTParameters, cameraVertices((t - 1)), qsPrev))
        End If

        '--- 2) Sum the MIS ratios
        Dim ratioLight As Single = 1
        ' Camera side: the running product of ratios goes from the endpoint toward the camera and
        ' is added only when neither vertex i nor i − 1 is delta. E.g. t = 3 with ratios 0.5 then
        ' 2 adds 0.5 and 1.0, a sum of 1.5, giving weight 0.4 without light-side terms.
        For i As Integer = (t - 1) To 1 Step -1
            ratioLight *= (remap0(cameraVertices((i)).pdfRev) / remap0(cameraVertices((i)).pdfFwd))
            If Not cameraVertices(i).delta And Not cameraVertices(i - 1).delta Then sumRi += ratioLight
        Next i
        '--- Light side
        Dim ratioCamera As Single = 1
        ' Light side, same scheme down to vertex 0. At vertex 0 the light's IsDeltaLight stands in
        ' for the missing predecessor's delta flag, and that property is always False.
        For i As Integer = (s - 1) To 0 Step -1
            ratioCamera *= (remap0(lightVertices((i)).pdfRev) / remap0(lightVertices((i)).pdfFwd))
            ' Sum this ratio only if both vertices are not Dirac delta functions
            Dim deltaLightv_i As Boolean = If(i > 0, lightVertices((i - 1)).delta, lightVertices((0)).IsDeltaLight)
            If (Not lightVertices((i)).delta) And (Not deltaLightv_i) Then sumRi += ratioCamera
        Next i

        '--- 3) Restore the vertex properties
        If s = 1 Then
            ' Step 3 writes back the values saved in step 1, so the subpaths return to their
            ' earlier contents for later calls.
            sv.rollback(lightVertices((s - 1)))
        ElseIf t = 1 Then
            sv.rollback(cameraVertices((t - 1)))
        End If
        If useptPrev Then
            tPrev_delta.rollback(cameraVertices((t - 1)).delta)
        End If
        If useqsPrev Then
            tv_delta.rollback(lightVertices((s - 1)).delta)
        End If
        If (useptPrev) Then
            ssPdfRev.rollback(cameraVertices((t - 1)).pdfRev)
        End If
        If (useptPrev_) Then
            tPdfRev.rollback(cameraVertices((t - 2)).pdfRev)
        End If
        If (useqsPrev) Then
            sPdfRev.rollback(lightVertices((s - 1)).pdfRev)
        End If
        If (useqsPrev_) Then
            sPrevPdfRev.rollback(lightVertices((s - 2)).pdfRev)
        End If

        Return 1 / (1 + sumRi)
    End Function

    ''' <summary>
    ''' Returns visibility between two vertices as 0 or 1; no attenuation is modelled. The ray
    ''' starts at p0 with its normal when p0 is on a surface, at p0 pointing away from p1 when
    ''' force_p0 is set, and otherwise at p1 toward p0.
    ''' </summary>
    Private Function Integrator_Tr_pbrt4(p0 As PathVertex, p1 As PathVertex, Optional force_p0 As Boolean = False, Optional two_sides As Boolean = False) As Color.ColorF
        Dim visibility_ray As Ray
        If p0.IsOnSurface Then
            visibility_ray = Ray.GetVisibilityRay(p0.P, p0.N, p1.P)
        ElseIf force_p0 Then
            Dim dir As Point3D = (p0.P - p1.P).NormalizeFun()
            visibility_ray = Ray.GetVisibilityRay(p0.P, dir, p1.P)
        Else
            visibility_ray = Ray.GetVisibilityRay(p1.P, p1.N, p0.P)
        End If
        visibility_ray.two_sides = two_sides
        ' A zero-length direction (coincident points) counts as visible.
        If (visibility_ray.D.LengthSquared() = 0.0F) Then
            Return Color.ColorF.One
        End If
        Dim Intersection As IntersectionPoint = p0.objRenderSession.Scene.CheckIntersection(visibility_ray)
        ' The path is blocked only if the first hit lies within the ray's ShadowCheckLength, so
        ' hits beyond the target point do not shadow it.
        If ((Intersection.Instance IsNot Nothing) AndAlso (Intersection.Distance <= visibility_ray.ShadowCheckLength)) Then
            Return Color.ColorF.Zero
        End If
        Return Color.ColorF.One
    End Function

    '------------------------
    Private Function GenerateCameraSubpath(v_RTParameters As Scene.RT_Parameters, sampler As MetroSampler8c, maxDepth As Integer, pFilm As PointF2D, ByRef path() As PathVertex) As Integer
        ' Builds up to maxDepth camera vertices. Vertex 0 is the camera with throughput 1, and
        ' RandomWalk adds at most maxDepth − 1 more. The returned count is what L compares with t.
        If (maxDepth = 0) Then
            Return 0
        End If

        Dim alpha As Color.ColorF = Color.ColorF.One
        Dim objViewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BELSAZO.Instance.BaseCamera = objViewport.Camera
        ' The lens position uses a separate 2D draw of the camera stream, after the raster draw
        ' made in L.
        Dim cameraRay As Ray = PerspectiveCamera_GenerateRayDifferential(camera, pFilm, sampler.Get2D())
        Dim pdfPos As Single, pdfDir As Single
        Dim objScene As Scene = v_RTParameters.Scene
        path(0) = PathVertex.CreateCamera(objScene, camera, objViewport, cameraRay, alpha)
        ' Only the directional pdf is passed on; RandomWalk turns it into vertex 1's area density.
        path(0).PerspectiveCamera_PDF_We(v_RTParameters, cameraRay, pdfPos, pdfDir)

        Return RandomWalk(v_RTParameters, cameraRay, sampler, alpha, pdfDir, (maxDepth - 1), TransportMode.Radiance, path) + 1
    End Function

    ''' <summary>
    ''' Builds a pinhole ray from the origin through the raster point; with depth of field,
    ''' Get_DOFSample replaces it using the lens sample.
    ''' </summary>
    Private Function PerspectiveCamera_GenerateRayDifferential(camera As BELSAZO.Instance.BaseCamera, pFilm As PointF2D, pLens As PointF2D) As Ray
        Dim dCamera As New Point3D()
        Dim oCamera As New Point3D()
        '--- Evaluate ray passing through pixel (px, py)
        camera.RT_GetPerspectiveRay(pFilm.X, pFilm.Y, dCamera, oCamera)
        Dim pCamera As Point3D = dCamera.NormalizeFun()
        Dim cameraRay As Ray = New Ray(Point3D.Zero, pCamera, Ray.RayType.Screen)
        If (DepthOfField) Then
            cameraRay = Get_DOFSample(pCamera, pLens)
        End If
        Return cameraRay
    End Function

    '------------------------
    Private Function GenerateLightSubpath(v_RTParameters As Scene.RT_Parameters, sampler As MetroSampler8c, maxDepth As Integer, ByRef time As Single, lightDistr As Distribution.Distribution1D, ByRef path() As PathVertex) As Integer
        ' Builds up to maxDepth light vertices. Returns 0 for s = 0, for a scene without lights,
        ' or when the emission sample fails.
        If (maxDepth = 0) Then
            Return 0
        End If

        Dim selectedLightChoosePdf As Single = 1
        If (m_DirectLights.Length() = 0) Then Return 0
        Dim selectedLightNum As Integer
        ' With a single light, no draw is taken and its choice pdf stays 1; otherwise the light is
        ' drawn from lightDistr.
        If (m_DirectLights.Length() > 1) Then
            selectedLightNum = lightDistr.SampleDiscrete(sampler.Get1D(), selectedLightChoosePdf)
        End If
        '--- Select light source (environment or diffuse area light)
        Dim selectedLight As DirectLight = m_DirectLights(selectedLightNum)
        Dim selectedLightInstance As BELSAZO.Instance.BaseInstance = selectedLight.objInstance
        Dim selectedLightMaterial As BELSAZO.Material.Surface = selectedLight.objLightMaterial

        Dim RTRay As Ray = Nothing
        Dim nLight As New Point3D
        Dim pdfPos, pdfDir As Single

        ' Each branch makes two 2D draws, for direction and for position; VB's If operator
        ' evaluates only the branch taken.
        Dim Le As Color.ColorF =
            If(selectedLight.LightType = DirectLightType.Environment, InfiniteAreaLight_Sample_Le(sampler.Get2D(), sampler.Get2D(), selectedLightInstance, v_RTParameters, RTRay, nLight, pdfPos, pdfDir),
               DiffuseAreaLight_Sample_Le(sampler.Get2D(), sampler.Get2D(), selectedLightInstance, selectedLightMaterial, v_RTParameters, RTRay, nLight, pdfPos, pdfDir)
            )

        ' Zero position or direction density, or no emission, ends the subpath with no vertices,
        ' so L returns zero for s > 0.
        If (pdfPos = 0 Or pdfDir = 0 Or Le = Color.ColorF.Zero) Then Return 0

        Dim objViewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BELSAZO.Instance.BaseCamera = objViewport.Camera
        Dim objScene As Scene = v_RTParameters.Scene
        Dim pdf As Single = selectedLightChoosePdf * pdfPos

        ' pdfFwd of the light vertex is the area density of choosing this light and this point.
        path(0) = PathVertex.CreateLight(objScene, camera, objViewport, RTRay, Le, pdf, selectedLight, selectedLightNum, Nothing)
        ' Throughput leaving the light is Le × |cos| / (choice pdf × pdfPos × pdfDir); e.g. Le 10,
        ' cos 0.5, pdf 0.1 and pdfDir 0.25 give 200.
        Dim beta As Color.ColorF = ((Le * Math.Abs(nLight.DOT(RTRay.D))) / (pdf * pdfDir))
        Dim nVertices As Integer = RandomWalk(v_RTParameters, RTRay, sampler, beta, pdfDir, maxDepth - 1, TransportMode.Importance, path)

        If (path(0).IsInfiniteLight) Then
            ' Correct subpath sampling density for infinite area light
            If (nVertices > 0) Then
                ' For an environment light the origin lies on a disk, so vertex 1's density is the
                ' disk density pdfPos (times |cos| if on a surface) instead of a solid-angle
                ' conversion. Vertex 0's density becomes the directional density from
                ' InfiniteLightDensity.
                path(1).pdfFwd = pdfPos
                If path(1).IsOnSurface Then path(1).pdfFwd *= Math.Abs(RTRay.D.DOT(path(1).ng))
            End If
            path(0).pdfFwd = path(0).InfiniteLightDensity(v_RTParameters, lightDistr, RTRay.D)
        End If
        Return (nVertices + 1)
    End Function

    '-------------------------
    Private Function InfiniteAreaLight_Sample_Le(u1 As PointF2D, u2 As PointF2D, instance As BELSAZO.Instance.BaseInstance, v_RTParameters As Scene.RT_Parameters, ByRef myRTRay As Ray, ByRef nLight As Point3D, ByRef pdfPos As Single, ByRef pdfDir As Single) As Color.ColorF
        '--- Sample direction
        Dim direction As Point3D
        ' The environment sampler returns radiance and a solid-angle pdf. The direction is
        ' converted into camera space and then negated so it points into the scene.
        Dim Le As Color.ColorF = (DirectCast(instance, BELSAZO.Instance.Environment)).InfiniteLight_Sample_Le(u1, direction, pdfDir, Nothing)

        direction = New Point3D(direction.X, direction.Z, -direction.Y)
        direction = -v_RTParameters.ViewPort.Camera.Get_TransformNormal(direction)

        nLight = direction

        Dim WorldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25F
        Dim WorldCenter As Point3D = v_RTParameters.Scene.WorldCenter ' sphere center
        Dim v1 As Point3D, v2 As Point3D
        ' v1 and v2 span the disk that is perpendicular to the ray direction.
        Frame.CoordinateSystem(-nLight, v1, v2)

        ' Compute infinite area light ray origin
        Dim Pdisk As PointF2D = PointF2D.SampleUniformDiskConcentric(u2)
        ' A point on a disk of radius 1.25 × WorldRadius around the world centre; the ray origin
        ' is then moved back by that radius, against the ray direction.
        Dim Pdisk3D As Point3D = WorldCenter + (WorldRadius * ((Pdisk.X * v1) + (Pdisk.Y * v2)))
        myRTRay = New Ray((Pdisk3D + (WorldRadius * -nLight)), nLight, Ray.RayType.Environment)

        ' Position pdf (the light pick probability is applied by the caller)
        pdfPos = CSng(1 / (modCommons.Pi * WorldRadius * WorldRadius))
        ' pdfPos is the uniform disk density 1 / (π R²); e.g. WorldRadius 8 gives R 10 and pdfPos
        ' ≈ 0.00318.
        Return Le
    End Function

    ' Area light (meshes and primitives)
    Private Function DiffuseAreaLight_Sample_Le(u1 As PointF2D, u2 As PointF2D, instance As BELSAZO.Instance.BaseInstance, material As BELSAZO.Material.Surface, v_RTParameters As Scene.RT_Parameters, ByRef myRTRay As Ray, ByRef nLight As Point3D, ByRef pdfPos As Single, ByRef pdfDir As Single) As Color.ColorF
        ' Samples an emission ray from an area light: a point on the shape, then a cosine-weighted
        ' direction around its normal. Returns the light map value in that direction.
        Dim pAreaLight As Point3D, nAreaLight As Point3D
        If NewMetro_DiffuseArea_Test_Sample Then
            instance.Shape.Sample(u1, instance, nAreaLight, pAreaLight, pdfPos)
        Else
            instance.Shape.Sample(u1, nAreaLight, pAreaLight, instance, Nothing)
            pAreaLight = instance.Get_TransformPoint(pAreaLight)
            nAreaLight = instance.Get_TransformNormal(nAreaLight)
            pdfPos = Shape_Pdf(instance)
        End If

        ' A zero position density gives no emission.
        If (pdfPos = 0) Then
            Return Color.ColorF.Zero
        End If

        '--- Sample direction
        nLight = nAreaLight
        ' A local cosine-weighted direction is drawn. pdfDir depends only on its z component, and
        ' the direction is then rotated into the frame around the light normal.
        Dim direction As Point3D = Point3D.SampleCosineHemisphere(u2)
        pdfDir = Point3D.CosineHemispherePdf(direction.Z)
        Dim v1 As Point3D, v2 As Point3D
        Frame.CoordinateSystem(nAreaLight, v1, v2)
        direction = ((direction.X * v1 + direction.Y * v2) + (direction.Z * nAreaLight))

        myRTRay = Ray.GetRayByNewDirection(pAreaLight, direction, Ray.RayType.Direct)
        myRTRay.N = nAreaLight
        Dim objSession As RenderSession = New RenderSession(pAreaLight, nAreaLight, nAreaLight, direction, 0, v_RTParameters.ViewPort, v_RTParameters.ViewPort.Camera, v_RTParameters.Scene, instance, material, myRTRay, Nothing)
        Return material.LightMap.Get_Value(objSession)
    End Function

    ''' <summary>
    ''' Uniform area density; an area of 4 gives 0.25. A zero area gives a Single infinity, not an
    ''' exception.
    ''' </summary>
    Private Function Shape_Pdf(instance As BELSAZO.Instance.BaseInstance) As Single
        Return 1.0F / instance.Shape.Area(instance)
    End Function

    '-----------------------
    Private Function RandomWalk(v_RTParameters As Scene.RT_Parameters, RTRay As Ray, ByRef Sampler As MetroSampler8c, beta As Color.ColorF, pdf As Single, maxDepth As Integer, mode As TransportMode, ByRef path() As PathVertex) As Integer
        ' Extends path from index 1 by tracing RTRay, adding one vertex per surface hit and, for
        ' camera paths that escape, one environment vertex. Returns the number added, at most
        ' maxDepth. pdf is the solid-angle density of RTRay and beta its throughput; both are
        ' updated at every bounce.
        If maxDepth = 0 Then Return 0

        Dim objViewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BELSAZO.Instance.BaseCamera = objViewport.Camera
        Dim objScene As Scene = v_RTParameters.Scene

        Dim anyNonSpecularBounces As Boolean = False
        Dim bounces As Integer = 0
        Dim pdf2 As Single = pdf
        Dim lastPbr4_Pdf As Single = 0
        Dim Rind As Single
        Dim surfaceColor As Color.ColorF
        Dim wi As Point3D
        Dim f As Color.ColorF

        While (True)

            ' Light paths test both sides of surfaces when intersecting.
            If (mode = TransportMode.Importance) Then RTRay.two_sides = True
            Dim RTIntersection As IntersectionPoint = v_RTParameters.Scene.CheckIntersection(RTRay)

            ' Zero throughput ends the walk before a vertex is added at this hit.
            If (beta = Color.ColorF.Zero) Then Exit While
            ' n is the index of the new vertex and i1 that of the previous one, since the caller
            ' already placed vertex 0.
            Dim n As Integer = bounces + 1, i1 As Integer = bounces + 1 - 1
            ' No hit: light paths simply end, while camera paths get an environment vertex.
            If (RTIntersection.IntersectionCount = 0) Then
                '--- Importance paths that escape the scene end here
                If (mode <> TransportMode.Radiance) Then Exit While

                '--- Escaped camera path: add a vertex on the environment light
                Dim selectedDirectLight As DirectLight = Nothing
                ' If the scene has no environment light, the index stays −1 and the light stays at
                ' its initial value; the vertex is still added.
                Dim selectedDirectLightIndex As Integer = -1
                For i As Integer = 0 To m_DirectLights.Count - 1
                    If m_DirectLights(i).LightType = DirectLightType.Environment Then
                        selectedDirectLight = m_DirectLights(i)
                        selectedDirectLightIndex = i
                        Exit For
                    End If
                Next

                ' The environment vertex is placed 1.25 × WorldRadius along the ray, facing back.
                ' pdf2 is stored as its pdfFwd without conversion, since CreateLight takes the
                ' density as given.
                Dim WorldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25F
                Dim ptr As Point3D = RTRay.O + (RTRay.D * WorldRadius)
                Dim myRTDirectionEnv As Ray = New Ray(ptr, -RTRay.D, Ray.RayType.Environment)
                myRTDirectionEnv.N = -RTRay.D
                path(n) = PathVertex.CreateLight(objScene, camera, objViewport, myRTDirectionEnv, beta, pdf2, selectedDirectLight, selectedDirectLightIndex, If(n > 0, path((n - 1)), Nothing))
                bounces += 1
                Exit While
            End If

            '--- Initialize the session for the current intersection
            Dim mat As BELSAZO.Material.BaseMaterial = Nothing
            If (RTIntersection.Instance IsNot Nothing) Then mat = RTIntersection.Shape.Material(RTIntersection)
            Dim objSession As New RenderSession
            objSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, RTIntersection.Instance, RTIntersection.Instance.Material, RTRay, Sampler)
            objSession.Intersections = RTIntersection.IntersectionCount
            objSession.Depth = (bounces + 1)

            objSession.V = RTRay.D
            objSession.V.Normalize()
            objSession.SubIndex = RTIntersection.SubIndex

            objSession.N = RTIntersection.N
            objSession.N.Normalize()
            objSession.NOld = objSession.N
            objSession.P = RTIntersection.P
            objSession.UV = RTIntersection.UV
            objSession.wo = RTRay.D

            Dim surface As BELSAZO.Material.Surface = TryCast(mat, BELSAZO.Material.Surface)
            ' A hit whose material is not a Surface ends the walk without adding a vertex.
            If (surface Is Nothing) Then Exit While

            ' Refraction is only a starting value; ComputeScatteringFunctions picks the actual
            ' lobe and the vertex colour.
            Dim ray_type As Ray.RayType = Ray.RayType.Refraction
            '--- Choose the scattering type and the surface color
            ComputeScatteringFunctions(objSession, surface, Sampler, RTRay, mode, ray_type, surfaceColor)

            Dim newRay As New Ray(objSession.P, objSession.V, ray_type)
            newRay.N = objSession.N
            newRay.Inside = RTRay.Inside
            ' CreateSurface converts pdf2, a solid-angle density at the previous vertex, into an
            ' area density at this vertex through the previous vertex's ConvertDensity.
            path(n) = PathVertex.CreateSurface(objScene, camera, objViewport, surface, objSession.Instance, newRay, beta, pdf2, path(i1), mode)
            path(n).Index = n
            path(n).Color = surfaceColor
            path(n).Opacity = Color.ColorF.One

            '--- Emissive surface: link the vertex to its light
            If surface.LightMap.Intensity > 0 Then
                ' An emissive hit is linked to its entry in m_DirectLights by matching instance
                ' hash codes, so IsLight and Le work for s = 0. Such vertices skip the eta and IOR
                ' setup below.
                For i As Integer = 0 To m_DirectLights.Count - 1
                    If m_DirectLights(i).objInstance IsNot Nothing AndAlso m_DirectLights(i).objInstance.GetHashCode = objSession.Instance.GetHashCode Then
                        path(n).light = m_DirectLights(i)
                        path(n).lightIndex = i
                        Exit For
                    End If
                Next
            ElseIf (ray_type = Ray.RayType.Refraction) Then
                ' Refraction vertices store opacity, index of refraction and glossiness. The IOR
                ' is clamped just above 1 because the dielectric code treats eta = 1 as a smooth
                ' interface; e.g. 1.0 becomes 1.0000001.
                path(n).Opacity = surfaceColor
                Rind = surface.IORMap.Get_Value(objSession)
                If (Rind < 1.0000001) Then Rind = 1.0000001F
                path(n).eta = Rind
                path(n).etaA = 1.01F
                path(n).etaB = Rind
                path(n).Glossy = surface.BTDF.GlossyMap.Get_Value(objSession)
                path(n).prev_eta = 1.01F
                ' When the previous vertex refracted through a different instance, that vertex's
                ' eta becomes this vertex's outside index, so nested media chain their indices.
                If (n > 0) AndAlso (path(n - 1).RType = Ray.RayType.Refraction) AndAlso ((path(n).objRenderSession.Instance.GetHashCode <> path(n - 1).objRenderSession.Instance.GetHashCode)) Then
                    path(n).prev_eta = path(n - 1).eta
                    path(n).etaA = path(n - 1).eta
                End If
            ElseIf (ray_type = Ray.RayType.Reflect) Then
                ' Reflect vertices get fixed complex index values, eta 0.177 and k 3.638, for
                ' FrComplex, plus the specular glossiness.
                path(n).eta = 0.177F
                path(n).k = 3.638F
                path(n).Glossy = surface.BRDFS.GlossyMap.Get_Value(objSession)
            End If

            If (ray_type = Ray.RayType.Reflect Or ray_type = Ray.RayType.Refraction) Then
                ' Maps roughness as alpha = 1 − √Glossy with a tiny floor; e.g. Glossy 0.81 gives
                ' 0.1. Both axes are equal, so the lobe is isotropic.
                path(n).alpha_x = PathVertex.TrowbridgeReitzDistribution_RoughnessToAlpha(path(n).Glossy)
                path(n).alpha_y = path(n).alpha_x
                If (RegularizeBSDF And anyNonSpecularBounces) Then path(n).TrowbridgeReitzDistribution_Regularize()
            End If
            bounces += 1
            ' The vertex at the last allowed depth is kept but not scattered.
            If (bounces >= maxDepth) Then
                Exit While
            End If

            '--- Sample BSDF to get new path direction
            Dim wo As Point3D = objSession.wo
            Dim n1 As Point3D = objSession.N
            ' sessionBU is the origin of the next ray; the older branches replace it with a clone
            ' that holds the shader ray.
            Dim sessionBU As RenderSession = objSession.Clone()
            Dim brdfsamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, n1)

            If ray_type = Ray.RayType.Diffuse Then
                ' The microfacet sampler's direction is negated to form the next ray; the same
                ' negation is undone when its density is queried below.
                f = path(n).BxDF_Sample_f_pbrt4(objSession, wo, Sampler.Get1D(), Sampler.Get2D(), mode, wi, pdf2, ray_type)
                wi = -wi
            ElseIf ray_type = Ray.RayType.Reflect Then
                If NewMetro_NewReflect Then
                    f = path(n).BxDF_Sample_f_pbrt4(objSession, wo, Sampler.Get1D(), Sampler.Get2D(), mode, wi, pdf2, ray_type)
                    wi = -wi
                Else
                    Dim newRayR As Ray = Ray.Reflection(objSession)
                    sessionBU = objSession.Clone()
                    sessionBU.Ray = newRayR
                    Get_BrdfSamples(sessionBU, surface.BRDFS, brdfsamples)
                    f = brdfsamples.Samples(0).f
                    wi = brdfsamples.Samples(0).Sample
                    pdf2 = brdfsamples.Samples(0).PDF
                    f *= path(n).Color
                End If
            ElseIf ray_type = Ray.RayType.Refraction Then
                If NewMetro_NewRefraction Then
                    f = path(n).BxDF_Sample_f_pbrt4(objSession, wo, Sampler.Get1D(), Sampler.Get2D(), mode, wi, pdf2, ray_type)
                    wi = -wi
                Else
                    Dim rayR As Ray = Ray.GetRefractionRay(objSession, Rind)
                    sessionBU = objSession.Clone()
                    ' Setting both V and N to the refracted direction makes N·V positive, so
                    ' Get_BrdfSamples accepts the sample.
                    sessionBU.V = -rayR.D
                    sessionBU.N = -rayR.D
                    sessionBU.Ray = rayR
                    Get_BrdfSamples(sessionBU, surface.BTDF, brdfsamples)
                    f = brdfsamples.Samples(0).f
                    wi = brdfsamples.Samples(0).Sample
                    pdf2 = brdfsamples.Samples(0).PDF
                    f *= path(n).Color
                End If
            End If
            ' A zero value or zero pdf ends the walk; the current vertex stays in the path.
            If f = Color.ColorF.Zero Or pdf2 = 0 Then Exit While
            ' Throughput update f × |cos| / pdf; e.g. f 0.3, cosine 0.5 and pdf 0.15 leave beta
            ' unchanged.
            beta *= (f * Math.Abs(wi.DOT(n1)) / pdf2)

            If (NewMetro_OldBrdf_PDF And ((Not NewMetro_NewReflect And ray_type = Ray.RayType.Reflect) Or (Not NewMetro_NewRefraction And ray_type = Ray.RayType.Refraction))) Then
                ' Reverse density: the density of sampling wo given the new direction. It comes
                ' from the old shader PDFs for vertices sampled the old way when requested,
                ' otherwise from the microfacet pdf, and is always evaluated in radiance mode.
                lastPbr4_Pdf = BTDFS_PDF(objSession, surface, ray_type, wo, -wi)
            Else
                lastPbr4_Pdf = path(n).bsdf_pdf(-wi, wo, TransportMode.Radiance)
            End If

            ' Any diffuse bounce sets this for the rest of the walk, enabling regularization of
            ' later glossy vertices.
            anyNonSpecularBounces = anyNonSpecularBounces Or Not (ray_type = Ray.RayType.Reflect Or ray_type = Ray.RayType.Refraction)

            '--- Generate new ray
            RTRay = Ray.GetRayByNewDirection(sessionBU, wi, ray_type)
            '--- Reverse pdf of the previous vertex
            path(i1).pdfRev = path(n).ConvertDensity(lastPbr4_Pdf, path(i1))

        End While
        Return bounces
    End Function

    ''' <summary>
    ''' Clones the session so the V and L changes do not leak back; ray types other than Reflect and
    ''' Refraction return 0.
    ''' </summary>
    Private Function BTDFS_PDF(ByRef r_RenderSession As RenderSession, objMatSurface As BELSAZO.Material.Surface, type As Ray.RayType, V As Point3D, L As Point3D) As Single
        Dim PDF As Single
        Dim objSession As RenderSession = r_RenderSession.Clone()
        objSession.V = V
        objSession.L = L
        ' Reflect rays use the BRDFS shader, refracted rays the BTDF
        If (type = Ray.RayType.Reflect) Then
            PDF = objMatSurface.BRDFS.BRDFSPdf(objSession)
        ElseIf (type = Ray.RayType.Refraction) Then
            PDF = objMatSurface.BTDF.PDF(objSession)
        End If
        Return PDF
    End Function

    ''' <summary>
    ''' Applies bump mapping to the session normal, sets the inside flag for transparent materials,
    ''' then picks one scattering lobe and returns its ray type and colour. NOld was set before the
    ''' call, so ns keeps the unbumped normal.
    ''' </summary>
    Private Sub ComputeScatteringFunctions(ByRef objRenderSession As RenderSession, objMatSurface As BELSAZO.Material.Surface, ByRef Sampler As MetroSampler8c, RTRay As Ray, mode As TransportMode, ByRef type As Ray.RayType, ByRef r_color As Color.ColorF)

        '--- Bump map normal
        If (objMatSurface.BumpMap.Intensity > 0) Then
            ' Only a bump map with a linked input changes the normal; the returned offset is added
            ' and the sum renormalised.
            With objMatSurface.BumpMap
                If (.InConnectionLinked IsNot Nothing) Then
                    Dim dNormal As Point3D = .Get_Value(objRenderSession)
                    objRenderSession.N += dNormal
                    objRenderSession.N.Normalize()
                End If
            End With
        End If

        '--- Inside/outside tracking for transparent surfaces
        Dim objRayInside As Boolean = False
        ' For partly transparent materials, facing the view means outside; otherwise the inside
        ' flag is derived from Pair of the intersection count. The flag is written on the session
        ' ray.
        If (objMatSurface.OpacityMap.Intensity < 1) Then
            If (objRenderSession.N.DOT(objRenderSession.V) > 0) Then
                objRayInside = False
            Else
                objRayInside = Not Pair(objRenderSession.Intersections)
            End If
            objRenderSession.Ray.Inside = objRayInside
        End If

        '--- BSDF
        Dim D As Single
        Dim S As Single
        Dim T As Color.ColorF = Color.ColorF.Null
        Dim CoeffT As Single

        Dim bD As Boolean
        Dim bS As Boolean
        Dim bT As Boolean
        Dim nSpecularComponents As Integer = 0
        ' Exactly one of bD, bS and bT comes back True, and the chosen coefficient scales the
        ' colour below.
        GetBRDFsCoefficients(objMatSurface, objRenderSession, D,
                             S, T, CoeffT, bD, bS, bT, nSpecularComponents, Sampler)

        If bD Then
            type = Ray.RayType.Diffuse
            r_color = objMatSurface.ColorMap.Get_Value(objRenderSession)
            r_color = r_color * D
        ElseIf bS Then
            type = Ray.RayType.Reflect
            r_color = objMatSurface.SpecularColorMap.Get_Value(objRenderSession)
            r_color = r_color * S
        ElseIf bT Then
            type = Ray.RayType.Refraction
            ' The refraction colour is 1 − T, the complement of the transmission colour from the
            ' material.
            r_color = Color.ColorF.One - T
        Else
            type = Ray.RayType.Diffuse
            r_color = objMatSurface.ColorMap.Get_Value(objRenderSession)
            r_color = r_color * D
        End If
    End Sub

    ''' <summary>
    ''' Chooses a single BRDF component based on the material coefficients
    ''' </summary>
    ''' <param name="objMatSurface"></param>
    ''' <param name="r_RenderSession"></param>
    ''' <param name="D">Diffuse coefficient</param>
    ''' <param name="S">Specular coefficient</param>
    ''' <param name="T">Transmission (refraction) color</param>
    ''' <param name="CoeffT">Transmission coefficient of the chosen component</param>
    ''' <param name="bD">True if diffuse was selected</param>
    ''' <param name="bS">True if specular was selected</param>
    ''' <param name="bT">True if refraction was selected</param>
    ''' <param name="nSpecularComponents">Number of specular components</param>
    ''' <param name="Sampler">Metropolis sampler</param>
    Public Sub GetBRDFsCoefficients(objMatSurface As BELSAZO.Material.Surface, r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF,
                                    ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef nSpecularComponents As Integer, ByRef Sampler As MetroSampler8c)

        ' Gets diffuse, specular and transparency weights from the material's energy-preserving
        ' model, then chooses one lobe with a single draw.
        Dim flatness As Single, backscatter As Single, Transp As Single, rolloffAmount As Single, DSAmount As Single
        Dim subsurfaceColor As Color.ColorF

        objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, flatness, backscatter, Transp, rolloffAmount, DSAmount, subsurfaceColor)

        '--- Energy conservation: scale the coefficients if their sum is more than 1
        Dim sum As Single = D + S + Transp
        ' Example: D 0.6, S 0.5 and Transp 0.4 sum to 1.5 and become 0.4, 0.333 and 0.267.
        If (sum > 1) Then
            sum = 1 / sum
            D = (D * sum)
            S = (S * sum)
            Transp *= sum
        End If

        Dim CoeffD As Single = 0
        Dim CoeffS As Single = Transp

        ' Counts the non-zero specular and transmission weights, adding to the value the caller
        ' passed in.
        If (S > 0) Then nSpecularComponents += 1
        If (CoeffS > 0) Then nSpecularComponents += 1

        ' The draw selects diffuse below D, specular below D + S, and transmission below D + S +
        ' Transp; the chosen weight is then set to 1.
        Dim Sample As Single = Sampler.Get1D()
        If (Sample < D) Then
            bD = True
            bS = False
            bT = False
            S = 0
            CoeffD = D
            CoeffT = 0
            D = 1.0F
        ElseIf (Sample < D + S) Then
            bD = False
            bS = True
            bT = False
            D = 0
            CoeffD = S
            CoeffT = 0
            S = 1.0F
        ElseIf (Sample < D + S + CoeffS) Then
            bD = False
            bS = False
            bT = True
            D = 0
            S = 0
            CoeffD = CoeffS
            CoeffS = 1.0F
            CoeffT = CoeffS
        Else
            '--- No component selected: take the strongest one
            Dim arrD(2) As Single
            ' When the weights sum below 1 and the draw lands above that sum, the largest weight
            ' wins and keeps its value. E.g. D 0.2, S 0.3 and Transp 0.1 with draw 0.8 choose
            ' specular with S 0.3, so the colour is scaled by 0.3.
            arrD(0) = D
            arrD(1) = S
            arrD(2) = CoeffS

            Dim MaxW As Integer = 0
            ' Ties keep the earlier lobe: diffuse before specular before transmission.
            If (arrD(1) > arrD(0)) Then MaxW = 1
            If (arrD(2) > arrD(MaxW)) Then MaxW = 2

            If MaxW = 0 Then
                bD = True
                bS = False
                bT = False
                S = 0
                CoeffD = D
                CoeffT = 0
                D = CoeffD
            ElseIf MaxW = 1 Then
                bD = False
                bS = True
                bT = False
                D = 0
                CoeffD = S
                CoeffT = 0
                S = CoeffD
            ElseIf MaxW = 2 Then
                bD = False
                bS = False
                bT = True
                D = 0
                S = 0
                CoeffD = CoeffS
                CoeffS = CoeffS
                CoeffT = CoeffS
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bootstrap paths per depth for a 480×480 image. Render scales this by pixel count, e.g.
    ''' 640×480 gives 133333 paths, each evaluated at every depth.
    ''' </summary>
    Public Property nBootstrap As Integer = 100000
    ''' <summary>
    ''' Chains run MutationsPerPixel × pixel count mutations in total, and the value also enters the
    ''' image scale.
    ''' </summary>
    Public Property MutationsPerPixel As Integer = 100
    ''' <summary>
    ''' sigma and largeStepProbability are passed unchanged to every MetroSampler8c created in
    ''' Render.
    ''' </summary>
    Private sigma As Single = 0.01F
    Private largeStepProbability As Single = 0.3F
    ''' <summary>
    ''' Number of parallel Markov chains that share the total mutation budget.
    ''' </summary>
    Public Property nChains As Integer = 100

    ''' <summary>
    ''' Stream indices for StartStream; nSampleStreams tells each sampler how many streams to keep.
    ''' </summary>
    Private Const cameraStreamIndex As Integer = 0
    Private Const lightStreamIndex As Integer = 1
    Private Const connectionStreamIndex As Integer = 2
    Private Const nSampleStreams As Integer = 3

    ''' <summary>
    ''' Runs in two phases: seeded bootstrap paths estimate the luminance distribution and its
    ''' integral, then chains mutate paths and splat into the viewport Multichannel. ShowRay and
    ''' BootstrapDemo leave early with their own outputs.
    ''' </summary>
    Public Sub Render(v_RTParameters As Scene.RT_Parameters)
        Dim lightDistr As Distribution.Distribution1D = m_lightDistribution

        With v_RTParameters.ViewPort
            Dim imagePixelCount As Integer = .ScreenSize.X * .ScreenSize.Y
            Dim nBootstrapSamples As Integer = Me.nBootstrap
            ' Scales the bootstrap count by image size relative to 480×480; e.g. a 48×48 image
            ' gets 1000 paths. Demo mode keeps nBootstrap unchanged.
            If Not (NewMetro_BootstrapDemo) Then nBootstrapSamples = CInt((imagePixelCount / (480 * 480)) * nBootstrap)
            ' One weight slot per seed and depth; e.g. 133333 paths with MaxDepth 10 give 1466663
            ' slots.
            Dim nBootstrapTotalSamples As Integer = (nBootstrapSamples * (MaxDepth + 1))
            Dim bootstrapWeights() As Single = New Single() {0}
            ' In demo mode the one-element array is left as is, because samples are splatted
            ' rather than stored.
            If Not (NewMetro_BootstrapDemo) Then
                '--- Generate bootstrap paths and compute the luminance distribution
                bootstrapWeights = New Single(nBootstrapTotalSamples - 1) {}
                ' Starts the bootstrap progress display at 0.
                v_RTParameters.Scene.PrecalcRaytracing(0, "Bootstrap", -1, False)
            End If
            Dim multi As BELSAZO.Drawing.Multichannel = .Multichannel

            '--- Show a camera path as a scene object
            If (NewMetro_ShowRay) Then
                ' A random bootstrap index seeds a sampler. The raster draw is taken before
                ' StartStream, and the traced path has at most 5 vertices.
                Dim indexRay As Integer = CInt(RandUnit() * nBootstrapSamples)
                Dim sampler As New MetroSampler8c(MutationsPerPixel, indexRay, sigma, largeStepProbability, nSampleStreams)
                Dim VertexNum As Integer = 5
                Dim path(VertexNum - 1) As PathVertex
                Dim objViewport As Viewport = v_RTParameters.ViewPort
                Dim camera As BELSAZO.Instance.BaseCamera = .Camera
                Dim pRaster As PointF2D = (sampler.Get2D() * objViewport.ScreenSize)
                sampler.StartStream(cameraStreamIndex)
                Dim cameraVertexCount As Integer = GenerateCameraSubpath(v_RTParameters, sampler, VertexNum, pRaster, path)
                If cameraVertexCount >= 1 Then
                    Dim tst As New VectorPath
                    ' Room is made for the walk out and back: cameraVertexCount points forward and
                    ' cameraVertexCount − 1 back.
                    ' Example: 3 vertices give P0, P1, P2, P1, P0 with indices 0 to 4.
                    Dim indices(cameraVertexCount - 1 + (cameraVertexCount - 1)) As Integer

                    ' Camera vertices are relative to the camera (camera rays start at its
                    ' origin), so the polyline object is given the camera's position and rotation
                    ' below.
                    For i As Integer = 0 To cameraVertexCount - 1
                        Dim m As Point3D = path(i).P
                        tst.Add_PathVertex(m.X, m.Y, m.Z)
                        indices(i) = i
                    Next

                    Dim iii As Integer = cameraVertexCount - 1

                    ' The return leg repeats the vertices back to vertex 0, filling the second
                    ' half of indices.
                    For i As Integer = cameraVertexCount - 2 To 0 Step -1
                        Dim m As Point3D = path(i).P
                        tst.Add_PathVertex(m.X, m.Y, m.Z)
                        iii += 1
                        indices(iii) = iii
                    Next
                    tst.Add_Path(0, indices)

                    Dim newRay As New BELSAZO.Instance.BaseObject
                    newRay.Name = "Ray_" & indexRay
                    newRay.Shape = tst
                    newRay.Position = camera.Position
                    newRay.Rotation = camera.Rotation
                    v_RTParameters.Scene.Objects.Add(CType(newRay, BELSAZO.Instance.BaseInstance))
                End If
                multi.RefreshAllValues(1, 1, True)
                RiseOnRendering(v_RTParameters, 100)
                Return
            End If

            ' Bootstrap indices 0..n−1 drive the parallel loop.
            Dim podsamplers() As Integer = New Integer(nBootstrapSamples - 1) {}
            For i As Integer = 0 To nBootstrapSamples - 1
                podsamplers(i) = i
            Next

            ' Cancelling the token makes Parallel.ForEach end with OperationCanceledException,
            ' which is caught below; the work done so far is kept.
            Dim cancToken As New Threading.CancellationTokenSource
            Dim ParallelOptionsArgs As New System.Threading.Tasks.ParallelOptions
            ParallelOptionsArgs.CancellationToken = cancToken.Token
            ParallelOptionsArgs.MaxDegreeOfParallelism = v_RTParameters.ServerProperties.NumThreads
            Dim LoopElapsed As Long = 0
            Try
                System.Threading.Tasks.Parallel.ForEach(podsamplers, ParallelOptionsArgs,
                Sub(i)
                    ' Seed = i × (MaxDepth + 1) + depth gives each index and depth its own weight
                    ' slot, and depth = seed Mod (MaxDepth + 1) recovers it later. E.g. MaxDepth
                    ' 10, i 3 and depth 4 give 37, and 37 Mod 11 = 4.
                    For depth As Integer = 0 To MaxDepth
                        Dim seed As Integer = (i * (MaxDepth + 1) + depth)
                        Dim sampler As New MetroSampler8c(MutationsPerPixel, seed, sigma, largeStepProbability, nSampleStreams)
                        Dim pRaster As PointF2D
                        Dim channel As Ray.RayType = Ray.RayType.Dummy
                        Dim opacity As Color.ColorF = Color.ColorF.Zero
                        Dim L_Radiance As Color.ColorF = Me.L(v_RTParameters, lightDistr, sampler, depth, pRaster, channel, opacity)

                        If NewMetro_BootstrapDemo Then
                            Dim rtColor As New Color.RTColor(L_Radiance, Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.One, 1, 0, Ray.RayType.Diffuse)
                            multi.AddValue(pRaster.X, pRaster.Y, rtColor, m_arFilter, 1, 1)
                        Else
                            ' Each seed writes only its own slot, so parallel writes never target
                            ' the same element.
                            bootstrapWeights(seed) = L_Radiance.Luminance()
                        End If
                    Next

                    '--- Progress report
                    Threading.Interlocked.Increment(LoopElapsed)
                    ' Every 1000th index reports progress; a stop request from the host cancels
                    ' the loop.
                    If (i Mod 1000 = 0) Then
                        If (NewMetro_BootstrapDemo) Then multi.RefreshAllValues(1, 1, True)
                        Dim sttop As Boolean = False
                        If (NewMetro_BootstrapDemo) Then
                            RiseOnRendering(v_RTParameters, CSng((LoopElapsed + 1) / nBootstrapSamples * 100), sttop)
                        Else
                            v_RTParameters.Scene.PrecalcRaytracing(CSng((LoopElapsed + 1) / nBootstrapSamples * 100), "Bootstrap", -1, sttop)
                        End If
                        If (sttop) Then cancToken.Cancel()
                    End If
                    ' In demo mode the viewport is redrawn at every 10000th index.
                    If NewMetro_BootstrapDemo AndAlso (i Mod 10000 = 0) Then
                        v_RTParameters.ViewPort.Multichannel.ReDraw()
                    End If
                End Sub)
            Catch ignore As OperationCanceledException
            End Try
            '-- End of bootstrap loop
            If NewMetro_BootstrapDemo Then
                multi.RefreshAllValues(1, 1, True)
                RiseOnRendering(v_RTParameters, 100)
                Return
            End If
            ' Marks bootstrap progress as finished.
            Call v_RTParameters.Scene.PrecalcRaytracing(1, "", -1, False)
            ' Built over all seeds; the chains pick their starting seed from these luminance
            ' weights with SampleDiscrete.
            Dim bootstrapDistribution As New Distribution.Distribution1D(bootstrapWeights, nBootstrapTotalSamples)

            ' The normalization b is the bootstrap integral times the number of depths; e.g.
            ' funcInt 0.02 with MaxDepth 10 gives 0.22. It sets overall brightness through the
            ' refresh scale.
            Dim b As Single = (bootstrapDistribution.funcInt * (MaxDepth + 1))

            '--- Run the Markov chains
            Dim totalPaths As Long = CLng(MutationsPerPixel) * imagePixelCount
            ' totalPaths on the previous line is, for example, 30720000 for 640×480 with 100
            ' mutations per pixel.
            Dim totalChainMutations As Long = 0

            cancToken = New Threading.CancellationTokenSource
            ParallelOptionsArgs = New System.Threading.Tasks.ParallelOptions
            ParallelOptionsArgs.CancellationToken = cancToken.Token
            ParallelOptionsArgs.MaxDegreeOfParallelism = v_RTParameters.ServerProperties.NumThreads
            LoopElapsed = 0
            Dim laSumma As Long = 0
            Dim lastti As Long = 0
            Dim lastti2 As Double
            Dim scale As Single

            Dim chainIDs() As Integer = New Integer(nChains - 1) {}
            For i As Integer = 0 To nChains - 1
                chainIDs(i) = i
                ' Chain shares use floating-point division and are rounded separately, so their
                ' sum can differ slightly from totalPaths; 1000 paths over 3 chains give 333 each,
                ' 999 in all. This sum is the progress denominator.
                totalChainMutations += CLng(Math.Min((i + 1) * totalPaths / nChains, totalPaths) - i * totalPaths / nChains)
            Next
            Try
                System.Threading.Tasks.Parallel.ForEach(chainIDs, ParallelOptionsArgs,
                Sub(i)
                    ' The same share formula as in the total above gives this chain's mutation
                    ' count.
                    Dim iThread As Long = CInt(Math.Min((i + 1) * totalPaths / nChains, totalPaths) - i * totalPaths / nChains)
                    ' Each chain's Random is seeded with its id, so its seed choice starts from
                    ' the same random sequence on every run with the same chain count.
                    Dim rng As New System.Random(i)
                    Dim bootstrapPdf As Single = 0
                    ' Brighter bootstrap seeds are picked more often. The seed fixes both the
                    ' starting path and, through Mod, the depth the chain keeps for its whole run.
                    Dim bootstrapIndex As Integer = bootstrapDistribution.SampleDiscrete(CSng(rng.NextDouble()), bootstrapPdf)
                    Dim depth As Integer = (bootstrapIndex Mod (MaxDepth + 1))
                    ' Constructed with the same arguments as the bootstrap sampler for that seed.
                    Dim sampler As New MetroSampler8c(MutationsPerPixel, bootstrapIndex, sigma, largeStepProbability, nSampleStreams)

                    '--- Initial state
                    Dim pRaster As PointF2D
                    Dim channel As Ray.RayType
                    Dim opacity As Color.ColorF
                    ' Current state: the radiance, raster point, channel and opacity of the path
                    ' the chain currently sits on.
                    Dim L_Radiance As Color.ColorF = Me.L(v_RTParameters, lightDistr, sampler, depth, pRaster, channel, opacity)

                    Dim pRasterProposed As PointF2D
                    Dim channelProposed As Ray.RayType
                    Dim opacityProposed As Color.ColorF

                    '--- Run the Markov chain
                    For iChain As Long = 0 To iThread - 1
                        ' Starts a new proposal; the L call that follows reads its sample values
                        ' from the sampler.
                        sampler.StartIteration()
                        Dim proposedL_Radiance As Color.ColorF = Me.L(v_RTParameters, lightDistr, sampler, depth, pRasterProposed, channelProposed, opacityProposed)

                        '--- Accept/reject the proposal
                        Dim a As Single = Math.Min(1.0F, If(L_Radiance.Luminance() > 0.000000001F, proposedL_Radiance.Luminance() / L_Radiance.Luminance(), If(proposedL_Radiance.Luminance() > 0.000000001F, 1.0F, 0.0F)))

                        Dim rtColor As Color.RTColor
                        ' a = min(1, Lp/Lc), or 1 when the current path is black and the proposal
                        ' is not. Both states are splatted every step, the proposal with weight a
                        ' and the current path with 1 − a, each normalised to unit luminance. E.g.
                        ' current luminance 0.5 and proposed 0.2 give a = 0.4, so splats of 0.4
                        ' and 0.6.
                        If (a > 0 And proposedL_Radiance.Luminance() > 0.000000001F) Then
                            rtColor = New Color.RTColor(proposedL_Radiance * a / proposedL_Radiance.Luminance(), opacityProposed, 1, 0, channelProposed)
                            multi.AddValue(pRasterProposed.X, pRasterProposed.Y, rtColor, m_arFilter, 1, 1)
                        End If

                        If (L_Radiance.Luminance() > 0.000000001F) Then
                            rtColor = New Color.RTColor(L_Radiance * (1 - a) / L_Radiance.Luminance(), opacity, 1, 0, channel)
                            multi.AddValue(pRaster.X, pRaster.Y, rtColor, m_arFilter, 1, 1)
                        End If

                        ' Accepts with probability a; the sampler learns the outcome through
                        ' Accept or Reject.
                        If (rng.NextDouble() < a) Then
                            pRaster = pRasterProposed
                            L_Radiance = proposedL_Radiance
                            channel = channelProposed
                            opacity = opacityProposed
                            sampler.Accept()
                        Else
                            sampler.Reject()
                        End If

                        ' Mutation counter shared by all chains, used for progress and for
                        ' scaling.
                        Threading.Interlocked.Increment(LoopElapsed)
                        ' About every 10000 mutations progress is reported; a stop request cancels
                        ' all chains and ends this one.
                        If CInt(Math.Floor(LoopElapsed / 10000)) = lastti Then
                            Threading.Interlocked.Increment(lastti)
                            lastti2 = (LoopElapsed + 1) / totalChainMutations
                            Dim nowStop As Boolean = False
                            RiseOnRendering(v_RTParameters, CSng(lastti2 * 100), nowStop)
                            If nowStop Then
                                cancToken.Cancel()
                                Return
                            End If
                        End If
                        ' About every 100000 mutations the image is refreshed with scale b /
                        ' (MutationsPerPixel × fraction done); e.g. b 0.22 and 100 mutations per
                        ' pixel at half done give 0.0044.
                        If CInt(Math.Floor(LoopElapsed / 100000)) = laSumma Then
                            Threading.Interlocked.Increment(laSumma)
                            lastti2 = (LoopElapsed + 1) / totalChainMutations
                            scale = CSng(b / (Me.MutationsPerPixel * lastti2))
                            multi.RefreshAllValues(scale, Me.MutationsPerPixel, True)
                            v_RTParameters.ViewPort.Multichannel.ReDraw()
                        End If
                    Next
                End Sub)
            Catch ignore As OperationCanceledException
            End Try

            ' The final scale uses the fraction of mutations actually run, which is below 1 after
            ' a cancel.
            lastti2 = (LoopElapsed + 1) / totalChainMutations
            scale = CSng(b / (Me.MutationsPerPixel * lastti2))
            Call multi.RefreshAllValues(scale, Me.MutationsPerPixel, True)
            RiseOnRendering(v_RTParameters, 100)
        End With
    End Sub

#Region "BXDF"
    '--- Get BRDF samples
    Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession,
                                            v_BRDFS As BELSAZO.BRDF.iBRDFS, ByRef BrdfSamples As BELSAZO.Material.Surface.RTBrdfSamples)

        ' Older shader sampling: a sample is drawn only when N faces V. It is drawn in a local
        ' frame built from the shader's X direction, Wn and the normal, using the Metropolis
        ' sampler's 2D draw; otherwise PDF 0 marks that there is no sample.
        Dim Sample As Single() = New Single(1) {}
        Dim gg As Point3D = r_RenderSession.N
        Dim ggg As Point3D = r_RenderSession.V
        If gg.DOT(ggg) > 0 Then
            Dim Wo As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim Wn As Point3D = gg * Wo
            ' The cast requires the session's sampler to be a MetroSampler8c.
            Dim objMetro As MetroSampler8c = DirectCast(r_RenderSession.Sampler, MetroSampler8c)
            Dim CamType As Ray.RayType = r_RenderSession.Ray.Type
            r_RenderSession.wo = Point3D.WorldToLocal(ggg, Wo, Wn, gg)
            Dim Pbrdf As PointF2D = objMetro.Get2D()
            BrdfSamples.Samples(0) = (v_BRDFS.BRDFSSample(r_RenderSession, Pbrdf))

            With BrdfSamples.Samples(0)
                If .PDF > 0 Then
                    ' The sample is converted back to world space. The shader is then evaluated
                    ' with L = −sample, V and L are restored afterwards, and f is set to the grey
                    ' average of that value.
                    .Sample = Point3D.LocalToWorld(.Sample, Wo, Wn, gg)
                    gg.DOT(.Sample)

                    Dim color8Acc As Color.ColorF
                    Dim Vold As Point3D = r_RenderSession.V
                    r_RenderSession.V = ggg
                    Dim Lold As Point3D = r_RenderSession.L
                    r_RenderSession.L = .Sample * -1.0F
                    color8Acc = v_BRDFS.BRDFS(r_RenderSession)
                    r_RenderSession.V = Vold
                    r_RenderSession.L = Lold
                    .f = New Color.ColorF(color8Acc.Average())
                Else
                    .PDF = 0
                End If
            End With
        Else
            BrdfSamples.Samples(0).PDF = 0
        End If
    End Sub

    '------------------------------------------------------------------------------------
    <Browsable(False)>
    Public Property Filter As Filters
        Get
            Return m_Filter
        End Get
        Set(ByVal value As Filters)
            ' Setting Filter recomputes the lookup table right away, so m_arFilter must already
            ' exist.
            Me.m_Filter = value
            Me.PrecalcFilter()
        End Set
    End Property

    Protected m_Filter As Filters
    ''' <summary>
    ''' Filter weights for x = i / 10000 in [0,1], passed to Multichannel.AddValue with every splat.
    ''' </summary>
    Public m_arFilter() As Single
    Public m_FilterRadius As Single
    Private Sub PrecalcFilter()
        ' E.g. i = 5000 stores the weight at x = 0.5.
        For i As Integer = 0 To 10000
            Me.m_arFilter(i) = Me.ApplyFilters(CSng(i / 10000))
        Next i

        ' The three named filters set radius 2; None keeps the previous radius.
        Select Case m_Filter
            Case Filters.CatmullRom
                Me.m_FilterRadius = 2.0F
            Case Filters.MitchellNetravali
                Me.m_FilterRadius = 2.0F
            Case Filters.Lanczos
                Me.m_FilterRadius = 2.0F
        End Select
    End Sub

    ''' <summary>
    ''' Returns the weight at x in [0,1], scaled to X in [0,2] for the kernel formulas; cases that
    ''' match no branch return 0 at the end.
    ''' </summary>
    Private Function ApplyFilters(X As Single) As Single
        Select Case Me.m_Filter
            Case Filters.CatmullRom
                ' Catmull-Rom piecewise cubic: X 0.5 (x 0.25) gives 0.5 × (2 + 0.25 × (−3.5)) =
                ' 0.5625. X 0 gives 1, and X 2 falls through to 0.
                X *= 2.0F
                If X < -2 Then
                    Return 0
                ElseIf (X < -1) Then
                    Return CSng(0.5 * (4 + X * (8 + X * (5 + X))))
                ElseIf (X < 0) Then
                    Return CSng(0.5 * (2 + X * X * (-5 - 3 * X)))
                ElseIf (X < 1) Then
                    Return CSng(0.5 * (2 + X * X * (-5 + 3 * X)))
                ElseIf (X < 2) Then
                    Return CSng(0.5 * (4 + X * (-8 + X * (5 - X))))
                End If

            Case Filters.MitchellNetravali
                ' Mitchell-Netravali cubics split at X = 1: X 0 gives 0.889, X 0.5 about 0.535,
                ' and X 2 gives 0.
                X *= 2.0F
                If X > 1 Then
                    Return CSng((-7.0F / 3.0F * X * X * X + 12.0F * X * X - 20.0F * X + 32.0F / 3.0F) * (1 / 6))
                Else
                    Return CSng((7.0F * X * X * X - 12.0F * X * X + 16.0F / 3.0F) * (1 / 6))
                End If

            Case Filters.Lanczos
                ' Product sin(X)/X × sin(3X)/(3X), with X 0 returning 1 to avoid 0/0; X 1 gives
                ' about 0.0396.
                X *= 2.0F
                If X = 0 Then Return 1.0F
                Dim u As Single = CSng(Math.Sin(3 * X) / (3 * X))
                Return CSng(Math.Sin(X) / X) * u

            Case Filters.None
                Return 1.0F
        End Select
        Return 0
    End Function

#End Region

#Region "Override"
    ''' <summary>
    ''' Registers two schema sets for the MonteCarlo engine. Version 1.3 is loaded through the
    ''' resources manager, with inner schemas including BaseRenderEngine 2.0 and RayTracing 1.2.
    ''' Version 1.2 has no resource manager, with BaseRenderEngine 1.0 and RayTracing 1.1.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        Dim schemaParent As XML.SchemaType

        schemaParent =
            New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo",
                               "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd",
                               BELSAZO.Resources.Schemas.ResourceManager,
                               1.3F, "")

        schemaParent.InnerSchemas = New List(Of XML.SchemaType)
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Element",
                               "Schemas/BELSAZO.Element.xsd",
                               BELSAZO.Resources.Schemas.ResourceManager,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Node.Connection.Engine",
                               "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd",
                               BELSAZO.Resources.Schemas.ResourceManager,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Node.BaseNode",
                               "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                               BELSAZO.Resources.Schemas.ResourceManager,
                               1.0F,
                               "bn"))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Node.Connections",
                               "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                               BELSAZO.Resources.Schemas.ResourceManager,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine",
                               "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd",
                               BELSAZO.Resources.Schemas.ResourceManager,
                               2.0F, ""))
        schemaParent.InnerSchemas.Add(
           New XML.SchemaType("BELSAZO.Engine.Render.RayTracing",
                              "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd",
                              BELSAZO.Resources.Schemas.ResourceManager,
                              1.2F, ""))
        Schemas.Add(schemaParent)

        schemaParent =
            New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo",
                               "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd",
                               Nothing,
                               1.2F, "")

        schemaParent.InnerSchemas = New List(Of XML.SchemaType)
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Element",
                               "Schemas/BELSAZO.Element.xsd",
                               Nothing,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Node.Connection.Engine",
                               "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd",
                               Nothing,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Node.BaseNode",
                               "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                               Nothing,
                               1.0F,
                               "bn"))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Node.Connections",
                               "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                               Nothing,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
            New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine",
                               "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd",
                               Nothing,
                               1.0F, ""))
        schemaParent.InnerSchemas.Add(
           New XML.SchemaType("BELSAZO.Engine.Render.RayTracing",
                              "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd",
                              Nothing,
                              1.1F, ""))
        Schemas.Add(schemaParent)
    End Sub

    ''' <summary>
    ''' Persistence adds nothing of its own; both reading and writing defer to MonteCarlo.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        MyBase.ReadAttributes(Attributes)
    End Sub

    <Browsable(False)>
    Public ReadOnly Property SamplePerPixel As Integer Implements IMetropolis.SamplePerPixel
        Get
            Return Status.SamplePerPixel
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SaveBackUp As Boolean Implements IMetropolis.SaveBackUp
        Get
            Return SaveHDRBackUp
        End Get
    End Property

    ''' <summary>
    ''' Always True for this engine.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Types"

    ''' <summary>
    ''' Couples a preset name with a sample count. Named presets map to 10, 100, 1000 and 10000, and
    ''' any other count reads back as Custom.
    ''' </summary>
    Public Structure HaltonPresetsType
        Implements BELSAZO.Properties.Presets.iPresets

        Private m_Presets As HaltonPresets
        Private m_NumSamples As Integer
        Public MaxVariance As Single

        ''' <summary>
        ''' Goes through the Presets setter, so the count is filled in from the preset.
        ''' </summary>
        Public Sub New(ByVal v_Presets As HaltonPresets)
            Presets = v_Presets
        End Sub

        ''' <summary>
        ''' The count decides: the preset passed in is replaced by the one matching the count, e.g.
        ''' (High, 100) becomes Medium.
        ''' </summary>
        Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
            m_Presets = v_Presets
            m_NumSamples = v_NumSamples

            m_Presets = GetHaltonPresets()
        End Sub

        <Browsable(False), BELSAZO.Properties.PresetsEnum()>
        Public Property Presets() As HaltonPresets
            Get
                Return m_Presets
            End Get
            Set(ByVal value As HaltonPresets)
                m_Presets = value

                ' Custom leaves the count unchanged.
                Select Case m_Presets
                    Case HaltonPresets.Low : m_NumSamples = 10
                    Case HaltonPresets.Medium : m_NumSamples = 100
                    Case HaltonPresets.High : m_NumSamples = 1000
                    Case HaltonPresets.SuperHigh : m_NumSamples = 10000
                End Select
            End Set
        End Property

        Public Property NumSamples As Integer
            Get
                Return m_NumSamples
            End Get
            Set(ByVal v_Value As Integer)
                ' Clamped to 1..10000, then the preset is derived; e.g. 250 gives Custom and 1000
                ' gives High.
                Me.m_NumSamples = Clamp(v_Value, 1, 10000)
                Me.m_Presets = GetHaltonPresets()
            End Set
        End Property

        ''' <summary>
        ''' Sets the preset on this structure copy and returns a new boxed value built from it.
        ''' </summary>
        Public Function GetPresetsByEnum(v_Valore As Object) As Object Implements BELSAZO.Properties.Presets.iPresets.GetPresetsByEnum
            Presets = CType(v_Valore, HaltonPresets)
            Return New HaltonPresetsType(m_Presets, m_NumSamples)
        End Function

        Private Function GetHaltonPresets() As HaltonPresets
            Select Case Me.m_NumSamples
                Case 10 : Return HaltonPresets.Low
                Case 100 : Return HaltonPresets.Medium
                Case 1000 : Return HaltonPresets.High
                Case 10000 : Return HaltonPresets.SuperHigh
                Case Else : Return HaltonPresets.Custom
            End Select
        End Function

        ''' <summary>
        ''' Always reads "Custom" followed by the count, even for named presets.
        ''' </summary>
        Public Overrides Function ToString() As String Implements BELSAZO.Properties.Presets.iPresets.ToString
            Return "Custom " & m_NumSamples.ToString
        End Function

    End Structure

    ''' <summary>
    ''' Saves a value and assigns a new one through ByRef. rollback writes the saved value into
    ''' whatever location is passed, so the caller must pass the same element; nothing is restored
    ''' unless rollback is called.
    ''' </summary>
    Private Class ScopedAssignment(Of T)
        Private backup As T

        Public Sub New(ByRef v_target As T, v_value As T)
            backup = v_target
            v_target = v_value
        End Sub

        Public Sub rollback(ByRef v_target As T)
            v_target = backup
        End Sub
    End Class

    ''' <summary>
    ''' Polyline shape used by ShowRay to display a traced path; both overrides return Nothing.
    ''' </summary>
    Private Class VectorPath
        Inherits BELSAZO.Shape.Path

        Protected Overrides Function Get_ShapeIntersectRay(objInstance As BELSAZO.Instance.BaseInstance, v_RTRay As Ray, RTParameters As Scene.RT_Parameters) As IntersectionPoint
            Return Nothing
        End Function

        Protected Overrides Function Get_ShapePrecalcInstance(v_Instance As BELSAZO.Instance.BaseInstance) As BELSAZO.Shape.Precalc.BasePrecalc
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' One path vertex. As a structure, assignments and locals such as qt and ptPrev are copies, so
    ''' later changes to array elements are not seen through them. pdfFwd and pdfRev are area
    ''' densities of reaching the vertex from each direction, and beta is the throughput up to it.
    ''' </summary>
    Private Structure PathVertex
        Public Alpha As BELSAZO.Color.ColorF
        Public objRenderSession As RenderSession
        Public Sample As BELSAZO.BRDF.SampleType
        Public DirectVertices As List(Of PathVertex)
        Public Color As BELSAZO.Color.ColorF
        Public RType As Ray.RayType
        Public oldRay As Ray
        Public I As Integer
        Public newRay As Ray
        Public Opacity As BELSAZO.Color.ColorF
        Public Environment As BELSAZO.Color.ColorF
        Public cosAltezza As Single
        Public VertexColor As BELSAZO.Color.ColorF
        Public nSpecularComponents As Integer
        Public SpecularBounce2 As Boolean
        Public Index As Integer
        Public Glossy As Single
        Public TGlossy As Single
        Public TEnter As Boolean
        Public P As Point3D
        Public N As Point3D
        Public LightType As MonteCarlo.DirectLightType
        Public pdfFwd As Single
        Public beta As BELSAZO.Color.ColorF
        Public delta As Boolean
        Public pdfRev As Single
        Public light As MonteCarlo.DirectLight
        Public lightIndex As Integer
        Public type As VertexType
        Public mode As TransportMode
        Public prev_eta As Single
        Public eta As Single
        Public etaA As Single
        Public etaB As Single
        Public alpha_x As Single
        Public alpha_y As Single
        Public k As Single

        ''' <summary>
        ''' Shading normal: the session's NOld, which keeps the normal before bump mapping; falls
        ''' back to N when there is no session.
        ''' </summary>
        Public ReadOnly Property ns As Point3D
            Get
                If objRenderSession IsNot Nothing Then
                    Return objRenderSession.NOld
                Else
                    Return N
                End If
            End Get
        End Property

        ''' <summary>
        ''' Geometric normal; it is zero for camera and environment vertices, which makes
        ''' IsOnSurface false.
        ''' </summary>
        Public ReadOnly Property ng As Point3D
            Get
                Return N
            End Get
        End Property

        ''' <summary>
        ''' Light vertices, environment or direct ray types, and surface vertices linked to an
        ''' emitter all count as lights.
        ''' </summary>
        Public ReadOnly Property IsLight As Boolean
            Get
                Return type = VertexType.Light Or RType = Ray.RayType.Environment Or RType = Ray.RayType.Direct Or light.objInstance IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Emitted radiance from this vertex toward v; zero for non-lights or coincident points.
        ''' For the environment it is looked up along −w, mip-mapped when enabled and v reflected or
        ''' refracted. For an area light it is the instance's light map seen along w.
        ''' </summary>
        Public Function Le(v_RTParameters As Scene.RT_Parameters, v As PathVertex) As BELSAZO.Color.ColorF
            If Not IsLight Then Return BELSAZO.Color.ColorF.Zero
            Dim w As Point3D = v.P - P
            If w.LengthSquared() = 0 Then Return BELSAZO.Color.ColorF.Zero
            w.Normalize()
            If IsInfiniteLight Then
                Dim envSession As New RenderSession()
                envSession.V = -w
                envSession.P = P
                envSession.Camera = v_RTParameters.ViewPort.Camera
                Dim env As BELSAZO.Instance.Environment = DirectCast(light.objInstance, BELSAZO.Instance.Environment)
                If shared_EnvMapMipMap And (v.RType = Ray.RayType.Reflect Or v.RType = Ray.RayType.Refraction) And env IsNot Nothing Then
                    Dim dir As Point3D = envSession.V
                    dir = v_RTParameters.ViewPort.Camera.Get_OriginNormalCamera(dir)
                    Dim vGlossy As Single = v.Glossy
                    Dim lod As Single = 0
                    If v.RType = Ray.RayType.Reflect And shared_NewMetro_NewReflect Or v.RType = Ray.RayType.Refraction And shared_NewMetro_NewRefraction Then
                        ' Newer level formula, (1 − Glossy)^(1/3) / 6 − 0.035: Glossy 0 gives
                        ' about 0.132 and Glossy 1 gives −0.035.
                        lod = CSng(Math.Pow(1 - vGlossy, 1.0F / 3.0F) / 6 - 0.035)
                    Else
                        lod = CSng(Math.Pow(1 - vGlossy, 2)) * shared_EnvMapMipMapCoeff
                    End If
                    Return env.MipMapValue(dir, lod, Nothing)
                Else
                    Return v_RTParameters.Scene.EnvironmentMap.Get_Value(envSession)
                End If
            Else
                Dim lightSession As New RenderSession()
                lightSession.V = w
                lightSession.P = P
                lightSession.N = objRenderSession.N
                lightSession.NOld = objRenderSession.NOld
                lightSession.Camera = v_RTParameters.ViewPort.Camera
                lightSession.Instance = objRenderSession.Instance
                Return DirectCast(objRenderSession.Instance.Material, BELSAZO.Material.Surface).LightMap.Get_Value(lightSession)
            End If
        End Function

        ''' <summary>
        ''' Only light vertices with an Environment ray type qualify; this covers both escaped
        ''' camera paths and sampled environment lights.
        ''' </summary>
        Public ReadOnly Property IsInfiniteLight As Boolean
            Get
                Return type = VertexType.Light And RType = Ray.RayType.Environment
            End Get
        End Property

        ''' <summary>
        ''' Medium is the only non-connectible type, and no Medium vertex is created in this file.
        ''' </summary>
        Public ReadOnly Property IsConnectible As Boolean
            Get
                If type = VertexType.Light Then
                    Return True
                ElseIf type = VertexType.Camera Then
                    Return True
                ElseIf type = VertexType.Surface Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' BSDF toward next, for surface vertices only, with the incoming session ray direction as
        ''' wo and −(direction to next) as wi. Diffuse always uses the pbrt4 evaluation; Reflect and
        ''' Refraction follow the New flags. Non-Direct results are multiplied by the vertex colour.
        ''' </summary>
        Public Function f([next] As PathVertex, Optional mode As TransportMode = TransportMode.Radiance) As BELSAZO.Color.ColorF
            Dim result As BELSAZO.Color.ColorF = Nothing
            Dim wi As Point3D = [next].P - P
            If wi.LengthSquared() = 0 Then Return BELSAZO.Color.ColorF.Zero
            wi.Normalize()
            If type = VertexType.Surface Then
                Dim bsdf As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.One
                If RType = Ray.RayType.Diffuse Then
                    bsdf = bsdf_f_pbrt4(objRenderSession.Ray.D, -wi, RType, mode)
                ElseIf RType = Ray.RayType.Reflect Then
                    If shared_NewMetro_NewReflect Then
                        bsdf = bsdf_f_pbrt4(objRenderSession.Ray.D, -wi, RType, mode)
                    Else
                        bsdf = BRDFS(objRenderSession, objRenderSession.Ray.D, -wi, DirectCast(objRenderSession.Material, BELSAZO.Material.Surface).BRDFS)
                    End If
                ElseIf RType = Ray.RayType.Refraction Then
                    If shared_NewMetro_NewRefraction Then
                        bsdf = bsdf_f_pbrt4(objRenderSession.Ray.D, -wi, RType, mode)
                    Else
                        bsdf = BTDFS(objRenderSession, objRenderSession.Ray.D, -wi, DirectCast(objRenderSession.Material, BELSAZO.Material.Surface).BTDF)
                    End If
                End If
                If RType = Ray.RayType.Direct Then
                    result = bsdf
                Else
                    result = Me.Color * bsdf
                End If
            End If
            Return result
        End Function

        Private Function bsdf_f_pbrt4(woRender As Point3D, wiRender As Point3D, type As Ray.RayType, Optional mode As TransportMode = TransportMode.Radiance) As BELSAZO.Color.ColorF
            Dim result As BELSAZO.Color.ColorF = Nothing
            ' Directions are converted into a frame built on the geometric normal; a grazing wo (z
            ' = 0) gives zero.
            Dim localFrame As Frame = Frame.FromZ(ng)
            Dim wi As Point3D = localFrame.ToLocal(wiRender)
            Dim wo As Point3D = localFrame.ToLocal(woRender)
            If wo.Z = 0 Then
                result = BELSAZO.Color.ColorF.Zero
            ElseIf type = Ray.RayType.Refraction Then
                result = DielectricBxDF_f(wo, wi, mode)
            ElseIf type = Ray.RayType.Reflect Then
                result = ConductorBxDF_f(wo, wi, mode)
            ElseIf type = Ray.RayType.Diffuse Then
                result = DiffuseBxDF_f(wo, wi, mode)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Microfacet conductor value D(wm) × Fresnel × G / (4 cos_i cos_o), where wm is the half
        ''' vector; opposite hemispheres or grazing angles give zero.
        ''' </summary>
        Private Function ConductorBxDF_f(wo As Point3D, wi As Point3D, mode As TransportMode) As BELSAZO.Color.ColorF
            If Not Point3D.SameHemisphere(wo, wi) Then Return BELSAZO.Color.ColorF.Zero
            Dim cosTheta_o As Single = Point3D.AbsCosTheta(wo)
            Dim cosTheta_i As Single = Point3D.AbsCosTheta(wi)
            If cosTheta_i = 0 Or cosTheta_o = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim wm As Point3D = wi + wo
            If wm.LengthSquared() = 0 Then Return BELSAZO.Color.ColorF.Zero
            wm = wm.NormalizeFun()
            Dim fresnel As New BELSAZO.Color.ColorF(Me.FrComplex(Math.Abs(wo.DOT(wm)), eta, k))
            Return TrowbridgeReitzDistribution_D(wm) * fresnel * TrowbridgeReitzDistribution_G(wo, wi) / (4 * cosTheta_i * cosTheta_o)
        End Function

        ''' <summary>
        ''' The same constant for any pair in one hemisphere and zero across it; the colour is
        ''' applied by the caller.
        ''' </summary>
        Private Function DiffuseBxDF_f(wo As Point3D, wi As Point3D, mode As TransportMode) As BELSAZO.Color.ColorF
            If Not Point3D.SameHemisphere(wo, wi) Then Return BELSAZO.Color.ColorF.Zero
            Return New BELSAZO.Color.ColorF(0.31830987F)
        End Function

        ''' <summary>
        ''' Rough dielectric evaluation. Smooth interfaces (eta 1 or zero alpha) return zero here,
        ''' since they are handled only by sampling. The generalized half vector wm = wi × etap + wo
        ''' covers both reflection and transmission.
        ''' </summary>
        Private Function DielectricBxDF_f(wo As Point3D, wi As Point3D, mode As TransportMode) As BELSAZO.Color.ColorF
            If eta = 1 Or alpha_x = 0 Or alpha_y = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim cosTheta_o As Single = Point3D.CosTheta(wo)
            Dim cosTheta_i As Single = Point3D.CosTheta(wi)
            Dim reflect As Boolean = cosTheta_i * cosTheta_o > 0
            Dim etap As Single = 1
            If Not reflect Then
                etap = If(cosTheta_o > 0, eta, 1 / eta)
            End If
            Dim wm As Point3D = wi * etap + wo
            If cosTheta_i = 0 Or cosTheta_o = 0 Or wm.LengthSquared() = 0 Then Return BELSAZO.Color.ColorF.Zero
            ' wm is flipped into the upper hemisphere; microfacets that face away from either
            ' direction give zero.
            wm = Point3D.FaceForward(wm.NormalizeFun(), New Point3D(0, 0, 1))
            If wm.DOT(wi) * cosTheta_i < 0 Or wm.DOT(wo) * cosTheta_o < 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim Fr As Single = FrDielectric(wo.DOT(wm), eta)
            If reflect Then
                Return New BELSAZO.Color.ColorF(TrowbridgeReitzDistribution_D(wm) * TrowbridgeReitzDistribution_G(wo, wi) * Fr / Math.Abs(4 * cosTheta_i * cosTheta_o))
            Else
                Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap) * cosTheta_i * cosTheta_o
                If denom = 0 Then Return BELSAZO.Color.ColorF.Zero
                Dim ft As Single = TrowbridgeReitzDistribution_D(wm) * (1 - Fr) * TrowbridgeReitzDistribution_G(wo, wi) * Math.Abs(wi.DOT(wm) * wo.DOT(wm) / denom)
                If mode = TransportMode.Radiance Then
                    ' In radiance mode transmission is divided by etap²; importance mode leaves it
                    ' unscaled.
                    ft /= Sqr(etap)
                End If
                Return New BELSAZO.Color.ColorF(ft)
            End If
        End Function

        ''' <summary>
        ''' Unpolarized Fresnel reflectance. A negative cosine means inside, so eta is inverted;
        ''' sin²θt ≥ 1 is total internal reflection and returns 1. E.g. cos 1 and eta 1.5 give (0.04
        ''' + 0.04) / 2 = 0.04.
        ''' </summary>
        Private Function FrDielectric(cosTheta_i As Single, eta As Single) As Single
            cosTheta_i = Clamp(cosTheta_i, -1.0F, 1.0F)
            If cosTheta_i < 0 Then
                eta = 1 / eta
                cosTheta_i = -cosTheta_i
            End If
            Dim sin2Theta_t As Single = (1 - Sqr(cosTheta_i)) / Sqr(eta)
            If sin2Theta_t >= 1 Then Return 1
            Dim cosTheta_t As Single = SafeSqrt(1 - sin2Theta_t)
            Dim r_parl As Single = (eta * cosTheta_i - cosTheta_t) / (eta * cosTheta_i + cosTheta_t)
            Dim r_perp As Single = (cosTheta_i - eta * cosTheta_t) / (cosTheta_i + eta * cosTheta_t)
            Return (Sqr(r_parl) + Sqr(r_perp)) / 2
        End Function

        ''' <summary>
        ''' Samples a direction in the local frame of the geometric normal, dispatching on the lobe,
        ''' converts wi back to world space, and tints the result by the vertex colour.
        ''' </summary>
        Friend Function BxDF_Sample_f_pbrt4(objRenderSession As RenderSession, wo As Point3D, uc As Single, u As PointF2D, mode As TransportMode, ByRef wi As Point3D, ByRef pdfValue As Single, type As Ray.RayType) As BELSAZO.Color.ColorF
            Dim localFrame As Frame = Frame.FromZ(ng)
            Dim woLocal As Point3D = localFrame.ToLocal(wo)
            Dim result As BELSAZO.Color.ColorF = Nothing
            If type = Ray.RayType.Refraction Then
                result = DielectricBxDF_Sample_f_pbrt4(objRenderSession, woLocal, wi, uc, u, pdfValue, mode)
            ElseIf type = Ray.RayType.Reflect Then
                result = ConductorBxDF_Sample_f_pbrt4(woLocal, wi, u, pdfValue, mode)
            ElseIf type = Ray.RayType.Diffuse Then
                result = DiffuseBxDF_Sample_f_pbrt4(woLocal, wi, u, pdfValue, mode)
            End If
            wi = localFrame.FromLocal(wi)
            result *= Me.Color
            Return result
        End Function

        ''' <summary>
        ''' Samples a visible microfacet normal, reflects wo about it, and sets pdf = D_visible /
        ''' (4|wo·wm|).
        ''' </summary>
        Private Function ConductorBxDF_Sample_f_pbrt4(wo As Point3D, ByRef wi As Point3D, u As PointF2D, ByRef pdfValue As Single, mode As TransportMode) As BELSAZO.Color.ColorF
            If wo.Z = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim wm As Point3D = TrowbridgeReitzDistribution_Sample_wm(wo, u)
            wi = Reflect_pbrt4(wo, wm)
            If Not Point3D.SameHemisphere(wo, wi) Then Return BELSAZO.Color.ColorF.Zero
            pdfValue = TrowbridgeReitzDistribution_PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm)))
            Dim cosTheta_o As Single = Point3D.AbsCosTheta(wo)
            Dim cosTheta_i As Single = Point3D.AbsCosTheta(wi)
            If cosTheta_i = 0 Or cosTheta_o = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim absCos As Single = Math.Abs(wo.DOT(wm))
            Dim fresnel As New BELSAZO.Color.ColorF(Me.FrComplex(absCos, eta, k))
            Return TrowbridgeReitzDistribution_D(wm) * fresnel * TrowbridgeReitzDistribution_G(wo, wi) / (4 * cosTheta_i * cosTheta_o)
        End Function

        ''' <summary>
        ''' Conductor Fresnel with complex index (eta, k); e.g. cos 1 with eta 0.177 and k 3.638
        ''' gives about 0.95 for both polarisations.
        ''' </summary>
        Private Function FrComplex(ByRef N_dot_L As Single, eta As Single, k As Single) As Single
            Dim eta2 As Single = eta * eta
            Dim k2 As Single = k * k
            Dim twoEtaCos As Single = 2 * eta * N_dot_L
            Dim cos2 As Single = N_dot_L * N_dot_L
            Dim tmp As Single = (eta2 + k2) * cos2
            Dim rParl2 As Single = (tmp - twoEtaCos + 1) / (tmp + twoEtaCos + 1)
            Dim tmpF As Single = eta2 + k2
            Dim rPerp2 As Single = (tmpF - twoEtaCos + cos2) / (tmpF + twoEtaCos + cos2)
            Return (rParl2 + rPerp2) * 0.5F
        End Function

        Private Function Reflect_pbrt4(wo As Point3D, normal As Point3D) As Point3D
            Return -wo + 2 * wo.DOT(normal) * normal
        End Function

        ''' <summary>
        ''' A cosine-weighted sample, flipped to wo's side of the surface.
        ''' </summary>
        Private Function DiffuseBxDF_Sample_f_pbrt4(wo As Point3D, ByRef wi As Point3D, u As PointF2D, ByRef pdfValue As Single, mode As TransportMode) As BELSAZO.Color.ColorF
            wi = Point3D.SampleCosineHemisphere(u)
            If wo.Z < 0 Then
                wi.Z *= -1
            End If
            pdfValue = Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
            Return New BELSAZO.Color.ColorF(0.31830987F)
        End Function

        ''' <summary>
        ''' The smooth case chooses reflection with probability R and transmission with 1 − R;
        ''' f·|cos|/pdf then equals 1 either way, apart from the etap² division. The rough case
        ''' samples a visible normal and includes the Jacobian dwm/dwi in the pdf.
        ''' </summary>
        Private Function DielectricBxDF_Sample_f_pbrt4(objRenderSession As RenderSession, wo As Point3D, ByRef wi As Point3D, uc As Single, u As PointF2D, ByRef pdfValue As Single, mode As TransportMode) As BELSAZO.Color.ColorF
            If eta = 1 Or alpha_x = 0 Or alpha_y = 0 Then
                '--- Specular dielectric
                Dim R As Single = FrDielectric(Point3D.CosTheta(wo), eta)
                Dim T As Single = 1 - R
                Dim pr As Single = R
                Dim pt As Single = T
                If pr = 0 And pt = 0 Then Return BELSAZO.Color.ColorF.Zero
                If uc < pr / (pr + pt) Then
                    wi = New Point3D(-wo.X, -wo.Y, wo.Z)
                    Dim fr As New BELSAZO.Color.ColorF(R / Point3D.AbsCosTheta(wi))
                    pdfValue = pr / (pr + pt)
                    Return fr
                Else
                    Dim etap As Single
                    Dim tir As Boolean = False
                    ' Returns zero only when refraction failed without total internal reflection;
                    ' on internal reflection, wi is the mirrored direction and is still weighted
                    ' by T.
                    If Not Refract_pbrt4(objRenderSession, wo, New Point3D(0, 0, 1), eta, etap, wi, tir) And Not tir Then Return BELSAZO.Color.ColorF.Zero
                    Dim ft As New BELSAZO.Color.ColorF(T / Point3D.AbsCosTheta(wi))
                    If mode = TransportMode.Radiance Then
                        ft /= Sqr(etap)
                    End If
                    pdfValue = pt / (pr + pt)
                    Return ft
                End If
            Else
                '--- Rough dielectric
                Dim wm As Point3D = TrowbridgeReitzDistribution_Sample_wm(wo, u)
                Dim R As Single = FrDielectric(wo.DOT(wm), eta)
                Dim T As Single = 1 - R
                Dim pr As Single = R
                Dim pt As Single = T
                If pr = 0 And pt = 0 Then Return BELSAZO.Color.ColorF.Zero
                If uc < pr / (pr + pt) Then
                    wi = Reflect_pbrt4(wo, wm)
                    If Not Point3D.SameHemisphere(wo, wi) Then Return BELSAZO.Color.ColorF.Zero
                    pdfValue = TrowbridgeReitzDistribution_PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm))) * pr / (pr + pt)
                    Return New BELSAZO.Color.ColorF(TrowbridgeReitzDistribution_D(wm) * TrowbridgeReitzDistribution_G(wo, wi) * R / (4 * Point3D.CosTheta(wi) * Point3D.CosTheta(wo)))
                Else
                    Dim etap As Single
                    Dim tir As Boolean = False
                    ' An internal reflection must stay on wo's side; a normal refraction must
                    ' cross to the other side and must not be grazing.
                    Dim refractFailed As Boolean = Not Refract_pbrt4(objRenderSession, wo, wm, eta, etap, wi, tir)
                    If tir Then
                        If Not Point3D.SameHemisphere(wo, wi) Then Return BELSAZO.Color.ColorF.Zero
                    ElseIf Point3D.SameHemisphere(wo, wi) Or wi.Z = 0 Or refractFailed Then
                        Return BELSAZO.Color.ColorF.Zero
                    End If
                    Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap)
                    If denom = 0 Then Return BELSAZO.Color.ColorF.Zero
                    Dim dwm_dwi As Single = Math.Abs(wi.DOT(wm)) / denom
                    pdfValue = TrowbridgeReitzDistribution_PDF(wo, wm) * dwm_dwi * pt / (pr + pt)
                    Dim ft As New BELSAZO.Color.ColorF(T * TrowbridgeReitzDistribution_D(wm) * TrowbridgeReitzDistribution_G(wo, wi) * Math.Abs(wi.DOT(wm) * wo.DOT(wm) / (Point3D.CosTheta(wi) * Point3D.CosTheta(wo) * denom)))
                    If mode = TransportMode.Radiance Then
                        ft /= Sqr(etap)
                    End If
                    Return ft
                End If
            End If
        End Function

        ''' <summary>
        ''' Smith masking-shadowing for both directions together: 1 / (1 + Λ(wo) + Λ(wi)).
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_G(wo As Point3D, wi As Point3D) As Single
            Return 1 / (1 + TrowbridgeReitzDistribution_Lambda(wo) + TrowbridgeReitzDistribution_Lambda(wi))
        End Function

        ''' <summary>
        ''' Density of sampling wm as a visible normal from w: G1(w) / |cosθ(w)| × D(wm) × |w·wm|.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_PDF(w As Point3D, wm As Point3D) As Single
            Return TrowbridgeReitzDistribution_D(w, wm)
        End Function

        Private Function TrowbridgeReitzDistribution_D(w As Point3D, wm As Point3D) As Single
            Return TrowbridgeReitzDistribution_G1(w) / Point3D.AbsCosTheta(w) * TrowbridgeReitzDistribution_D(wm) * Math.Abs(w.DOT(wm))
        End Function

        Private Function TrowbridgeReitzDistribution_G1(w As Point3D) As Single
            Return 1 / (1 + TrowbridgeReitzDistribution_Lambda(w))
        End Function

        ''' <summary>
        ''' Λ from the direction's tan²θ and an alpha interpolated by azimuth; an infinite tan²θ at
        ''' grazing returns 0.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_Lambda(w As Point3D) As Single
            Dim tan2Theta As Single = Point3D.Tan2Theta(w)
            If Single.IsInfinity(tan2Theta) Then Return 0
            Dim alpha2 As Single = Sqr(Point3D.CosPhi(w) * alpha_x) + Sqr(Point3D.SinPhi(w) * alpha_y)
            Return CSng((Math.Sqrt(1 + alpha2 * tan2Theta) - 1) / 2)
        End Function

        ''' <summary>
        ''' Trowbridge-Reitz normal distribution. For wm along the normal tan²θ is 0, so D = 1 / (π
        ''' αx αy); e.g. alpha 0.1 gives about 31.8. Near-horizontal normals return 0.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_D(wm As Point3D) As Single
            Dim tan2Theta As Single = Point3D.Tan2Theta(wm)
            If Single.IsInfinity(tan2Theta) Then Return 0
            Dim cos4Theta As Single = Sqr(Point3D.Cos2Theta(wm))
            If cos4Theta < 1.0E-16F Then Return 0
            Dim e As Single = tan2Theta * (Sqr(Point3D.CosPhi(wm) / alpha_x) + Sqr(Point3D.SinPhi(wm) / alpha_y))
            Return CSng(1 / (modCommons.Pi * alpha_x * alpha_y * cos4Theta * Sqr(1 + e)))
        End Function

        ''' <summary>
        ''' Refracts wi about normal and returns True. On total internal reflection it sets reflect,
        ''' puts the mirror direction in wt, drops the last IOR entry of the session ray, and
        ''' returns False. The three variants are chosen by the Shared refraction flags.
        ''' </summary>
        Private Function Refract_pbrt4(objRenderSession As RenderSession, wi As Point3D, normal As Point3D, eta As Single, ByRef etap As Single, ByRef wt As Point3D, ByRef reflect As Boolean) As Boolean
            Dim iorIn As Single, iorOut As Single
            If shared_NewMetro_NewRefractionNew2 Then
                Dim refrRay As Ray = Ray.GetRefractionRay(objRenderSession, eta)
                wt = -refrRay.D
                Dim localFrame As Frame = Frame.FromZ(ng)
                wt = localFrame.ToLocal(wt)
                ' etap is taken as the reciprocal of the refraction ray's ShadowCheckLength, as
                ' filled in by Ray.GetRefractionRay.
                etap = 1 / refrRay.ShadowCheckLength
                reflect = refrRay.Tir
                Return Not refrRay.Tir
            End If

            Dim cosTheta_i As Single = normal.DOT(wi)
            If shared_NewMetro_NewRefractionIor Then
                Ray.GetRefractionIor(objRenderSession, cosTheta_i, eta, iorIn, iorOut)
            End If
            ' Coming from inside (negative cosine), eta is inverted or taken as iorOut / iorIn.
            ' For the default formula the normal is also flipped, so the cosine is positive.
            If cosTheta_i < 0 Then
                If Not shared_NewMetro_NewRefractionIor Then
                    eta = 1 / eta
                Else
                    eta = iorOut / iorIn
                End If
                If Not shared_NewMetro_NewRefractionNew Then
                    cosTheta_i = -cosTheta_i
                    normal = -normal
                End If
            ElseIf shared_NewMetro_NewRefractionIor Then
                eta = iorOut / iorIn
            End If

            If shared_NewMetro_NewRefractionNew Then
                If cosTheta_i < 0 Then
                    wi = -wi
                    normal = -normal
                Else
                    normal = -normal
                End If
                Dim ratio As Single = iorIn / iorOut
                Dim cosI As Single = -(wi.X * normal.X + wi.Y * normal.Y + wi.Z * normal.Z)
                Dim cosT As Single = 1 - ratio * ratio * (1 - cosI * cosI)
                If cosT > 0 Then
                    cosT = CSng(Math.Sqrt(cosT))
                Else
                    '--- Total internal reflection
                    normal = -normal
                    cosI = -(wi.X * normal.X + wi.Y * normal.Y + wi.Z * normal.Z)
                    Dim twoCos As Single = cosI * 2
                    Dim reflected As Point3D
                    reflected.X = wi.X + normal.X * twoCos
                    reflected.Y = wi.Y + normal.Y * twoCos
                    reflected.Z = wi.Z + normal.Z * twoCos
                    wt = -reflected
                    reflect = True
                    etap = eta
                    ' On internal reflection the session ray's IorCount drops by one and arIors is
                    ' resized to match.
                    objRenderSession.Ray.IorCount -= 1
                    ReDim Preserve objRenderSession.Ray.arIors(objRenderSession.Ray.IorCount)
                    Return False
                End If
                cosT = ratio * cosI - cosT
                Dim refracted As Point3D
                refracted.X = cosT * normal.X + wi.X * ratio
                refracted.Y = cosT * normal.Y + wi.Y * ratio
                refracted.Z = cosT * normal.Z + wi.Z * ratio
                If cosTheta_i < 0 Then
                    refracted.Invert()
                End If
                refracted.Normalize()
                etap = eta
                wt = -refracted
                Return True
            Else
                ' Snell's law: sin²θt = (1 − cos²θi) / eta². E.g. cos 1 and eta 1.5 give 0, and wt
                ' = −normal when wi equals the normal.
                Dim sin2Theta_t As Single = Math.Max(0.0F, 1 - Sqr(cosTheta_i)) / Sqr(eta)
                If sin2Theta_t >= 1 Then
                    '--- Total internal reflection
                    wt = Reflect_pbrt4(wi, normal)
                    reflect = True
                    etap = eta
                    objRenderSession.Ray.IorCount -= 1
                    ReDim Preserve objRenderSession.Ray.arIors(objRenderSession.Ray.IorCount)
                    Return False
                Else
                    Dim cosTheta_t As Single = SafeSqrt(1 - sin2Theta_t)
                    wt = -wi * (1 / eta) + (cosTheta_i / eta - cosTheta_t) * normal
                    etap = eta
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Visible-normal sampling: stretch w by alpha, build a frame around it, sample a disk
        ''' point warped toward the visible part, lift it onto the hemisphere, and unstretch. z is
        ''' floored at 1e−6 so the result stays above the surface.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_Sample_wm(w As Point3D, u As PointF2D) As Point3D
            Dim wh As Point3D = New Point3D(alpha_x * w.X, alpha_y * w.Y, w.Z).NormalizeFun()
            If wh.Z < 0 Then wh = -wh
            Dim T1 As Point3D = If(wh.Z < 0.99999F, (New Point3D(0, 0, 1) * wh).NormalizeFun(), New Point3D(1, 0, 0))
            Dim T2 As Point3D = wh * T1
            Dim diskPoint As PointF2D = PointF2D.SampleUniformDiskPolar(u)
            Dim h As Single = CSng(Math.Sqrt(1 - Sqr(diskPoint.X)))
            diskPoint.Y = Lerp((1 + wh.Z) / 2, h, diskPoint.Y)
            Dim pz As Single = CSng(Math.Sqrt(Math.Max(0.0F, 1 - diskPoint.LengthSquared())))
            Dim nh As Point3D = diskPoint.X * T1 + diskPoint.Y * T2 + pz * wh
            Return New Point3D(alpha_x * nh.X, alpha_y * nh.Y, Math.Max(0.000001F, nh.Z)).NormalizeFun()
        End Function

        ''' <summary>
        ''' Maps the engine's Glossy value to alpha as 1 − √g, floored at 1e−7: g 0.81 gives 0.1,
        ''' and g 1 gives the floor.
        ''' </summary>
        Public Shared Function TrowbridgeReitzDistribution_RoughnessToAlpha(roughness As Single) As Single
            Dim roughAlpha As Single = CSng(Math.Sqrt(roughness))
            roughAlpha = 1 - roughAlpha
            If roughAlpha <= 0.0000001 Then roughAlpha = 0.0000001F
            Return roughAlpha
        End Function

        ''' <summary>
        ''' Widens narrow lobes: alphas under 0.3 are doubled and clamped to [0.1, 0.3]; e.g. 0.02 →
        ''' 0.1, 0.12 → 0.24, and 0.4 is unchanged.
        ''' </summary>
        Public Sub TrowbridgeReitzDistribution_Regularize()
            If alpha_x < 0.3F Then alpha_x = Clamp(2 * alpha_x, 0.1F, 0.3F)
            If alpha_y < 0.3F Then alpha_y = Clamp(2 * alpha_y, 0.1F, 0.3F)
        End Sub

        ''' <summary>
        ''' Same computation as the engine's RenderFromCamera, repeated here so the structure can
        ''' compute the image-plane area itself.
        ''' </summary>
        Public Function RenderFromCamera(camera As BELSAZO.Instance.BaseCamera, pRaster As PointF2D) As Point3D
            Dim dCamera As New Point3D()
            Dim oCamera As New Point3D()
            camera.RT_GetPerspectiveRay(pRaster.X, pRaster.Y, dCamera, oCamera)
            dCamera.Normalize()
            Return dCamera
        End Function

        ''' <summary>
        ''' Position and directional densities of a camera ray. Both are zero when the ray lies
        ''' outside the cone set by a corner ray or lands outside the screen. Otherwise pdfPos =
        ''' 1/lensArea and pdfDir = 1/(A cos³θ); e.g. A 0.5 and cos 1 give 2. Needs objRenderSession
        ''' with camera and viewport set.
        ''' </summary>
        Public Sub PerspectiveCamera_PDF_We(v_RTParameters As Scene.RT_Parameters, RTRay As Ray, ByRef pdfPos As Single, ByRef pdfDir As Single)
            Dim cosTheta As Single = RTRay.D.DOT(New Point3D(0, 0, -1))
            Dim cosMin As Single = 0
            Dim corner As New PointF2D(2, 2)
            Dim cornerPos As New Point3D(-corner.X, -corner.Y, 0)
            Dim cornerDir As Point3D
            Dim cornerOrigin As Point3D = Point3D.Zero
            objRenderSession.Camera.RT_GetPerspectiveRay(cornerPos.X, cornerPos.Y, cornerDir, cornerOrigin)
            cornerDir.Normalize()
            cosMin = Math.Abs(cornerDir.Z)
            If cosTheta <= cosMin Then
                pdfPos = 0
                pdfDir = 0
                Return
            End If
            ' Depth of field and lens radius come from the scene's render engine, which must be a
            ' MetropolisML8c.
            Dim metro As MetropolisML8c = DirectCast(v_RTParameters.Scene.RenderEngine, MetropolisML8c)
            Dim pFocus As Point3D = RTRay.O + RTRay.D * (If(metro.DepthOfField, metro.m_sFocalDistance, 1.0F) / cosTheta)
            Dim pRaster As PointF2D = Get_Perspective2Raster(objRenderSession.Viewport.Camera, pFocus)
            If pRaster.X < 0 Or pRaster.Y < 0 Or pRaster.X > objRenderSession.Viewport.ScreenSize.X Or pRaster.Y > objRenderSession.Viewport.ScreenSize.Y Then
                pdfPos = 0
                pdfDir = 0
                Return
            End If
            Dim lensArea As Single = If(metro.DepthOfField, CSng(Math.PI * Sqr(metro.m_sLensRadius)), 1.0F)
            pdfPos = 1 / lensArea
            Dim p_RenderFromCamera As Point3D = RenderFromCamera(objRenderSession.Camera, New PointF2D(0, 0))
            Dim px_RenderFromCamera As Point3D = RenderFromCamera(objRenderSession.Camera, New PointF2D(objRenderSession.Viewport.ScreenSize.X, objRenderSession.Viewport.ScreenSize.Y))
            p_RenderFromCamera *= 1 / p_RenderFromCamera.Z
            px_RenderFromCamera *= 1 / px_RenderFromCamera.Z
            Dim A As Single = Math.Abs((px_RenderFromCamera.X - p_RenderFromCamera.X) * (px_RenderFromCamera.Y - p_RenderFromCamera.Y))
            pdfDir = CSng(1 / (A * Math.Pow(cosTheta, 3)))
        End Sub

        Private Function Get_Perspective2Raster(camera As BELSAZO.Instance.BaseCamera, P As Point3D) As PointF2D
            P *= 1 / (-P.Z)
            Dim pCamera As Point3D = -Matrix4.Transpose_adjoint(camera.ProjectionMatrix).VertexMultiply(P)
            Return New PointF2D(pCamera.X + CSng(camera.ScreenSize.X / 2), pCamera.Y + CSng(camera.ScreenSize.Y / 2))
        End Function

        ''' <summary>
        ''' Older shader path on a cloned session with V and L set; shared_NewMetro_f_pdf chooses F
        ''' or BRDFS.
        ''' </summary>
        Private Function BTDFS(ByRef r_RenderSession As RenderSession, V As Point3D, L As Point3D, objBTDFS As BELSAZO.BRDF.BaseBTDF) As BELSAZO.Color.ColorF
            Dim objSession As RenderSession = r_RenderSession.Clone()
            objSession.V = V
            objSession.L = L
            If shared_NewMetro_f_pdf Then
                Return objBTDFS.F(objSession)
            Else
                Return objBTDFS.BRDFS(objSession)
            End If
        End Function

        Private Function BRDFS(ByRef r_RenderSession As RenderSession, V As Point3D, L As Point3D, objBRDFS As BELSAZO.BRDF.BaseBRDFS) As BELSAZO.Color.ColorF
            Dim objSession As RenderSession = r_RenderSession.Clone()
            objSession.V = V
            objSession.L = L
            If shared_NewMetro_f_pdf Then
                Return objBRDFS.F(objSession)
            Else
                Return objBRDFS.BRDFS(objSession)
            End If
        End Function

        ''' <summary>
        ''' Camera vertex at the ray origin with a zero normal, so it is not on a surface. pdfFwd
        ''' stays 0, and the session holds camera, scene and viewport for later pdf calls.
        ''' </summary>
        Public Shared Function CreateCamera(objScene As Scene, camera As BELSAZO.Instance.BaseCamera, objViewport As Viewport, ci As Ray, beta As BELSAZO.Color.ColorF) As PathVertex
            Dim vertex As PathVertex = Nothing
            vertex.RType = Ray.RayType.Screen
            vertex.newRay = ci
            vertex.P = ci.O
            vertex.N = Point3D.Zero
            vertex.Alpha = beta
            vertex.beta = beta
            vertex.objRenderSession = New RenderSession()
            vertex.objRenderSession.Camera = camera
            vertex.objRenderSession.Scene = objScene
            vertex.objRenderSession.Viewport = objViewport
            vertex.objRenderSession.P = vertex.P
            vertex.objRenderSession.Ray = vertex.newRay
            Ray.AddRay(vertex.RType)
            vertex.type = VertexType.Camera
            Return vertex
        End Function

        ''' <summary>
        ''' Light vertex at the ray origin with the ray's normal. pdfValue is stored as pdfFwd
        ''' unchanged, in whatever measure the caller used.
        ''' </summary>
        Public Shared Function CreateLight(objScene As Scene, camera As BELSAZO.Instance.BaseCamera, objViewport As Viewport, ei As Ray, beta As BELSAZO.Color.ColorF, pdfValue As Single, v_light As MonteCarlo.DirectLight, v_lightIndex As Integer, v_previous As Object) As PathVertex
            Dim vertex As PathVertex = Nothing
            vertex.RType = ei.Type
            vertex.newRay = ei
            vertex.P = ei.O
            vertex.N = ei.N
            vertex.Alpha = beta
            vertex.beta = beta
            vertex.objRenderSession = New RenderSession()
            vertex.objRenderSession.Camera = camera
            vertex.objRenderSession.Scene = objScene
            vertex.objRenderSession.Viewport = objViewport
            vertex.objRenderSession.P = vertex.P
            vertex.objRenderSession.N = vertex.N
            vertex.objRenderSession.NOld = vertex.N
            vertex.objRenderSession.Ray = vertex.newRay
            vertex.objRenderSession.Instance = v_light.objInstance
            vertex.light = v_light
            vertex.lightIndex = v_lightIndex
            Ray.AddRay(vertex.RType)
            vertex.type = VertexType.Light
            vertex.pdfFwd = pdfValue
            Return vertex
        End Function

        ''' <summary>
        ''' Surface vertex at the new ray's origin. pdfFwd converts the solid-angle pdfValue at prev
        ''' into area density here.
        ''' </summary>
        Public Shared Function CreateSurface(objScene As Scene, camera As BELSAZO.Instance.BaseCamera, objViewport As Viewport, material As BELSAZO.Material.BaseMaterial, Instance As BELSAZO.Instance.BaseInstance, si As Ray, beta As BELSAZO.Color.ColorF, pdfValue As Single, prev As PathVertex, mode As TransportMode) As PathVertex
            Dim vertex As PathVertex = Nothing
            vertex.RType = si.Type
            vertex.newRay = si
            vertex.P = si.O
            vertex.N = si.N
            vertex.Alpha = beta
            vertex.beta = beta
            vertex.objRenderSession = New RenderSession()
            vertex.objRenderSession.Camera = camera
            vertex.objRenderSession.Scene = objScene
            vertex.objRenderSession.Viewport = objViewport
            vertex.objRenderSession.Material = material
            vertex.objRenderSession.Instance = Instance
            vertex.objRenderSession.P = vertex.P
            vertex.objRenderSession.N = vertex.N
            vertex.objRenderSession.NOld = vertex.N
            vertex.objRenderSession.Ray = vertex.newRay
            Ray.AddRay(vertex.RType)
            vertex.type = VertexType.Surface
            vertex.mode = mode
            vertex.pdfFwd = prev.ConvertDensity(pdfValue, vertex)
            Return vertex
        End Function

        ''' <summary>
        ''' Area density at next of sampling it from this vertex after arriving from prev. Light
        ''' vertices use PdfLight, the camera its directional pdf, surfaces bsdf_pdf, and
        ''' ConvertDensity does the conversion. Coincident points give 0, and a prev without a
        ''' session leaves wp zero.
        ''' </summary>
        Public Function Pdf(v_RTParameters As Scene.RT_Parameters, prev As PathVertex, [next] As PathVertex) As Single
            If type = VertexType.Light Then Return PdfLight(v_RTParameters, [next])
            Dim wn As Point3D = [next].P - P
            If wn.LengthSquared() = 0 Then Return 0
            wn.Normalize()
            Dim wp As Point3D
            If prev.objRenderSession IsNot Nothing Then
                wp = prev.P - P
                If wp.LengthSquared() = 0 Then Return 0
                wp.Normalize()
            End If
            Dim pdfDir As Single = 0
            If type = VertexType.Camera Then
                Dim pdfPos As Single = 0
                PerspectiveCamera_PDF_We(v_RTParameters, New Ray(Point3D.Zero, wn, Ray.RayType.Screen), pdfPos, pdfDir)
            ElseIf type = VertexType.Surface Then
                pdfDir = bsdf_pdf(wp, wn, TransportMode.Radiance)
            End If
            Return ConvertDensity(pdfDir, [next])
        End Function

        ''' <summary>
        ''' Each vertex has a single lobe, so the average over components is just bxdfs_Pdf in the
        ''' frame of the geometric normal; a grazing wo gives 0.
        ''' </summary>
        Friend Function bsdf_pdf(woWorld As Point3D, wiWorld As Point3D, Optional mode As TransportMode = TransportMode.Radiance) As Single
            Dim localFrame As Frame = Frame.FromZ(ng)
            Dim wo As Point3D = localFrame.ToLocal(woWorld)
            Dim wi As Point3D = localFrame.ToLocal(wiWorld)
            If wo.Z = 0 Then Return 0
            Dim sumPdf As Single = 0
            Dim nComponents As Integer = 0
            nComponents += 1
            sumPdf += bxdfs_Pdf(wo, wi, mode)
            Return If(nComponents > 0, sumPdf / nComponents, 0.0F)
        End Function

        ''' <summary>
        ''' Vertex types without a scattering lobe return 1.
        ''' </summary>
        Private Function bxdfs_Pdf(wo As Point3D, wi As Point3D, mode As TransportMode) As Single
            If RType = Ray.RayType.Diffuse Then
                Return DiffuseBxDF_Pdf_PBRT4(wo, wi, mode)
            ElseIf RType = Ray.RayType.Reflect Then
                Return ConductorBxDF_Pdf_PBRT4(wo, wi, mode)
            ElseIf RType = Ray.RayType.Refraction Then
                Return DielectricBxDF_PDF_PBRT4(wo, wi, mode)
            Else
                Return 1
            End If
        End Function

        Private Function DiffuseBxDF_Pdf_PBRT4(wo As Point3D, wi As Point3D, mode As TransportMode) As Single
            If Not Point3D.SameHemisphere(wo, wi) Then Return 0
            Return Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
        End Function

        Private Function ConductorBxDF_Pdf_PBRT4(wo As Point3D, wi As Point3D, mode As TransportMode) As Single
            If Not Point3D.SameHemisphere(wo, wi) Then Return 0
            Dim wm As Point3D = wo + wi
            If wm.LengthSquared() = 0 Then Return 0
            wm = Point3D.FaceForward(wm.NormalizeFun(), New Point3D(0, 0, 1))
            Return TrowbridgeReitzDistribution_PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm)))
        End Function

        ''' <summary>
        ''' Returns zero for smooth interfaces. Otherwise it gives the sampling density of
        ''' DielectricBxDF_Sample_f_pbrt4 for the same pair: reflection weighted by R, and
        ''' transmission weighted by T and including dwm/dwi.
        ''' </summary>
        Private Function DielectricBxDF_PDF_PBRT4(wo As Point3D, wi As Point3D, mode As TransportMode) As Single
            If eta = 1 Or alpha_x = 0 Or alpha_y = 0 Then Return 0
            Dim cosTheta_o As Single = Point3D.CosTheta(wo)
            Dim cosTheta_i As Single = Point3D.CosTheta(wi)
            Dim reflect As Boolean = cosTheta_i * cosTheta_o > 0
            Dim etap As Single = 1
            If Not reflect Then
                etap = If(cosTheta_o > 0, eta, 1 / eta)
            End If
            Dim wm As Point3D = wi * etap + wo
            If cosTheta_i = 0 Or cosTheta_o = 0 Or wm.LengthSquared() = 0 Then Return 0
            wm = Point3D.FaceForward(wm.NormalizeFun(), New Point3D(0, 0, 1))
            If wm.DOT(wi) * cosTheta_i < 0 Or wm.DOT(wo) * cosTheta_o < 0 Then Return 0
            Dim R As Single = FrDielectric(wo.DOT(wm), eta)
            Dim T As Single = 1 - R
            Dim pr As Single = R
            Dim pt As Single = T
            If pr = 0 And pt = 0 Then Return 0
            Dim result As Single
            If reflect Then
                result = TrowbridgeReitzDistribution_PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm))) * pr / (pr + pt)
            Else
                Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap)
                If denom = 0 Then Return 0
                Dim dwm_dwi As Single = Math.Abs(wi.DOT(wm)) / denom
                result = TrowbridgeReitzDistribution_PDF(wo, wm) * dwm_dwi * pt / (pr + pt)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Area density at v of a ray leaving this light toward v. The environment uses the disk
        ''' density 1/(π R²) with R = 1.25 × WorldRadius; area lights take the shape's directional
        ''' pdf divided by distance². If v is on a surface, the result is multiplied by its |cos|.
        ''' </summary>
        Public Function PdfLight(v_RTParameters As Scene.RT_Parameters, v As PathVertex) As Single
            Dim w As Point3D = v.P - P
            Dim invDist2 As Single = 1 / w.LengthSquared()
            w *= CSng(Math.Sqrt(invDist2))
            Dim lightPdf As Single
            If IsInfiniteLight Then
                Dim worldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25F
                lightPdf = CSng(1 / (modCommons.Pi * worldRadius * worldRadius))
            Else
                Dim lightRay As New Ray(P, w, Ray.RayType.Direct)
                lightRay.N = ng
                Dim pdfPos As Single, pdfDir As Single
                light.objInstance.Shape.Pdf_Le(light.objInstance, lightRay, pdfPos, pdfDir)
                lightPdf = pdfDir * invDist2
            End If
            If v.IsOnSurface Then
                lightPdf *= Math.Abs(v.ng.DOT(w))
            End If
            Return lightPdf
        End Function

        ''' <summary>
        ''' Density of starting a light subpath here: InfiniteLightDensity for the environment, and
        ''' for area lights the choice probability times the shape's position density.
        ''' </summary>
        Public Function PdfLightOrigin(v_RTParameters As Scene.RT_Parameters, v As PathVertex, lightDistr As Distribution.Distribution1D) As Single
            Dim pdfPos As Single, pdfDir As Single
            Dim pdfChoice As Single = 0
            Dim w As Point3D = (v.P - P).NormalizeFun()
            If IsInfiniteLight Then
                Return InfiniteLightDensity(v_RTParameters, lightDistr, w)
            End If
            pdfChoice = lightDistr.DiscretePDF(lightIndex)
            Dim lightRay As New Ray(P, w, Ray.RayType.Direct)
            lightRay.N = ng
            light.objInstance.Shape.Pdf_Le(light.objInstance, lightRay, pdfPos, pdfDir)
            Return pdfPos * pdfChoice
        End Function

        ''' <summary>
        ''' Directional pdf of the environment toward −w, scaled by func(lightIndex) / (funcInt ×
        ''' count) of the light distribution.
        ''' </summary>
        Friend Function InfiniteLightDensity(v_RTParameters As Scene.RT_Parameters, lightDistr As Distribution.Distribution1D, w As Point3D) As Single
            Dim density As Single = 0
            Dim env As BELSAZO.Instance.Environment = DirectCast(light.objInstance, BELSAZO.Instance.Environment)
            Return (density + env.InfiniteLight_Pdf_Li(v_RTParameters.Scene, v_RTParameters.ViewPort.Camera, -w) * lightDistr.func(lightIndex)) / (lightDistr.funcInt * lightDistr.count)
        End Function

        ''' <summary>
        ''' Converts a solid-angle density at this vertex into an area density at next, multiplying
        ''' by |cos at next| and dividing by distance². E.g. 0.5 with distance 2 and cosine 0.5
        ''' gives 0.0625. Environment targets keep the value, and coincident points give 0.
        ''' </summary>
        Public Function ConvertDensity(pdfValue As Single, [next] As PathVertex) As Single
            If [next].IsInfiniteLight Then Return pdfValue
            Dim w As Point3D = [next].P - P
            If w.LengthSquared() = 0 Then Return 0
            Dim invDist2 As Single = 1 / w.LengthSquared()
            If [next].IsOnSurface Then
                Dim wn As Point3D = w * CSng(Math.Sqrt(invDist2))
                pdfValue *= Math.Abs([next].ng.DOT(wn))
            End If
            Return pdfValue * invDist2
        End Function

        ''' <summary>
        ''' True for vertices with a non-zero geometric normal; camera and environment vertices fail
        ''' this test.
        ''' </summary>
        Public ReadOnly Property IsOnSurface As Boolean
            Get
                Return ng <> Point3D.Zero
            End Get
        End Property

        ''' <summary>
        ''' Always False, so MisWeight never treats the light origin as delta.
        ''' </summary>
        Public ReadOnly Property IsDeltaLight As Boolean
            Get
                Return False
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Reconstruction filters selectable through the Filter property; each one fills m_arFilter
    ''' differently.
    ''' </summary>
    Public Enum Filters As Integer
        None = 0
        CatmullRom = 1
        MitchellNetravali = 2
        Lanczos = 3
    End Enum

    ''' <summary>
    ''' Custom (−1) marks any sample count other than the four preset counts.
    ''' </summary>
    Public Enum HaltonPresets As Integer

        Custom = -1

        ''' <summary>
        ''' 10 Samples for dimension
        ''' </summary>
        Low = 0

        ''' <summary>
        ''' 100 Samples for dimension
        ''' </summary>
        Medium = 1

        ''' <summary>
        ''' 1000 Samples for dimension
        ''' </summary>
        High = 2

        ''' <summary>
        ''' 10000 Samples for dimension
        ''' </summary>
        SuperHigh = 3

    End Enum

    ''' <summary>
    ''' Debug overrides for the split chosen in L; the numeric order differs from the list in the
    ''' property's summary.
    ''' </summary>
    Public Enum StrategyDebug As Integer
        None = 0
        S0_T3 = 1
        S0_T4 = 2
        S0_T5 = 3
        S1_T2 = 4
        S1_T3 = 5
        S1_T4 = 6
        S1_T5 = 7
        S2_T2 = 8
        S2_T3 = 9
        S2_T1 = 10
        S3_T1 = 11
        S4_T1 = 12
        S3_T2 = 13
        S3_T3 = 14
    End Enum

    ''' <summary>
    ''' Radiance is used for camera subpaths and Importance for light subpaths; importance mode
    ''' skips the etap² transmission scaling.
    ''' </summary>
    Private Enum TransportMode As Integer
        Radiance = 0
        Importance = 1
    End Enum

    ''' <summary>
    ''' Medium is declared but never created in this file.
    ''' </summary>
    Private Enum VertexType As Integer
        Camera = 0
        Light = 1
        Surface = 2
        Medium = 3
    End Enum

    ''' <summary>
    ''' Signature of the remap0 lambda in MisWeight.
    ''' </summary>
    Public Delegate Function remap0Delegate(f As Single) As Single

#End Region

#End Region

End Class
End Namespace
