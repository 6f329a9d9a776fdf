' Renders an image with Metropolis sampling over bidirectional light paths. Render first traces a
' bootstrap set of paths, one per depth for each seed, and records their luminance. It then starts
' NumChains Markov chains from seeds drawn in proportion to that luminance and splats each chain's
' current and proposed samples into the viewport's multichannel buffer. Each sample value comes
' from L, which picks one split into s light vertices and t camera vertices for a given depth,
' builds both subpaths with RandomWalk through the nested PathVertex structure, and joins them in
' ConnectBDPT with a weight from MisWeight. Precalc must run before Render because it sets the
' clip area and the light selection distribution that both phases read.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports BELSAZO.Material
Imports BELSAZO.Shape
Imports BELSAZO.BRDF
Imports BELSAZO.Color
Imports BELSAZO.Engine.AA
Imports BELSAZO.Instance
Imports BELSAZO.Map
Imports BELSAZO.Properties.Presets

Namespace Engine.Render
''' <summary>
''' Presents the Metropolis renderer through the MonteCarlo engine interface. The framework gets one
''' placeholder sample per pass, and RenderSamples hands control to Render, which handles its own
''' threading, progress reporting and cancellation.
''' </summary>
<Browsable(True)> Public Class MultiplexedMLT
    Inherits MonteCarlo
    Implements IMetropolis

    ''' <summary>
    ''' Custom (-1) is what GetQualityPresets reports whenever MutationsPerPixel and NumChains
    ''' differ or match none of the four fixed pairs.
    ''' </summary>
    Public Enum QualityPresets
        Custom = -1
        Low = 0
        Medium = 1
        High = 2
        SuperHigh = 3
    End Enum

    ''' <summary>
    ''' Quality presets of the renderer
    ''' </summary>
    Public Structure QualityPresetsType
        Implements iPresets

        ''' <summary>
        ''' Assigning through the Presets property rather than the field fills both counts from the
        ''' table in its setter; with QualityPresets.Custom the counts stay at their default of
        ''' zero.
        ''' </summary>
        Public Sub New(ByVal v_Presets As QualityPresets)
            Me.Presets = v_Presets
        End Sub

        ''' <summary>
        ''' Stores the three values as given and then derives the preset again from the two counts,
        ''' so the preset argument is replaced. For example, (Low, 1000, 1000) ends as Medium and
        ''' (High, 1000, 2000) ends as Custom. The counts are not clamped here, unlike in the
        ''' property setters.
        ''' </summary>
        Public Sub New(ByVal v_Presets As QualityPresets, ByVal v_MutationsPerPixel As Integer _
                       , ByVal v_NumChains As Integer)
            m_Presets = v_Presets
            m_MutationsPerPixel = v_MutationsPerPixel
            m_NumChains = v_NumChains
            m_Presets = GetQualityPresets()
        End Sub

        <Browsable(False), BELSAZO.Properties.PresetsEnum()> Public Property Presets() As QualityPresets
            Get
                Return m_Presets
            End Get
            Set(ByVal Value As QualityPresets)
                ' Each named level sets both counts to the same value, which is the pattern
                ' GetQualityPresets looks for when mapping counts back to a level; Custom matches
                ' no case and keeps whatever counts were already stored.
                m_Presets = Value
                Select Case m_Presets
                    Case QualityPresets.Low
                        Me.m_MutationsPerPixel = 100
                        Me.m_NumChains = 100
                    Case QualityPresets.Medium
                        Me.m_MutationsPerPixel = 1000
                        Me.m_NumChains = 1000
                    Case QualityPresets.High
                        Me.m_MutationsPerPixel = 5000
                        Me.m_NumChains = 5000
                    Case QualityPresets.SuperHigh
                        Me.m_MutationsPerPixel = 10000
                        Me.m_NumChains = 10000
                End Select
            End Set
        End Property
        Private m_Presets As QualityPresets

        Public Property MutationsPerPixel() As Integer
            Get
                Return m_MutationsPerPixel
            End Get
            Set(ByVal Value As Integer)
                ' The value is clamped to 1–10000 before the preset is derived again. For example,
                ' setting 20000 stores 10000, which becomes SuperHigh only if NumChains is also
                ' 10000 and Custom otherwise.
                m_MutationsPerPixel = Clamp(Value, 1, 10000)
                m_Presets = GetQualityPresets()
            End Set
        End Property
        Private m_MutationsPerPixel As Integer

        Public Property NumChains() As Integer
            Get
                Return m_NumChains
            End Get
            Set(ByVal Value As Integer)
                ' Same clamp and preset derivation as MutationsPerPixel, so the two counts can be
                ' edited in either order and the preset follows the pair.
                m_NumChains = Clamp(Value, 1, 10000)
                m_Presets = GetQualityPresets()
            End Set
        End Property
        Private m_NumChains As Integer

        ''' <summary>
        ''' Changes the preset of the structure it is called on, which also changes that copy's two
        ''' counts, then returns a new boxed value built from those counts. The returned value
        ''' derives its preset from the counts, so passing Custom when the stored counts are 100 and
        ''' 100 returns a value whose preset is Low.
        ''' </summary>
        Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements iPresets.GetPresetsByEnum
            Me.Presets = CType(v_Valore, QualityPresets)
            Return New QualityPresetsType(m_Presets, Me.m_MutationsPerPixel, Me.m_NumChains)
        End Function

        ''' <summary>
        ''' Equal counts of 100, 1000, 5000 or 10000 map to Low, Medium, High or SuperHigh; any
        ''' other pair, equal or not (2000/2000, 1000/5000), maps to Custom.
        ''' </summary>
        Private Function GetQualityPresets() As QualityPresets
            If (Me.m_MutationsPerPixel <> Me.m_NumChains) Then Return QualityPresets.Custom
            Select Case Me.m_MutationsPerPixel
                Case 100 : Return QualityPresets.Low
                Case 1000 : Return QualityPresets.Medium
                Case 5000 : Return QualityPresets.High
                Case 10000 : Return QualityPresets.SuperHigh
            End Select
            Return QualityPresets.Custom
        End Function

        ''' <summary>
        ''' The text starts with the word Custom followed by both counts whatever the stored preset
        ''' is; Medium, for example, prints "Custom 1000 1000".
        ''' </summary>
        Public Overrides Function ToString() As String Implements iPresets.ToString
            Return "Custom " + Me.m_MutationsPerPixel.ToString + " " + Me.m_NumChains.ToString
        End Function

        Public MaxVariance As Single
    End Structure

    ''' <summary>
    ''' The chosen filter fills the lookup table m_arFilter that every AddValue splat in Render
    ''' receives.
    ''' </summary>
    Public Enum Filters
        None = 0
        CatmullRom
        MitchellNetravali
        Lanczos
    End Enum

    ''' <summary>
    ''' Radiance is passed for camera subpaths and Importance for light subpaths; the dielectric
    ''' routines divide transmitted values by the squared relative index only in Radiance mode.
    ''' </summary>
    Public Enum TransportMode
        Radiance
        Importance
    End Enum

    ''' <summary>
    ''' When not None, L ignores its random strategy choice and forces the named light-vertex count
    ''' s and camera-vertex count t, also overriding depth so that s + t = depth + 2 still holds.
    ''' </summary>
    Public Enum StrategyDebug
        None = 0
        S0_T3
        S0_T4
        S0_T5
        S0_T6
        S1_T2
        S1_T3
        S1_T4
        S1_T5
        S2_T2
        S2_T3
        S2_T1
        S3_T1
        S4_T1
        S3_T2
        S3_T3
    End Enum

    ''' <summary>
    ''' IsConnectible returns False only for Medium; ConnectBDPT and IsLight test for Light to find
    ''' emitters.
    ''' </summary>
    Private Enum VertexType
        Camera
        Light
        Surface
        Medium
    End Enum

    ' Accedi agli Status di rendering
    <Browsable(False)> Public Property Status As AA.Sampling.RTStatus

    ' Salva il buffer HDR 
    <Browsable(False)> Public Property SaveHDRBackUp As Boolean = True

    ''' <summary>
    ''' Defaults come from Initialize, which Clear also calls, so a new engine and a cleared one
    ''' start from the same state.
    ''' </summary>
    Public Sub New()
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Resets engine defaults: custom sampling, depth 10, no AA engine connection, Medium quality
    ''' (1000 mutations per pixel, 1000 chains), the Mitchell–Netravali filter and a fresh status
    ''' object. Any exception is rethrown wrapped in BELSAZO.Exception.Exception.
    ''' </summary>
    Private Sub Initialize()
        Try
            ' Init MLT
            Me.m_Sampling = Sampling.Custom

            ' Default max ray depth
            Me.MaxDepth = 10

            ' Rimuove AA engine
            Me.m_colInConnection.Remove("AAEngine")

            ' Default settings
            Me.m_Quality = New QualityPresetsType(QualityPresets.Medium)
            ' Allocates 10001 slots, indices 0 to 10000, to match the loop bound in PrecalcFilter.
            ' The Filter assignment below runs PrecalcFilter at once, so this allocation has to
            ' come first.
            ReDim Me.m_arFilter(10000)
            Me.Filter = Filters.MitchellNetravali

            Status = New AA.Sampling.RTStatus

            ' FileSystem.Reset from Microsoft.VisualBasic closes every file opened through
            ' FileOpen.
            FileSystem.Reset()

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear engine's data
    ''' </summary>
    Public Overrides Sub Clear()
        ' The base class is cleared first, then Initialize restores this engine's quality, depth,
        ' filter and status defaults.
        Try
            MyBase.Clear()
            Me.Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hidden from the property grid; it passes straight to the base class, although Initialize
    ''' removes the AAEngine connection.
    ''' </summary>
    <Browsable(False)> Public Overrides Property AAEngine As AA.BaseAAEngine
        Get
            Return MyBase.AAEngine
        End Get
        Set(ByVal Value As AA.BaseAAEngine)
            MyBase.AAEngine = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid; the channel properties return the inherited channel fields
    ''' unchanged.
    ''' </summary>
    <Browsable(False)> Public Overrides ReadOnly Property Diffusion As ChannelAttributes
        Get
            Return Me.m_Diffusion
        End Get
    End Property

    <Browsable(False)> Public Overrides ReadOnly Property Reflection As ChannelAttributes
        Get
            Return Me.m_Reflection
        End Get
    End Property

    <Browsable(False)> Public Overrides ReadOnly Property ReflectionInternal As ChannelAttributes
        Get
            Return Me.m_ReflectionInternal
        End Get
    End Property

    <Browsable(False)> Public Overrides ReadOnly Property Refraction As ChannelAttributes
        Get
            Return Me.m_Refraction
        End Get
    End Property

    <Browsable(False)> Public Overrides ReadOnly Property [Shadows] As ChannelAttributes
        Get
            Return Me.m_Shadows
        End Get
    End Property

    <Browsable(False)> Public Overrides Property Mutual As Boolean
        Get
            Return _Mutual
        End Get
        Set(ByVal Value As Boolean)
            _Mutual = Value
        End Set
    End Property
    Private _Mutual As Boolean = False

    <Browsable(False)> Public Overrides Property PDFTryDirect As Integer
        Get
            Return _PDFTryDirect
        End Get
        Set(ByVal Value As Integer)
            _PDFTryDirect = Value
        End Set
    End Property
    Private _PDFTryDirect As Integer = 100

    <Browsable(False)> Public Overrides Property NoCausticByDiffusion() As Boolean
        Get
            Return Me.m_NoCausticByDiffusion
        End Get
        Set(ByVal Value As Boolean)
            Me.m_NoCausticByDiffusion = Value
        End Set
    End Property

    <Browsable(False)> Public Overrides Property AdjustSampleByIntensity() As Boolean
        Get
            Return Me.m_AdjustSampleByIntensity
        End Get
        Set(ByVal Value As Boolean)
            Me.m_AdjustSampleByIntensity = Value
        End Set
    End Property

    ''' <summary>
    ''' Enable\disable depth of field (DOF)
    ''' </summary>
    Public Shadows Property DepthOfField() As Boolean
        Get
            ' Depth of field controls lens sampling in Camera_Sample_Wi,
            ' PerspectiveCamera_GenerateRayDifferential, Camera_We and PerspectiveCamera_PDF_We;
            ' when it is off, lens area and focus distance are both taken as 1.
            Return Me.m_DepthOfField.Enable
        End Get
        Set(ByVal Value As Boolean)
            Me.m_DepthOfField.Enable = Value
        End Set
    End Property
    Private m_MaxDepth As Integer

    ''' <summary>
    ''' Depth limit
    ''' </summary>
    <Browsable(True)> Public Overridable Property MaxDepth() As Integer
        Get
            Return Me.m_MaxDepth
        End Get
        Set(ByVal Value As Integer)
            ' Clamped to 0–100. The bootstrap phase evaluates MaxDepth + 1 depths for each seed,
            ' so bootstrapWeights grows linearly with this value; depth 0 leaves L with only the
            ' direct-emission strategy.
            Me.m_MaxDepth = Clamp(Value, 0, 100)
        End Set
    End Property

    ''' <summary>
    ''' Must run before Render. It resets the global timers and counters, records the clip area
    ''' every later pixel computation uses, builds the light selection distribution, and resets the
    ''' status counters.
    ''' </summary>
    Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)

        MyBase.Precalc(v_RTParameters)

        g_Time_CheckPolyIntersect = New Stopwatch
        g_Time_Traversal = New Stopwatch
        g_Time_Shader = New Stopwatch

        g_MSPathWrong = 0

        Dim v_Viewport As Viewport = v_RTParameters.ViewPort

        ' The clip area defines the pixel region: L maps samples into it, Camera_We rejects
        ' projections outside it, and Render takes nPixels from it.
        m_RTClipArea = v_RTParameters.RenderClipArea

        ' Built from m_DirectLights as they are at this call, after MyBase.Precalc has run; lights
        ' that change later are not reflected until Precalc runs again.
        m_lightDistribution = ComputeLightSamplingCDF()

        ' Reset here so SamplePerPixel counts only the chains of this render.
        Me.Status.Reset()
    End Sub

    Protected m_RTClipArea As ClipArea

    ''' <summary>
    ''' Returns a single placeholder sample at the origin so the framework calls RenderSamples once;
    ''' all real sampling happens inside Render.
    ''' </summary>
    Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As AA.Sample()
        Dim arSamples() As AA.Sample = New AA.Sample() {}
        Return New AA.Sample() {New AA.Sample(New PointF2D(0, 0))}
    End Function

    ''' <summary>
    ''' Refreshes the displayed buffer with a scale of 1, without any Metropolis brightness scaling.
    ''' </summary>
    Public Overrides Sub DrawSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As AA.Sample, ByRef arSamplesOut() As AA.Sample)
        Dim v_Viewport As Viewport = v_RTParameters.ViewPort
        v_Viewport.Multichannel.RefreshAllValues(1.0!, 1, True)
    End Sub

    ''' <summary>
    ''' Ignores the sample arrays and renders the whole image in one call.
    ''' </summary>
    Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByRef Results() As AA.Sample)
        Me.Render(v_RTParameters)
    End Sub

    <Browsable(False)> Public Overrides ReadOnly Property SampleIndex As ULong
        Get
            Return CULng(Me.m_SamplesDone)
        End Get
    End Property
    Private m_SamplesDone As Long

    <Browsable(False)> Public Overrides ReadOnly Property SampleNumber As ULong
        Get
            Return CULng(Me.m_NumSamples)
        End Get
    End Property
    Private m_NumSamples As Long

    ''' <summary>
    ''' Draws from modCommons.RandUnit, not from the Metropolis sampler, so these values are not
    ''' replayed when a chain mutates a path.
    ''' </summary>
    Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
        Return modCommons.RandUnit()
    End Function

    ''' <summary>
    ''' Get or set render quality
    ''' </summary>
    <TypeConverter(GetType(PresetsConverter))> <Editor(GetType(PresetsEditor), GetType(UITypeEditor))> Public Property Quality() As QualityPresetsType
        Get
            Return Me.m_Quality
        End Get
        Set(ByVal Value As QualityPresetsType)
            Me.m_Quality = Value
        End Set
    End Property
    Protected m_Quality As QualityPresetsType

    ''' <summary>
    ''' Computes a 1D CDF for sampling direct lights based on relative power and area
    ''' </summary>
    Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
        Dim nLights As Integer = Me.m_DirectLights.Count
        Dim lightPower As Single() = New Single(0 To nLights - 1) {}
        Dim areaScale As Single = 1.0!

        'First compute the total area of the light
        For Each lightSource As MonteCarlo.DirectLight In Me.m_DirectLights
            Dim area As Single = lightSource.objInstance.Shape.Area(lightSource.objInstance)
            If (area > areaScale) Then areaScale = area
        Next

        Dim totalPower As Single = 0.0
        Dim maxPower As Single = 0.0

        'Then compute the power for each light and total power
        For destinazionePerLight As Integer = 0 To nLights - 1
            Dim objInstance As Instance.BaseInstance = Me.m_DirectLights(destinazionePerLight).objInstance
            If Not TypeOf objInstance Is Instance.Environment Then
                If (Not objInstance.Material Is Nothing) Then
                    Dim i As Single = CType(objInstance.Material, ILightMaterial).LightMap.Intensity
                    lightPower(destinazionePerLight) = i *
                                                       objInstance.Shape.Area(objInstance) *
                                                       modCommons.Pi
                End If
                totalPower += lightPower(destinazionePerLight)
                maxPower = Math.Max(maxPower, lightPower(destinazionePerLight))
            End If
        Next

        ' If no finite light has positive power, the total becomes 1, so an environment-only scene
        ' still gets a positive weight; with no environment and zero power, every weight stays
        ' zero.
        If (totalPower <= 0.0) Then totalPower = 1.0

        ' Only the first environment entry gets the total; Exit For leaves any later environment
        ' entries at weight zero.
        For d As Integer = 0 To nLights - 1
            Dim objInstance As Instance.BaseInstance = Me.m_DirectLights(d).objInstance
            If TypeOf objInstance Is Instance.Environment Then
                lightPower(d) = totalPower
                Exit For
            End If
        Next

        ' The weights array has one entry per light, in m_DirectLights order, so a sampled index
        ' can be used directly on that list.
        Return New Distribution.Distribution1D(lightPower, nLights)
    End Function

    ''' <summary>
    ''' Set by Precalc and read without changes by all threads during Render.
    ''' </summary>
    Private m_lightDistribution As Distribution.Distribution1D

    ''' <summary>
    ''' Instance accessor for a Shared field: setting it on one engine changes it for every
    ''' MultiplexedMLT and for PathVertex.Le.
    ''' </summary>
    <Browsable(False)> Public Property EnvMapMipMap As Boolean
        Get
            Return shared_EnvMapMipMap
        End Get
        Set
            shared_EnvMapMipMap = Value
        End Set
    End Property

    <Browsable(False)> Public Property EnvMapMipMapCoeff As Single
        Get
            Return shared_EnvMapMipMapCoeff
        End Get
        Set
            shared_EnvMapMipMapCoeff = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared defaults read directly by PathVertex.Le when it chooses a blurred environment lookup.
    ''' </summary>
    Public Shared shared_EnvMapMipMap As Boolean = True
    Public Shared shared_EnvMapMipMapCoeff As Single = 0.035

    ''' <summary>
    ''' Evaluates one Metropolis sample. It draws a strategy, wavelengths and a raster point from
    ''' the camera stream, builds a camera subpath of exactly t vertices and a light subpath of
    ''' exactly s vertices, and returns the connected value scaled by the strategy count. pRaster,
    ''' channel, opacity and lambda come back through ByRef arguments so Render can splat the value
    ''' at the right place and pass.
    ''' </summary>
    Private Function L(ByVal v_RTParameters As Scene.RT_Parameters _
                       , ByVal lightDistr As Distribution.Distribution1D _
                       , ByVal sampler As MetroSampler8c _
                       , ByVal depth As Integer _
                       , ByRef pRaster As PointF2D _
                       , ByRef channel As Ray.RayType _
                       , ByRef opacity As ColorF _
                       , ByRef lambda As SampledWavelengths) As ColorF
        ' The camera stream is started first so the strategy choice, wavelengths, raster point and
        ' camera subpath all read values from it in a fixed order.
        sampler.StartStream(cameraStreamIndex)
        Dim s, t, nStrategies As Integer
        ' Depth 0 allows only one path shape, the camera plus one hit that must emit, so no
        ' strategy value is drawn.
        If depth = 0 Then
            nStrategies = 1
            s = 0
            t = 2
        Else
            nStrategies = depth + 2
            ' For depth d there are d + 2 ways to split the path's vertices between light and
            ' camera. s is drawn uniformly and Min keeps it in range if the product reaches
            ' nStrategies. Example: d = 3 gives 5 strategies, and a draw of 0.47 gives s =
            ' Truncate(2.35) = 2 and t = 3.
            s = Math.Min(CInt(Math.Truncate(sampler.Get1D() * nStrategies)), nStrategies - 1)
            t = nStrategies - s

            ' Test override: each listed pair replaces the drawn strategy and the depth together,
            ' keeping s + t = depth + 2 and nStrategies = depth + 2.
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
            ElseIf NewMetro_StrategyDebug = StrategyDebug.S0_T6 Then
                depth = 4
                nStrategies = 6
                s = 0
                t = 6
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

        Dim v_Viewport As Viewport = v_RTParameters.ViewPort
        ' A wavelength value is drawn only in spectral mode, so turning SpectralRender on or off
        ' changes which camera-stream values the raster point and camera walk receive.
        If SpectralRender = True Then
            lambda = v_Viewport.Camera.Film.SampleWavelengths(sampler.Get1D())
        End If

        ' Sized for exactly t vertices; with s = 0 the light array below is declared with upper
        ' bound -1, which is an empty array.
        Dim cameraVertices(t - 1) As PathVertex
        ' Maps the unit square onto the clip area. Example: a 100 × 50 area at left 10, top 20 and
        ' a sample (0.5, 0.2) give pixel (60, 30).
        pRaster = sampler.Get2D() * New PointF2D(Me.m_RTClipArea.Width, Me.m_RTClipArea.Height)
        pRaster = pRaster + New PointF2D(Me.m_RTClipArea.Left, Me.m_RTClipArea.Top)

        ' The strategy needs exactly t camera vertices; a walk that ends early, by escaping or by
        ' absorption, makes this sample zero.
        If GenerateCameraSubpath(v_RTParameters, lambda, sampler, t, pRaster, cameraVertices) <> t Then
            Return ColorF.Zero
        End If

        sampler.StartStream(lightStreamIndex)
        Dim lightVertices(s - 1) As PathVertex
        ' Same rule for the light side: fewer than s vertices means the chosen strategy cannot be
        ' formed.
        If GenerateLightSubpath(v_RTParameters, lambda, sampler, s, 0.0!, lightDistr, lightVertices) <> s Then
            Return ColorF.Zero
        End If

        sampler.StartStream(connectionStreamIndex)
        ' Multiplying by nStrategies undoes the 1/nStrategies chance of having picked this
        ' strategy; at depth 3 the connected value is scaled by 5. The result is then converted
        ' from the sampled wavelengths into the image color space.
        Dim radiance As ColorF = ColorF.FromSensorColorFun(ConnectBDPT(v_RTParameters, lambda, lightVertices, cameraVertices, s, t, lightDistr, sampler, pRaster) * nStrategies, ImageMetadata.GetColorSpace(), lambda)

        ' Channel and opacity come from the first vertex after the camera; with t = 1 there is
        ' none, so the Dummy channel and unit opacity are used.
        channel = If(t > 1, cameraVertices(1).RType, Ray.RayType.Dummy)
        opacity = If(t > 1, cameraVertices(1).Opacity, ColorF.One)
        Return radiance
    End Function

    ''' <summary>
    ''' Test switches: BootstrapDemo splats bootstrap samples and stops, NoS0/NoT1/NoS1/NoOthers
    ''' zero one class of strategy, MisWeight turns weighting on or off, MisWeight_Test outputs the
    ''' weight itself, and DiffuseArea_Test_Sample changes how area lights are sampled.
    ''' </summary>
    <Browsable(False)> Public Property NewMetro_BootstrapDemo As Boolean = False
    <Browsable(False)> Public Property NewMetro_StrategyDebug As StrategyDebug = StrategyDebug.None
    <Browsable(False)> Public Property NewMetro_NoS0 As Boolean = False
    <Browsable(False)> Public Property NewMetro_NoT1 As Boolean = False
    <Browsable(False)> Public Property NewMetro_NoS1 As Boolean = False
    <Browsable(False)> Public Property NewMetro_NoOthers As Boolean = False
    <Browsable(False)> Public Property NewMetro_MisWeight As Boolean = True
    <Browsable(False)> Public Property NewMetro_MisWeight_Test As Boolean = False
    <Browsable(False)> Public Property NewMetro_DiffuseArea_Test_Sample As Boolean = False

    ''' <summary>
    ''' When on, microfacet roughness is widened at vertices reached after an earlier non-specular
    ''' bounce (see RandomWalk).
    ''' </summary>
    <Browsable(False)> Public Property RegularizeBSDF As Boolean = True

    ''' <summary>
    ''' In spectral mode wavelengths are drawn from the camera stream; when off, lambda keeps the
    ''' value the caller passed in, which Render sets to Nothing.
    ''' </summary>
    <Browsable(True)> Public Property SpectralRender As Boolean = True

    ''' <summary>
    ''' Each phase of L calls StartStream with its own index before drawing values: camera choices,
    ''' the light subpath and the connection.
    ''' </summary>
    Private Const cameraStreamIndex As Integer = 0
    Private Const lightStreamIndex As Integer = 1
    Private Const connectionStreamIndex As Integer = 2
    Private Const nSampleStreams As Integer = 3

    ''' <summary>
    ''' Joins the last light vertex with the last camera vertex for the chosen (s, t) and returns
    ''' the path value times its MIS weight. s = 0 reads emission at the camera path's end; t = 1
    ''' samples a lens point and projects the light vertex to a pixel; s = 1 samples a point on a
    ''' chosen light; all other cases multiply both BSDFs by the geometry term.
    ''' </summary>
    Private Function ConnectBDPT(ByVal v_RTParameters As Scene.RT_Parameters _
                                 , ByVal lambda As SampledWavelengths _
                                 , ByRef lightVertices() As PathVertex _
                                 , ByRef cameraVertices() As PathVertex _
                                 , ByVal lightPathLength As Integer _
                                 , ByVal cameraPathLength As Integer _
                                 , ByVal lightDistr As Distribution.Distribution1D _
                                 , ByRef sampler As MetroSampler8c _
                                 , ByRef pRaster As PointF2D) As ColorF
        Dim L As ColorF
        Dim s As Integer = lightPathLength
        Dim t As Integer = cameraPathLength
        ' Ignore invalid connections related to infinite area lights
        If t > 1 And s <> 0 And cameraVertices(t - 1).type = VertexType.Light Then Return ColorF.Zero
        Dim v_Viewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BaseCamera = v_Viewport.Camera
        Dim v_Scene As Scene = v_RTParameters.Scene
        ' Handle all connection strategies
        Dim sampled As PathVertex = New PathVertex()

        If s = 0 Then
            ' This is a strategy that traces an eye path and hits a light source.
            If NewMetro_NoS0 Then Return ColorF.Zero

            ' Interpret the camera path as a complete path
            Dim pt As PathVertex = cameraVertices(t - 1)
            ' Only an emitting tip contributes; its emission toward the previous vertex is
            ' multiplied by the camera path throughput beta.
            If pt.IsLight Then
                L = pt.Le(v_RTParameters, cameraVertices(t - 2), lambda) * pt.beta
            End If
        ElseIf t = 1 Then
            ' This strategy does direct lighting by randomly sampling a point on a light source
            ' and then connecting it to the camera.
            If NewMetro_NoT1 Then Return ColorF.Zero

            ' t = 1: the light tip is joined straight to a freshly sampled lens point.
            Dim qs As PathVertex = lightVertices(s - 1)
            If qs.IsConnectible Then

                Dim wi1 As Point3D
                Dim pdf1 As Single
                Dim pRaster1 As PointF2D
                Dim visibray As Ray = Nothing
                ' pRaster is ByRef and is overwritten with the pixel the light vertex projects to,
                ' so this strategy's value is splatted there rather than at the point L drew. pdf1
                ' is the lens density converted to solid angle.
                Dim _Camera_Sample_Wi As ColorF = Camera_Sample_Wi(v_RTParameters, qs, sampler.Get2D(), wi1, pdf1, pRaster, visibray, lambda)

                If pdf1 > 0 And _Camera_Sample_Wi <> ColorF.Zero Then

                    ' Initialize dynamically sampled vertex and L for t=1 case
                    sampled = PathVertex.CreateCamera(v_Scene, camera, v_Viewport, visibray, _Camera_Sample_Wi / pdf1)

                    ' sampled is a camera vertex whose beta is We / pdf. The value is light
                    ' throughput × BSDF at qs toward the lens in Importance mode × that beta.
                    L = qs.beta * qs.f(sampled, TransportMode.Importance) * sampled.beta

                    ' Vertices with a zero normal (IsOnSurface False) skip the cosine factor.
                    If qs.IsOnSurface Then L *= Math.Abs(wi1.DOT(qs.ns))

                    If L <> ColorF.Zero Then
                        ' Visibility is tested only for a nonzero value because it traces a shadow
                        ' ray; Integrator_Tr_pbrt4 returns One or Zero.
                        L *= Integrator_Tr_pbrt4(sampled, qs, True, False)
                    End If
                End If
            End If
        ElseIf s = 1 Then
            ' This strategy does direct lighting by randomly sampling a point on the camera
            ' and then connecting it to a randomly-selected point on a light source
            If NewMetro_NoS1 Then Return ColorF.Zero

            ' s = 1: the camera tip is joined to a new point sampled on one light.
            Dim pt As PathVertex = cameraVertices(t - 1)
            If pt.IsConnectible Then

                ' With no lights there is nothing to sample, and m_DirectLights(lightNum) below
                ' would fail.
                If m_DirectLights.Length = 0 Then Return ColorF.Zero

                Dim pdfChoice As Single
                ' Chooses a light in proportion to the weights from ComputeLightSamplingCDF;
                ' pdfChoice is that discrete probability and divides the light sample below.
                Dim lightNum As Integer = m_lightDistribution.SampleDiscrete(sampler.Get1D(), pdfChoice)

                Dim light As MonteCarlo.DirectLight = m_DirectLights(lightNum)

                Dim pRay As Ray = pt.newRay
                Dim ls As PathVertex = New PathVertex()
                Dim wi1 As Point3D
                Dim pdf1 As Single
                Dim _Light_Sample_Li As ColorF
                ' Environment lights are sampled by direction; all other lights by a point on
                ' their shape as seen from the camera tip.
                If light.LightType = DirectLightType.Environment Then
                    _Light_Sample_Li = InfiniteAreaLight_Sample_Li(pRay, sampler.Get2D(), lambda, wi1, pdf1, ls, light.objInstance, v_RTParameters)
                Else
                    _Light_Sample_Li = DiffuseAreaLight_Sample_Li(pRay, pt.objRenderSession.P, pt.N, sampler.Get2D(), lambda, wi1, pdf1, ls, light.objInstance, light.objLightMaterial, v_RTParameters)
                End If
                If pdf1 > 0 And Not (_Light_Sample_Li = ColorF.Zero) Then
                    Dim Raggio As Ray = New Ray(ls.Sample.Sample, wi1, If(light.LightType = DirectLightType.Environment, Ray.RayType.Environment, Ray.RayType.Direct))
                    Raggio.N = ls.N
                    ' The light vertex's beta is Li / (pdf1 × pdfChoice); for example Li = 4, pdf1
                    ' = 2 and pdfChoice = 0.5 give beta 4. Its pdfFwd is then replaced by the
                    ' light-origin density that MisWeight compares against.
                    sampled = PathVertex.CreateLight(v_Scene, camera, v_Viewport, Raggio, _Light_Sample_Li / (pdf1 * pdfChoice), 0, light, lightNum, pt)
                    sampled.pdfFwd = sampled.PdfLightOrigin(v_RTParameters, pt, lightDistr)
                    L = pt.beta * pt.f(sampled, TransportMode.Radiance) * sampled.beta

                    If pt.IsOnSurface Then L *= Math.Abs(wi1.DOT(pt.ns))

                    If L <> ColorF.Zero Then
                        L *= Integrator_Tr_pbrt4(pt, sampled, False, True)
                    End If
                End If
            End If
        Else
            ' Handle all other bidirectional connection cases
            If NewMetro_NoOthers Then Return ColorF.Zero

            Dim qs As PathVertex = lightVertices(s - 1)
            Dim pt As PathVertex = cameraVertices(t - 1)

            If qs.IsConnectible And pt.IsConnectible Then
                ' General case: light throughput × BSDF at qs toward pt (Importance) × BSDF at pt
                ' toward qs (Radiance) × camera throughput, then G adds the distance, cosine and
                ' visibility terms.
                L = qs.beta * qs.f(pt, TransportMode.Importance) * pt.f(qs, TransportMode.Radiance) * pt.beta
                If L <> ColorF.Zero Then L *= G(qs, pt)
            End If
        End If

        ' Compute MIS weight for connection strategy
        If L <> ColorF.Zero Then
            ' Weights are computed only for nonzero values because MisWeight evaluates several
            ' densities; sampled carries the resampled endpoint for the t = 1 and s = 1 cases.
            Dim weight As Single = MisWeight(v_RTParameters, lightVertices, cameraVertices, sampled, s, t, lightDistr)
            If NewMetro_MisWeight Then L *= weight
            If NewMetro_MisWeight_Test Then
                L = New ColorF(weight, weight, weight)
            End If
        End If

        ' Discard invalid results
        If Single.IsNaN(L.Luminance()) Or Single.IsInfinity(L.R) Then L = ColorF.Zero

        Return L
    End Function

    ''' <summary>
    ''' Samples a direction from the environment and turns it into a light vertex outside the scene.
    ''' The direction is remapped from the environment's axes as (x, z, -y) and passed through the
    ''' camera's Get_TransformNormal. The vertex is placed twice 1.25 × WorldRadius from the ray
    ''' origin, and its zero normal makes IsOnSurface False, so no cosine applies at it.
    ''' </summary>
    Private Function InfiniteAreaLight_Sample_Li(ByVal myRTRay As Ray _
                                                , ByVal u As PointF2D _
                                                , ByVal lambda As SampledWavelengths _
                                                , ByRef wi As Point3D _
                                                , ByRef pdf As Single _
                                                , ByRef DirectVertex As PathVertex _
                                                , ByVal instance As BaseInstance _
                                                , ByVal v_RTParameters As Scene.RT_Parameters) As ColorF
        Dim Luce As ColorF = CType(instance, Instance.Environment).InfiniteLight_Sample_Li(u, wi, pdf, lambda)

        wi = New Point3D(wi.X, wi.Z, -wi.Y)
        wi = v_RTParameters.ViewPort.Camera.Get_TransformNormal(wi)

        Dim v_Scene As Scene = v_RTParameters.Scene
        Dim worldRadius As Single = v_Scene.WorldRadius * 1.25!
        DirectVertex.Sample.Sample = myRTRay.O + (wi * (2 * worldRadius))

        DirectVertex.N = Point3D.Zero
        DirectVertex.Sample.PDF = pdf

        Return Luce
    End Function

    ''' <summary>
    ''' Samples a point on the light shape as seen from IntersP and returns the radiance emitted
    ''' toward the shading point. pdf is whatever Shape.Sample reports, and ConnectBDPT divides by
    ''' it directly.
    ''' </summary>
    Private Function DiffuseAreaLight_Sample_Li(ByVal myRTRay As Ray _
                                                , ByVal IntersP As Point3D _
                                                , ByVal IntersN As Point3D _
                                                , ByVal u As PointF2D _
                                                , ByVal lambda As SampledWavelengths _
                                                , ByRef wi As Point3D _
                                                , ByRef pdf As Single _
                                                , ByRef DirectVertex As PathVertex _
                                                , ByVal instance As BaseInstance _
                                                , ByVal material As ILightMaterial _
                                                , ByVal v_RTParameters As Scene.RT_Parameters) As ColorF
        Dim pShape As Point3D
        Dim nDirectShape As Point3D
        instance.Shape.Sample(IntersP, u, nDirectShape, pShape, pdf, instance, New Shape.SampleType((IntersP), (IntersN), 0.0!))

        wi = (pShape - myRTRay.O).NormalizeFun()

        DirectVertex.Sample.Sample = pShape
        DirectVertex.N = nDirectShape
        DirectVertex.Sample.PDF = pdf

        ' The session's view vector is -wi, from the light point back toward the ray origin, so
        ' the light map is evaluated for the emission direction that reaches the shading point.
        Dim objRenderSession As New RenderSession(pShape, nDirectShape, nDirectShape, -wi, 0, v_RTParameters.ViewPort, v_RTParameters.ViewPort.Camera, v_RTParameters.Scene, instance, material, myRTRay, Nothing)
        Return ColorF.FromLightColorFun(material.LightMap.Get_Value(objRenderSession), material.imageColorSpace, material.ScaleColorSpace, lambda)
    End Function

    ''' <summary>
    ''' Connects a light-path vertex to the camera, which sits at the origin looking down -Z. It
    ''' picks a lens point (the origin when depth of field is off), returns the importance along the
    ''' lens-to-vertex ray through Camera_We, fills pRaster with the pixel hit, and sets pdf to the
    ''' lens density in solid angle.
    ''' </summary>
    Private Function Camera_Sample_Wi(ByVal v_RTParameters As Scene.RT_Parameters _
                                     , ByVal ref As PathVertex _
                                     , ByVal u As PointF2D _
                                     , ByRef wi As Point3D _
                                     , ByRef pdf As Single _
                                     , ByRef pRaster As PointF2D _
                                     , ByRef visibray As Ray _
                                     , ByVal lambda As SampledWavelengths) As ColorF
        Dim pFilm2 As Point3D = Point3D.Zero

        If Me.DepthOfField Then
            ' With depth of field the lens point is a concentric disk sample scaled by the lens
            ' radius; without it, the point stays at the origin.
            Dim pLens As PointF2D = m_sLensRadius * PointF2D.SampleUniformDiskConcentric(u)
            pFilm2 = New Point3D(pLens.X, pLens.Y, 0)
        End If

        Dim pFilm As Point3D = pFilm2
        Dim pLens2 As Point3D = New Point3D(0, 0, -1)

        visibray = New Ray(pFilm, pLens2, Ray.RayType.Screen)
        visibray.N = pLens2

        wi = pFilm - ref.P

        Dim dist As Single = wi.Length()
        wi *= 1.0! / dist

        Dim mlt As MultiplexedMLT = CType(v_RTParameters.Scene.RenderEngine, MultiplexedMLT)
        Dim lensArea As Single = If(mlt.DepthOfField, CSng(Math.PI * Sqr(mlt.m_sLensRadius)), 1)
        ' Converts area density to solid angle: dist² / (|cos| × lens area). Without depth of
        ' field the lens area is 1, so a vertex 2 units away seen at cos 0.5 gives 4 / 0.5 = 8.
        pdf = dist * dist / (Math.Abs(pLens2.DOT(wi)) * lensArea)
        Dim pRi As Ray = Ray.GetRayByNewDirection(pFilm, -wi, Ray.RayType.Screen)
        pRi.N = pLens2
        Return Camera_We(v_RTParameters, pRi, lambda, pRaster)
    End Function

    ''' <summary>
    ''' Returns the importance emitted along RTRay: 1 / (A × lensArea × cos⁴θ), where A is the clip
    ''' area's footprint on the unit-distance plane. Rays behind the camera plane, or whose focus
    ''' point projects outside the clip area, get zero. Example: A = 4, no depth of field and cosθ =
    ''' 0.5 give 1 / (4 × 0.0625) = 4.
    ''' </summary>
    Private Function Camera_We(ByVal v_RTParameters As Scene.RT_Parameters _
                               , ByVal RTRay As Ray _
                               , ByVal lambda As SampledWavelengths _
                               , ByRef pRaster2 As PointF2D) As ColorF
        Dim cosTheta As Single = RTRay.D.DOT(New Point3D(0, 0, -1))
        If cosTheta <= 0 Then Return ColorF.Zero

        ' Dividing by cosθ moves along the ray until it reaches the focal depth, so off-axis rays
        ' end on the same plane as the axis ray.
        Dim pFocus As Point3D = RTRay.O + (RTRay.D * ((If(DepthOfField, m_sFocalDistance, 1)) / cosTheta))
        Dim pRaster As PointF2D = Get_Perspective2Raster(v_RTParameters.ViewPort.Camera, pFocus)
        pRaster2 = pRaster
        If pRaster.X < m_RTClipArea.Left Or pRaster.X >= m_RTClipArea.Right Or pRaster.Y < m_RTClipArea.Top Or pRaster.Y >= m_RTClipArea.Down Then Return ColorF.Zero

        Dim lensArea As Single = If(DepthOfField, CSng(Math.PI * Sqr(m_sLensRadius)), 1)
        ' The clip corners become unit directions scaled by 1/Z so both lie on one depth plane;
        ' the absolute product of their X and Y spans is that plane's area, whatever the sign of
        ' Z.
        Dim p0x As Point3D = RenderFromCamera(v_RTParameters.ViewPort.Camera, New PointF2D(m_RTClipArea.Left, m_RTClipArea.Top))
        Dim p1x As Point3D = RenderFromCamera(v_RTParameters.ViewPort.Camera, New PointF2D(m_RTClipArea.Right, m_RTClipArea.Down))
        p0x *= 1 / p0x.Z
        p1x *= 1 / p1x.Z
        Dim A As Single = Math.Abs((p1x.X - p0x.X) * (p1x.Y - p0x.Y))
        Dim cos2Theta As Single = cosTheta * cosTheta
        Return New ColorF(1 / (A * lensArea * cos2Theta * cos2Theta))
    End Function

    ''' <summary>
    ''' Returns the unit camera-space direction through a raster point, taken from the camera's
    ''' perspective ray.
    ''' </summary>
    Private Function RenderFromCamera(ByVal camera As BaseCamera, ByVal pRaster As PointF2D) As Point3D
        Dim pCamera1 As Point3D
        Dim pCamera2 As Point3D
        camera.RT_GetPerspectiveRay(pRaster.X, pRaster.Y, pCamera1, pCamera2)
        pCamera1.Normalize()
        Return pCamera1
    End Function

    ''' <summary>
    ''' Projects a camera-space point to raster. Dividing by -Z brings it to the plane Z = -1, the
    ''' negated transpose-adjoint of the projection matrix maps it, and adding half the screen size
    ''' moves the origin to the raster corner. A point at Z = -4, for example, is first scaled by
    ''' 1/4.
    ''' </summary>
    Private Function Get_Perspective2Raster(ByVal camera As BaseCamera, ByVal P As Point3D) As PointF2D
        P *= (1.0! / -P.Z)
        Dim v_VertexP As Point3D = -Matrix4.Transpose_adjoint(camera.ProjectionMatrix).VertexMultiply(P)
        Return New PointF2D((v_VertexP.X + CSng(camera.ScreenSize.X / 2)), (v_VertexP.Y + CSng(camera.ScreenSize.Y / 2)))
    End Function

    ''' <summary>
    ''' Geometry term between two vertices: 1/d² times |cos| at each endpoint that lies on a
    ''' surface, times visibility. Example: d = 2 with both cosines 1 gives 0.25.
    ''' </summary>
    Private Function G(ByVal v0 As PathVertex _
                       , ByVal v1 As PathVertex) As ColorF
        Dim p01 As Point3D = v0.P - v1.P
        Dim geom As Single = 1 / p01.LengthSquared()
        p01 *= CSng(Math.Sqrt(geom))
        If v0.IsOnSurface Then geom *= Math.Abs(v0.ns.DOT(p01))
        If v1.IsOnSurface Then geom *= Math.Abs(v1.ns.DOT(p01))
        Return geom * Integrator_Tr_pbrt4(v1, v0, False, True)
    End Function

    ''' <summary>
    ''' Balance-heuristic weight for strategy (s, t): from the ratios of reverse to forward
    ''' densities along both subpaths it returns 1 / (1 + Σ ratios). It first swaps in the resampled
    ''' endpoint, clears the delta flags at the two connection vertices and overwrites four pdfRev
    ''' values through ScopedAssignment, runs both sums, then rolls the overrides back.
    ''' </summary>
    Private Function MisWeight(ByVal v_RTParameters As Scene.RT_Parameters _
                               , ByRef lightVertices As PathVertex() _
                               , ByRef cameraVertices As PathVertex() _
                               , ByRef sampled As PathVertex _
                               , ByVal s As Integer _
                               , ByVal t As Integer _
                               , ByVal lightDistr As Distribution.Distribution1D) As Single
        ' Two-vertex paths get weight 1 without any density evaluation.
        If s + t = 2 Then Return 1

        Dim sumRi = 0.0!

        ' A zero density is treated as 1 in the ratios. RandomWalk zeroes the densities of
        ' specular vertices, so this keeps the product finite while the delta tests below leave
        ' those terms out. Example: remap0(0) / remap0(0.25) = 4.
        Dim remap0 As remap0Delegate =
            Function(ByVal f As Single)
                Return If(f <> 0, f, 1)
            End Function

        ' Missing neighbours become default PathVertex values whose objRenderSession is Nothing,
        ' which Pdf checks before it builds wo.
        Dim qs = If(s > 0, lightVertices(s - 1), Nothing)
        Dim pt = If(t > 0, cameraVertices(t - 1), Nothing)

        Dim qsMinus = If(s > 1, lightVertices(s - 2), Nothing)
        Dim ptMinus = If(t > 1, cameraVertices(t - 2), Nothing)

        Dim __s1 As ScopedAssignment(Of PathVertex)
        ' For s = 1 or t = 1 the endpoint was resampled inside ConnectBDPT, so sampled stands in
        ' for the stored endpoint while densities are evaluated.
        If s = 1 Then
            __s1 = New ScopedAssignment(Of PathVertex)(lightVertices(s - 1), sampled)
        ElseIf t = 1 Then
            __s1 = New ScopedAssignment(Of PathVertex)(cameraVertices(t - 1), sampled)
        End If

        Dim __t1 As ScopedAssignment(Of Boolean)
        ' The delta flags at both connection vertices are cleared so the ratios at those vertices
        ' are counted.
        If t > 0 Then
            __t1 = New ScopedAssignment(Of Boolean)(cameraVertices(t - 1).delta, False)
        End If

        Dim __s2 As ScopedAssignment(Of Boolean)
        If s > 0 Then
            __s2 = New ScopedAssignment(Of Boolean)(lightVertices(s - 1).delta, False)
        End If

        Dim __t0 As ScopedAssignment(Of Single)
        If t > 0 Then
            ' The camera tip's pdfRev becomes the density of reaching it from the light side: from
            ' qs (given qsMinus) when s > 0, otherwise the density of a light emitting from that
            ' point.
            __t0 = New ScopedAssignment(Of Single)(cameraVertices(t - 1).pdfRev, If(s > 0, lightVertices(s - 1).Pdf(v_RTParameters, qsMinus, cameraVertices(t - 1)), cameraVertices(t - 1).PdfLightOrigin(v_RTParameters, ptMinus, lightDistr)))
        End If

        Dim __t2 As ScopedAssignment(Of Single)
        If t > 1 Then
            ' pdfRev of the vertex before the camera tip: the density of continuing from the tip
            ' toward it, either after arriving from qs or, for s = 0, from the tip acting as an
            ' emitter.
            __t2 = New ScopedAssignment(Of Single)(cameraVertices(t - 2).pdfRev, If(s > 0, cameraVertices(t - 1).Pdf(v_RTParameters, lightVertices(s - 1), ptMinus), cameraVertices(t - 1).PdfLight(v_RTParameters, ptMinus)))
            ptMinus.pdfRev = cameraVertices(t - 2).pdfRev
        End If

        Dim __s0 As ScopedAssignment(Of Single)
        If s > 0 Then
            ' pdfRev of the light tip: the density of the camera tip sampling toward qs, given
            ' ptMinus.
            __s0 = New ScopedAssignment(Of Single)(lightVertices(s - 1).pdfRev, cameraVertices(t - 1).Pdf(v_RTParameters, ptMinus, lightVertices(s - 1)))
        End If

        Dim __s3 As ScopedAssignment(Of Single)
        If s > 1 Then
            ' pdfRev of the vertex before the light tip: the density of qs sampling toward it
            ' after arriving from the camera tip.
            __s3 = New ScopedAssignment(Of Single)(lightVertices(s - 2).pdfRev, lightVertices(s - 1).Pdf(v_RTParameters, cameraVertices(t - 1), qsMinus))
        End If

        Dim ri = 1.0!
        ' Walks the camera subpath from its tip toward the camera, multiplying ratios as it goes;
        ' a term is added only if neither the vertex nor its predecessor is specular. Example with
        ' t = 3: ratios 0.5 at i = 2 and 2 at i = 1 make ri 0.5 and then 1, so sumRi = 1.5 and,
        ' with nothing from the light side, the weight is 1 / 2.5 = 0.4.
        For i = t - 1 To 1 Step -1
            ri *= remap0(cameraVertices(i).pdfRev) / remap0(cameraVertices(i).pdfFwd)
            If Not cameraVertices(i).delta And Not cameraVertices(i - 1).delta Then sumRi += ri
        Next

        ri = 1
        For i = s - 1 To 0 Step -1
            ri *= remap0(lightVertices(i).pdfRev) / remap0(lightVertices(i).pdfFwd)
            ' For the first light vertex the predecessor test uses IsDeltaLight, which is False
            ' for every vertex.
            Dim deltaLightvertex = If(i > 0, lightVertices(i - 1).delta, lightVertices(0).IsDeltaLight)
            If Not lightVertices(i).delta And Not deltaLightvertex Then sumRi += ri
        Next

        ' The overrides are undone before returning so later strategies see the stored densities.
        If s = 1 Then
            __s1.rollback(lightVertices(s - 1))
        ElseIf t = 1 Then
            __s1.rollback(cameraVertices(t - 1))
        End If

        If t > 0 Then
            __t1.rollback(cameraVertices(t - 1).delta)
        End If

        If s > 0 Then
            __s2.rollback(lightVertices(s - 1).delta)
        End If

        If t > 0 Then
            __t0.rollback(cameraVertices(t - 1).pdfRev)
        End If

        If t > 1 Then
            __t2.rollback(cameraVertices(t - 2).pdfRev)
        End If

        If s > 0 Then
            __s0.rollback(lightVertices(s - 1).pdfRev)
        End If

        If s > 1 Then
            __s3.rollback(lightVertices(s - 2).pdfRev)
        End If

        Dim retval = 1.0! / (1 + sumRi)

        Return retval
    End Function

    ''' <summary>
    ''' Signature of the zero-to-one remapping lambda used inside MisWeight.
    ''' </summary>
    Public Delegate Function remap0Delegate(ByVal f As Single) As Single

    ''' <summary>
    ''' The constructor saves the current value of a ByRef target and writes a new one. rollback
    ''' writes the saved value into whatever target it is given, so it must receive the same
    ''' variable the constructor changed.
    ''' </summary>
    Private Class ScopedAssignment(Of T)
        Public Sub New(ByRef v_target As T, ByVal v_value As T)
            backup = v_target
            v_target = v_value
        End Sub

        Public Sub rollback(ByRef v_target As T)
            v_target = backup
        End Sub
        Private backup As T
    End Class

    ''' <summary>
    ''' One vertex of a light or camera subpath. As a structure it is copied on assignment, so
    ''' changes meant to last are written through array indices. It holds the throughput beta,
    ''' forward and reverse area densities, the hit's render session, and the microfacet parameters
    ''' (eta, k, alpha_x, alpha_y) that its BSDF methods read.
    ''' </summary>
    Private Structure PathVertex
        Public Alpha As ColorF
        Public objRenderSession As RenderSession
        Public Sample As BRDF.SampleType
        Public DirectVertices As List(Of PathVertex)
        Public Color As ColorF
        Public RType As Ray.RayType
        Public oldRay As Ray
        Public I As Integer
        Public newRay As Ray
        Public Opacity As ColorF
        Public Environment As ColorF
        Public cosAltezza As Single
        Public VertexColor As ColorF
        Public nSpecularComponents As Integer
        Public SpecularBounce2 As Boolean
        Public Index As Integer
        Public Glossy As Single
        Public TGlossy As Single
        Public TEnter As Boolean
        Public P As Point3D
        Public N As Point3D
        Public LightType As DirectLightType
        Public pdfFwd As Single
        Public beta As ColorF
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
        Public BxDF As BSDF
        Public inside As Boolean

        ''' <summary>
        ''' Shading normal: the session's NOld when a session exists, otherwise the stored geometric
        ''' normal.
        ''' </summary>
        Public ReadOnly Property ns() As Point3D
            Get
                If Not objRenderSession Is Nothing Then
                    Return objRenderSession.NOld
                Else
                    Return N
                End If
            End Get
        End Property

        Public ReadOnly Property ng() As Point3D
            Get
                Return N
            End Get
        End Property

        ''' <summary>
        ''' A vertex counts as an emitter if it is typed Light, its ray type is Environment or
        ''' Direct, or RandomWalk assigned it a DirectLight when it hit an emissive material.
        ''' </summary>
        Public ReadOnly Property IsLight() As Boolean
            Get
                Return (type = VertexType.Light Or RType = Ray.RayType.Environment Or RType = Ray.RayType.Direct Or (Not (Me.light.objInstance Is Nothing)))
            End Get
        End Property

        ''' <summary>
        ''' Emitted radiance from this vertex toward v. Environment vertices look up their map along
        ''' the direction back from v, optionally in a blurred mip level; finite emitters evaluate
        ''' their light material at this point. A zero distance to v yields zero.
        ''' </summary>
        Public Function Le(ByVal v_RTParameters As Scene.RT_Parameters _
                           , ByVal v As PathVertex _
                           , ByVal lambda As SampledWavelengths) As ColorF
            If Not IsLight Then Return ColorF.Zero
            Dim w As Point3D = v.P - P
            If w.LengthSquared() = 0 Then Return ColorF.Zero
            w.Normalize()
            If IsInfiniteLight Then
                ' Return emitted radiance for infinite light source
                Dim envSession As New RenderSession
                envSession.V = -w
                envSession.P = P
                envSession.Camera = v_RTParameters.ViewPort.Camera
                Dim env As Instance.Environment = CType(light.objInstance, Instance.Environment)
                ' The blurred lookup is used only when v was reached by a reflection or refraction
                ' ray; the mip level grows as glossiness drops, so glossier surfaces see a sharper
                ' environment.
                If shared_EnvMapMipMap And (v.RType = Ray.RayType.Reflect Or v.RType = Ray.RayType.Refraction) And Not env Is Nothing Then
                    Dim Direction As Point3D = envSession.V
                    Direction = v_RTParameters.ViewPort.Camera.Get_OriginNormalCamera(Direction)

                    Dim Glossy As Single = v.Glossy
                    Dim RoughExp As Single = 0.0!
                    If v.RType = Ray.RayType.Reflect Or v.RType = Ray.RayType.Refraction Then
                        ' Example: Glossy 0.875 gives (0.125)^(1/3) / 6 - 0.035 = 0.5 / 6 - 0.035
                        ' ≈ 0.048.
                        RoughExp = Math.Pow(1 - Glossy, 1.0! / 3.0!) / 6 - 0.035
                    Else
                        RoughExp = Math.Pow(1 - Glossy, 2) * shared_EnvMapMipMapCoeff
                    End If
                    Return env.MipMapValue(Direction, RoughExp, lambda)
                Else
                    Return env.getEnvMapValue(envSession, lambda)
                End If
            Else
                ' Return emitted radiance for finite light source
                Dim lightSession As New RenderSession
                ' Here the view vector points from the emitter toward v, the opposite of the
                ' environment case.
                lightSession.V = w
                lightSession.P = P
                lightSession.N = Me.objRenderSession.N
                lightSession.NOld = Me.objRenderSession.NOld
                lightSession.Camera = v_RTParameters.ViewPort.Camera
                lightSession.Instance = Me.objRenderSession.Instance

                ' The stored instance's material must implement ILightMaterial; CType throws
                ' otherwise.
                Dim Material As ILightMaterial = CType(Me.objRenderSession.Instance.Material, ILightMaterial)

                Return ColorF.FromLightColorFun(Material.LightMap.Get_Value(lightSession), Material.imageColorSpace, Material.ScaleColorSpace, lambda)
            End If
        End Function

        Public ReadOnly Property IsInfiniteLight() As Boolean
            Get
                Return ((type = VertexType.Light) And (RType = Ray.RayType.Environment))
            End Get
        End Property

        Public ReadOnly Property IsConnectible() As Boolean
            Get
                Select Case type
                    Case VertexType.Light : Return True
                    Case VertexType.Camera : Return True
                    Case VertexType.Surface : Return True
                    Case Else : Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' BSDF value for light arriving from next and leaving along this vertex's incoming ray.
        ''' Surfaces with a new-material BxDF use it; legacy surfaces pick the lobe from RType and
        ''' tint by Color, except for a refraction vertex whose evaluation was a reflection.
        ''' Non-surface vertices return Nothing.
        ''' </summary>
        Public Function f(ByVal [next] As PathVertex _
                          , Optional ByVal mode As TransportMode = TransportMode.Radiance) As ColorF
            Dim wi As Point3D = [next].P - P
            If wi.LengthSquared() = 0 Then Return ColorF.Zero
            wi.Normalize()
            If type = VertexType.Surface Then
                Dim myF = ColorF.One
                If Not Me.BxDF.IsEmpty Then
                    myF = Me.BxDF.f(ng, Me.objRenderSession.Ray.D, -wi, RType, mode)
                ElseIf Me.RType = Ray.RayType.Diffuse Then
                    myF = (bsdf_f_pbrt4(objRenderSession.Ray.D, -wi, RType, mode, False))
                    myF *= Me.Color
                ElseIf Me.RType = Ray.RayType.Reflect Then
                    myF = (bsdf_f_pbrt4(objRenderSession.Ray.D, -wi, RType, mode, False))
                    myF *= Me.Color
                ElseIf Me.RType = Ray.RayType.Refraction Then
                    Dim Pure_Reflect_Ray As Boolean
                    myF = bsdf_f_pbrt4(objRenderSession.Ray.D, -wi, RType, mode, Pure_Reflect_Ray)
                    If Not Pure_Reflect_Ray Then myF *= Me.Color
                End If
                Return myF
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Moves both directions into a frame whose Z axis is the geometric normal ng, so cosines
        ''' become plain Z components; a grazing wo (Z = 0) returns zero.
        ''' </summary>
        Private Function bsdf_f_pbrt4(ByVal woRender As Point3D _
                                      , ByVal wiRender As Point3D _
                                      , ByVal type As Ray.RayType _
                                      , Optional ByVal mode As TransportMode = TransportMode.Radiance _
                                      , Optional ByVal pure_reflect_ray As Boolean = False) As ColorF
            Dim bsdfFrame As Frame = Frame.FromZ(Me.ng)
            Dim wi As Point3D = bsdfFrame.ToLocal(wiRender)
            Dim wo As Point3D = bsdfFrame.ToLocal(woRender)
            If wo.Z = 0 Then Return ColorF.Zero

            If type = Ray.RayType.Refraction Then
                Return DielectricBxDF_f(wo, wi, mode, pure_reflect_ray)
            ElseIf type = Ray.RayType.Reflect Then
                Return ConductorBxDF_f(wo, wi, mode)
            ElseIf type = Ray.RayType.Diffuse Then
                Return DiffuseBxDF_f(wo, wi, mode)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Rough conductor: normal distribution D × Fresnel F × masking G over 4 cosθi cosθo;
        ''' directions on opposite sides return zero.
        ''' </summary>
        Private Function ConductorBxDF_f(ByVal wo As Point3D _
                                         , ByVal wi As Point3D _
                                         , ByVal mode As TransportMode) As ColorF
            If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
            Dim cosThetaO As Single = Point3D.AbsCosTheta(wo)
            Dim cosThetaI As Single = Point3D.AbsCosTheta(wi)
            If cosThetaI = 0 Or cosThetaO = 0 Then Return ColorF.Zero
            Dim wh As Point3D = wi + wo
            If wh.LengthSquared() = 0 Then Return ColorF.Zero
            wh = wh.NormalizeFun()

            ' Fresnel uses the vertex's eta and k, which RandomWalk sets on Reflect vertices.
            Dim F As ColorF = New ColorF(FrComplex(System.Math.Abs(wo.DOT(wh)), eta, k))
            Return TrowbridgeReitzDistribution_D(wh) * F *
                 TrowbridgeReitzDistribution_G(wo, wi) /
                 (4 * cosThetaI * cosThetaO)
        End Function

        ''' <summary>
        ''' Lambertian lobe: a fixed value whenever both directions are on the same side; the caller
        ''' applies the Color tint.
        ''' </summary>
        Private Function DiffuseBxDF_f(ByVal wo As Point3D _
                                       , ByVal wi As Point3D _
                                       , ByVal mode As TransportMode) As ColorF
            If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
            Return New ColorF(0.31830987!)
        End Function

        ''' <summary>
        ''' Rough dielectric evaluation. Smooth cases (eta = 1 or a zero alpha) return zero because
        ''' a delta lobe has no finite value for arbitrary directions. Reflection or transmission is
        ''' decided by whether the two cosines share a sign.
        ''' </summary>
        Private Function DielectricBxDF_f(ByVal wo As Point3D _
                                          , ByVal wi As Point3D _
                                          , ByVal mode As TransportMode _
                                          , ByRef pure_reflect_ray As Boolean) As ColorF
            If eta = 1 Or alpha_x = 0 Or alpha_y = 0 Then Return ColorF.Zero

            Dim cosTheta_i As Single = Point3D.CosTheta(wo)
            Dim cosTheta_t As Single = Point3D.CosTheta(wi)
            Dim reflect As Boolean = cosTheta_t * cosTheta_i > 0

            ' Compute generalized half vector _wm_
            Dim etap = If(reflect, 1.0!, If(cosTheta_i > 0, eta, 1 / eta))
            ' Generalized half vector: etap is 1 for reflection, eta when wo's cosine is positive,
            ' and 1/eta otherwise; eta 1.5 from below gives etap ≈ 0.667.
            Dim wm = wi * etap + wo

            If cosTheta_t = 0 Or cosTheta_i = 0 Or wm.LengthSquared() = 0 Then Return ColorF.Zero
            ' FaceForward puts the half vector on +Z so the distribution is evaluated on the upper
            ' hemisphere.
            wm = Point3D.FaceForward(wm.NormalizeFun(), New Point3D(0, 0, 1))

            ' Discard backfacing microfacets
            If wm.DOT(wi) * cosTheta_t < 0 Or wm.DOT(wo) * cosTheta_i < 0 Then Return ColorF.Zero

            Dim F As Single = FrDielectric(wo.DOT(wm), eta)
            If reflect Then
                ' pure_reflect_ray tells the caller this was a reflection, which is not tinted by
                ' Color.
                pure_reflect_ray = True
                Return New ColorF(TrowbridgeReitzDistribution_D(wm) *
                                  TrowbridgeReitzDistribution_G(wo, wi) *
                                  F / Math.Abs(4 * cosTheta_t * cosTheta_i))
            Else
                pure_reflect_ray = False
                ' Compute _ft_ for microfacet transmission
                Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap) * cosTheta_t * cosTheta_i
                If denom = 0 Then Return ColorF.Zero
                Dim ft As Single = TrowbridgeReitzDistribution_D(wm) *
                                   (1 - F) * TrowbridgeReitzDistribution_G(wo, wi) *
                                   Math.Abs(wi.DOT(wm) * wo.DOT(wm) / denom)
                If mode = TransportMode.Radiance Then
                    ' In Radiance mode transmitted values are divided by etap²; etap 1.5 divides
                    ' by 2.25. Importance mode leaves them unscaled, so the two transport
                    ' directions differ by this factor.
                    ft /= Sqr(etap)
                End If
                Return New ColorF(ft)
            End If
        End Function

        ''' <summary>
        ''' Unpolarized Fresnel reflectance of a dielectric; a negative cosine means the ray is
        ''' inside, so eta is inverted. Example: cosθ = 1 and eta = 1.5 give amplitudes 0.2 and -0.2
        ''' and return 0.04.
        ''' </summary>
        Private Function FrDielectric(ByVal cosTheta_i As Single, ByVal eta As Single) As Single
            cosTheta_i = Clamp(cosTheta_i, -1, 1)
            If cosTheta_i < 0 Then
                eta = 1.0! / eta
                cosTheta_i = -cosTheta_i
            End If
            ' Compute $\cos\theta_\roman{t}$ for Fresnel equations using Snell's law
            Dim sin2Theta_i As Single = 1 - Sqr(cosTheta_i)
            Dim sin2Theta_t As Single = sin2Theta_i / Sqr(eta)
            ' Total internal reflection: everything is reflected.
            If sin2Theta_t >= 1 Then Return 1

            Dim coselta_t As Single = SafeSqrt(1 - sin2Theta_t)

            Dim r_parl As Single = (eta * cosTheta_i - coselta_t) / (eta * cosTheta_i + coselta_t)
            Dim r_perp As Single = (cosTheta_i - eta * coselta_t) / (cosTheta_i + eta * coselta_t)
            Return (Sqr(r_parl) + Sqr(r_perp)) / 2
        End Function

        ''' <summary>
        ''' Samples an outgoing direction for a legacy surface in the ng frame and returns the value
        ''' tinted by Color (not for a dielectric reflection); wi comes back in world space and pdf
        ''' is a solid-angle density. A type matching no lobe leaves fr at its initial value.
        ''' </summary>
        Friend Function BxDF_Sample_f_pbrt4(ByVal objRenderSession As RenderSession _
                                            , ByVal wo As Point3D _
                                            , ByVal uc As Single _
                                            , ByVal u As PointF2D _
                                            , ByVal mode As TransportMode _
                                            , ByRef wi As Point3D _
                                            , ByRef pdf As Single _
                                            , ByVal type As Ray.RayType) As ColorF
            Dim bsdfFrame As Frame = Frame.FromZ(Me.ng)
            Dim lwo As Point3D = bsdfFrame.ToLocal(wo)
            Dim fr As ColorF
            If type = Ray.RayType.Refraction Then
                Dim pureReflectRay As Boolean
                fr = DielectricBxDF_Sample_f_pbrt4(objRenderSession, lwo, wi, uc, u, pdf, mode, pureReflectRay)
                If Not pureReflectRay Then fr *= Me.Color
            ElseIf type = Ray.RayType.Reflect Then
                fr = (ConductorBxDF_Sample_f_pbrt4(lwo, wi, u, pdf, mode))
                fr *= Me.Color
            ElseIf type = Ray.RayType.Diffuse Then
                fr = (DiffuseBxDF_Sample_f_pbrt4(lwo, wi, u, pdf, mode))
                fr *= Me.Color
            End If
            ' The sampled direction is converted back to world space whichever lobe ran.
            wi = bsdfFrame.FromLocal(wi)
            Return fr
        End Function

        ''' <summary>
        ''' Samples a visible microfacet normal, mirrors wo about it, and returns D·F·G / (4 cos
        ''' cos); pdf is the visible density divided by 4|wo·wm|, the Jacobian of reflecting about
        ''' wm.
        ''' </summary>
        Private Function ConductorBxDF_Sample_f_pbrt4(ByVal wo As Point3D _
                                                      , ByRef wi As Point3D _
                                                      , ByVal u As PointF2D _
                                                      , ByRef pdf As Single _
                                                      , ByVal mode As TransportMode) As ColorF
            If (wo.Z = 0) Then Return ColorF.Zero

            ' Sample the GGX distribution of microfacet normals to compute $\mu_\roman{m}$
            Dim wm As Point3D = TrowbridgeReitzDistribution_Sample_wm(wo, u)

            ' Compute reflection direction $\mu_\roman{i}$ and half direction
            wi = Reflect_pbrt4(wo, wm)
            If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero

            pdf = TrowbridgeReitzDistribution_PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm)))

            ' Evaluate the conductor BRDF for the given pair of directions
            Dim cosThetaO As Single = Point3D.AbsCosTheta(wo)
            Dim cosThetaI As Single = Point3D.AbsCosTheta(wi)
            If cosThetaI = 0 Or cosThetaO = 0 Then Return ColorF.Zero

            Dim F As ColorF = New ColorF(FrComplex(Math.Abs(wo.DOT(wm)), eta, k))

            Return TrowbridgeReitzDistribution_D(wm) * F *
                   TrowbridgeReitzDistribution_G(wo, wi) /
                   (4 * cosThetaI * cosThetaO)
        End Function

        ''' <summary>
        ''' Conductor Fresnel from eta and k at cosine N_dot_L, averaging the two polarization
        ''' terms. Example: cos 1, eta 0.5, k 0 give Rs = Rp = 0.25 / 2.25 ≈ 0.111. N_dot_L is ByRef
        ''' but not changed.
        ''' </summary>
        Private Function FrComplex(ByRef N_dot_L As Single _
                                   , ByVal eta As Single _
                                   , ByVal k As Single) As Single
            Dim eta2 = eta * eta
            Dim k2 = k * k
            Dim t0 = 2 * eta * N_dot_L
            Dim t1 = N_dot_L * N_dot_L
            Dim a2_plus_b2 = (eta2 + k2) * t1
            Dim Rs = (a2_plus_b2 - t0 + 1) / (a2_plus_b2 + t0 + 1)

            Dim t2 = eta2 + k2
            Dim Rp = (t2 - t0 + t1) / (t2 + t0 + t1)
            Return (Rs + Rp) * 0.5!
        End Function

        ' BxDF Utility Functions
        Private Function Reflect_pbrt4(ByVal wo As Point3D, ByVal n As Point3D) As Point3D
            Return (-wo + 2 * wo.DOT(n) * n)
        End Function

        ''' <summary>
        ''' Cosine-weighted hemisphere sample flipped to wo's side; the pdf uses |cos|, so it holds
        ''' on either side.
        ''' </summary>
        Private Function DiffuseBxDF_Sample_f_pbrt4(ByVal wo As Point3D _
                                                    , ByRef wi As Point3D _
                                                    , ByVal u As PointF2D _
                                                    , ByRef pdf As Single _
                                                    , ByVal mode As TransportMode) As ColorF
            wi = Point3D.SampleCosineHemisphere(u)
            If wo.Z < 0 Then wi.Z *= -1
            pdf = Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
            Return New ColorF(0.31830987!)
        End Function

        ''' <summary>
        ''' Samples a dielectric. Smooth surfaces choose mirror reflection or refraction with
        ''' probabilities R and T = 1 - R; rough ones first sample a visible normal and make the
        ''' same choice with Fresnel at that normal. pure_reflect_ray reports which branch ran so
        ''' the caller can skip the tint on reflection.
        ''' </summary>
        Private Function DielectricBxDF_Sample_f_pbrt4(ByVal objRenderSession As RenderSession _
                                                       , ByVal wo As Point3D _
                                                       , ByRef wi As Point3D _
                                                       , ByVal uc As Single _
                                                       , ByVal u As PointF2D _
                                                       , ByRef pdf As Single _
                                                       , ByVal mode As TransportMode _
                                                       , ByRef pure_reflect_ray As Boolean) As ColorF
            If eta = 1 Or alpha_x = 0 Or alpha_y = 0 Then
                ' Sample perfect specular dielectric BSDF
                Dim specR As Single = FrDielectric(Point3D.CosTheta(wo), eta)
                Dim specT As Single = 1 - specR

                Dim specPr As Single = specR
                Dim specPt As Single = specT
                If specPr = 0 And specPt = 0 Then Return ColorF.Zero
                ' Example: R = 0.04 reflects when uc < 0.04, with pdf 0.04 and value 0.04 /
                ' |cosθ|, so value × |cosθ| / pdf = 1; otherwise transmission runs with pdf 0.96.
                If uc < specPr / (specPr + specPt) Then
                    ' Sample perfect specular dielectric BRDF
                    wi = New Point3D(-wo.X, -wo.Y, wo.Z)
                    Dim fr As ColorF = New ColorF(specR / Point3D.AbsCosTheta(wi))
                    pdf = specPr / (specPr + specPt)
                    pure_reflect_ray = True
                    Return fr
                Else
                    ' Sample perfect specular dielectric BTDF
                    Dim isValid As Boolean = False
                    Dim etap As Single
                    ' Refracts about the +Z normal. On total internal reflection Refract_pbrt4
                    ' returns False but sets isValid and mirrors wi, so this branch continues with
                    ' the mirrored direction and the transmission value.
                    Dim Refract_Works = Refract_pbrt4(objRenderSession, wo, New Point3D(0, 0, 1), eta, etap, wi, isValid)
                    pure_reflect_ray = False
                    ' Zero is returned only when refraction failed and no mirrored direction was
                    ' produced.
                    If Not Refract_Works And Not isValid Then Return ColorF.Zero
                    Dim ft As ColorF = New ColorF(specT / Point3D.AbsCosTheta(wi))
                    If mode = TransportMode.Radiance Then ft /= Sqr(etap)
                    pdf = specPt / (specPr + specPt)
                    Return ft
                End If
            End If
            ' Sample Microfacet dielectric BSDF.
            Dim wm As Point3D = TrowbridgeReitzDistribution_Sample_wm(wo, u)
            ' Fresnel at the sampled microfacet drives the branch choice, with the same uc test as
            ' the smooth case.
            Dim R As Single = FrDielectric(wo.DOT(wm), eta)
            Dim T As Single = 1 - R

            Dim pr = R, pt = T
            If pr = 0 And pt = 0 Then Return ColorF.Zero
            If uc < pr / (pr + pt) Then
                ' Sample reflection at microfacet
                wi = Reflect_pbrt4(wo, wm)
                If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
                ' Reflection pdf: visible-normal density times the 1/(4|wo·wm|) Jacobian, times
                ' the branch probability pr/(pr + pt).
                pdf = TrowbridgeReitzDistribution_PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm)))
                pdf *= pr / (pr + pt)
                Dim _TrowbridgeReitzDistribution_G As Single = TrowbridgeReitzDistribution_G(wo, wi)

                Dim R1 As ColorF = New ColorF(TrowbridgeReitzDistribution_D(wm) * _TrowbridgeReitzDistribution_G * R /
                              (4 * Point3D.CosTheta(wi) * Point3D.CosTheta(wo)))
                pure_reflect_ray = True
                Return R1
            Else
                ' Sample transmission at microfacet
                Dim etap As Single
                Dim isValid As Boolean = False
                ' refract_works holds the negation of Refract_pbrt4's result, so it is True when
                ' total internal reflection occurred.
                Dim refract_works As Boolean = Not Refract_pbrt4(objRenderSession, wo, wm, eta, etap, wi, isValid)
                pure_reflect_ray = False
                If isValid Then
                    ' After total internal reflection the mirrored direction goes on to Af only if
                    ' it stays on wo's side, otherwise zero is returned. Without it, a direction
                    ' on wo's side, an exactly grazing one, or one flagged by refract_works is
                    ' rejected.
                    If Point3D.SameHemisphere(wo, wi) Then GoTo Af
                    Return ColorF.Zero
                End If
                If Point3D.SameHemisphere(wo, wi) Or wi.Z = 0 Or refract_works Then Return ColorF.Zero
' denom is (wi·wm + wo·wm / etap)², the denominator of the Jacobian from microfacet normal to
' transmitted direction.
Af:             Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap)
                If denom = 0 Then Return ColorF.Zero

                Dim dwm_dwi As Single = (System.Math.Abs(wi.DOT(wm)) / denom)
                ' Transmission pdf: visible-normal density × |wi·wm| / denom × pt / (pr + pt).
                pdf = TrowbridgeReitzDistribution_PDF(wo, wm) * dwm_dwi * pt / (pr + pt)
                Dim _TrowbridgeReitzDistribution_G As Single = TrowbridgeReitzDistribution_G(wo, wi)

                Dim ft As ColorF = New ColorF(T * TrowbridgeReitzDistribution_D(wm) * _TrowbridgeReitzDistribution_G *
                      System.Math.Abs(wi.DOT(wm) * wo.DOT(wm) / (Point3D.CosTheta(wi) * Point3D.CosTheta(wo) * denom)))
                If mode = TransportMode.Radiance Then ft /= Sqr(etap)
                Return ft
            End If
        End Function

        ''' <summary>
        ''' Smith height-correlated masking-shadowing: 1 / (1 + Λ(wo) + Λ(wi)).
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_G(ByVal wo As Point3D, ByVal wi As Point3D) As Single
            Return 1 / (1 + TrowbridgeReitzDistribution_Lambda(wo) + TrowbridgeReitzDistribution_Lambda(wi))
        End Function

        ''' <summary>
        ''' Density of the visible normals that TrowbridgeReitzDistribution_Sample_wm draws.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_PDF(ByVal w As Point3D, ByVal wm As Point3D) As Single
            Return TrowbridgeReitzDistribution_D(w, wm)
        End Function

        ''' <summary>
        ''' Visible normal density: G1(w) / |cosθ(w)| × D(wm) × |w·wm|.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_D(ByVal w As Point3D, ByVal wm As Point3D) As Single
            Return TrowbridgeReitzDistribution_G1(w) /
                    Point3D.AbsCosTheta(w) * TrowbridgeReitzDistribution_D(wm) *
                           Math.Abs(w.DOT(wm))
        End Function

        Private Function TrowbridgeReitzDistribution_G1(ByVal w As Point3D) As Single
            Return 1 / (1 + TrowbridgeReitzDistribution_Lambda(w))
        End Function

        ''' <summary>
        ''' Λ for the anisotropic distribution: an infinite tan² (grazing) returns 0, and alpha²
        ''' blends alpha_x and alpha_y by the azimuth of w.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_Lambda(ByVal w As Point3D) As Single
            Dim tan2Theta As Single = Point3D.Tan2Theta(w)
            If Single.IsInfinity(tan2Theta) Then Return 0
            ' Compute _alpha^2_ for direction _w_
            Dim alpha2 As Single = Sqr(Point3D.CosPhi(w) * alpha_x) +
                                   Sqr(Point3D.SinPhi(w) * alpha_y)
            Return CSng((Math.Sqrt(1 + alpha2 * tan2Theta) - 1) / 2)
        End Function

        ''' <summary>
        ''' Anisotropic Trowbridge–Reitz normal density. Example: alpha_x = alpha_y = 0.5 at wm =
        ''' (0, 0, 1) gives tan² = 0, cos⁴ = 1, e = 0 and 1 / (π · 0.25) ≈ 1.27. Near-grazing
        ''' normals with cos⁴ below 1e-16 give 0.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_D(ByVal wm As Point3D) As Single
            Dim tan2Theta As Single = Point3D.Tan2Theta(wm)
            If Single.IsInfinity(tan2Theta) Then Return 0
            Dim cos4Theta As Single = Sqr(Point3D.Cos2Theta(wm))
            If cos4Theta < 1.0E-16! Then Return 0
            Dim e As Single = tan2Theta * (Sqr(Point3D.CosPhi(wm) / alpha_x) +
                                           Sqr(Point3D.SinPhi(wm) / alpha_y))
            Return CSng(1 / (modCommons.Pi * alpha_x * alpha_y * cos4Theta * Sqr(1 + e)))
        End Function

        ''' <summary>
        ''' Computes the direction of a ray that through via refraction
        ''' </summary>
        ''' <param name="objRenderSession">Current rendering status.</param>
        ''' <param name="wi">Incoming ray direction</param>
        ''' <param name="n">The surface normal</param>
        ''' <param name="eta">Outside IOR / Inside IOR on entering, Inside IOR / Outside IOR on exiting</param>
        ''' <param name="wt">The transmitted ray direction</param>
        ''' <param name="reflect">Set to true if the ray undergoes total inner reflection</param>
        Private Function Refract_pbrt4(ByVal objRenderSession As RenderSession _
                                       , ByVal wi As Point3D _
                                       , ByVal n As Point3D _
                                       , ByVal eta As Single _
                                       , ByRef etap As Single _
                                       , ByRef wt As Point3D _
                                       , ByRef reflect As Boolean) As Boolean
            ' Refracts wi about n. If wi lies below n, eta is inverted and n flipped so the
            ' formula works from the incident side. On total internal reflection it returns False,
            ' sets reflect and the mirrored direction, and also decrements the session ray's
            ' IorCount and shrinks arIors to match.
            Dim cosTheta_i As Single = n.DOT(wi)
            If cosTheta_i < 0 Then
                eta = 1.0! / eta
                cosTheta_i = -cosTheta_i
                n = -n
            End If

            Dim sin2Theta_i = Math.Max(0.0!, 1 - Sqr(cosTheta_i))
            Dim sin2Theta_t As Single = sin2Theta_i / Sqr(eta)

            If sin2Theta_t >= 1 Then
                wt = Reflect_pbrt4(wi, n)
                reflect = True
                etap = eta
                objRenderSession.Ray.IorCount -= 1
                ReDim Preserve objRenderSession.Ray.arIors(0 To objRenderSession.Ray.IorCount)
                Return False
            End If
            Dim cos2Theta_t As Single = 1 - sin2Theta_t
            Dim cosTheta_t As Single = SafeSqrt(cos2Theta_t)
            ' Snell refraction. Example: normal incidence with wi = n = (0, 0, 1) and eta = 1.5
            ' gives cosθt = 1 and wt = -(0, 0, 0.667) + (0.667 - 1)(0, 0, 1) = (0, 0, -1),
            ' straight through.
            wt = -wi * (1 / eta) + (cosTheta_i / eta - cosTheta_t) * n
            etap = eta
            Return True
        End Function

        ''' <summary>
        ''' Visible-normal sampling: stretch wo by the alphas into hemisphere form, sample a disk,
        ''' warp it by the visible fraction, lift it to the hemisphere and stretch back. The
        ''' result's Z is kept at no less than 1e-6, so it stays on +Z.
        ''' </summary>
        Private Function TrowbridgeReitzDistribution_Sample_wm(ByVal w As Point3D, ByVal u As PointF2D) As Point3D
            ' Transform $\wo$ to hemispherical configuration for visible half
            Dim wh As Point3D = New Point3D(alpha_x * w.X, alpha_y * w.Y, w.Z).NormalizeFun()
            If wh.Z < 0 Then wh = -wh

            ' Find orthonormal basis for visible normal sampling
            Dim T1 As Point3D = If(wh.Z < 0.99999!, (New Point3D(0, 0, 1) * wh).NormalizeFun(), New Point3D(1, 0, 0))
            Dim T2 As Point3D = wh * T1

            ' Generate uniformly distributed points on the unit disk
            Dim p As PointF2D = PointF2D.SampleUniformDiskPolar(u)

            ' Warp hemispherical projection for visible normal sampling
            Dim hC As Single = Math.Sqrt(1 - Sqr(p.X))
            ' The Y coordinate is warped with weight (1 + wh.Z) / 2 toward hC, the disk's height
            ' at that X, so only the part of the disk visible from wo is sampled.
            p.Y = modNow3D.Lerp((1 + wh.Z) / 2, hC, p.Y)

            ' Reproject to hemisphere and transform normal to ellipsoid configuration
            Dim pz As Single = Math.Sqrt(Math.Max(0.0!, 1 - p.LengthSquared()))
            Dim nh As Point3D = p.X * T1 + p.Y * T2 + pz * wh
            Return New Point3D(alpha_x * nh.X, alpha_y * nh.Y, Math.Max(1.000000E-06!, nh.Z)).NormalizeFun()
        End Function

        ''' <summary>
        ''' Maps glossiness to alpha as 1 - √g with a floor of 1e-7: g = 0.64 gives 0.2, g = 0 gives
        ''' 1, and g = 1 gives the floor. RandomWalk passes the vertex's Glossy value here.
        ''' </summary>
        Public Shared Function TrowbridgeReitzDistribution_RoughnessToAlpha(ByVal roughness As Single) As Single
            Dim alpha As Single = Math.Sqrt(roughness)
            alpha = (1.0! - alpha)

            If alpha <= 0.0000001 Then
                alpha = 1.0E-07
            End If

            Return alpha
        End Function

        ''' <summary>
        ''' Widens narrow lobes: each alpha below 0.3 is doubled and clamped to 0.1–0.3, so 0.02
        ''' becomes 0.1, 0.1 becomes 0.2 and 0.2 becomes 0.3; values of 0.3 or more are unchanged.
        ''' </summary>
        Public Sub TrowbridgeReitzDistribution_Regularize()
            If alpha_x < 0.3F Then alpha_x = Clamp(2 * alpha_x, 0.1F, 0.3F)
            If alpha_y < 0.3F Then alpha_y = Clamp(2 * alpha_y, 0.1F, 0.3F)
        End Sub

        Public Function RenderFromCamera(ByVal camera As BaseCamera, ByVal pRaster As PointF2D) As Point3D
            Dim pCamera1 As Point3D
            Dim pCamera2 As Point3D
            camera.RT_GetPerspectiveRay(pRaster.X, pRaster.Y, pCamera1, pCamera2)
            pCamera1.Normalize()
            Return pCamera1
        End Function

        ''' <summary>
        ''' Positional and directional density of the camera emitting RTRay. Rays whose cosine with
        ''' -Z is at or below the cosine toward raster point (-2, -2), or whose focus point projects
        ''' outside the clip area, get both densities zero. Otherwise pdfPos = 1/lensArea and pdfDir
        ''' = 1/(A cos³θ); A = 4 and cosθ = 1 give 0.25. It reads this vertex's session camera, so
        ''' the vertex must already have a session.
        ''' </summary>
        Public Sub PerspectiveCamera_PDF_We(ByVal v_RTParameters As Scene.RT_Parameters _
                                            , ByVal RTRay As Ray _
                                            , ByRef pdfPos As Single _
                                            , ByRef pdfDir As Single)
            Dim cosTheta As Single = RTRay.D.DOT(New Point3D(0, 0, -1))
            Dim A1 As Single = 0
            Dim myPerspective2Raster As PointF2D
            Dim p0x As Point3D
            Dim p1x As Point3D

            ' Compute tangent plane area at ray near plane
            Dim pCamera2 As Point3D
            Dim pCamera1 As Point3D
            Dim p11 As Point3D = Point3D.Zero

            ' Find intersection point and cosine on tangent plane
            Dim myFilm As PointF2D = New PointF2D(2, 2)
            pCamera1 = New Point3D(-myFilm.X, -myFilm.Y, 0)
            objRenderSession.Camera.RT_GetPerspectiveRay(pCamera1.X, pCamera1.Y, pCamera2, p11)
            pCamera2.Normalize()
            A1 = Math.Abs(pCamera2.Z)
            If cosTheta <= A1 Then
                pdfPos = 0
                pdfDir = 0
                Return
            End If

            Dim mlt As MultiplexedMLT = CType(v_RTParameters.Scene.RenderEngine, MultiplexedMLT)
            Dim pFocus As Point3D = RTRay.O + (RTRay.D * ((If(mlt.DepthOfField, mlt.m_sFocalDistance, 1)) / cosTheta))
            myPerspective2Raster = Get_Perspective2Raster(Me.objRenderSession.Viewport.Camera, pFocus)
            If myPerspective2Raster.X < v_RTParameters.RenderClipArea.Left Or myPerspective2Raster.Y < v_RTParameters.RenderClipArea.Top Or myPerspective2Raster.X > v_RTParameters.RenderClipArea.Right Or myPerspective2Raster.Y > v_RTParameters.RenderClipArea.Down Then
                pdfPos = 0
                pdfDir = 0
                Return
            End If

            Dim lensArea As Single = If(mlt.DepthOfField, CSng(Math.PI * Sqr(mlt.m_sLensRadius)), 1)
            ' Lens positions are uniform over the lens disk, or a unit area without depth of
            ' field.
            pdfPos = 1 / lensArea

            p0x = RenderFromCamera(objRenderSession.Camera, New PointF2D(v_RTParameters.RenderClipArea.Left, v_RTParameters.RenderClipArea.Top))
            p1x = RenderFromCamera(Me.objRenderSession.Camera, New PointF2D(v_RTParameters.RenderClipArea.Right, v_RTParameters.RenderClipArea.Down))
            p0x *= 1 / p0x.Z
            p1x *= 1 / p1x.Z
            Dim A As Single = Math.Abs((p1x.X - p0x.X) * (p1x.Y - p0x.Y))
            pdfDir = 1 / (A * Math.Pow(cosTheta, 3))
        End Sub

        Private Function Get_Perspective2Raster(ByVal camera As BaseCamera, ByVal P As Point3D) As PointF2D
            P *= (1.0! / -P.Z)
            Dim v_VertexP As Point3D = -Matrix4.Transpose_adjoint(camera.ProjectionMatrix).VertexMultiply(P)
            Return New PointF2D((v_VertexP.X + CSng(camera.ScreenSize.X / 2)), (v_VertexP.Y + CSng(camera.ScreenSize.Y / 2)))
        End Function

        ''' <summary>
        ''' Builds the camera vertex for a primary ray at the ray origin with the starting
        ''' throughput. A new session carries camera, scene and viewport so Pdf and
        ''' PerspectiveCamera_PDF_We can read them; pdfFwd keeps its default.
        ''' </summary>
        Public Shared Function CreateCamera(ByVal scene As Scene _
                                            , ByVal camera As BaseCamera _
                                            , ByVal viewport As Viewport _
                                            , ByVal ci As Ray _
                                            , ByVal beta As ColorF) As PathVertex
            Dim myPathVertex As New PathVertex
            myPathVertex.RType = Ray.RayType.Screen
            myPathVertex.newRay = ci
            myPathVertex.P = ci.O
            myPathVertex.N = ci.N
            myPathVertex.Alpha = beta
            myPathVertex.beta = beta
            myPathVertex.objRenderSession = New RenderSession
            myPathVertex.objRenderSession.Camera = camera
            myPathVertex.objRenderSession.Scene = scene
            myPathVertex.objRenderSession.Viewport = viewport
            myPathVertex.objRenderSession.P = myPathVertex.P
            myPathVertex.objRenderSession.Ray = myPathVertex.newRay
            ' Every Create method calls Ray.AddRay with the new vertex's ray type.
            Ray.AddRay(myPathVertex.RType)
            myPathVertex.type = VertexType.Camera
            Return myPathVertex
        End Function

        ''' <summary>
        ''' Builds a light vertex at the emission ray origin with the given throughput and forward
        ''' density. light and lightIndex let Le, PdfLight and PdfLightOrigin find the emitter and
        ''' its entry in the light distribution.
        ''' </summary>
        Public Shared Function CreateLight(ByVal scene As Scene _
                                           , ByVal camera As BaseCamera _
                                           , ByVal viewport As Viewport _
                                           , ByVal ei As Ray _
                                           , ByVal beta As ColorF _
                                           , ByVal pdf As Single _
                                           , ByVal v_light As MonteCarlo.DirectLight _
                                           , ByVal v_lightIndex As Integer _
                                           , ByVal v_previous As Object) As PathVertex
            Dim myPathVertex As New PathVertex
            myPathVertex.RType = ei.Type
            myPathVertex.newRay = ei
            myPathVertex.P = ei.O
            myPathVertex.N = ei.N
            myPathVertex.Alpha = beta
            myPathVertex.beta = beta
            myPathVertex.objRenderSession = New RenderSession
            myPathVertex.objRenderSession.Camera = camera
            myPathVertex.objRenderSession.Scene = scene
            myPathVertex.objRenderSession.Viewport = viewport
            myPathVertex.objRenderSession.P = myPathVertex.P
            myPathVertex.objRenderSession.N = myPathVertex.N
            myPathVertex.objRenderSession.NOld = myPathVertex.N
            myPathVertex.objRenderSession.Ray = myPathVertex.newRay
            myPathVertex.objRenderSession.Instance = v_light.objInstance
            myPathVertex.light = v_light
            myPathVertex.lightIndex = v_lightIndex
            Ray.AddRay(myPathVertex.RType)
            myPathVertex.type = VertexType.Light
            myPathVertex.pdfFwd = pdf
            Return myPathVertex
        End Function

        ''' <summary>
        ''' Builds a surface vertex from a hit. The session passed in is stored by reference and
        ''' then updated, so later changes through either reference show in both.
        ''' </summary>
        Public Shared Function CreateSurface(ByVal scene As Scene _
                                             , ByVal camera As BaseCamera _
                                             , ByVal viewport As Viewport _
                                             , ByVal material As BaseMaterial _
                                             , ByVal Instance As BaseInstance _
                                             , ByRef objRenderSession As RenderSession _
                                             , ByVal si As Ray _
                                             , ByVal beta As ColorF _
                                             , ByVal pdf As Single _
                                             , ByVal prev As PathVertex _
                                             , ByVal mode As TransportMode) As PathVertex
            Dim myPathVertex As New PathVertex
            myPathVertex.RType = si.Type
            myPathVertex.newRay = si
            myPathVertex.P = si.O
            myPathVertex.N = si.N
            myPathVertex.inside = si.Inside
            myPathVertex.Alpha = beta
            myPathVertex.beta = beta
            myPathVertex.objRenderSession = objRenderSession
            myPathVertex.objRenderSession.Camera = camera
            myPathVertex.objRenderSession.Scene = scene
            myPathVertex.objRenderSession.Viewport = viewport
            myPathVertex.objRenderSession.Material = material
            myPathVertex.objRenderSession.Instance = Instance
            myPathVertex.objRenderSession.P = myPathVertex.P
            myPathVertex.objRenderSession.N = myPathVertex.N
            myPathVertex.objRenderSession.NOld = myPathVertex.N
            myPathVertex.objRenderSession.Ray = myPathVertex.newRay
            Ray.AddRay(myPathVertex.RType)
            myPathVertex.type = VertexType.Surface
            myPathVertex.mode = mode
            ' pdf is a solid-angle density sampled at prev; ConvertDensity turns it into an area
            ' density at this vertex.
            myPathVertex.pdfFwd = prev.ConvertDensity(pdf, myPathVertex)
            Return myPathVertex
        End Function

        ''' <summary>
        ''' Area density of sampling next from this vertex after arriving from prev. Light vertices
        ''' use PdfLight, camera vertices use the directional density from PerspectiveCamera_PDF_We,
        ''' and surfaces use the new-material BxDF or the legacy lobe pdf; the result is converted
        ''' to area measure at next.
        ''' </summary>
        Public Function Pdf(ByVal v_RTParameters As Scene.RT_Parameters _
                            , ByVal prev As PathVertex _
                            , ByVal [next] As PathVertex) As Single
            If type = VertexType.Light Then
                Return PdfLight(v_RTParameters, [next])
            End If
            Dim wi As Point3D = [next].P - P
            If wi.LengthSquared() = 0 Then Return 0
            wi.Normalize()
            Dim wo As Point3D
            ' With no previous vertex (a default value without a session), wo stays the zero
            ' vector.
            If Not prev.objRenderSession Is Nothing Then
                wo = prev.P - P
                If wo.LengthSquared() = 0 Then Return 0
                wo.Normalize()
            End If

            Dim pdf_ As Single = 0
            If type = VertexType.Camera Then
                ' The camera sits at the origin, so the ray starts at Point3D.Zero; the literal
                ' 0.0! for pdfPos is passed as a temporary and the value written to it is
                ' discarded.
                PerspectiveCamera_PDF_We(v_RTParameters, New Ray(Point3D.Zero, wi, Ray.RayType.Screen), 0.0!, pdf_)
            ElseIf type = VertexType.Surface Then
                If Not Me.BxDF.IsEmpty Then
                    pdf_ = Me.BxDF.Pdf(-ng, wo, wi, TransportMode.Radiance)
                Else
                    pdf_ = bsdf_pdf(wo, wi, TransportMode.Radiance)
                End If
            End If
            Return ConvertDensity(pdf_, [next])
        End Function

        ''' <summary>
        ''' Pdf of the legacy lobe in the ng frame; the component count is always 1, so this is the
        ''' single lobe's density.
        ''' </summary>
        Friend Function bsdf_pdf(ByVal woWorld As Point3D _
                                 , ByVal wiWorld As Point3D _
                                 , Optional ByVal mode As TransportMode = TransportMode.Radiance) As Single
            Dim bsdfFrame As Frame = Frame.FromZ(Me.ng)
            Dim wo As Point3D = bsdfFrame.ToLocal(woWorld)
            Dim wi As Point3D = bsdfFrame.ToLocal(wiWorld)
            If wo.Z = 0 Then Return 0
            Dim pdf As Single = 0
            Dim nComponents As Integer = 0
            nComponents += 1
            pdf += bxdfs_Pdf(wo, wi, mode)
            Return If(nComponents > 0, pdf / nComponents, 0)
        End Function

        Private Function bxdfs_Pdf(ByVal wo As Point3D _
                                   , ByVal wi As Point3D _
                                   , ByVal mode As TransportMode) As Single
            If RType = Ray.RayType.Diffuse Then
                Return DiffuseBxDF_Pdf_PBRT4(wo, wi, mode)
            ElseIf RType = Ray.RayType.Reflect Then
                Return ConductorBxDF_Pdf_PBRT4(wo, wi, mode)
            ElseIf RType = Ray.RayType.Refraction Then
                Return DielectricBxDF_PDF_PBRT4(wo, wi, mode)
            End If
            ' Ray types with no legacy lobe report a density of 1.
            Return 1
        End Function

        Private Function DiffuseBxDF_Pdf_PBRT4(ByVal wo As Point3D _
                                               , ByVal wi As Point3D _
                                               , ByVal mode As TransportMode) As Single
            If Not Point3D.SameHemisphere(wo, wi) Then Return 0
            Return Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
        End Function

        Private Function ConductorBxDF_Pdf_PBRT4(ByVal wo As Point3D _
                                                 , ByVal wi As Point3D _
                                                 , ByVal mode As TransportMode) As Single
            If Not Point3D.SameHemisphere(wo, wi) Then Return 0
            Dim wh As Point3D = wo + wi
            If wh.LengthSquared() = 0 Then Return 0
            wh = Point3D.FaceForward(wh.NormalizeFun(), New Point3D(0, 0, 1))
            Return TrowbridgeReitzDistribution_PDF(wo, wh) /
                   (4 * Math.Abs(wo.DOT(wh)))
        End Function

        ''' <summary>
        ''' Smooth dielectrics return 0, like DielectricBxDF_f; otherwise the same half vector and
        ''' branch probabilities as DielectricBxDF_Sample_f_pbrt4 are used, so sampling and
        ''' evaluation densities agree.
        ''' </summary>
        Private Function DielectricBxDF_PDF_PBRT4(ByVal wo As Point3D _
                                                  , ByVal wi As Point3D _
                                                  , ByVal mode As TransportMode) As Single
            If eta = 1 Or alpha_x = 0 Or alpha_y = 0 Then Return 0
            Dim cosTheta_i As Single = Point3D.CosTheta(wo)
            Dim cosTheta_t As Single = Point3D.CosTheta(wi)
            Dim reflect As Boolean
            reflect = cosTheta_t * cosTheta_i > 0
            Dim etap = If(reflect, 1.0!, If(cosTheta_i > 0, eta, 1 / eta))
            Dim wh = wi * etap + wo
            If cosTheta_t = 0 Or cosTheta_i = 0 Or wh.LengthSquared() = 0 Then Return 0
            wh = Point3D.FaceForward(wh.NormalizeFun(), New Point3D(0, 0, 1))
            If wh.DOT(wi) * cosTheta_t < 0 Or
               wh.DOT(wo) * cosTheta_i < 0 Then Return 0
            Dim F As Single = FrDielectric(wo.DOT(wh), eta)
            Dim pr As Single = F
            Dim pt As Single = 1 - F
            If pr = 0 And pt = 0 Then Return 0

            If reflect Then
                Return TrowbridgeReitzDistribution_PDF(wo, wh) /
                           (4 * Math.Abs(wo.DOT(wh))) *
                           pr / (pr + pt)
            Else
                Dim denom As Single = Sqr(wi.DOT(wh) + wo.DOT(wh) / etap)
                If (denom = 0) Then Return 0
                Dim dwh_dwi As Single = (Math.Abs(wi.DOT(wh)) / denom)
                Return TrowbridgeReitzDistribution_PDF(wo, wh) *
                       dwh_dwi * pt / (pr + pt)
            End If
        End Function

        ''' <summary>
        ''' Density, in area measure at v, of this emitter sending a path to v. Environment vertices
        ''' use 1/(πR²) with R = 1.25 × WorldRadius, the same disk density
        ''' InfiniteAreaLight_Sample_Le assigns. Area lights take the shape's directional density
        ''' divided by distance², and a cosine at v applies when v is on a surface.
        ''' </summary>
        Public Function PdfLight(ByVal v_RTParameters As Scene.RT_Parameters, ByVal v As PathVertex) As Single
            Dim w As Point3D = v.P - P
            Dim invDist2 As Single = 1 / w.LengthSquared()
            w *= CSng(Math.Sqrt(invDist2))
            Dim pdf As Single

            If IsInfiniteLight Then
                ' Compute planar sampling density for infinite light sources
                Dim mWorldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25!
                pdf = CSng(1 / (modCommons.Pi * mWorldRadius * mWorldRadius))
            Else
                Dim pdfDir As Single
                Dim pdfPos As Single
                Dim lightRay As New Ray(P, w, Ray.RayType.Direct)
                lightRay.N = ng
                light.objInstance.Shape.Pdf_Le(light.objInstance, lightRay, pdfPos, pdfDir)
                pdf = pdfDir * invDist2
            End If

            If v.IsOnSurface Then pdf *= Math.Abs(v.ng.DOT(w))

            Return pdf
        End Function

        ''' <summary>
        ''' Density of having chosen this point as a light-path origin. For area lights it is the
        ''' light's selection probability × the positional density from Pdf_Le; environment vertices
        ''' use InfiniteLightDensity with the direction toward v.
        ''' </summary>
        Public Function PdfLightOrigin(ByVal v_RTParameters As Scene.RT_Parameters _
                                       , ByVal v As PathVertex _
                                       , ByVal lightDistr As Distribution.Distribution1D) As Single
            Dim pdf As Single
            Dim lightPdf = 0.0!

            Dim w = (v.P - P).NormalizeFun()
            If IsInfiniteLight Then
                ' Return infinite light density
                pdf = InfiniteLightDensity(v_RTParameters, lightDistr, w)
            Else
                ' Return area light's position density
                lightPdf = lightDistr.DiscretePDF(lightIndex)

                Dim pdfPos As Single
                Dim pdfDir As Single
                Dim lightRay As New Ray(P, w, Ray.RayType.Direct)
                lightRay.N = ng
                light.objInstance.Shape.Pdf_Le(light.objInstance, lightRay, pdfPos, pdfDir)
                pdf = pdfPos * lightPdf
            End If
            Return pdf
        End Function

        ''' <summary>
        ''' Environment pdf for direction -w times the light's distribution weight, divided by the
        ''' distribution's funcInt × count.
        ''' </summary>
        Friend Function InfiniteLightDensity(ByVal v_RTParameters As Scene.RT_Parameters _
                                             , ByVal lightDistr As Distribution.Distribution1D _
                                             , ByVal w As Point3D) As Single
            Dim pdf = 0.0!
            Dim infinite As Instance.Environment = CType(light.objInstance, Instance.Environment)
            pdf += infinite.InfiniteLight_Pdf_Li(v_RTParameters.Scene, v_RTParameters.ViewPort.Camera, -w) * lightDistr.func(lightIndex)
            Return pdf / (lightDistr.funcInt * lightDistr.count)
        End Function

        ''' <summary>
        ''' Converts a solid-angle density at this vertex into an area density at next: multiply by
        ''' |cos| at next when it is on a surface and divide by distance². Example: pdf 0.5,
        ''' distance 2 and cos 1 give 0.125. Environment vertices keep the solid-angle value.
        ''' </summary>
        Public Function ConvertDensity(ByVal pdf As Single, ByVal [next] As PathVertex) As Single
            If [next].IsInfiniteLight Then Return pdf

            Dim w As Point3D = [next].P - P
            If w.LengthSquared() = 0 Then Return 0
            Dim invDist2 As Single = 1 / w.LengthSquared()
            If [next].IsOnSurface Then pdf *= Math.Abs([next].ng.DOT(w * CSng(Math.Sqrt(invDist2))))
            Return pdf * invDist2
        End Function

        ''' <summary>
        ''' Vertices with a zero geometric normal, such as sampled environment points, count as
        ''' off-surface and skip cosine factors.
        ''' </summary>
        Public ReadOnly Property IsOnSurface() As Boolean
            Get
                Return ng <> Point3D.Zero
            End Get
        End Property

        ''' <summary>
        ''' No vertex is treated as a delta light.
        ''' </summary>
        Public ReadOnly Property IsDeltaLight() As Boolean
            Get
                Return False
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' Visibility between two vertices by a shadow ray: One when nothing is hit within
    ''' ShadowCheckLength, Zero otherwise. The ray starts at p0 if it lies on a surface, at p0
    ''' pointing away from p1 when force_p0 is set, or else at p1 using p1's normal. The scene comes
    ''' from p0's session, so p0 must have one.
    ''' </summary>
    Private Function Integrator_Tr_pbrt4(ByVal p0 As PathVertex _
                                         , ByVal p1 As PathVertex _
                                         , Optional ByVal force_p0 As Boolean = False _
                                         , Optional ByVal two_sides As Boolean = False) As ColorF
        Dim visibilityRay As Ray
        If p0.IsOnSurface Then
            visibilityRay = Ray.GetVisibilityRay(p0.P, p0.N, p1.P)
        ElseIf force_p0 Then
            Dim p0y As Point3D = (p0.P - p1.P).NormalizeFun()
            visibilityRay = Ray.GetVisibilityRay(p0.P, p0y, p1.P)
        Else
            visibilityRay = Ray.GetVisibilityRay(p1.P, p1.N, p0.P)
        End If

        visibilityRay.two_sides = two_sides
        ' A degenerate zero-length direction counts as visible.
        If visibilityRay.D.LengthSquared() = 0 Then Return ColorF.One
        Dim h As IntersectionPoint = p0.objRenderSession.Scene.CheckIntersection(visibilityRay)
        If Not (h.Instance Is Nothing) AndAlso h.Distance <= visibilityRay.ShadowCheckLength Then
            Return ColorF.Zero
        Else
            Return ColorF.One
        End If
    End Function

    ''' <summary>
    ''' Fills path with up to maxDepth camera-subpath vertices and returns how many were made:
    ''' vertex 0 is the camera, and the rest come from RandomWalk in Radiance mode with one fewer
    ''' bounce.
    ''' </summary>
    Private Function GenerateCameraSubpath(ByVal v_RTParameters As Scene.RT_Parameters _
                                           , ByVal lambda As SampledWavelengths _
                                           , ByVal sampler As MetroSampler8c _
                                           , ByVal maxDepth As Integer _
                                           , ByVal pFilm As PointF2D _
                                           , ByRef path() As PathVertex) As Integer
        If maxDepth = 0 Then Return 0
        Dim beta As ColorF = ColorF.One

        Dim v_Viewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BaseCamera = v_Viewport.Camera
        Dim RTRay As Ray = PerspectiveCamera_GenerateRayDifferential(camera, pFilm, sampler.Get2D())
        Dim v_Scene As Scene = v_RTParameters.Scene
        path(0) = PathVertex.CreateCamera(v_Scene, camera, v_Viewport, RTRay, beta)

        Dim pdfPos As Single, pdfDir As Single
        ' Must follow CreateCamera because it reads path(0)'s session camera; its pdfDir is the
        ' starting density that RandomWalk passes to the first surface vertex.
        path(0).PerspectiveCamera_PDF_We(v_RTParameters, RTRay, pdfPos, pdfDir)

        Return RandomWalk(v_RTParameters, RTRay, lambda, sampler, beta, pdfDir, maxDepth - 1, TransportMode.Radiance, path) + 1
    End Function

    ''' <summary>
    ''' Primary ray in camera space from the origin through pFilm; with depth of field Get_DOFSample
    ''' replaces it using the lens sample. The caller draws that sample either way, so toggling
    ''' depth of field does not shift later camera-stream values.
    ''' </summary>
    Private Function PerspectiveCamera_GenerateRayDifferential(ByVal camera As BaseCamera _
                                                               , ByVal pFilm As PointF2D _
                                                               , ByVal pLens As PointF2D) As Ray

        Dim pCamera1 As Point3D
        Dim pCamera2 As Point3D
        camera.RT_GetPerspectiveRay(pFilm.X, pFilm.Y, pCamera1, pCamera2)
        Dim direction As Point3D = pCamera1.NormalizeFun()
        Dim RTRay = New Ray(Point3D.Zero, direction, Ray.RayType.Screen)

        If Me.DepthOfField Then
            RTRay = Get_DOFSample(direction, pLens)
        End If

        Return RTRay
    End Function

    ''' <summary>
    ''' Builds a light subpath: choose an emitter, sample an emission ray, make light vertex 0 with
    ''' Le as its beta, then continue with RandomWalk in Importance mode. Returns the vertex count,
    ''' or 0 when there are no lights or the sample has zero density or radiance.
    ''' </summary>
    Private Function GenerateLightSubpath(ByVal v_RTParameters As Scene.RT_Parameters _
                                          , ByVal lambda As SampledWavelengths _
                                          , ByVal sampler As MetroSampler8c _
                                          , ByVal maxDepth As Integer _
                                          , ByRef time As Single _
                                          , ByVal lightDistr As Distribution.Distribution1D _
                                          , ByRef path() As PathVertex) As Integer
        If maxDepth = 0 Then Return 0

        Dim lightPdf = 1.0!

        If m_DirectLights.Length = 0 Then Return 0
        Dim myGetLightNum As Integer
        ' With a single light no value is drawn and lightPdf stays 1, so how many light-stream
        ' values are used depends on the number of lights.
        If m_DirectLights.Length > 1 Then myGetLightNum = lightDistr.SampleDiscrete(sampler.Get1D(), lightPdf)
        Dim lightNum = myGetLightNum
        Dim newDirectLight As MonteCarlo.DirectLight = m_DirectLights(lightNum)
        Dim bLight As BaseInstance = newDirectLight.objInstance
        Dim lightMaterial As ILightMaterial = newDirectLight.objLightMaterial

        Dim pdfPos As Single
        Dim pdfDir As Single
        Dim RTRay As Ray = Nothing
        Dim nLight As Point3D
        Dim Luce As ColorF
        If newDirectLight.LightType = DirectLightType.Environment Then
            Luce = InfiniteAreaLight_Sample_Le(sampler.Get2D(), sampler.Get2D(), lambda, bLight, v_RTParameters, RTRay, nLight, pdfPos, pdfDir)
        Else
            Luce = DiffuseAreaLight_Sample_Le(sampler.Get2D(), sampler.Get2D(), lambda, bLight, lightMaterial, v_RTParameters, RTRay, nLight, pdfPos, pdfDir)
        End If

        ' A zero positional or directional density would divide by zero in beta below.
        If pdfPos = 0 Or pdfDir = 0 Or Luce = ColorF.Zero Then Return 0
        Dim lightPdfPos As Single = lightPdf * pdfPos

        Dim v_Viewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BaseCamera = v_Viewport.Camera
        Dim v_Scene As Scene = v_RTParameters.Scene
        path(0) = PathVertex.CreateLight(v_Scene, camera, v_Viewport, RTRay, Luce, lightPdfPos, newDirectLight, lightNum, Nothing)
        ' Throughput after leaving the light: Le × |cosθ| / (lightPdf × pdfPos × pdfDir). Example:
        ' Le 10, cos 0.8, lightPdf 0.5, pdfPos 0.25 and pdfDir 0.25 give 8 / 0.03125 = 256.
        Dim beta As ColorF = Luce * Math.Abs(nLight.DOT(RTRay.D)) / (lightPdfPos * pdfDir)

        Dim nVertices As Integer = RandomWalk(v_RTParameters, RTRay, lambda, sampler, beta, pdfDir, maxDepth - 1, TransportMode.Importance, path)

        ' For an environment light, the first hit's pdfFwd is replaced by the disk density times
        ' |cos| there, and vertex 0 gets the environment's origin density.
        If path(0).IsInfiniteLight Then
            ' Set spatial density of _vertex_ for infinite area light
            If nVertices > 0 Then
                path(1).pdfFwd = pdfPos
                If path(1).IsOnSurface Then path(1).pdfFwd *= Math.Abs(RTRay.D.DOT(path(1).ng))
            End If
            path(0).pdfFwd = path(0).InfiniteLightDensity(v_RTParameters, lightDistr, RTRay.D)
        End If
        Return nVertices + 1
    End Function

    ''' <summary>
    ''' Samples an environment emission ray. Its direction comes from the map, remapped as in
    ''' InfiniteAreaLight_Sample_Li and negated so it points into the scene. Its origin lies on a
    ''' disk of radius R = 1.25 × WorldRadius through WorldCenter, perpendicular to the direction
    ''' and pushed back by R. pdfPos = 1/(πR²): WorldRadius 8 gives R = 10 and about 0.00318.
    ''' </summary>
    Private Function InfiniteAreaLight_Sample_Le(ByVal u1 As PointF2D _
                                                 , ByVal u2 As PointF2D _
                                                 , ByVal lambda As SampledWavelengths _
                                                 , ByVal instance As BaseInstance _
                                                 , ByVal v_RTParameters As Scene.RT_Parameters _
                                                 , ByRef myRTRay As Ray _
                                                 , ByRef nLight As Point3D _
                                                 , ByRef pdfPos As Single _
                                                 , ByRef pdfDir As Single) As ColorF

        Dim dist As PointF2D = u1
        Dim Luce As ColorF = CType(instance, Instance.Environment).InfiniteLight_Sample_Le(dist, nLight, pdfDir, lambda)

        nLight = New Point3D(nLight.X, nLight.Z, -nLight.Y)
        nLight = -v_RTParameters.ViewPort.Camera.Get_TransformNormal(nLight)

        Dim worldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25!
        Dim worldCenter As Point3D = v_RTParameters.Scene.WorldCenter
        Dim v1 As Point3D, v2 As Point3D
        Frame.CoordinateSystem(-nLight, v1, v2)
        Dim cd As PointF2D = PointF2D.SampleUniformDiskConcentric(u2)
        Dim pDisk As Point3D = worldCenter + worldRadius * (cd.X * v1 + cd.Y * v2)
        myRTRay = New Ray(pDisk + (worldRadius * -nLight), nLight, Ray.RayType.Environment)
        pdfPos = CSng(1 / (modCommons.Pi * worldRadius * worldRadius))
        Return Luce
    End Function

    Private Function DiffuseAreaLight_Sample_Le(ByVal u1 As PointF2D _
                                                , ByVal u2 As PointF2D _
                                                , ByVal lambda As SampledWavelengths _
                                                , ByVal instance As BaseInstance _
                                                , ByVal material As ILightMaterial _
                                                , ByVal v_RTParameters As Scene.RT_Parameters _
                                                , ByRef myRTRay As Ray _
                                                , ByRef nLight As Point3D _
                                                , ByRef pdfPos As Single _
                                                , ByRef pdfDir As Single) As ColorF

        Dim oShape As Point3D
        Dim nShape As Point3D
        ' The test flag uses a Sample overload that also returns pdfPos; the default samples in
        ' object space, transforms point and normal to world space, and uses the uniform 1/area
        ' density.
        If NewMetro_DiffuseArea_Test_Sample = True Then
            instance.Shape.Sample(u1, instance, nShape, oShape, pdfPos)
        Else
            instance.Shape.Sample(u1, nShape, oShape, instance, New Shape.SampleType)
            oShape = instance.Get_TransformPoint(oShape)
            nShape = instance.Get_TransformNormal(nShape)
            pdfPos = Me.Shape_Pdf(instance)
        End If
        If pdfPos = 0 Then Return ColorF.Zero
        Dim w As Point3D = Point3D.SampleCosineHemisphere(u2)
        ' pdfDir comes from the local Z before w is rotated into the normal's frame, so it is the
        ' cosine to nShape.
        pdfDir = Point3D.CosineHemispherePdf(w.Z)

        nLight = nShape
        Dim u As Point3D, v As Point3D
        Frame.CoordinateSystem(nShape, u, v)
        w = w.X * u + w.Y * v + w.Z * nShape

        myRTRay = Ray.GetRayByNewDirection(oShape, w, Ray.RayType.Direct)
        myRTRay.N = nShape

        'Create objRenderSession
        Dim objRenderSession As New RenderSession(oShape, nShape, nShape, w, 0, v_RTParameters.ViewPort, v_RTParameters.ViewPort.Camera, v_RTParameters.Scene, instance, material, myRTRay, Nothing)

        ' Emission is evaluated with the session's view vector set to w, the sampled outgoing
        ' direction.
        Dim Luce As ColorF = ColorF.FromLightColorFun(material.LightMap.Get_Value(objRenderSession), material.imageColorSpace, material.ScaleColorSpace, lambda)
        Return Luce
    End Function

    ''' <summary>
    ''' Uniform area density: 1 divided by the area of the instance's shape.
    ''' </summary>
    Private Function Shape_Pdf(ByVal instance As BaseInstance) As Single
        Return 1 / instance.Shape.Area(instance)
    End Function

    ''' <summary>
    ''' Extends a subpath from RTRay, writing vertices at path(1), path(2) and so on, and returns
    ''' how many were added. Each bounce intersects the scene, builds a surface vertex with its
    ''' forward density converted to area, links emitters to their light entry, sets microfacet
    ''' parameters, samples the next direction, updates beta and writes the reverse density into the
    ''' previous vertex. It stops at maxDepth, on a miss, on zero throughput or density, or on an
    ''' unsupported material.
    ''' </summary>
    Private Function RandomWalk(ByVal v_RTParameters As Scene.RT_Parameters _
                                , ByVal RTRay As Ray _
                                , ByVal lambda As SampledWavelengths _
                                , ByRef Sampler As MetroSampler8c _
                                , ByVal beta As ColorF _
                                , ByVal pdf As Single _
                                , ByVal maxDepth As Integer _
                                , ByVal mode As TransportMode _
                                , ByRef path() As PathVertex) As Integer

        If maxDepth = 0 Then Return 0
        Dim v_Viewport As Viewport = v_RTParameters.ViewPort
        Dim camera As BaseCamera = v_Viewport.Camera
        Dim v_Scene As Scene = v_RTParameters.Scene
        Dim specularBounce As Boolean = False
        Dim bounces As Integer = 0
        Dim pdf1 As Single = pdf
        Dim pdfRev As Single = 0

        While True
            ' Trace _RTRay_ and find next vertex in the path
            ' Follow still to the light source
            If mode = TransportMode.Importance Then RTRay.two_sides = True
            ' Light subpaths test both sides of surfaces.
            Dim h As IntersectionPoint = v_RTParameters.Scene.CheckIntersection(RTRay)

            'Return if there is no scattering
            If beta = ColorF.Zero Then Exit While
            ' New vertices go one slot after the bounce count because slot 0 holds the camera or
            ' light vertex; the previous vertex is therefore at index bounces.
            Dim p_bounce As Integer = bounces + 1
            Dim p_bounce_minus_1 As Integer = bounces + 1 - 1

            ' A camera path that misses the scene gets a vertex on the first Environment light,
            ' 1.25 × WorldRadius along the ray with its normal facing back, and it counts as a
            ' bounce so s = 0 can read its emission. Light paths, and scenes without an
            ' environment light, simply stop.
            If h.IntersectionCount = 0 Then
                If mode <> TransportMode.Radiance Then Exit While
                Dim infiniteLight As New MonteCarlo.DirectLight
                Dim infiniteLightIndex As Integer = -1
                For destinazionePerLight As Integer = 0 To m_DirectLights.Count - 1
                    If (m_DirectLights(destinazionePerLight).LightType = DirectLightType.Environment) Then
                        infiniteLight = m_DirectLights(destinazionePerLight)
                        infiniteLightIndex = destinazionePerLight
                        Exit For
                    End If
                Next

                If Not infiniteLight.objInstance Is Nothing Then
                    Dim mWorldRadius As Single = v_RTParameters.Scene.WorldRadius * 1.25!
                    Dim pInf As Point3D = RTRay.O + (RTRay.D * mWorldRadius)
                    Dim rayInfinite As New Ray(pInf, -RTRay.D, Ray.RayType.Environment)
                    rayInfinite.N = -RTRay.D
                    Dim PV As PathVertex = PathVertex.CreateLight(v_Scene, camera, v_Viewport, rayInfinite, beta, pdf1, infiniteLight, infiniteLightIndex, If(p_bounce > 0, path(p_bounce - 1), Nothing))
                    path(p_bounce) = PV
                    bounces += 1
                End If
                Exit While
            End If

            'Create objMaterial
            Dim objMaterial As BaseMaterial = Nothing
            If Not h.Instance Is Nothing Then objMaterial = h.Shape.Material(h)

            'Create objRenderSession
            Dim objRenderSession As New RenderSession
            objRenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, h.Instance, h.Instance.Material, RTRay, Sampler)
            objRenderSession.Intersections = h.IntersectionCount
            objRenderSession.Depth = bounces + 1
            objRenderSession.V = RTRay.D
            objRenderSession.V.Normalize()
            objRenderSession.SubIndex = h.SubIndex
            objRenderSession.N = h.N
            objRenderSession.N.Normalize()
            objRenderSession.NOld = objRenderSession.N
            objRenderSession.P = h.P
            objRenderSession.UV = h.UV
            objRenderSession.wo = RTRay.D
            objRenderSession.lambda = lambda
            objRenderSession.sensor = v_RTParameters.ViewPort.Sensor

            ' Placeholder until the material routines set the lobe type.
            Dim type As Ray.RayType = Ray.RayType.Refraction
            Dim objSurface As Surface = TryCast(objMaterial, Surface)
            Dim objNewMaterial As NewMaterial = TryCast(objMaterial, NewMaterial)

            'If both surface and newMaterial are nothing do not do anything
            If objSurface Is Nothing And objNewMaterial Is Nothing Then Exit While

            ' A Light material adds emissive color and light linking below.
            Dim lightMaterial As Material.Light = TryCast(objMaterial, Material.Light)

            'Create BxDF
            Dim objBSDF As BSDF = Nothing
            Dim color As ColorF
            If Not objSurface Is Nothing Then
                ' Legacy surfaces pick one lobe at random here, drawing a sampler value, and
                ' return its type and color.
                ComputeScatteringFunctions(objRenderSession, objSurface, Sampler, RTRay, mode, type, color)
            ElseIf Not objNewMaterial Is Nothing Then
                ComputeScatteringFunctions_NewMaterials(objRenderSession, objNewMaterial, objBSDF, type)
                ' A Mix that resolves to no material ends the path.
                If objNewMaterial Is Nothing Then Exit While
            End If

            If Not lightMaterial Is Nothing Then color = lightMaterial.ColorMap.Get_Value(objRenderSession)

            Dim pRi = New Ray(objRenderSession.P, objRenderSession.V, type)
            pRi.N = objRenderSession.N
            pRi.Inside = RTRay.Inside
            ' pdf1 is the solid-angle density of the direction that led here; CreateSurface
            ' converts it to area density through the previous vertex.
            path(p_bounce) = PathVertex.CreateSurface(v_Scene, camera, v_Viewport, objMaterial, objRenderSession.Instance, objRenderSession, pRi _
                                                      , beta, pdf1, path(p_bounce_minus_1), mode)
            path(p_bounce).Index = p_bounce

            If Not (lightMaterial Is Nothing) Then

                path(p_bounce).Color = color
                path(p_bounce).Opacity = ColorF.One

                path(p_bounce).BxDF = objBSDF

                ' Emissive hits are linked to their DirectLight entry: mesh-group lights by
                ' matching the hit polygon's group, others by instance hash. The link sets light
                ' and lightIndex, which IsLight, Le and PdfLightOrigin read.
                If lightMaterial.LightMap.Intensity > 0 Then
                    For destinazionePerLight As Integer = 0 To (m_DirectLights.Count - 1)
                        If (Not (m_DirectLights(destinazionePerLight).objInstance Is Nothing)) Then

                            ' Mesh-group lights also switch the session's material and instance to
                            ' the light's own, so Le evaluates that light material.
                            If (TypeOf (m_DirectLights(destinazionePerLight).objShape) Is MeshGroup2Mesh) Then
                                Dim objMeshGroup = CType(m_DirectLights(destinazionePerLight).objShape, MeshGroup2Mesh).ParentGroup
                                If objMeshGroup.ParentMeshGroups.ParentMesh.getGroupByPolyIndex(h.SubIndex).GetHashCode = objMeshGroup.GetHashCode Then
                                    objRenderSession.Material = CType(m_DirectLights(destinazionePerLight).objLightMaterial, BaseMaterial)
                                    objRenderSession.Instance = m_DirectLights(destinazionePerLight).objInstance

                                    path(p_bounce).objRenderSession.Material = CType(m_DirectLights(destinazionePerLight).objLightMaterial, BaseMaterial)
                                    path(p_bounce).objRenderSession.Instance = m_DirectLights(destinazionePerLight).objInstance

                                    path(p_bounce).light = m_DirectLights(destinazionePerLight)
                                    path(p_bounce).lightIndex = destinazionePerLight
                                    Exit For
                                End If
                            End If

                            If (m_DirectLights(destinazionePerLight).objInstance.GetHashCode = objRenderSession.Instance.GetHashCode) Then
                                path(p_bounce).light = m_DirectLights(destinazionePerLight)
                                path(p_bounce).lightIndex = destinazionePerLight
                                Exit For
                            End If
                        End If
                    Next
                End If
            ElseIf Not (objSurface Is Nothing) Then

                path(p_bounce).Color = color
                path(p_bounce).Opacity = ColorF.One

                ' Same linking for legacy surfaces whose light map has positive intensity.
                If objSurface.LightMap.Intensity > 0 Then

                    For destinazionePerLight As Integer = 0 To (m_DirectLights.Count - 1)
                        If (Not (m_DirectLights(destinazionePerLight).objInstance Is Nothing)) Then

                            If (TypeOf (m_DirectLights(destinazionePerLight).objShape) Is MeshGroup2Mesh) Then
                                Dim objMeshGroup = CType(m_DirectLights(destinazionePerLight).objShape, MeshGroup2Mesh).ParentGroup
                                If objMeshGroup.ParentMeshGroups.ParentMesh.getGroupByPolyIndex(h.SubIndex).GetHashCode = objMeshGroup.GetHashCode Then
                                    objRenderSession.Material = CType(m_DirectLights(destinazionePerLight).objLightMaterial, BaseMaterial)
                                    objRenderSession.Instance = m_DirectLights(destinazionePerLight).objInstance

                                    path(p_bounce).objRenderSession.Material = CType(m_DirectLights(destinazionePerLight).objLightMaterial, BaseMaterial)
                                    path(p_bounce).objRenderSession.Instance = m_DirectLights(destinazionePerLight).objInstance

                                    path(p_bounce).light = m_DirectLights(destinazionePerLight)
                                    path(p_bounce).lightIndex = destinazionePerLight
                                    Exit For
                                End If
                            End If

                            If (m_DirectLights(destinazionePerLight).objInstance.GetHashCode = objRenderSession.Instance.GetHashCode) Then
                                path(p_bounce).light = m_DirectLights(destinazionePerLight)
                                path(p_bounce).lightIndex = destinazionePerLight
                                Exit For
                            End If
                        End If
                    Next
                ElseIf type = Ray.RayType.Refraction Then
                    ' Refraction vertices store the surface tint as opacity, eta from the IOR map
                    ' kept above 1.0000001, and etaA/etaB as the outside and inside indices.
                    path(p_bounce).Opacity = color

                    Dim _TempIOR As Single = objSurface.IORMap.Get_Value(objRenderSession)
                    If _TempIOR < 1.0000001 Then _TempIOR = 1.0000001!
                    path(p_bounce).eta = _TempIOR

                    path(p_bounce).etaA = 1.01!
                    path(p_bounce).etaB = _TempIOR
                    path(p_bounce).Glossy = objSurface.BTDF.GlossyMap.Get_Value(objRenderSession)

                    ' When the previous vertex also refracted through a different instance, its
                    ' eta replaces the default outside index.
                    path(p_bounce).prev_eta = 1.01!
                    If p_bounce > 0 Then
                        If path(p_bounce_minus_1).RType = Ray.RayType.Refraction Then
                            If path(p_bounce).objRenderSession.Instance.GetHashCode <> path(p_bounce_minus_1).objRenderSession.Instance.GetHashCode Then
                                path(p_bounce).prev_eta = path(p_bounce_minus_1).eta
                                path(p_bounce).etaA = path(p_bounce_minus_1).eta
                            End If
                        End If
                    End If

                ElseIf type = Ray.RayType.Reflect Then
                    ' Reflect vertices get fixed eta and k values that FrComplex uses.
                    path(p_bounce).eta = 0.177!
                    path(p_bounce).k = 3.638!
                    path(p_bounce).Glossy = objSurface.BRDFS.GlossyMap.Get_Value(objRenderSession)
                End If

                If type = Ray.RayType.Reflect Or type = Ray.RayType.Refraction Then
                    ' Isotropic roughness from Glossy; regularization applies only when
                    ' specularBounce is already True from an earlier bounce.
                    path(p_bounce).alpha_x = PathVertex.TrowbridgeReitzDistribution_RoughnessToAlpha(path(p_bounce).Glossy)
                    path(p_bounce).alpha_y = path(p_bounce).alpha_x
                    If RegularizeBSDF And specularBounce Then path(p_bounce).TrowbridgeReitzDistribution_Regularize()
                End If
            ElseIf Not (objNewMaterial Is Nothing) Then

                ' New materials carry their own BxDF, glossiness and opacity, with the same
                ' regularization rule.
                path(p_bounce).BxDF = objBSDF
                path(p_bounce).Glossy = path(p_bounce).BxDF.GetGlossy()
                path(p_bounce).Opacity = path(p_bounce).BxDF.GetOpacity()

                If RegularizeBSDF And specularBounce Then path(p_bounce).BxDF.Regularize()

            End If

            bounces += 1

            ' Stopping here leaves the last vertex without a sampled continuation, so this call
            ' computes no outgoing densities for it.
            If bounces >= maxDepth Then Exit While

            'Sample BSDF to get new path direction
            Dim wo As Point3D = objRenderSession.wo

            ' The next ray is built from this clone, taken before the sampling call, which
            ' receives the live session.
            Dim oldObjRenderSession As RenderSession = objRenderSession.Clone
            Dim N As Point3D = objRenderSession.N

            Dim f As ColorF
            Dim wi As Point3D
            Dim pdf_ As Single
            Dim sampledType As BxDFFlags
            Dim specular_ As Boolean
            If Not objSurface Is Nothing Then
                f = path(p_bounce).BxDF_Sample_f_pbrt4(objRenderSession, wo, Sampler.Get1D, Sampler.Get2D, mode, wi, pdf_, type)
                ' Sampled directions are negated before use as the next ray direction, because wo
                ' is the incoming ray direction rather than one pointing away from the surface.
                wi = -wi
            ElseIf Not objNewMaterial Is Nothing Then
                f = path(p_bounce).BxDF.Sample_f(path(p_bounce).ng, wo, Sampler.Get1D, Sampler.Get2D, mode, wi, pdf_, sampledType, specular_, BxDFReflTransFlags.All)
                wi = -wi
            End If

            ' A zero BSDF value or density ends the walk.
            If f = ColorF.Zero Or pdf_ = 0 Then Exit While

            If Not (objNewMaterial Is Nothing) Then
                ' For a specular sample from a new material, pdf1 is computed again with BxDF.Pdf
                ' instead of taken from sampling.
                pdf1 = If(specular_, path(p_bounce).BxDF.Pdf(path(p_bounce).ng, wo, -wi, mode), pdf_)
            Else
                pdf1 = pdf_
            End If

            ' Track whether a non-specular bounce occurred
            If Not (objNewMaterial Is Nothing) Then
                ' specularBounce becomes True after the first non-specular bounce and then stays
                ' True; it controls the regularization above.
                specularBounce = specularBounce Or Not BSDF.IsSpecular(sampledType)
            Else
                specularBounce = specularBounce Or Not (type = Ray.RayType.Reflect Or type = Ray.RayType.Refraction)
            End If

            ' Throughput update f × |cos| / pdf; f 0.3, cos 0.5 and pdf 0.15 leave beta unchanged.
            beta *= f * Math.Abs(wi.DOT(N)) / pdf_
            RTRay = Ray.GetRayByNewDirection(oldObjRenderSession, wi, type)

            ' Reverse density: the chance of sampling the incoming direction given the new one,
            ' with the transport mode swapped for new materials.
            If Not path(p_bounce).BxDF.IsEmpty Then
                pdfRev = path(p_bounce).BxDF.Pdf(path(p_bounce).ng, -wi, wo, If(mode = TransportMode.Radiance, TransportMode.Importance, TransportMode.Radiance))
            Else
                pdfRev = path(p_bounce).bsdf_pdf(-wi, wo, TransportMode.Radiance)
            End If

            ' Specular samples mark the vertex delta and zero both densities; MisWeight's remap0
            ' and delta tests then skip them.
            If BSDF.IsSpecular(sampledType) Then
                path(p_bounce).delta = True
                pdfRev = 0
                pdf1 = 0
            End If

            ' The reverse density belongs to the previous vertex and is converted to area measure
            ' there.
            path(p_bounce_minus_1).pdfRev = path(p_bounce).ConvertDensity(pdfRev, path(p_bounce_minus_1))
        End While

        Return bounces
    End Function

#Region "BxDF"

    ''' <summary>
    ''' Prepares a new-material hit: resolves a Mix to one material, bends the normal by its bump
    ''' map, builds the BSDF, and sets the ray's Inside flag for partly transparent BSDFs. type
    ''' receives the BSDF's type, and objNewMaterial, being ByRef, becomes Nothing when a Mix
    ''' chooses none.
    ''' </summary>
    Private Sub ComputeScatteringFunctions_NewMaterials(ByRef objRenderSession As RenderSession _
                                                        , ByRef objNewMaterial As NewMaterial _
                                                        , ByRef BxDF As BSDF _
                                                        , ByRef type As Ray.RayType)
        If TypeOf objNewMaterial Is Mix Then
            objNewMaterial = CType(objNewMaterial, Mix).ChooseMaterial(objRenderSession)
            If objNewMaterial Is Nothing Then Exit Sub
        End If

        If objNewMaterial.BumpMap.Intensity > 0 Then
            Dim objBump As Bump = objNewMaterial.BumpMap
            If Not objBump.InConnectionLinked Is Nothing Then
                Dim bump As Point3D = objBump.Get_Value(objRenderSession)
                objRenderSession.N += bump
                objRenderSession.N.Normalize()
            End If
            objBump = Nothing
        End If

        BxDF = New BSDF(objNewMaterial.GetBxDF(objRenderSession))

        Dim inThick As Boolean = False

        ' Opacity averaging more than 0.001 away from 1 counts as transparent. Front-facing hits
        ' (N·V > 0) are outside; otherwise Inside is the negation of Pair applied to the
        ' intersection count.
        If Math.Abs(BxDF.GetOpacity().Average - 1) > 0.001 Then

            If objRenderSession.N.DOT(objRenderSession.V) > 0 Then
                inThick = False
            Else
                inThick = Not Pair(objRenderSession.Intersections)
            End If
            objRenderSession.Ray.Inside = inThick

        End If

        type = BxDF.type

    End Sub

    ''' <summary>
    ''' Legacy counterpart: bump, transparency flag, then one lobe picked at random by
    ''' GetBRDFsCoefficients, with its color scaled by the returned weight. Refraction color is One
    ''' minus the transmission color T.
    ''' </summary>
    Private Sub ComputeScatteringFunctions(ByRef objRenderSession As RenderSession _
                                           , ByVal objMatSurface As Surface _
                                           , ByRef Sampler As MetroSampler8c _
                                           , ByVal RTRay As Ray _
                                           , ByVal mode As TransportMode _
                                           , ByRef type As Ray.RayType _
                                           , ByRef r_color As ColorF)

        If objMatSurface.BumpMap.Intensity > 0 Then
            Dim objBump As Bump = objMatSurface.BumpMap
            If Not objBump.InConnectionLinked Is Nothing Then
                Dim bump As Point3D = objBump.Get_Value(objRenderSession)
                objRenderSession.N += bump
                objRenderSession.N.Normalize()
            End If
            objBump = Nothing
        End If

        Dim inThick As Boolean = False

        ' Opacity intensity below 1 triggers the same front-face and intersection-parity test as
        ' for new materials.
        If objMatSurface.OpacityMap.Intensity < 1 Then

            If objRenderSession.N.DOT(objRenderSession.V) > 0 Then
                inThick = False
            Else
                inThick = Not Pair(objRenderSession.Intersections)
            End If
            objRenderSession.Ray.Inside = inThick

        End If

        Dim D As Single
        Dim S As Single
        Dim T As ColorF = ColorF.Null
        Dim CoeffT As Single
        Dim bD As Boolean
        Dim bS As Boolean
        Dim bT As Boolean
        Dim nSpecularComponents As Integer = 0
        GetBRDFsCoefficients(objMatSurface, objRenderSession, D, S, T, CoeffT, bD, bS, bT, nSpecularComponents, Sampler)

        If bD Then
            type = Ray.RayType.Diffuse
            r_color = (objMatSurface.ColorMap.Get_Value(objRenderSession))
            r_color = r_color * D
        ElseIf bS Then
            type = Ray.RayType.Reflect
            r_color = (objMatSurface.SpecularColorMap.Get_Value(objRenderSession))
            r_color = r_color * S
        ElseIf bT Then
            type = Ray.RayType.Refraction
            r_color = (ColorF.One - T)
        Else
            ' When no lobe is flagged, diffuse is used with the diffuse weight.
            type = Ray.RayType.Diffuse
            r_color = (objMatSurface.ColorMap.Get_Value(objRenderSession))
            r_color = r_color * D
        End If
    End Sub

    ''' <summary>
    ''' Picks one lobe for a legacy surface from one sampler value. Weights come from
    ''' UseEnergyPreserving; if diffuse + specular + OrenNayarDiffuseWeight exceeds 1 they are
    ''' scaled to sum to 1, and OrenNayarDiffuseWeight then serves as the transmission probability.
    ''' The regular branches set the chosen weight to 1, since the choice probability already equals
    ''' that weight; the fallback keeps the raw weight.
    ''' </summary>
    Public Overloads Sub GetBRDFsCoefficients(ByVal objMatSurface As Surface _
                                            , ByVal r_RenderSession As RenderSession _
                                            , ByRef D As Single _
                                            , ByRef S As Single _
                                            , ByRef T As ColorF _
                                            , ByRef CoeffT As Single _
                                            , ByRef bD As Boolean _
                                            , ByRef bS As Boolean _
                                            , ByRef bT As Boolean _
                                            , ByRef nSpecularComponents As Integer _
                                            , ByRef Sampler As MetroSampler8c)
        Dim Aatrous As Single
        Dim LambertianDiffuseWeight As Single
        Dim OrenNayarDiffuseWeight As Single
        Dim RogerBlinnSpecularWeight As Single
        Dim WardSpecularWeight As Single
        Dim FakeSubSurfaceScatteringWeight As ColorF
        objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, Aatrous, LambertianDiffuseWeight, OrenNayarDiffuseWeight, RogerBlinnSpecularWeight, WardSpecularWeight, FakeSubSurfaceScatteringWeight)
        ' Example: D 0.6, S 0.6 and Oren 0.3 sum to 1.5 and are scaled to 0.4, 0.4 and 0.2.
        Dim sum As Single = D + S + OrenNayarDiffuseWeight
        If sum > 1 Then
            sum = 1 / sum
            D = D * sum
            S = S * sum
            OrenNayarDiffuseWeight *= sum
        End If
        Dim probS As Single = 0
        Dim probT As Single = OrenNayarDiffuseWeight
        ' Each positive specular or transmission weight adds one to nSpecularComponents, which the
        ' caller passes in as 0.
        If S > 0 Then nSpecularComponents += 1
        If (probT > 0) Then nSpecularComponents += 1
        ' Example: with D 0.4, S 0.4 and probT 0.2, pc 0.3 picks diffuse, 0.7 specular and 0.9
        ' transmission.
        Dim pc As Single = Sampler.Get1D()

        If (pc < D) Then
            bD = True
            bS = False
            bT = False
            S = 0
            probS = D

            CoeffT = 0
            D = 1
        ElseIf (pc < D + S) Then
            bD = False
            bS = True
            bT = False
            D = 0
            probS = S

            CoeffT = 0
            S = 1
        ElseIf (pc < D + S + probT) Then
            bD = False
            bS = False
            bT = True
            D = 0
            S = 0
            probS = probT
            probT = 1
            CoeffT = probT
        Else
            ' Reached when pc exceeds the sum of the weights; the largest weight wins, with ties
            ' going to diffuse and then specular. Example: D 0.3, S 0.2, probT 0.1 and pc 0.75
            ' pick diffuse with D kept at 0.3.
            Dim a(2) As Single
            a(0) = D
            a(1) = S
            a(2) = probT
            Dim maxcol As Integer = 0
            If a(1) > a(maxcol) Then maxcol = 1
            If a(2) > a(maxcol) Then maxcol = 2
            If maxcol = 0 Then
                bD = True
                bS = False
                bT = False
                S = 0
                probS = D

                CoeffT = 0
                D = probS
            ElseIf maxcol = 1 Then
                bD = False
                bS = True
                bT = False
                D = 0
                probS = S

                CoeffT = 0
                S = probS
            ElseIf maxcol = 2 Then
                bD = False
                bS = False
                bT = True
                D = 0
                S = 0
                probS = probT
                probT = probT
                CoeffT = probT
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Bootstrap path count for a reference image size; Render scales it by the pixel count.
    ''' </summary>
    <Browsable(False)> Public Property nBootstrap() As Integer = 100000

    ''' <summary>
    ''' Both values are passed to every MetroSampler8c and shape its mutations.
    ''' </summary>
    Private sigma As Single = 0.01!
    Private largeStepProbability As Single = 0.3!

    ''' <summary>
    ''' Runs in two phases on the viewport's multichannel buffer. In the bootstrap phase, for each
    ''' seed i and depth d, L is evaluated with a sampler seeded i × (MaxDepth + 1) + d and the
    ''' luminance is stored. In the chain phase, each chain picks a bootstrap index in proportion to
    ''' those luminances, rebuilds that sampler and runs its share of MutationsPerPixel × nPixels
    ''' mutations. Both phases use Parallel.ForEach with NumThreads threads and stop when a progress
    ''' callback sets v_Stop.
    ''' </summary>
    Public Sub Render(ByVal v_RTParameters As Scene.RT_Parameters)
        Dim v_Viewport As Viewport = v_RTParameters.ViewPort

        Dim nPixels As Integer = m_RTClipArea.Width * m_RTClipArea.Height
        Dim nBootstrapPaths As Integer = Me.nBootstrap
        ' Example: a 1024 × 900 clip area is four times 512 × 450, so with nBootstrap 100000 it
        ' traces 400000 bootstrap seeds; demo mode uses nBootstrap unscaled.
        If Not NewMetro_BootstrapDemo Then
            nBootstrapPaths = CInt(nPixels / (512 * 450) * Me.nBootstrap)
        End If
        ' One weight per seed per depth; with MaxDepth 10 each seed fills 11 slots.
        Dim bootstrapSamples As Integer = nBootstrapPaths * (MaxDepth + 1)

        Dim bootstrapWeights(0) As Single

        ' Demo mode keeps the one-element array because it splats results instead of storing them.
        If Not NewMetro_BootstrapDemo Then
            ReDim bootstrapWeights(bootstrapSamples - 1)
            v_RTParameters.Scene.PrecalcRaytracing(0, "Bootstrap", -1, False)
        End If

        ' One buffer shared by all threads; both phases call AddValue on it concurrently.
        Dim multichan As Drawing.Multichannel = v_Viewport.Multichannel
        Dim rngIndices() As Integer = Nothing
        ReDim rngIndices(nBootstrapPaths - 1)
        For i As Integer = 0 To nBootstrapPaths - 1
            rngIndices(i) = i
        Next

        ' In case render is aborted
        Dim _TokenSource2 As New Threading.CancellationTokenSource

        ' Cancelling this token stops the loop from starting further seeds.
        Dim parallel2 As New Threading.Tasks.ParallelOptions
        parallel2.CancellationToken = _TokenSource2.Token
        parallel2.MaxDegreeOfParallelism = v_RTParameters.ServerProperties.NumThreads

        Dim counter As Long = 0

        Try
            Threading.Tasks.Parallel.ForEach(rngIndices, parallel2, Sub(ByVal i As Integer)
                                                                     For depth As Integer = 0 To (MaxDepth)
                                                                         ' This index both seeds the sampler and addresses
                                                                         ' bootstrapWeights, so the chain phase can rebuild
                                                                         ' the same sampler from a sampled index. Example:
                                                                         ' MaxDepth 10, seed 5 and depth 2 give 57.
                                                                         Dim rngIndex As Integer = (i * (MaxDepth + 1)) + depth
                                                                         Dim sampler As New MetroSampler8c(m_Quality.MutationsPerPixel, rngIndex, Me.sigma, Me.largeStepProbability, nSampleStreams)
                                                                         Dim pRaster As PointF2D
                                                                         Dim lambda As SampledWavelengths = Nothing
                                                                         Dim channel As Ray.RayType = Ray.RayType.Dummy
                                                                         Dim opacity As ColorF = ColorF.Zero
                                                                         Dim L As ColorF = Me.L(v_RTParameters, m_lightDistribution, sampler, depth, pRaster, channel, opacity, lambda)

                                                                         If Me.NewMetro_BootstrapDemo Then
                                                                             Dim myRTColor As New RTColor(L, ColorF.Zero, ColorF.Zero, ColorF.Zero, ColorF.One, 1, 0, Ray.RayType.Diffuse)
                                                                             multichan.AddValue(pRaster.X, pRaster.Y, myRTColor, Me.m_arFilter, 1.0!, 1.0!)
                                                                         Else
                                                                             ' Each slot is written by exactly one (i, depth)
                                                                             ' pair, so no two threads write the same element.
                                                                             bootstrapWeights(rngIndex) = L.Luminance()
                                                                         End If
                                                                     Next
                                                                     Threading.Interlocked.Increment(counter)
                                                                     ' Progress and cancellation are checked when the
                                                                     ' seed index is a multiple of 1000; the shared
                                                                     ' counter, not i, gives the fraction done.
                                                                     If i Mod 1000 = 0 Then
                                                                         If Me.NewMetro_BootstrapDemo Then multichan.RefreshAllValues(1.0!, 1, True)
                                                                         Dim v_Stop As Boolean = False
                                                                         If Me.NewMetro_BootstrapDemo Then
                                                                             Me.RiseOnRendering(v_RTParameters, ((counter + 1) / nBootstrapPaths) * 100, v_Stop)
                                                                         Else
                                                                             v_RTParameters.Scene.PrecalcRaytracing(((counter + 1) / nBootstrapPaths) * 100, "Bootstrap", -1, v_Stop)
                                                                         End If

                                                                         ' Cancelling the token makes Parallel.ForEach throw
                                                                         ' OperationCanceledException, which is handled
                                                                         ' below.
                                                                         If v_Stop Then
                                                                             _TokenSource2.Cancel()
                                                                         End If
                                                                     End If

                                                                     If Me.NewMetro_BootstrapDemo Then
                                                                         If i Mod 10000 = 0 Then
                                                                             v_RTParameters.ViewPort.Multichannel.ReDraw()
                                                                         End If
                                                                     End If

                                                                 End Sub)
        Catch ex As OperationCanceledException
            ' An aborted bootstrap resets the progress display and returns without running chains;
            ' in demo mode execution goes on to the final refresh.
            If Not Me.NewMetro_BootstrapDemo Then
                v_RTParameters.Scene.PrecalcRaytracing(1, "", -1, False)
                Exit Sub
            End If
        End Try

        If Me.NewMetro_BootstrapDemo Then
            ' Aggiorna la multichannel
            multichan.RefreshAllValues(1.0!, 1, True)

            'Aggiorna il device context di destinazione.
            Me.RiseOnRendering(v_RTParameters, 100, False)

            Exit Sub
        End If

        ' Closes the bootstrap progress display before the chains start.
        v_RTParameters.Scene.PrecalcRaytracing(1, "", -1, False)

        ' Compute CDF like probability distribution over samples
        Dim bootstrapDistribution As New Distribution.Distribution1D(bootstrapWeights, bootstrapSamples)
        ' b is the bootstrap distribution's funcInt times the number of depths; through mapScale
        ' it restores the brightness that the luminance-normalized splats leave out.
        Dim b As Single = bootstrapDistribution.funcInt * (MaxDepth + 1)

        ' Kept as Long because the total can exceed the Integer range: 10000 mutations per pixel
        ' on 1920 × 1080 is 20,736,000,000.
        Dim nTotalMutations As Long = CLng(m_Quality.MutationsPerPixel) * nPixels
        Dim nMutationsPlanned As Long = 0

        ' In case render is aborted
        Dim _TokenSource As New Threading.CancellationTokenSource

        Dim parallel As New Threading.Tasks.ParallelOptions
        parallel.CancellationToken = _TokenSource.Token
        parallel.MaxDegreeOfParallelism = v_RTParameters.ServerProperties.NumThreads

        counter = 0
        Dim counter2 As Long = 0
        Dim simultaneousChains() As Integer = New Integer(0 To m_Quality.NumChains - 1) {}
        For i As Integer = 0 To m_Quality.NumChains - 1
            simultaneousChains(i) = i
            ' Chain i gets the mutations between i×T/N and (i+1)×T/N. Example: T = 1,000,000 and N
            ' = 3 give CLng(333333.33) = 333333 per chain, so nMutationsPlanned is 999999; summing
            ' the rounded shares keeps progress in line with the work done.
            nMutationsPlanned += CLng(Math.Min(CDbl((i + 1) * nTotalMutations) / m_Quality.NumChains _
                                      , CDbl(nTotalMutations)) _
                                      - CDbl(i * nTotalMutations) / m_Quality.NumChains)
        Next

        ' Refreshes start every 100000 mutations, and the gap grows with the count already done.
        ' Example: with 9,900,000 planned mutations refreshGrowth is 1, so after a refresh at
        ' 100000 the next comes at 100000 + 100000 + 100000 = 300000.
        Dim refreshFrequency As Integer = 100000
        Dim current As Integer = 10000000 - refreshFrequency
        Dim refreshGrowth As Single = CSng(current / nMutationsPlanned)
        Dim nextRefresh As Single = refreshFrequency
        Dim progress As Double
        Dim mapScale As Single
        Try
            Threading.Tasks.Parallel.ForEach(simultaneousChains, parallel, Sub(ByVal i As Integer)
                                                                            Dim NumCurrentmutations As Long = CLng(Math.Min(CDbl((i + 1) * nTotalMutations) / m_Quality.NumChains _
                                                                                                                  , CDbl(nTotalMutations)) _
                                                                                                                  - CDbl(i * nTotalMutations) / m_Quality.NumChains)
                                                                            ' Each chain has its own Random seeded with its
                                                                            ' index, which drives both its starting state and
                                                                            ' its accept/reject decisions.
                                                                            Dim mm As Random = New Random(i)
                                                                            Dim bootstrapPdf As Single = 0
                                                                            ' The starting state is chosen with probability in
                                                                            ' proportion to bootstrap luminance, and depth is
                                                                            ' recovered from the index. Example: MaxDepth 10 and
                                                                            ' index 57 give depth 2 and the same sampler seed
                                                                            ' that produced that bootstrap value.
                                                                            Dim bootstrapIndex As Integer = bootstrapDistribution.SampleDiscrete(CSng(mm.NextDouble()), bootstrapPdf)
                                                                            Dim depth As Integer = bootstrapIndex Mod (MaxDepth + 1)
                                                                            ' Initialize local variables for selected state
                                                                            Dim sampler As New MetroSampler8c(m_Quality.MutationsPerPixel, bootstrapIndex, Me.sigma, Me.largeStepProbability, nSampleStreams)
                                                                            Dim currentP As PointF2D
                                                                            Dim currentChannel As Ray.RayType = Nothing
                                                                            Dim currentOpacity As ColorF = Nothing
                                                                            Dim currentLambda As SampledWavelengths = Nothing
                                                                            ' The starting state is evaluated before any
                                                                            ' mutation so the first acceptance test has a
                                                                            ' current value.
                                                                            Dim currentL As ColorF = Me.L(v_RTParameters, m_lightDistribution, sampler, depth, currentP, currentChannel, currentOpacity, currentLambda)

                                                                            ' Run _Nmutations_ of the Markov chain.
                                                                            For i1 As Long = 0 To NumCurrentmutations - 1
                                                                                ' StartIteration begins a proposal; Accept or Reject
                                                                                ' below must follow each one so the sampler keeps or
                                                                                ' restores its state.
                                                                                sampler.StartIteration()
                                                                                Dim proposedP As PointF2D
                                                                                Dim proposedChannel As Ray.RayType
                                                                                Dim proposedOpacity As ColorF
                                                                                Dim proposedLambda As SampledWavelengths = Nothing
                                                                                ' Proposals reuse the chain's depth, so a chain
                                                                                ' never changes depth.
                                                                                Dim proposedL As ColorF = Me.L(v_RTParameters, m_lightDistribution, sampler, depth, proposedP, proposedChannel, proposedOpacity, proposedLambda)

                                                                                ' Compute acceptance probability for proposed sample
                                                                                Dim alpha As Single = Math.Min(1.0!, If(currentL.Luminance() > 1.0E-09!, proposedL.Luminance() / currentL.Luminance(), If(proposedL.Luminance() > 1.0E-09!, 1, 0)))

                                                                                ' Splat both current and proposed samples to _film_
                                                                                If alpha > 0 And proposedL.Luminance() > 1.0E-09! Then
                                                                                    ' Acceptance alpha = min(1, proposed/current
                                                                                    ' luminance), or 1 for any nonzero proposal when the
                                                                                    ' current value is near zero. Both states are
                                                                                    ' splatted with weights alpha and 1 - alpha divided
                                                                                    ' by their own luminance, so each splat has
                                                                                    ' luminance alpha or 1 - alpha. Example: current 0.4
                                                                                    ' and proposed 0.1 give alpha 0.25, so the proposal
                                                                                    ' splats 0.25 and the current state 0.75.
                                                                                    Dim splatColor As New RTColor(proposedL * alpha / proposedL.Luminance(), proposedOpacity, 1.0!, 0.0!, proposedChannel)
                                                                                    multichan.AddValue(proposedP.X, proposedP.Y, splatColor, Me.m_arFilter, 1.0!, 1.0!)
                                                                                End If
                                                                                If currentL.Luminance() > 1.0E-09! Then
                                                                                    Dim splatColor As New RTColor(currentL * (1 - alpha) / currentL.Luminance(), currentOpacity, 1.0!, 0.0!, currentChannel)
                                                                                    multichan.AddValue(currentP.X, currentP.Y, splatColor, Me.m_arFilter, 1.0!, 1.0!)
                                                                                End If

                                                                                ' Randomly reject or accept the mutated sample and decrement
                                                                                ' mutations remaining in current Markov chain
                                                                                If (mm.NextDouble() < alpha) Then
                                                                                    ' Channel, opacity and wavelengths move together
                                                                                    ' with the accepted position, so later splats are
                                                                                    ' tagged to the right pass.
                                                                                    currentP = proposedP
                                                                                    currentL = proposedL
                                                                                    currentChannel = proposedChannel
                                                                                    currentOpacity = proposedOpacity
                                                                                    currentLambda = proposedLambda
                                                                                    sampler.Accept()
                                                                                Else
                                                                                    sampler.Reject()
                                                                                End If

                                                                                ' counter is shared by all chains; progress is
                                                                                ' reported about once per 10000 mutations, when
                                                                                ' counter/10000 reaches counter2.
                                                                                Threading.Interlocked.Increment(counter)
                                                                                If CInt(Math.Floor(counter / 10000.0)) = counter2 Then
                                                                                    Threading.Interlocked.Increment(counter2)

                                                                                    progress = (counter + 1) / nMutationsPlanned

                                                                                    Dim v_Stop As Boolean = False
                                                                                    Me.RiseOnRendering(v_RTParameters, CSng(progress * 100), v_Stop)
                                                                                    If v_Stop Then
                                                                                        _TokenSource.Cancel()
                                                                                        ' Exit For ends only this chain; the cancelled token
                                                                                        ' keeps the remaining chains from starting.
                                                                                        Exit For
                                                                                    End If
                                                                                    ' The next refresh point moves forward by the base
                                                                                    ' gap plus counter × refreshGrowth, so refreshes get
                                                                                    ' further apart as the render proceeds.
                                                                                    If counter >= nextRefresh Then
                                                                                        nextRefresh = counter + refreshFrequency + counter * refreshGrowth

                                                                                        progress = (counter + 1) / nMutationsPlanned
                                                                                        ' Partial images are scaled by b /
                                                                                        ' (MutationsPerPixel × progress). Example: b 2, 1000
                                                                                        ' mutations per pixel and progress 0.5 give 0.004.
                                                                                        mapScale = CSng(b / (m_Quality.MutationsPerPixel * progress))
                                                                                        multichan.RefreshAllValues(mapScale, m_Quality.MutationsPerPixel, True)
                                                                                        v_RTParameters.ViewPort.Multichannel.ReDraw()
                                                                                    End If
                                                                                End If
                                                                            Next
                                                                            ' Counts one per finished chain; SamplePerPixel
                                                                            ' reports this value.
                                                                            Me.Status.IncSamplePerPixel()
                                                                        End Sub)
        Catch ex As OperationCanceledException

        End Try

        ' The final scale uses the count actually reached, so an aborted render is brightened in
        ' proportion to the work done.
        progress = (counter + 1) / nMutationsPlanned
        mapScale = CSng(b / (m_Quality.MutationsPerPixel * progress))
        ' Aggiorna la multichannel
        multichan.RefreshAllValues(mapScale _
                                   , m_Quality.MutationsPerPixel, True)

        'Aggiorna il device context di destinazione.
        Me.RiseOnRendering(v_RTParameters, 100, False)
    End Sub

    ''' <summary>
    ''' Setting the filter rebuilds the lookup table at once, so m_arFilter must already hold 10001
    ''' entries.
    ''' </summary>
    <Browsable(False)> Public Property Filter() As Filters
        Get
            Return Me.m_Filter
        End Get
        Set(ByVal Value As Filters)
            Me.m_Filter = Value
            Me.PrecalcFilter()
        End Set
    End Property
    Protected m_Filter As Filters

    ''' <summary>
    ''' Filter weights at x = i/10000 for i = 0 to 10000, passed to every AddValue splat.
    ''' </summary>
    Public m_arFilter As Single()
    Public m_FilterRadius As Single

    ''' <summary>
    ''' Samples ApplyFilters at x = i/10000; the radius is 2 for the three shaped filters and is
    ''' left unchanged for None.
    ''' </summary>
    Private Sub PrecalcFilter()
        Dim incr As Integer = 0

        While incr <= 10000
            Me.m_arFilter(incr) = Me.ApplyFilters(CSng(incr / 10000))
            incr += 1
        End While

        Select Case Me.m_Filter
            Case Filters.CatmullRom
                Me.m_FilterRadius = 2
            Case Filters.MitchellNetravali
                Me.m_FilterRadius = 2
            Case Filters.Lanczos
                Me.m_FilterRadius = 2
        End Select
    End Sub

    ''' <summary>
    ''' Filter value for x in [0, 1], stretched to [0, 2]. Mitchell–Netravali example: x = 0 gives
    ''' (16/3)/6 ≈ 0.889, x = 0.5 gives (7 - 12 + 16/3)/6 ≈ 0.056, and x = 1 gives 0.
    ''' </summary>
    Private Function ApplyFilters(ByVal X As Single) As Single
        Dim z As Single

        Select Case Me.m_Filter

            Case Filters.CatmullRom
                ' Catmull-Rom example: x = 0 gives 1 and x = 0.5 gives 0; x = 1 matches no branch,
                ' so z keeps 0.
                X *= 2.0!
                If (X < -2.0!) Then
                    z = 0.0!
                ElseIf (X < -1.0!) Then
                    z = CSng(0.5 * (4.0! + X * (8.0! + X * (5.0! + X))))
                ElseIf (X < 0.0!) Then
                    z = CSng(0.5 * (2.0! + X * X * (-5.0! - 3.0! * X)))
                ElseIf (X < 1.0!) Then
                    z = CSng(0.5 * (2.0! + X * X * (-5.0! + 3.0! * X)))
                ElseIf (X < 2.0!) Then
                    z = CSng(0.5 * (4.0! + X * (-8.0! + X * (5.0! - X))))
                End If

            Case Filters.MitchellNetravali
                'Ridimensiono l'arco per stare nel range [-2,2]
                X *= 2.0!
                ' Ottimizzato
                If (X > 1.0!) Then
                    z = CSng((-7.0F / 3.0F * X * X * X + 12.0F * X * X - 20.0F * X + 32.0F / 3.0F) * (1.0 / 6.0))
                Else
                    z = CSng((7.0F * X * X * X - 12.0F * X * X + 16.0F / 3.0F) * (1.0 / 6.0))
                End If

            Case Filters.Lanczos
                X *= 2.0!
                ' Computes sin(X)/X × sin(3X)/(3X) with X in radians; X = 0 is handled separately
                ' to avoid 0/0.
                If X = 0 Then
                    z = 1.0!
                Else
                    Dim y As Single = CSng(System.Math.Sin(X * 3) / (X * 3))
                    z = CSng(System.Math.Sin(X) / X) * y
                End If

            Case Filters.None
                ' No filtering: every table entry is 1.
                z = 1.0
        End Select

        Return z
    End Function

    ''' <summary>
    ''' Registers the three MultiplexedMLT schema versions, 1.2, 1.1 and 1.0 in that order, each
    ''' with the same six inner schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        Dim s As XML.SchemaType

        'v1.2
        s = New XML.SchemaType("BELSAZO.Engine.Render.MultiplexedMLT", "Schemas/BELSAZO.Engine.Render.MultiplexedMLT.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "")
        s.InnerSchemas = New List(Of XML.SchemaType)

        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))

        Schemas.Add(s)

        'v1.1 
        s = New XML.SchemaType("BELSAZO.Engine.Render.MultiplexedMLT", "Schemas/BELSAZO.Engine.Render.MultiplexedMLT.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "")
        s.InnerSchemas = New List(Of XML.SchemaType)

        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))

        Schemas.Add(s)

        'v1.0
        s = New XML.SchemaType("BELSAZO.Engine.Render.MultiplexedMLT", "Schemas/BELSAZO.Engine.Render.MultiplexedMLT.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "")
        s.InnerSchemas = New List(Of XML.SchemaType)

        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
        s.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))

        Schemas.Add(s)
    End Sub

    ''' <summary>
    ''' Removes key and name, then writes the depth-of-field and spectral flags as lowercase
    ''' true/false and the two counts and the depth as integers under the names ReadAttributes looks
    ''' for.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        Attributes.Remove("key")
        Attributes.Remove("name")

        Attributes.Add(New XML.Attribute("depthoffield", Me.m_DepthOfField.Enable.ToString.ToLower))
        Attributes.Add(New XML.Attribute("mutations_per_pixel", Me.m_Quality.MutationsPerPixel.ToString))
        Attributes.Add(New XML.Attribute("numchains", Me.m_Quality.NumChains.ToString))
        Attributes.Add(New XML.Attribute("maxdepth", Me.m_MaxDepth.ToString))
        Attributes.Add(New XML.Attribute("spectral_render", SpectralRender.ToString.ToLower))
    End Sub

    ''' <summary>
    ''' Each value is parsed with Boolean.Parse or Integer.Parse, which throw on malformed text. The
    ''' counts go through m_Quality's setters, so they are clamped and the preset is derived again;
    ''' maxdepth is written to m_MaxDepth directly, so the MaxDepth property clamp does not apply.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Dim att As String = ""

        ' v1.2
        If Not Attributes.Contains("depthoffield") Then
            att = Attributes.Read("depthoffield", False)
            If Not att Is Nothing Then
                Me.m_DepthOfField.Enable = Boolean.Parse(att)
            End If
        End If

        If Not Attributes.Contains("mutations_per_pixel") Then
            att = Attributes.Read("mutations_per_pixel", False)
            If Not att Is Nothing Then
                Me.m_Quality.MutationsPerPixel = Integer.Parse(att)
            End If
        End If

        If Not Attributes.Contains("numchains") Then
            att = Attributes.Read("numchains", False)
            If Not att Is Nothing Then
                Me.m_Quality.NumChains = Integer.Parse(att)
            End If
        End If

        If Not Attributes.Contains("maxdepth") Then
            att = Attributes.Read("maxdepth", False)
            If Not att Is Nothing Then
                Me.m_MaxDepth = Integer.Parse(att)
            End If
        End If

        If Not Attributes.Contains("spectral_render") Then
            att = Attributes.Read("spectral_render", False)
            If Not att Is Nothing Then
                Me.SpectralRender = Boolean.Parse(att)
            End If
        End If
    End Sub

#Region "IMetropolis"

    ''' <summary>
    ''' Number of finished Markov chains in the current render, counted in Status.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property SamplePerPixel As Integer Implements IMetropolis.SamplePerPixel
        Get
            Return Status.SamplePerPixel
        End Get
    End Property

    ' Salva il buffer HDR 
    <Browsable(False)> Public ReadOnly Property SaveBackUp As Boolean Implements IMetropolis.SaveBackUp
        Get
            Return SaveHDRBackUp
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
        Get
            Return True
        End Get
    End Property

#End Region

End Class
End Namespace
