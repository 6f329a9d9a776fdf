' Renders an image with a Metropolis sampler over camera and light paths, driven by the MonteCarlo
' engine's task calls. Precalc runs first: it can render a separate direct-light pass, build a
' blurred low-resolution luminance map for two-stage mode, estimate ToneFactor and size the
' per-task bookkeeping. Each task then takes a slot batch from getNextSamples, runs a Markov chain
' over it in RenderSamples through GetMetroSamples, and hands weighted splats to DrawSamples,
' which refreshes the image after each full pass. Paths come from pathl, which calls GeneratePath,
' Lpath or Lbidir and GetRTColor; shared counters change through Interlocked and per-screen tables
' sit under a lock.
Imports System.Threading
Imports BELSAZO.Color
Imports BELSAZO.Engine.AA.Sampling

Namespace Engine.Render
<System.ComponentModel.Browsable(False)> _
Public Class MetropolisML7d : Inherits MonteCarlo
    Implements IMetropolis

#Region " Status "
    ''' <summary>
    ''' Progress record for the Metropolis passes; Precalc resets it, and DrawSamples compares its
    ''' SamplePerPixel with the slots drawn to decide when to refresh, calling IncSamplePerPixel
    ''' after each refresh.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property Status As RTStatus
#End Region

#Region " SaveHDRBackUp "
    ''' <summary>
    ''' Read back through the IMetropolis SaveBackUp property; True unless changed.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property SaveHDRBackUp As Boolean = True
#End Region

#Region " Initialize "
    Sub New()
        MyBase.New()
        Initialize()
    End Sub
    ''' <summary>
    ''' Set to True around the two-stage bootstrap and the tone-map estimate in Precalc, and back to
    ''' False before the Metropolis passes start.
    ''' </summary>
    Private m_BootStrap As Boolean = False
    ''' <summary>
    ''' Puts the engine in its default state; Clear calls it again after the base class has cleared.
    ''' The filter table must be allocated before Filter is assigned, because the Filter setter
    ''' fills all 10,001 entries of m_arFilter at once. Defaults give a depth of 10, the Medium
    ''' preset of 100 samples per pixel, a quarter of the pixel count for the tone-map estimate and
    ''' a 0.3 chance of a large step. Any error is rewrapped in the project's own exception type.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Sampling = Sampling.Custom
            MaxDepth = 10
            m_Quality = New HaltonPresetsType(HaltonPresets.Medium)

            ReDim m_arFilter(10000)
            Filter = Filters.MitchellNetravali

            Status = New RTStatus
            ToneMapPercSamples = 0.25!
            LargeProb = 0.3!
            Reset()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region " Clear "
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region " MSRayErrors "
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property MSRayErrors As Integer
        Get
            Return g_MSRayErrors
        End Get
    End Property
#End Region

#Region " AAEngine "
    <System.ComponentModel.Browsable(False)> Public Overrides Property AAEngine As AA.BaseAAEngine
        Get
            Return MyBase.AAEngine
        End Get
        Set(ByVal Value As AA.BaseAAEngine)
            MyBase.AAEngine = Value
        End Set
    End Property
#End Region


#Region " Channels "
    <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property Diffusion As ChannelAttributes
        Get
            Return m_Diffusion
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property Reflection As ChannelAttributes
        Get
            Return m_Reflection
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property ReflectionInternal As ChannelAttributes
        Get
            Return m_ReflectionInternal
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property Refraction As ChannelAttributes
        Get
            Return m_Refraction
        End Get
    End Property
    ''' <summary>
    ''' Backs Mutual; when True, GetRTColor scales what a diffuse vertex has gathered by the BRDF of
    ''' the next vertex when that vertex is diffuse too.
    ''' </summary>
    Private _Mutual As Boolean = False
    <System.ComponentModel.Browsable(False)> Public Overrides Property Mutual As Boolean
        Get
            Return _Mutual
        End Get
        Set(ByVal value As Boolean)
            _Mutual = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property [Shadows] As ChannelAttributes
        Get
            Return m_Shadows
        End Get
    End Property
#End Region

#Region " PDFTryDirect "
    Private _PDFTryDirect As Integer = 100
    <System.ComponentModel.Browsable(False)> Public Overrides Property PDFTryDirect As Integer
        Get
            PDFTryDirect = _PDFTryDirect
        End Get
        Set(ByVal Value As Integer)
            _PDFTryDirect = Value
        End Set
    End Property
#End Region

#Region " NoCausticByDiffusion "
    <System.ComponentModel.Browsable(False)> Public Overrides Property NoCausticByDiffusion As Boolean
        Get
            Return m_NoCausticByDiffusion
        End Get
        Set(ByVal Value As Boolean)
            m_NoCausticByDiffusion = Value
        End Set
    End Property
#End Region

#Region " AdjustSampleByIntensity "
    <System.ComponentModel.Browsable(False)> Public Overrides Property AdjustSampleByIntensity As Boolean
        Get
            Return m_AdjustSampleByIntensity
        End Get
        Set(ByVal Value As Boolean)
            m_AdjustSampleByIntensity = Value
        End Set
    End Property
#End Region

#Region " DepthOfField "
    ''' <summary>
    ''' Maps straight onto m_DepthOfField.Enable. When on, pathl builds each camera ray through
    ''' Get_DOFSample with the lens sample from the camera sampler's first entry, and Precalc's
    ''' Monte Carlo direct pass also gets depth of field with 3 samples.
    ''' </summary>
    Public Property DepthOfField As Boolean
        Get
            Return m_DepthOfField.Enable
        End Get
        Set(ByVal Value As Boolean)
            m_DepthOfField.Enable = Value
        End Set
    End Property
#End Region

#Region " DepthRRThreshold "
    ''' <summary>
    ''' Fraction of MaxDepth past which GetBRDFsCoefficients applies Russian roulette; with MaxDepth
    ''' 10 and 0.5, vertices deeper than 5 may be cut.
    ''' </summary>
    Private _DepthRRThreshold As Single = 0.5!
    Private Property DepthRRThreshold As Single
        Get
            Return _DepthRRThreshold
        End Get
        Set(ByVal Value As Single)
            _DepthRRThreshold = Value
        End Set
    End Property
#End Region

#Region " Bidirectional "
    ''' <summary>
    ''' When False, or when DirectMetropolis is on, pathl skips the light subpath and relies on
    ''' Lpath's direct-light samples alone; when True it traces a light subpath too and joins the
    ''' two in Lbidir.
    ''' </summary>
    Private _Bidirectional As Boolean = True
    Public Property Bidirectional As Boolean
        Get
            Return _Bidirectional
        End Get
        Set(ByVal Value As Boolean)
            _Bidirectional = Value
        End Set
    End Property
#End Region

#Region " MaxDepth "
    ''' <summary>
    ''' Derived from MaxDepth in its setter; m_MaxDepth2 is the size given to every MetroSampler6i
    ''' this class creates.
    ''' </summary>
    Private m_MaxDepth, m_MaxDepth2 As Integer
    Private m_MaxSamples As Integer
    ''' <summary>
    ''' Clip area stored by Precalc, with Right and Down lowered by one; passed to every
    ''' MetroSampler6i.
    ''' </summary>
    Protected m_RTClipArea As ClipArea
    Public Overridable Property MaxDepth As Integer
        Get
            Return m_MaxDepth
        End Get
        Set(ByVal value As Integer)
            ' Depth is clamped to 0..100 and both derived sizes follow it. For 10, m_MaxSamples is
            ' CInt(12.5) x 6 = 12 x 6 = 72, since CInt rounds halves to even, and m_MaxDepth2
            ' becomes 12 by the same rounding when 12.5 is stored in an Integer.
            m_MaxDepth = Clamp(value, 0, 100)
            m_MaxSamples = CInt(m_MaxDepth * 1.25) * 6
            m_MaxDepth2 = m_MaxDepth * 1.25
        End Set
    End Property
#End Region

#Region " DirectMetropolis "
    ''' <summary>
    ''' When True, GeneratePath ends a path right after its first diffuse vertex and pathl uses
    ''' Lpath; Precalc sets it on the nested engine that renders the direct-light pass in Metropolis
    ''' mode.
    ''' </summary>
    Private _DirectMetropolis As Boolean = False
    Public Property DirectMetropolis As Boolean
        Get
            Return _DirectMetropolis
        End Get
        Set(ByVal Value As Boolean)
            _DirectMetropolis = Value
        End Set
    End Property
#End Region

#Region " Precalc "
    ''' <summary>
    ''' Per-screen permutation and offset, keyed by screen number (TaskIndex divided by
    ''' m_NumTasksForScreen, rounded up); RenderSamples adds the entry for a new screen and drops
    ''' the one before it.
    ''' </summary>
    Private m_ParametersForScreen As Dictionary(Of Integer, ParametersForScreen)
    ''' <summary>
    ''' Slots handed out per task, and the divisor that splits one screen's worth of pixels into
    ''' tasks.
    ''' </summary>
    Private m_NumSampleRefresh As Integer = 5000
    ''' <summary>
    ''' Running count of slots handed out by getNextSamples, capped at m_NumSamples and raised with
    ''' Interlocked.Add.
    ''' </summary>
    Private m_SampleIndex As Long
    Private m_DrawingNumPixel As Integer
    ''' <summary>
    ''' m_NumSamples is the whole slot budget, Quality.NumSamples times the pixel count;
    ''' m_SamplesDone counts slots drawn so far and drives the refresh test in DrawSamples.
    ''' </summary>
    Private m_NumSamples, m_SamplesDone As Long
    Private m_NumTasksForScreen As Integer = 0
    ''' <summary>
    ''' Count of output splats and the sum of their Weight2, the latter scaled by 1,000,000 so it
    ''' can be kept in a Long and summed with Interlocked.Add.
    ''' </summary>
    Private m_SamplesDone2 As Long = 0
    Private m_TotalWeight As Long = 0
    ''' <summary>
    ''' Prepares everything the tasks read: the light list and its selection distribution, the
    ''' optional direct-light pass, the optional two-stage map, ToneFactor, then the Metropolis
    ''' counters. The two-stage map must exist before the tone-map loop, which divides by it. If the
    ''' direct pass is interrupted or throws, the method returns before the Metropolis counters and
    ''' the per-screen dictionary are set.
    ''' </summary>
    Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
        MyBase.Precalc(v_RTParameters)

        ' Fresh timers and a zeroed wrong-path counter for this render; pathl starts and stops
        ' g_Time_Shader around every path.
        g_Time_CheckPolyIntersect = New Stopwatch
        g_Time_Traversal = New Stopwatch
        g_Time_Shader = New Stopwatch
        g_MSPathWrong = 0


        Dim Interrupted As Boolean = False
        With v_RTParameters.ViewPort
            Dim ClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea
            ' The copy's Right and Down are lowered by one before being used as inclusive bounds
            ' in the refresh loop below and stored in m_RTClipArea.
            ClipArea.Right -= 1
            ClipArea.Down -= 1

            ' The product is taken in ULong so large screens cannot overflow; 640 x 480 gives
            ' 307,200.
            Dim m_iNumPixels As ULong = CULng(.ScreenSize.X) * CULng(.ScreenSize.Y)
            '####################################################################################################
            '                      Direct Lighting
            '####################################################################################################
            Dim MonteCarloDirectLight As MonteCarlo
            Dim MetroDirectLight As MetropolisML7d

            ' Both are built before any path is traced, since GetDirectLightRay and
            ' GetDirectLightSample index m_DirectLights and draw from m_lightDistribution.
            m_DirectLights = GetDirectLights(v_RTParameters)

            m_lightDistribution = ComputeLightSamplingCDF()

            ' With a direct-light channel selected, a whole separate render computes direct
            ' lighting first. Its channel images are copied and reinstalled through
            ' SetDirectLightChannels, and Lpath and Lbidir then skip direct sampling at vertices
            ' reached from the camera through specular vertices only.
            If DirectLightChannel <> DirectType.none Then
                Dim HDRLuce As Drawing.HDR
                Dim DiffuseLuce As Drawing.HDR
                Dim SpecularLuce As Drawing.HDR
                Dim EmissionLuce As Drawing.HDR
                Dim Transmission As Drawing.HDR

                ' The Monte Carlo direct pass gets no diffuse bounces, this engine's depth for the
                ' reflection, refraction and shadow channels with 3 samples each, and a Halton
                ' anti-aliasing engine with DirectLightNumSamples samples per pixel.
                If DirectLightChannel = DirectType.MonteCarlo Then
                    MonteCarloDirectLight = New MonteCarlo
                    MonteCarloDirectLight.Diffusion.MaxDepth = 0
                    MonteCarloDirectLight.Reflection.MaxDepth = m_MaxDepth
                    DirectCast(MonteCarloDirectLight.Reflection, ChannelAttributes_MC).BounceQuality = 0.1!
                    DirectCast(MonteCarloDirectLight.Reflection, ChannelAttributes_MC).MaxSamples = 3
                    MonteCarloDirectLight.ReflectionInternal.MaxDepth = m_MaxDepth
                    DirectCast(MonteCarloDirectLight.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1!
                    DirectCast(MonteCarloDirectLight.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3
                    MonteCarloDirectLight.Refraction.MaxDepth = m_MaxDepth
                    DirectCast(MonteCarloDirectLight.Refraction, ChannelAttributes_MC).BounceQuality = 0.1!
                    DirectCast(MonteCarloDirectLight.Refraction, ChannelAttributes_MC).MaxSamples = 3
                    MonteCarloDirectLight.TransmissionShadow = False
                    MonteCarloDirectLight.Shadows.MaxDepth = m_MaxDepth
                    DirectCast(MonteCarloDirectLight.Shadows, ChannelAttributes_MC).BounceQuality = 0.1!
                    DirectCast(MonteCarloDirectLight.Shadows, ChannelAttributes_MC).MaxSamples = 3
                    If DepthOfField Then
                        MonteCarloDirectLight.DepthOfField.MaxDepth = m_MaxDepth
                        MonteCarloDirectLight.DepthOfField.Samples = 3
                        MonteCarloDirectLight.DepthOfField.Enable = True
                    End If
                    MonteCarloDirectLight.EnvironmentHowLight = EnvironmentHowLight
                    MonteCarloDirectLight.EnvMap = EnvMap

                    MonteCarloDirectLight.CanRenderLightScanline = False

                    Dim asae As New AA.Sampling
                    asae.Quality = New AA.Sampling.HaltonPresetsType(AA.Sampling.HaltonPresets.Custom, DirectLightNumSamples)
                    asae.Type = BELSAZO.Engine.AA.Sampling.SamplingType.Halton
                    MonteCarloDirectLight.AAEngine = asae

                    ' The pass runs with interruption tracked: an exception is logged, stops
                    ' rendering and marks the pass interrupted, so Precalc returns at the check
                    ' after both branches.
                    Dim v_RT_Parameters As New Scene.RT_Parameters(v_RTParameters, MonteCarloDirectLight)

                    Try
                        v_RTParameters.Scene.RunRendering(v_RT_Parameters, Interrupted)
                    Catch ex As System.Exception
                        Exception.Exception.ErrorLog(ex)
                        Interrupted = True
                        v_RTParameters.Rendering = False
                    End Try
                    MonteCarloDirectLight.EnvMap = Nothing
                    MonteCarloDirectLight.Dispose()
                    MonteCarloDirectLight = Nothing
                ElseIf DirectLightChannel = DirectType.Metropolis Then
                    ' The nested Metropolis engine shares Quality, TwoStage, MaxDepth and the
                    ' environment settings. Its DirectLightChannel keeps the default none, so its
                    ' own Precalc, if run, does not start another direct pass, and
                    ' DirectMetropolis makes its paths stop after the first diffuse vertex.
                    MetroDirectLight = New MetropolisML7d
                    MetroDirectLight.DirectMetropolis = True
                    MetroDirectLight.Quality = Quality
                    MetroDirectLight.TwoStage = TwoStage

                    MetroDirectLight.MaxDepth = MaxDepth
                    MetroDirectLight.EnvironmentHowLight = EnvironmentHowLight
                    MetroDirectLight.EnvMap = EnvMap

                    Dim v_RT_Parameters As New Scene.RT_Parameters(v_RTParameters, MetroDirectLight)

                    Try
                        v_RTParameters.Scene.RunRendering(v_RT_Parameters, Interrupted)
                    Catch ex As System.Exception
                        Exception.Exception.ErrorLog(ex)
                        Interrupted = True
                        v_RTParameters.Rendering = False
                    End Try
                    MetroDirectLight.EnvMap = Nothing
                    MetroDirectLight.Dispose()
                    MetroDirectLight = Nothing
                End If

                If Interrupted Then Return

                ' Copies of the five channel images are taken before the call to ResetBuffer and
                ' passed back through SetDirectLightChannels.
                HDRLuce = New Drawing.HDR(v_RTParameters.Channels.OpacityChannelHDR)
                DiffuseLuce = New Drawing.HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                SpecularLuce = New Drawing.HDR(v_RTParameters.Channels.SpecularChannelHDR)
                EmissionLuce = New Drawing.HDR(v_RTParameters.Channels.EmissionChannelHDR)
                Transmission = New Drawing.HDR(v_RTParameters.Channels.TransmissionChannelHDR)

                v_RTParameters.Channels.ResetBuffer(New System.Drawing.Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)
                Dim w As Integer
                Dim h As Integer
                v_RTParameters.Channels.SetDirectLightChannels(HDRLuce, DiffuseLuce, SpecularLuce, EmissionLuce, Transmission)
                ' Every pixel inside the clip area is refreshed with gain 1 and copied to the
                ' bitmap buffer; DoEvents lets pending window messages run so the result can be
                ' shown.
                For h = ClipArea.Top To ClipArea.Down
                    For w = ClipArea.Left To ClipArea.Right
                        .Multichannel.RefreshValue(w, h, 1.0!, 1, False)
                    Next
                Next
                .Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)
                .Get_ImageBuffer()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Builds the class-level shuffled pixel order and records width and height, which the
            ' ParametersForScreen entries created in RenderSamples take as their size.
            ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)

            m_RTClipArea = ClipArea

            ' Two-stage mode renders a low-resolution luminance map, blurs it and enlarges it into
            ' m_imgTwoStage, one value per full-resolution pixel. GetMetroSamples and the tone-map
            ' loop divide each path's radiance by this value at its pixel, and GetMetroSamples
            ' multiplies splat weights by it again, so acceptance works on luminance relative to
            ' the map.
            If TwoStage Then
                Dim picSize As Point2D
                picSize = v_RTParameters.ViewPort.ScreenSize
                ' The camera projection is switched to the reduced size, 640 x 480 with factor 16
                ' giving 40 x 30, and restored to picSize once the map is built.
                TwoStageScreenSize = New Point2D(picSize.X / MetroTwoStageResize, picSize.Y / MetroTwoStageResize)
                v_RTParameters.ViewPort.Camera.RefreshProjectionMatrix(TwoStageScreenSize)

                Dim imgResized(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single

                m_BootStrap = True

                Dim beforeLargeProab As Single = LargeProb
                ' Each of the 128 passes adds 1/128 of a path's luminance at every small pixel, so
                ' the map holds the mean of 128 paths per pixel; for 40 x 30 that is 153,600
                ' paths, and paths returning Null add nothing.
                Dim bootstrapSample As Single = 1.0! / MetroTwoStageNCount
                For numCampioneTemp As Integer = 1 To MetroTwoStageNCount
                    For x As Integer = 0 To TwoStageScreenSize.X - 1
                        For y As Integer = 0 To TwoStageScreenSize.Y - 1
                            ResetPixel()
                            Dim SampleCamera As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                            ' The screen coordinate is the integer small-pixel position itself,
                            ' with no jitter.
                            Dim sampleScreenX As Single = x
                            Dim sampleScreenY As Single = y

                            SampleCamera.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, sampleScreenX, sampleScreenY))

                            Dim ScreenX, ScreenY As Single
                            With SampleCamera.value(0)
                                ScreenX = .Screen.X
                                ScreenY = .Screen.Y
                            End With
                            Dim PathPosition As New PointF2D(ScreenX, ScreenY)

                            Dim SampleLight As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                            Dim Radiance As RTColor = pathl(v_RTParameters, PathPosition.pX, PathPosition.pY, SampleCamera, SampleLight)
                            If Not Radiance.isNull Then
                                imgResized(x + y * TwoStageScreenSize.X) += Radiance.ToColorF().Luminance * bootstrapSample
                            End If
                        Next
                    Next
                Next

                ' 1) convolution
                Dim imgTemp(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single

                ' Blurs with the 5x5 Gaussian of imgGaussPixel into a separate array, so every
                ' output reads only unblurred values.
                For x As Integer = 0 To TwoStageScreenSize.X - 1
                    For y As Integer = 0 To TwoStageScreenSize.Y - 1
                        imgTemp(x + y * TwoStageScreenSize.X) = imgGaussPixel(imgResized, TwoStageScreenSize, New Point2D(x, y))
                    Next
                Next
                imgResized = imgTemp

                ' 2) enlarging, bilinear
                ReDim m_imgTwoStage(picSize.X * picSize.Y)

                ' Bilinear enlargement: full pixel (x, y) reads the small map at (x / 16, y / 16);
                ' pixel 100 reads position 6.25, weighting small pixels 6 and 7 by 0.75 and 0.25.
                For x As Integer = 0 To picSize.X - 1
                    For y As Integer = 0 To picSize.Y - 1
                        Dim picoFX As Single = x
                        Dim picoFY As Single = y

                        picoFX /= MetroTwoStageResize
                        picoFY /= MetroTwoStageResize
                        m_imgTwoStage(x + y * picSize.X) = ImgBifilterPixel(imgResized, TwoStageScreenSize, New PointF2D(picoFX, picoFY))
                    Next
                Next

                ' Debug output: the enlarged map is written as a grey HDR image into a test folder
                ' beside the executing assembly, creating the folder when missing.
                If TwoStageDebug Then
                    'test twoStage
                    Dim pathfile As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).AbsolutePath
                    pathfile = System.IO.Path.GetDirectoryName(pathfile) & "\test\"
                    If (Not System.IO.Directory.Exists(pathfile)) Then
                        System.IO.Directory.CreateDirectory(pathfile)
                    End If
                    Dim SapHDR As New Drawing.HDR
                    SapHDR.ResetBuffer(New System.Drawing.Size(picSize.X, picSize.Y), ColorF.Zero)
                    For numy As Integer = 0 To picSize.Y - 1
                        For numx As Integer = 0 To picSize.X - 1
                            Dim nuluce As Single = m_imgTwoStage(numx + numy * picSize.X)
                            SapHDR.SetValue(numx, numy, New ColorF(nuluce))
                        Next
                    Next
                    SapHDR.SavePicture(pathfile & "TestTwoStage.hdr")
                    SapHDR.Dispose()
                End If
                v_RTParameters.ViewPort.Camera.RefreshProjectionMatrix(picSize)
                m_BootStrap = False

                LargeProb = beforeLargeProab
            End If

            m_BootStrap = True
            Dim Temp As Single = LargeProb
            ' ToneFactor stays 1 when no estimate sample returns a non-Null radiance.
            ToneFactor = 1.0!

            'Analisi della media e Generazione del ToneFactor
            Dim NumSamples As Integer = m_iNumPixels * ToneMapPercSamples
            Dim AvgLum As Single = 0
            Dim NumAvgLumSample As Integer = 0

            For i As Integer = 1 To NumSamples
                ResetPixel()
                Dim SampleCamera As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                Dim usedSamp As Single = Halton(i, 2, 0)
                Dim usedSamp2 As Single = Halton(i, 3, 0)
                Dim sampleScreenX As Single = usedSamp * v_RTParameters.ViewPort.ScreenSize.X
                Dim sampleScreenY As Single = usedSamp2 * v_RTParameters.ViewPort.ScreenSize.Y

                SampleCamera.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, sampleScreenX, sampleScreenY))

                Dim ScreenX, ScreenY As Single
                With SampleCamera.value(0)
                    ScreenX = .Screen.X
                    ScreenY = .Screen.Y
                End With
                Dim PathPosition As New PointF2D(ScreenX, ScreenY)

                Dim SampleLight As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                Dim Radiance As RTColor = pathl(v_RTParameters, PathPosition.pX, PathPosition.pY, SampleCamera, SampleLight)
                ' In two-stage mode the radiance is divided by the map value at its clamped pixel,
                ' as GetMetroSamples does, and a zero map value turns the sample into Null,
                ' leaving it out of the average.
                If Me.TwoStage Then
                    Dim topLum As Single = 0
                    Dim valX As Integer = Clamp(CInt(ScreenX), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                    Dim valY As Integer = Clamp(CInt(ScreenY), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                    topLum = m_imgTwoStage(valX + valY * v_RTParameters.ViewPort.ScreenSize.X)
                    If topLum > 0 Then
                        Radiance.Multiply(1 / topLum)
                    Else
                        Radiance = RTColor.Null
                    End If
                End If

                If Not Radiance.isNull Then
                    AvgLum += Radiance.ToColorF().Luminance()
                    NumAvgLumSample += 1
                End If
            Next
            ' Mean luminance over non-Null paths, divided by the per-pixel sample count and
            ' doubled: a mean of 0.4 with 100 samples per pixel gives 0.4 / 100 x 2 = 0.008.
            ' DrawSamples multiplies this into every refresh gain.
            If NumAvgLumSample > 0 Then
                ToneFactor = AvgLum / NumAvgLumSample / m_Quality.NumSamples * 2
            End If

            'da qua in poi è metropolis
            m_BootStrap = False
            LargeProb = Temp
            '########################################################################
            '                  start of metropolis
            '########################################################################

            ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)

            ResetPixel()
            Status.Reset()
            ' Counters restart for the Metropolis passes; m_SampleIndex counts slots handed out
            ' and m_SamplesDone slots drawn.
            m_SampleIndex = 0

            m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
            ' Total budget computed in Long: 100 x 307,200 = 30,720,000 slots.
            m_NumSamples = CLng(m_Quality.NumSamples) * CLng(m_DrawingNumPixel)

            m_SamplesDone = 0

            m_SamplesDone2 = 0
            m_TotalWeight = 0

            ' Tasks per screen, rounded up: 307,200 / 5,000 = 61.44 gives 62 tasks, the last
            ' taking the 2,200-pixel remainder in getNextSamples.
            m_NumTasksForScreen = Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh)

            ' A new dictionary on every Precalc, so per-screen tables from an earlier render are
            ' not reused.
            m_ParametersForScreen = New Dictionary(Of Integer, ParametersForScreen)
        End With
    End Sub
#End Region

#Region " NumSampleRefresh "
    <System.ComponentModel.Browsable(False)> _
    Public Property NumSampleRefresh As Integer
        Get
            Return m_NumSampleRefresh
        End Get
        Set(ByVal Value As Integer)
            m_NumSampleRefresh = Value
        End Set
    End Property
#End Region

#Region " getNextSamples "
    ''' <summary>
    ''' Hands out the next batch of empty slots; only the count matters, since RenderSamples picks
    ''' positions itself. A task gets m_NumSampleRefresh slots unless its index is a multiple of
    ''' m_NumTasksForScreen, in which case it gets the rest of the screen: 307,200 - 5,000 x 61 =
    ''' 2,200. The batch is cut so the running total does not pass m_NumSamples, giving an empty
    ''' array once the budget is spent.
    ''' </summary>
    Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, _
                                             ByVal v_RTParameters As Scene.RT_Parameters) As BELSAZO.Engine.AA.Sample()
        Dim arSamples(-1) As AA.Sample

        Dim currentNumSample As Integer = m_NumSampleRefresh
        If TaskIndex Mod m_NumTasksForScreen = 0 Then
            currentNumSample = m_DrawingNumPixel - m_NumSampleRefresh * (m_NumTasksForScreen - 1)
        End If

        ' With 1,000 slots left and 5,000 requested the batch shrinks to 1,000; a negative
        ' remainder becomes 0, and ReDim to -1 gives an empty array.
        If m_SampleIndex + currentNumSample >= m_NumSamples Then
            currentNumSample = m_NumSamples - m_SampleIndex
            If currentNumSample < 0 Then
                currentNumSample = 0
            End If
        End If

        ReDim arSamples(currentNumSample - 1)
        For i As Integer = 1 To currentNumSample
            arSamples(i - 1) = New AA.Sample(New PointF2D(0, 0))
        Next
        Interlocked.Add(m_SampleIndex, currentNumSample)
        Return arSamples
    End Function
#End Region

#Region " DrawSamples "
    ''' <summary>
    ''' Adds a task's splats to the multichannel image, then refreshes the whole image once the
    ''' slots drawn reach another full sample per pixel, or when the budget is used up. Weight2 is
    ''' summed per call and added to m_TotalWeight in millionths so Interlocked.Add can work on a
    ''' Long.
    ''' </summary>
    Public Overrides Sub DrawSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As AA.Sample, ByRef arSamplesOut() As AA.Sample)
        Dim v_Multichannel As BELSAZO.Drawing.Multichannel = v_RTParameters.ViewPort.Multichannel
        Dim NewWeight = 0!
        For Each Sample As AA.Sample In arSamplesOut

            ' Without a filter, a sample lands on the pixel that contains it, with its own
            ' weights.
            If Me.Filter = Filters.None Then
                v_Multichannel.AddValue(Math.Floor(Sample.Position.X), _
                                        Math.Floor(Sample.Position.Y), _
                                        Sample.OriginalColor, _
                                        Sample.Weight, _
                                        Sample.Weight2)

            Else
                ' With a filter the sample keeps its fractional position, and the precomputed
                ' m_arFilter table is passed along for weighting it over the pixels around it.
                v_Multichannel.AddValue(Sample.Position.X, _
                                        Sample.Position.Y, _
                                        Sample.OriginalColor, _
                                        m_arFilter, _
                                        Sample.Weight, _
                                        Sample.Weight2)
            End If
            NewWeight += Sample.Weight2
        Next

        ' Counts entries of the input slot array, not splats, so one pass means one slot per pixel
        ' however many splats each slot produced.
        Interlocked.Add(m_SamplesDone, arSamplesIn.Count)
        Interlocked.Add(m_SamplesDone2, arSamplesOut.Count)
        Interlocked.Add(m_TotalWeight, CLng(NewWeight * 1000000))

        ' With 307,200 pixels the first refresh comes once 307,200 slots are drawn (floor of the
        ' ratio 1 reaches 0 + 1), the next at 614,400 and so on; reaching m_NumSamples forces a
        ' refresh as well.
        If (Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= Status.SamplePerPixel + 1) Or (m_SamplesDone >= m_NumSamples) Then
            Dim currentVersion As Integer = m_Quality.NumSamples

            ' Gain is ToneFactor times the slot budget over the total splat weight: ToneFactor
            ' 0.008, a budget of 30,720,000 and a total Weight2 of 2,500,000 give 0.008 x 12.288,
            ' about 0.098. The refresh is skipped while m_TotalWeight is still zero.
            Dim gain As Single = ToneFactor * (m_NumSamples / (m_TotalWeight / 1000000))
            If m_TotalWeight > 0 Then
                v_Multichannel.RefreshAllValues(gain, currentVersion, True)
            End If
            Status.IncSamplePerPixel()
        End If
    End Sub
#End Region

#Region " RenderSamples "
    ''' <summary>
    ''' Runs one Markov chain over the batch. For each slot it calls GetMetroSamples repeatedly,
    ''' keeping small-step mutations, until a step is large; a large step proposes the slot's own
    ''' pixel, so every slot ends on a proposal at its pixel. Of the two splats per step, the
    ''' current state and the proposal, those with positive Weight are kept. The chain state starts
    ''' empty on every call, so the first step's current-state splat is Zero.
    ''' </summary>
    Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByRef Results() As AA.Sample)
        ' Sized for the expected output: each step gives up to two samples, and a slot takes about
        ' 1/LargeProb steps. With 5000 slots and LargeProb 0.3 the starting size is 33,333.
        ReDim Results(Samples.Count * 2 * (1 / LargeProb))
        Dim NewSamples() As AA.Sample = {}
        Dim iResultLength As Integer = -1
        '####################
        Dim SampleCamera As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
        Dim SampleLight As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)


        Dim PathPosition As PointF2D
        Dim Radiance As RTColor = RTColor.Zero
        Dim RadianceW As Single = 0 'radiance peso
        Dim LumeRadiance As Single = 0
        Dim PDFs As Single = 0
        ' Screen number: with 62 tasks per screen, tasks 1 to 62 map to screen 1 and 63 to 124 to
        ' screen 2.
        Dim TasksForScreen As Integer = Math.Ceiling(TaskIndex / m_NumTasksForScreen)
        ' The key is checked and the entry read inside the lock, so each screen's entry is added
        ' once. The block that adds an entry removes the previous screen's entry and frees its table.
        Dim d() As Single
        Dim largeStepPixelNum() As Integer
        SyncLock m_ParametersForScreen
            If m_ParametersForScreen.ContainsKey(TasksForScreen) = False Then
                m_ParametersForScreen.Add(TasksForScreen, New ParametersForScreen(TasksForScreen, width, height))
                If m_ParametersForScreen.ContainsKey(TasksForScreen - 1) Then
                    m_ParametersForScreen(TasksForScreen - 1).EraseItems()
                    m_ParametersForScreen.Remove(TasksForScreen - 1)
                End If
            End If

            ' The arrays are fetched inside the lock and used after it; this task keeps its
            ' references even after a later screen removes the dictionary entry.
            d = m_ParametersForScreen(TasksForScreen).d
            largeStepPixelNum = m_ParametersForScreen(TasksForScreen).largeStepPixelNum
        End SyncLock
        ' Offset of this task's slots inside the screen, 5,000 x ((TaskIndex - 1) Mod 62): task 62
        ' starts at 305,000 so its 2,200 slots end at pixel index 307,199, and task 63 starts
        ' again at 0.
        Dim weImgNameAsLastFrame As Integer = m_NumSampleRefresh * ((((TaskIndex - 1) Mod m_NumTasksForScreen) + 1) - 1)
        For iL As Integer = 1 To Samples.Count
            '##################################################
            '   Metropolis: Sample Generation
            '##################################################

            Dim len As Integer

            ' Slot index inside the screen, which GetMetroSamples uses to pick the pixel from the
            ' shuffled permutation; slot 0 of a screen is always a large step.
            len = iL + weImgNameAsLastFrame - 1

            Dim isValid As Boolean = False
            Do Until isValid
                ' When rendering stops, Results is trimmed to the splats made so far and the
                ' method returns at once.
                If v_RTParameters.Rendering = False Then
                    ReDim Preserve Results(iResultLength)

                    Return
                End If

                ' Fresh array for each step; GetMetroSamples writes entry 1 with the current state
                ' and entry 2 with the proposal.
                ReDim NewSamples(2)
                isValid = GetMetroSamples(len, _
                                          largeStepPixelNum, _
                                          d, _
                                          v_RTParameters, _
                                          NewSamples, _
                                          0, _
                                          SampleCamera, _
                                          SampleLight, _
                                          PathPosition, _
                                          Radiance, _
                                          LumeRadiance, _
                                          RadianceW, _
                                          PDFs)
                For k As Integer = 1 To 2
                    'controlla che radianza non sia 0
                    If NewSamples(k).Weight > 0 Then
                        NewSamples(k).OriginalColor.AA = 1

                        iResultLength += 1
                        ' Results doubles when full and is trimmed to iResultLength + 1 entries
                        ' before returning.
                        If iResultLength > Results.Length - 1 Then ReDim Preserve Results(Results.Length * 2)
                        Results(iResultLength) = NewSamples(k)
                    End If
                Next

            Loop

        Next

        ReDim Preserve Results(iResultLength)
    End Sub
#End Region

#Region " SampleIndex "
    ''' <summary>
    ''' Progress reports slots drawn, m_SamplesDone, against the budget given by SampleNumber.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Overrides ReadOnly Property SampleIndex As ULong
        Get
            Return m_SamplesDone
        End Get
    End Property
#End Region

#Region " SampleNumber "
    <System.ComponentModel.Browsable(False)> _
    Public Overrides ReadOnly Property SampleNumber As ULong
        Get
            Return m_NumSamples
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Random numbers for base-class sampling come from RandUnit; the session argument is not read.
    ''' </summary>
    Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
        Return RandUnit()
    End Function


#Region " ToneFactor "
    ''' <summary>
    ''' Set by Precalc from the tone-map estimate and multiplied into every refresh gain in
    ''' DrawSamples.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property ToneFactor As Single
#End Region

#Region " ToneMapPercSamples "
    ''' <summary>
    ''' Fraction of the pixel count traced for the ToneFactor estimate; 0.25 after Initialize.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property ToneMapPercSamples As Single
#End Region

#Region " LargeProb "
    ''' <summary>
    ''' Chance that a Metropolis step is large; since each slot ends on a large step, a slot takes
    ''' about 1 / LargeProb steps, about 3.3 at 0.3.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property LargeProb As Single
#End Region

    Private largeStepPixelNum() As Integer
    Private width As Integer
    Private height As Integer

    Public Sub ResetPixel()
    End Sub

    ''' <summary>
    ''' Fills the class-level array with 0 to width x height - 1 and shuffles it, and stores width
    ''' and height for the ParametersForScreen entries created in RenderSamples.
    ''' </summary>
    Public Sub ResetMetropolis(ByVal v_width As Integer, ByVal v_height As Integer)
        ReDim largeStepPixelNum(v_width * v_height - 1)
        For i As Integer = 0 To largeStepPixelNum.Length - 1
            largeStepPixelNum(i) = i
        Next
        Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)
        width = v_width
        height = v_height
    End Sub

#Region " Quality "
    ''' <summary>
    ''' Samples per pixel; Precalc multiplies it by the pixel count for the slot budget and divides
    ''' the tone-map mean by it.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(Properties.Presets.PresetsConverter)), _
     System.ComponentModel.Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property Quality As HaltonPresetsType
        Get
            Return m_Quality
        End Get
        Set(ByVal Value As HaltonPresetsType)
            m_Quality = Value
        End Set
    End Property
    Protected m_Quality As HaltonPresetsType
#End Region

    ''' <summary>
    ''' Per-screen state for large steps. d holds a two-dimensional offset in [0, 1) from the
    ''' scrambled sequence point numbered by the screen ID, added to every large-step position of
    ''' that screen, and largeStepPixelNum is a new shuffled order of all pixel indices, so each
    ''' screen's slots cover every pixel index once in a different order.
    ''' </summary>
    Public Structure ParametersForScreen
        Public d As Single()
        Public largeStepPixelNum As Integer()
        Public Sub New(ByVal IDScreen As Integer, ByVal width As Integer, ByVal height As Integer)
            ' Two 32-bit scrambles from RandUnit scaled by 4294967296, capped at UInteger.MaxValue
            ' so the conversion stays in range.
            Dim scrambleRND As UInteger() = {CUInt(Math.Min(Math.Floor(RandUnit() * 4294967296.0R), UInteger.MaxValue)), _
                                             CUInt(Math.Min(Math.Floor(RandUnit() * 4294967296.0R), UInteger.MaxValue))}
            ReDim d(2)
            Sample02(IDScreen, scrambleRND, d)

            ReDim largeStepPixelNum(width * height - 1)
            For i As Integer = 0 To largeStepPixelNum.Length - 1
                largeStepPixelNum(i) = i
            Next
            Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length, 1)
        End Sub
        ''' <summary>
        ''' sto finendo la memoria
        ''' quando sono finiti i campioni possiamo bassare questi puntatori
        ''' tanto non li chiamo più a questo giro
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub EraseItems()
            ReDim largeStepPixelNum(-1)
        End Sub
    End Structure

#Region " DirectLightChannel "
    ''' <summary>
    ''' With none, direct light is sampled at camera vertices by Lpath and Lbidir; with MonteCarlo
    ''' or Metropolis, a separate render in Precalc supplies it for vertices reached from the camera
    ''' through specular vertices only.
    ''' </summary>
    Public Enum DirectType
        none = 0
        MonteCarlo = 1
        Metropolis = 2
    End Enum
    Private _DirectLightChannel As DirectType
    Public Property DirectLightChannel As DirectType
        Get
            Return _DirectLightChannel
        End Get
        Set(ByVal Value As DirectType)
            _DirectLightChannel = Value
        End Set
    End Property
#End Region

#Region " DirectLightNumSamples "
    ''' <summary>
    ''' Halton samples per pixel for the Monte Carlo direct pass; 32 unless changed.
    ''' </summary>
    Private _DirectLightNumSamples As Integer = 32
    Public Property DirectLightNumSamples As Integer
        Get
            Return _DirectLightNumSamples
        End Get
        Set(ByVal Value As Integer)
            _DirectLightNumSamples = Value
        End Set
    End Property
#End Region

#Region " GetMetroSamples "
    ''' <summary>
    ''' One Metropolis step. Both samplers mutate through next(bIsBig), and a large step also pins
    ''' the camera sample's screen position to the slot's pixel. The proposal's luminance, divided
    ''' by the two-stage map when that mode is on, gives the acceptance Candidate = min(1, new /
    ''' current). Samples(1) gets the current state weighted (1 - Candidate) / current luminance and
    ''' Samples(2) the proposal weighted Candidate / new luminance; RandUnit then decides
    ''' acceptance. Returns whether the step was large.
    ''' </summary>
    Private Function GetMetroSamples(ByVal SampleIndex As Integer, _
                                     ByRef largeStepPixelNum As Integer(), _
                                     ByVal d As Single(), _
                                     ByVal v_RTParameters As Scene.RT_Parameters, _
                                     ByRef Samples() As AA.Sample, _
                                     ByVal NumGeneratedSamples As Integer, _
                                     ByRef v_SampleCamera As MetroSampler6i, _
                                     ByRef v_SampleLight As MetroSampler6i, _
                                     ByRef v_Position As PointF2D, _
                                     ByRef v_Radiance As RTColor, _
                                     ByRef v_LumeRadiance As Single, _
                                     ByRef v_RadianceW As Single, _
                                     ByRef v_PDF As Single) As Boolean 'boolean se è un large step oppure no

        '##################################################
        '   Metropolis: Sample Generation
        '##################################################

        Dim bIsBig As Boolean = (RandUnit() < LargeProb) Or (SampleIndex = 0)

        Dim NewSampleCamera As MetroSampler6i = v_SampleCamera.next(bIsBig)
        Dim NewSampleLight As MetroSampler6i = v_SampleLight.next(bIsBig)

        If bIsBig = True Then
            Dim AreaLeft As Integer = 0
            Dim GeneratedSamples As Integer = 0
            Dim AreaRight As Integer = AreaLeft + v_RTParameters.ViewPort.ScreenSize.X

            Dim sampleScreenX As Single
            Dim sampleScreenY As Single

            ' Position from the permutation: with width 640 and pixel number 1,300, x = 1,300 Mod
            ' 640 + d(0) = 20 + d(0) and y = 1,300 \ 640 + d(1) = 2 + d(1).
            sampleScreenX = AreaLeft + ((largeStepPixelNum(SampleIndex) Mod (AreaRight - AreaLeft)) + d(0))
            sampleScreenY = CSng(GeneratedSamples + (largeStepPixelNum(SampleIndex) \ (AreaRight - AreaLeft))) + d(1)

            NewSampleCamera.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, sampleScreenX, sampleScreenY))
        End If

        Dim NewRadiance As RTColor
        Dim NewPosition As PointF2D

        NewPosition = NewSampleCamera.value(0).Screen

        NewRadiance = pathl(v_RTParameters, NewPosition.X, NewPosition.Y, NewSampleCamera, NewSampleLight)
        If NewRadiance.DiffuseChannel.R = -1 Then
            g_MSPathWrong += 1
        End If

        Dim NewLumeRadiance As Single = 0
        Dim resizeFactor As Single = 1

        ' The map value at the clamped pixel divides the radiance and is kept in resizeFactor so
        ' splat weights can be multiplied by it again; where the map is zero the proposal gets
        ' zero radiance.
        If TwoStage Then
            resizeFactor = m_imgTwoStage(Clamp(CInt(NewPosition.X), 0, v_RTParameters.ViewPort.ScreenSize.X - 1) + _
                               Clamp(CInt(NewPosition.Y), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1) * v_RTParameters.ViewPort.ScreenSize.X)
            If resizeFactor > 0 Then
                NewRadiance.Multiply(1 / resizeFactor)
            Else
                NewRadiance = RTColor.Zero
            End If
        End If
        NewLumeRadiance = NewRadiance.ToColorF.Luminance

        Dim Candidate As Single
        ' Current luminance 2 and proposal luminance 1 give Candidate 0.5.
        Candidate = QuickMin(1, NewLumeRadiance / v_LumeRadiance)

        ' With those numbers the current state splats with weight 1 / 2 x 0.5 = 0.25 and Weight2
        ' 0.5, the proposal with 1 / 1 x 0.5 = 0.5 and Weight2 0.5; in two-stage mode each weight
        ' is multiplied by its map value. A proposal with Candidate 1 leaves the current state
        ' without a splat.
        If (v_LumeRadiance > 0.0!) And (Candidate < 1.0!) Then
            Dim newWeightPDF As Single = 1 / v_LumeRadiance * (1.0! - Candidate)
            If TwoStage Then
                newWeightPDF *= v_PDF
            End If
            ' An infinite weight is replaced by a Zero sample, so it never reaches the image.
            If Single.IsInfinity(newWeightPDF) Then
                Samples(1) = AA.Sample.Zero
            Else
                Samples(1) = New AA.Sample(v_Position, v_Radiance, newWeightPDF, (1.0! - Candidate), RTColor.Zero)
            End If
        Else

            Samples(1) = AA.Sample.Zero
        End If

        If NewLumeRadiance > 0.0! Then
            Dim newWweightPDF2 As Single = (1.0! / NewLumeRadiance) * Candidate
            If TwoStage Then
                newWweightPDF2 *= resizeFactor
            End If
            If Single.IsInfinity(newWweightPDF2) Then
                Samples(2) = AA.Sample.Zero
            Else
                Samples(2) = New AA.Sample(NewPosition, NewRadiance, newWweightPDF2, Candidate, RTColor.Zero)
            End If
        Else

            Samples(2) = AA.Sample.Zero
        End If

        ' Accepted with probability Candidate: new samplers built from the proposed ones become
        ' the chain state, and v_PDF keeps the proposal's map value for weighting later
        ' current-state splats.
        If RandUnit() < Candidate Then
            v_SampleCamera = New MetroSampler6i(NewSampleCamera)
            v_SampleLight = New MetroSampler6i(NewSampleLight)
            v_Position = NewPosition
            v_Radiance = NewRadiance
            v_LumeRadiance = NewLumeRadiance
            v_PDF = resizeFactor
        End If
        Return bIsBig
    End Function
#End Region

#Region " DirectLightNew "
    Private _DirectLightNew As Boolean = True
    <System.ComponentModel.Browsable(False)> Public Property DirectLightNew As Boolean
        Get
            Return _DirectLightNew
        End Get
        Set(ByVal Value As Boolean)
            _DirectLightNew = Value
        End Set
    End Property
#End Region



#Region " pathl "
    ''' <summary>
    ''' Base-class entry point for tracing one screen position; forwards to pathl with the given
    ''' samplers.
    ''' </summary>
    Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As RTColor
        Return pathl(v_RTParameters, X, Y, Sampler, Sampler2)
    End Function
    ''' <summary>
    ''' Traces one camera path at (X, Y) and gathers its light. The camera subpath comes from
    ''' GeneratePath with CSampler; unless it is a single environment vertex, a light is picked with
    ''' LSampler and joined by Lpath or Lbidir, which attach direct-light vertices to the camera
    ''' vertices. GetRTColor then sums along the path, and the result goes into the RTColor slot
    ''' chosen by the first vertex's type.
    ''' </summary>
    Public Function pathl(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef CSampler As Sampler = Nothing, Optional ByRef LSampler As Sampler = Nothing) As RTColor
        Dim LightRayVertex As LightRay
        g_Time_Shader.Start()
        'process camera ray
        Dim v_Ray1, v_Ray2 As Point3D
        v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, v_Ray1, v_Ray2)

        v_Ray1.Normalize()


        Dim v_StartRay As Ray

        If DepthOfField = True Then
            Dim lensSample As PointF2D = DirectCast(CSampler, MetroSampler6i).value(0).Lens

            v_StartRay = Get_DOFSample(v_Ray1, lensSample)

        Else

            v_StartRay = New Ray(v_Ray2, v_Ray1, Ray.RayType.Screen)
        End If

        Dim CamPath() As PathVertex
        ' Upper bound MaxDepth x 1.25, so 13 entries for MaxDepth 10 after 12.5 rounds to 12;
        ' GeneratePath trims the array to the vertices made and returns the last index, which the
        ' +1 turns into a count.
        ReDim CamPath(MaxDepth * 1.25)
        Dim iResultCameraPathLength As Integer = GeneratePath(v_RTParameters, False, New LightRay, ColorF.One, v_StartRay, CamPath, CSampler) + 1

        Dim v_ColorY As ColorF

        If CamPath.Length <> 1 OrElse CamPath(0).RType <> Ray.RayType.Environment Then

            '####################################################################################################
            '                      Light Ray
            '####################################################################################################

            Dim m_LightPath() As PathVertex
            ReDim m_LightPath(MaxDepth * 1.25)

            ' The light is chosen from the light sampler's first entry and shared by every
            ' direct-light vertex of this path, since GetDirectLightSample looks it up by
            ' LightRayVertex.ID.
            LightRayVertex = GetDirectLightRay(v_RTParameters, LSampler, 0)
            ' With no lights GetDirectLightRay returns a default LightRay whose PDF is 0, so no
            ' light vertices are added.
            If (LightRayVertex.Color > ColorF.Zero) And (LightRayVertex.PDF > 0.0!) Then
                If (Bidirectional = False) Or (DirectMetropolis = True) Then
                    Lpath(v_RTParameters, CamPath, iResultCameraPathLength, CSampler, LightRayVertex)
                Else
                    Dim LightPathResultTemp As Integer = -1

                    LightPathResultTemp = GeneratePath(v_RTParameters, True, LightRayVertex, LightRayVertex.Color, LightRayVertex.Ray, m_LightPath, LSampler)
                    ' Last index to count, as for the camera path.
                    LightPathResultTemp += 1
                    Lbidir(v_RTParameters, CamPath, iResultCameraPathLength, CSampler, m_LightPath, LightPathResultTemp, LSampler, LightRayVertex)
                End If
            End If

        End If

        v_ColorY = ColorF.Zero
        ' Back to the last index; -1 means GeneratePath kept no vertex, and the path returns Null,
        ' which callers skip through isNull.
        iResultCameraPathLength -= 1
        If iResultCameraPathLength >= 0 Then
            GetRTColor(iResultCameraPathLength, CamPath, v_ColorY, LightRayVertex)
            ' Light reaching the eye after a diffuse first hit goes in the first colour slot,
            ' after a reflection in the second, after an environment or emitter hit in the third,
            ' and after a refraction in the fourth, where a zero result becomes NearZero.
            Select Case CamPath(0).RType
                Case Ray.RayType.Diffuse
                    pathl = New RTColor(v_ColorY, ColorF.Zero, ColorF.Zero, ColorF.Zero, CamPath(0).Opacity, 1, 0, Ray.RayType.Diffuse)

                Case Ray.RayType.Reflect
                    pathl = New RTColor(ColorF.Zero, v_ColorY, ColorF.Zero, ColorF.Zero, CamPath(0).Opacity, 1, 0, Ray.RayType.Reflect)

                Case Ray.RayType.Refraction
                    If v_ColorY = ColorF.Zero Then v_ColorY = ColorF.NearZero
                    pathl = New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, v_ColorY, CamPath(0).Opacity, 1, 0, Ray.RayType.Refraction)

                Case Ray.RayType.Environment
                    pathl = New RTColor(ColorF.Zero, ColorF.Zero, v_ColorY, ColorF.Zero, CamPath(0).Opacity, 1, 0, Ray.RayType.Environment)
            End Select

        End If

        If iResultCameraPathLength = -1 Then
            pathl = RTColor.Null
        ElseIf iResultCameraPathLength = -2 Then
            pathl = RTColor.Zero
        End If

        g_Time_Shader.Stop()
    End Function
#End Region

#Region " Lbidir "
    ''' <summary>
    ''' Attaches light to each camera vertex as a list of DirectVertices: a direct-light sample and
    ''' a connection to each usable light-path vertex. Each contribution is divided by the number of
    ''' non-specular ways a path of its length can be built, using the counts in
    ''' nSpecularBeforeCamera. Only non-specular camera vertices connect, only to non-specular light
    ''' vertices, and environment light vertices join only when EnvironmentHowLight is set.
    ''' </summary>
    Public Sub Lbidir(ByVal v_RTParameters As Scene.RT_Parameters, _
                      ByRef cameraPath() As PathVertex, _
                      ByVal cameraPathLength As Integer, _
                      ByRef CameraSampler As MetroSampler6i, _
                      ByRef lightPath() As PathVertex, _
                      ByVal lightPathLength As Integer, _
                      ByRef LightSampler As MetroSampler6i, _
                       ByVal LightChoose As LightRay)
        Dim PreviousConnectedCameraSpecular As Boolean = True
        Dim bConnectedCameraSpecular As Boolean = True

        ' nSpecularBeforeCamera(k) counts pairs of camera vertex vcp and light vertex ncp with vcp
        ' + ncp + 2 = k where either vertex is specular; with two vertices on each side, length 3
        ' comes from pairs (0, 1) and (1, 0).
        Dim nSpecularBeforeCamera(cameraPathLength + lightPathLength + 1) As Integer
        For ncp As Integer = 0 To lightPathLength - 1
            For vcp As Integer = 0 To cameraPathLength - 1
                If cameraPath(vcp).SpecularBounce2 = True OrElse lightPath(ncp).SpecularBounce2 = True Then
                    nSpecularBeforeCamera(vcp + ncp + 2) += 1
                End If
            Next
        Next

        For vcp As Integer = 0 To cameraPathLength - 1

            cameraPath(vcp).DirectVertices = New List(Of PathVertex)
            Dim vc As PathVertex = cameraPath(vcp)
            With vc

                If .RType <> Ray.RayType.Environment AndAlso .objRenderSession IsNot Nothing Then
                    Dim rcc As Point3D = .objRenderSession.P
                    Dim ncc As Point3D = .objRenderSession.N

                    Dim DirectPath As PathVertex
                    ' Direct light is sampled here when no separate direct pass exists, or once a
                    ' non-specular vertex lies earlier on the path; for the first hit and for
                    ' vertices reached through specular vertices only, the direct pass supplies
                    ' it.
                    If DirectLightChannel = DirectType.none OrElse bConnectedCameraSpecular = False Then
                        'cerca il direct light del corrispondente camera vertex
                        DirectPath = GetDirectLightSample(New PathVertex(vc), CameraSampler, vcp, LightChoose)
                        DirectPath.Color *= .Alpha

                        ' A direct sample at vertex vcp makes a path of length vcp + 1: at vertex
                        ' 2 with no specular pairs counted, the colour is divided by 3. Applied
                        ' only when this vertex and the previous connected one are non-specular.
                        If (.SpecularBounce2 = False) AndAlso
                            (PreviousConnectedCameraSpecular = False) Then
                            DirectPath.Color /= vcp + 1 - nSpecularBeforeCamera(vcp + 1)

                        End If

                        .DirectVertices.Add(DirectPath)
                    End If

                    PreviousConnectedCameraSpecular = .SpecularBounce2

                    bConnectedCameraSpecular = bConnectedCameraSpecular And PreviousConnectedCameraSpecular

                    ' Connections start only from non-specular camera vertices.
                    If PreviousConnectedCameraSpecular = False Then

                        For vlp As Integer = 0 To lightPathLength - 1

                            Dim vl As PathVertex = lightPath(vlp)

                            If ((vl.RType <> Ray.RayType.Environment) Or EnvironmentHowLight) AndAlso vl.objRenderSession IsNot Nothing Then
                                Dim PreviousConnectedLightSpecular As Boolean = vl.SpecularBounce2

                                Dim vlc As Point3D = vl.objRenderSession.P
                                Dim nlc As Point3D = vl.objRenderSession.N

                                If PreviousConnectedLightSpecular = False Then

                                    Dim BidirectionalPath As New PathVertex

                                    BidirectionalPath.Color = getDirectBidirectional(vc, vl, rcc, ncc, vlc, nlc, LightChoose)

                                    ' Camera vertex 1 and light vertex 0 make length 3; with no
                                    ' specular pairs counted the weight is 1/3.
                                    Dim weight As Single = 1 / (vcp + vlp + 2 - nSpecularBeforeCamera(vcp + vlp + 2))

                                    BidirectionalPath.Color *= weight

                                    ' The stored PDF is the light sample's PDF; GetRTColor
                                    ' multiplies the colour by it and by PDFChoose.
                                    BidirectionalPath.Sample.PDF = LightChoose.PDF

                                    .DirectVertices.Add(BidirectionalPath)
                                End If

                            End If
                        Next

                    End If

                End If
            End With
        Next

    End Sub
#End Region

#Region " BidirectionalIncreaseFactor "
    ''' <summary>
    ''' Scales the 0.1 pull-back of connection shadow rays in getDirectBidirectional, giving 0.11.
    ''' </summary>
    Private Property BidirectionalIncreaseFactor As Single = 1.1!
#End Region

#Region " getDirectBidirectional "
    ''' <summary>
    ''' Joins a camera vertex to a light vertex. The BRDF at each end is evaluated towards the other
    ''' and scaled by 1 plus its specular component count, the light end also by its colour map, and
    ''' the shadow ray is traced only when both are non-zero. An unblocked connection gives camera
    ''' Alpha x camera BRDF x |nc . DF| x |nl . DF| / distance squared x light BRDF x light Alpha;
    ''' the shadow result only gates it and is not multiplied in.
    ''' </summary>
    Private Function getDirectBidirectional(ByRef VC As PathVertex, ByRef VL As PathVertex, ByVal pc As Point3D, ByVal nc As Point3D, ByVal pl As Point3D, ByVal nl As Point3D, ByVal LightChoose As LightRay) As ColorF
        Dim DF As Point3D = (pl - pc).NormalizeFun

        Dim rB As Ray = Ray.GetRayByNewDirection(pc, DF, Ray.RayType.Shadow)
        Dim LightDistance As Single = (pl - pc).Length

        ' The shortened distance serves both the shadow test and the falloff: points 2 apart give
        ' 1.89, and facing normals a falloff of 1 / 1.89 squared, about 0.28.
        LightDistance -= 0.1! * BidirectionalIncreaseFactor 'numerical problems workaround

        Dim Direct As ColorF = ColorF.Zero
        Dim uc As ColorF = BRDFD(VC.objRenderSession, VC.objRenderSession.Ray.D, -DF, DirectCast(VC.objRenderSession.Instance.Material, Material.Surface).BRDFD)
        uc *= 1 + VC.nSpecularComponents
        If uc <> ColorF.Zero Then
            Dim ul As ColorF = BRDFD(VL.objRenderSession, VL.objRenderSession.Ray.D, DF, DirectCast(VL.objRenderSession.Instance.Material, Material.Surface).BRDFD)
            ul *= 1 + VL.nSpecularComponents

            'assieme all'intensità di colore....
            ul *= VL.objRenderSession.Instance.Material.ColorMap.Get_Value(VL.objRenderSession)
            If ul <> ColorF.Zero Then
                Direct = RT_GetLightShadow(VC.objRenderSession, Nothing, rB, LightDistance, VC.objRenderSession.Depth + 1, True)
                If Direct <> ColorF.Zero Then

                    Dim Coeff As Single = (Math.Abs(nc.DOT(DF)) * Math.Abs(nl.DOT(DF))) / (LightDistance * LightDistance)

                    Direct = VC.Alpha * uc * Coeff * ul * VL.Alpha
                End If
            End If

        End If


        Return Direct
    End Function


#End Region

#Region " Lpath "
    ''' <summary>
    ''' Unidirectional form of Lbidir: each camera vertex gets at most one direct-light sample,
    ''' under the same rule about the separate direct pass, with no division by path count.
    ''' </summary>
    Public Sub Lpath(ByRef v_RTParameters As Scene.RT_Parameters, _
                     ByRef cameraPath() As PathVertex, _
                     ByVal cameraPathLength As Integer, _
                     ByRef CameraSampler As MetroSampler6i, _
                      ByVal LightChoose As LightRay)

        Dim PreviousConnectedCameraSpecular As Boolean = True
        Dim bConnectedCameraSpecular As Boolean = True

        For vcp As Integer = 0 To cameraPathLength - 1

            cameraPath(vcp).DirectVertices = New List(Of PathVertex)
            Dim vc As PathVertex = cameraPath(vcp)
            With vc

                If .objRenderSession IsNot Nothing And .RType <> Ray.RayType.Environment Then

                    Dim DirectPath As PathVertex

                    If DirectLightChannel = DirectType.none OrElse bConnectedCameraSpecular = False Then
                        DirectPath = GetDirectLightSample(New PathVertex(vc), CameraSampler, vcp, LightChoose)
                        .DirectVertices.Add(DirectPath)


                    End If
                    PreviousConnectedCameraSpecular = .SpecularBounce2
                    bConnectedCameraSpecular = bConnectedCameraSpecular And PreviousConnectedCameraSpecular

                End If
            End With
        Next


    End Sub
#End Region

#Region " BRDFD "
    ''' <summary>
    ''' Evaluates a BRDF for view V and light L on the session returned by Clone, setting V and L
    ''' there rather than on the caller's session.
    ''' </summary>
    Private Function BRDFD(ByRef r_RenderSession As RenderSession, ByVal V As Point3D, ByVal L As Point3D, ByVal objBRDFD As BRDF.BaseBRDFD) As ColorF
        Dim NewRenderSession As RenderSession
        NewRenderSession = r_RenderSession.Clone
        NewRenderSession.V = V
        NewRenderSession.L = L
        BRDFD = objBRDFD.BRDFS(NewRenderSession)
    End Function
#End Region
#Region " GetRTColor "
    ''' <summary>
    ''' Sums a camera path's light from its last vertex back to its first, so each vertex scales
    ''' what lies beyond it. A diffuse vertex adds its direct vertices, colour x Sample.PDF x
    ''' LightChoose.PDFChoose, then multiplies by its colour map; a reflection multiplies by
    ''' specular colour x PDF; a refraction met from inside multiplies by one minus its colour,
    ''' except at the first vertex; direct and environment vertices add their colour. A diffuse
    ''' vertex of albedo 0.5 before an environment vertex of 2, with no direct vertices, gives 1.
    ''' </summary>
    Private Sub GetRTColor(ByVal iLength As Integer, ByRef path() As PathVertex, ByRef myColor As ColorF, ByVal LightChoose As LightRay)

        myColor = ColorF.Zero

        If iLength >= 0 Then


            Dim Y As Integer
            For Y = iLength To 0 Step -1
                Select Case path(Y).RType
                    Case Ray.RayType.Diffuse

                        If Mutual = True Then
                            If Y + 1 <= iLength AndAlso path(Y + 1).RType = Ray.RayType.Diffuse Then
                                Dim rs0 As RenderSession = path(Y + 1).objRenderSession
                                If rs0 IsNot Nothing AndAlso rs0.Instance IsNot Nothing Then
                                    Dim mt0 As Material.Surface = DirectCast(rs0.Instance.Material, Material.Surface)
                                    If mt0 IsNot Nothing AndAlso path(Y + 1).newRay IsNot Nothing Then
                                        ' The BRDF at the next vertex is evaluated with that
                                        ' vertex's outgoing direction as both view and light.
                                        Dim cBRDF As ColorF = BRDFD(rs0, path(Y + 1).newRay.D, path(Y + 1).newRay.D, mt0.BRDFD)
                                        myColor *= cBRDF
                                    End If
                                End If
                            End If

                        End If
                        If path(Y).DirectVertices IsNot Nothing Then
                            For Each vertici As PathVertex In path(Y).DirectVertices
                                myColor += vertici.Color * vertici.Sample.PDF * LightChoose.PDFChoose
                            Next
                        End If

                        myColor *= path(Y).getVertexColor()

                    Case Ray.RayType.Reflect
                        myColor *= path(Y).getVertexColor()
                    Case Ray.RayType.Refraction
                        If path(Y).objRenderSession IsNot Nothing AndAlso path(Y).objRenderSession.Ray IsNot Nothing Then
                            If path(Y).objRenderSession.Ray.Inside Then
                                If Y > 0 Then
                                    myColor *= ColorF.One - path(Y).Color
                                End If
                            End If
                        End If

                    Case Ray.RayType.Direct
                        myColor += path(Y).getVertexColor()
                    Case Ray.RayType.Environment
                        ' An environment vertex right after a diffuse vertex adds nothing when
                        ' EnvironmentHowLight is set; at the first vertex, or after a non-diffuse
                        ' one, it always adds its colour.
                        If EnvironmentHowLight = False OrElse (Y - 1 < 0) OrElse path(Y - 1).RType <> Ray.RayType.Diffuse Then
                            myColor += path(Y).Color
                        End If
                End Select
            Next
        End If
    End Sub
#End Region

#Region " GeneratePath "
    ''' <summary>
    ''' Builds a subpath in path from RTRay, one vertex per intersection, and returns the last index
    ''' kept, -1 if none. Each surface hit picks one lobe through GetBRDFsCoefficients, samples a
    ''' new direction and multiplies Alpha by the sample weight. A path ends at a miss, a
    ''' non-surface material, an emitter met through non-diffuse rays, a failed sample through
    ''' PathWrong, or the array's end; the array is then trimmed to the kept vertices. Camera paths
    ''' record misses as environment vertices, light paths drop them.
    ''' </summary>
    Private Function GeneratePath(ByVal v_RTParameters As Scene.RT_Parameters, _
                                  ByVal bLightPath As Boolean, _
                                  ByVal Light As LightRay, _
                                  ByVal Alpha As ColorF, _
                                  ByVal RTRay As Ray, _
                                  ByRef path() As PathVertex, _
                                  ByRef Sampler As MetroSampler6i, _
                                  Optional ByVal v_bFromScanRT As Boolean = False) As Integer

        Dim CoeffT As Single
        Dim CurrentRay As Ray = RTRay
        Dim PrecedentRay As Ray = Ray.Zero
        path(0).I = Sampler.i
        path(0).Opacity = ColorF.One
        Dim v_RenderSession As New RenderSession
        Dim DiffusiveBounce As Boolean
        Dim LightPathCumulated As Boolean = True

        Dim LeftBrdfDCoeff As Single
        Dim RightBRDFsCoeff As Single
        Dim SpecularBounce As Boolean
        Dim Refraction As Boolean
        Dim MirroredLight As Boolean

        Dim LightColor As ColorF = ColorF.Null
        Dim maxLen As Integer = path.Length - 1
        Dim Len As Integer = -1
        For Len = 0 To maxLen
            path(Len).Index = Len
            ' Alpha on arrival at this vertex, the product of the initial value and the sample
            ' weights of all earlier vertices.
            path(Len).Alpha = Alpha
            Dim IPoint As IntersectionPoint = Nothing
            Dim objMaterial As Material.BaseMaterial
            Try
                IPoint = v_RTParameters.Scene.CheckIntersection(CurrentRay)
            Catch ex As System.Exception
                Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                Len -= 1
                Exit For
            End Try

            objMaterial = Nothing
            If IPoint.Instance IsNot Nothing Then
                objMaterial = IPoint.Instance.Material
            End If

            v_RenderSession = New RenderSession
            v_RenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, _
                                            IPoint.Instance, objMaterial, _
                                            CurrentRay, _
                                            Sampler)
            v_RenderSession.Intersections = IPoint.IntersectionCount
            ' Depth is one-based; the lobe choice and direction samples read the session sampler's
            ' entry Depth, and GetDirectLightSample reads entry vertex index + 1, the same entry.
            v_RenderSession.Depth = Len + 1


            v_RenderSession.V = CurrentRay.D
            v_RenderSession.V.Normalize()
            v_RenderSession.SubIndex = IPoint.SubIndex
            v_RenderSession.UV = IPoint.UV


            Ray.AddRay(CurrentRay.Type)
            If v_RenderSession.Instance IsNot Nothing Then

                v_RenderSession.N = IPoint.N

                v_RenderSession.N.Normalize()
                v_RenderSession.NOld = v_RenderSession.N
                v_RenderSession.P = IPoint.P

                RTRay.Length = IPoint.Distance

                Dim mtSurface As Material.Surface = Nothing
                mtSurface = TryCast(objMaterial, Material.Surface)
                If mtSurface IsNot Nothing Then

                    '#### ### BUMP MAP
                    If mtSurface.BumpMap.Intensity > 0.0! Then
                        With mtSurface.BumpMap
                            If .InConnectionLinked IsNot Nothing Then
                                Dim rVettore As Point3D = .Get_Value(v_RenderSession)
                                v_RenderSession.N += rVettore
                                v_RenderSession.N.Normalize()
                            End If
                        End With
                    End If
                    Dim Invert As Boolean = False
                    ' For semi-transparent materials a normal facing along the ray means outside;
                    ' otherwise the ray counts as inside when Pair(Intersections) is False, and
                    ' the normal is flipped for shading and flipped back after the diffuse step.
                    If objMaterial.OpacityMap.Intensity < 1 Then
                        'se la normale ha lo stesso verso del raggio non sono nell'oggetto
                        If v_RenderSession.N.DOT(v_RenderSession.Ray.D) > 0 Then
                            Invert = False
                        Else
                            Invert = Not Pair(v_RenderSession.Intersections)
                        End If

                        v_RenderSession.Ray.Inside = Invert
                        If Invert Then v_RenderSession.N.Invert()
                    End If

                    LightColor = ColorF.Null

                    Dim specularColorMap As ColorF = ColorF.Null
                    Dim ColorFMap As ColorF = ColorF.Null
                    Dim nSpecularComponents As Integer = 0
                    GetBRDFsCoefficients(mtSurface, v_RenderSession, LeftBrdfDCoeff, RightBRDFsCoeff, specularColorMap, CoeffT, DiffusiveBounce, SpecularBounce, Refraction, ColorFMap, LightColor, nSpecularComponents)

                    ' An emitting surface counts as a light hit only when reached by a non-diffuse
                    ' ray that did not leave a diffuse vertex; at the first vertex only the ray
                    ' type matters.
                    MirroredLight = False
                    If mtSurface.LightMap.Intensity > 0.0! Then
                        If Len > 0 Then
                            If path(Len - 1).RType <> Ray.RayType.Diffuse AndAlso CurrentRay.Type <> Ray.RayType.Diffuse Then
                                MirroredLight = True
                            End If
                        ElseIf CurrentRay.Type <> Ray.RayType.Diffuse Then
                            MirroredLight = True
                        End If
                    End If
                    path(Len).Opacity = specularColorMap
                    path(Len).nSpecularComponents = nSpecularComponents
                    ' Diffuse: the direction is sampled on a clone whose ray leaves along -N, and
                    ' its weight multiplies Alpha. With DirectMetropolis the path stops here,
                    ' after its first diffuse vertex.
                    If DiffusiveBounce = True Then
                        ' False once a diffuse bounce has happened; from then on emitters and
                        ' environment misses are kept even when a direct pass exists.
                        LightPathCumulated = False
                        Dim RTRayD As Ray = Ray.GetRayByNewDirection(v_RenderSession, -v_RenderSession.N, Ray.RayType.Diffuse)
                        Dim RenderDS As RenderSession = v_RenderSession.Clone
                        RenderDS.P = RTRayD.O
                        RenderDS.V = -RTRayD.D
                        RenderDS.Ray = RTRayD

                        Dim BrdfDSample As Material.Surface.RTBrdfSamples
                        BrdfDSample = New Material.Surface.RTBrdfSamples(1, v_RenderSession.N)
                        Get_BrdfDSamples(RenderDS, mtSurface.BRDFD, BrdfDSample)

                        path(Len).objRenderSession = v_RenderSession
                        path(Len).Sample = BrdfDSample.Samples(0)
                        path(Len).RType = Ray.RayType.Diffuse
                        path(Len).I = Sampler.i
                        If path(Len).Sample.PDF > 0.0! Then
                            'data una direzione uscente traccio il raggio
                            PrecedentRay = CurrentRay
                            CurrentRay = Ray.GetRayByNewDirection(RenderDS, path(Len).Sample.Sample, Ray.RayType.Diffuse)
                            path(Len).newRay = CurrentRay
                            path(Len).oldRay = PrecedentRay

                            path(Len).cosAltezza = (-CurrentRay.D).DOT(v_RenderSession.N)
                            Dim cweight As Single = 1.0!
                            cweight = path(Len).Sample.PDF
                            Alpha *= cweight
                            If DirectMetropolis = True Then
                                'esce e basta, deve terminare qui il lavoro
                                Exit For
                            End If
                        Else
                            ' A zero-PDF sample cuts the path back to its last diffuse vertex.
                            PathWrong(Len, path, Sampler)
                            Exit For
                        End If
                    End If
                    If Invert Then v_RenderSession.N.Invert()

                    '####### RIFRAZIONE  ########################
                    If Refraction Then
                        Dim rc As Single = mtSurface.IORMap.Get_Value(v_RenderSession)
                        Dim rv As Ray = Ray.GetRefractionRay(v_RenderSession, rc)
                        ' Entering, the transmission lobe is sampled on a clone and its weight
                        ' multiplies Alpha; leaving, the ray from GetRefractionRay is followed
                        ' with weight 1 and Alpha unchanged.
                        If v_RenderSession.Ray.Inside = False Then
                            Dim tempRenderSample As RenderSession = v_RenderSession.Clone
                            If tempRenderSample.Ray.Inside = False Then
                                tempRenderSample.V = -rv.D
                                tempRenderSample.N = -rv.D
                            End If
                            tempRenderSample.Ray = rv
                            Dim BtdfSample As Material.Surface.RTBrdfSamples
                            BtdfSample = New Material.Surface.RTBrdfSamples(1, tempRenderSample.N)
                            Me.Get_BrdfSamples(tempRenderSample, mtSurface.BTDF, BtdfSample)


                            path(Len).objRenderSession = v_RenderSession
                            path(Len).Sample = BtdfSample.Samples(0)
                            path(Len).RType = Ray.RayType.Refraction
                            path(Len).Color = specularColorMap
                            path(Len).I = Sampler.i
                            If path(Len).Sample.PDF > 0.0! Then
                                PrecedentRay = CurrentRay
                                CurrentRay = Ray.GetRayByNewDirection(tempRenderSample, path(Len).Sample.Sample, Ray.RayType.Refraction)
                                path(Len).newRay = CurrentRay
                                path(Len).oldRay = PrecedentRay
                                path(Len).cosAltezza = (-CurrentRay.D).DOT(v_RenderSession.N)
                                Dim coeff As Single = 1.0!
                                coeff = path(Len).Sample.PDF
                                Alpha *= coeff
                            Else
                                PathWrong(Len, path, Sampler)
                                Exit For
                            End If

                        Else
                            path(Len).objRenderSession = v_RenderSession
                            path(Len).Sample = New BRDF.SampleType(rv.D, 1)
                            path(Len).RType = Ray.RayType.Refraction
                            path(Len).I = Sampler.i
                            path(Len).Color = specularColorMap
                            PrecedentRay = CurrentRay
                            CurrentRay = rv
                            path(Len).newRay = CurrentRay
                            path(Len).oldRay = PrecedentRay
                            path(Len).cosAltezza = (-CurrentRay.D).DOT(v_RenderSession.N)
                        End If
                    End If

                    '####### RIFLESSIONE  ########################
                    If SpecularBounce Then
                        ' A reflected ray on the wrong side of the geometric normal NOld is
                        ' recomputed with NOld, as happens when a bump map tilts N far enough.
                        Dim rRay As Ray = Ray.Reflection(v_RenderSession)
                        If rRay.D.DOT(v_RenderSession.NOld) > 0 Then
                            Dim n As Point3D = v_RenderSession.N
                            v_RenderSession.N = v_RenderSession.NOld
                            rRay = Ray.Reflection(v_RenderSession)
                            v_RenderSession.N = n
                        End If

                        Dim vs As RenderSession = v_RenderSession.Clone
                        vs.Ray = rRay

                        Dim BrdfSType As New Material.Surface.RTBrdfSamples(1, v_RenderSession.N)

                        Me.Get_BrdfSamples(vs, mtSurface.BRDFS, BrdfSType)

                        path(Len).objRenderSession = v_RenderSession
                        path(Len).Sample = BrdfSType.Samples(0)
                        path(Len).RType = Ray.RayType.Reflect
                        path(Len).I = Sampler.i
                        If path(Len).Sample.PDF > 0.0! Then
                            PrecedentRay = CurrentRay
                            CurrentRay = Ray.GetRayByNewDirection(vs, path(Len).Sample.Sample, Ray.RayType.Reflect)
                            path(Len).newRay = CurrentRay
                            path(Len).oldRay = PrecedentRay
                            path(Len).cosAltezza = (-CurrentRay.D).DOT(v_RenderSession.N)
                            Dim coeff As Single = 1.0!
                            coeff = path(Len).Sample.PDF
                            Alpha *= coeff
                        Else
                            PathWrong(Len, path, Sampler)
                            Exit For
                        End If
                    End If
                    If MirroredLight Then
                        ' When no direct pass exists, or a diffuse bounce came earlier, the
                        ' emitter becomes an Environment-type vertex carrying its light-map
                        ' colour; otherwise the vertex is dropped. Either way the path ends here.
                        If DirectLightChannel = DirectType.none Or ((Len > 0) And (Not LightPathCumulated)) Then
                            LightColor = mtSurface.LightMap.Get_Value(v_RenderSession)
                            path(Len).I = Sampler.i
                            path(Len).objRenderSession = v_RenderSession
                            path(Len).Color = LightColor
                            path(Len).RType = Ray.RayType.Environment
                        Else
                            Len -= 1
                        End If
                        Exit For
                    End If

                    path(Len).SpecularBounce2 = SpecularBounce Or Refraction
                    ' When no lobe was chosen, including a Russian-roulette cut, the path ends
                    ' through PathWrong.
                    If (DiffusiveBounce = False) And (SpecularBounce = False) And (Refraction = False) And (MirroredLight = False) Then
                        path(Len).I = Sampler.i
                        PathWrong(Len, path, Sampler)
                        Exit For
                    End If
                Else
                    ' A material other than Material.Surface gives a Direct vertex with NearZero
                    ' colour and ends the path.
                    path(Len).I = Sampler.i
                    path(Len).Color = ColorF.NearZero
                    path(Len).RType = Ray.RayType.Direct
                    Exit For
                End If
            Else
                ' A camera-path miss keeps the environment colour under the same rule as emitters;
                ' a light-path miss drops the vertex.
                If bLightPath = False Then
                    If DirectLightChannel = DirectType.none Or ((Len > 0) And (Not LightPathCumulated)) Then
                        LightColor = v_RTParameters.Scene.EnvironmentMap.Get_Value(v_RenderSession)
                        path(Len).objRenderSession = v_RenderSession
                        path(Len).Color = LightColor
                        path(Len).RType = Ray.RayType.Environment
                    Else
                        Len -= 1
                    End If
                    Exit For
                Else
                    Len -= 1
                    Exit For

                End If
            End If
        Next Len
        ' After a full loop without Exit For, Len is one past the end: with 13 entries it leaves
        ' at 13 and is clamped to 12.
        If Len > path.Length - 1 Then
            Len = path.Length - 1
        End If
        ' ReDim Preserve on the ByRef array trims the caller's array to Len + 1 vertices; Len -1
        ' leaves it empty.
        ReDim Preserve path(Len)
        GeneratePath = Len
    End Function
#End Region

#Region " PathWrongNoUse "
    ''' <summary>
    ''' When True, PathWrong leaves the path, the sampler and the counter untouched.
    ''' </summary>
    Public Property PathWrongNoUse As Boolean = False
#End Region

#Region " PathWrong "
    Private Sub PathWrong(ByRef length As Integer, ByVal path() As PathVertex, ByRef Sampler As MetroSampler6i)
        If PathWrongNoUse = False Then
            g_MSPathWrong += 1
            'per ogni volta che si verifica questo if devo azzerare l'ultimo path DiffusiveBounce
            Dim LastDiffusive As Integer = -1
            Dim i As Integer
            For i = length To 0 Step -1
                If path(i).RType = Ray.RayType.Diffuse Then
                    LastDiffusive = i
                    Exit For
                End If
            Next
            length = LastDiffusive

            If length >= 0 Then
                Sampler.BackSteps(Sampler.i - path(length).I)
            End If
        End If
    End Sub
#End Region

#Region " ComputeLightSamplingCDF "
    Private m_lightDistribution As Distribution.Distribution1D
    ''' <summary>
    ''' Builds the light-selection distribution from each light's intensity x area x pi. An
    ''' environment light gets a weight equal to the total of all the others, or 0 when that total
    ''' is 0: lights weighing 3 and 1 plus an environment give 3, 1 and 4.
    ''' </summary>
    Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
        Dim nLights As Integer = m_DirectLights.Count

        Dim arLum(nLights - 1) As Single
        Dim invMaxNormalizedP As Single = 1
        For Each directLight As DirectLight In m_DirectLights
            Dim n As Single = directLight.objInstance.Shape.Area(directLight.objInstance)

            If n > invMaxNormalizedP Then

                invMaxNormalizedP = n
            End If
        Next

        Dim oneLumeSole As Single = 0
        Dim maxLume As Single = 0

        Dim myInstance As Instance.BaseInstance

        For numDirectLights As Integer = 0 To nLights - 1
            myInstance = m_DirectLights(numDirectLights).objInstance
            If Not (TypeOf myInstance Is Instance.Environment) Then
                Dim luminosity As Single = DirectCast(myInstance.Material, Material.Surface).LightMap.Intensity

                arLum(numDirectLights) = luminosity * myInstance.Shape.Area(myInstance) * Math.PI

                oneLumeSole += arLum(numDirectLights)
                maxLume = Math.Max(maxLume, arLum(numDirectLights))
            End If
        Next

        If oneLumeSole > 0 Then

            For numDirectLights As Integer = 0 To nLights - 1
                If TypeOf m_DirectLights(numDirectLights).objInstance Is Instance.Environment Then
                    arLum(numDirectLights) = oneLumeSole
                    Exit For
                End If
            Next
        End If

        Return New Distribution.Distribution1D(arLum, nLights)

    End Function
#End Region

#Region " GetDirectLightRay "

    ''' <summary>
    ''' Picks a light and a starting point and direction for a light subpath from entry VertexIndex
    ''' of the light sampler. With one light the index stays 0 and PDFChoose 1; with several,
    ''' SampleDiscrete picks one and supplies the value whose reciprocal becomes PDFChoose. An
    ''' environment light gives a far point along its sampled direction with the inverted PDF; an
    ''' area light gives a world-space surface point with PDF 1 and its light-map colour.
    ''' </summary>
    Private Function GetDirectLightRay(ByVal v_RTParameters As Scene.RT_Parameters, ByRef LightSampler As MetroSampler6i, ByVal VertexIndex As Integer) As LightRay
        Dim Sample As MetroSampler6i.SampleType = LightSampler.value(VertexIndex)

        Dim NextRandomDirect As Single = 1
        Dim CDF As Integer
        If m_DirectLights.Length = 0 Then
            Return Nothing
        Else
            If m_DirectLights.Length > 1 Then
                CDF = m_lightDistribution.SampleDiscrete(Sample.Light, NextRandomDirect)
            End If
        End If


        Dim ColoreLucePrimo As LightRay = Nothing


        Dim LightData As DirectLight = m_DirectLights(CDF)


        Dim objLightInstance As Instance.BaseInstance = LightData.objInstance


        Dim objLightMaterial As Material.Surface = LightData.objLightMaterial


        Dim Sample1 As Shape.SampleType = Nothing
        Dim sampleLight1 As Point3D            'punto di partenza campionato 
        Dim sampleNormal1 As Point3D
        Dim sampleOrigin1 As Point3D
        Dim lightPDF1 As Single


        If LightData.LightType = DirectLightType.Environment Then
            'è una luce d'ambiente
            ColoreLucePrimo.Color = DirectCast(objLightInstance, Instance.Environment).Sample_Li(Sample.Direct, _
                                                                                              sampleLight1, _
                                                                                              lightPDF1)

            lightPDF1 = 1 / lightPDF1

            ' The sampled direction is reordered to (x, z, -y) before the camera transform, as
            ' GetDirectLightSample also does.
            sampleLight1 = New Point3D(sampleLight1.X, sampleLight1.Z, -sampleLight1.Y)

            sampleLight1 = v_RTParameters.ViewPort.Camera.Get_TransformNormal(sampleLight1)

            ' The origin sits 2.0E+9 along the direction, with the normal pointing back along the
            ' negated direction.
            Sample1 = New Shape.SampleType(sampleLight1 * 2.0E+9!, -sampleLight1, lightPDF1)
        Else

            Dim u(1) As Single
            u(0) = Sample.Direct.X
            u(1) = Sample.Direct.Y
            objLightInstance.Shape.Sample(New PointF2D(u(0), u(1)), _
                                          sampleNormal1, _
                                          sampleOrigin1, _
                                          objLightInstance, _
                                          Nothing)


            sampleOrigin1 = objLightInstance.Get_TransformPoint(sampleOrigin1)
            sampleNormal1 = objLightInstance.Get_TransformNormal(sampleNormal1)

            Sample1 = New Shape.SampleType(sampleOrigin1, _
                                           sampleNormal1, _
                                           1)

        End If

        ' A non-positive PDF leaves the colour Zero, which pathl tests before building light
        ' vertices.
        If Sample1.PDF > 0 Then
            ColoreLucePrimo.Ray = Ray.GetRayByNewDirection(Sample1.Sample, Sample1.N, Ray.RayType.Direct)


            If LightData.LightType <> DirectLightType.Environment Then

                Dim rs2 As New RenderSession(Sample1.Sample, Sample1.N, _
                                             Sample1.N, _
                                             Sample1.N, _
                                             0, _
                                             v_RTParameters.ViewPort, _
                                             v_RTParameters.ViewPort.Camera, _
                                             v_RTParameters.Scene, _
                                             objLightInstance, _
                                             objLightMaterial, _
                                             ColoreLucePrimo.Ray, _
                                             Nothing)


                'Calcola il colore della sorgente luminosa
                ColoreLucePrimo.Color = objLightMaterial.LightMap.Get_Value(rs2)
            End If
            ColoreLucePrimo.PDF = Sample1.PDF
            ColoreLucePrimo.ID = CDF
            ColoreLucePrimo.PDFChoose = 1 / NextRandomDirect
            ColoreLucePrimo.Instance = objLightInstance
        Else
            ColoreLucePrimo.Color = ColorF.Zero
        End If
        Return ColoreLucePrimo
    End Function
#End Region

#Region " GetDirectLightSample "
    ''' <summary>
    ''' Samples the path's chosen light, LightRay.ID, from a camera vertex using camera-sampler
    ''' entry CameraVertexIndex + 1, and returns a Direct vertex. Its Color is shadow result x |nL .
    ''' d| x |nS . d| / light PDF x light colour / pi, and its Sample.PDF the mean BRDF at the
    ''' camera vertex over |cos|; GetRTColor multiplies the two together with PDFChoose.
    ''' </summary>
    Private Function GetDirectLightSample(ByRef CameraVertex As PathVertex, ByVal CameraSampler As MetroSampler6i, ByVal CameraVertexIndex As Integer, ByVal LightRay As LightRay) As PathVertex
        Dim Camera As RenderSession = CameraVertex.objRenderSession

        GetDirectLightSample = Nothing
        'caricamento dati luce diretta
        Dim DirectLightData As DirectLight = m_DirectLights(LightRay.ID)

        Dim objDirectInstance As Instance.BaseInstance = DirectLightData.objInstance
        Dim LightMaterial As Material.Surface = DirectLightData.objLightMaterial

        Dim v_RenderSession1 As RenderSession

        v_RenderSession1 = Camera.Clone
        v_RenderSession1.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)
        Dim PrimoVertice As New Shape.RTSamples(1)

        Dim Sample As MetroSampler6i.SampleType = CameraSampler.value(CameraVertexIndex + 1)

        Dim LightColor As ColorF
        Dim sampleLight As Point3D
        Dim sampleNormal As Point3D
        Dim sampleOrigin As Point3D
        Dim lightPDF As Single
        If DirectLightData.LightType = DirectLightType.Environment Then
            'è una luce d'ambiente
            LightColor = DirectCast(objDirectInstance, Instance.Environment).Sample_Li(Sample.Direct, _
                                                                                    sampleLight, _
                                                                                    lightPDF)

            sampleLight = New Point3D(sampleLight.X, sampleLight.Z, -sampleLight.Y)

            sampleLight = Camera.Camera.Get_TransformNormal(sampleLight)

            PrimoVertice.Samples(0) = New Shape.SampleType(sampleLight * 2.0E+9!, sampleLight, lightPDF)

        Else

            Dim newOrigin As Point3D = objDirectInstance.Get_OriginPoint(v_RenderSession1.P)

            objDirectInstance.Shape.Sample(newOrigin, Sample.Direct, sampleNormal, sampleOrigin, lightPDF, objDirectInstance, Nothing)


            Dim vui As Point3D = newOrigin - sampleOrigin
            Dim vuin As Point3D = vui.NormalizeFun

            ' An area-light sample counts only when the sampled point's normal faces the shading
            ' point; otherwise the entry keeps its default and the PDF test below fails.
            If sampleNormal.DOT(vuin) > 0 Then
                sampleOrigin = objDirectInstance.Get_TransformPoint(sampleOrigin)
                sampleNormal = objDirectInstance.Get_TransformNormal(sampleNormal)

                PrimoVertice.Samples(0) = New Shape.SampleType(sampleOrigin, sampleNormal, lightPDF)
            End If
        End If

        GetDirectLightSample.objRenderSession = v_RenderSession1
        GetDirectLightSample.Sample.PDF = 1.0!

        GetDirectLightSample.Sample.Sample = PrimoVertice.Samples(0).Sample
        If PrimoVertice.Samples(0).PDF > 0 Then

            Dim shadowDirection As Point3D = PrimoVertice.Samples(0).Sample
            Dim lightDistance As Single = 0
            Dim rsRay As Ray

            ' Environment shadow rays run to 2.0E+9, the distance at which GetDirectLightRay
            ' places environment points.
            If DirectLightData.LightType = DirectLightType.Environment Then
                rsRay = Ray.GetRayByNewDirection(Camera.P, PrimoVertice.Samples(0).N, Ray.RayType.Direct)
                lightDistance = 2.0E+9!
            Else
                rsRay = Ray.GetRayDirectLight(Camera, shadowDirection, lightDistance, Ray.RayType.Direct)
            End If

            Dim lightAttenuation1 As ColorF = RT_GetLightShadow(Camera, objDirectInstance, rsRay, lightDistance, Camera.Depth + 1, True)

            If lightAttenuation1 <> ColorF.Zero Then

                GetDirectLightSample.newRay = rsRay

                If DirectLightData.LightType <> DirectLightType.Environment Then
                    Dim rs21 As New RenderSession(shadowDirection, _
                                                  PrimoVertice.Samples(0).N, _
                                                  Camera.N, Camera.V, _
                                                  Camera.Depth + 1, _
                                                  Camera.Viewport, Camera.Camera, _
                                                  Camera.Scene, Camera.Instance, Camera.Material, _
                                                  Camera.Ray, Camera.Sampler)


                    'Calcola il colore della sorgente luminosa
                    LightColor = LightMaterial.LightMap.Get_Value(rs21)
                End If

                If LightColor <> ColorF.Zero Then

                    lightAttenuation1 *= Math.Abs(PrimoVertice.Samples(0).N.DOT(rsRay.D))
                    lightAttenuation1 *= Math.Abs(v_RenderSession1.N.DOT(rsRay.D))

                    lightAttenuation1 /= PrimoVertice.Samples(0).PDF
                    lightAttenuation1 *= LightColor

                    lightAttenuation1 *= 1 / Math.PI
                Else
                    lightAttenuation1 = ColorF.Zero
                End If
            End If
            GetDirectLightSample.Color += lightAttenuation1
        End If
        GetDirectLightSample.RType = Ray.RayType.Direct

        ' The BRDF weight needs a non-zero colour, the shadow ray and the vertex's incoming ray;
        ' without them Sample.PDF stays 1.
        If GetDirectLightSample.Color <> ColorF.Zero AndAlso _
            GetDirectLightSample.newRay IsNot Nothing AndAlso _
            CameraVertex.oldRay IsNot Nothing Then
            Dim gRIdK As Point3D = -GetDirectLightSample.newRay.D
            Dim cosK As Single = CameraVertex.objRenderSession.N.DOT(gRIdK)
            Dim Kppv As Single = BRDFD(CameraVertex.objRenderSession, CameraVertex.oldRay.D, gRIdK, DirectCast(CameraVertex.objRenderSession.Material, Material.Surface).BRDFD).Average

            GetDirectLightSample.Sample.PDF *= Kppv / Math.Abs(cosK)

        End If

    End Function
#End Region

#Region " EnvMapDebug "
    Public Property EnvMapDebug As Boolean
        Get
            Return g_bTestEnvMap
        End Get
        Set(ByVal Value As Boolean)
            g_bTestEnvMap = Value
        End Set
    End Property
#End Region

#Region " GetBRDFsCoefficients "
    ''' <summary>
    ''' Chooses one lobe for the outgoing ray from the material's energy-preserving split and the
    ''' ChooseBxDF value of sampler entry Depth. Weights totalling more than 1 are scaled down: 0.6,
    ''' 0.6 and 0.3 become 0.4, 0.4 and 0.2, so a value below 0.4 picks diffuse, below 0.8
    ''' reflection and below 1.0 refraction. The chosen lobe's flag is set and its coefficient set
    ''' to 1; nSpecularComponents gains one for each non-zero reflection and refraction weight.
    ''' </summary>
    Public Sub GetBRDFsCoefficients(ByVal objMatSurface As Material.Surface, ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As ColorF, ByRef ColorMapValue As ColorF, ByRef nSpecularComponents As Integer)
        Dim FT As Single
        Dim Diff As Single
        Dim Tr As Single
        Dim Refl As Single
        Dim Both As Single
        Dim pDiffuse As ColorF
        objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, FT, Diff, Tr, Refl, Both, pDiffuse)

        Dim DSum As Single = D + S + Tr
        'garantisci almeno la normalizzazione su ogni raggio
        If DSum > 1 Then
            DSum = 1 / DSum
            D *= DSum
            S *= DSum
            Tr *= DSum
        End If

        Dim RRCoeff As Single = 0
        Dim Refr As Single = Tr
        If S > 0 Then
            nSpecularComponents += 1
        End If
        If Refr > 0 Then
            nSpecularComponents += 1
        End If

        Dim SampleBxDF As MetroSampler6i.SampleType = DirectCast(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
        Dim NextBxDF1 As Single = SampleBxDF.ChooseBxDF
        If NextBxDF1 < D Then
            'è diffusivo.. tutto il raggio uscente sarà di tipo diffusivo
            bD = True
            bS = False
            bT = False
            S = 0
            RRCoeff = D
            CoeffT = 0
            D = 1

        ElseIf NextBxDF1 < D + S Then
            'è specularmente riflessivo.. tutto il raggio uscente sarà di tipo Riflessivo
            bD = False
            bS = True
            bT = False
            D = 0
            RRCoeff = S
            CoeffT = 0
            S = 1

        ElseIf NextBxDF1 < D + S + Refr Then
            'è rifrattivo.. tutto il raggio uscente sarà di tipo rifrattivo
            bD = False
            bS = False
            bT = True
            D = 0
            S = 0
            RRCoeff = Refr
            Refr = 1
            CoeffT = Refr

        Else
            bD = False
            bS = False
            bT = False
            D = 0
            S = 0
            CoeffT = 0
            RRCoeff = 0
        End If

        'Russian Roulette oltre la soglia di profondità
        If RRCoeff > 0 AndAlso (r_RenderSession.Depth > MaxDepth * DepthRRThreshold Or RRCoeff <= 0) Then
            Dim RRFactor As Single = CInt(MaxDepth * DepthRRThreshold) / r_RenderSession.Depth
            RRCoeff *= RRFactor
            If SampleBxDF.RR > RRCoeff Then
                bD = False
                bS = False
                bT = False
                D = 0
                S = 0
                CoeffT = 0
                RRCoeff = 0
            End If
        End If
    End Sub
#End Region

#Region " Get_BrdfDSamples "
    ''' <summary>
    ''' Samples a diffuse direction in the BRDF's local frame, X from GetXDir and Y from N * X, with
    ''' the BSDF pair of the session sampler's entry Depth, then moves it to world space and negates
    ''' it. The PDF field is then replaced by the mean BRDF towards that direction divided by |N .
    ''' direction|, which GeneratePath multiplies into Alpha; a non-positive sample PDF becomes 0.
    ''' </summary>
    Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.BaseBRDFD, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
        Dim N As Point3D = r_RenderSession.N
        Dim V As Point3D = -r_RenderSession.V
        Dim SampleIndex As Integer

        Dim rayDirection As Point3D = r_RenderSession.Ray.D

        Dim BRDFSc As Single

        Dim X As Point3D = v_BRDFS.GetXDir(r_RenderSession)
        Dim Y As Point3D = N * X
        r_RenderSession.wo = Point3D.WorldToLocal(V, X, Y, N)

        Dim SamplForThis As Point3D
        Dim Sampler As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)

        SamplForThis.Y = Sampler.BSDF.X
        SamplForThis.Z = Sampler.BSDF.Y

        BrdfSamples.Samples(SampleIndex) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(SamplForThis.Y, SamplForThis.Z))

        With BrdfSamples.Samples(SampleIndex)

            If .PDF > 0 Then
                .Sample = Point3D.LocalToWorld(.Sample, X, Y, N)
                .Sample = -.Sample
                BRDFSc = N.DOT(.Sample)

                Dim c As Single = BRDFD(r_RenderSession, rayDirection, .Sample * -1, v_BRDFS).Average
                .PDF = c / Math.Abs(BRDFSc)

            Else
                .PDF = 0
            End If
        End With
    End Sub
#End Region


#Region " Get_BrdfSamples "
    ''' <summary>
    ''' Samples a reflection or transmission direction the same way, but only when N . V &gt; 0;
    ''' otherwise PDF is 0 and GeneratePath ends the path through PathWrong. After sampling, PDF
    ''' becomes mean BRDF x |N . direction| / sampled PDF, and the session's V and L are put back
    ''' after the evaluation.
    ''' </summary>
    Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.iBRDFS, _
                                    ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

        Dim N As Point3D = r_RenderSession.N
        Dim V As Point3D = r_RenderSession.V

        If N.DOT(V) > 0 Then

            Dim X As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim Y As Point3D = N * X

            Dim SampleRO As MetroSampler6i = CType(r_RenderSession.Sampler, MetroSampler6i)

            Dim BRDFSc As Single
            r_RenderSession.wo = Point3D.WorldToLocal(V, X, Y, N)

            Dim SamplForThis As Point3D
            Dim SampleMTB As MetroSampler6i.SampleType = SampleRO.value(r_RenderSession.Depth)

            SamplForThis.Y = SampleMTB.BSDF.X
            SamplForThis.Z = SampleMTB.BSDF.Y
            BrdfSamples.Samples(0) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(SamplForThis.Y, SamplForThis.Z))

            With BrdfSamples.Samples(0)
                If .PDF > 0 Then
                    .Sample = Point3D.LocalToWorld(.Sample, X, Y, N)

                    BRDFSc = N.DOT(.Sample)

                    Dim oRayD As Point3D = r_RenderSession.V
                    Dim oRayL As Point3D = r_RenderSession.L
                    r_RenderSession.V = V
                    r_RenderSession.L = .Sample * -1
                    Dim val As Single = v_BRDFS.BRDFS(r_RenderSession).Average
                    r_RenderSession.V = oRayD
                    r_RenderSession.L = oRayL
                    .PDF = val * Math.Abs(BRDFSc) / .PDF

                Else
                    .PDF = 0
                End If
            End With

        Else
            BrdfSamples.Samples(0).PDF = 0

        End If

    End Sub
#End Region


#Region " Filter "
    Public Enum Filters
        None = 0
        CatmullRom = 1
        MitchellNetravali = 2
        Lanczos = 3
    End Enum
    ''' <summary>
    ''' Setting Filter rebuilds m_arFilter at once, so the table must already be allocated.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property Filter As Filters
        Get
            Return m_Filter
        End Get
        Set(ByVal Value As Filters)
            m_Filter = Value
            PrecalcFilter()
        End Set
    End Property
    Protected m_Filter As Filters
    Public m_arFilter() As Single
    ''' <summary>
    ''' Tabulates the filter at 10,001 points for x from 0 to 1 in steps of 0.0001; ApplyFilters
    ''' doubles x, so the table covers kernel arguments 0 to 2.
    ''' </summary>
    Private Sub PrecalcFilter()
        Dim i As Integer
        For i = 0 To 10000
            m_arFilter(i) = ApplyFilters(i / 10000)
        Next
    End Sub
    ''' <summary>
    ''' Evaluates the selected kernel at 2X. At table entry 5,000, argument 1, Catmull-Rom gives 0.5
    ''' x (4 - 8 + 5 - 1) = 0, Mitchell-Netravali (7 - 12 + 16/3) / 6, about 0.056, and Lanczos
    ''' sin(3) / 3 x sin(1), about 0.040; None gives 1 everywhere.
    ''' </summary>
    Private Function ApplyFilters(ByVal X As Single) As Single
        Select Case Me.m_Filter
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
                End If


            Case Filters.MitchellNetravali
                X *= 2
                If X > 1 Then
                    ApplyFilters = ((-7.0! / 3.0! * X * X * X + 12 * X * X - 20 * X + 32.0! / 3.0!) * (1 / 6))
                Else
                    ApplyFilters = ((7 * X * X * X - 12 * X * X + 16.0! / 3.0!) * (1 / 6))
                End If

            Case Filters.Lanczos
                Dim u As Single
                X *= 2
                If X = 0 Then
                    ApplyFilters = 1.0!
                Else
                    u = Math.Sin((X * 3)) / (X * 3)
                    ApplyFilters = (Math.Sin(X) / X) * u
                End If

            Case Filters.None
                ApplyFilters = 1.0!
        End Select


    End Function
#End Region

#Region " SetSchemas "
    ''' <summary>
    ''' Registers two schema sets under the MonteCarlo type name: version 1.3 loaded through
    ''' Resources.Schemas.ResourceManager and version 1.2 with no resource manager, each listing the
    ''' inner schemas it depends on.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        Dim SChema As XML.SchemaType
        SChema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", _
                                    "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", _
                                    Resources.Schemas.ResourceManager, _
                                    1.3, _
                                    "")
        SChema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", _
                                                  "Schemas/BELSAZO.Element.xsd", _
                                                  Resources.Schemas.ResourceManager, _
                                                  1.0, _
                                                  ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", _
                                                  "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", _
                                                  Resources.Schemas.ResourceManager, _
                                                  1.0, _
                                                  ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", _
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
                                                  Resources.Schemas.ResourceManager, _
                                                  1.0, _
                                                  "bn"))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", _
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
                                                  Resources.Schemas.ResourceManager, _
                                                  1.0, _
                                                  ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", _
                                                  "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", _
                                                  Resources.Schemas.ResourceManager, _
                                                  2, _
                                                  ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", _
                                                  "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", _
                                                  Resources.Schemas.ResourceManager, _
                                                  1.2, _
                                                  ""))
        Schemas.Add(SChema)

        SChema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", _
                                    "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", _
                                    Nothing, _
                                    1.2, "")
        SChema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", _
                                                    "Schemas/BELSAZO.Element.xsd", _
                                                    Nothing, _
                                                    1.0, _
                                                    ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", _
                                                   "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", _
                                                   Nothing, _
                                                   1.0, _
                                                   ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", _
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
                                                  Nothing, _
                                                  1.0, _
                                                  "bn"))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", _
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
                                                  Nothing, _
                                                  1.0, _
                                                  ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", _
                                                  "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", _
                                                  Nothing, _
                                                  1, _
                                                  ""))
        SChema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", _
                                                  "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", _
                                                  Nothing, _
                                                  1.1, _
                                                  ""))

        Schemas.Add(SChema)
    End Sub
#End Region

#Region " WriteAttributes "
    ''' <summary>
    ''' Writes only what the base class writes; ReadAttributes below mirrors this.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)
    End Sub
#End Region

#Region " ReadAttributes "
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

#Region " SamplePerPixel "
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property SamplePerPixel As Integer Implements IMetropolis.SamplePerPixel
        Get
            Return Status.SamplePerPixel
        End Get
    End Property
#End Region

#Region " SampleBackUp "
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property SaveBackUp As Boolean Implements IMetropolis.SaveBackUp
        Get
            Return SaveHDRBackUp
        End Get
    End Property
#End Region

#Region " NewMetropolis "
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
        Get
            Return False
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Fills sample(0) and sample(1) with the n-th point of a scrambled two-dimensional sequence:
    ''' the base-2 radical inverse and the second Sobol dimension, each XORed with its own scramble.
    ''' </summary>
    Private Shared Sub Sample02(ByVal n As UInteger, ByVal scramble As UInteger(), ByRef sample As Single())
        sample(0) = VanDerCorput(n, scramble(0))
        sample(1) = Sobol2(n, scramble(1))
    End Sub

    ''' <summary>
    ''' Reverses the 32 bits of n in five swaps (halves, bytes, nibbles, pairs, single bits), XORs
    ''' the scramble and keeps the top 24 bits as a fraction capped just below 1; with scramble 0, n
    ''' = 1 reverses to &amp;H80000000 and gives 0.5, and n = 2 gives 0.25.
    ''' </summary>
    Private Shared Function VanDerCorput(ByVal n As UInteger, ByVal scramble As UInteger) As Single
        n = (n << 16) Or (n >> 16)
        n = CUInt(((n And &HFF00FF) << 8) Or ((n And &HFF00FF00) >> 8))
        n = CUInt(((n And &HF0F0F0F) << 4) Or ((n And &HF0F0F0F0) >> 4))
        n = CUInt(((n And &H33333333) << 2) Or ((n And &HCCCCCCCC) >> 2))
        n = CUInt(((n And &H55555555) << 1) Or ((n And &HAAAAAAAA) >> 1))
        n = n Xor scramble
        Return Math.Min(((n >> 8) And &HFFFFFF) / 16777216.0!, 0.99999994!)
    End Function

    ''' <summary>
    ''' For each set bit of n, lowest first, XORs the current direction number into the scramble,
    ''' starting from &amp;H80000000 and updating v with v Xor (v &gt;&gt; 1); with scramble 0, n =
    ''' 1 gives 0.5 and n = 2 gives &amp;HC0000000, 0.75. The top 24 bits become a fraction capped
    ''' just below 1.
    ''' </summary>
    Private Shared Function Sobol2(ByVal n As UInteger, ByVal scramble As UInteger) As Single
        Dim v As UInteger = &H80000000UI
        While n <> 0
            If (n And 1UI) <> 0 Then
                scramble = scramble Xor v
            End If
            n >>= 1
            v = v Xor (v >> 1)
        End While
        Return Math.Min(((scramble >> 8) And &HFFFFFF) / 16777216.0!, 0.99999994!)
    End Function


#Region " HaltonPreset "
    Public Enum HaltonPresets
        Custom = -1
        Low = 0
        Medium = 1
        High = 2
        SuperHigh = 3
    End Enum

    ''' <summary>
    ''' Pairs a preset name with a per-pixel sample count: Low, Medium, High and SuperHigh set 10,
    ''' 100, 1,000 and 10,000, and Custom keeps the current count. Setting NumSamples clamps it to
    ''' 1..10,000 and re-derives the preset, so 100 reads back as Medium and 32 as Custom.
    ''' </summary>
    Public Structure HaltonPresetsType : Implements Properties.Presets.iPresets

        Private m_Presets As HaltonPresets
        Private m_NumSamples As Integer
        Public MaxVariance As Single

        Public Sub New(ByVal v_Presets As HaltonPresets)
            Presets = v_Presets
        End Sub

        ''' <summary>
        ''' Keeps the given count as it is and derives the preset from it, so (Custom, 100) becomes
        ''' Medium; this constructor does not clamp the count.
        ''' </summary>
        Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
            m_Presets = v_Presets
            m_NumSamples = v_NumSamples
            m_Presets = GetHaltonPresets()
        End Sub

        <System.ComponentModel.Browsable(False), Properties.PresetsEnum()> Public Property Presets As HaltonPresets
            Get
                Return m_Presets
            End Get
            Set(ByVal Value As HaltonPresets)
                m_Presets = Value
                Select Case m_Presets
                    Case HaltonPresets.Low
                        m_NumSamples = 10
                    Case HaltonPresets.Medium
                        m_NumSamples = 100
                    Case HaltonPresets.High
                        m_NumSamples = 1000
                    Case HaltonPresets.SuperHigh
                        m_NumSamples = 10000
                    Case HaltonPresets.Custom
                End Select
            End Set
        End Property

        Public Property NumSamples As Integer
            Get
                Return m_NumSamples
            End Get
            Set(ByVal Value As Integer)
                m_NumSamples = Clamp(Value, 1, 10000)
                m_Presets = GetHaltonPresets()
            End Set
        End Property

        ''' <summary>
        ''' Applies the chosen preset to this value, then returns a new instance carrying the
        ''' resulting preset and count.
        ''' </summary>
        Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
            Presets = CType(v_Valore, HaltonPresets)
            Return New HaltonPresetsType(m_Presets, m_NumSamples)
        End Function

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
        ''' Shows the count after the word Custom whatever the preset is.
        ''' </summary>
        Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
            Return "Custom " & m_NumSamples.ToString
        End Function

    End Structure
#End Region

#Region " TwoStage "
    Private _TwoStage As Boolean

    Public Property TwoStage As Boolean
        Get
            Return _TwoStage
        End Get
        Set(ByVal value As Boolean)
            _TwoStage = value
        End Set
    End Property

    ''' <summary>
    ''' Bootstrap passes per low-resolution pixel and the reduction factor of the two-stage map; 640
    ''' x 480 becomes 40 x 30.
    ''' </summary>
    Private MetroTwoStageNCount As Integer = 128
    Private MetroTwoStageResize As Integer = 16
    Private _TwoStageDebug As Boolean = False
    Public Property TwoStageDebug As Boolean
        Get
            Return _TwoStageDebug
        End Get
        Set(ByVal value As Boolean)
            _TwoStageDebug = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Radius 2 makes a 5x5 window; with deviation 0.5 the centre weight is 1 / (2 pi x 0.25),
    ''' about 0.64, a side neighbour about 0.086, and the 25 weights total about 1.03.
    ''' </summary>
    Private MetroTwoStageGaussianRadius As Integer = 2
    Private MetroTwoStageGaussianDev As Single = 0.5!
    ''' <summary>
    ''' One value per full-resolution pixel, indexed x + y x width; GetMetroSamples and Precalc
    ''' divide radiance by it.
    ''' </summary>
    Private m_imgTwoStage() As Single
    Private TwoStageScreenSize As Point2D
    ''' <summary>
    ''' Bilinear lookup at a fractional position clamped to the image. The Integer conversion rounds
    ''' to the nearest pixel, so the second neighbour lies on the side given by the sign of the
    ''' remainder: at 2.3 the weights are 0.7 on pixel 2 and 0.3 on pixel 3, at 2.7 they are 0.7 on
    ''' 3 and 0.3 on 2. With one remainder zero the lookup is linear along the other axis, and with
    ''' both zero it returns the nearest pixel.
    ''' </summary>
    Private Function ImgBifilterPixel(ByRef arImg As Single(), ByVal picSize As Point2D, ByRef pUV As PointF2D) As Single
        'biLinearFilter
        Dim X As Single = pUV.X
        Dim Y As Single = pUV.Y
        X = Clamp(X, 0.0!, picSize.X - 1)
        Dim YClamped As Single = Clamp(Y, 0.0!, picSize.Y - 1)

        Dim XF1 As Integer = X
        Dim XC1 As Integer
        Dim Xd As Single = (X - XF1)
        XC1 = XF1 + Math.Sign(Xd)
        Xd = Math.Abs(Xd)
        Dim dXF As Single = 1 - Xd

        Dim YF As Integer = YClamped
        Dim YC As Integer
        Dim Yd As Single = (YClamped - YF)
        YC = YF + Math.Sign(Yd)
        Yd = Math.Abs(Yd)
        Dim Xd2 As Single = 1 - Yd

        Dim PC As Single
        Dim LC As Single
        Dim RC As Single
        Dim UC As Single
        If (Xd = 0.0!) Or (Yd = 0.0!) Then
            If (Xd = 0.0!) And (Not (Yd = 0.0!)) Then
                PC = 0.0!
                UC = Yd
                LC = 0.0!
                RC = Xd2
            ElseIf (Not (Xd = 0.0!)) And (Yd = 0.0!) Then
                PC = 0.0!
                UC = 0.0!
                LC = Xd
                RC = dXF
            Else
                PC = 0.0!
                UC = 0.0!
                LC = 0.0!
                RC = 1.0!
            End If
        Else
            PC = (Xd * Yd)
            UC = (dXF * Yd)
            LC = (Xd * Xd2)
            RC = (dXF * Xd2)
        End If

        ImgBifilterPixel = (RC * (ImgGetValue(arImg, picSize, XF1, YF))) + _
                                (LC * (ImgGetValue(arImg, picSize, XC1, YF))) + _
                                (UC * (ImgGetValue(arImg, picSize, XF1, YC))) + _
                                (PC * (ImgGetValue(arImg, picSize, XC1, YC)))
    End Function
    ''' <summary>
    ''' Row-major read with no bounds check; callers keep X and Y inside the image.
    ''' </summary>
    Private Function ImgGetValue(ByRef arImg() As Single, ByVal picSize As Point2D, ByVal X As Integer, ByVal Y As Integer) As Single
        ImgGetValue = arImg((X + (Y * picSize.X)))
    End Function

    ''' <summary>
    ''' Weighted sum over the 5x5 window around (X, Y); a neighbour outside the image is mirrored to
    ''' the other side of the centre, and one still outside is skipped. The weights are not divided
    ''' by their total.
    ''' </summary>
    Private Function imgGaussPixel(ByRef arOrigImg As Single(), ByVal picOriginSize As Point2D, _
                                 ByRef pDestUV As Point2D) As Single
        Dim X As Single = pDestUV.X
        Dim Y As Single = pDestUV.Y
        Dim Xf As Integer = Math.Floor(X)
        Dim Yf As Integer = Math.Floor(Y)
        Xf = Clamp(Xf, 0, picOriginSize.X - 1)
        Yf = Clamp(Yf, 0, picOriginSize.Y - 1)
        imgGaussPixel = 0
        For i As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
            For j As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
                Dim myX As Integer = Xf + j
                Dim myY As Integer = Yf + i
                If (myX < 0) Or (myX >= picOriginSize.X) Then
                    myX = Xf - j
                End If
                If (myY < 0) Or (myY >= picOriginSize.Y) Then
                    myY = Yf - i
                End If
                If ((myX >= 0) And (myX < picOriginSize.X)) AndAlso _
                    ((myY >= 0) And (myY < picOriginSize.Y)) Then
                    'assorbimento gaussiano
                    Dim gaussCoefficient As Single = 1.0! / (2 * Math.PI * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev) * Math.Exp(-(((j * j) + (i * i)) / (2 * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev)))

                    Dim gaussImgV As Single = arOrigImg(myX + (myY * picOriginSize.X))
                    imgGaussPixel += gaussImgV * gaussCoefficient
                End If
            Next
        Next

    End Function

#Region " PathVertex "
    ''' <summary>
    ''' One vertex of a camera or light subpath: the shading session, the sampled direction with its
    ''' weight in Sample.PDF, the incoming and outgoing rays, the throughput Alpha on arrival, and
    ''' the DirectVertices list that Lpath and Lbidir fill for GetRTColor.
    ''' </summary>
    Public Structure PathVertex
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

        ''' <summary>
        ''' Copies only the session and the two rays, which is all GetDirectLightSample reads from
        ''' its vertex.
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
        ''' The colour is computed once and cached in VertexColor, and recomputed on each call while
        ''' the cache is zero. Reflect vertices include the sample weight; other types outside the
        ''' cases return the cache unchanged.
        ''' </summary>
        Public Function getVertexColor() As ColorF
            If Not (VertexColor <> ColorF.Zero) Then
                Select Case RType
                    Case Ray.RayType.Diffuse
                        Dim DiffuseColor As ColorF = objRenderSession.Instance.Material.ColorMap.Get_Value(objRenderSession)
                        VertexColor = DiffuseColor
                    Case Ray.RayType.Reflect
                        Dim SpecularColor As ColorF = DirectCast(objRenderSession.Instance.Material, BELSAZO.Material.Surface).SpecularColorMap.Get_Value(objRenderSession)
                        VertexColor = SpecularColor * Sample.PDF
                    Case Ray.RayType.Direct
                        VertexColor = Me.Color
                    Case Ray.RayType.Environment
                        VertexColor = Me.Color
                End Select
            End If
            Return VertexColor
        End Function

        Public Function specularBounce() As Boolean
            Return RType = Ray.RayType.Reflect Or RType = Ray.RayType.Refraction
        End Function
    End Structure
#End Region

#Region " LightRay "
    ''' <summary>
    ''' Light choice for one path: ID indexes m_DirectLights, Ray and Color start the light subpath,
    ''' PDF belongs to the start point and PDFChoose is the reciprocal value from light selection.
    ''' </summary>
    Public Structure LightRay
        Public ID As Integer
        Public Ray As Ray
        Public PDFChoose As Single
        Public PDF As Single
        Public Color As ColorF
        Public Instance As BELSAZO.Instance.BaseInstance
    End Structure
#End Region
End Class
End Namespace
