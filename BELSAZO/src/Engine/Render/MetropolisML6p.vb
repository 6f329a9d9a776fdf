' Renders an image by Metropolis sampling: each chain step proposes a camera path and a light path
' from two MetroSampler6i primary-sample vectors, traces them, joins them, and turns the two
' candidates into weighted screen samples. Precalc must run first. It gathers the emitters and
' builds their selection distribution, optionally runs a direct-light pre-pass, estimates
' ToneFactor from bootstrap paths, and resets the shared counters. Per task, getNextSamples hands
' out a batch size, RenderSamples runs chain steps through GetMetroSamples and pathl, and
' DrawSamples splats the results and refreshes the image after each full pass. The counters are
' updated with Interlocked, and the per-pass data in m_ParametersForScreen is read under a lock.
Imports System.ComponentModel
Imports BELSAZO.BRDF
Imports BELSAZO.Color
Imports BELSAZO.Collision
Imports BELSAZO.Instance
Imports BELSAZO.Map
Imports BELSAZO.Material
Imports BELSAZO.Node.Connection
Imports BELSAZO.Shape
Imports BaseInstance = BELSAZO.Instance.BaseInstance
Imports BaseCamera = BELSAZO.Instance.BaseCamera
Imports BaseShape = BELSAZO.Shape.BaseShape

Namespace Engine.Render

''' <summary>
''' A MonteCarlo engine whose BSDF lobe choice, BRDF direction sampling and light sampling all read
''' from MetroSampler6i entries instead of fresh random numbers. This lets a mutation of the sampler
''' values replay or perturb a whole path. Every method that casts r_RenderSession.Sampler to
''' MetroSampler6i assumes such a sampler is attached to the session.
''' </summary>
<Browsable(False)>
Public Class MetropolisML6p
    Inherits MonteCarlo
    Implements IMetropolis

    ''' <summary>
    ''' Holds the pass counter SamplePerPixel. DrawSamples increments it after each completed pass,
    ''' Precalc resets it, and the IMetropolis SamplePerPixel property exposes it.
    ''' </summary>
    <Browsable(False)>
    Public Property Status As AA.Sampling.RTStatus

    ''' <summary>
    ''' Exposed to callers through IMetropolis.SaveBackUp.
    ''' </summary>
    <Browsable(False)>
    Public Property SaveHDRBackUp As Boolean = True

    ''' <summary>
    ''' Set to True only while Precalc runs its tone-estimation loop, and back to False right after.
    ''' </summary>
    Private m_BootStrap As Boolean = False
    ''' <summary>
    ''' True once myEnvMap has been built for the environment connection whose hash is in
    ''' m_EnvMapConnHashCode. GetDirectLights clears it when the hash differs, and
    ''' myEnvMap_onChanged clears it on a change event, which forces a rebuild.
    ''' </summary>
    Private m_EnvMapPrecalc As Boolean = False
    Private m_EnvMapConnHashCode As Integer = 0
    ''' <summary>
    ''' Environment light instance built in GetDirectLights and registered as a DirectLight. Its
    ''' onChanged event is handled so that the next Precalc rebuilds it.
    ''' </summary>
    Private WithEvents myEnvMap As Instance.Environment


    <Browsable(False)>
    Public Overrides Property Mutual As Boolean = False
    ''' <summary>
    ''' Fraction of MaxDepth beyond which GetBRDFsCoefficients applies Russian roulette. With
    ''' MaxDepth 10, roulette starts once the session depth exceeds 5.
    ''' </summary>
    Private Property DepthRRThreshold As Single = 0.5!

    ''' <summary>
    ''' When True, pathl traces a full light path and joins it with Lbidir. When False, it uses
    ''' Lpath, which only samples the light directly at each camera vertex.
    ''' </summary>
    Public Property Bidirectional As Boolean = True

    ''' <summary>
    ''' Kept in step with MaxDepth by its setter. m_MaxDepth2 sizes each MetroSampler6i, and
    ''' m_MaxSamples is six times that size.
    ''' </summary>
    Private m_MaxDepth As Integer
    Private m_MaxDepth2 As Integer
    Private m_MaxSamples As Integer

    ''' <summary>
    ''' Clip area with Right and Down already decremented in Precalc, so they act as inclusive
    ''' bounds. It is passed to every MetroSampler6i created here.
    ''' </summary>
    Protected m_RTClipArea As ClipArea
    ''' <summary>
    ''' Per-pass data keyed by pass index SIndex: a sub-pixel offset and a shuffled pixel order.
    ''' RenderSamples creates entries on demand and removes the one two passes back.
    ''' </summary>
    Private m_ParametersForScreen As Dictionary(Of Integer, ParametersForScreen)
    ''' <summary>
    ''' Batch size per task, and the divisor that splits one pass over the pixels into
    ''' m_NumTasksForScreen tasks.
    ''' </summary>
    Private m_NumSampleRefresh As Integer = 5000
    ''' <summary>
    ''' Total chain slots handed out so far by getNextSamples. getNextSamples compares it with
    ''' m_NumSamples to stop at the target.
    ''' </summary>
    Private m_SampleIndex As Long
    ''' <summary>
    ''' Pixel count of the screen (width × height). One pass means this many chain slots.
    ''' </summary>
    Private m_DrawingNumPixel As Integer
    ''' <summary>
    ''' Target number of chain slots for the whole render: Quality.NumSamples × pixel count.
    ''' </summary>
    Private m_NumSamples As Long
    ''' <summary>
    ''' Input samples already drawn. DrawSamples divides it by the pixel count to detect the end of
    ''' a pass, and SampleIndex reports it as progress.
    ''' </summary>
    Private m_SamplesDone As Long
    Private m_NumTasksForScreen As Integer = 0
    ''' <summary>
    ''' Count of output samples splatted, which can exceed the input count because each chain step
    ''' may emit two samples.
    ''' </summary>
    Private m_SamplesDone2 As Long = 0
    ''' <summary>
    ''' Sum of the Weight2 values of all splatted samples, times 1,000,000 and kept as Long so that
    ''' Interlocked.Add can update it from several tasks.
    ''' </summary>
    Private m_TotalWeight As Long = 0

    Protected m_Quality As HaltonPresetsType

    ''' <summary>
    ''' Shuffled pixel indices 0..width×height-1 built by ResetMetropolis. width and height are the
    ''' screen size recorded there and later used to size each ParametersForScreen.
    ''' </summary>
    Private largeStepPixelNum() As Integer
    Private width As Integer
    Private height As Integer

    ''' <summary>
    ''' Emitting instances, plus the environment when it acts as a light. m_lightDistribution gives
    ''' their selection probabilities in the same order.
    ''' </summary>
    Private m_DirectLights() As DirectLight
    Private m_lightDistribution As Distribution.Distribution1D

    ''' <summary>
    ''' Fills sample(0) and sample(1) with point n of a two-dimensional scrambled sequence: a van
    ''' der Corput value and a second-dimension Sobol value, each XOR-scrambled by its own scramble
    ''' word. sample must have at least two elements.
    ''' </summary>
    Private Shared Sub Sample02(ByVal n As UInt32,
                                ByVal scramble() As UInt32,
                                ByRef sample() As Single)

        sample(0) = VanDerCorput(n, scramble(0))
        sample(1) = Sobol2(n, scramble(1))

    End Sub

    ''' <summary>
    ''' Computes the base-2 radical inverse by reversing the 32 bits of n. The halves are swapped
    ''' first, then bytes, nibbles, bit pairs and single bits. For n=1 with scramble 0 the reversed
    ''' word is &amp;H80000000, which gives 0.5.
    ''' </summary>
    Private Shared Function VanDerCorput(ByVal n As UInt32, ByVal scramble As UInt32) As Single
        n = Convert.ToUInt32(n << 16 Or n >> 16)
        n = Convert.ToUInt32((n And &HFF00FFL) << 8 Or (n And &HFF00FF00L) >> 8)
        n = Convert.ToUInt32((n And &HF0F0F0FL) << 4 Or (n And &HF0F0F0F0L) >> 4)
        n = Convert.ToUInt32((n And &H33333333L) << 2 Or (n And &HCCCCCCCCL) >> 2)
        n = Convert.ToUInt32((n And &H55555555L) << 1 Or (n And &HAAAAAAAAL) >> 1)
        ' The scramble word randomizes the sequence while keeping its stratification. Each
        ' ParametersForScreen passes a random word.
        n = Convert.ToUInt32(n Xor scramble)
        ' Keeps the top 24 bits and divides by 2^24. Math.Min caps the result at (2^24-1)/2^24, so
        ' the value stays in [0,1) and is never exactly 1.
        Return Math.Min(((n >> 8) And &HFFFFFFUL) / CSng(1 << 24), ((1 << 24) - 1) / CSng(1 << 24))
    End Function

    ''' <summary>
    ''' Builds the result by XOR-ing one generator column into scramble for each set bit of n,
    ''' starting from the top bit. With scramble 0: n=1 gives &amp;H80000000 (0.5), n=2 gives
    ''' &amp;HC0000000 (0.75), n=3 gives &amp;H40000000 (0.25).
    ''' </summary>
    Private Shared Function Sobol2(ByVal n As UInt32, ByVal scramble As UInt32) As Single
        Dim i As UInt32 = &H80000000UI

        While n <> 0
            If (n And 1) <> 0 Then
                scramble = Convert.ToUInt32(scramble Xor i)
            End If
            n = CType(n >> 1, UInt32)
            ' Advances to the next column by XOR-ing i with itself shifted right once: &H80000000,
            ' then &HC0000000, then &HA0000000, and so on.
            i = Convert.ToUInt32(i Xor i >> 1)
        End While

        Return Math.Min(((scramble >> 8) And &HFFFFFFUL) / CSng(1 << 24), ((1 << 24) - 1) / CSng(1 << 24))
    End Function

    ''' <summary>
    ''' Pairs a quality preset with a samples-per-pixel count and keeps the two consistent. Setting
    ''' Presets fills in the count for the four named levels. Setting NumSamples maps back to the
    ''' matching preset, or Custom for any other count.
    ''' </summary>
    Public Structure HaltonPresetsType
        Implements Properties.Presets.iPresets

        Public Sub New(v_Presets As HaltonPresets)
            Presets = v_Presets
        End Sub

        ''' <summary>
        ''' The count is stored and the preset is then recomputed from it, so v_Presets does not
        ''' survive. For example (Low, 250) ends as Custom with 250.
        ''' </summary>
        Public Sub New(v_Presets As HaltonPresets, v_NumSamples As Integer)
            m_Presets = v_Presets
            m_NumSamples = v_NumSamples
            m_Presets = GetHaltonPresets()
        End Sub


        Private m_Presets As HaltonPresets
        <Browsable(False),
         Properties.PresetsEnum()>
        Public Property Presets As HaltonPresets
            Get
                Return m_Presets
            End Get
            Set(ByVal Value As HaltonPresets)
                m_Presets = Value

                ' Custom matches no case, so the current m_NumSamples is kept.
                Select Case m_Presets
                    Case HaltonPresets.Low
                        m_NumSamples = 10
                    Case HaltonPresets.Medium
                        m_NumSamples = 100
                    Case HaltonPresets.High
                        m_NumSamples = 1000
                    Case HaltonPresets.SuperHigh
                        m_NumSamples = 10000
                End Select
            End Set
        End Property

        Private m_NumSamples As Integer

        Public Property NumSamples As Integer
            Get
                Return m_NumSamples
            End Get
            Set(ByVal Value As Integer)
                ' Clamped to 1..10000, so 0 becomes 1 and 20000 becomes 10000. A value such as 250
                ' then makes the preset Custom.
                m_NumSamples = Clamp(Value, 1, 10000)

                m_Presets = GetHaltonPresets()
            End Set
        End Property

        Private Function GetHaltonPresets() As HaltonPresets
            Select Case m_NumSamples
                Case 10
                    Return HaltonPresets.Low
                Case 100
                    Return HaltonPresets.Medium
                Case 1000
                    Return HaltonPresets.High
                Case 10000
                    Return HaltonPresets.SuperHigh
                Case Else
                    Return HaltonPresets.Custom
            End Select
        End Function

        ''' <summary>
        ''' Applies the preset picked in the property editor, then returns a new value built from
        ''' the resulting count. For Custom the previous count is kept.
        ''' </summary>
        Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
            Presets = CType(v_Valore, HaltonPresets)

            Return New HaltonPresetsType(m_Presets, m_NumSamples)
        End Function

        ''' <summary>
        ''' Returns "Custom " followed by the count whatever the preset is, for example "Custom 100"
        ''' for Medium.
        ''' </summary>
        Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
            Return "Custom " + m_NumSamples.ToString
        End Function

        Public MaxVariance As Single

    End Structure

    ''' <summary>
    ''' Custom is -1 so the four named levels can start at 0.
    ''' </summary>
    Public Enum HaltonPresets
        Custom = -1
        Low = 0
        Medium = 1
        High = 2
        SuperHigh = 3
    End Enum

    ''' <summary>
    ''' All defaults are set in Initialize, which Clear also calls.
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub


    ''' <summary>
    ''' Sets the engine defaults. The order matters: m_arFilter must be allocated before Filter is
    ''' assigned, because the Filter setter calls PrecalcFilter, which writes indices 0 to 10000.
    ''' </summary>
    Private Sub Initialize()

        Try

            m_Sampling = Sampling.Custom

            ' MaxDepth 10 also sets m_MaxDepth2 to 12 and m_MaxSamples to 72 through the MaxDepth
            ' setter.
            MaxDepth = 10

            m_Quality = New HaltonPresetsType(HaltonPresets.Medium)

            ' 10001 entries, one for each step of 1/10000 over the filter domain filled by
            ' PrecalcFilter.
            ReDim m_arFilter(10000)
            Filter = Filters.MitchellNetravali

            Status = New AA.Sampling.RTStatus

            ' ToneMapPercSamples 0.25 makes Precalc trace bootstrap paths for a quarter of the
            ' pixel count. LargeProb 0.4 is the chance that a chain step is a large step to a new
            ' pixel.
            ToneMapPercSamples = 0.25!
            LargeProb = 0.4!

            Reset()


        Catch ex As System.Exception

            ' Any failure is rethrown wrapped in the project's own exception type.
            Throw New Exception.Exception(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Resets the base engine, then reapplies this engine's defaults, including quality, filter,
    ''' tone settings and the Metropolis reset.
    ''' </summary>
    Public Overrides Sub Clear()

        Try

            MyBase.Clear()

            Initialize()


        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try


    End Sub

    <Browsable(False)>
    Public ReadOnly Property MSRayErrors As Integer
        Get
            ' Reads the global counter g_MSRayErrors.
            Return g_MSRayErrors
        End Get
    End Property

    <Browsable(False)>
    Public Overrides Property AAEngine As AA.BaseAAEngine
        Get
            ' Only passes through to the base engine.
            Return MyBase.AAEngine
        End Get
        Set(ByVal value As AA.BaseAAEngine)
            MyBase.AAEngine = value
        End Set
    End Property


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
    Public Overrides Property NoCausticByDiffusion As Boolean
        Get
            Return m_NoCausticByDiffusion
        End Get
        Set(ByVal value As Boolean)
            m_NoCausticByDiffusion = value
        End Set
    End Property

    <Browsable(False)>
    Public Overrides Property AdjustSampleByIntensity As Boolean
        Get
            Return m_AdjustSampleByIntensity
        End Get
        Set(ByVal value As Boolean)
            m_AdjustSampleByIntensity = value
        End Set
    End Property

    Public Property DepthOfField As Boolean
        Get
            Return m_DepthOfField.Enable
        End Get
        Set(ByVal value As Boolean)
            m_DepthOfField.Enable = value
        End Set
    End Property

    ''' <summary>
    ''' The derived sizes are rounded with Math.Round, which rounds halves to even. MaxDepth 10
    ''' gives m_MaxDepth2 = Round(12.5) = 12 and m_MaxSamples = 72, and MaxDepth 3 gives Round(3.75)
    ''' = 4 and 24.
    ''' </summary>
    Public Overridable Property MaxDepth As Integer
        Get
            Return m_MaxDepth
        End Get
        Set(ByVal Value As Integer)
            ' Depth is limited to 0..100, so the path arrays sized from it stay bounded.
            m_MaxDepth = Clamp(Value, 0, 100)
            m_MaxSamples = CInt(Math.Round(m_MaxDepth * 1.25!)) * 6

            m_MaxDepth2 = CInt(Math.Round(m_MaxDepth * 1.25!))

        End Set
    End Property

    ''' <summary>
    ''' Prepares one render in a fixed order. First the lights and their distribution, then the
    ''' optional direct-light pre-pass, which may return early. Then a bootstrap pass to estimate
    ''' ToneFactor, and finally fresh counters and per-pass data. getNextSamples, RenderSamples and
    ''' DrawSamples depend on all of this.
    ''' </summary>
    Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)

        MyBase.Precalc(v_RTParameters)

        ' Fresh timers for each render. pathl starts and stops g_Time_Shader around each path.
        g_Time_CheckPolyIntersect = New Stopwatch
        g_Time_Traversal = New Stopwatch
        g_Time_Shader = New Stopwatch
        g_MSPathWrong = 0


        Dim ReRender As Boolean = False

        With v_RTParameters.ViewPort

            ' Right and Down are reduced by one so the loops below and the samplers treat them as
            ' inclusive bounds.
            Dim oClipArea As ClipArea = .ClipArea
            oClipArea.Right -= 1
            oClipArea.Down -= 1

            ' Product taken in UInt64 so the pixel count cannot overflow before it is scaled by
            ' ToneMapPercSamples.
            Dim totPercSampleBNZ As UInt64 = CULng(.ScreenSize.X) * CULng(.ScreenSize.Y)

            Dim totPerc As Long = CLng(m_Quality.NumSamples)

            ' Must come before ComputeLightSamplingCDF, which reads m_DirectLights to weight each
            ' light.
            m_DirectLights = GetDirectLights(v_RTParameters)
            m_lightDistribution = ComputeLightSamplingCDF()


            ' Pre-pass: renders the scene once with a separate MonteCarlo engine that has no
            ' diffuse bounces, reduced specular and shadow depths, and Halton sampling with
            ' DirectLightNumSamples per pixel. Its channels are then kept as the direct-light
            ' channels, and GeneratePath and Lbidir skip the matching direct contributions in the
            ' Metropolis pass.
            If DirectLightChannel Then

                Dim oMC = New MonteCarlo
                oMC.Diffusion.MaxDepth = 0

                ' Depth is the larger of half of MaxDepth and 5: MaxDepth 10 gives 5, MaxDepth 20
                ' gives 10.
                oMC.Reflection.MaxDepth = CInt(QuickMax(m_MaxDepth * 0.5!, 5))
                CType(oMC.Reflection, ChannelAttributes_MC).BounceQuality = 0.1!
                CType(oMC.Reflection, ChannelAttributes_MC).MaxSamples = 3

                oMC.ReflectionInternal.MaxDepth = CInt(QuickMax(m_MaxDepth * 0.5!, 5))
                CType(oMC.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1!
                CType(oMC.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3

                oMC.Refraction.MaxDepth = CInt(QuickMax(m_MaxDepth * 0.5!, 5))
                CType(oMC.Refraction, ChannelAttributes_MC).BounceQuality = 0.1!
                CType(oMC.Refraction, ChannelAttributes_MC).MaxSamples = 3

                oMC.TransmissionShadow = False

                oMC.Shadows.MaxDepth = CInt(QuickMax(m_MaxDepth * 0.5!, 5))
                CType(oMC.Shadows, ChannelAttributes_MC).BounceQuality = 0.3!
                CType(oMC.Shadows, ChannelAttributes_MC).MaxSamples = 9

                Dim m_DirectLightAAEngine = New AA.Sampling
                m_DirectLightAAEngine.Quality = New AA.Sampling.HaltonPresetsType(AA.Sampling.HaltonPresets.Custom, DirectLightNumSamples)
                m_DirectLightAAEngine.Type = AA.Sampling.SamplingType.Halton

                oMC.AAEngine = m_DirectLightAAEngine

                Dim oRTP As Scene.RT_Parameters = New Scene.RT_Parameters(v_RTParameters, CType(oMC, BaseRenderEngine))

                ' If the pre-pass throws, the error is logged and rendering is switched off.
                ' Precalc then returns at the next check, as it also does when RunRendering itself
                ' sets ReRender.
                Try
                    v_RTParameters.Scene.RunRendering(oRTP, ReRender)
                Catch ex As System.Exception
                    Exception.Exception.ErrorLog(ex)
                    ReRender = True
                    v_RTParameters.Rendering = False
                End Try

                If ReRender Then Exit Sub

                ' The pre-pass channels are wrapped in HDR objects before ResetBuffer and handed
                ' back through SetDirectLightChannels afterwards.
                Dim oHDRO = New Drawing.HDR(v_RTParameters.Channels.OpacityChannelHDR)
                Dim oHDRD = New Drawing.HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                Dim oHDRS = New Drawing.HDR(v_RTParameters.Channels.SpecularChannelHDR)
                Dim oHDRE = New Drawing.HDR(v_RTParameters.Channels.EmissionChannelHDR)
                Dim oHDRT = New Drawing.HDR(v_RTParameters.Channels.TransmissionChannelHDR)

                v_RTParameters.Channels.ResetBuffer(New Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height),
                                                   v_RTParameters.BackGroundColor,
                                                   v_RTParameters.ViewPort.Buffer)
                v_RTParameters.Channels.SetDirectLightChannels(oHDRO, oHDRD, oHDRS, oHDRE, oHDRT)

                ' Refreshes every pixel of the inclusive clip area with factor 1 and one sample,
                ' so the pre-pass result shows before the Metropolis pass starts.
                For Y = oClipArea.Top To oClipArea.Down
                    For X = oClipArea.Left To oClipArea.Right
                        v_RTParameters.ViewPort.Multichannel.RefreshValue(X, Y, 1.0!, 1, False)
                    Next
                Next

                v_RTParameters.ViewPort.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)
                v_RTParameters.ViewPort.Get_ImageBuffer()

                ' Lets the UI process messages so the refreshed image can be painted.
                Application.DoEvents()


            End If

            ' Builds the shuffled pixel list and records width and height before any chain runs.
            ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)
            m_RTClipArea = oClipArea

            m_BootStrap = True

            ' LargeProb is saved here and restored after the bootstrap loop.
            Dim tLargeProb As Single = LargeProb

            ' Reset to 1 so the estimate below does not depend on the previous render.
            ToneFactor = 1.0!

            ' Number of bootstrap paths: ToneMapPercSamples × pixel count. For 640×480 at 0.25
            ' that is 76,800 paths.
            Dim numToneSamples As Integer = CInt(ToneMapPercSamples * totPercSampleBNZ)
            Dim totLuminance As Single = 0.0!
            Dim count As Integer = 0

            For i = 1 To numToneSamples
                ResetPixel()

                Dim result As RTColor = RTColor.Zero
                Dim tot_samples(2) As AA.Sample

                ' New samplers for each bootstrap path, so each path is independent of the last.
                Dim v_SampleCamera = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                ' Halton bases 2 and 3 spread the bootstrap points evenly over the screen. i
                ' starts at 1, so the corner point of index 0 is not used.
                Dim sx As Single = Halton(i, 2, 0) * v_RTParameters.ViewPort.ScreenSize.X
                Dim sy As Single = Halton(i, 3, 0) * v_RTParameters.ViewPort.ScreenSize.Y

                ' The screen position is stored in sampler slot 0 and read back, the same way
                ' GetMetroSamples sets a large-step position.
                v_SampleCamera.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, sx, sy))

                Dim Screen As MetroSampler6i.SampleType = v_SampleCamera.value(0)
                Dim X As Single = Screen.Screen.X
                Dim Y As Single = Screen.Screen.Y

                Dim xp = New PointF2D(X, Y)

                Dim v_SampleLight = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                result = pathl(v_RTParameters, xp.pX, xp.pY, v_SampleCamera, v_SampleLight)

                ' Null results are not counted in the average, so empty paths do not pull the
                ' luminance estimate down.
                If Not result.isNull Then
                    totLuminance += result.ToColorF.Luminance : count += 1
                End If

            Next

            ' ToneFactor = mean luminance / NumSamples × 2. A mean of 0.5 with 100 samples per
            ' pixel gives 0.01. If no path returned a non-null color, ToneFactor stays 1.
            If count > 0 Then
                ToneFactor = (totLuminance / count) / (m_Quality.NumSamples) * 2.0!
            End If

            m_BootStrap = False
            LargeProb = tLargeProb

            ' Reshuffles after the bootstrap, so the Metropolis pass starts from a fresh pixel
            ' order.
            ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)

        End With

        ResetPixel()

        Status.Reset()

        ' Counters for the render proper. getNextSamples, RenderSamples and DrawSamples all rely
        ' on these values.
        m_SampleIndex = 0
        m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
        ' Total target. At Medium quality and 640×480: 100 × 307,200 = 30,720,000 slots.
        m_NumSamples = CLng(m_Quality.NumSamples) * CLng(m_DrawingNumPixel)
        m_SamplesDone = 0
        m_SamplesDone2 = 0
        m_TotalWeight = 0

        ' Floating division, so Ceiling rounds up the last partial batch. 307,200 / 5000 = 61.44
        ' gives 62 tasks per pass.
        m_NumTasksForScreen = CInt(Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh))

        ' New per-pass dictionary for each render, so entries from a previous render cannot be
        ' reused.
        m_ParametersForScreen = New Dictionary(Of Integer, ParametersForScreen)

    End Sub


    <Browsable(False)>
    Public Property NumSampleRefresh As Integer
        Get
            Return m_NumSampleRefresh
        End Get
        Set(ByVal value As Integer)
            m_NumSampleRefresh = value
        End Set
    End Property

    ''' <summary>
    ''' Returns blank samples at position (0,0). Only their count matters: it tells RenderSamples
    ''' how many chain slots to run for this task. Tasks are numbered so that TaskIndex Mod
    ''' m_NumTasksForScreen = 0 marks the last task of a pass.
    ''' </summary>
    Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As AA.Sample()

        Dim myArSamples() As AA.Sample = {}

        Dim numSample As Integer = m_NumSampleRefresh

        ' The last task of each pass takes the remainder, so the tasks of one pass add up to the
        ' pixel count. For 307,200 pixels in 62 tasks: 307,200 - 5000×61 = 2,200.
        If TaskIndex Mod m_NumTasksForScreen = 0 Then numSample = m_DrawingNumPixel - m_NumSampleRefresh * (m_NumTasksForScreen - 1)

        ' Near the end, the batch is cut so the total never passes m_NumSamples. A negative
        ' remainder becomes 0.
        If (m_SampleIndex + numSample >= m_NumSamples) Then
            numSample = CInt(m_NumSamples - m_SampleIndex)
            If numSample < 0 Then numSample = 0
        End If

        ' With numSample 0 this gives an empty array, so no chain step runs.
        ReDim myArSamples(numSample - 1)

        For i As Integer = 1 To numSample
            myArSamples(i - 1) = New AA.Sample(New PointF2D(0!, 0!))
        Next

        ' Interlocked because several tasks ask for batches concurrently.
        Threading.Interlocked.Add(m_SampleIndex, numSample)

        Return myArSamples

    End Function

    ''' <summary>
    ''' Splats each output sample into the multichannel buffer. Without a filter it goes into the
    ''' pixel containing its position; otherwise the m_arFilter table spreads it. Both weights are
    ''' passed along. The counters are then advanced atomically, and the whole image is refreshed
    ''' when a new full pass is complete or the target is reached.
    ''' </summary>
    Public Overrides Sub DrawSamples(v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As AA.Sample, ByRef arSamplesOut() As AA.Sample)

        Dim oMultiChannel = v_RTParameters.ViewPort.Multichannel

        Dim totalWeight As Single = 0!

        For Each oS In arSamplesOut
            If Me.Filter = Filters.None Then
                oMultiChannel.AddValue(CInt(Math.Floor(oS.Position.X)), CInt(Math.Floor(oS.Position.Y)), oS.OriginalColor, oS.Weight, oS.Weight2)
            Else
                oMultiChannel.AddValue(oS.Position.X, oS.Position.Y, oS.OriginalColor, m_arFilter, oS.Weight, oS.Weight2)
            End If
            totalWeight += oS.Weight2
        Next

        Threading.Interlocked.Add(m_SamplesDone, arSamplesIn.Count)
        Threading.Interlocked.Add(m_SamplesDone2, arSamplesOut.Count)
        ' Weight2 is summed in Single, scaled by 1,000,000 and truncated to Long, so Interlocked
        ' can add it. About six decimal places are kept.
        Threading.Interlocked.Add(m_TotalWeight, CType(totalWeight * 1000000, Long))

        ' A refresh fires when the passes drawn reach SamplePerPixel+1. With 307,200 pixels and
        ' SamplePerPixel 0, it fires after 307,200 input samples, because Floor(307200/307200) =
        ' 1.
        If (Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= (Me.Status.SamplePerPixel + 1)) Or (m_SamplesDone >= m_NumSamples) Then
            Dim NumSamples As Integer = m_Quality.NumSamples
            ' Rescales the bootstrap ToneFactor by the target sample count over the total Weight2
            ' so far. For example 0.01 × 30,720,000 / 15,000,000 = 0.02048. The local variable
            ' hides the property of the same name.
            Dim ToneFactor As Single = CSng((Me.ToneFactor * (Me.m_NumSamples / (m_TotalWeight / 1000000))))
            oMultiChannel.RefreshAllValues(ToneFactor, NumSamples, True)

            Me.Status.IncSamplePerPixel()
        End If

    End Sub

    ''' <summary>
    ''' Runs this task's share of chain slots. Each slot repeats chain steps until GetMetroSamples
    ''' reports a large step, and every step can add up to two weighted samples to Results. The
    ''' samplers and the current position and radiance live only for this call, so each task carries
    ''' its own chain.
    ''' </summary>
    Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByRef Results() As AA.Sample)

        ' Initial capacity of count × 2 / LargeProb + 1. With 5000 slots and 0.4 that is 25,001.
        ' It doubles when full.
        ReDim Results(CInt(Samples.Count * 2 * (1 / LargeProb)))
        Dim SamplesOut() As AA.Sample = {}

        Dim MaxIndex As Integer = -1

        Dim v_SampleCamera = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
        Dim v_SampleLight = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

        Dim v_Position As PointF2D
        ' The chain starts at zero luminance, so GetMetroSamples emits no sample for the old state
        ' until a proposal has been accepted.
        Dim v_Radiance As RTColor = RTColor.Zero
        Dim v_LumeRadiance As Single = 0.0!
        Dim RadianceW As Single = 0.0!

        ' Pass index from the task index. With 62 tasks per pass, tasks 1..62 give 1 and task 63
        ' gives 2. Floating division makes the Ceiling exact.
        Dim SIndex As Integer = CInt(Math.Ceiling(TaskIndex / m_NumTasksForScreen))

        ' Per-pass data is created once and read under the lock. The entry two passes back is
        ' dropped when a new one is added, so tasks of the previous pass still find theirs.
        Dim d() As Single
        ' This local array hides the field of the same name. It points to the pass-specific array
        ' from m_ParametersForScreen.
        Dim largeStepPixelNum() As Integer

        SyncLock m_ParametersForScreen

            ' The first task of a pass creates its entry. Only the entry two passes back is
            ' removed, so tasks still finishing the previous pass keep theirs.
            If m_ParametersForScreen.ContainsKey(SIndex) = False Then
                m_ParametersForScreen.Add(SIndex, New ParametersForScreen(SIndex, width, height))

                If m_ParametersForScreen.ContainsKey(SIndex - 2) Then
                    m_ParametersForScreen(SIndex - 2).EraseItems()
                    m_ParametersForScreen.Remove(SIndex - 2)
                End If
            End If

            d = m_ParametersForScreen(SIndex).d
            largeStepPixelNum = m_ParametersForScreen(SIndex).largeStepPixelNum

        End SyncLock

        For i = 1 To Samples.Count

            ' Position of this slot within the pass: batch offset plus i-1. Task 62 with 62 tasks
            ' per pass starts at 61×5000 = 305,000, and task 63 starts again at 0.
            Dim index As Integer = i + m_NumSampleRefresh * ((TaskIndex - 1) Mod m_NumTasksForScreen)
            index -= 1

            Dim found As Boolean = False

            ' A slot ends only when a step is a large step. Index 0 of a pass forces one at once,
            ' and the other slots continue through small steps, each about 1/LargeProb steps on
            ' average.
            While Not found

                ' Abort path: Results is trimmed to the samples already stored before returning.
                If v_RTParameters.Rendering = False Then
                    ReDim Preserve Results(MaxIndex)
                    Exit Sub
                End If

                ' GetMetroSamples fills indices 1 and 2 with the old-state and new-state samples.
                ReDim SamplesOut(2)

                found = GetMetroSamples(index, largeStepPixelNum, d, v_RTParameters, SamplesOut, 0, v_SampleCamera, v_SampleLight, v_Position, v_Radiance, v_LumeRadiance, RadianceW)

                For is1 = 1 To 2

                    ' Zero-weight samples, such as AA.Sample.Zero, are dropped.
                    If SamplesOut(is1).Weight > 0.0! Then
                        SamplesOut(is1).OriginalColor.AA = 1.0!
                        MaxIndex += 1
                        ' Grows by doubling when the estimated capacity is exceeded.
                        If MaxIndex >= Results.Length Then ReDim Preserve Results(Results.Length * 2)
                        Results(MaxIndex) = SamplesOut(is1)
                    End If

                Next

            End While

        Next


        ' Trims to the filled length. With no samples, MaxIndex -1 gives an empty array.
        ReDim Preserve Results(MaxIndex)

    End Sub

    <Browsable(False)>
    Public Overrides ReadOnly Property SampleIndex As ULong
        Get
            ' Progress counter: the input samples drawn so far, against SampleNumber as the
            ' target.
            Return m_SamplesDone
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property SampleNumber As ULong
        Get
            Return m_NumSamples
        End Get
    End Property

    Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single

        ' Plain uniform random number, not taken from a MetroSampler6i.
        Return RandUnit()

    End Function

    Private _ToneFactor As Single
    <Browsable(False)>
    Public Property ToneFactor As Single
        Get
            Return _ToneFactor
        End Get
        Set(ByVal value As Single)
            _ToneFactor = value
        End Set
    End Property

    Private _ToneMapPercSamples As Single
    <Browsable(False)>
    Public Property ToneMapPercSamples As Single
        Get
            Return _ToneMapPercSamples
        End Get
        Set(ByVal value As Single)
            _ToneMapPercSamples = value
        End Set
    End Property

    Private _LargeProb As Single
    <Browsable(False)>
    Public Property LargeProb As Single
        Get
            Return _LargeProb
        End Get
        Set(ByVal value As Single)
            _LargeProb = value
        End Set
    End Property

    ' Metropolis
    Public Sub ResetPixel()
    End Sub

    ''' <summary>
    ''' Per-pass data shared by all tasks of one pass. d holds a sub-pixel offset in [0,1) from
    ''' Sample02, and largeStepPixelNum holds a shuffled order of all pixels, so large steps cover
    ''' each pixel once per pass.
    ''' </summary>
    Public Structure ParametersForScreen

        Public d() As Single
        Public largeStepPixelNum() As Integer

        Public Sub New(ByVal IDScreen As Integer, width As Integer, height As Integer)
            ' Random scramble words, so passes with the same IDScreen in different renders get
            ' different offsets.
            Dim starts() As UInt32 = {CType(CDbl(RandUnit()) * UInt32.MaxValue, UInt32), CType(CDbl(RandUnit()) * UInt32.MaxValue, UInt32)}

            ReDim d(2)

            ' The pass index selects the sequence point, so successive passes shift all large-step
            ' positions by different sub-pixel offsets.
            Sample02(CType(IDScreen, UInt32), starts, d)
            ReDim largeStepPixelNum(width * height - 1)
            For i = 0 To largeStepPixelNum.Length - 1
                largeStepPixelNum(i) = i
            Next

            'Shuffle of numbers
            Shuffle(largeStepPixelNum, largeStepPixelNum.Length, 1)
        End Sub

        ''' <summary>
        ''' Replaces the pixel list with an empty array to release it. Code that already copied the
        ''' old array reference keeps working with it.
        ''' </summary>
        Public Sub EraseItems()

            ReDim largeStepPixelNum(-1)

        End Sub

    End Structure

    ''' <summary>
    ''' Sets every entry to its own index, shuffles them, and records the screen size that
    ''' ParametersForScreen uses later. It must run before the first RenderSamples of a render.
    ''' </summary>
    Public Sub ResetMetropolis(ByVal v_width As Integer, ByVal v_height As Integer)
        ReDim largeStepPixelNum(v_width * v_height - 1)
        For i = 0 To largeStepPixelNum.Length - 1
            largeStepPixelNum(i) = i
        Next

        'Shuffle of numbers
        Shuffle(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)

        width = v_width
        height = v_height

    End Sub

    <TypeConverter(GetType(Properties.Presets.PresetsConverter))>
    <Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Quality As HaltonPresetsType
        Get
            Return m_Quality
        End Get
        Set(ByVal Value As HaltonPresetsType)
            m_Quality = Value
        End Set
    End Property

    ''' <summary>
    ''' One Metropolis step. It makes a proposal for both samplers, traces it with pathl, and emits
    ''' the old state with weight 1-a and the new state with weight a, where a = min(1, new
    ''' luminance / old luminance). With probability a the proposal becomes the current state. It
    ''' returns True for a large step.
    ''' </summary>
    Private Function GetMetroSamples(ByVal SampleIndex As Integer,
                                ByRef largeStepPixelNum() As Integer,
                                ByVal d() As Single,
                                v_RTParameters As Scene.RT_Parameters,
                                ByRef Samples() As AA.Sample,
                                ByVal NumGeneratedSamples As Integer,
                                ByRef v_SampleCamera As MetroSampler6i,
                                ByRef v_SampleLight As MetroSampler6i,
                                ByRef v_Position As PointF2D,
                                ByRef v_Radiance As RTColor,
                                ByRef v_LumeRadiance As Single,
                                ByRef v_RadianceW As Single) As Boolean

        Dim accepted As Boolean
        Dim newPosition As PointF2D
        Dim newRadiance As RTColor

        Dim LargeStepRand As Single = RandUnit()

        ' A large step happens with probability LargeProb, and always at SampleIndex 0, so each
        ' pass starts every chain from a fresh pixel.
        accepted = (LargeStepRand < LargeProb) Or (SampleIndex = 0)
        ' Both samplers get a proposal with the same large-step flag, so camera and light
        ' decisions change together.
        Dim newSampler As MetroSampler6i = v_SampleCamera.next(accepted)
        Dim newLightSampler As MetroSampler6i = v_SampleLight.next(accepted)

        If accepted Then

            ' A large step takes its pixel from the shuffled list: x = index Mod width + d(0), y =
            ' index \ width + d(1). With width 640, index 1283 and d = (0.25, 0.75), the position
            ' is (3.25, 2.75).
            Dim v_start As Integer = 0
            Dim v_end As Integer = v_RTParameters.ViewPort.ScreenSize.X + v_start
            Dim v_height As Integer = v_RTParameters.ViewPort.ScreenSize.Y
            Dim nx As Single = v_start + CInt(largeStepPixelNum(SampleIndex) Mod (v_end - v_start)) + d(0)
            Dim ny As Single = CSng(v_start + largeStepPixelNum(SampleIndex) \ (v_end - v_start)) + d(1)

            newSampler.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, nx, ny))
        End If

        ' On a small step, slot 0 keeps whatever screen position the proposal produced from the
        ' current state.
        Dim Screen As MetroSampler6i.SampleType = newSampler.value(0)
        Dim X As Single = Screen.Screen.X
        Dim Y As Single = Screen.Screen.Y

        newPosition = New PointF2D(X, Y)

        'add sample and path
        newRadiance = pathl(v_RTParameters, newPosition.pX, newPosition.pY, newSampler, newLightSampler)

        ' Counts results marked with -1 in the diffuse red channel.
        If newRadiance.DiffuseChannel.R = -1 Then g_MSPathWrong += 1

        ' calcola new Luminance and weights
        Dim newLumeRadiance As Single = newRadiance.ToColorF.Luminance
        ' Acceptance a. Old luminance 2 and new luminance 1 give a = 0.5, and a brighter proposal
        ' gives a = 1.
        Dim newRadianceWeight As Single = QuickMin(1.0!, newLumeRadiance / v_LumeRadiance)

        'normalized prob add samples
        If (v_LumeRadiance > 0.0! And newRadianceWeight < 1.0!) Then

            ' accumulate the lum of the old(v_Radiance) path into pixel ()
            Dim w_L = 1.0! / (v_LumeRadiance) * (1.0! - newRadianceWeight)
            Samples(1) = New AA.Sample(v_Position, v_Radiance, w_L, 1.0! - newRadianceWeight, RTColor.Zero)

        Else
            Samples(1) = AA.Sample.Zero
        End If

        'normalized prob add samples
        If (newLumeRadiance > 0.0!) Then
            'accumulate the lum of the new path into pixel (newx, newy)
            Dim w_L = 1.0! / (newLumeRadiance) * newRadianceWeight
            Samples(2) = New AA.Sample(newPosition, newRadiance, w_L, newRadianceWeight, RTColor.Zero)
        Else
            Samples(2) = AA.Sample.Zero
        End If

        ' Accepts with probability a. A fresh MetroSampler6i built from the proposal becomes the
        ' current state, together with its position and radiance.
        If RandUnit() < newRadianceWeight Then

            v_SampleCamera = New MetroSampler6i(newSampler)
            v_SampleLight = New MetroSampler6i(newLightSampler)

            v_Position = newPosition
            v_Radiance = newRadiance
            v_LumeRadiance = newLumeRadiance

        End If

        ' RenderSamples keeps calling until this is True, so every slot ends on a large step.
        Return accepted

    End Function

#Region " Direct Light Channel "

    ''' <summary>
    ''' Retry limit for Get_BrdfDSamples: up to PDFTryDiffuse+1 attempts before the diffuse sample
    ''' is left with PDF 0.
    ''' </summary>
    Private _PDFTryDiffuse As Integer = 100
    <Browsable(False)>
    Public Property PDFTryDiffuse As Integer
        Get
            Return _PDFTryDiffuse
        End Get
        Set(ByVal value As Integer)
            _PDFTryDiffuse = value
        End Set
    End Property

    ''' <summary>
    ''' Retry limit for Get_BrdfSamples: up to PDFTryBRDF+1 attempts for reflection and transmission
    ''' samples.
    ''' </summary>
    Private _PDFTryBRDF As Integer = 100
    <Browsable(False)>
    Public Property PDFTryBRDF As Integer
        Get
            Return _PDFTryBRDF
        End Get
        Set(ByVal value As Integer)
            _PDFTryBRDF = value
        End Set
    End Property

#End Region

#Region "Path Metro"


    ' And Unshadowed Path Length
    Private _DirectLightChannel As Boolean = False
    ''' <summary>
    ''' When True, Precalc runs the direct-light pre-pass. GeneratePath then drops emitters and
    ''' environment hits reached directly or only through specular bounces. Lbidir and Lpath skip
    ''' direct-light sampling at a vertex until some earlier vertex is non-specular.
    ''' </summary>
    Public Property DirectLightChannel As Boolean
        Get
            Return _DirectLightChannel
        End Get
        Set(ByVal value As Boolean)
            _DirectLightChannel = value
        End Set
    End Property

    Private _DirectLightNumSamples As Integer = 32
    ''' <summary>
    ''' Halton samples per pixel for the direct-light pre-pass.
    ''' </summary>
    Public Property DirectLightNumSamples As Integer
        Get
            Return _DirectLightNumSamples
        End Get
        Set(ByVal value As Integer)
            _DirectLightNumSamples = value
        End Set
    End Property


    ' And Unshadowed Path Length

    Public Function pathl(ByVal v_RTParameters As Scene.RT_Parameters,
                          ByVal X As Single, ByVal Y As Single,
                          Optional ByRef CSampler As Sampler = Nothing,
                          Optional ByRef LSampler As Sampler = Nothing) As RTColor

        ' Traces one Metropolis sample at screen position (X, Y). It builds the camera ray,
        ' optionally through the lens, then the camera path with GeneratePath, and the light part
        ' with Lbidir or Lpath. GetRTColor sums the path, and the color goes into the RTColor slot
        ' that matches the first vertex type. CSampler and LSampler must be MetroSampler6i. The
        ' result is Null when GeneratePath keeps no vertex.
        Dim P0 As Point3D, P1 As Point3D
        Dim oLightRay As LightRay
        Dim pixCL As RTColor

        g_Time_Shader.Start()

        Dim RTRay As Ray
        Dim cLength As Integer, lLength As Integer

        Dim cPath() As PathVertex, lightPath() As PathVertex

        ' P0 is the ray direction and P1 the origin, as New Ray(P1, P0) below shows.
        v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, P0, P1)
        P0.Normalize()

        If (DepthOfField) Then
            ' Depth of field reads the lens sample from camera sampler slot 0, so mutations move
            ' the lens position as well.
            Dim xP = CType(CSampler, MetroSampler6i).value(0).Lens
            RTRay = Get_DOFSample(P0, xP)
        Else
            RTRay = New Ray(P1, P0, Ray.RayType.Screen)
        End If

        ' Room for Round(MaxDepth×1.25)+1 vertices. GeneratePath trims the array to the vertices
        ' it keeps.
        ReDim cPath(CInt(Math.Round(MaxDepth * 1.25!)))

        cLength = GeneratePath(v_RTParameters, False, ColorF.One, RTRay, cPath, CType(CSampler, MetroSampler6i))

        ' GeneratePath returns the last index, so the +1 turns it into a count. It is undone
        ' before GetRTColor.
        cLength += 1

        ' A path that is only an environment hit has no surface to light, so no light path is
        ' traced.
        If Not (cPath.Length = 1 AndAlso cPath(0).RType = Ray.RayType.Environment) Then

            ReDim lightPath(CInt(Math.Round(MaxDepth * 1.25!)))

            ' The light and the emission point come from slot 0 of the light sampler.
            oLightRay = GetDirectLightRay(v_RTParameters, CType(LSampler, MetroSampler6i), 0)

            ' Only with a light and a valid PDF
            If oLightRay.Color > ColorF.Zero And oLightRay.PDF > 0.0! Then

                If Bidirectional = False Then
                    Lpath(v_RTParameters, cPath, cLength, CType(LSampler, MetroSampler6i), oLightRay)
                Else

                    lLength = -1

                    ' The light path starts from the chosen emission ray with the light color as
                    ' throughput.
                    lLength = GeneratePath(v_RTParameters, True, oLightRay.Color, oLightRay.Ray, lightPath, CType(LSampler, MetroSampler6i))

                    lLength += 1

                    Lbidir(v_RTParameters, cPath, cLength, lightPath, lLength, CType(LSampler, MetroSampler6i), oLightRay)

                End If

            End If

        End If

        Dim myColor As ColorF = ColorF.Zero

        ' Back to the last-vertex index that GetRTColor and the checks below expect.
        cLength -= 1

        If cLength >= 0 Then

            'sum the ray
            GetRTColor(cLength, cPath, myColor, oLightRay)

            ' The first vertex type selects the slot: diffuse into the first color slot,
            ' reflection into the second, environment into the third, refraction into the fourth.
            ' Other types leave pixCL at its default value.
            Dim myAttribute As Ray.RayType = cPath(0).RType

            Select Case myAttribute
                Case Ray.RayType.Diffuse
                    pixCL = New RTColor(myColor, ColorF.Zero, ColorF.Zero, ColorF.Zero,
                                        cPath(0).Opacity, 1.0!, 0.0!, Ray.RayType.Diffuse)

                Case Ray.RayType.Reflect
                    pixCL = New RTColor(ColorF.Zero, myColor, ColorF.Zero, ColorF.Zero,
                                        cPath(0).Opacity, 1.0!, 0.0!, Ray.RayType.Reflect)

                Case Ray.RayType.Refraction
                    ' A refraction result is never reported as exact zero.
                    If (myColor = ColorF.Zero) Then myColor = ColorF.NearZero

                    pixCL = New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, myColor,
                                        cPath(0).Opacity, 1.0!, 0.0!, Ray.RayType.Refraction)

                Case Ray.RayType.Environment
                    pixCL = New RTColor(ColorF.Zero, ColorF.Zero, myColor, ColorF.Zero,
                                        cPath(0).Opacity, 1.0!, 0.0!, Ray.RayType.Environment)

                Case Else

            End Select

        End If

        ' -1 means no vertex was kept, which callers see as Null. The bootstrap in Precalc skips
        ' such results.
        If cLength = -1 Then
            pixCL = RTColor.Null
        ElseIf cLength = -2 Then
            pixCL = RTColor.Zero
        End If

        g_Time_Shader.Stop()

        Return pixCL

    End Function

    ''' <summary>
    ''' For each usable camera vertex, adds direct-light samples to its DirectVertices. It first
    ''' samples the chosen light directly, subject to the DirectLightChannel rule. At a non-specular
    ''' vertex it also joins every non-specular light-path vertex. GetRTColor later sums these
    ''' entries.
    ''' </summary>
    Public Sub Lbidir(ByVal v_RTParameters As Scene.RT_Parameters,
                        ByRef cameraPath() As PathVertex,
                        ByVal cameraPathLength As Integer,
                        ByRef lightPath() As PathVertex,
                        ByVal lightPathLength As Integer,
                        ByRef LightSampler As MetroSampler6i,
                        ByVal LightChoose As LightRay)

        'Bool for direct case
        Dim bWasLastVertexSpecular As Boolean = True
        Dim bIsLight_n1_AlsoSpecular As Boolean = True

        ' S0(j) is 1 if light vertex j is specular and 0 otherwise. It lowers the divisor of the
        ' connection weight below.
        Dim S0(lightPathLength - 1) As Integer

        For j = 0 To lightPathLength - 1
            If lightPath(j).specularBounce Then S0(j) += 1
        Next

        For i = 0 To cameraPathLength - 1

            ' A new list each call, so contributions from an earlier path cannot accumulate.
            cameraPath(i).DirectVertices = New List(Of PathVertex)

            With cameraPath(i)

                If .RType <> Ray.RayType.Environment Then

                    If (.objRenderSession IsNot Nothing) Then

                        Dim PosC As Point3D = .objRenderSession.P
                        Dim NC As Point3D = .objRenderSession.N

                        ' bIsLight_n1_AlsoSpecular still holds the state of vertices 0..i-1. With
                        ' DirectLightChannel on, vertex 0 is skipped, and so is any vertex reached
                        ' only through specular bounces.
                        If (DirectLightChannel = False) Or (bIsLight_n1_AlsoSpecular = False) Then

                            Dim bidirectionalC = New PathVertex(cameraPath(i))

                            .DirectVertices.Add(GetDirectLightsSample(bidirectionalC, i, LightChoose))

                        End If

                        bWasLastVertexSpecular = .specularBounce
                        ' Stays True only while every vertex so far has been specular. The first
                        ' diffuse vertex turns it False for good.
                        bIsLight_n1_AlsoSpecular = bIsLight_n1_AlsoSpecular And bWasLastVertexSpecular

                        If (.specularBounce = False) Then

                            Dim DirectVertex As PathVertex

                            For j = 0 To lightPathLength - 1

                                With lightPath(j)
                                    ' The two sides of the Xor cannot both hold. So the test
                                    ' passes for any non-environment light vertex, and for an
                                    ' environment vertex only when EnvironmentHowLight is set. In
                                    ' both cases the vertex needs a render session.
                                    If ((.RType <> Ray.RayType.Environment) Xor ((.RType = Ray.RayType.Environment) And (EnvironmentHowLight = True))) AndAlso Not (.objRenderSession Is Nothing) Then
                                        Dim PosL As Point3D = .objRenderSession.P
                                        Dim NL As Point3D = .objRenderSession.N
                                        If Not (.specularBounce) Then

                                            DirectVertex = New PathVertex
                                            ' The light vertex's Alpha, the throughput carried
                                            ' from the light, is passed as the light color of the
                                            ' connection.
                                            DirectVertex.Color = getDirectBidirectional(cameraPath(i),
                                                                                        lightPath(j),
                                                                                        .Alpha,
                                                                                        PosC, NC, PosL, NL, LightChoose)

                                            ' Connection weight 1/(j+1-S0(j)). Light vertex 0 gets
                                            ' weight 1, and vertex 3 with S0(3) = 0 gets 0.25.
                                            Dim w As Single = (1.0!) / (j + 1 - S0(j))
                                            ' The Sample.PDF field carries this weight. GetRTColor
                                            ' multiplies Color by it and by PDFChoose.
                                            DirectVertex.Sample.PDF = (w * LightChoose.PDF)

                                            cameraPath(i).DirectVertices.Add(DirectVertex)

                                        End If
                                    End If

                                End With

                            Next

                        End If

                    End If

                End If

            End With

        Next

    End Sub

    ''' <summary>
    ''' Unidirectional counterpart of Lbidir. Each usable camera vertex gets only a direct sample of
    ''' the chosen light, under the same DirectLightChannel rule.
    ''' </summary>
    Public Sub Lpath(ByRef v_RTParameters As Scene.RT_Parameters,
                     ByRef cameraPath() As PathVertex,
                     ByVal cameraPathLength As Integer,
                     ByRef LightSampler As MetroSampler6i,
                     ByVal LightChoose As LightRay)

        'Bool for direct case
        Dim bWasLastVertexSpecular As Boolean = True
        Dim bIsLight_n1_AlsoSpecular As Boolean = True

        For i = 0 To cameraPathLength - 1

            cameraPath(i).DirectVertices = New List(Of PathVertex)

            With cameraPath(i)

                If (.objRenderSession IsNot Nothing) And (.RType <> Ray.RayType.Environment) Then

                    If (DirectLightChannel = False) Or (bIsLight_n1_AlsoSpecular = False) Then

                        Dim Data2 = New PathVertex(cameraPath(i))

                        .DirectVertices.Add(GetDirectLightsSample(Data2, i, LightChoose))

                    End If

                    bWasLastVertexSpecular = .specularBounce
                    bIsLight_n1_AlsoSpecular = bIsLight_n1_AlsoSpecular And bWasLastVertexSpecular

                End If

            End With

        Next

    End Sub

    Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters,
                                             ByVal X As Single, ByVal Y As Single,
                                             Optional ByRef Sampler As Sampler = Nothing,
                                             Optional ByRef Sampler2 As Sampler = Nothing) As RTColor

        ' Delegates to pathl, so scanline callers get the same path estimate.
        Dim color = pathl(v_RTParameters, X, Y, Sampler, Sampler2)

        Return color

    End Function

    ''' <summary>
    ''' The shadow test stops 0.1 × 1.1 = 0.11 short of the light vertex. A distance of 5.0 is
    ''' tested as 4.89.
    ''' </summary>
    Private Property BidirectionalIncreaseFactor As Single = 1.1!


    ''' <summary>
    ''' Contribution of joining camera vertex VC to light vertex VL. It multiplies the diffuse BRDF
    ''' at both ends (each scaled by 1+nSpecularComponents), the light vertex color map, the
    ''' geometry term and LightColor. It returns zero when either BRDF is zero or the shadow test
    ''' returns zero, and is capped at LightColor.
    ''' </summary>
    Private Function getDirectBidirectional(ByRef VC As PathVertex,
                                            ByRef VL As PathVertex,
                                            ByVal LightColor As ColorF,
                                            ByVal pc As Point3D, ByVal nc As Point3D,
                                            ByVal pl As Point3D, ByVal nl As Point3D,
                                            ByVal LightChoose As LightRay) As ColorF

        Dim D As Point3D = (pl - pc).NormalizeFun()

        Dim LightRayD As Ray = Ray.GetRayByNewDirection(pc, D, Ray.RayType.Shadow)
        Dim LightLength As Single = (pl - pc).Length

        LightLength = CSng(LightLength - (0.1! * BidirectionalIncreaseFactor))

        Dim LightShadow As ColorF = ColorF.Zero

        ' The camera-side BRDF is evaluated first. When it is zero, the light-side BRDF and the
        ' shadow ray are skipped.
        Dim BRDF_Diffuse As ColorF = BRDFD(VC.objRenderSession, VC.objRenderSession.Ray.D, -D, CType(VC.objRenderSession.Instance.Material, Material.Surface).BRDFD)

        BRDF_Diffuse *= CSng(1 + VC.nSpecularComponents)

        If BRDF_Diffuse <> ColorF.Zero Then

            Dim BRDF_Diffuse_sh As ColorF = BRDFD(VL.objRenderSession, VL.objRenderSession.Ray.D, D, CType(VL.objRenderSession.Instance.Material, Material.Surface).BRDFD)
            BRDF_Diffuse_sh *= CSng(1 + VL.nSpecularComponents)

            BRDF_Diffuse_sh *= VL.objRenderSession.Instance.Material.ColorMap.Get_Value(VL.objRenderSession)

            If BRDF_Diffuse_sh <> ColorF.Zero Then

                LightShadow = RT_GetLightShadow(VC.objRenderSession, Nothing, LightRayD, LightLength, VC.objRenderSession.Depth + 1, True)

                If LightShadow <> ColorF.Zero Then

                    ' The length is not allowed below the light radius, which bounds G for very
                    ' close vertices. With radius 0.5, a length of 0.1 is taken as 0.5.
                    If LightLength < LightChoose.Radius Then LightLength = LightChoose.Radius

                    ' G = |nc·D| × |nl·D| / length². Cosines 1 and 0.5 at length 2 give 0.125.
                    Dim G As Single = ((Math.Abs(nc.DOT(D)) * Math.Abs(nl.DOT(D))) / (LightLength * LightLength))

                    LightShadow = BRDF_Diffuse * G * BRDF_Diffuse_sh * LightColor

                    ' Capped with ColorF's > comparison, so one connection cannot exceed the light
                    ' color.
                    If (LightShadow > LightColor) Then LightShadow = LightColor

                End If

            End If
        End If


        Return LightShadow

    End Function

    ''' <summary>
    ''' Evaluates objBRDFD for view V and light L on a clone of the session, so r_RenderSession
    ''' keeps its own V and L.
    ''' </summary>
    Private Function BRDFD(ByRef r_RenderSession As RenderSession,
                           ByVal V As Point3D,
                           ByVal L As Point3D,
                           ByVal objBRDFD As BRDF.BaseBRDFD) As ColorF

        Dim oRS As RenderSession = r_RenderSession.Clone()
        oRS.V = V
        oRS.L = L

        Return objBRDFD.BRDFS(oRS)

    End Function

    ''' <summary>
    ''' When True, GetRTColor applies the BRDF of the next diffuse vertex to a diffuse-to-diffuse
    ''' step.
    ''' </summary>
    Private Property bMutual As Boolean = True

    ''' <summary>
    ''' Sums a traced path from its last vertex back to the first, so each vertex scales the light
    ''' arriving from the vertices after it. Diffuse vertices add their DirectVertices and multiply
    ''' by their vertex color, reflections multiply by theirs, Direct vertices add their color, and
    ''' environment or emitter vertices add their color. For example, a reflection with vertex color
    ''' 0.8 in front of an environment of 2 gives 2 × 0.8 = 1.6.
    ''' </summary>
    Private Sub GetRTColor(ByRef iLength As Integer,
                           ByRef path() As PathVertex,
                           ByRef myColor As ColorF,
                           ByVal LightChoose As LightRay)

        myColor = ColorF.Zero

        If iLength >= 0 Then

            For a = iLength To 0 Step -1

                Select Case path(a).RType

                    Case Ray.RayType.Diffuse

                        ' For two diffuse vertices in a row, the accumulated color is first scaled
                        ' by the later vertex's BRDF, evaluated with its outgoing direction passed
                        ' as both V and L.
                        If bMutual AndAlso a + 1 <= iLength AndAlso path(a + 1).RType = Ray.RayType.Diffuse Then
                            Dim oRS As RenderSession = path(a + 1).objRenderSession
                            If oRS.Instance IsNot Nothing Then
                                Dim oSurface As Material.Surface = CType(oRS.Instance.Material, Material.Surface)
                                If oSurface IsNot Nothing Then
                                    Dim oBRDF As ColorF = BRDFD(oRS, path(a + 1).newRay.D, path(a + 1).newRay.D, oSurface.BRDFD)
                                    myColor *= oBRDF
                                End If
                            End If
                        End If

                        If path(a).DirectVertices IsNot Nothing Then
                            For Each oVertex As PathVertex In path(a).DirectVertices
                                ' Each stored contribution counts as Color × weight × PDFChoose.
                                ' With weight 0.5 and PDFChoose 4, a contribution of 0.1 adds 0.2.
                                myColor += oVertex.Color * oVertex.Sample.PDF * LightChoose.PDFChoose
                            Next
                        End If

                        myColor *= path(a).getVertexColor()

                    Case Ray.RayType.Reflect

                        myColor *= path(a).getVertexColor()

                    Case Ray.RayType.Refraction

                        If path(a).objRenderSession IsNot Nothing AndAlso path(a).objRenderSession.Ray IsNot Nothing Then
                            ' Only a refraction inside the medium past the first vertex
                            ' attenuates, by (1 - color): a color of 0.3 keeps 70%.
                            If path(a).objRenderSession.Ray.Inside AndAlso a > 0 Then
                                myColor *= (ColorF.One - path(a).Color)
                            End If
                        End If

                    Case Ray.RayType.Direct

                        myColor += path(a).getVertexColor()

                    Case Ray.RayType.Environment

                        ' Environment already sampled as a light from a diffuse vertex
                        If Not (EnvironmentHowLight AndAlso a - 1 >= 0 AndAlso path(a - 1).RType = Ray.RayType.Diffuse) Then
                            ' A zero color is replaced by NearZero, so the hit still shows as
                            ' non-empty.
                            If path(a).Color = ColorF.Zero Then
                                myColor += ColorF.NearZero
                            Else
                                myColor += path(a).Color
                            End If
                        End If

                End Select

            Next

        End If

    End Sub

    ''' <summary>
    ''' Traces a path into path(), one vertex per hit. Each vertex gets a render session, a
    ''' bump-adjusted normal and one lobe chosen by GetBRDFsCoefficients from the sampler. The
    ''' sampled lobe direction becomes the next ray. Emitters, misses and non-surface hits end the
    ''' path. It returns the index of the last kept vertex after trimming the array, or -1 when none
    ''' is kept.
    ''' </summary>
    Private Function GeneratePath(ByVal v_RTParameters As Scene.RT_Parameters,
                                  ByVal bLightPath As Boolean,
                                  ByVal Alpha As ColorF,
                                  ByVal RTRay As Ray,
                                  ByRef path() As PathVertex,
                                  ByRef Sampler As MetroSampler6i,
                                  Optional ByVal v_bFromScanRT As Boolean = False) As Integer

        Dim CoeffD As Single, CoeffS As Single, CoeffT As Single
        Dim bD As Boolean, bS As Boolean, bT As Boolean

        ' Sampler position before the bounce, stored as oldI on the vertex that this bounce
        ' produces.
        Dim PrevI As Integer = Sampler.i
        Dim CurrentRay As Ray = RTRay
        Dim OldRay As Ray = Ray.Zero

        path(0).I = Sampler.i
        path(0).Opacity = ColorF.One

        Dim oRS As RenderSession = New RenderSession
        Dim LightColor As ColorF = ColorF.Null
        Dim bOnlySpecular As Boolean = True
        Dim Depth As Integer = -1

        For Depth = 0 To path.Length - 1

            ' Every vertex stores the same Alpha: ColorF.One for camera paths and the light color
            ' for light paths.
            path(Depth).Alpha = Alpha

            Dim oIP As IntersectionPoint = Nothing

            PrevI = Sampler.i

            Dim oMaterial As Material.BaseMaterial

            Try
                ' A traversal exception is logged and the current vertex is dropped by stepping
                ' Depth back before leaving the loop.
                oIP = v_RTParameters.Scene.CheckIntersection(CurrentRay)
            Catch ex As System.Exception
                Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                Depth -= 1
                Exit For
            End Try

            oMaterial = Nothing
            If oIP.Instance IsNot Nothing Then oMaterial = oIP.Instance.Material

            oRS = New RenderSession
            oRS.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, oIP.Instance, oMaterial, CurrentRay, Sampler)
            oRS.Intersections = oIP.IntersectionCount
            ' Session depth is vertex index + 1. Lobe and BSDF choices therefore read sampler
            ' slots from 1 upward, while slot 0 holds the screen, lens and light values.
            oRS.Depth = Depth + 1
            oRS.V = CurrentRay.D
            oRS.V.Normalize()
            oRS.SubIndex = oIP.SubIndex

            Ray.AddRay(CurrentRay.Type)

            ' The hit distance is stored on the previous vertex, the one whose ray produced this
            ' hit.
            If Depth > 0 Then path(Depth - 1).Distance = oIP.Distance

            If oRS.Instance IsNot Nothing Then

                oRS.N = oIP.N
                oRS.N.Normalize()
                oRS.NOld = oRS.N
                oRS.P = oIP.P

                RTRay.Length = oIP.Distance

                Dim oSurface As Material.Surface = TryCast(oMaterial, Material.Surface)

                If oSurface IsNot Nothing Then

                    Dim bInside As Boolean
                    Dim Opacity As ColorF, SpecularColorMapValue As ColorF, ColorMapValue As ColorF
                    Dim bLight As Boolean
                    Dim oBump As Map.Bump
                    Dim BumpN As Point3D

                    ' Bump only applies when the map has intensity and a linked input. The
                    ' perturbed normal is renormalized, and NOld keeps the unbumped one.
                    If oSurface.BumpMap.Intensity > 0.0! Then
                        oBump = oSurface.BumpMap
                        If oBump.InConnectionLinked IsNot Nothing Then
                            BumpN = oBump.Get_Value(oRS)
                            oRS.N += BumpN
                            oRS.N.Normalize()
                        End If
                        oBump = Nothing
                    End If

                    bInside = False

                    ' Only partly transparent materials track inside and outside. If the normal
                    ' faces along the ray the hit is outside; otherwise inside is Not Pair of the
                    ' intersection count. Inside hits flip the normal.
                    If oMaterial.OpacityMap.Intensity < 1.0! Then
                        If oRS.N.DOT(oRS.Ray.D) > 0.0! Then
                            bInside = False
                        Else
                            bInside = Not Pair(oRS.Intersections)
                        End If
                        oRS.Ray.Inside = bInside
                        If bInside Then oRS.N.Invert()
                    End If

                    Opacity = ColorF.Null
                    SpecularColorMapValue = ColorF.Null
                    ColorMapValue = ColorF.Null

                    GetBRDFsCoefficients(oSurface, oRS, CoeffD, CoeffS, Opacity, CoeffT, bD, bS, bT, SpecularColorMapValue, ColorMapValue)

                    bLight = False

                    ' An emitter ends the path only when neither the previous vertex nor the
                    ' incoming ray is diffuse. Diffuse bounces reach emitters through the
                    ' direct-light samples instead.
                    If oSurface.LightMap.Intensity > 0.0! Then
                        If Depth > 0 Then
                            If path(Depth - 1).RType <> Ray.RayType.Diffuse AndAlso CurrentRay.Type <> Ray.RayType.Diffuse Then
                                bLight = True
                            End If
                        ElseIf CurrentRay.Type <> Ray.RayType.Diffuse Then
                            bLight = True
                        End If
                    End If

                    path(Depth).Opacity = Opacity

                    ' Diffuse
                    If bD Then

                        bOnlySpecular = False

                        ' The diffuse session's ray runs along -N, with V facing back along it,
                        ' before the direction is sampled.
                        Dim DiffuseRay As Ray = Ray.GetRayByNewDirection(oRS, -oRS.N, Ray.RayType.Diffuse)
                        Dim oRSD As RenderSession = oRS.Clone()
                        oRSD.P = DiffuseRay.O
                        oRSD.V = -DiffuseRay.D
                        oRSD.Ray = DiffuseRay

                        Dim NDiffuse As Point3D = oRS.N
                        Dim oBrdfSamplesD As New Material.Surface.RTBrdfSamples(1, NDiffuse)

                        Get_BrdfDSamples(oRSD, oSurface.BRDFD, oBrdfSamplesD)

                        path(Depth).objRenderSession = oRS
                        path(Depth).Sample = oBrdfSamplesD.Samples(0)
                        path(Depth).RType = Ray.RayType.Diffuse
                        path(Depth).I = Sampler.i

                        ' A zero PDF means no direction could be sampled. PathWrong then trims the
                        ' path back to its last diffuse vertex and rewinds the sampler.
                        If path(Depth).Sample.PDF > 0.0! Then
                            OldRay = CurrentRay
                            CurrentRay = Ray.GetRayByNewDirection(oRSD, path(Depth).Sample.Sample, Ray.RayType.Diffuse)
                            path(Depth).newRay = CurrentRay
                            path(Depth).oldRay = OldRay
                            path(Depth).oldI = PrevI
                            path(Depth).cosAltezza = (-CurrentRay.D).DOT(oRS.N)
                        Else
                            PathWrong(Depth, path, Sampler)
                            Exit For
                        End If

                    End If

                    ' Restores the normal flipped for an inside hit, so the transmission and
                    ' specular code sees the original orientation.
                    If bInside Then oRS.N.Invert()

                    ' Transmission
                    If bT Then

                        Dim IOR As Single = oSurface.IORMap.Get_Value(oRS)
                        Dim RefractionRay As Ray = Ray.GetRefractionRay(oRS, IOR)

                        ' From outside, the refraction direction is sampled from the BTDF. From
                        ' inside, the ray simply follows the refraction ray with PDF 1.
                        If Not oRS.Ray.Inside Then

                            Dim oRST As RenderSession = oRS.Clone()

                            If Not oRST.Ray.Inside Then
                                oRST.V = -RefractionRay.D
                                oRST.N = -RefractionRay.D
                            End If

                            oRST.Ray = RefractionRay

                            Dim NRefraction As Point3D = oRST.N
                            Dim oBrdfSamplesT As New Material.Surface.RTBrdfSamples(1, NRefraction)

                            Get_BrdfSamples(oRST, CType(oSurface.BTDF, BRDF.iBRDFS), oBrdfSamplesT)

                            path(Depth).objRenderSession = oRS
                            path(Depth).Sample = oBrdfSamplesT.Samples(0)
                            path(Depth).RType = Ray.RayType.Refraction
                            path(Depth).Color = Opacity
                            path(Depth).I = Sampler.i

                            If path(Depth).Sample.PDF > 0.0! Then
                                OldRay = CurrentRay
                                CurrentRay = Ray.GetRayByNewDirection(oRST, path(Depth).Sample.Sample, Ray.RayType.Refraction)
                                path(Depth).newRay = CurrentRay
                                path(Depth).oldRay = OldRay
                                path(Depth).oldI = PrevI
                                path(Depth).cosAltezza = (-CurrentRay.D).DOT(oRS.N)
                            Else
                                PathWrong(Depth, path, Sampler)
                                Exit For
                            End If

                        Else

                            path(Depth).objRenderSession = oRS
                            path(Depth).Sample = New BRDF.SampleType(RefractionRay.D, 1.0!)
                            path(Depth).RType = Ray.RayType.Refraction
                            path(Depth).I = Sampler.i
                            path(Depth).Color = Opacity

                            OldRay = CurrentRay
                            CurrentRay = RefractionRay
                            path(Depth).newRay = CurrentRay
                            path(Depth).oldRay = OldRay
                            path(Depth).oldI = PrevI
                            path(Depth).cosAltezza = (-CurrentRay.D).DOT(oRS.N)

                        End If

                    End If

                    ' Specular
                    If bS Then

                        Dim ReflectionRay As Ray = Ray.Reflection(oRS)

                        ' If the reflection about the bumped normal has a positive dot with the
                        ' unbumped normal NOld, it is recomputed about NOld, and N is restored
                        ' afterwards.
                        If ReflectionRay.D.DOT(oRS.NOld) > 0.0! Then
                            Dim tmpN As Point3D = oRS.N
                            oRS.N = oRS.NOld
                            ReflectionRay = Ray.Reflection(oRS)
                            oRS.N = tmpN
                        End If

                        Dim oRSS As RenderSession = oRS.Clone()
                        oRSS.Ray = ReflectionRay

                        Dim NReflection As Point3D = oRS.N
                        Dim oBrdfSamplesS As New Material.Surface.RTBrdfSamples(1, NReflection)

                        Get_BrdfSamples(oRSS, CType(oSurface.BRDFS, BRDF.iBRDFS), oBrdfSamplesS)

                        path(Depth).objRenderSession = oRS
                        path(Depth).Sample = oBrdfSamplesS.Samples(0)
                        path(Depth).RType = Ray.RayType.Reflect
                        path(Depth).I = Sampler.i

                        If path(Depth).Sample.PDF > 0.0! Then
                            OldRay = CurrentRay
                            CurrentRay = Ray.GetRayByNewDirection(oRSS, path(Depth).Sample.Sample, Ray.RayType.Reflect)
                            path(Depth).newRay = CurrentRay
                            path(Depth).oldRay = OldRay
                            path(Depth).oldI = PrevI
                            path(Depth).cosAltezza = (-CurrentRay.D).DOT(oRS.N)
                        Else
                            PathWrong(Depth, path, Sampler)
                            Exit For
                        End If

                    End If

                    ' Emission
                    If bLight Then

                        ' And binds tighter than Or here. Emission is kept if DirectLightChannel
                        ' is off, or if Depth > 0 and some earlier vertex was diffuse. Otherwise
                        ' the vertex is dropped, because the pre-pass already holds that light.
                        If Not DirectLightChannel Or Depth > 0 And Not bOnlySpecular Then
                            LightColor = oSurface.LightMap.Get_Value(oRS)
                            path(Depth).I = Sampler.i
                            path(Depth).objRenderSession = oRS
                            path(Depth).Color = LightColor
                            ' Emitters are stored as Environment-type vertices, so GetRTColor adds
                            ' their color like an environment hit.
                            path(Depth).RType = Ray.RayType.Environment
                            Exit For
                        End If

                        Depth -= 1
                        Exit For

                    End If

                    ' No lobe and no emission, for example after Russian roulette: the path is
                    ' trimmed back to its last diffuse vertex.
                    If Not bD And Not bS And Not bT And Not bLight Then
                        path(Depth).I = Sampler.i
                        PathWrong(Depth, path, Sampler)
                        Exit For
                    End If

                Else

                    ' A hit without a Surface material ends the path as a Direct vertex with
                    ' NearZero color.
                    path(Depth).I = Sampler.i
                    path(Depth).Color = ColorF.NearZero
                    path(Depth).RType = Ray.RayType.Direct
                    Exit For

                End If

            Else

                ' A light path that misses the scene just ends.
                If bLightPath Then Exit For

                ' Same rule as for emitters: a camera miss adds the environment, or the background
                ' color when no map is connected. The miss is dropped when the pre-pass already
                ' holds it.
                If Not DirectLightChannel Or Depth > 0 And Not bOnlySpecular Then

                    If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                        LightColor = v_RTParameters.BackGroundColor
                    Else
                        LightColor = v_RTParameters.Scene.EnvironmentMap.Get_Value(oRS)
                    End If

                    path(Depth).objRenderSession = oRS
                    path(Depth).Color = LightColor
                    path(Depth).RType = Ray.RayType.Environment
                    Exit For

                End If

                Depth -= 1
                Exit For

            End If

        Next

        ' When the loop runs to the end, Depth equals path.Length, so it is pulled back to the
        ' last valid index.
        If Depth > path.Length - 1 Then Depth = path.Length - 1

        ' Trims the array so its length matches the returned index + 1.
        ReDim Preserve path(Depth)

        Return Depth

    End Function

    ''' <summary>
    ''' Moves length back to the last diffuse vertex at or before it, or to -1 if there is none. It
    ''' then rewinds the sampler by the steps used since that vertex. With Sampler.i 7 and path(2).I
    ''' 4 it calls BackSteps(3), so the next mutation reuses those entries.
    ''' </summary>
    Private Sub PathWrong(ByRef length As Integer, ByVal path() As PathVertex, ByRef Sampler As MetroSampler6i)

        Dim lastDiffuse As Integer = -1

        For i = length To 0 Step -1
            If path(i).RType = Ray.RayType.Diffuse Then
                lastDiffuse = i
                Exit For
            End If
        Next

        length = lastDiffuse

        If length >= 0 Then
            Sampler.BackSteps(Sampler.i - path(length).I)
        End If

    End Sub

    ''' <summary>
    ''' Collects visible, renderable, samplable instances whose Surface material has a light map
    ''' with positive intensity. When EnvironmentHowLight is set and an environment map is
    ''' connected, it also adds the environment with intensity above 1e-9. myEnvMap is rebuilt only
    ''' when the connection hash changes or onChanged clears m_EnvMapPrecalc.
    ''' </summary>
    Private Function GetDirectLights(ByVal v_RTParameters As Scene.RT_Parameters) As DirectLight()

        Dim lights As New List(Of DirectLight)

        For Each oInstance As BaseInstance In v_RTParameters.Scene.Objects
            With oInstance
                If .Visible AndAlso .CanRender AndAlso .CanRenderScanline AndAlso
                   .Shape IsNot Nothing AndAlso .Shape.CanSample AndAlso
                   .Material IsNot Nothing AndAlso TypeOf .Material Is Material.Surface AndAlso
                   CType(.Material, Material.Surface).LightMap.Intensity > 0.0! Then

                    lights.Add(New DirectLight(oInstance, CType(.Material, Material.Surface), oInstance.Shape))

                End If
            End With
        Next

        ' A stale environment instance is disposed before deciding whether to build a new one.
        If Not m_EnvMapPrecalc AndAlso myEnvMap IsNot Nothing Then
            myEnvMap.Dispose()
            myEnvMap = Nothing
        End If

        If EnvironmentHowLight Then

            If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing Then

                If m_EnvMapConnHashCode <> v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection.GetHashCode() Then
                    m_EnvMapPrecalc = False
                    m_EnvMapConnHashCode = v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection.GetHashCode()
                End If

                If Not m_EnvMapPrecalc Then

                    m_EnvMapPrecalc = True

                    ' Creating the environment instance is wrapped in the undo manager's LockPush
                    ' and UnLockPush.
                    Dim UndoLock As Integer = Undo.UndoModule.g_UndoManager.LockPush()

                    If myEnvMap IsNot Nothing Then
                        myEnvMap.Dispose()
                        myEnvMap = Nothing
                    End If

                    myEnvMap = New Instance.Environment(v_RTParameters.Scene.EnvironmentMap)

                    Undo.UndoModule.g_UndoManager.UnLockPush(UndoLock)

                End If

                If myEnvMap.Intensity() > 0.000000001! Then
                    lights.Add(New DirectLight(myEnvMap, Nothing, Nothing))
                End If

            Else
                m_EnvMapPrecalc = False
            End If

        Else
            m_EnvMapPrecalc = False
        End If

        Return lights.ToArray()

    End Function

    Public Property EnvironmentHowLight As Boolean = True

    ''' <summary>
    ''' Weights each surface light by intensity × area × Pi. The environment gets the sum of the
    ''' others, so with other lights present it is picked half the time. Lights of power 3 and 1
    ''' plus the environment give probabilities 3/8, 1/8 and 1/2. When the surface lights sum to
    ''' zero, the environment entry stays 0.
    ''' </summary>
    Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D

        Dim nLights As Integer = m_DirectLights.Count
        Dim lightPower(nLights - 1) As Single
        Dim maxArea As Single = 1.0!
        Dim totalPower As Single
        Dim maxPower As Single

        For Each oLight In m_DirectLights
            Dim area As Single = oLight.objInstance.Shape.Area(oLight.objInstance)
            If area > maxArea Then maxArea = area
        Next

        totalPower = 0.0!
        maxPower = 0.0!

        For i = 0 To nLights - 1
            Dim oInstance As BaseInstance = m_DirectLights(i).objInstance
            If Not TypeOf oInstance Is Instance.Environment Then
                Dim intensity As Single = CType(oInstance.Material, Material.Surface).LightMap.Intensity
                lightPower(i) = CSng(intensity * oInstance.Shape.Area(oInstance) * modCommons.Pi)
                totalPower += lightPower(i)
                maxPower = Math.Max(maxPower, lightPower(i))
            End If
        Next

        ' The environment gets the same weight as all the other lights
        If totalPower > 0.0! Then
            For i = 0 To nLights - 1
                If TypeOf m_DirectLights(i).objInstance Is Instance.Environment Then
                    lightPower(i) = totalPower
                    Exit For
                End If
            Next
        End If

        Return New Distribution.Distribution1D(lightPower, nLights)

    End Function

    ''' <summary>
    ''' Chooses a light from the sampler's light value and builds its emission ray. With no lights
    ''' it returns an empty LightRay whose PDF is 0, and pathl then skips light transport. With a
    ''' single light, index 0 is used with probability 1.
    ''' </summary>
    Private Function GetDirectLightRay(ByVal v_RTParameters As Scene.RT_Parameters,
                                       ByRef LightSampler As MetroSampler6i,
                                       ByVal VertexIndex As Integer) As LightRay

        Dim LightID As Integer
        Dim lightPdf As Single = 1.0!

        If m_DirectLights.Length = 0 Then
            Return New LightRay
        End If

        Dim oLightRay As LightRay

        If m_DirectLights.Length > 1 Then
            Dim u As Single = LightSampler.value(VertexIndex).Light
            LightID = m_lightDistribution.SampleDiscrete(u, lightPdf)
        End If

        oLightRay = RT_GetDirectLightRay(v_RTParameters, LightSampler, LightID, VertexIndex)

        If oLightRay.PDF <= 0.0! Then
            oLightRay.Color = ColorF.Zero
        Else
            ' Inverse selection probability: a light picked with probability 0.25 gets PDFChoose
            ' 4. GetRTColor multiplies by it to stay unbiased.
            oLightRay.PDFChoose = 1.0! / lightPdf
            oLightRay.Instance = m_DirectLights(LightID).objInstance
        End If

        Return oLightRay

    End Function

    Public Property TrueLightRadius As Boolean = True

    ''' <summary>
    ''' Samples a point on light LID and returns a LightRay whose ray starts there along the sampled
    ''' normal. Color is area × emission for surface lights, and Radius is half the shape width or
    ''' half the transformed size. For the environment, the sampled color is scaled by its Area and
    ''' divided by the constant shown.
    ''' </summary>
    Private Function RT_GetDirectLightRay(ByVal v_RTParameters As Scene.RT_Parameters,
                                          ByRef LightSampler As MetroSampler6i,
                                          ByVal LID As Integer,
                                          ByVal VertexIndex As Integer) As LightRay

        Dim oLightRay As New LightRay

        Dim objInstance As BaseInstance = m_DirectLights(LID).objInstance
        Dim objMaterial As Surface = m_DirectLights(LID).objMaterial
        Dim objShape As BaseShape = m_DirectLights(LID).objShape

        Dim LightColor As ColorF = ColorF.Zero

        Dim oSample As Shape.SampleType = Get_LightSample(v_RTParameters.ViewPort.Camera, LightSampler, objInstance, VertexIndex, LightColor)

        If oSample.PDF > 0.0! Then

            oLightRay.Ray = New Ray(oSample.Sample, oSample.N, Ray.RayType.Direct)

            Dim oRS As New RenderSession
            oRS.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, objInstance, objMaterial, oLightRay.Ray, LightSampler)
            oRS.Intersections = 0
            oRS.Depth = 0
            oRS.P = oSample.Sample
            oRS.N = oSample.N
            oRS.Ray = Ray.GetRayByNewDirection(oRS, oSample.N, Ray.RayType.Direct)
            oRS.V = oRS.Ray.D
            oRS.V.Normalize()
            oRS.Ray.N = oSample.N
            oRS.Ray.P = oSample.Sample

            oLightRay.Ray = oRS.Ray

            If TypeOf objInstance Is Instance.Environment Then
                oLightRay.Color = CType(objInstance, Instance.Environment).Area() * LightColor
                oLightRay.Color /= 12.566371!
                ' The environment's radius is set to 2.0E+9, the same distance at which its sample
                ' point is placed.
                oLightRay.Radius = 2.0E+9!
                oLightRay.EnvMapType = True
            Else
                Dim EmissionColor As ColorF = objMaterial.LightMap.Get_Value(oRS)
                oLightRay.Color = objShape.Area(objInstance) * EmissionColor
                If TrueLightRadius Then
                    oLightRay.Radius = CSng(objShape.MaxWidth(objInstance) * 0.5)
                Else
                    oLightRay.Radius = CSng(objInstance.TransformedSize.Length() * 0.5)
                End If
                oLightRay.EnvMapType = False
            End If

            oLightRay.PDF = oSample.PDF
            oLightRay.ID = LID

        End If

        Return oLightRay

    End Function

    ''' <summary>
    ''' Uses the sampler's Direct value at VertexIndex. The environment gives a direction, with its
    ''' PDF inverted and axes remapped. A surface light gives a point and normal in world space with
    ''' PDF 1.
    ''' </summary>
    Protected Function Get_LightSample(ByVal objCamera As BaseCamera,
                                       ByRef LightSampler As MetroSampler6i,
                                       ByVal objLightInstance As BaseInstance,
                                       ByVal VertexIndex As Integer,
                                       ByRef LightColor As ColorF) As Shape.SampleType

        Dim oSample As MetroSampler6i.SampleType = LightSampler.value(VertexIndex)
        Dim newDir As Point3D
        Dim newDirPDF As Single

        If TypeOf objLightInstance Is Instance.Environment Then

            LightColor = CType(objLightInstance, Instance.Environment).Sample_Li(oSample.Direct, newDir, newDirPDF)
            newDirPDF = 1 / newDirPDF

            ' Reorders the axes to (X, Z, -Y), then the camera transform puts the direction into
            ' scene space.
            newDir = New Point3D(newDir.X, newDir.Z, -newDir.Y)
            newDir = objCamera.Get_TransformNormal(newDir)

            ' The environment sample sits 2.0E+9 units out along the direction, with its normal
            ' pointing back.
            Return New Shape.SampleType(newDir * 2.0E+9!, -newDir, newDirPDF)

        Else

            Dim myRand(1) As Single
            myRand(0) = oSample.Direct.X
            myRand(1) = oSample.Direct.Y

            Dim NColided As Point3D
            Dim PColided As Point3D

            objLightInstance.Shape.Sample(New PointF2D(myRand(0), myRand(1)), NColided, PColided, objLightInstance, Nothing)

            PColided = objLightInstance.Get_TransformPoint(PColided)
            NColided = objLightInstance.Get_TransformNormal(NColided)

            Return New Shape.SampleType(PColided, NColided, 1.0!)

        End If

    End Function

    ''' <summary>
    ''' 1/(4π), about 0.0796.
    ''' </summary>
    Public Function UniformSpherePdf() As Single
        Return CSng(1 / (4 * Math.PI))
    End Function

    ''' <summary>
    ''' Samples the path's chosen light at a diffuse vertex. When light arrives, the stored PDF is
    ''' turned into a weight: multiplied by the average BRDF for the incoming and light directions
    ''' and divided by |cos|. A PDF of 1, a BRDF average of 0.3 and a cosine of 0.5 give 0.6.
    ''' </summary>
    Private Function GetDirectLightsSample(ByRef DiffuseVertex As PathVertex,
                                           ByVal SamplerIndex As Integer,
                                           ByVal LightRay As LightRay) As PathVertex

        Dim oVertex As PathVertex = RT_GetDirectLightSample(DiffuseVertex.objRenderSession, LightRay.ID)

        oVertex.RType = Ray.RayType.Direct

        If oVertex.Color <> ColorF.Zero AndAlso oVertex.newRay IsNot Nothing AndAlso DiffuseVertex.oldRay IsNot Nothing Then

            Dim L As Point3D = -oVertex.newRay.D
            Dim cosTheta As Single = DiffuseVertex.objRenderSession.N.DOT(L)
            Dim pdf As Single = BRDFD(DiffuseVertex.objRenderSession, DiffuseVertex.oldRay.D, L, CType(DiffuseVertex.objRenderSession.Material, Material.Surface).BRDFD).Average()

            oVertex.Sample.PDF *= pdf / Math.Abs(cosTheta)

        End If

        Return oVertex

    End Function

    Public Property EnvMapDebug As Boolean
        Get
            ' Maps to the global flag g_bTestEnvMap.
            Return g_bTestEnvMap
        End Get
        Set(ByVal value As Boolean)
            g_bTestEnvMap = value
        End Set
    End Property

    ''' <summary>
    ''' Samples light LID from the vertex and casts a shadow ray. If light gets through, it
    ''' evaluates the emission at the light point by moving the session there for the call, then
    ''' restores it. The result is attenuated by both cosines and 4π·distance², scaled by area ×
    ''' emission, and capped at the emission.
    ''' </summary>
    Private Function RT_GetDirectLightSample(ByRef r_RenderSession As RenderSession, Optional ByVal LID As Integer = 0) As PathVertex

        Dim oVertex As New PathVertex

        Dim objInstance As BaseInstance = m_DirectLights(LID).objInstance
        Dim objMaterial As Surface = m_DirectLights(LID).objMaterial
        Dim objShape As BaseShape = m_DirectLights(LID).objShape

        Dim oRS As RenderSession = r_RenderSession.Clone()
        oRS.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)

        Dim ShapeSamples As New Shape.RTSamples(1)

        ' One sample is taken, from this session's sampler slot at its depth.
        Get_DirectLightSamples(oRS, oRS.P, objInstance, ShapeSamples)

        oVertex.objRenderSession = oRS
        oVertex.Sample.PDF = ShapeSamples.Samples(0).PDF
        oVertex.Sample.Sample = ShapeSamples.Samples(0).Sample

        If ShapeSamples.Samples(0).PDF > 0.0! Then

            Dim LightPoint As Point3D = ShapeSamples.Samples(0).Sample
            Dim LightDistance As Single = 0.0!
            Dim ShadowRay As Ray

            ' The environment is treated as infinitely far: the shadow ray follows the sampled
            ' direction with distance 2.0E+9.
            If TypeOf objInstance Is Instance.Environment Then
                ShadowRay = Ray.GetRayByNewDirection(r_RenderSession.P, ShapeSamples.Samples(0).N, Ray.RayType.Direct)
                LightDistance = 2.0E+9!
            Else
                ShadowRay = Ray.GetRayDirectLight(r_RenderSession, LightPoint, LightDistance, Ray.RayType.Direct)
            End If

            Dim LightDir As Point3D = ShadowRay.D

            Dim LightShadow As ColorF = RT_GetLightShadow(r_RenderSession, objInstance, ShadowRay, LightDistance, r_RenderSession.Depth + 1, True)

            If LightShadow <> ColorF.Zero Then

                oVertex.newRay = ShadowRay

                Dim oldP As Point3D = r_RenderSession.P
                Dim oldN As Point3D = r_RenderSession.N
                Dim oldNOld As Point3D = r_RenderSession.NOld
                Dim oldDepth As Integer = r_RenderSession.Depth
                Dim oldInstance As BaseInstance = r_RenderSession.Instance
                Dim oldMaterial As Material.BaseMaterial = r_RenderSession.Material

                ' The session is moved to the light point so the emission map sees the light
                ' surface. Every field changed here is restored just after the call.
                r_RenderSession.P = LightPoint
                r_RenderSession.N = ShapeSamples.Samples(0).N
                r_RenderSession.NOld = r_RenderSession.N
                r_RenderSession.Depth += 1
                r_RenderSession.Instance = objInstance

                Dim EmissionColor As ColorF

                If TypeOf objInstance Is Instance.Environment Then
                    r_RenderSession.V = LightDir
                    EmissionColor = CType(objInstance, Instance.Environment).EnvMap.Get_Value(r_RenderSession)
                Else
                    EmissionColor = objMaterial.LightMap.Get_Value(r_RenderSession)
                End If

                r_RenderSession.P = oldP
                r_RenderSession.N = oldN
                r_RenderSession.NOld = oldNOld
                r_RenderSession.Depth = oldDepth
                r_RenderSession.Instance = oldInstance
                r_RenderSession.Material = oldMaterial

                ' Distance falloff: with a light cosine of 1 at distance 2, the light is divided
                ' by 4π×4 ≈ 50.3.
                LightShadow = LightShadow * Math.Abs(ShapeSamples.Samples(0).N.DOT(ShadowRay.D)) / CSng(4 * Math.PI * LightDistance * LightDistance)
                LightShadow = LightShadow * Math.Abs(oRS.N.DOT(ShadowRay.D))

                If TypeOf objInstance Is Instance.Environment Then
                    LightShadow *= CType(objInstance, Instance.Environment).Area() * EmissionColor
                Else
                    LightShadow *= objShape.Area(objInstance) * EmissionColor
                End If

                If LightShadow > EmissionColor Then LightShadow = EmissionColor

            End If

            oVertex.Color += LightShadow

        End If

        Return oVertex

    End Function

#End Region

#Region " BRDF "

    ''' <summary>
    ''' Chooses one lobe for this hit from the sampler value ChooseBxDF at the session depth. D, S
    ''' and tIntensity first come from UseEnergyPreserving and are scaled to sum at most 1, and
    ''' whatever is left is absorption. After the choice, the chosen coefficient becomes 1 and the
    ''' others 0, and Russian roulette may cancel the choice at depth.
    ''' </summary>
    Public Overrides Sub GetBRDFsCoefficients(ByVal objMatSurface As Surface,
                                              ByVal r_RenderSession As RenderSession,
                                              ByRef D As Single,
                                              ByRef S As Single,
                                              ByRef T As ColorF,
                                              ByRef CoeffT As Single,
                                              ByRef bD As Boolean,
                                              ByRef bS As Boolean,
                                              ByRef bT As Boolean,
                                              ByRef SpecularColorMapValue As Color.ColorF,
                                              ByRef ColorMapValue As Color.ColorF)

        Dim reflectionIntensity As Single
        Dim drIntensity As Single
        Dim tIntensity As Single
        Dim D2 As Single
        Dim S2 As Single
        Dim SpecularColor As ColorF

        objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, reflectionIntensity, drIntensity, tIntensity, D2, S2, SpecularColor)

        Dim CoefficientsC As Single = D + S + tIntensity

        ' D 0.5, S 0.3 and t 0.4 sum to 1.2, so each is scaled by 1/1.2 to 0.417, 0.25 and 0.333.
        ' A ChooseBxDF of 0.5 then falls into specular, between 0.417 and 0.667.
        If CoefficientsC > 1.0! Then

            CoefficientsC = 1.0! / CoefficientsC
            D *= CoefficientsC
            S *= CoefficientsC
            tIntensity *= CoefficientsC

        End If

        Dim pdf As Single = 0.0!

        'Eventual translucency is cut from total
        Dim pdfT As Single = tIntensity

        Dim sample As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
        Dim ce As Single = sample.ChooseBxDF

        If ce < D Then ' diffuse

            bD = True
            bS = False
            bT = False

            S = 0.0! : pdf = D : CoeffT = 0.0! : D = 1.0!

        ElseIf ce < (D + S) Then ' specular

            bD = False
            bS = True
            bT = False

            D = 0.0! : pdf = S : CoeffT = 0.0! : S = 1.0!

        ElseIf ce < (D + S + pdfT) Then ' transparent

            bD = False
            bS = False
            bT = True

            ' pdfT is set to 1 before it is copied, so CoeffT ends as 1 for transmission.
            D = 0.0! : S = 0.0! : pdf = pdfT : pdfT = 1.0! : CoeffT = pdfT

        Else
            bD = False
            bS = False
            bT = False

            D = 0.0! : S = 0.0! : CoeffT = 0.0! : pdf = 0.0!

        End If

        'Russian roulette
        If pdf > 0.0! Then
            ' Past MaxDepth × DepthRRThreshold, the lobe survives only if the sampler's RR value
            ' is at most pdf × q, where q = Round(MaxDepth × threshold) / depth. MaxDepth 10 at
            ' depth 8 gives q = 5/8.
            If r_RenderSession.Depth > (MaxDepth * DepthRRThreshold) Or pdf <= 0.0! Then
                Dim q As Single = CInt(Math.Round(MaxDepth * DepthRRThreshold)) / r_RenderSession.Depth
                pdf *= q

                If sample.RR > pdf Then

                    bD = False
                    bS = False
                    bT = False

                    D = 0.0! : S = 0.0! : CoeffT = 0.0! : pdf = 0.0!

                End If

            End If

        End If


    End Sub

    ' BRDF Path with MIS
    Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.BaseBRDFD, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

        ' Samples a diffuse direction in the local frame built from GetXDir and N. The first
        ' attempt uses the sampler's BSDF value at this depth, and retries use RandUnit up to
        ' PDFTryDiffuse times. A successful retry is written back into the sampler so the chain
        ' can replay it. The final PDF is BRDF average / |N·direction|.
        Dim nn As Point3D = r_RenderSession.N
        Dim wi As Point3D = -r_RenderSession.V
        Dim RayD As Point3D = r_RenderSession.Ray.D

        Dim wo As Point3D, U As Point3D, V As Point3D

        Dim newDirPDF As Single, offset As Single

        Dim myRand(1) As Single

        U = v_BRDFS.GetXDir(r_RenderSession)
        V = nn * U

        Dim directionInsideIemin1 As Integer = 0

        Dim oS = CType(r_RenderSession.Sampler, MetroSampler6i)

        r_RenderSession.wo = Point3D.WorldToLocal(wi, U, V, nn)

        Do While (directionInsideIemin1 <= PDFTryDiffuse)

            If directionInsideIemin1 = 0 Then
                Dim sample = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
                myRand(0) = sample.BSDF.X
                myRand(1) = sample.BSDF.Y
            Else
                myRand(0) = RandUnit()
                myRand(1) = RandUnit()
            End If

            wo.Y = myRand(0)
            wo.Z = myRand(1)

            'BRDFS Sample
            BrdfSamples.Samples(0) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(wo.Y, wo.Z))


            With BrdfSamples.Samples(0)

                If .PDF > 0.0! Then

                    ' The local sample is mapped to world space and negated to match this engine's
                    ' ray convention.
                    .Sample = Point3D.LocalToWorld(.Sample, U, V, nn)
                    .Sample = -.Sample

                    offset = nn.DOT(.Sample)

                    newDirPDF = BRDFD(r_RenderSession, RayD, .Sample * -1.0!, v_BRDFS).Average

                    ' A BRDF average of 0.3 and a cosine of 0.6 give a PDF of 0.5.
                    .PDF = (newDirPDF / Math.Abs(offset))

                Else

                    .PDF = 0.0!

                End If


                If .PDF > 0.0! Then

                    ' store the retried random values in the sampler
                    If directionInsideIemin1 > 0 Then

                        Dim SampleID = oS.i

                        Dim value = oS.value(SampleID)

                        value.BSDF = New PointF2D(myRand(0), myRand(1))

                        oS.setValues(SampleID, value)

                    End If

                    ' Moves the counter past the limit so the loop ends after a success.
                    directionInsideIemin1 = PDFTryDiffuse + 1

                Else

                    directionInsideIemin1 += 1

                End If

            End With

        Loop

    End Sub

    ' BRDF Path with MIS BRDF in diffuse
    Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.iBRDFS, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

        ' Same retry scheme for reflection and transmission lobes, but the weight is BRDF average
        ' × |cos| / lobe PDF. Values 0.4, 0.5 and 2 give 0.1. When N·V ≤ 0 it returns PDF 0
        ' without sampling.
        Dim nn As Point3D = r_RenderSession.N
        Dim wi As Point3D = r_RenderSession.V

        Dim wo As Point3D, U As Point3D, V As Point3D

        Dim newDirPDF As Single, offset As Single

        Dim myRand(1) As Single

        If nn.DOT(wi) <= 0.0! Then
            BrdfSamples.Samples(0).PDF = 0.0!
            Exit Sub
        End If

        U = v_BRDFS.GetXDir(r_RenderSession)
        V = nn * U

        Dim directionInsideIemin1 As Integer = 0

        Dim oS = CType(r_RenderSession.Sampler, MetroSampler6i)
        Dim eType = r_RenderSession.Ray.Type
        r_RenderSession.wo = Point3D.WorldToLocal(wi, U, V, nn)

        Do While (directionInsideIemin1 <= PDFTryBRDF)

            If directionInsideIemin1 = 0 Then
                Dim sample = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
                myRand(0) = sample.BSDF.X
                myRand(1) = sample.BSDF.Y
            Else
                myRand(0) = RandUnit()
                myRand(1) = RandUnit()
            End If

            wo.Y = myRand(0)
            wo.Z = myRand(1)

            'BRDFS Sample
            BrdfSamples.Samples(0) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(wo.Y, wo.Z))


            With BrdfSamples.Samples(0)

                If .PDF > 0.0! Then

                    .Sample = Point3D.LocalToWorld(.Sample, U, V, nn)

                    offset = nn.DOT(.Sample)


                    ' V and L are set only for the BRDFS call and restored straight after, so the
                    ' caller's session keeps its own directions.
                    Dim tmpV = r_RenderSession.V
                    r_RenderSession.V = wi
                    Dim tmpL = r_RenderSession.L
                    r_RenderSession.L = .Sample * -1.0!

                    newDirPDF = v_BRDFS.BRDFS(r_RenderSession).Average

                    r_RenderSession.V = tmpV
                    r_RenderSession.L = tmpL

                    .PDF = (newDirPDF * Math.Abs(offset)) / .PDF
                Else

                    .PDF = 0.0!

                End If


                If .PDF > 0.0! Then

                    ' store the retried random values in the sampler
                    If directionInsideIemin1 > 0 Then

                        Dim SampleID = oS.i

                        Dim value = oS.value(SampleID)

                        value.BSDF = New PointF2D(myRand(0), myRand(1))

                        oS.setValues(SampleID, value)

                    End If

                    directionInsideIemin1 = PDFTryBRDF + 1

                Else

                    directionInsideIemin1 += 1

                End If

            End With

        Loop

    End Sub


    ' sample taken for each light

    Protected Overrides Sub Get_DirectLightSamples(ByRef r_RenderSession As RenderSession,
                                                   ByVal Origin As Point3D,
                                                   ByVal objLightInstance As BaseInstance,
                                                   ByRef ShapeSamples As RTSamples)
        ' Fills ShapeSamples with points on the light. The environment gives a single direction
        ' sample at 2e9. A surface light is sampled up to PDFTryDirect+1 times, and a point is
        ' kept with probability about its normal·direction toward the origin. On the last rejected
        ' try, the point is found by direction from the origin and jittered. The chosen random
        ' values are written back into the sampler.
        Dim numSample = ShapeSamples.SampleNumber
        Dim myRand(2 - 1) As Single

        Dim oS = CType(r_RenderSession.Sampler, MetroSampler6i)

        If TypeOf objLightInstance Is Instance.Environment Then

            Dim Sample = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)

            Dim newDir As Point3D
            Dim newDirPDF As Single

            CType(objLightInstance, Instance.Environment).Sample_Li(Sample.Direct, newDir, newDirPDF)
            newDirPDF = 1 / newDirPDF

            newDir = New Point3D(newDir.X, newDir.Z, -newDir.Y)

            newDir = r_RenderSession.Camera.Get_TransformNormal(newDir)

            ShapeSamples.Samples(0) = New Shape.SampleType(newDir * 2000000000.0!, newDir, newDirPDF)

        Else

            For i As Integer = 0 To numSample - 1
                Dim PDF As Integer = 0
                Dim O As Point3D = objLightInstance.Get_OriginPoint(Origin)
                ' Attempt 0 uses the sampler's Direct value at this depth, and later attempts use
                ' RandUnit.
                While PDF <= PDFTryDirect
                    If PDF = 0 And Not (oS Is Nothing) Then
                        Dim Sample = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
                        myRand(0) = Sample.Direct.X
                        myRand(1) = Sample.Direct.Y
                    Else
                        myRand(0) = RandUnit()
                        myRand(1) = RandUnit()
                    End If
                    Dim NColided As Point3D
                    Dim PColided As Point3D
                    objLightInstance.Shape.Sample(New PointF2D(myRand(0), myRand(1)), NColided, PColided, objLightInstance, Nothing)

                    Dim direction As Point3D = O - PColided
                    direction.Normalize()

                    Dim dot As Single = NColided.DOT(direction)

                    ' A point is rejected when its normal·direction is below a uniform random
                    ' value. Points facing away (dot ≤ 0) are always rejected, and a dot of 0.7
                    ' passes 70% of the time.
                    If dot < RandUnit() Then
                        If PDF >= PDFTryDirect Then
                            Dim uv As PointF2D

                            objLightInstance.Shape.SampleByDirection(O.NormalizeFun(), objLightInstance, NColided, PColided, uv)
                            myRand(0) = uv.X
                            myRand(1) = uv.Y

                            ' Jitter of up to ±0.05, wrapped back into [0,1]. 0.98 + 0.04 becomes
                            ' 0.02, and 0.02 - 0.05 becomes 0.97.
                            myRand(0) = myRand(0) + (CInt(If(RandUnit() > 0.5, 1, -1)) * (RandUnit() * 0.05))

                            If myRand(0) < 0 Then
                                myRand(0) = 1 + myRand(0)
                            End If
                            If myRand(0) > 1 Then myRand(0) = myRand(0) - 1

                            myRand(1) = myRand(1) + (CInt(If(RandUnit() > 0.5, 1, -1)) * (RandUnit() * 0.05))

                            If myRand(1) < 0 Then myRand(1) = 1 + (myRand(1))
                            If myRand(1) > 1 Then myRand(1) = myRand(1) - 1

                            Dim ValueID = oS.i
                            Dim ValueS = oS.value(ValueID)

                            ' The jittered values are stored in the sampler, so a later mutation
                            ' starts from this point.
                            ValueS.Direct = New PointF2D(myRand(0), myRand(1))

                            oS.setValues(ValueID, ValueS)

                            objLightInstance.Shape.Sample(New PointF2D(myRand(0), myRand(1)), NColided, PColided, objLightInstance, Nothing)
                            PColided = objLightInstance.Get_TransformPoint(PColided)
                            NColided = objLightInstance.Get_TransformNormal(NColided)

                            ShapeSamples.Samples(i) = New Shape.SampleType(PColided, NColided, 1.0!)

                        End If
                        PDF += 1
                    Else
                        PColided = objLightInstance.Get_TransformPoint(PColided)
                        NColided = objLightInstance.Get_TransformNormal(NColided)

                        'metro Sampler
                        If PDF > 0 And Not (oS Is Nothing) Then

                            Dim ValueID = oS.i
                            Dim ValueS = oS.value(ValueID)

                            ValueS.Direct = New PointF2D(myRand(0), myRand(1))

                            oS.setValues(ValueID, ValueS)

                        End If
                        ' Ends the attempt loop once a point is accepted.
                        PDF = PDFTryDirect + 1
                        ShapeSamples.Samples(i) = New Shape.SampleType(PColided, NColided, 1.0!)
                    End If
                End While
            Next
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Reconstruction filters for DrawSamples. None puts each sample into a single pixel without
    ''' the table.
    ''' </summary>
    Public Enum Filters
        None = 0
        CatmullRom = 1
        MitchellNetravali = 2
        Lanczos = 3
    End Enum

    ''' <summary>
    ''' Changing the filter rebuilds m_arFilter immediately, so the table must already have 10001
    ''' entries.
    ''' </summary>
    <Browsable(False)>
    Public Property Filter As Filters
        Get
            Return m_Filter
        End Get
        Set(ByVal value As Filters)
            m_Filter = value

            PrecalcFilter()
        End Set
    End Property
    Protected m_Filter As Filters
    Public m_arFilter() As Single

    ''' <summary>
    ''' Entry i holds the filter at i/10000. ApplyFilters doubles that, so the table covers
    ''' distances 0 to 2.
    ''' </summary>
    Private Sub PrecalcFilter()
        For i = 0 To 10000
            m_arFilter(i) = ApplyFilters(CSng(i / 10000))
        Next
    End Sub

    ''' <summary>
    ''' Evaluates the selected filter at X × 2. Only X in [0,1] is passed in, so the branches for
    ''' negative X are not reached from PrecalcFilter.
    ''' </summary>
    Private Function ApplyFilters(ByVal X As Single) As Single

        ApplyFilters = 0

        Select Case m_Filter

            Case Filters.CatmullRom
                X *= 2.0!
                If X < -2.0! Then
                    ApplyFilters = 0.0!
                ElseIf X < -1.0! Then
                    ApplyFilters = CSng(0.5! * (4.0! + X * (8.0! + X * (5.0! + X))))
                ElseIf X < 0.0! Then
                    ' Catmull-Rom peaks at 0.5 × 2 = 1 at distance 0 and falls to 0 at distance 2.
                    ApplyFilters = CSng(0.5! * (2.0! + X * X * (-5.0! - 3.0! * X)))
                ElseIf X < 1.0! Then
                    ApplyFilters = CSng(0.5! * (2.0! + X * X * (-5.0! + 3.0! * X)))
                ElseIf X < 2.0! Then
                    ApplyFilters = CSng(0.5! * (4.0! + X * (-8.0! + X * (5.0! - X))))
                End If

            Case Filters.MitchellNetravali

                X *= 2.0!

                ' Mitchell-Netravali pieces: at distance 0 the value is (16/3)/6 ≈ 0.889, and at
                ' distance 2 it is (-56/3 + 48 - 40 + 32/3)/6 = 0.
                If (X > 1.0!) Then
                    ApplyFilters = CSng((+(-7.0! / 3.0!) * X * X * X + (12.0!) * X * X + (-20.0!) * X + (32.0! / 3.0!)) * (1 / 6))
                Else
                    ApplyFilters = CSng(((7.0!) * X * X * X + (-12.0!) * X * X + (16.0! / 3.0!)) * (1 / 6))
                End If

            Case Filters.Lanczos

                X *= 2.0!

                ' Product of sin(X)/X and sin(3X)/(3X), defined as 1 at X = 0 to avoid dividing by
                ' zero.
                If X = 0.0! Then
                    ApplyFilters = 1.0!
                Else
                    Dim w As Single = CSng(Math.Sin(X * 3.0!) / (X * 3.0!))
                    ApplyFilters = CSng(Math.Sin(X) / X) * w
                End If


            Case Filters.None

                ApplyFilters = 1.0!

        End Select


    End Function

#Region " XML "
    ''' <summary>
    ''' Registers the current schema version with its inner schemas, loaded from the embedded
    ''' resources. A second, older version is registered with no resource manager.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))

        Dim oMainSchema As XML.SchemaType

        oMainSchema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3!, "")

        oMainSchema.InnerSchemas = New List(Of XML.SchemaType)
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, "bn"))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2!, ""))
        Schemas.Add(oMainSchema)

        'OBSOLETE
        oMainSchema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", Nothing, 1.2!, "")
        oMainSchema.InnerSchemas = New List(Of XML.SchemaType)
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, "bn"))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1.0!, ""))
        oMainSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1!, ""))
        Schemas.Add(oMainSchema)

    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)

        MyBase.WriteAttributes(Attributes)

    End Sub
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)

        MyBase.ReadAttributes(Attributes)

    End Sub
#End Region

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

    <Browsable(False)>
    Public ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
        Get
            ' Always False for this engine.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Smallest power of two at or above value, for value ≥ 1: 5 gives 8, 8 gives 8, and 1 gives 1.
    ''' </summary>
    Private Function RoundUpPow2(ByVal value As Integer) As Integer

        Dim v As Integer = value - 1
        Dim bits As Integer = 0

        While v <> 0
            bits += 1
            v >>= 1
        End While

        Return 1 << bits

    End Function

    ''' <summary>
    ''' Forces GetDirectLights to rebuild the environment light on the next Precalc.
    ''' </summary>
    Private Sub myEnvMap_onChanged() Handles myEnvMap.onChanged
        m_EnvMapPrecalc = False
    End Sub

#Region " Direct Lights "

    ''' <summary>
    ''' One entry of m_DirectLights. For the environment, objMaterial and objShape are Nothing, so
    ''' code that reads them first checks for Instance.Environment.
    ''' </summary>
    Private Structure DirectLight
        Public objInstance As BaseInstance
        Public objMaterial As Surface
        Public objShape As BaseShape

        Public Sub New(ByVal v_objInstance As BaseInstance, ByVal v_objMaterial As Surface, ByVal v_objShape As BaseShape)
            objInstance = v_objInstance
            objMaterial = v_objMaterial
            objShape = v_objShape
        End Sub
    End Structure

    Public Structure PathVertex

        'Alpha Color with Attenuation
        Public Alpha As ColorF

        Public objRenderSession As RenderSession
        Public Sample As BRDF.SampleType
        Public DirectVertices As List(Of PathVertex)
        Public Color As ColorF

        Public RType As Ray.RayType

        Public oldRay As Ray
        Public oldI As Integer

        'Local Sampler
        Public I As Integer

        Public newRay As Ray

        Public Opacity As ColorF
        Public Environment As ColorF

        ''' <summary>
        ''' Cosine between the new ray and the normal, set for each lobe in GeneratePath.
        ''' </summary>
        Public cosAltezza As Single

        ''' <summary>
        ''' Distance to the next hit, written when that hit is traced.
        ''' </summary>
        Public Distance As Single

        ''' <summary>
        ''' Cache for getVertexColor. A zero value is recomputed on every call.
        ''' </summary>
        Public VertexColor As ColorF

        Public nSpecularComponents As Integer

        ''' <summary>
        ''' Copies only the session and the two rays. Color, Sample and DirectVertices start empty,
        ''' so the copy is a clean base for a direct-light sample.
        ''' </summary>
        Public Sub New(ByVal v_PathVertex As PathVertex)
            objRenderSession = v_PathVertex.objRenderSession
            newRay = v_PathVertex.newRay
            oldRay = v_PathVertex.oldRay
        End Sub

        Public Sub New(ByVal v_objRenderSession As RenderSession)
            objRenderSession = v_objRenderSession
        End Sub


        ''' <summary>
        ''' Diffuse gives color map × Sample.PDF, and reflection gives specular color map ×
        ''' Sample.PDF. Direct and environment vertices return their stored Color. Other types
        ''' return the cached value as it stands.
        ''' </summary>
        Public Function getVertexColor() As ColorF

            If Not (VertexColor <> ColorF.Zero) Then
                'standard color
                Select Case RType
                    Case Ray.RayType.Diffuse
                        Dim c = objRenderSession.Instance.Material.ColorMap.Get_Value(objRenderSession)
                        VertexColor = c * (Sample.PDF)
                    Case Ray.RayType.Reflect
                        Dim c = CType(objRenderSession.Instance.Material, Material.Surface).SpecularColorMap.Get_Value(objRenderSession)
                        VertexColor = c * (Sample.PDF)
                    Case Ray.RayType.Direct
                        VertexColor = Color

                    Case Ray.RayType.Environment

                        VertexColor = Color

                End Select

            End If

            Return VertexColor

        End Function

        Public Function specularBounce() As Boolean

            ' Reflection and refraction count as specular. Lbidir uses this to decide which
            ' vertices may be joined.
            Return ((RType = Ray.RayType.Reflect) Or (RType = Ray.RayType.Refraction))

        End Function

    End Structure

    ''' <summary>
    ''' Result of choosing and sampling a light. ID indexes m_DirectLights, PDFChoose is the inverse
    ''' selection probability, and Radius is the lower bound on distance in the bidirectional
    ''' geometry term.
    ''' </summary>
    Public Structure LightRay
        Public ID As Integer
        Public Ray As Ray
        Public PDFChoose As Single
        Public PDF As Single
        Public Color As ColorF
        Public Instance As BELSAZO.Instance.BaseInstance
        Public Radius As Single
        Public EnvMapType As Boolean
    End Structure

#End Region

End Class

End Namespace
