' Renders an image by Metropolis sampling in which every path decision reads its random numbers
' from a MetroSampler5e. The class works with MonteCarlo's task scheduler. Precalc can first
' render direct light with a plain MonteCarlo engine. It then estimates ToneFactor from
' Halton-placed paths and builds one shuffled pixel order and sub-pixel offset per pass.
' getNextSamples only sizes each task. RenderSamples runs a Markov chain through GetMetroSamples,
' which traces paths with ScanRaytracing and GeneratePath and emits two weighted splats per step,
' and DrawSamples accumulates them and periodically rescales the viewport.
Imports BELSAZO.Engine.Render
Imports System.ComponentModel
Imports BELSAZO.Properties
Imports BELSAZO.Color
Imports BELSAZO.Exception
Imports BELSAZO.XML
Imports BELSAZO.Engine.AA
Imports BELSAZO.Shape
Imports BELSAZO.Engine.Render.MonteCarlo
Imports BELSAZO.Drawing
Imports BELSAZO.Material
Imports BELSAZO.Distribution
Imports BELSAZO.Engine
Imports BELSAZO.Engine.AA.Sampling
Imports BELSAZO.Instance
Imports BELSAZO.Map

Namespace Engine.Render


    ''' <summary>
    ''' The task counters m_SampleIndex, m_SamplesDone and m_SamplesDone2 are shared by
    ''' getNextSamples, RenderSamples and DrawSamples, so Precalc must reset them and build
    ''' m_ParametersForScreen before the first task is requested.
    ''' </summary>
    <Browsable(False)> Public Class MetropolisML3f
        Inherits MonteCarlo
        Implements IMetropolis

#Region "FlashContentEditor"

        ''' <summary>
        ''' Progress holder: DrawSamples advances its SamplePerPixel after each full screen of
        ''' consumed samples, and Precalc resets it once the bootstrap has finished.
        ''' </summary>
        <Browsable(False)> Public Property Status As AA.Sampling.RTStatus
        ''' <summary>
        ''' Exposed through IMetropolis.SaveBackUp; nothing else in this class reads it.
        ''' </summary>
        <Browsable(False)> Public Property SaveHDRBackUp As Boolean = True

#End Region

        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Set to True only while Precalc's luminance bootstrap loop runs, and back to False
        ''' afterwards.
        ''' </summary>
        Private m_BootStrap As Boolean = False
        Private _Mutual As Boolean
        Private _Bidirectional As Boolean
        Private m_MaxDepth As Integer
        ''' <summary>
        ''' Path length budget handed to every MetroSampler5e created here; the MaxDepth setter
        ''' keeps it at 1.25 times m_MaxDepth.
        ''' </summary>
        Private m_MaxDepth2 As Integer

        ''' <summary>
        ''' Viewport captured by Precalc; its ScreenSize drives the pixel counts and its
        ''' Multichannel receives the direct-light prepass.
        ''' </summary>
        Protected m_Viewport As Viewport
        ''' <summary>
        ''' Clip rectangle with Right and Down already reduced by one, passed to each
        ''' MetroSampler5e.
        ''' </summary>
        Protected m_RTClipArea As ClipArea

        ''' <summary>
        ''' Restores the defaults shared by the constructor and Clear: 100 samples per pixel
        ''' (Medium), MaxDepth 10, Mitchell–Netravali filtering, 10% of the pixels for the tone
        ''' bootstrap and a large-step probability of 0.4. Any failure is rethrown wrapped in the
        ''' engine's own exception type.
        ''' </summary>
        Private Sub Initialize()

            Try


                Me.m_Sampling = MonteCarlo.Sampling.Custom
                Me.Mutual = False
                ' Goes through the property so that m_MaxDepth2 is set as well, here to 12.
                Me.MaxDepth = 10

                m_Quality = New HaltonPresetsType(HaltonPresets.Medium)


                ' The table must exist before Filter is assigned, because the Filter setter fills
                ' indices 0 to 10000 at once.
                ReDim m_arFilter(10000)


                Filter = Filters.MitchellNetravali


                Me.Status = New RTStatus
                Me.ToneMapPercSamples = 0.1
                Me.LargeProb = 0.4
                Reset()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clears the base state first and then reapplies the defaults of Initialize, so any
        ''' settings changed on this engine are lost.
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
        ''' Reads the global ray error counter that Precalc zeroes at the start of each render.
        ''' </summary>
        <Browsable(False)> Public ReadOnly Property MSRayErrors As Integer
            Get
                Return modNow3D.g_MSRayErrors
            End Get
        End Property

        <Browsable(False)> Public Overrides Property AAEngine As BaseAAEngine
            Get
                Return MyBase.AAEngine
            End Get
            Set(ByVal Value As BaseAAEngine)
                MyBase.AAEngine = Value
            End Set
        End Property


#Region "Propriet??"

        <Browsable(False)> Public Overrides ReadOnly Property Diffusion() As ChannelAttributes
            Get
                Return Me.m_Diffusion
            End Get
        End Property

        <Browsable(False)> Public Overrides ReadOnly Property Reflection() As ChannelAttributes
            Get
                Return Me.m_Reflection
            End Get
        End Property

        <Browsable(False)> Public Overrides ReadOnly Property ReflectionInternal() As ChannelAttributes
            Get
                Return Me.m_ReflectionInternal
            End Get
        End Property

        <Browsable(False)> Public Overrides ReadOnly Property Refraction() As ChannelAttributes
            Get
                Return Me.m_Refraction
            End Get
        End Property

        <Browsable(False)> Public Overrides ReadOnly Property [Shadows]() As ChannelAttributes
            Get
                Return Me.m_Shadows
            End Get
        End Property


        <Browsable(False)> Public Overrides Property Mutual() As Boolean
            Get
                Return _Mutual
            End Get
            Set(ByVal Value As Boolean)
                Me._Mutual = Value
            End Set
        End Property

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

        Public Property Bidirectional() As Boolean
            Get
                Return Me._Bidirectional
            End Get
            Set(ByVal Value As Boolean)
                Me._Bidirectional = Value
            End Set
        End Property

        Public Overridable Property MaxDepth() As Integer
            Get
                Return Me.m_MaxDepth
            End Get
            Set(ByVal Value As Integer)

                ' Depth is kept between 0 and 100. The secondary budget becomes 1.25 times it,
                ' converted to Integer with round-to-even, so 10 gives 12 (12.5 rounds down to
                ' even) and 20 gives 25.
                Me.m_MaxDepth = Clamp(Value, 0, 100)
                'TENTATIVO PER MODIFICARE LINTERMEDIO - NEL DRAWING SUPERWOOT IL VALORE MAXDEPTH ORIGINALE E' TROPPO BASSO
                Me.m_MaxDepth2 = m_MaxDepth * 1.25
            End Set
        End Property

#End Region

#Region "Precalc & Precalc shoot here & Clear"

        ''' <summary>
        ''' Prepares a render in a fixed order: optional direct-light prepass, Metropolis reset,
        ''' luminance bootstrap for ToneFactor, then the counters and per-pass tables that
        ''' getNextSamples and RenderSamples rely on. If the prepass fails, control jumps to
        ''' Fine_Check and none of the later state is prepared.
        ''' </summary>
        Public Overrides Sub Precalc(v_RTParameters As Scene.RT_Parameters)

            MyBase.Precalc(v_RTParameters)
            modNow3D.g_MSPathWrong = 0
            modNow3D.g_MSRayErrors = 0

            ' Set by RunRendering or by the exception handler; True skips everything after the
            ' prepass.
            Dim bErr As Boolean = False
            m_Viewport = v_RTParameters.ViewPort
            Dim myClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea
            ' Right and Down are reduced by one so the bounds become inclusive; 800 by 600 gives
            ' columns 0–799 and rows 0–599.
            myClipArea.Right -= 1
            myClipArea.Down -= 1 'IL DOWN O RIGHT VANNO SOTTRATTI, E' PER QUESTO CHE MI TROVAVO IL PIXEL ERRATO E UNA RIGA DI PIXEL MANCANTE


            ' Multiplied as ULong so that large resolutions do not overflow; 800 by 600 gives
            ' 480000.
            Dim nPixels As ULong = CULng(m_Viewport.ScreenSize.X) * CULng(m_Viewport.ScreenSize.Y)
            Dim numSamples As Long = m_Quality.NumSamples


            ' Lights must be gathered before the CDF is built, because ComputeLightSamplingCDF
            ' reads m_DirectLights.
            Me.m_DirectLights = GetDirectLights(v_RTParameters)
            m_lightDistribution = ComputeLightSamplingCDF()

            ' With the direct-light channel on, direct lighting is rendered once by a separate
            ' MonteCarlo engine and kept in the channels; ScanRaytracing then empties the first
            ' diffuse vertex's direct samples so that this light is not added twice.
            If DirectLightChannel Then
                Dim myMonteCarlo As New MonteCarlo
                With myMonteCarlo
                    ' The helper engine does no diffuse bounces. Reflection, internal reflection,
                    ' refraction and shadows get half of MaxDepth but never less than 5, so
                    ' MaxDepth 16 gives 8 and MaxDepth 6 gives 5.
                    .Diffusion.MaxDepth = 0

                    .Reflection.MaxDepth = modCommons.QuickMax(Me.m_MaxDepth * 0.5, 5.0F)
                    CType(.Reflection, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(.Reflection, ChannelAttributes_MC).MaxSamples = 3

                    .ReflectionInternal.MaxDepth = modCommons.QuickMax(Me.m_MaxDepth * 0.5, 5.0F)
                    CType(.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3

                    .Refraction.MaxDepth = modCommons.QuickMax(Me.m_MaxDepth * 0.5, 5.0F)
                    CType(.Refraction, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(.Refraction, ChannelAttributes_MC).MaxSamples = 3

                    .TransmissionShadow = False
                    .Shadows.MaxDepth = modCommons.QuickMax(Me.m_MaxDepth * 0.5, 5.0F)
                    CType(.Shadows, ChannelAttributes_MC).BounceQuality = 0.3
                    CType(.Shadows, ChannelAttributes_MC).MaxSamples = 9

                    Dim mySampling As New AA.Sampling
                    With mySampling
                        ' Anti-aliasing of the prepass uses DirectLightNumSamples Halton samples
                        ' per pixel, 32 by default.
                        .Quality = New AA.Sampling.HaltonPresetsType(AA.Sampling.HaltonPresets.Custom, DirectLightNumSamples)
                        .Type = AA.Sampling.SamplingType.Halton
                    End With
                    .AAEngine = mySampling

                    Dim Params As New Scene.RT_Parameters(v_RTParameters, DirectCast(myMonteCarlo, BaseRenderEngine))
                    Try
                        ' Runs the whole helper render synchronously; an exception is logged and
                        ' also stops the render through v_RTParameters.Rendering.
                        v_RTParameters.Scene.RunRendering(Params, bErr)
                    Catch ex As System.Exception
                        BELSAZO.Exception.Exception.ErrorLog(ex)
                        bErr = True
                        v_RTParameters.Rendering = False
                    End Try
                    If bErr Then
                        GoTo Fine_Check
                    End If
                    ' The finished channels are copied into new HDR objects before ResetBuffer
                    ' clears the buffers, and are then installed as the direct-light channels.
                    Dim myOpacityChannelHDR As New HDR(v_RTParameters.Channels.OpacityChannelHDR)
                    Dim myDiffuseChannel As New HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                    Dim myReflectionChannel As New HDR(v_RTParameters.Channels.SpecularChannelHDR)
                    Dim myEmissionChannel As New HDR(v_RTParameters.Channels.EmissionChannelHDR)
                    Dim myRefractionChannel As New HDR(v_RTParameters.Channels.TransmissionChannelHDR)



                    'QUESTO ?? ANKOR DIVERSO, E' QUI CHE DEVO FARE IL RESET DEI BUFFER, IL RESET DELLE VARIABILI, DEL TONEMAP & CO
                    v_RTParameters.Channels.ResetBuffer(New System.Drawing.Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)
                    v_RTParameters.Channels.SetDirectLightChannels(myOpacityChannelHDR, myDiffuseChannel, myReflectionChannel, myEmissionChannel, myRefractionChannel)

                    ' Every pixel of the inclusive clip area is refreshed so that the prepass
                    ' result is shown before the Metropolis phase starts.
                    For i As Integer = myClipArea.Top To myClipArea.Down
                        For j As Integer = myClipArea.Left To myClipArea.Right
                            m_Viewport.Multichannel.RefreshValue(j, i, 1, 1, False)
                        Next
                    Next
                    m_Viewport.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)
                    m_Viewport.Get_ImageBuffer()

                    ' Lets the UI thread process pending messages so that the preview can be
                    ' painted.
                    Windows.Forms.Application.DoEvents()
                End With
            End If


            Dim f As Single
            ' The width and height stored here are also read when ParametersForScreen entries are
            ' built at the end of Precalc.
            Me.ResetMetropolis(m_Quality.NumSamples, m_Viewport.ScreenSize.X, m_Viewport.ScreenSize.Y)
            Me.m_RTClipArea = myClipArea
            m_BootStrap = True

            ' LargeProb is saved in f and written back after the bootstrap; 1/f also scales
            ' ToneFactor.
            f = LargeProb
            ToneFactor = 1.0!

            'ORA CHE HO CALCOLATO IN ML REPETITION RATE USO QUESTO PER OTTENERLO

            Dim Bootsize As Integer = ToneMapPercSamples * nPixels

            ' The bootstrap traces ToneMapPercSamples times the pixel count, e.g. 0.1 × 480000 =
            ' 48000 paths, and sums the luminance of those that return a non-null result.
            Dim LumeRadianceSum = 0.0F
            Dim Samples(2) As BELSAZO.Engine.AA.Sample

            Dim iRadianceSum = 0
            Dim Radiance As BELSAZO.Color.RTColor = RTColor.Zero

            ' Each bootstrap path starts at a Halton point in bases 2 and 3 scaled to the screen
            ' size, and is traced with its own fresh sampler.
            For index As Integer = 1 To Bootsize

                Me.ResetPixel()

                Radiance = RTColor.Zero

                ReDim Samples(2)
                Dim MS As New MetroSampler5e(m_MaxDepth2, Me.m_RTClipArea)
                Dim x = Halton(index, 2, 0) * v_RTParameters.ViewPort.ScreenSize.X
                Dim y = Halton(index, 3, 0) * v_RTParameters.ViewPort.ScreenSize.Y
                MS.setValues(0, New MetroSampler5e.SampleType(MetroSampler5e.SampleEnum.Screen, x, y))
                Dim value = MS.value(0)
                Dim X2 = value.Screen.X

                Dim Y2 = value.Screen.Y
                Dim PixelPositionBuffer2 As New PointF2D(X2, Y2)
                Radiance = Me.ScanRaytracing(v_RTParameters, PixelPositionBuffer2.pX, PixelPositionBuffer2.pY, MS)


                ' Null means GeneratePath left no vertex, so such paths neither add luminance nor
                ' count towards the mean.
                If Not Radiance.isNull Then

                    LumeRadianceSum += Radiance.ToColorF.Luminance
                    iRadianceSum += 1

                End If

            Next

            ' ToneFactor = mean luminance / NumSamples / LargeProb; for example, a mean of 2.0
            ' with 100 samples and 0.4 gives 2 / 100 × 2.5 = 0.05. With no usable result it stays
            ' 1.
            If iRadianceSum > 0 Then

                ToneFactor = ((LumeRadianceSum / iRadianceSum) / m_Quality.NumSamples) * (1 / f)

            End If
            m_BootStrap = False

            ' Restores LargeProb and resets the Metropolis state, the pixel state and the status,
            ' so that the bootstrap leaves no counts behind.
            LargeProb = f
            Me.ResetMetropolis(m_Quality.NumSamples, m_Viewport.ScreenSize.X, m_Viewport.ScreenSize.Y)
            Me.ResetPixel()
            Me.Status.Reset()

            Me.m_SampleIndex = 0
            m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
            ' Total budget of task samples: one per pixel per pass, e.g. 100 × 480000 = 48000000,
            ' held in ULong.
            Me.m_NumSamples = CULng(m_Quality.NumSamples) * CULng(m_DrawingNumPixel)
            Me.m_SamplesDone = 0
            Me.m_SamplesDone2 = 0

            ' Tasks per pass are the pixel count divided by NumSampleRefresh and rounded up;
            ' 480000 gives 24 and 486000 gives 25.
            Me.m_NumTasksForScreen = Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh)
            ' Entries 1 to NumSamples are filled, one per pass, and entry 0 stays empty because
            ' RenderSamples takes the pass as Ceiling(TaskIndex / tasks), which is at least 1 for
            ' positive task indices. Each entry holds width × height integers, so 100 passes at
            ' 480000 pixels hold 48 million.
            ReDim Me.m_ParametersForScreen(m_Quality.NumSamples)
            For i As Integer = 1 To m_Quality.NumSamples
                Me.m_ParametersForScreen(i) = New ParametersForScreen(i, width, height)
            Next
Fine_Check:
        End Sub


#End Region

#Region "NextSample & DrawSample"

        ''' <summary>
        ''' Pixels handled per task, and also the stride between the sample indices of consecutive
        ''' tasks within one pass.
        ''' </summary>
        Private m_NumSampleRefresh As Integer = 20000
        Public Property NumSampleRefresh() As Integer
            Get
                Return Me.m_NumSampleRefresh
            End Get
            Set(ByVal Value As Integer)
                Me.m_NumSampleRefresh = Value
            End Set
        End Property

        Private m_ParametersForScreen() As ParametersForScreen

        ''' <summary>
        ''' Large-step data for one pass: a two-dimensional sub-pixel offset and a shuffled order of
        ''' all pixel numbers, so that the large steps of one pass visit each pixel once.
        ''' </summary>
        Public Structure ParametersForScreen

            Public d() As Single
            Public largeStepPixelNum() As Integer

            Public Sub New(ByVal IDScreen As Integer, ByVal width As Integer, ByVal height As Integer)

                ' Two random scrambles make the offsets differ from one render to the next, while
                ' Sample02 still spreads them across passes.
                Dim scrambleLens(1) As UInteger
                scrambleLens(0) = RandUInteger()
                scrambleLens(1) = RandUInteger()

                ' Three slots are allocated, but Sample02 writes only d(0) and d(1), both in [0,
                ' 1).
                ReDim Me.d(2)
                Sample02(IDScreen, scrambleLens, Me.d)

                ' Builds the order 0 … width×height − 1 and lets Shuffle permute it;
                ' GetMetroSamples maps pixel p to column p Mod width and row p \ width.
                ReDim largeStepPixelNum(width * height - 1)

                For i As Integer = 0 To largeStepPixelNum.Length - 1
                    largeStepPixelNum(i) = i
                Next

                Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length, 1)

            End Sub

        End Structure


        Private m_NumTasksForScreen As Integer = 0


        ''' <summary>
        ''' Only sizes the next task: the returned samples sit at (0, 0) because RenderSamples picks
        ''' positions through the Metropolis chain. Task indices are read as 1-based, in repeating
        ''' groups of m_NumTasksForScreen tasks, with one group per pass.
        ''' </summary>
        Public Overrides Function getNextSamples(TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters) As AA.Sample()

            Dim workingArea = v_RTParameters.ViewPort.ClipArea
            workingArea.Right -= 1 'IL DOWN E RIGHT VANNO SOTTRATTI, E' PER QUESTO CHE MI TROVAVO IL PIXEL ERRATO E UNA RIGA DI PIXEL MANCANTE
            workingArea.Down -= 1 'METTEVO 800000 X 600000 E NON 799999 X 599999


            Dim nSamples As Integer = m_NumSampleRefresh

            ' The last task of each pass, whose TaskIndex is a multiple of the task count, takes
            ' the remaining pixels; 486000 pixels in 25 tasks leave 486000 − 20000 × 24 = 6000.
            If TaskIndex Mod m_NumTasksForScreen = 0 Then
                nSamples = m_DrawingNumPixel - m_NumSampleRefresh * (m_NumTasksForScreen - 1)
            End If

            ' Near the end of the budget the count is cut to what is left, never below zero; zero
            ' yields an empty array, since ReDim with upper bound −1 creates no elements.
            If m_SampleIndex + nSamples >= m_NumSamples Then
                nSamples = m_NumSamples - m_SampleIndex
                If nSamples < 0 Then nSamples = 0
            End If


            ReDim getNextSamples(nSamples - 1)

            For i As Integer = 1 To nSamples
                getNextSamples.SetValue(New AA.Sample(New PointF2D(0, 0)), i - 1)
            Next

            ' Advances the issued-sample cursor that the check above compares with m_NumSamples.
            m_SampleIndex += nSamples

        End Function


        ''' <summary>
        ''' Task samples issued by getNextSamples so far.
        ''' </summary>
        Private m_SampleIndex As ULong
        Private m_DrawingNumPixel As Integer
        Private m_NumSamples As ULong
        ''' <summary>
        ''' Task samples consumed by DrawSamples; it is reported as SampleIndex and decides when a
        ''' full screen is complete.
        ''' </summary>
        Private m_SamplesDone As ULong
        ''' <summary>
        ''' Number of weighted splats drawn so far; DrawSamples divides the budget by it when
        ''' normalising.
        ''' </summary>
        Private m_SamplesDone2 As ULong = 0

        ''' <summary>
        ''' Splats each weighted Metropolis result into the viewport. Once the consumed task samples
        ''' reach another full screen, or the whole budget, every pixel is rescaled.
        ''' </summary>
        Public Overrides Sub DrawSamples(v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As BELSAZO.Engine.AA.Sample, ByRef arSamplesOut() As BELSAZO.Engine.AA.Sample)

            With v_RTParameters.ViewPort.Multichannel

                For Each Sample In arSamplesOut

                    ' Without a filter the position is floored to its pixel; otherwise the
                    ' precomputed m_arFilter table spreads the value over the pixel's neighbours.
                    If Me.Filter = Filters.None Then
                        .AddValue(Math.Floor(Sample.Position.X), Math.Floor(Sample.Position.Y), Sample.OriginalColor, Sample.Weight, Sample.Weight2)
                    Else

                        .AddValue(Sample.Position.X, Sample.Position.Y, Sample.OriginalColor, m_arFilter, Sample.Weight, Sample.Weight2)

                    End If

                Next

                m_SamplesDone += arSamplesIn.Count
                m_SamplesDone2 += arSamplesOut.Count

                'SENZA LE DUE RIGHE SOTTO LA IMMAGINE RENDERIZZATA CON METROPOLIS ML3F E' INCOERENTE, A BLOCCHI
                If Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= Status.SamplePerPixel + 1 Or m_SamplesDone >= m_NumSamples Then
                    ' A refresh runs when floor(m_SamplesDone / pixels) passes
                    ' Status.SamplePerPixel, e.g. at 480000 and 960000 consumed samples for 480000
                    ' pixels. The scale ToneFactor × (m_NumSamples / m_SamplesDone2) allows for
                    ' the number of splats drawn: a budget of 48000000, 2400000 splats and
                    ' ToneFactor 0.05 give 0.05 × 20 = 1.
                    Dim iNumSamplesNorm = m_Quality.NumSamples
                    Dim Normalize As Single = ToneFactor * (m_NumSamples / m_SamplesDone2)
                    .RefreshAllValues(Normalize, iNumSamplesNorm, True)
                    Me.Status.IncSamplePerPixel()
                End If

            End With

        End Sub

#End Region

#Region "RenderSample"

        ''' <summary>
        ''' Emissive instances found by GetDirectLights in Precalc; positions in this array serve as
        ''' light IDs for the CDF and for RT_GetDirectLightSample.
        ''' </summary>
        Private m_DirectLights() As DirectLight

        ''' <summary>
        ''' Runs one Markov chain per task, whose sampler lives for the whole call and carries over
        ''' from sample to sample. For each requested sample it calls GetMetroSamples until one
        ''' returns True, so each input sample stands for exactly one large step plus the small
        ''' steps that come before it.
        ''' </summary>
        Public Overrides Sub RenderSamples(TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters, ByRef Samples() As BELSAZO.Engine.AA.Sample, ByRef Results() As BELSAZO.Engine.AA.Sample)

            ' The starting capacity assumes two splats per step and 1/LargeProb steps per sample,
            ' e.g. an upper bound of 20000 × 2 × 2.5 = 100000. The array doubles when it is
            ' exceeded and is trimmed at the end.
            ReDim Results(Samples.Count * 2 * (1 / LargeProb))

            Dim Radiance As AA.Sample() = {}

            Dim ResultIndex As Integer = -1

            ' GetMetroSamples replaces this sampler through its ByRef argument whenever a step is
            ' accepted.
            Dim sampler As New MetroSampler5e(m_MaxDepth2, Me.m_RTClipArea)

            Dim v_Position As PointF2D = Nothing
            Dim v_Radiance = RTColor.Zero
            Dim v_LumeRadiance As Single = 0
            Dim v_RadianceW As Single = 0

            ' Pass for this task: with 24 tasks per pass, tasks 1 to 24 use pass 1, tasks 25 to 48
            ' use pass 2, and so on.
            Dim ParameterScreenIndex As Integer = Math.Ceiling(TaskIndex / m_NumTasksForScreen)

            Dim d() = m_ParametersForScreen(ParameterScreenIndex).d
            Dim largeStepPixelNum() = m_ParametersForScreen(ParameterScreenIndex).largeStepPixelNum

            For i = 1 To Samples.Count

                ' Zero-based slot in the pass's pixel order: the task's position within the pass
                ' times NumSampleRefresh, plus i − 1, so the second task of a pass starts at
                ' 20000.
                Dim SampleIndex As Integer = i + m_NumSampleRefresh * ((TaskIndex - 1) Mod m_NumTasksForScreen)

                SampleIndex -= 1

                ' Once rendering has been stopped, the remaining samples produce no results.
                If v_RTParameters.Rendering Then

                    Dim RenderNextSample As Boolean = False

                    While RenderNextSample = False

                        ReDim Radiance(2)
                        RenderNextSample = GetMetroSamples(SampleIndex, largeStepPixelNum, d, v_RTParameters, Radiance, 0, sampler, v_Position, v_Radiance, v_LumeRadiance, v_RadianceW)


                        ' Slot 1 holds the current state's splat and slot 2 the candidate's; only
                        ' positive weights are kept, each with AA set to 1.
                        For s = 1 To 2
                            If Radiance(s).Weight > 0 Then
                                Radiance(s).OriginalColor.AA = 1
                                ResultIndex += 1
                                If ResultIndex > Results.Length - 1 Then ReDim Preserve Results(Results.Length * 2)
                                Results(ResultIndex) = Radiance(s)
                            End If
                        Next
                    End While

                End If

            Next

            ' Trims to the used length; when nothing was kept ResultIndex is −1 and the array
            ' becomes empty.
            ReDim Preserve Results(ResultIndex)

        End Sub

        ''' <summary>
        ''' Progress is reported from consumed task samples, not from drawn splats.
        ''' </summary>
        <Browsable(False)> Public Overrides ReadOnly Property SampleIndex As ULong
            Get
                Return m_SamplesDone
            End Get
        End Property

        <Browsable(False)> Public Overrides ReadOnly Property SampleNumber As ULong
            Get
                Return m_NumSamples
            End Get
        End Property

#End Region

#Region "ScanRaytracing"

        ''' <summary>
        ''' Traces one camera path at screen position (X, Y) with the sampler's random numbers and
        ''' returns its contribution in the RTColor slot that matches the first vertex type. It
        ''' returns RTColor.Null when GeneratePath yields −1, and RTColor.Zero when the direct-light
        ''' channel is on but the path has no diffuse vertex.
        ''' </summary>
        Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As RTColor

            Dim Dir As Point3D = Nothing
            Dim Pos As Point3D = Nothing

            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, Dir, Pos)

            Dir.Normalize()
            Dim RTray = New Ray(Pos, Dir, Ray.RayType.Screen)


            ' The upper bound is MaxDepth × 1.25 converted to Integer, so MaxDepth 10 gives 13
            ' slots; GeneratePath trims the array to the vertices it used.
            Dim Path(Me.MaxDepth * 1.25) As PathVertex
            Dim myColor As ColorF
            Dim path_Length As Integer = GeneratePath(v_RTParameters, RTray, Path, Sampler, False, False, False, 0, True)


            If path_Length >= 0 Then

                myColor = ColorF.Zero

                ' With the prepass in place, Metropolis only keeps light that arrives through a
                ' diffuse vertex; the first diffuse vertex loses its direct samples because the
                ' prepass already holds them.
                If Me.DirectLightChannel Then
                    Dim HasDiffuseVertex = False
                    For i As Integer = 0 To path_Length

                        If Path(i).RType = Ray.RayType.Diffuse Then
                            Path(i).DirectVertices.Clear()
                            HasDiffuseVertex = True
                            Exit For
                        End If

                    Next

                    If Not HasDiffuseVertex Then
                        path_Length = -2
                        Return RTColor.Zero
                    End If

                    If path_Length < 0 Then
                        Return RTColor.Zero
                    End If

                End If

                GetRTColor(path_Length, Path, myColor)


                ' Each vertex type fills a different slot of the RTColor, and refraction replaces
                ' an exact zero with NearZero. A first vertex of any other type falls through the
                ' Select, and the function returns Nothing.
                Select Case Path(0).RType
                    Case Ray.RayType.Diffuse
                        Return New RTColor(myColor, ColorF.Zero, ColorF.Zero, ColorF.Zero, Path(0).Opacity, 1, 0, Ray.RayType.Diffuse)
                    Case Ray.RayType.Reflect
                        Return New RTColor(ColorF.Zero, myColor, ColorF.Zero, ColorF.Zero, Path(0).Opacity, 1, 0, Ray.RayType.Reflect)
                    Case Ray.RayType.Refraction
                        If myColor = ColorF.Zero Then
                            myColor = ColorF.NearZero
                        End If
                        Return New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, myColor, Path(0).Opacity, 1, 0, Ray.RayType.Refraction)
                    Case Ray.RayType.Environment
                        Return New RTColor(ColorF.Zero, ColorF.Zero, myColor, ColorF.Zero, Path(0).Opacity, 1, 0, Ray.RayType.Environment)

                End Select


            ElseIf path_Length = -1 Then

                Return RTColor.Null
            ElseIf path_Length = -2 Then
                Return RTColor.Zero

            End If
            Return Nothing
        End Function

#End Region

#Region "GetRTColor"

        ''' <summary>
        ''' Combines the path from its last vertex back towards the camera. Emitters add their
        ''' colour; a diffuse vertex adds its light samples and then scales the total by its vertex
        ''' colour; reflection only scales. For [Diffuse, Environment E], i = 1 gives E, and i = 0
        ''' gives (E + Σ light × PDF) × diffuse colour × PDF.
        ''' </summary>
        Private Sub GetRTColor(ByRef iLength As Integer, ByRef path() As PathVertex, ByRef myColor As ColorF)

            myColor = ColorF.Zero


            'PATH LIGHT GOOD

            If iLength >= 0 Then

                Dim PathDirectLight(-1) As PathVertex

                For i As Integer = iLength To 0 Step -1

                    Select Case path(i).RType

                        Case Ray.RayType.Diffuse
                            'DirectLight CON PDF DEL DIFFUSE COLORATO
                            For Each LightVertx As PathVertex In path(i).DirectVertices
                                myColor += (LightVertx.Color * LightVertx.Sample.PDF)
                            Next
                            myColor *= path(i).getVertexColor

                        Case Ray.RayType.Reflect
                            myColor *= path(i).getVertexColor

                        Case Ray.RayType.Refraction


                            ' Refraction attenuates only when the vertex's ray is inside and the
                            ' vertex is not the first one: the colour is multiplied by one minus
                            ' the stored opacity, so an opacity of 0.3 lets 70% through. Otherwise
                            ' the colour passes unchanged.
                            If path(i).objRenderSession Is Nothing OrElse path(i).objRenderSession.Ray Is Nothing Then

                            ElseIf path(i).objRenderSession.Ray.Inside Then


                                If i > 0 Then
                                    myColor *= (ColorF.One - path(i).Color)
                                Else
                                    myColor = myColor
                                End If

                            Else
                                myColor = myColor
                            End If

                        ' A Direct vertex adds its vertex colour and its Environment colour, or
                        ' NearZero when Environment is exactly zero.
                        Case Ray.RayType.Direct
                            myColor += path(i).getVertexColor

                            If path(i).Environment = ColorF.Zero Then
                                myColor += ColorF.NearZero
                            Else
                                myColor += path(i).Environment
                            End If

                        ' Emitters and background add their colour, with NearZero in place of an
                        ' exact zero.
                        Case Ray.RayType.Environment

                            If path(i).Color = ColorF.Zero Then
                                myColor += ColorF.NearZero
                            Else
                                myColor += path(i).Color
                            End If


                        Case Else
                    End Select

                Next
            End If
        End Sub

#End Region

#Region "MetropolisGeneratePath"

        ''' <summary>
        ''' Builds the path vertex by vertex into Path and returns the last used index, or −1 when
        ''' no vertex remains. Each bounce takes one lobe from GetBRDFsCoefficients and samples it
        ''' with the sampler's numbers. The path ends on a light, a miss, a non-Surface material, an
        ''' absorbed or failed sample, or a traversal error. The force flags only affect the first
        ''' surface reached in this call.
        ''' </summary>
        Private Function GeneratePath(v_RTParameters As Scene.RT_Parameters, RTRay As Ray, ByRef Path As PathVertex(), ByRef Sampler As MetroSampler5e, Optional bForceDiffuse As Boolean = False, Optional bForceSpecular As Boolean = False, Optional bForceTransmission As Boolean = False, Optional v_IDOffset As Integer = 0, Optional ByVal v_bFromScanRT As Boolean = False) As Integer
            Dim I As Integer = Sampler.i
            'DirectLight - >Length & Pairs equals !!!


            Dim rRayType As Ray.RayType = Nothing
            Dim RayBase As Ray = RTRay
            Dim RayBaseOLD As Ray = Ray.Zero
            Dim index As Integer = 0
            Dim rPoint As Point3D
            Path(index).I = Sampler.i
            Path(0).Opacity = ColorF.One

            Dim myRenderSession As New RenderSession
            Dim myColor As ColorF = ColorF.Null
            Dim iLength As Integer = -1

            For index = 0 To Path.Length - 1
                Dim RTIntersection1 As New IntersectionPoint

                I = Sampler.i
                Try
                    ' On a traversal exception the current vertex is dropped by stepping index
                    ' back, and the path ends with what was already built.
                    RTIntersection1 = v_RTParameters.Scene.CheckIntersection(RayBase)
                Catch ex As System.Exception
                    BELSAZO.Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                    index -= 1
                    Exit For
                End Try

                Dim v_MatB As BaseMaterial = Nothing
                If Not RTIntersection1.Instance Is Nothing Then v_MatB = RTIntersection1.Instance.Material


                myRenderSession = New RenderSession
                myRenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, RTIntersection1.Instance, v_MatB, RayBase, Sampler)
                myRenderSession.Intersections = RTIntersection1.IntersectionCount

                ' Depth counts from 1 plus v_IDOffset; the per-depth sampler values and the
                ' Russian roulette below are both read with it.
                myRenderSession.Depth = index + 1 + v_IDOffset
                myRenderSession.V = RayBase.D
                myRenderSession.V.Normalize()
                myRenderSession.SubIndex = RTIntersection1.SubIndex
                Ray.AddRay(RayBase.Type)

                ' The hit distance is stored on the vertex that spawned this ray.
                If index > 0 Then Path(index - 1).Distance = RTIntersection1.Distance

                If Not myRenderSession.Instance Is Nothing Then

                    myRenderSession.N = RTIntersection1.N
                    myRenderSession.N.Normalize()
                    myRenderSession.NOld = myRenderSession.N
                    myRenderSession.P = RTIntersection1.P

                    RTRay.Length = RTIntersection1.Distance

                    Dim v_MatSurf As Surface = Nothing
                    v_MatSurf = TryCast(v_MatB, Surface)

                    If Not v_MatSurf Is Nothing Then
                        '##########################################
                        '               BUMP MAPPING 
                        '##########################################
                        If v_MatSurf.BumpMap.Intensity > 0.0F Then
                            Dim RRGBbuffer3 As Point3D
                            Dim ThisBumpMap3 As Bump = v_MatSurf.BumpMap
                            ' The shading normal is perturbed only when a bump node is linked;
                            ' NOld keeps the unperturbed normal for the reflection check further
                            ' down.
                            If Not ThisBumpMap3.InConnectionLinked Is Nothing Then
                                RRGBbuffer3 = ThisBumpMap3.Get_Value(myRenderSession)
                                myRenderSession.N += RRGBbuffer3
                                myRenderSession.N.Normalize()
                            End If
                            ThisBumpMap3 = Nothing
                        End If

                        '##########################################
                        '               REFRACTION
                        '##########################################
                        Dim myInside As Boolean = False
                        ' For partly transparent materials the side is worked out here. A normal
                        ' facing along the ray means outside; otherwise Pair applied to the
                        ' intersection count decides. When inside, the normal is flipped for the
                        ' diffuse step and flipped back after it.
                        If v_MatB.OpacityMap.Intensity < 1 Then
                            If myRenderSession.N.DOT(myRenderSession.Ray.D) > 0 Then

                                myInside = False
                            Else

                                myInside = Not Pair(myRenderSession.Intersections)
                            End If

                            myRenderSession.Ray.Inside = myInside
                            If myInside Then myRenderSession.N.Invert()
                        End If


                        Dim thisOpacity As ColorF = ColorF.Null
                        Dim thisReflection As ColorF = ColorF.Null
                        Dim thisRefraction As ColorF = ColorF.Null


                        Dim D, S, CoeffT As Single
                        Dim hasDiffuse, hasSpecular, hasTransmission As Boolean
                        ' Chooses at most one lobe. The chosen lobe's weight comes back as 1 and
                        ' the others as 0, and every flag can be False when the path is absorbed.
                        Me.GetBRDFsCoefficients(v_MatSurf, myRenderSession, D, S, thisOpacity, CoeffT, hasDiffuse, hasSpecular, hasTransmission, thisReflection, thisRefraction)

                        Dim hasLight As Boolean = False

                        ' Emission is counted only when neither the incoming ray nor the previous
                        ' vertex is diffuse, because diffuse vertices already gather emitters
                        ' through GetDirectLightsSample.
                        If v_MatSurf.LightMap.Intensity > 0 Then
                            If index > 0 Then
                                If Path(index - 1).RType <> Ray.RayType.Diffuse AndAlso RayBase.Type <> Ray.RayType.Diffuse Then
                                    hasLight = True
                                End If
                            Else
                                If RayBase.Type <> Ray.RayType.Diffuse Then
                                    hasLight = True
                                End If
                            End If
                        End If


                        ' Each force flag overrides the lobe when a different one was picked, and
                        ' it is cleared right after so that later bounces choose freely.
                        If bForceDiffuse AndAlso (hasSpecular Or hasTransmission) Then
                            hasDiffuse = True
                            hasSpecular = False
                            hasTransmission = False
                        End If


                        bForceDiffuse = False

                        If bForceSpecular AndAlso (hasDiffuse Or hasTransmission) Then
                            hasDiffuse = False
                            hasSpecular = True
                            hasTransmission = False
                        End If

                        bForceSpecular = False

                        If bForceTransmission AndAlso (hasSpecular Or hasDiffuse) Then
                            hasDiffuse = False
                            hasSpecular = False
                            hasTransmission = True
                        End If

                        bForceTransmission = False


                        Path(index).Opacity = thisOpacity

                        ' Diffuse step: the diffuse BRDF is sampled from a clone so that the
                        ' stored session keeps its own position and view, the path continues along
                        ' the sampled direction, and one light sample is attached. A zero PDF ends
                        ' the path through PathWrong.
                        If hasDiffuse Then
                            rRayType = Ray.RayType.Diffuse
                            Dim DRay As Ray = Ray.GetRayByNewDirection(myRenderSession, -myRenderSession.N, Ray.RayType.Diffuse)
                            Dim cloneRenderSession As RenderSession = myRenderSession.Clone()
                            cloneRenderSession.P = DRay.O
                            cloneRenderSession.V = -DRay.D
                            cloneRenderSession.Ray = DRay
                            Dim v_BrdfSamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, cloneRenderSession.N)

                            Me.Get_BrdfDSamples(cloneRenderSession, v_MatSurf.BRDFD, v_BrdfSamples)

                            Path(index).objRenderSession = myRenderSession
                            Path(index).Sample = v_BrdfSamples.Samples(0)
                            Path(index).RType = rRayType
                            Path(index).I = Sampler.i

                            If Path(index).Sample.PDF > 0 Then
                                RayBaseOLD = RayBase
                                RayBase = Ray.GetRayByNewDirection(cloneRenderSession, Path(index).Sample.Sample, Ray.RayType.Diffuse)
                                Path(index).newRay = RayBase
                                Path(index).oldRay = RayBaseOLD
                                Path(index).oldI = I

                                ' Cosine between the new direction and the shading normal, with
                                ' its sign flipped.
                                Path(index).cosAltezza = -RayBase.D.DOT(myRenderSession.N)

                                Path(index).DirectVertices = GetDirectLightsSample(myRenderSession, Path(index))
                            Else
                                Path(index).DirectVertices = New List(Of PathVertex)
                                PathWrong(index, Path, Sampler)
                                Exit For
                            End If

                        End If

                        If myInside Then myRenderSession.N.Invert()

                        'using IORMap:


                        '#########################################
                        '           REFRACTION
                        '#########################################


                        If hasTransmission Then


                            ' Transmission from outside samples the BTDF; from inside, the
                            ' refraction ray is followed as it is, with PDF 1. The vertex Color
                            ' stores the opacity that GetRTColor later uses for attenuation.
                            Dim _IOR As Single = v_MatSurf.IORMap.Get_Value(myRenderSession)
                            Dim Transmitted As Ray = Ray.GetRefractionRay(myRenderSession, _IOR)

                            If Not (myRenderSession.Ray.Inside) Then
                                Dim cloneRenderSession As RenderSession = myRenderSession.Clone()

                                If Not cloneRenderSession.Ray.Inside Then
                                    cloneRenderSession.V = -Transmitted.D
                                    cloneRenderSession.N = -Transmitted.D
                                End If
                                cloneRenderSession.Ray = Transmitted

                                Dim v_BrdfSamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, cloneRenderSession.N)
                                Me.Get_BrdfSamples(cloneRenderSession, v_MatSurf.BTDF, v_BrdfSamples)

                                Path(index).objRenderSession = myRenderSession
                                Path(index).Sample = v_BrdfSamples.Samples(0)
                                Path(index).RType = Ray.RayType.Refraction
                                Path(index).Color = thisOpacity
                                Path(index).I = Sampler.i

                                If Path(index).Sample.PDF > 0 Then
                                    RayBaseOLD = RayBase
                                    RayBase = Ray.GetRayByNewDirection(cloneRenderSession, Path(index).Sample.Sample, Ray.RayType.Refraction)
                                    Path(index).newRay = RayBase
                                    Path(index).oldRay = RayBaseOLD
                                    Path(index).oldI = I
                                    Path(index).cosAltezza = -RayBase.D.DOT(myRenderSession.N)

                                Else
                                    PathWrong(index, Path, Sampler)
                                    Exit For
                                End If
                            Else
                                Path(index).objRenderSession = myRenderSession
                                Path(index).Sample = New BELSAZO.BRDF.SampleType(Transmitted.D, 1)
                                Path(index).RType = Ray.RayType.Refraction
                                Path(index).I = Sampler.i
                                Path(index).Color = thisOpacity
                                RayBaseOLD = RayBase
                                RayBase = Transmitted
                                Path(index).newRay = RayBase
                                Path(index).oldRay = RayBaseOLD
                                Path(index).oldI = I
                                Path(index).cosAltezza = -RayBase.D.DOT(myRenderSession.N)

                            End If

                        End If

                        '#########################################
                        '               REFLECTION
                        '#########################################
                        If hasSpecular Then

                            Dim ReflectedRay As Ray = Ray.Reflection(myRenderSession)

                            ' If the reflection off the bumped normal points to the wrong side of
                            ' the geometric normal NOld, it is recomputed with NOld, and the
                            ' shading normal is then put back.
                            If ReflectedRay.D.DOT(myRenderSession.NOld) > 0 Then
                                Dim oldN = myRenderSession.N
                                myRenderSession.N = myRenderSession.NOld
                                ReflectedRay = Ray.Reflection(myRenderSession)
                                myRenderSession.N = oldN
                            End If

                            Dim cloneRenderSession As RenderSession = myRenderSession.Clone()
                            cloneRenderSession.Ray = ReflectedRay

                            Dim v_BrdfSamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, myRenderSession.N)
                            Me.Get_BrdfSamples(cloneRenderSession, v_MatSurf.BRDFS, v_BrdfSamples)


                            Path(index).objRenderSession = myRenderSession
                            Path(index).Sample = v_BrdfSamples.Samples(0)


                            Path(index).RType = Ray.RayType.Reflect
                            Path(index).I = Sampler.i

                            If Path(index).Sample.PDF > 0 Then
                                RayBaseOLD = RayBase
                                RayBase = Ray.GetRayByNewDirection(cloneRenderSession, Path(index).Sample.Sample, Ray.RayType.Reflect)
                                Path(index).newRay = RayBase
                                Path(index).oldRay = RayBaseOLD
                                Path(index).oldI = I
                                Path(index).cosAltezza = -RayBase.D.DOT(myRenderSession.N)

                            Else
                                PathWrong(index, Path, Sampler)
                                Exit For
                            End If
                        End If


                        ' An emitter ends the path: its colour is recorded as an Environment
                        ' vertex, replacing any lobe data set above for this vertex.
                        If hasLight Then
                            myColor = v_MatSurf.LightMap.Get_Value(myRenderSession)
                            Path(index).I = Sampler.i
                            Path(index).objRenderSession = myRenderSession

                            Path(index).Color = myColor
                            Path(index).RType = Ray.RayType.Environment
                            Exit For
                        End If

                        ' Nothing scattered and nothing emitted, so the path is cut back to the
                        ' last diffuse vertex.
                        If (Not hasDiffuse And Not hasSpecular And Not hasTransmission And Not hasLight) Then
                            Path(index).I = Sampler.i
                            PathWrong(index, Path, Sampler)
                            Exit For
                        End If


                    Else  '(BRDFMAP)


                        'SE E' SOLO BRDF NON PREVEDE RAY DIRECT & CO (PREVEDE CHE NON VI SIA INTERSONE QUEL VUOTO DI RESA A FILO)
                        Path(index).I = Sampler.i
                        ' A non-Surface material ends the path with a Direct vertex of NearZero
                        ' colour.
                        Path(index).Color = ColorF.NearZero
                        Path(index).RType = Ray.RayType.Direct

                        Exit For


                    End If '                           (BRDFMAP)

                Else  'sceneTextureProj
                    ' A miss ends the path on the background colour, or on the environment map
                    ' when one is connected.
                    If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                        'CONSIDERIAMO LILLUMINAZIONE INDIRETTA PROVENIENTE DALLO SFONDO
                        myColor = v_RTParameters.BackGroundColor
                    Else
                        myColor = v_RTParameters.Scene.EnvironmentMap.Get_Value(myRenderSession)
                        'POTENZIALI, DISTRUTTIVI, ERRORI GROSSI DI LUCE RIFLESSA (ES LUCETTE NELLA TV)
                    End If

                    Path(index).objRenderSession = myRenderSession


                    Path(index).Color = myColor
                    Path(index).RType = Ray.RayType.Environment

                    Exit For
                End If
            Next

            ' After a full loop the For variable equals Path.Length, so it is pulled back to the
            ' last slot before trimming; an index of −1 leaves an empty array.
            If index > Path.Length - 1 Then
                index = Path.Length - 1
            End If

            ' ReDim Preserve replaces the caller's array through the ByRef parameter, so
            ' ScanRaytracing only sees the vertices that were used.
            ReDim Preserve Path(index)

            Return index

        End Function

#End Region

        ''' <summary>
        ''' Cuts a failed path back to its last diffuse vertex at or before length, or to −1 when
        ''' there is none. When a vertex remains, BackSteps receives the gap between the sampler's
        ''' current i and that vertex's I, e.g. 9 − 6 = 3.
        ''' </summary>
        Private Sub PathWrong(ByRef length As Integer, path() As PathVertex, ByRef Sampler As MetroSampler5e)

            Dim change As Integer = -1

            For i = length To 0 Step -1
                If path(i).RType = Ray.RayType.Diffuse Then

                    change = i
                    Exit For
                End If

            Next
            length = change

            If length >= 0 Then

                Sampler.BackSteps(Sampler.i - path(length).I)

            End If

        End Sub

#Region "ml"

#Region "DirectLight"

        ''' <summary>
        ''' One emissive scene object with its Surface material and shape, as gathered by
        ''' GetDirectLights.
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

        ''' <summary>
        ''' One vertex of a traced path. Sample holds the sampled direction and the factor that
        ''' GetRTColor uses as its PDF, and DirectVertices holds a diffuse vertex's light samples.
        ''' oldRay, newRay and oldI record the rays and sampler position around the bounce.
        ''' </summary>
        Public Structure PathVertex
            Public objRenderSession As RenderSession
            Public Sample As BELSAZO.BRDF.SampleType
            Public DirectVertices As List(Of PathVertex)
            Public Color As ColorF
            Public RType As Ray.RayType
            Public oldRay As Ray
            Public oldI As Integer
            Public I As Integer
            Public newRay As Ray
            Public Opacity As ColorF
            Public Environment As ColorF
            Public cosAltezza As Single
            Public Distance As Single
            Public VertexColor As ColorF

            ''' <summary>
            ''' Computes the vertex colour lazily and caches it: diffuse uses the material's
            ''' ColorMap, reflect its SpecularColorMap and direct its own Color, each times
            ''' Sample.PDF. Other types, and results that are exactly zero, give zero and are
            ''' recomputed on the next call; when called on an array element, the cache is stored in
            ''' that element.
            ''' </summary>
            Public Function getVertexColor() As ColorF
                If Not VertexColor <> ColorF.Zero Then
                    Select Case RType
                        Case Ray.RayType.Diffuse
                            Dim DiffuseColor As ColorF = objRenderSession.Instance.Material.ColorMap.Get_Value(objRenderSession)
                            VertexColor = DiffuseColor * Sample.PDF
                        Case Ray.RayType.Reflect
                            Dim SpecularColor As ColorF = CType(objRenderSession.Instance.Material, Surface).SpecularColorMap.Get_Value(objRenderSession)
                            VertexColor = SpecularColor * Sample.PDF
                        Case Ray.RayType.Direct
                            VertexColor = Me.Color * Sample.PDF
                    End Select
                End If
                Return VertexColor
            End Function
        End Structure

#End Region

#Region "Paths"


        ''' <summary>
        ''' Turns on the direct-light prepass in Precalc and the matching removal of first-bounce
        ''' direct light in ScanRaytracing.
        ''' </summary>
        Public Property DirectLightChannel As Boolean = False
        ''' <summary>
        ''' Halton samples per pixel for the direct-light prepass.
        ''' </summary>
        Public Property DirectLightNumSamples As Integer = 32


        ''' <summary>
        ''' Collects, in scene order, each visible, renderable and sampleable instance whose Surface
        ''' material has a positive LightMap intensity; that order defines the light IDs.
        ''' </summary>
        Private Function GetDirectLights(v_RTParameters As Scene.RT_Parameters) As DirectLight()
            '#########################################
            'CALCOLA LE LAMPADE PRESENTI NELLA SCENA
            '#########################################
            Dim myLightCollection As New List(Of DirectLight)

            For Each v_instance As BaseInstance In v_RTParameters.Scene.Objects
                With v_instance
                    If (.Visible AndAlso .CanRender AndAlso .CanRenderScanline AndAlso Not .Shape Is Nothing AndAlso .Shape.CanSample AndAlso Not .Material Is Nothing AndAlso TypeOf (.Material) Is Surface _
                          AndAlso CType(.Material, Surface).LightMap.Intensity > 0.0F) Then
                        myLightCollection.Add(New DirectLight(v_instance, CType(.Material, Surface), v_instance.Shape))
                    End If
                End With
            Next

            Return myLightCollection.ToArray()
        End Function

        ''' <summary>
        ''' Weights each light by LightMap intensity × shape area × π before handing the weights to
        ''' Distribution1D. Intensity 1 with area 2 and intensity 3 with area 1 give 2π and 3π, so
        ''' the second light gets 1.5 times the weight. With no lights the array is empty.
        ''' </summary>
        Private Function ComputeLightSamplingCDF() As Distribution1D
            Dim NumSamples As Integer = m_DirectLights.Count

            Dim lightPower(NumSamples - 1) As Single

            For i As Integer = 0 To NumSamples - 1

                With m_DirectLights(i)

                    Dim value = CType(.objInstance.Material, Surface).LightMap.Intensity
                    lightPower(i) = value * .objInstance.Shape.Area(.objInstance) * Math.PI

                End With

            Next

            Return New Distribution1D(lightPower, NumSamples)
        End Function

        Private m_lightDistribution As Distribution1D

        ''' <summary>
        ''' Returns one light sample for a diffuse vertex, or an empty list when the scene has no
        ''' lights. With several lights, the light is drawn from m_lightDistribution using the
        ''' sampler's Light value at this depth, and its selection probability ends up in outPDF;
        ''' with one light it is 1.
        ''' </summary>
        Private Function GetDirectLightsSample(ByRef r_RenderSession As RenderSession, ByRef DiffuseVertex As PathVertex) As List(Of PathVertex)
            '#########################################
            'CALCOLA LE LAMPADE PRESENTI NELLA SCENA
            '#########################################
            Dim myLightCollection As New List(Of PathVertex)
            Dim Li_Sampler As PathVertex
            Dim LID As Integer
            Dim outPDF As Single = 1

            If m_DirectLights.Length = 0 Then
                Return myLightCollection
            End If


            'LANCIO UN NUOVO RAI LIGHT

            If m_DirectLights.Length > 1 Then
                Dim i = CType(r_RenderSession.Sampler, MetroSampler5e).value(r_RenderSession.Depth).Light
                LID = m_lightDistribution.SampleDiscrete(i, outPDF)
            Else
                LID = 0
            End If

            Li_Sampler = RT_GetDirectLightSample(DiffuseVertex.objRenderSession, LID)
            Li_Sampler.RType = Ray.RayType.Direct

            ' For a lit sample with both a shadow ray and an incoming ray, the stored factor
            ' becomes BRDF average / |cos| divided by (light sample PDF × selection probability);
            ' in every other lit case it is 1. GetRTColor multiplies the light colour by this
            ' factor.
            If Li_Sampler.Color <> ColorF.Zero Then


                Dim oldRenderSession As RenderSession

                oldRenderSession = DiffuseVertex.objRenderSession.Clone()

                If Not Li_Sampler.newRay Is Nothing Then

                    Dim Lambert = -Li_Sampler.newRay.D
                    Dim CosAtt = oldRenderSession.N.DOT(Lambert)

                    If Not DiffuseVertex.oldRay Is Nothing Then

                        oldRenderSession.V = DiffuseVertex.oldRay.D

                        oldRenderSession.L = Lambert
                        Dim AvgBrdf As Single = CType(oldRenderSession.Material, Surface).BRDFD.BRDFS(oldRenderSession).Average
                        outPDF *= Li_Sampler.Sample.PDF
                        Li_Sampler.Sample.PDF = AvgBrdf / Math.Abs(CosAtt)
                        Li_Sampler.Sample.PDF /= outPDF
                    Else
                        Li_Sampler.Sample.PDF = 1.0
                    End If

                Else
                    Li_Sampler.Sample.PDF = 1.0
                End If

            End If
            ' The sample is added even when its colour is zero, so a diffuse vertex carries one
            ' entry whenever the scene has lights.
            myLightCollection.Add(Li_Sampler)

            Return myLightCollection

        End Function

        ''' <summary>
        ''' Samples a point on light LID as seen from r_RenderSession and returns a Direct vertex
        ''' whose Color is the unoccluded, geometry-weighted emission. The colour stays zero when
        ''' sampling gives PDF 0 or the shadow test returns zero.
        ''' </summary>
        Private Function RT_GetDirectLightSample(ByRef r_RenderSession As RenderSession, Optional LID As Integer = 0) As PathVertex

            Dim v_Point As New PathVertex


            Dim objInstanceLight As BaseInstance = m_DirectLights(LID).objInstance
            Dim objMaterialLight As Surface = m_DirectLights(LID).objMaterial
            Dim objShapeLight As BaseShape = m_DirectLights(LID).objShape

            'ombra
            Dim newRenderSession As RenderSession = r_RenderSession.Clone()


            ' The clone keeps the receiving point's data but gets a zero Direct ray.
            newRenderSession.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)


            Dim SampledPoint As New RTSamples(1)

            Me.Get_DirectLightSamples(newRenderSession, newRenderSession.P, objInstanceLight, SampledPoint)


            v_Point.objRenderSession = newRenderSession
            v_Point.Sample.PDF = SampledPoint.Samples(0).PDF
            v_Point.Sample.Sample = SampledPoint.Samples(0).Sample

            If SampledPoint.Samples(0).PDF > 0 Then


                Dim L1 As Point3D = SampledPoint.Samples(0).Sample
                Dim D As Single = 0

                Dim Shadow As Ray = Ray.GetRayDirectLight(r_RenderSession, L1, D, Ray.RayType.Direct)
                Dim V = Shadow.D


                Dim ColorShadow As ColorF

                ' Shadow test along the ray to the light, one depth deeper than the receiving
                ' vertex.
                ColorShadow = Me.RT_GetLightShadow(r_RenderSession, objInstanceLight, Shadow, D, r_RenderSession.Depth + 1, True)

                If ColorShadow <> ColorF.Zero Then

                    v_Point.newRay = Shadow

                    Dim P1 As Point3D = r_RenderSession.P
                    Dim N As Point3D = r_RenderSession.N
                    Dim NOld As Point3D = r_RenderSession.NOld
                    Dim depth As Integer = r_RenderSession.Depth
                    Dim instance As BaseInstance = r_RenderSession.Instance
                    Dim Mat As BaseMaterial = r_RenderSession.Material

                    ' The shared session is moved onto the light point so that LightMap is
                    ' evaluated there, and every field is restored right after because the caller
                    ' keeps using this session.
                    r_RenderSession.P = L1
                    r_RenderSession.N = SampledPoint.Samples(0).N
                    r_RenderSession.NOld = r_RenderSession.N
                    r_RenderSession.Depth += 1
                    r_RenderSession.Instance = objInstanceLight

                    Dim lightAttenuation As ColorF = objMaterialLight.LightMap.Get_Value(r_RenderSession)

                    r_RenderSession.P = P1
                    r_RenderSession.N = N
                    r_RenderSession.NOld = NOld
                    r_RenderSession.Depth = depth
                    r_RenderSession.Instance = instance
                    r_RenderSession.Material = Mat

                    ' Geometry term: |cos at the light| / (4π d²) times |cos at the receiver|,
                    ' times light area and emission. With d = 2, both cosines 1, and area, shadow
                    ' and emission all 1, this gives 1 / (16π) ≈ 0.0199. The result is then capped
                    ' at the emission value.
                    ColorShadow = ColorShadow * Math.Abs(SampledPoint.Samples(0).N.DOT(Shadow.D)) / (4 * Math.PI * D * D)

                    ColorShadow *= Math.Abs(newRenderSession.N.DOT(Shadow.D))


                    ColorShadow *= (objShapeLight.Area(objInstanceLight) * lightAttenuation)


                    If ColorShadow > lightAttenuation Then
                        ColorShadow = lightAttenuation
                    End If

                End If
                v_Point.Color += ColorShadow

            End If


            Return v_Point


        End Function


#End Region


        ''' <summary>
        ''' Picks a point on objLightInstance for the receiver, trying up to PDFTryDirect + 1 times.
        ''' The first try uses the sampler's Direct pair at this depth and later tries use random
        ''' pairs. A point is kept only when the cosine between its normal and the direction to t is
        ''' at least a random draw, so back-facing points keep failing.
        ''' </summary>
        Protected Overrides Sub Get_DirectLightSamples(ByRef r_RenderSession As RenderSession, ByVal Origin As Point3D, ByVal objLightInstance As BaseInstance, ByRef ShapeSamples As RTSamples)
            Dim v_Buffer(1) As Single
            Dim Sampler = CType(r_RenderSession.Sampler, MetroSampler5e)

            Dim t As Point3D = objLightInstance.Get_OriginPoint(Origin)

            Dim index As Integer = 0

            For index = 0 To Me.PDFTryDirect
                Dim NewP As Point3D
                Dim NewN As Point3D

                If index = 0 And Not Sampler Is Nothing Then
                    Dim t2 As MetroSampler5e.SampleType = CType(r_RenderSession.Sampler, MetroSampler5e).value(r_RenderSession.Depth)
                    v_Buffer(0) = t2.Direct.X
                    v_Buffer(1) = t2.Direct.Y

                Else
                    v_Buffer(0) = RandUnit()
                    v_Buffer(1) = RandUnit()
                End If

                objLightInstance.Shape.Sample(New PointF2D(v_Buffer(0), v_Buffer(1)), NewN, NewP, objLightInstance, Nothing)

                Dim ts = t - NewP
                ts.Normalize()

                If NewN.DOT(ts) < RandUnit() Then
                    Dim sampledUV As PointF2D


                    ' On the last try a point is taken by direction instead. It is jittered by up
                    ' to ±0.05 in each coordinate and wrapped into [0, 1] (−0.03 becomes 0.97),
                    ' then written into the sampler and accepted with PDF 1.
                    If index >= Me.PDFTryDirect Then
                        objLightInstance.Shape.SampleByDirection(t.NormalizeFun, objLightInstance, NewN, NewP, sampledUV)
                        v_Buffer(0) = sampledUV.X
                        v_Buffer(1) = sampledUV.Y
                        v_Buffer(0) += If(RandUnit() > 0.5, 1, -1) * (RandUnit() * 0.05)

                        If v_Buffer(0) < 0 Then
                            v_Buffer(0) = 1 + v_Buffer(0)
                        End If

                        If v_Buffer(0) > 1 Then
                            v_Buffer(0) = v_Buffer(0) - 1
                        End If

                        v_Buffer(1) += If(RandUnit() > 0.5, 1, -1) * (RandUnit() * 0.05)

                        If v_Buffer(1) < 0 Then
                            v_Buffer(1) = 1 + v_Buffer(1)
                        End If

                        If v_Buffer(1) > 1 Then
                            v_Buffer(1) = v_Buffer(1) - 1
                        End If

                        Dim savedI As Integer = Sampler.i
                        Dim value = Sampler.value(savedI)
                        value.Direct = New PointF2D(v_Buffer(0), v_Buffer(1))
                        Sampler.setValues(savedI, value)

                        objLightInstance.Shape.Sample(New PointF2D(v_Buffer(0), v_Buffer(1)), NewN, NewP, objLightInstance, Nothing)

                        NewP = objLightInstance.Get_TransformPoint(NewP)
                        NewN = objLightInstance.Get_TransformNormal(NewN)


                        ShapeSamples.Samples(0) = New BELSAZO.Shape.SampleType(NewP, NewN, 1)

                    End If
                Else

                    NewP = objLightInstance.Get_TransformPoint(NewP)
                    NewN = objLightInstance.Get_TransformNormal(NewN)

                    ' A point found by a retry writes its pair into the sampler at its current i;
                    ' setting index past the limit ends the loop.
                    If index > 0 And Not (Sampler Is Nothing) Then
                        Dim savedI As Integer = Sampler.i
                        Dim value = Sampler.value(savedI)
                        value.Direct = New PointF2D(v_Buffer(0), v_Buffer(1))
                        Sampler.setValues(savedI, value)
                    End If


                    index = PDFTryDirect + 1
                    ShapeSamples.Samples(0) = New BELSAZO.Shape.SampleType(NewP, NewN, 1)
                End If

            Next

        End Sub

        ''' <summary>
        ''' Picks one lobe by comparing the sampler's RR value at this depth with the
        ''' energy-preserving weights: below D gives diffuse, below D + S specular, below D + S +
        ''' Refractive transmission, and otherwise nothing. With D 0.5, S 0.3 and Refractive 0.1, a
        ''' value of 0.6 selects specular and 0.95 absorbs. The chosen weight becomes 1.
        ''' </summary>
        Public Overrides Sub GetBRDFsCoefficients(objMatSurface As Surface, r_RenderSession As RenderSession,
                                                  ByRef D As Single, ByRef S As Single, ByRef T As ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean,
                                                  ByRef SpecularColorMapValue As ColorF, ByRef ColorMapValue As ColorF)

            Dim SpecularHighLight As Single
            Dim DiffuseRoughness As Single
            Dim Refractive As Single
            Dim SpecularRoughness As Single
            Dim RefractiveRoughness As Single
            Dim SpecularColor As ColorF

            objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, SpecularHighLight, DiffuseRoughness, Refractive, SpecularRoughness, RefractiveRoughness, SpecularColor)

            Dim RR As Single = 0.0F
            Dim CT = Refractive
            ' The lobe depends on this sampler value, so a mutation that changes it can change
            ' which lobe a vertex takes.
            Dim strategyBSDF As Single = CType(r_RenderSession.Sampler, MetroSampler5e).value(r_RenderSession.Depth).RR
            'con strategybsdf parto dal presupposto che sia diffuse ect

            If strategyBSDF < D Then
                bD = True
                bS = False
                bT = False
                S = 0.0F
                RR = D
                CoeffT = 0.0F

                D = 1.0F

            ElseIf strategyBSDF < D + S Then

                bD = False
                bS = True
                bT = False
                D = 0
                RR = S

                CoeffT = 0.0F

                S = 1.0F

            ElseIf strategyBSDF < D + S + CT Then
                bD = False
                bS = False
                bT = True
                D = 0.0F
                S = 0.0F
                RR = CT
                CT = 1.0F
                CoeffT = CT

            Else
                bD = False
                bS = False
                bT = False
                D = 0.0F
                S = 0.0F
                CoeffT = 0.0F
                RR = 0.0F

            End If

            ' Past 75% of MaxDepth the lobe survives with probability RR × CInt(0.75 × MaxDepth) /
            ' Depth. MaxDepth 10 gives 8, because 7.5 rounds to even, so at depth 9 a lobe with RR
            ' 0.5 survives with 0.5 × 8/9 ≈ 0.44.
            If RR > 0 AndAlso (r_RenderSession.Depth > Me.MaxDepth * 0.75 Or RR <= 0) Then

                Dim q As Single = CInt(Me.MaxDepth * 0.75) / r_RenderSession.Depth
                RR *= q

                If modCommons.RandUnit() > RR Then
                    bD = False
                    bS = False
                    bT = False
                    D = 0.0F
                    S = 0.0F
                    CoeffT = 0.0F
                    RR = 0.0F
                End If

            End If

        End Sub


        ''' <summary>
        ''' Samples one diffuse direction in the frame built from N and the BRDF's X direction, with
        ''' up to PDFTryDiffuse + 1 tries: the first uses the sampler's BSDF pair at this depth and
        ''' the rest use random pairs. The sample is moved to world space and negated, and its
        ''' factor becomes BRDF average / |cos θ|. If every try fails, PDF stays 0.
        ''' </summary>
        Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, v_BRDFS As BELSAZO.BRDF.BaseBRDFD, ByRef BrdfSamples As Surface.RTBrdfSamples)

            Dim v_Buffer(1) As Single

            Dim SecondaryRays As Integer = 0
            Dim N As Point3D = r_RenderSession.N
            Dim V As Point3D = -r_RenderSession.V
            Dim L As Point3D = r_RenderSession.Ray.D


            Dim Random As Point3D
            Dim TransfX As Point3D = v_BRDFS.GetXDir(r_RenderSession)

            Dim TransfZ As Point3D = N * TransfX
            Dim CosTheta As Single

            Dim index As Integer = 0
            Dim myMetroSampler As MetroSampler5e = CType(r_RenderSession.Sampler, MetroSampler5e)

            ' wo is the view direction in the local frame and must be set before BRDFSSample runs.
            r_RenderSession.wo = Point3D.WorldToLocal(V, TransfX, TransfZ, N)

            While index <= PDFTryDiffuse

                If index = 0 Then
                    Dim t As MetroSampler5e.SampleType = CType(r_RenderSession.Sampler, MetroSampler5e).value(r_RenderSession.Depth)
                    v_Buffer(0) = t.BSDF.X
                    v_Buffer(1) = t.BSDF.Y
                Else
                    v_Buffer(0) = RandUnit()
                    v_Buffer(1) = RandUnit()
                End If


                Random.Y = v_Buffer(0)
                Random.Z = v_Buffer(1)
                BrdfSamples.Samples(SecondaryRays) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Random.Y, Random.Z))
                With BrdfSamples.Samples(SecondaryRays)

                    If .PDF > 0 Then
                        .Sample = Point3D.LocalToWorld(.Sample, TransfX, TransfZ, N)
                        .Sample = -.Sample
                        CosTheta = N.DOT(.Sample)

                        'I need a backup of V and L, locally scanraytracing itself change L and V that are still needed by the next BRDFS.
                        Dim oldV = r_RenderSession.V
                        r_RenderSession.V = L

                        Dim oldL = r_RenderSession.L
                        r_RenderSession.L = (.Sample * -1)

                        Dim AvgBrdf As Single = v_BRDFS.BRDFS(r_RenderSession).Average


                        r_RenderSession.V = oldV
                        r_RenderSession.L = oldL
                        .PDF = AvgBrdf / Math.Abs(CosTheta)

                    Else
                        .PDF = 0
                    End If


                End With

                If BrdfSamples.Samples(SecondaryRays).PDF > 0 Then

                    ' A pair that succeeds only on a retry replaces the sampler's BSDF pair at its
                    ' current i, so later mutations start from a pair that worked.
                    If index > 0 Then
                        Dim i2 = myMetroSampler.i
                        Dim value = myMetroSampler.value(i2)
                        value.BSDF = New PointF2D(v_Buffer(0), v_Buffer(1))
                        myMetroSampler.setValues(i2, value)


                    End If


                    index = PDFTryDiffuse + 1
                Else
                    index += 1

                End If
            End While

        End Sub

        ''' <summary>
        ''' Random retries after the sampler-driven try; 100 allows 101 tries in all.
        ''' </summary>
        Public Property PDFTryDiffuse() As Integer = 100

        ''' <summary>
        ''' Same retry scheme for the specular and transmission lobes, with three differences. A
        ''' view direction behind N gives PDF 0 at once, the sampled direction is not negated, and
        ''' the factor is BRDF average × |cos θ| / sampled PDF.
        ''' </summary>
        Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BELSAZO.BRDF.iBRDFS, ByRef BrdfSamples As Surface.RTBrdfSamples)

            Dim v_Buffer(1) As Single

            Dim SecondaryRays As Integer = 0


            Dim N As Point3D = r_RenderSession.N
            Dim V As Point3D = r_RenderSession.V

            If N.DOT(V) <= 0 Then
                BrdfSamples.Samples(0).PDF = 0.0F
            Else

                Dim TransfX As Point3D = v_BRDFS.GetXDir(r_RenderSession)
                Dim Random As Point3D


                Dim TransfZ As Point3D = N * TransfX
                Dim CosTheta As Single


                Dim index As Integer = 0
                Dim myMetroSampler As MetroSampler5e = CType(r_RenderSession.Sampler, MetroSampler5e)

                Dim r = r_RenderSession.Ray.Type

                r_RenderSession.wo = Point3D.WorldToLocal(V, TransfX, TransfZ, N)

                While index <= PDFTryBRDF

                    If index = 0 Then
                        Dim t As MetroSampler5e.SampleType = CType(r_RenderSession.Sampler, MetroSampler5e).value(r_RenderSession.Depth)
                        v_Buffer(0) = t.BSDF.X
                        v_Buffer(1) = t.BSDF.Y
                    Else
                        v_Buffer(0) = RandUnit()
                        v_Buffer(1) = RandUnit()
                    End If


                    Random.Y = v_Buffer(0)
                    Random.Z = v_Buffer(1)
                    BrdfSamples.Samples(SecondaryRays) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Random.Y, Random.Z))
                    With BrdfSamples.Samples(SecondaryRays)


                        If .PDF > 0 Then
                            .Sample = Point3D.LocalToWorld(.Sample, TransfX, TransfZ, N)
                            CosTheta = N.DOT(.Sample)

                            'I need a backup of V and L, locally scanraytracing itself change L and V that are still needed by the next BRDFS.
                            Dim oldV = r_RenderSession.V
                            r_RenderSession.V = V

                            Dim oldL = r_RenderSession.L
                            r_RenderSession.L = (.Sample * -1)

                            Dim AvgBrdf As Single = v_BRDFS.BRDFS(r_RenderSession).Average


                            r_RenderSession.V = oldV
                            r_RenderSession.L = oldL
                            .PDF = AvgBrdf * Math.Abs(CosTheta) / .PDF

                        Else
                            .PDF = 0
                        End If

                    End With


                    If BrdfSamples.Samples(SecondaryRays).PDF > 0 Then

                        If index > 0 Then
                            Dim i2 = myMetroSampler.i
                            Dim value = myMetroSampler.value(i2)
                            value.BSDF = New PointF2D(v_Buffer(0), v_Buffer(1))
                            myMetroSampler.setValues(i2, value)
                        End If


                        index = PDFTryBRDF + 1
                    Else
                        index += 1


                    End If
                End While


            End If

        End Sub

        ''' <summary>
        ''' Random retries for Get_BrdfSamples, giving 101 tries in all.
        ''' </summary>
        Public Property PDFTryBRDF() As Integer = 100
        Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            Return BELSAZO.modCommons.RandUnit()
        End Function

#Region "tonemap"
        Private _ToneFactor As Single
        ''' <summary>
        ''' Global brightness scale estimated in Precalc and used in DrawSamples' normalisation.
        ''' </summary>
        Public Property ToneFactor() As Single
            Get
                Return _ToneFactor
            End Get
            Set(ByVal Value As Single)
                _ToneFactor = Value
            End Set
        End Property

        Private _ToneMapPercSamples As Single
        ''' <summary>
        ''' Fraction of the pixel count traced for the ToneFactor bootstrap, 0.1 by default.
        ''' </summary>
        Public Property ToneMapPercSamples() As Single
            Get
                Return _ToneMapPercSamples
            End Get
            Set(ByVal Value As Single)
                _ToneMapPercSamples = Value
            End Set
        End Property

#End Region

#Region "preinput"
        Private _LargeProb As Single
        ''' <summary>
        ''' Probability of a large step in GetMetroSamples; it also sizes Results in RenderSamples
        ''' and divides ToneFactor.
        ''' </summary>
        Public Property LargeProb() As Single
            Get
                Return _LargeProb
            End Get
            Set(ByVal Value As Single)
                _LargeProb = Value
            End Set
        End Property
#End Region
        Public Sub ResetPixel()


        End Sub
#Region "metropolis"


        Private largeStepRate As Integer
        Private width As Integer
        Private height As Integer
        Private largeTimes As Integer

        'TEMPORANEA
        Public Sub ResetMetropolis(v_largeStepRate As Integer, v_width As Integer, v_height As Integer)

            ' Stores the pass count and the screen size; width and height are read when the
            ' ParametersForScreen entries are built.
            largeStepRate = v_largeStepRate
            width = v_width
            height = v_height
            largeTimes = 1

        End Sub

        ''' <summary>
        ''' Samples per pixel, meaning the number of Metropolis passes; NumSamples is clamped to
        ''' 1…10000.
        ''' </summary>
        Protected m_Quality As HaltonPresetsType
        ''' <summary>
        ''' Qualit?? del sampling
        ''' </summary>
        <Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor)),
        TypeConverterAttribute(GetType(BELSAZO.Properties.Presets.PresetsConverter))> Public Property Quality() As HaltonPresetsType
            Get
                Return m_Quality
            End Get
            Set(ByVal Value As HaltonPresetsType)


                m_Quality = Value


            End Set
        End Property

        ''' <summary>
        ''' Preset for the sample count: choosing a preset sets the count, and setting a count
        ''' recomputes the preset, so the two stay in step.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements BELSAZO.Properties.Presets.iPresets

            Private m_Presets As HaltonPresets
            Private m_NumSamples As Integer

            Public MaxVariance As Single

            Public Sub New(ByVal v_Presets As HaltonPresets)
                Me.Presets = v_Presets
            End Sub

            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                m_Presets = v_Presets
                m_NumSamples = v_NumSamples
                ' The preset is recomputed from the count, so (Custom, 100) becomes Medium and
                ' (Low, 37) becomes Custom.
                m_Presets = GetHaltonPresets()
            End Sub

            <Browsable(False), PresetsEnum()> Public Property Presets() As HaltonPresets
                Get
                    Return m_Presets
                End Get
                Set(ByVal Value As HaltonPresets)
                    m_Presets = Value
                    ' Custom leaves the current count unchanged.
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

            Public Property NumSamples() As Integer
                Get
                    Return m_NumSamples
                End Get
                Set(ByVal Value As Integer)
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
            ''' Prints "Custom" followed by the count, whatever the preset.
            ''' </summary>
            Public Overrides Function ToString() As String Implements BELSAZO.Properties.Presets.iPresets.ToString
                Return "Custom " & Me.m_NumSamples.ToString
            End Function

            ''' <summary>
            ''' Sets the preset from the enum value and returns a new value with the resulting
            ''' count.
            ''' </summary>
            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements BELSAZO.Properties.Presets.iPresets.GetPresetsByEnum
                Presets = CInt(v_Valore)
                Return New HaltonPresetsType(m_Presets, m_NumSamples)
            End Function

        End Structure

        ''' <summary>
        ''' Custom is −1, so Low through SuperHigh take 0 through 3.
        ''' </summary>
        Public Enum HaltonPresets
            Custom = -1
            Low
            Medium
            High
            SuperHigh

        End Enum

#End Region

        Public Property AllLargeProb As Boolean = False

        ''' <summary>
        ''' Performs one Metropolis step. It proposes a candidate from v_Sample, traces it, writes
        ''' splats for the current state into Samples(1) and for the candidate into Samples(2), then
        ''' accepts the candidate with probability min(1, new/old luminance). An accepted candidate
        ''' replaces the ByRef chain state. Returns whether the step was large.
        ''' </summary>
        Private Function GetMetroSamples(ByVal SampleIndex As Integer, ByRef largeStepPixelNum() As Integer, d() As Single, v_RTParameters As Scene.RT_Parameters, ByRef Samples() As BELSAZO.Engine.AA.Sample, NumGeneratedSamples As Integer, ByRef v_Sample As MetroSampler5e, ByRef v_Position As PointF2D, ByRef v_Radiance As RTColor, ByRef v_LumeRadiance As Single, ByRef v_RadianceW As Single) As Boolean

            Dim v_LargeStepRate As Single
            v_LargeStepRate = LargeProb

            ' SampleIndex 0, the first slot of a pass's pixel order, is always a large step, and
            ' AllLargeProb turns every step into a large one.
            Dim isLargeStep As Boolean = RandUnit() < v_LargeStepRate Or SampleIndex = 0

            ' === METROPOLIS ==
            If AllLargeProb Then isLargeStep = True

            Dim ThisSample As MetroSampler5e = v_Sample.next(isLargeStep)

            Dim Radiance As RTColor

            ' A large step puts the candidate at this slot's pixel plus the pass offset; with
            ' width 800 and pixel 1234, the position is (434 + d(0), 1 + d(1)).
            If isLargeStep Then
                ThisSample.setValues(0,
                    New MetroSampler5e.SampleType(MetroSampler5e.SampleEnum.Screen, 0 + largeStepPixelNum(SampleIndex) Mod v_RTParameters.ViewPort.ScreenSize.X + d(0),
                        0 + largeStepPixelNum(SampleIndex) \ v_RTParameters.ViewPort.ScreenSize.X + d(1)))
            End If

            Dim value = ThisSample.value(0)
            Dim X1 = value.Screen.X

            Dim Y1 = value.Screen.Y


            Dim PixelPositionBuffer As New PointF2D(X1, Y1)
            Radiance = Me.ScanRaytracing(v_RTParameters, PixelPositionBuffer.pX, PixelPositionBuffer.pY, ThisSample)
            ' A diffuse red value of −1 is counted as a wrong path in the global counter.
            If Radiance.DiffuseChannel.R = -1 Then
                g_MSPathWrong += 1

            End If

            Dim newLume = Radiance.ToColorF().Luminance()

            ' With current luminance 2 and candidate luminance 1, acceptance is 0.5, so the
            ' weights are (1 − 0.5)/2 = 0.25 for the current state and 0.5/1 = 0.5 for the
            ' candidate. Both are recorded whatever the accept test decides.
            Dim acceptProb As Single = QuickMin(1, newLume / v_LumeRadiance)

            ' The current state is splatted only when its luminance is positive and acceptance is
            ' below 1; otherwise slot 1 is empty.
            If v_LumeRadiance > 0 And acceptProb < 1 Then

                Dim Weight As Single = ((1 / v_LumeRadiance)) * (1 - acceptProb)

                Samples(1) = New BELSAZO.Engine.AA.Sample(v_Position, v_Radiance, Weight, 1 - acceptProb, RTColor.Zero)

            Else

                Samples(1) = AA.Sample.Zero

            End If

            If newLume > 0 Then

                Dim Weight As Single = ((1 / (newLume))) * acceptProb
                Samples(2) = New BELSAZO.Engine.AA.Sample(PixelPositionBuffer, Radiance, Weight, acceptProb, RTColor.Zero)

            Else

                Samples(2) = AA.Sample.Zero

            End If

            ' On acceptance, a sampler built from the candidate becomes the chain state together
            ' with its position, radiance and luminance.
            If RandUnit() < acceptProb Then
                v_Sample = New MetroSampler5e(ThisSample)
                v_Position = PixelPositionBuffer
                v_Radiance = Radiance
                v_LumeRadiance = newLume

            End If

            Return isLargeStep

        End Function

#Region "Filter"

        ''' <summary>
        ''' Setting a filter refills m_arFilter at once.
        ''' </summary>
        <Browsable(False)> Public Property Filter As Filters
            Get
                Return m_Filter
            End Get
            Set(ByVal Value As Filters)
                m_Filter = Value
                PrecalcFilter()
            End Set
        End Property

        Protected m_Filter As Filters
        ''' <summary>
        ''' 10001 weights; entry i holds the filter value for argument i/10000, and the table is
        ''' handed to Multichannel.AddValue.
        ''' </summary>
        Public m_arFilter() As Single

        Private Sub PrecalcFilter()

            For i As Integer = 0 To 10000
                Me.m_arFilter(i) = ApplyFilters(i / 10000)
            Next

        End Sub

        ''' <summary>
        ''' Evaluates the chosen filter at X in [0, 1], first stretched to [0, 2]. Catmull-Rom gives
        ''' 1 at 0. Mitchell–Netravali, in its B = C = 1/3 form, gives 16/18 ≈ 0.889 at 0 and (7 −
        ''' 12 + 16/3)/6 ≈ 0.056 at X = 0.5. Lanczos is sin(x)/x × sin(3x)/(3x), and None gives 1.
        ''' </summary>
        Private Function ApplyFilters(ByVal X As Single) As Single

            Select Case m_Filter

                Case Filters.CatmullRom

                    X *= 2

                    If X < -2 Then

                        ApplyFilters = 0

                    ElseIf X < -1 Then

                        ApplyFilters = (0.5 * (4 + X * (8 + X * (5 + X))))

                    ElseIf X < 0 Then

                        ApplyFilters = (0.5 * (2 + X * X * (-5 - 3 * X)))

                    ElseIf X < 1 Then

                        ApplyFilters = (0.5 * (2 + X * X * (-5 + 3 * X)))

                    ElseIf X < 2 Then

                        ApplyFilters = (0.5 * (4 + X * (-8 + X * (5 - X))))

                    Else

                        ApplyFilters = 0

                    End If

                Case Filters.MitchellNetravali

                    X *= 2

                    If X > 1.0 Then
                        ApplyFilters = (-7.0F / 3.0F * X * X * X + 12 * X * X - 20 *
                            X + 32.0F / 3.0F) * (1 / 6)

                    Else

                        ApplyFilters = (7 * X * X * X - 12 * X * X +
                            16.0F / 3.0F) * (1 / 6)

                    End If

                Case Filters.Lanczos

                    X *= 2

                    If X = 0 Then
                        ApplyFilters = 1
                    Else
                        Dim lanczosWindow As Single = Math.Sin(X * 3) / (X * 3)
                        ApplyFilters = CSng(Math.Sin(X) / X) * lanczosWindow
                    End If


                Case Filters.None

                    ApplyFilters = 1

            End Select

        End Function

#End Region

#End Region
        Public Enum Filters
            None = 0
            CatmullRom = 1
            MitchellNetravali = 2
            Lanczos = 3
        End Enum

        ''' <summary>
        ''' Registers two schema descriptors for the MonteCarlo element with the same inner schemas:
        ''' the first is loaded through Resources.Schemas.ResourceManager and the second has no
        ''' resource manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of SchemaType))

            Dim SchemaParent As New SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3, "")

            With SchemaParent

                .InnerSchemas = New List(Of SchemaType)

                .InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))


                .InnerSchemas.Add(New SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2, ""))


            End With
            Schemas.Add(SchemaParent)

            'CODICE 20101222
            SchemaParent = New SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", Nothing, 1.2, "")

            With SchemaParent

                .InnerSchemas = New List(Of SchemaType)

                .InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))

                .InnerSchemas.Add(New SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1, ""))


            End With
            Schemas.Add(SchemaParent)

        End Sub

        ''' <summary>
        ''' Writes only what MonteCarlo writes; LargeProb, Quality and the other settings of this
        ''' class are not added.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As Attributes)

            MyBase.WriteAttributes(Attributes)

        End Sub

        ''' <summary>
        ''' Reads only what MonteCarlo reads.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As Attributes)

            MyBase.ReadAttributes(Attributes)

        End Sub

        Public ReadOnly Property SamplePerPixel As Integer Implements IMetropolis.SamplePerPixel
            Get
                Return Status.SamplePerPixel
            End Get
        End Property

        Public ReadOnly Property SaveBackUp As Boolean Implements IMetropolis.SaveBackUp
            Get
                Return SaveHDRBackUp
            End Get
        End Property

        ''' <summary>
        ''' Always False.
        ''' </summary>
        <Browsable(False)> Public ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns the smallest power of two that is not below value: 5 becomes 4, which takes
        ''' three shifts to reach zero, giving 8; 8 becomes 7 and also gives 8.
        ''' </summary>
        Private Function RoundUpPow2(ByVal value As Integer) As Integer

            value -= 1
            Dim numbits = 0

            Do While value <> 0

                value = value >> 1
                numbits += 1

            Loop

            Return 1 << numbits
        End Function

        ''' <summary>
        ''' Fills sample(0) and sample(1) with the n-th point of a scrambled two-dimensional
        ''' sequence, built from a base-2 radical inverse and a Sobol generator, with both values in
        ''' [0, 1).
        ''' </summary>
        Public Shared Sub Sample02(ByVal n As UInt32,
            ByVal scramble() As UInt32, ByRef sample() As Single)
            sample(0) = VanDerCorput(n, scramble(0))
            sample(1) = Sobol2(n, scramble(1))
        End Sub

        ''' <summary>
        ''' Reverses the 32 bits of n by swapping halves, bytes, nibbles, bit pairs and single bits,
        ''' XORs in the scramble, and keeps the top 24 bits as a fraction. n = 1 reverses to
        ''' &amp;H80000000 and n = 2 to &amp;H40000000, and Min keeps the result below 1.
        ''' </summary>
        Public Shared Function VanDerCorput(ByVal n As UInt32, ByVal scramble As UInt32) As Single
            ' Reverse bits of _n_
            n = (n << 16) Or (n >> 16)
            n = ((n And &HFF00FF) << 8) Or ((n And &HFF00FF00) >> 8)
            n = ((n And &HF0F0F0F) << 4) Or ((n And &HF0F0F0F0) >> 4)
            n = ((n And &H33333333) << 2) Or ((n And &HCCCCCCCC) >> 2)
            n = ((n And &H55555555) << 1) Or ((n And &HAAAAAAAA) >> 1)
            n = n Xor scramble

            Return Math.Min(((n >> 8) And &HFFFFFF) / 16777216.0F, 0.99999994F)
        End Function

        ''' <summary>
        ''' For each set bit of n, starting from the lowest, XORs the current direction number into
        ''' scramble. The number starts at &amp;H80000000 and becomes v Xor (v &gt;&gt; 1) after
        ''' each bit, so n = 1 toggles bit 31 and n = 2 toggles bits 31 and 30 (&amp;HC0000000). The
        ''' top 24 bits give the result in [0, 1).
        ''' </summary>
        Public Shared Function Sobol2(ByVal n As UInt32, ByVal scramble As UInt32) As Single
            Dim v As UInt32 = &H80000000L
            While n <> 0

                If (n And 1) <> 0 Then scramble = scramble Xor v

                n = n >> 1
                v = v Xor (v >> 1)
            End While

            Return Math.Min(((scramble >> 8) And &HFFFFFF) / 16777216.0F, 0.99999994F)

        End Function


    End Class

End Namespace
