' Renders an image with a Metropolis Markov chain over path samples, built on the MonteCarlo
' engine. Precalc collects the lights and can run a direct-light pre-pass with a separate
' MonteCarlo engine. It can also build a coarse luminance map (two-stage), then estimates
' ToneFactor from Halton-placed paths and sets the shared counters. getNextSamples hands out
' batches, RenderSamples runs the chain through GetMetroSamples, and DrawSamples splats the
' weighted results and refreshes the image once per completed pass. Each step calls pathl, which
' traces with GeneratePath, links lights through Lpath or Lbidir and sums the vertices with
' GetRTColor. Every random number comes from camera and light MetroSampler6i objects.
Imports System.ComponentModel
Imports System.Threading
Imports BELSAZO.Color
Imports BELSAZO.Drawing
Imports BELSAZO.Engine.Render
Imports BELSAZO.Instance

Namespace Engine.Render
''' <summary>
''' The channel-attribute properties only return the MonteCarlo base fields, and the iMetropolis
''' members report Status.SamplePerPixel and SaveHDRBackUp. The sampling state that Precalc sets up
''' lives in this class's fields and is shared by every call to RenderSamples and DrawSamples.
''' </summary>
<Browsable(False)> _
Public Class MetropolisML7
  Inherits MonteCarlo
  Implements iMetropolis

  ''' <summary>
  ''' Progress counter. It is reset at the end of Precalc and advanced by DrawSamples each time one
  ''' more pass of samples per pixel has been drawn.
  ''' </summary>
  <Browsable(False)>
  Public Property Status As Engine.AA.Sampling.RTStatus

  ''' <summary>
  ''' Reported through iMetropolis.SaveBackUp.
  ''' </summary>
  <Browsable(False)>
  Public Property SaveHDRBackUp As Boolean = True

#Region ":: AMBIENTE"

#Region ":: Environment"

  ''' <summary>
  ''' Raised around Precalc's two-stage and ToneFactor sampling loops and lowered after each one.
  ''' </summary>
  Private m_BootStrap As Boolean = False
  ''' <summary>
  ''' True while myEnvMap matches the scene's environment map, and GetDirectLights rebuilds myEnvMap
  ''' when it is False. It is cleared when the linked connection's hash code changes, when
  ''' EnvironmentHowLight is off, or when myEnvMap raises onChanged.
  ''' </summary>
  Private m_EnvMapPrecalc As Boolean = False
  Private m_EnvMapConnHashCode As Integer = 0

  ''' <summary>
  ''' Declared WithEvents so that its onChanged event can mark the cached environment light as
  ''' stale.
  ''' </summary>
  Private WithEvents myEnvMap As Environment

#End Region

#End Region

  ''' <summary>
  ''' Read by GetRTColor to add an extra BRDF factor between consecutive diffuse vertices.
  ''' </summary>
  Private _Mutual As Boolean = False

  Public Sub New()
    Initialize()
  End Sub

  ''' <summary>
  ''' Sets the engine defaults. It runs from the constructor and again from Clear, so Clear restores
  ''' every value set here. MaxDepth goes through its setter, so the derived sampler depth is
  ''' computed here as well.
  ''' </summary>
  Private Sub Initialize()
    Try
      m_Sampling = MonteCarlo.Sampling.Custom
      MaxDepth = 10
      m_Quality = New HaltonPresetsType(HaltonPresets.Medium)
      ' The table must exist before Filter is assigned, because the Filter setter at once fills
      ' indices 0 to 10000 through PrecalcFilter. ReDim to 10000 gives exactly those 10001 slots.
      ReDim m_arFilter(10000)
      Filter = Filters.MitchellNetravali
      Status = New Engine.AA.Sampling.RTStatus
      ToneMapPercSamples = 0.25
      LargeProb = 0.4
      Reset()
    Catch ex As System.Exception
      Throw New BELSAZO.Exception.Exception(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Resets the base engine, then restores this engine's defaults through Initialize.
  ''' </summary>
  Public Overrides Sub Clear()
    Try
      MyBase.Clear()
      Initialize()
    Catch ex As System.Exception
      Throw New BELSAZO.Exception.Exception(ex)
    End Try
  End Sub

  <Browsable(False)>
  Public ReadOnly Property MSRayErrors As Integer
    Get
      Return g_MSRayErrors
    End Get
  End Property

  <Browsable(False)>
  Public Overrides Property AAEngine As Engine.AA.BaseAAEngine
    Get
      Return MyBase.AAEngine
    End Get
    Set(ByVal value As Engine.AA.BaseAAEngine)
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
  Public Overrides Property Mutual As Boolean
    Set(ByVal Value As Boolean)
      _Mutual = Value
    End Set
    Get
      Return _Mutual
    End Get
  End Property

  Private _PDFTryDirect As Integer = 100

  <Browsable(False)>
  Public Overrides Property PDFTryDirect As Integer
    Get
      Return _PDFTryDirect
    End Get
    Set(ByVal Value As Integer)
      _PDFTryDirect = Value
    End Set
  End Property

#Region ":: DEPTH OF FIELED"

  <Browsable(False)>
  Public Overrides Property NoCausticByDiffusion As Boolean
    Set(ByVal Value As Boolean)
      m_NoCausticByDiffusion = Value
    End Set
    Get
      Return m_NoCausticByDiffusion
    End Get
  End Property

  <Browsable(False)>
  Public Overrides Property AdjustSampleByIntensity As Boolean
    Set(ByVal Value As Boolean)
      m_AdjustSampleByIntensity = Value
    End Set
    Get
      Return m_AdjustSampleByIntensity
    End Get
  End Property

  ''' <summary>
  ''' Stored in the base m_DepthOfField. When it is on, pathl builds the camera ray through the lens
  ''' position held by the camera sampler.
  ''' </summary>
  Public Property DepthOfField As Boolean
    Set(ByVal Value As Boolean)
      m_DepthOfField.Enable = Value
    End Set
    Get
      Return m_DepthOfField.Enable
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Fraction of MaxDepth past which GetBRDFsCoefficients applies Russian roulette.
  ''' </summary>
  Private Property DepthRRThreshold As Single = 0.5

  Private _Bidirectional As Boolean = True

  ''' <summary>
  ''' Makes pathl choose between Lbidir (a traced light path plus connections) and Lpath
  ''' (direct-light samples only).
  ''' </summary>
  Public Property Bidirectional As Boolean
    Set(ByVal Value As Boolean)
      _Bidirectional = Value
    End Set
    Get
      Return _Bidirectional
    End Get
  End Property

#Region "Maxdepth, maxsamples e Maxdepth2"
  Private m_MaxDepth As Integer
  Private m_MaxSamples As Integer

  ''' <summary>
  ''' Clamped to 0..100. Setting it also derives m_MaxSamples and m_MaxDepth2.
  ''' </summary>
  Public Overridable Property MaxDepth As Integer
    Get
      Return m_MaxDepth
    End Get
    Set(ByVal value As Integer)
      m_MaxDepth = Clamp(value, 0, 100)
      ' Example: MaxDepth 10 gives 10 * 1.25 = 12.5, which CInt rounds to even, 12. So
      ' m_MaxSamples becomes 72 and m_MaxDepth2 becomes 12; MaxDepth 100 gives 750 and 125.
      m_MaxSamples = CInt(m_MaxDepth * 1.25) * 6

      ' m_MaxDepth2 sizes every MetroSampler6i created in this class. pathl sizes its path arrays
      ' with the same CInt(MaxDepth * 1.25), taken from the public property.
      m_MaxDepth2 = CInt(m_MaxDepth * 1.25)
    End Set
  End Property

  ''' <summary>
  ''' Adjusted clip area from Precalc, passed to every MetroSampler6i.
  ''' </summary>
  Protected m_RTClipArea As ClipArea
#End Region

#Region "PreCalc Render"

  ''' <summary>
  ''' Runs before sampling, in this order: base precalc, light list and light CDF, optional
  ''' direct-light pre-pass, optional two-stage map, ToneFactor bootstrap, counter setup. The later
  ''' steps depend on the earlier ones: the bootstrap calls pathl, which needs m_DirectLights and
  ''' the CDF, and it divides by m_imgTwoStage when TwoStage is on. A cancelled pre-pass ends
  ''' Precalc before everything after it.
  ''' </summary>
  Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
    MyBase.Precalc(v_RTParameters)
    ' The timers are recreated for each render. pathl starts and stops g_Time_Shader around every
    ' path, so the timer must exist before the bootstrap calls pathl.
    g_Time_CheckPolyIntersect = New Stopwatch
    g_Time_Traversal = New Stopwatch

    g_Time_Shader = New Stopwatch

    g_MSPathWrong = 0

    Dim Cancel As Boolean = False

#Region ":: DIRECT LIGHT"
    Dim Viewport As Viewport = v_RTParameters.ViewPort
    Dim ClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea
    ' Right and Down are lowered by one, so the inclusive loops over Left..Right and Top..Down in
    ' the pre-pass refresh end on the last pixel of the area. m_RTClipArea later receives this
    ' adjusted value.
    With ClipArea
      .Right -= 1

      .Down -= 1
    End With
    ' Widened to ULong before multiplying so the pixel count cannot overflow Integer. It only sets
    ' the bootstrap sample count.
    Dim iArea As ULong = CULng(Viewport.ScreenSize.X) * CULng(Viewport.ScreenSize.Y)
    Dim NumSamples As Long = m_Quality.NumSamples

    ' The light list comes first, then the CDF. ComputeLightSamplingCDF reads m_DirectLights, and
    ' every path traced afterwards (bootstrap and chain) picks its light from both.
    m_DirectLights = GetDirectLights(v_RTParameters)

    m_lightDistribution = ComputeLightSamplingCDF()

    ' Direct-light pre-pass: a plain MonteCarlo engine with no diffuse bounces renders into the
    ' viewport channels, which are then registered as direct-light channels. While
    ' DirectLightChannel is on, GeneratePath, Lpath and Lbidir drop emission and light samples
    ' reached through an all-specular prefix, so those contributions come only from this pass.
    If DirectLightChannel Then ''Direct Light Path

      Dim DLMonteCarlo As New MonteCarlo

      DLMonteCarlo.Diffusion.MaxDepth = 0

      ' Specular depths are half of MaxDepth but at least 5. MaxDepth 10 gives QuickMax(5, 5) = 5,
      ' and MaxDepth 30 gives 15.
      DLMonteCarlo.Reflection.MaxDepth = QuickMax(m_MaxDepth * 0.5, 5)
      CType(DLMonteCarlo.Reflection, ChannelAttributes_MC).BounceQuality = 0.1
      CType(DLMonteCarlo.Reflection, ChannelAttributes_MC).MaxSamples = 3

      DLMonteCarlo.ReflectionInternal.MaxDepth = QuickMax(m_MaxDepth * 0.5, 5)
      CType(DLMonteCarlo.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1
      CType(DLMonteCarlo.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3

      DLMonteCarlo.Refraction.MaxDepth = QuickMax(m_MaxDepth * 0.5, 5)
      CType(DLMonteCarlo.Refraction, ChannelAttributes_MC).BounceQuality = 0.1
      CType(DLMonteCarlo.Refraction, ChannelAttributes_MC).MaxSamples = 3

      DLMonteCarlo.TransmissionShadow = False

      DLMonteCarlo.Shadows.MaxDepth = QuickMax(m_MaxDepth * 0.5, 5)
      CType(DLMonteCarlo.Shadows, ChannelAttributes_MC).BounceQuality = 0.3
      CType(DLMonteCarlo.Shadows, ChannelAttributes_MC).MaxSamples = 9

      Dim DLSampling As New Engine.AA.Sampling

      ' The per-pixel count comes from DirectLightNumSamples (32 by default). The two-argument
      ' constructor re-derives the preset from the count, so 32 stays Custom while 100 would
      ' become Medium.
      DLSampling.Quality = New Engine.AA.Sampling.HaltonPresetsType(Engine.AA.Sampling.HaltonPresets.Custom,
                                                                       DirectLightNumSamples)

      DLSampling.Type = BELSAZO.Engine.AA.Sampling.SamplingType.Halton
      DLMonteCarlo.AAEngine = DLSampling

      Dim MyRT_Parameters As New Scene.RT_Parameters(v_RTParameters, CType(DLMonteCarlo, BaseRenderEngine))

      ' A failure in the pre-pass is logged, not rethrown. Cancel is set and Rendering is turned
      ' off, so the check below ends Precalc.
      Try
        v_RTParameters.Scene.RunRendering(MyRT_Parameters, Cancel)
      Catch ex As System.Exception
        BELSAZO.Exception.Exception.ErrorLog(ex)
        Cancel = True

        v_RTParameters.Rendering = False
      End Try

      If Cancel Then Exit Sub

      ' New HDR objects are built from the pre-pass channels before ResetBuffer clears the
      ' viewport buffers. They are then registered as the direct-light channels for the Metropolis
      ' pass.
      Dim OpacityDSChannel As New HDR(v_RTParameters.Channels.OpacityChannelHDR)
      Dim DiffuseDSChannel As New HDR(v_RTParameters.Channels.DiffuseChannelHDR)
      Dim SpecularDSChannel As New HDR(v_RTParameters.Channels.SpecularChannelHDR)
      Dim EmissionDSChannel As New HDR(v_RTParameters.Channels.EmissionChannelHDR)
      Dim TransmissionDSChannel As New HDR(v_RTParameters.Channels.TransmissionChannelHDR)

      v_RTParameters.Channels.ResetBuffer(New Size(v_RTParameters.ViewPort.Width,
                                                   v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)

      v_RTParameters.Channels.SetDirectLightChannels(v_OpacityChannel:=OpacityDSChannel,
                                                     v_DirectDiffuseChannel:=DiffuseDSChannel,
                                                     v_DirectSpecularChannel:=SpecularDSChannel,
                                                     v_DirectEmissionChannel:=EmissionDSChannel,
                                                     v_DirectTransmissionChannel:=TransmissionDSChannel)
      ' Every pixel of the adjusted clip area is refreshed and pushed to the bitmap buffer.
      ' DoEvents lets the UI paint the pre-pass before the longer bootstrap starts.
      For y As Integer = ClipArea.Top To ClipArea.Down
        For X As Integer = ClipArea.Left To ClipArea.Right
          Viewport.Multichannel.RefreshValue(X, y, 1, 1, False)
        Next
      Next

      Viewport.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)

      Viewport.Get_ImageBuffer()

      Application.DoEvents()
    End If

#End Region

    ' Stores the width and height that RenderSamples hands to each ParametersForScreen, and builds
    ' a shuffled pixel order.
    ResetMetropolis(Viewport.ScreenSize.X, Viewport.ScreenSize.Y)

    m_RTClipArea = ClipArea

    '''''''''TwoStage'''

    If TwoStage Then

      Dim finalSize As Point2D = v_RTParameters.ViewPort.ScreenSize
      ' Two-stage map: the screen is reduced by MetroTwoStageResize (16). Example: 1920 x 1080
      ' gives CInt(120) x CInt(67.5); CInt rounds to even, so the grid is 120 x 68.
      TwoStageScreenSize = New Point2D(CInt(finalSize.X / MetroTwoStageResize), CInt(finalSize.Y / MetroTwoStageResize))

      ' The camera is re-projected for the coarse size so that pathl's screen coordinates map onto
      ' coarse pixels. It is set back to full size once the map is built.
      Viewport.Camera.RefreshProjectionMatrix(TwoStageScreenSize)

      Dim imgGauss(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single

      m_BootStrap = True

      Dim largeProbSave = LargeProb

      ' Each coarse pixel is traced MetroTwoStageNCount (128) times, each adding luminance / 128,
      ' so the entry ends as the mean luminance.
      Dim samplesForPixel As Single = 1.0F / MetroTwoStageNCount

      For PassoStageOne1 = 1 To MetroTwoStageNCount
        For X = 0 To TwoStageScreenSize.X - 1
          For Y = 0 To TwoStageScreenSize.Y - 1

            ResetPixel()

            ' Fresh samplers keep each map path independent. Only vertex 0's screen position is
            ' set, to the integer coordinates X, Y.
            Dim sampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim xscr As Single = X
            Dim yscr As Single = Y
            sampler.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, xscr, yscr))
            With sampler.value(0)
              Dim pix_X As Single = .Screen.X
              Dim pix_Y As Single = .Screen.Y

              Dim pixelPos As New PointF2D(pix_X, pix_Y)

              Dim lightSampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

              Dim radiance As RTColor = pathl(v_RTParameters, pixelPos.pX, pixelPos.pY, sampler, lightSampler)

              ' Null results add nothing, which lowers that pixel's mean.
              If Not radiance.isNull Then
                imgGauss(X + Y * TwoStageScreenSize.X) += radiance.ToColorF.Luminance * samplesForPixel
              End If
            End With

          Next
        Next
      Next

      ' The blur writes into a second array, so later taps still read unblurred values. The result
      ' then replaces imgGauss.
      Dim imgGaussed(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single

      For gx As Integer = 0 To TwoStageScreenSize.X - 1
        For gy As Integer = 0 To TwoStageScreenSize.Y - 1
          imgGaussed(gx + gy * TwoStageScreenSize.X) = imgGaussPixel(imgGauss, TwoStageScreenSize, New Point2D(gx, gy))
        Next
      Next

      imgGauss = imgGaussed

      ' Full-resolution map with one entry per final pixel. The bootstrap and GetMetroSamples read
      ' it at the clamped pixel position.
      m_imgTwoStage = New Single(finalSize.X * finalSize.Y) {}

      For x = 0 To finalSize.X - 1
        For y = 0 To finalSize.Y - 1
          Dim xScal As Single = x
          Dim yScal As Single = y
          ' Final pixel x maps to x / 16 on the coarse grid. For example, x = 40 gives 2.5, which
          ' ImgBifilterPixel blends from two neighbouring coarse columns.
          xScal /= MetroTwoStageResize
          yScal /= MetroTwoStageResize

          m_imgTwoStage(x + y * finalSize.X) = ImgBifilterPixel(imgGauss, TwoStageScreenSize, New PointF2D(xScal, yScal))

        Next
      Next

      ' With TwoStageDebug on, the map is written as a grey HDR image into a test folder beside
      ' the running assembly; the folder is created if it is missing.
      If TwoStageDebug Then

        Dim PathWorking As String = (New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)).AbsolutePath
        PathWorking = System.IO.Path.GetDirectoryName(PathWorking)
        PathWorking = PathWorking & "\test" & "\"
        If (Not System.IO.Directory.Exists(PathWorking)) Then
          System.IO.Directory.CreateDirectory(PathWorking)
        End If

        Dim farlo As New HDR()
        farlo.ResetBuffer(New Size(finalSize.X, finalSize.Y), ColorF.Zero)

        For y2 = 0 To finalSize.Y - 1
          For x2 = 0 To finalSize.X - 1
            Dim vale As Single = m_imgTwoStage(x2 + y2 * finalSize.X)
            farlo.SetValue(x2, y2, New ColorF(vale))
          Next
        Next
        farlo.SavePicture(PathWorking & "TestTwoStage.hdr")
        farlo.Dispose()
      End If
      ' The projection is restored to full size before any path is traced at final resolution.
      Viewport.Camera.RefreshProjectionMatrix(finalSize)
      m_BootStrap = False

      LargeProb = largeProbSave

    End If

    '''''''''''''''''''''''''''''
    m_BootStrap = True

    ' ToneFactor bootstrap: a share ToneMapPercSamples of the pixel count (0.25 by default) of
    ' independent paths measures the mean luminance.
    Dim largeProbability = LargeProb
    ToneFactor = 1
    ' Example: 1920 x 1080 = 2,073,600 pixels at 0.25 gives 518,400 bootstrap paths.
    Dim samplesTone As Integer = ToneMapPercSamples * iArea
    Dim meanI As Single = 0
    Dim samples(2) As Engine.AA.Sample
    Dim seln As Integer = 0
    Dim ColorSample As RTColor = RTColor.Zero

    For i As Integer = 1 To samplesTone
      ResetPixel()
      Dim grad As RTColor = RTColor.Zero

      Dim RTsamples(2) As Engine.AA.Sample
      ' *** pick a sample
      Dim sampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
      ' Halton bases 2 and 3 spread the bootstrap positions evenly over the screen.
      Dim X As Single = Halton(i, 2, 0) * v_RTParameters.ViewPort.ScreenSize.X
      Dim Y As Single = Halton(i, 3, 0) * v_RTParameters.ViewPort.ScreenSize.Y

      sampler.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, X, Y))
      With sampler.value(0)
        Dim pix_X As Single = .Screen.X
        Dim pix_Y As Single = .Screen.Y

        Dim pixel As New PointF2D(pix_X, pix_Y)

        Dim lSampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

        Dim radiance As RTColor = pathl(v_RTParameters, pixel.pX, pixel.pY, sampler, lSampler)

        ' With TwoStage on, radiance is divided by the map value at the clamped pixel, as
        ' GetMetroSamples does, so the mean is taken in the units the chain uses. A zero map value
        ' turns the sample into Null, which leaves it out.
        If TwoStage Then
          Dim tsnormfactor As Single = 0
          Dim imgSizeX As Integer = Clamp(CInt(pix_X), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
          Dim imgSizeY As Integer = Clamp(CInt(pix_Y), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
          tsnormfactor = m_imgTwoStage(imgSizeX + imgSizeY * v_RTParameters.ViewPort.ScreenSize.X)
          If tsnormfactor > 0 Then
            radiance.Multiply(1 / tsnormfactor)
          Else
            radiance = RTColor.Null
          End If
        End If

        If Not radiance.isNull Then
          meanI += radiance.ToColorF.Luminance
          seln += 1
        End If
      End With
    Next
    ' ToneFactor = mean luminance / samples per pixel * 2. Example: mean 0.5 with 100 samples per
    ' pixel gives 0.01. If no sample was valid, it stays 1.
    If seln > 0 Then
      ToneFactor = meanI / seln / m_Quality.NumSamples * 2
    End If

    m_BootStrap = False
    LargeProb = largeProbability

    ' A second ResetMetropolis draws a new shuffled order for the actual render.
    ResetMetropolis(Viewport.ScreenSize.X, Viewport.ScreenSize.Y)

    ResetPixel()
    Status.Reset()

    m_SampleIndex = 0
    ' Total target: samples per pixel times pixels. For example, 100 x 2,073,600 gives 207,360,000
    ' seeds.
    m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
    m_NumSamples = CLng(m_Quality.NumSamples) * m_DrawingNumPixel

    m_SamplesDone = 0
    m_SamplesDone2 = 0

    m_TotalWeight = 0
    ' Tasks per screen pass are ceiling(pixels / 5000). 2,073,600 pixels give 415 tasks.
    m_NumTasksForScreen = CInt(Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh))
    ' Per-pass parameters start empty, and RenderSamples adds them when they are first needed.
    m_ParametersForScreen = New Dictionary(Of Integer, ParametersForScreen)
  End Sub

  Protected m_Quality As HaltonPresetsType

#End Region

#Region "RenderSample"

#Region "new vars"
  ''' <summary>
  ''' Keyed by pass number (iParameter in RenderSamples). Adding pass n removes pass n-1.
  ''' </summary>
  Private m_ParametersForScreen As Dictionary(Of Integer, ParametersForScreen)
  ''' <summary>
  ''' Batch size per task, and also the stride used to number seeds within a pass.
  ''' </summary>
  Private m_NumSampleRefresh As Integer = 5000

  ''' <summary>
  ''' m_SampleIndex counts seeds handed out, m_SamplesDone seeds drawn, and m_SamplesDone2 output
  ''' samples drawn. All of them change through Interlocked, because batches are processed by
  ''' several threads.
  ''' </summary>
  Private m_SampleIndex As Long
  Private m_DrawingNumPixel As Integer
  Private m_NumSamples As Long
  Private m_SamplesDone As Long
  Private m_NumTasksForScreen As Integer = 0
  Private m_SamplesDone2 As Long = 0
  ''' <summary>
  ''' Sum of output Weight2 values, scaled by 1,000,000 and kept as Long so Interlocked.Add can
  ''' accumulate it. DrawSamples divides the scale back out.
  ''' </summary>
  Private m_TotalWeight As Long = 0
#End Region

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
  ''' Hands out a batch of empty samples. Only the count matters, since RenderSamples picks
  ''' positions itself from the pass tables.
  ''' </summary>
  Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters) As Engine.AA.Sample()
    Dim Samples() As Engine.AA.Sample = {}

    'uso la stessa numerazione di metro-sample 2014:
    Dim toDoSamples As Integer = m_NumSampleRefresh

    ' Tasks are numbered from 1, as RenderSamples' arithmetic expects. The last task of a pass (a
    ' TaskIndex that is a multiple of m_NumTasksForScreen) takes the remainder, for example
    ' 2,073,600 - 5000 * 414 = 3,600.
    If TaskIndex Mod m_NumTasksForScreen = 0 Then
      toDoSamples = m_DrawingNumPixel - (m_NumSampleRefresh * (m_NumTasksForScreen - 1))
    End If

    ' Near the end the batch shrinks to what is left of m_NumSamples. Once that is used up it is
    ' zero, which gives an empty array.
    If (m_SampleIndex + toDoSamples) >= m_NumSamples Then 'prendo tutti
      toDoSamples = CInt(m_NumSamples - m_SampleIndex)

      If toDoSamples < 0 Then toDoSamples = 0
    End If

    ReDim Samples(toDoSamples - 1)
    For sIndex = 1 To toDoSamples
      Samples(sIndex - 1) = New Engine.AA.Sample(New PointF2D(0, 0))
    Next

    ' The reserved count is added atomically, so concurrent callers all advance the shared index.
    Interlocked.Add(m_SampleIndex, toDoSamples)

    Return Samples
  End Function

  ''' <summary>
  ''' Splats the chain output into the viewport multichannel and counts progress. It refreshes the
  ''' displayed image each time the seeds drawn complete one more full pass of pixels, or reach the
  ''' total.
  ''' </summary>
  Public Overrides Sub DrawSamples(v_RTParameters As Scene.RT_Parameters,
                                   ByRef arSamplesIn() As Engine.AA.Sample,
                                   ByRef arSamplesOut As Engine.AA.Sample())
    With v_RTParameters.ViewPort.Multichannel

      Dim c_TotalWeight As Single = 0

      For Each rSample In arSamplesOut
        ' Without a filter, a sample goes to the pixel containing it (the floor of each
        ' coordinate). Otherwise the exact position is passed together with the precomputed filter
        ' table.
        If Filter = Filters.None Then
          .AddValue(CInt(Math.Floor(rSample.Position.X)), CInt(Math.Floor(rSample.Position.Y)), rSample.OriginalColor, rSample.Weight, rSample.Weight2)
        Else
          .AddValue(rSample.Position.X, rSample.Position.Y, rSample.OriginalColor, m_arFilter, rSample.Weight, rSample.Weight2)
        End If
        ' Weight2 is the acceptance share (r or 1 - r) from GetMetroSamples, so the total tracks
        ' how many sample-equivalents have been splatted.
        c_TotalWeight += rSample.Weight2
      Next

      Interlocked.Add(m_SamplesDone, arSamplesIn.Count)

      Interlocked.Add(m_SamplesDone2, arSamplesOut.Count)

      Interlocked.Add(m_TotalWeight, CLng(c_TotalWeight * 1000000))

      ' Example: with 2,073,600 pixels and Status.SamplePerPixel at 1, a refresh happens once
      ' 4,147,200 seeds are drawn, since floor(4,147,200 / 2,073,600) = 2.
      If (Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= (Status.SamplePerPixel + 1)) Or
        (m_SamplesDone >= m_NumSamples) Then

        Dim NumSamples = m_Quality.NumSamples
        ' The tone factor is rescaled by target seeds over accumulated Weight2. RefreshAllValues
        ' is skipped while that total is zero.
        Dim fToneFactor As Single = ToneFactor * (m_NumSamples / (m_TotalWeight / 1000000))

        If m_TotalWeight > 0 Then .RefreshAllValues(fToneFactor, NumSamples, True)

        Status.IncSamplePerPixel()
      End If
    End With
  End Sub

  Private m_MaxDepth2 As Integer

  ''' <summary>
  ''' Runs one Markov chain per call. For each seed it takes steps until GetMetroSamples reports a
  ''' large step, collecting up to two weighted samples per step into Results. The samplers and the
  ''' chain's current state exist only for this call.
  ''' </summary>
  Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer,
                                     v_RTParameters As Scene.RT_Parameters,
                                     ByRef Samples() As Engine.AA.Sample,
                                     ByRef Results() As Engine.AA.Sample)

    ' The initial capacity assumes about 1 / LargeProb steps per seed with two outputs each: 5000
    ' seeds at 0.4 give ReDim Results(25000).
    ReDim Results(CInt((Samples.Count * 2 * (1 / LargeProb))))

    Dim lSamples() As Engine.AA.Sample = {}

    ' Index of the last filled Results slot. -1 means none, and the final ReDim Preserve then
    ' yields an empty array.
    Dim NumSamples As Integer = -1

    Dim CameraSampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
    Dim LightSampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

    Dim r_Position As BELSAZO.PointF2D
    ' Current chain state: the last accepted position, radiance, luminance and map value.
    ' Luminance starts at 0, so the first step emits no sample for the empty start state.
    Dim r_Radiance As RTColor = RTColor.Zero
    Dim r_LumeRadiance As Single = 0
    Dim r_RadianceW As Single = 0
    Dim r_PDF As Single = 0

    ' Pass number of this task. With 415 tasks per pass, tasks 1..415 share pass 1 and tasks
    ' 416..830 share pass 2.
    Dim iParameter As Integer = CInt(Math.Ceiling(TaskIndex / m_NumTasksForScreen))

    ' The key is checked inside the lock, so only one thread adds a pass. Adding pass n also
    ' drops pass n-1 from the dictionary.
    Dim tempArray As Single()
    Dim tempIntArray As Integer()
    SyncLock m_ParametersForScreen

      If Not m_ParametersForScreen.ContainsKey(iParameter) Then
        m_ParametersForScreen.Add(iParameter, New ParametersForScreen(iParameter, width, height))

        If m_ParametersForScreen.ContainsKey(iParameter - 1) Then
          m_ParametersForScreen(iParameter - 1).EraseItems()
          m_ParametersForScreen.Remove(iParameter - 1)
        End If
      End If

      ' The arrays are read inside the lock. Removing pass n-1 later only drops the dictionary
      ' entry and reassigns a field, so these references stay usable for the whole call.
      tempArray = m_ParametersForScreen(iParameter).d
      tempIntArray = m_ParametersForScreen(iParameter).largeStepPixelNum
    End SyncLock

    For sample = 1 To Samples.Count
      ' Zero-based position in the pass's shuffled pixel list. With 415 tasks, task 1 covers
      ' 0..4999 and task 415 covers 2,070,000..2,073,599, so each pixel index seeds exactly one
      ' run per pass.
      Dim currentSampleNumber As Integer = sample + ((((TaskIndex - 1) Mod m_NumTasksForScreen) + 1 - 1) * m_NumSampleRefresh)

      currentSampleNumber -= 1

      Dim flag As Boolean = False

      ' GetMetroSamples returns True only on a large step, and seed index 0 always forces one, so
      ' that seed takes exactly one step.
      While Not flag
        ' On cancellation, Results is trimmed to its filled part before leaving.
        If Not v_RTParameters.Rendering Then
          ReDim Preserve Results(NumSamples)
          Exit Sub
        End If

        ' Slot 1 receives the current state and slot 2 the proposal. Slot 0 stays unused.
        ReDim lSamples(2)

        flag = GetMetroSamples(currentSampleNumber, tempIntArray, tempArray, v_RTParameters, lSamples, 0, CameraSampler, LightSampler, r_Position, r_Radiance, r_LumeRadiance, r_RadianceW, r_PDF)
        For i_samples = 1 To 2
          If lSamples(i_samples).Weight > 0 Then
            lSamples(i_samples).OriginalColor.AA = 1
            NumSamples += 1
            ' Zero-weight outputs are dropped, and capacity doubles when the next index reaches
            ' the end.
            If NumSamples >= Results.Length Then ReDim Preserve Results(NumSamples * 2)
            Results(NumSamples) = lSamples(i_samples)
          End If
        Next
      End While
    Next

    ReDim Preserve Results(NumSamples)
  End Sub

  <Browsable(False)>
  Public Overrides ReadOnly Property SampleIndex As ULong
    Get
      ' Progress: seeds drawn so far. SampleNumber gives the total.
      Return m_SamplesDone
    End Get
  End Property

  <Browsable(False)>
  Public Overrides ReadOnly Property SampleNumber As ULong
    Get
      Return m_NumSamples
    End Get
  End Property

  ''' <summary>
  ''' Random numbers requested by the base engine come from RandUnit.
  ''' </summary>
  Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
    Return RandUnit()
  End Function

  ''' <summary>
  ''' The higher this value is, the brighter the output will be.
  ''' </summary>
  <Browsable(False)>
  Public Property ToneFactor As Single

  ''' <summary>
  ''' Percentage of samples per image for boot-straping
  ''' </summary>
  <Browsable(False)>
  Public Property ToneMapPercSamples As Single

  ''' <summary>
  ''' Probability of a large step. Usually 0.1-0.5
  ''' </summary>
  <Browsable(False)>
  Public Property LargeProb As Single

  Public Sub ResetPixel()
  End Sub

  ''' <summary>
  ''' Pixel order built by ResetMetropolis. GetMetroSamples reads the per-pass array passed to it
  ''' under the same name.
  ''' </summary>
  Private largeStepPixelNum() As Integer
  Dim width As Integer
  Dim height As Integer

  ''' <summary>
  ''' Fills an identity permutation of all pixel indices and shuffles it. The stored width and
  ''' height are what RenderSamples uses to build each pass's ParametersForScreen.
  ''' </summary>
  Public Sub ResetMetropolis(ByVal v_width As Integer, ByVal v_height As Integer)

    ReDim largeStepPixelNum(v_width * v_height - 1)

    For i As Integer = 0 To largeStepPixelNum.Length - 1
      largeStepPixelNum(i) = i
    Next
    Shuffle(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)

    width = v_width
    height = v_height
  End Sub

  ''' <summary>
  ''' Preset For metropolis: la qualita' e' il numero di sample espressi secondo la secuenza di HALTON
  ''' </summary>
  <TypeConverter(GetType(Properties.Presets.PresetsConverter)),
   Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))>
  Public Property Quality As HaltonPresetsType
    Get
      Return m_Quality
    End Get
    Set(ByVal value As HaltonPresetsType)
      m_Quality = value
    End Set
  End Property

#Region "GetMetroSamples"

  ''' <summary>
  ''' Performs one Metropolis step. It picks a large step (fresh numbers, starting from a shuffled
  ''' pixel) or a small one (mutating the current samplers) and traces the proposal with pathl. Slot
  ''' 1 gets the current state with weight share 1 - r and slot 2 the proposal with share r, where r
  ''' = min(1, new luminance / current luminance). The ByRef state changes only on acceptance, and
  ''' the return value reports whether the step was large.
  ''' </summary>
  Private Function GetMetroSamples(ByVal SampleIndex As Integer,
                                   ByRef largeStepPixelNum() As Integer,
                                   ByVal d() As Single,
                                   ByVal v_RTParameters As Scene.RT_Parameters,
                                   ByRef Samples() As Engine.AA.Sample,
                                   ByVal NumGeneratedSamples As Integer,
                                   ByRef v_SampleCamera As MetroSampler6i,
                                   ByRef v_SampleLight As MetroSampler6i,
                                   ByRef v_Position As PointF2D,
                                   ByRef v_Radiance As RTColor,
                                   ByRef v_LumeRadiance As Single,
                                   ByRef v_RadianceW As Single,
                                   ByRef v_PDF As Single) As Boolean

    ' A step is large with probability LargeProb, and always for seed index 0.
    Dim largeStepMetro As Boolean = RandUnit() < LargeProb Or SampleIndex = 0

    ' Both samplers advance with the same kind of step, so camera and light numbers stay paired
    ' through acceptance and rejection.
    Dim sampler As MetroSampler6i = v_SampleCamera.next(largeStepMetro)
    Dim lightSampler As MetroSampler6i = v_SampleLight.next(largeStepMetro)
    Dim pix_X As Single, pix_Y As Single

    If largeStepMetro Then
      Dim minX As Integer = 0
      Dim minY As Integer = 0
      Dim maxX As Integer = minX + v_RTParameters.ViewPort.ScreenSize.X
      Dim maxY As Integer = v_RTParameters.ViewPort.ScreenSize.Y
      ' The pixel comes from the shuffled index plus the pass jitter d. For width 1920 and index
      ' 5000, x = 5000 Mod 1920 + d(0) = 1160 + d(0) and y = 5000 \ 1920 + d(1) = 2 + d(1).
      Dim d0 As Single = minX + largeStepPixelNum(SampleIndex) Mod (maxX - minX) + d(0)
      Dim d1 As Single = CSng(minY + largeStepPixelNum(SampleIndex) \ (maxX - minX)) + d(1)
      sampler.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, d0, d1))
    End If

    ' On a small step, the screen position is whatever the mutated sampler holds at vertex 0.
    With sampler.value(0)
      pix_X = .Screen.X
      pix_Y = .Screen.Y

      Dim pixel As PointF2D
      pixel = New PointF2D(pix_X, pix_Y)
      Dim radiance As RTColor = pathl(v_RTParameters, pixel.pX, pixel.pY, sampler, lightSampler)

      If radiance.DiffuseChannel.R = -1 Then
        g_MSPathWrong += 1
      End If

      Dim radianceW As Single = 0
      Dim tSamplePDF As Single = 1

      ' Two-stage: radiance is divided by the map value at the pixel, so the chain follows
      ' luminance relative to the coarse estimate. A zero map value zeroes the proposal.
      If TwoStage Then
        Dim imgSizeX As Integer = Clamp(CInt(pix_X), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
        Dim imgSizeY As Integer = Clamp(CInt(pix_Y), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
        tSamplePDF = m_imgTwoStage(imgSizeX + imgSizeY * v_RTParameters.ViewPort.ScreenSize.X)

        If tSamplePDF > 0 Then
          radiance.Multiply(1 / tSamplePDF)
        Else
          radiance = RTColor.Zero
        End If
      End If

      radianceW = radiance.ToColorF.Luminance

      ' Acceptance ratio: a current luminance of 2 and a proposal of 1 give r = 0.5. Any brighter
      ' proposal gives r = 1.
      Dim r As Single = QuickMin(1, radianceW / v_LumeRadiance)

      ' The current state is emitted with weight (1 - r) / its luminance; luminance 2 and r = 0.5
      ' give 0.25. In two-stage mode the weight is multiplied by the stored map value, so colour
      ' times weight carries the undivided radiance scale.
      If v_LumeRadiance > 0 And r < 1 Then
        Dim weight = 1 / v_LumeRadiance * (1 - r)
        If TwoStage Then weight *= v_PDF
        Samples(1) = New Engine.AA.Sample(v_Position, v_Radiance, weight, 1 - r, RTColor.Zero)
      Else
        Samples(1) = Engine.AA.Sample.Zero
      End If

      ' The proposal gets r / its luminance: luminance 1 and r = 0.5 give 0.5. A black proposal
      ' yields a zero sample.
      If radianceW > 0 Then
        Dim rrr As Single = 1 / radianceW * r

        If TwoStage Then rrr *= tSamplePDF

        Samples(2) = New Engine.AA.Sample(pixel, radiance, rrr, r, RTColor.Zero)
      Else
        Samples(2) = Engine.AA.Sample.Zero
      End If

      ' The proposal is accepted with probability r. The samplers are rebuilt from the proposal's,
      ' so later steps mutate from the accepted numbers.
      If RandUnit() < r Then
        v_SampleCamera = New MetroSampler6i(sampler)
        v_SampleLight = New MetroSampler6i(lightSampler)
        v_Position = pixel
        v_Radiance = radiance
        v_LumeRadiance = radianceW
        v_PDF = tSamplePDF
      End If

    End With
    Return largeStepMetro
  End Function

#End Region

#End Region

#Region "Direct Light anch'esso class member"

  Private _DirectLightChannel As Boolean = False

  Public Property DirectLightChannel As Boolean
    Set(ByVal value As Boolean)
      _DirectLightChannel = value
    End Set
    Get
      Return _DirectLightChannel
    End Get
  End Property
  ''' <summary>
  ''' Samples per pixel used by the direct-light pre-pass.
  ''' </summary>
  Private _DirectLightNumSamples As Integer = 32

  Public Property DirectLightNumSamples As Integer
    Set(ByVal value As Integer)
      _DirectLightNumSamples = value
    End Set
    Get
      Return _DirectLightNumSamples
    End Get
  End Property

  ''' <summary>
  ''' Traces one sample at screen position X, Y. It builds the camera ray, traces the camera path,
  ''' picks a light, adds direct-light and connection vertices, and collapses the path into a
  ''' colour. That colour is placed in the RTColor slot matching the first vertex's ray type.
  ''' CSampler and LSampler supply every random number, which is what lets GetMetroSamples perturb a
  ''' whole path by mutating them.
  ''' </summary>
  Public Function pathl(ByVal v_RTParameters As Scene.RT_Parameters,
                        X As Single,
                        Y As Single,
                        Optional ByRef CSampler As Sampler = Nothing,
                        Optional ByRef LSampler As Sampler = Nothing) As RTColor

    Dim LightChoose As LightRay

    g_Time_Shader.Start()

    Dim LNormal, LOrigin As Point3D
    v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, LNormal, LOrigin)
    LNormal.Normalize()

    Dim ORay As Ray
    ' The lens position is read from camera-sampler vertex 0, so depth of field requires a
    ' MetroSampler6i.
    If DepthOfField Then
      Dim DOFSample As PointF2D
      DOFSample = CType(CSampler, MetroSampler6i).value(0).Lens 'Estraggo DOFSample da Metropolis Sampler

      ORay = Get_DOFSample(LNormal, DOFSample)
    Else
      ORay = New Ray(LOrigin, LNormal, Ray.RayType.Screen)
    End If

    ' Room for CInt(MaxDepth * 1.25) + 1 vertices. GeneratePath trims the array to what it used.
    Dim Path(CInt(MaxDepth * 1.25)) As PathVertex

    Dim CRL As Integer
    ' GeneratePath returns the last filled index. Adding 1 turns it into the vertex count that
    ' Lpath and Lbidir expect.
    CRL = GeneratePath(v_RTParameters, False, Nothing, ColorF.One, ORay, Path, CSampler)

    CRL += 1

    ' A camera ray that reached only the environment gets no light connection.
    If Path.Length = 1 AndAlso Path(0).RType = Ray.RayType.Environment Then
    Else

      Dim lightPath(CInt(MaxDepth * 1.25)) As PathVertex
      ' The light is picked with the light sampler's vertex 0, so the choice mutates along with
      ' the chain.
      LightChoose = GetDirectLightRay(v_RTParameters, LSampler, 0)

      ' Connections are made only for a light sample with positive colour and PDF. With no lights,
      ' GetDirectLightRay returns a default LightRay and this block is skipped.
      If LightChoose.Color > ColorF.Zero And LightChoose.PDF > 0 Then
        If Not Bidirectional Then
          Lpath(v_RTParameters, Path, CRL, CSampler, LightChoose)
        Else

          Dim LightRL As Integer = -1
          LightRL = GeneratePath(v_RTParameters, True, LightChoose, LightChoose.Color, LightChoose.Ray, lightPath, LSampler)

          LightRL += 1
          Lbidir(v_RTParameters, Path, CRL, CSampler, lightPath, LightRL, LSampler, LightChoose)
        End If
      End If

    End If

    Dim pathColor As ColorF = ColorF.Zero

    'uso la convenzione 0 e' non inserito da getpath
    CRL -= 1

    ' Back to the last index for GetRTColor; -1 means an empty path.
    If CRL >= 0 Then

      GetRTColor(CRL, Path, pathColor, LightChoose)
      ' Diffuse, reflection, environment and refraction first vertices put the colour into the
      ' first, second, third and fourth colour arguments of RTColor, respectively.
      Select Case Path(0).RType
        Case Ray.RayType.Diffuse
          pathl = New RTColor(pathColor, ColorF.Zero, ColorF.Zero, ColorF.Zero, Path(0).Opacity, 1, 0, Ray.RayType.Diffuse)
        Case Ray.RayType.Reflect
          pathl = New RTColor(ColorF.Zero, pathColor, ColorF.Zero, ColorF.Zero, Path(0).Opacity, 1, 0, Ray.RayType.Reflect)
        Case Ray.RayType.Refraction
          ' A refracted path that gathered nothing still stores NearZero rather than zero.
          If pathColor = ColorF.Zero Then
            pathColor = ColorF.NearZero
          End If
          pathl = New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, pathColor, Path(0).Opacity, 1, 0, Ray.RayType.Refraction)
        Case Ray.RayType.Environment
          pathl = New RTColor(ColorF.Zero, ColorF.Zero, pathColor, ColorF.Zero, Path(0).Opacity, 1, 0, Ray.RayType.Environment)
      End Select
    End If
    ' -1 becomes Null, which the bootstrap skips; -2 becomes Zero.
    If CRL = -1 Then
      pathl = RTColor.Null
    ElseIf CRL = -2 Then
      pathl = RTColor.Zero
    End If

    g_Time_Shader.Stop()
  End Function

#Region "BIDIRECTIONAL LIGHT PATH"

  ''' <summary>
  ''' When on, Lbidir also adds the chosen light's own emission as a vertex at camera vertices whose
  ''' predecessor was specular.
  ''' </summary>
  Private _BidirectionalAddEmitted As Boolean = False

  Public Property BidirectionalAddEmitted As Boolean

    Set(ByVal value As Boolean)
      _BidirectionalAddEmitted = value
    End Set
    Get
      Return _BidirectionalAddEmitted
    End Get
  End Property

  ''' <summary>
  ''' For each camera vertex, adds an optional emission vertex, a direct-light sample, and a
  ''' connection to every non-specular light-path vertex, all stored in DirectVertices. Each added
  ''' vertex carries its weight in Sample.PDF, which GetRTColor multiplies into the colour.
  ''' </summary>
  Public Sub Lbidir(ByVal v_RTParameters As Scene.RT_Parameters,
                    ByRef cameraPath As PathVertex(),
                    ByVal cameraPathLength As Integer,
                    ByRef CameraSampler As MetroSampler6i,
                    ByRef lightPath As PathVertex(),
                    ByVal lightPathLength As Integer,
                    ByRef LightSampler As MetroSampler6i,
                    ByVal LightChoose As LightRay)

    ' bSpecTempC means the previous camera vertex was specular, with the camera itself counting as
    ' specular. bSpecTempL means every camera vertex so far was specular.
    Dim bSpecTempC, bSpecTempL As Boolean
    bSpecTempC = True
    bSpecTempL = True

    ' weightsIlum(k) counts the light/camera pairs with i + j + 2 = k in which either vertex is
    ' specular. The weights below subtract these from the number of strategies for each length.
    Dim weightsIlum(cameraPathLength + lightPathLength + 1) As Integer

    For i As Integer = 0 To lightPathLength - 1
      For j As Integer = 0 To cameraPathLength - 1
        If cameraPath(j).SpecularBounce2 Or lightPath(i).SpecularBounce2 Then
          weightsIlum(j + i + 2) += 1
        End If
      Next
    Next

    ' A new list is made per vertex before tempPathVertex copies the structure. The copy shares
    ' the list, so additions through the copy reach cameraPath(j).
    For j As Integer = 0 To cameraPathLength - 1
      cameraPath(j).DirectVertices = New List(Of PathVertex)
      Dim tempPathVertex = cameraPath(j)
      If tempPathVertex.RType <> Ray.RayType.Environment Then
        If tempPathVertex.objRenderSession IsNot Nothing Then
          Dim ppc As Point3D = tempPathVertex.objRenderSession.P
          Dim npc As Point3D = tempPathVertex.objRenderSession.N

          ' Emission vertex: light colour / light PDF * throughput, further divided by the light's
          ' area when LightWTNew is off. Its Sample weight of 1 leaves it unscaled.
          If BidirectionalAddEmitted AndAlso (bSpecTempC And (Not DirectLightChannel Or Not bSpecTempL)) Then
            Dim EmittedV As New PathVertex
            EmittedV.Color = LightChoose.Color / LightChoose.PDF * tempPathVertex.Alpha

            If Not LightWTNew Then
              If LightChoose.EnvMapType Then
                EmittedV.Color /= CType(LightChoose.Instance, Environment).Area
              Else
                EmittedV.Color /= LightChoose.Instance.Shape.Area(LightChoose.Instance)
              End If
            End If

            EmittedV.Sample = New BRDF.SampleType(Point3D.Zero, 1)

            tempPathVertex.DirectVertices.Add(EmittedV)
          End If

          ' Adds a direct-light sample unless the pre-pass already covers it, that is,
          ' DirectLightChannel is on and the prefix is all specular.
          If Not DirectLightChannel Or Not bSpecTempL Then
            Dim myVertex As New PathVertex(tempPathVertex)
            Dim pathsample As PathVertex = GetDirectLightsSample(myVertex, CameraSampler, j, LightChoose)

            pathsample.Color = pathsample.Color * tempPathVertex.Alpha

            ' When both this vertex and the previous one are non-specular, the weight is divided
            ' by the strategy count. At j = 1 with no specular pairs that is 1 / (2 - 0) = 0.5.
            If Not tempPathVertex.SpecularBounce2 And Not bSpecTempC Then
              Dim PW As Single = 1 / ((j + 1) - weightsIlum(j + 1))
              pathsample.Sample.PDF *= PW
            End If

            tempPathVertex.DirectVertices.Add(pathsample)
          End If
          ' The trackers update after the direct sample, so that sample uses the previous vertex's
          ' state and the connections below use this vertex's.
          bSpecTempC = tempPathVertex.SpecularBounce2
          bSpecTempL = bSpecTempL And bSpecTempC
          ' Connections start only from a non-specular camera vertex.
          If Not bSpecTempC Then
            For i As Integer = 0 To lightPathLength - 1
              Dim TempLightVertex As PathVertex = lightPath(i)
              ' Environment light vertices join only when EnvironmentHowLight is on. Specular
              ' light vertices are skipped.
              If Not TempLightVertex.RType = Ray.RayType.Environment Or EnvironmentHowLight Then
                If TempLightVertex.objRenderSession IsNot Nothing Then
                  Dim tempBounceLight = TempLightVertex.SpecularBounce2

                  Dim xpv = TempLightVertex.objRenderSession.P
                  Dim npv = TempLightVertex.objRenderSession.N
                  If Not tempBounceLight Then
                    Dim PathVertex As New PathVertex
                    PathVertex.Color = getDirectBidirectional(tempPathVertex, TempLightVertex, ppc, npc, xpv, npv, LightChoose)
                    Dim tt As Single = 0

                    ' Connection weight is 1 / (strategies for length j + i + 2 minus specular
                    ' pairs). j = 1, i = 0 with none specular gives 1 / 3, which is then
                    ' multiplied by the light PDF.
                    tt = 1 / ((j + 1) + (i + 1) - weightsIlum(j + i + 2))

                    PathVertex.Sample.PDF = tt * LightChoose.PDF

                    tempPathVertex.DirectVertices.Add(PathVertex)
                  End If
                End If
              End If
            Next
          End If
        End If
      End If
    Next

  End Sub

  <Browsable(False)>
  Public Property DirectLightNew As Boolean = True

  Private Property BidirectionalIncreaseFactor As Single = 1.1

  ''' <summary>
  ''' Contribution of joining camera vertex VC at pc to light vertex VL at pl: both BRDFs toward
  ''' each other, a shadow test and the geometry term, times both throughputs. A zero check after
  ''' each factor skips the remaining work, including the shadow ray.
  ''' </summary>
  Private Function getDirectBidirectional(ByRef VC As PathVertex,
                                          ByRef VL As PathVertex,
                                          ByVal pc As Point3D,
                                          ByVal nc As Point3D,
                                          ByVal pl As Point3D,
                                          ByVal nl As Point3D,
                                          ByVal LightChoose As LightRay) As ColorF

    Dim dirCL As Point3D = (pl - pc).NormalizeFun
    Dim shadowRay As Ray = Ray.GetRayByNewDirection(pc, dirCL, Ray.RayType.Shadow)
    Dim distance As Single = (pl - pc).Length
    ' The shadow test is shortened by 0.1 * 1.1 = 0.11, so it ends before the light vertex's own
    ' surface.
    distance -= 0.1F * BidirectionalIncreaseFactor

    Dim result As ColorF = ColorF.Zero

    ' Each BRDF is scaled by 1 plus that vertex's specular lobe count. The light side is also
    ' scaled by its colour map.
    Dim brdfCamera As ColorF = BRDFD(VC.objRenderSession, VC.objRenderSession.Ray.D, -dirCL, CType(VC.objRenderSession.Instance.Material, Material.Surface).BRDFD)
    brdfCamera *= CSng(1 + VC.nSpecularComponents)

    If brdfCamera <> ColorF.Zero Then
      Dim brdfLight As ColorF = BRDFD(VL.objRenderSession, VL.objRenderSession.Ray.D, dirCL, CType(VL.objRenderSession.Instance.Material, Material.Surface).BRDFD)
      brdfLight *= CSng(1 + VL.nSpecularComponents)
      brdfLight *= VL.objRenderSession.Instance.Material.ColorMap.Get_Value(VL.objRenderSession)

      If brdfLight <> ColorF.Zero Then
        result = RT_GetLightShadow(VC.objRenderSession, Nothing, shadowRay, distance, VC.objRenderSession.Depth + 1, True)

        If result <> ColorF.Zero Then
          If Not LightWTNew AndAlso distance < LightChoose.Radius Then
            distance = LightChoose.Radius
          End If

          ' Geometry term: |cos at camera| * |cos at light| / distance². Cosines 1 and 0.5 at
          ' distance 2 give 0.125. With LightWTNew off, distance is first raised to at least the
          ' light radius.
          Dim geometry As Single = Math.Abs(nc.DOT(dirCL)) * Math.Abs(nl.DOT(dirCL)) / (distance * distance)

          result = VC.Alpha * brdfCamera * geometry * brdfLight * VL.Alpha

          ' Only with LightWTNew off, the result is capped at the light vertex's throughput.
          If Not LightWTNew AndAlso result > VL.Alpha Then
            result = VL.Alpha
          End If
        End If
      End If
    End If

    Return result
  End Function

  ''' <summary>
  ''' Unidirectional variant: each non-environment camera vertex gets only a direct-light sample. It
  ''' follows the same pre-pass rule as Lbidir and applies no strategy weighting.
  ''' </summary>
  Public Sub Lpath(ByRef v_RTParameters As Scene.RT_Parameters,
                  ByRef cameraPath As PathVertex(),
                  ByVal cameraPathLength As Integer,
                  ByRef CameraSampler As MetroSampler6i,
                  ByVal LightChoose As LightRay
                  )

    Dim bSpecTempC, bSpecTempL As Boolean
    bSpecTempC = True
    bSpecTempL = True

    For j As Integer = 0 To cameraPathLength - 1
      cameraPath(j).DirectVertices = New List(Of PathVertex)
      Dim tempPathVertex = cameraPath(j)
      If tempPathVertex.objRenderSession IsNot Nothing And Not tempPathVertex.RType = Ray.RayType.Environment Then
        If Not DirectLightChannel Or Not bSpecTempL Then
          Dim pathsample As PathVertex
          Dim myVertex As New PathVertex(tempPathVertex)
          pathsample = GetDirectLightsSample(myVertex, CameraSampler, j, LightChoose)

          tempPathVertex.DirectVertices.Add(pathsample)
        End If
        bSpecTempC = tempPathVertex.SpecularBounce2
        bSpecTempL = bSpecTempL And bSpecTempC
      End If
    Next
  End Sub

#End Region

#End Region

  Public Overrides Function ScanRaytracing(v_RTParameters As Scene.RT_Parameters,
                                           X As Single,
                                           Y As Single,
                                           Optional ByRef Sampler As Sampler = Nothing,
                                           Optional ByRef Sampler2 As Sampler = Nothing) As RTColor

    Return pathl(v_RTParameters, X, Y, Sampler, Sampler2)
  End Function

  ''' <summary>
  ''' Evaluates a diffuse BRDF for view V and light L on a clone of the session, so the caller's V
  ''' and L stay untouched.
  ''' </summary>
  Private Function BRDFD(ByRef r_RenderSession As RenderSession,
                       ByVal V As Point3D,
                       ByVal L As Point3D,
                       ByVal objBRDFD As BRDF.BaseBRDFD) As ColorF
    'settaggi automatici:
    Dim RS As RenderSession = r_RenderSession.Clone
    RS.V = V
    RS.L = L
    Return objBRDFD.BRDFS(RS)
  End Function

  ''' <summary>
  ''' Collapses the path into one colour by walking from the last vertex back to the first, so each
  ''' vertex scales everything gathered beyond it. Diffuse vertices add their weighted direct
  ''' vertices, then multiply by their colour map, and reflections multiply by specular colour times
  ''' sample weight. Example: for [Diffuse, Environment] with environment lighting on, the
  ''' environment is skipped and the diffuse vertex gives its direct samples times its colour.
  ''' </summary>
  Private Sub GetRTColor(ByRef iLength As Integer,
                        ByRef path As PathVertex(),
                        ByRef myColor As ColorF,
                        LightChoose As LightRay)

    myColor = ColorF.Zero

    If iLength >= 0 Then
      Dim MyTempPath(-1) As PathVertex

      Dim n_k As Integer
      For n_k = iLength To 0 Step -1
        Select Case path(n_k).RType
          Case Ray.RayType.Diffuse
            ' With Mutual on, two consecutive diffuse vertices also multiply in the next vertex's
            ' BRDF. It is evaluated with that vertex's outgoing direction as both view and light.
            If Mutual Then
              If n_k + 1 <= iLength Then
                If path(n_k + 1).RType = Ray.RayType.Diffuse Then
                  Dim nextSession = path(n_k + 1).objRenderSession

                  If nextSession IsNot Nothing Then
                    If nextSession.Instance IsNot Nothing Then
                      Dim mpm = CType(nextSession.Instance.Material, Material.Surface)
                      If Not mpm Is Nothing AndAlso path(n_k + 1).newRay IsNot Nothing Then
                        Dim sampleBrdf As ColorF
                        sampleBrdf = BRDFD(nextSession, path(n_k + 1).newRay.D, path(n_k + 1).newRay.D, mpm.BRDFD)
                        myColor *= sampleBrdf
                      End If
                    End If
                  End If
                End If
              End If
            End If

            ' Each direct vertex adds its colour * its weight (Sample.PDF) * the inverse
            ' light-choice probability.
            If path(n_k).DirectVertices IsNot Nothing Then
              For Each tempDirectVertex In path(n_k).DirectVertices
                myColor += (tempDirectVertex.Color * tempDirectVertex.Sample.PDF * LightChoose.PDFChoose)
              Next
            End If

            myColor *= path(n_k).getVertexColor

          Case Ray.RayType.Reflect
            myColor *= path(n_k).getVertexColor
          Case Ray.RayType.Refraction
            If path(n_k).objRenderSession Is Nothing Then Continue For
            If path(n_k).objRenderSession.Ray Is Nothing Then Continue For
            ' Only a ray inside the medium attenuates, by 1 minus the vertex colour, and never at
            ' the first vertex.
            If path(n_k).objRenderSession.Ray.Inside Then
              If n_k > 0 Then
                myColor *= (ColorF.One - path(n_k).Color)
              Else
                myColor = myColor
              End If
            Else
              myColor = myColor
            End If
          Case Ray.RayType.Direct
            myColor += path(n_k).getVertexColor

          Case Ray.RayType.Environment
            ' Environment colour counts unless environment lighting is on and the previous vertex
            ' is diffuse, since that diffuse vertex already sampled the environment as a light. A
            ' zero colour still adds NearZero.
            If Not EnvironmentHowLight OrElse Not n_k - 1 >= 0 OrElse path(n_k - 1).RType <> Ray.RayType.Diffuse Then

              If path(n_k).Color = ColorF.Zero Then
                myColor += ColorF.NearZero
              Else
                myColor += path(n_k).Color
              End If
            End If

        End Select
      Next

    End If

  End Sub

#Region "DLA-PriorityBuffer4i - OLD"

  Public Property BidirectionalAlphaNew As Boolean = False

#End Region

#Region "PATH"

#Region ":: GeneratePath"

  ''' <summary>
  ''' Traces a camera or light path into path, one vertex per hit, with one lobe chosen per vertex
  ''' from the sampler values at that depth. Alpha accumulates the sample weights and is stored per
  ''' vertex as throughput. The trace ends on a miss, an emitter, a non-surface material, a failed
  ''' sample or termination. path is then trimmed and the last valid index is returned (-1 for
  ''' none).
  ''' </summary>
  Private Function GeneratePath(ByVal v_RTParameters As Scene.RT_Parameters,
                                 ByVal bLightPath As Boolean,
                                 ByVal Light As LightRay,
                                 ByVal Alpha As ColorF,
                                 ByVal RTRay As Ray,
                                 ByRef path() As PathVertex,
                                 ByRef Sampler As MetroSampler6i,
                                 Optional ByVal v_bFromScanRT As Boolean = False) As Integer

    Dim fRefractionIOR As Single
    Dim fReflectionint As Single
    Dim bDiffuse As Boolean = False
    Dim bRefraction As Boolean = False
    Dim bReflection As Boolean = True

    Dim R As Single

    Dim newRay As New Ray(RTRay)

    Dim oldRay As Ray = Ray.Zero

    ' Each vertex records Sampler.i so that PathWrong can rewind the sampler to the last diffuse
    ' vertex.
    path(0).I = Sampler.i

    path(0).Opacity = ColorF.One

    Dim r_RenderSession As New RenderSession
    Dim EnvColor As ColorF = ColorF.Null

    Dim bSChanged As Boolean = True

    Dim i As Integer = -1

    For i = 0 To path.Length - 1

      path(i).Index = i

      ' Throughput is stored before this vertex's sample by default, or after it when
      ' BidirectionalAlphaNew is on.
      If Not BidirectionalAlphaNew Then
        path(i).Alpha = Alpha
      End If
      Dim intersection As New IntersectionPoint

      ' A traversal exception drops the current vertex and ends the path.
      Try
        intersection = v_RTParameters.Scene.CheckIntersection(newRay)
      Catch ex As System.Exception
        BELSAZO.Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
        i -= 1
        Exit For
      End Try

      Dim tempMat As Material.BaseMaterial = Nothing

      If intersection.Instance IsNot Nothing Then
        tempMat = intersection.Instance.Material
      End If

      ' Depth is i + 1, so the per-vertex sampler values read by GetBRDFsCoefficients and the BRDF
      ' samplers move one slot per bounce.
      r_RenderSession = New RenderSession
      r_RenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, intersection.Instance, tempMat, newRay, Sampler)

      r_RenderSession.Intersections = intersection.IntersectionCount
      r_RenderSession.Depth = i + 1

      r_RenderSession.V = newRay.D
      r_RenderSession.V.Normalize()
      r_RenderSession.SubIndex = intersection.SubIndex

      Ray.AddRay(newRay.Type)
      If r_RenderSession.Instance IsNot Nothing Then

        r_RenderSession.N = intersection.N
        r_RenderSession.N.Normalize()

        r_RenderSession.NOld = r_RenderSession.N

        r_RenderSession.P = intersection.P

        RTRay.Length = intersection.Distance

        Dim tempMatSurface As Material.Surface = Nothing

        tempMatSurface = TryCast(tempMat, Material.Surface)

        If tempMatSurface IsNot Nothing Then

          '*** MAPPE

          If tempMatSurface.BumpMap.Intensity > 0 Then
            Dim tempMapBump As Map.Bump = tempMatSurface.BumpMap
            If tempMapBump.InConnectionLinked IsNot Nothing Then
              Dim tt = tempMapBump.Get_Value(r_RenderSession)
              r_RenderSession.N += tt
              r_RenderSession.N.Normalize()
            End If
          End If

          'Deve' essere calcolato prima della rifrazione che cambia il segno
          Dim isInside As Boolean = False

          ' Inside/outside is decided only for partly transparent materials. A normal along the
          ' ray means outside; otherwise Pair on the intersection count decides. Inside flips the
          ' normal, and it is flipped back after diffuse sampling.
          If tempMat.OpacityMap.Intensity < 1 Then
            If r_RenderSession.N.DOT(r_RenderSession.Ray.D) > 0 Then
              isInside = False
            Else
              isInside = Not Pair(r_RenderSession.Intersections)
            End If

            r_RenderSession.Ray.Inside = isInside

            If isInside Then
              r_RenderSession.N.Invert()
            End If
          End If

          Dim Ri As ColorF = ColorF.Null
          Dim Ris As ColorF = ColorF.Null
          Dim RiColor As ColorF = ColorF.Null
          Dim specularComponents As Integer = 0
          ' At most one of bDiffuse, bReflection and bRefraction comes back True. None means the
          ' vertex was absorbed or ended by Russian roulette.
          GetBRDFsCoefficients(tempMatSurface, r_RenderSession,
                             fReflectionint,
                             fRefractionIOR,
                             T:=Ri,
                             CoeffT:=R,
                             bD:=bDiffuse,
                             bS:=bReflection,
                             bT:=bRefraction,
                             SpecularColorMapValue:=Ris,
                             ColorMapValue:=RiColor,
                             nSpecularComponents:=specularComponents)

          '*** LUCE DIRETTA valida anche in RT
          Dim bDirectLight As Boolean = False
          ' An emitter counts as a hit only if neither the arriving ray nor the previous vertex is
          ' diffuse. Emission seen after a diffuse bounce is left to light sampling.
          If tempMatSurface.LightMap.Intensity > 0 Then
            If i > 0 Then
              If path(i - 1).RType <> Ray.RayType.Diffuse AndAlso
              newRay.Type <> Ray.RayType.Diffuse Then
                bDirectLight = True
              End If
            Else
              If newRay.Type <> Ray.RayType.Diffuse Then
                bDirectLight = True
              End If
            End If
          End If

          path(i).Opacity = Ri
          path(i).nSpecularComponents = specularComponents

          ' Diffuse bounce, sampled from a cloned session whose position and view come from a ray
          ' built along -N. bSChanged is cleared once any lobe has been sampled.
          If bDiffuse Then
            bSChanged = False
            Dim oDiffuseRay As Ray = Ray.GetRayByNewDirection(r_RenderSession, -r_RenderSession.N, Ray.RayType.Diffuse)

            Dim DRS_D As RenderSession = r_RenderSession.Clone
            DRS_D.P = oDiffuseRay.O
            DRS_D.V = -oDiffuseRay.D
            DRS_D.Ray = oDiffuseRay

            Dim LuceDiffusa12 As New Material.Surface.RTBrdfSamples(1, r_RenderSession.N)
            Get_BrdfDSamples(DRS_D, tempMatSurface.BRDFD, LuceDiffusa12)

            path(i).objRenderSession = r_RenderSession
            path(i).Sample = LuceDiffusa12.Samples(0)
            path(i).RType = Ray.RayType.Diffuse
            path(i).I = Sampler.i

            ' A zero-weight sample rewinds the path to its last diffuse vertex through PathWrong
            ' and ends the trace.
            If path(i).Sample.PDF > 0 Then
              oldRay = newRay
              newRay = Ray.GetRayByNewDirection(DRS_D, path(i).Sample.Sample, Ray.RayType.Diffuse)
              path(i).newRay = newRay

              path(i).oldRay = oldRay

              path(i).cosAltezza = (-newRay.D).DOT(r_RenderSession.N)

              Dim LS As Single = 1
              LS = path(i).Sample.PDF

              Alpha *= LS

            Else
              PathWrong(i, path, Sampler)
              Exit For
            End If
          End If

          If isInside Then
            r_RenderSession.N.Invert()
          End If

          'REFRAZIONE *************************************************************
          If bRefraction Then
            ' From outside, refraction is sampled from the BTDF in a session whose view and normal
            ' are set to the reversed refraction direction. From inside, the refraction ray is
            ' followed as it is, with weight 1.
            fRefractionIOR = tempMatSurface.IORMap.Get_Value(r_RenderSession)

            '*** Refraction Ray = Inner Transmission Ray
            Dim refractionRay As Ray = Ray.GetRefractionRay(r_RenderSession, fRefractionIOR)

            If Not r_RenderSession.Ray.Inside Then

              Dim tmpRS = r_RenderSession.Clone

              If Not tmpRS.Ray.Inside Then
                tmpRS.V = -refractionRay.D
                tmpRS.N = -refractionRay.D
              End If

              tmpRS.Ray = refractionRay

              Dim RefrSample = New Material.Surface.RTBrdfSamples(1, tmpRS.N)

              bSChanged = False

              Get_BrdfSamples(tmpRS, CType(tempMatSurface.BTDF, BRDF.iBRDFS), RefrSample)

              path(i).objRenderSession = r_RenderSession
              path(i).Sample = RefrSample.Samples(0)
              path(i).RType = Ray.RayType.Refraction
              path(i).Color = Ri
              path(i).I = Sampler.i

              If path(i).Sample.PDF > 0 Then
                oldRay = newRay
                newRay = Ray.GetRayByNewDirection(tmpRS, path(i).Sample.Sample, Ray.RayType.Refraction)
                path(i).newRay = newRay
                path(i).oldRay = oldRay

                path(i).cosAltezza = (-newRay.D).DOT(r_RenderSession.N)

                Dim LS As Single = 1
                LS = path(i).Sample.PDF

                Alpha *= LS
              Else
                PathWrong(i, path, Sampler)
                Exit For
              End If
            Else
              path(i).objRenderSession = r_RenderSession
              path(i).Sample = New BRDF.SampleType(refractionRay.D, 1)
              path(i).RType = Ray.RayType.Refraction
              path(i).I = Sampler.i
              path(i).Color = Ri

              oldRay = newRay
              newRay = refractionRay
              path(i).newRay = newRay

              path(i).oldRay = oldRay

              path(i).cosAltezza = (-newRay.D).DOT(r_RenderSession.N)

            End If
          End If

          '*** RIFLESSIONE
          If bReflection Then
            ' If the reflection computed with the bumped normal lies on the positive side of the
            ' unbumped normal, it is recomputed with the unbumped one and N is put back.
            Dim reflectionRay As Ray = Ray.Reflection(r_RenderSession)

            If (reflectionRay.D.DOT(r_RenderSession.NOld) > 0) Then
              Dim Nfake As Point3D = r_RenderSession.N
              r_RenderSession.N = r_RenderSession.NOld
              reflectionRay = Ray.Reflection(r_RenderSession)
              r_RenderSession.N = Nfake
            End If

            Dim tmpRS2 = r_RenderSession.Clone

            tmpRS2.Ray = reflectionRay
            Dim refSampe = New Material.Surface.RTBrdfSamples(1, r_RenderSession.N)
            bSChanged = False

            Get_BrdfSamples(tmpRS2, CType(tempMatSurface.BRDFS, BRDF.iBRDFS), refSampe)

            path(i).objRenderSession = r_RenderSession
            path(i).Sample = refSampe.Samples(0)
            path(i).RType = Ray.RayType.Reflect
            path(i).I = Sampler.i

            If path(i).Sample.PDF > 0 Then
              oldRay = newRay
              newRay = Ray.GetRayByNewDirection(tmpRS2, path(i).Sample.Sample, Ray.RayType.Reflect)
              path(i).newRay = newRay

              path(i).oldRay = oldRay

              path(i).cosAltezza = (-newRay.D).DOT(r_RenderSession.N)

              Dim LS As Single = 1
              LS = path(i).Sample.PDF

              Alpha *= LS
            Else
              PathWrong(i, path, Sampler)
              Exit For
            End If
          End If

          ' With BidirectionalAlphaNew on, throughput is stored after this vertex's weight has
          ' been applied.
          If BidirectionalAlphaNew Then
            path(i).Alpha = Alpha
          End If

          '***DirectLight!!!
          If bDirectLight Then

            ' An emitter hit becomes an environment-type vertex holding the light-map colour, and
            ' the path ends there. With DirectLightChannel on, it is dropped at the first vertex
            ' or while bSChanged is still set.
            If Not DirectLightChannel Or (i > 0 And Not bSChanged) Then
              EnvColor = tempMatSurface.LightMap.Get_Value(r_RenderSession)
              path(i).I = Sampler.i
              path(i).objRenderSession = r_RenderSession
              path(i).Color = EnvColor
              path(i).RType = Ray.RayType.Environment
              Exit For
            Else
              i -= 1
              Exit For
            End If

          End If
          ' SpecularBounce2 marks reflection and refraction vertices. In scan mode, vertex 0
          ' counts as specular when its sample weight differs from 1.
          If v_bFromScanRT AndAlso path(0).Sample.PDF > 0 Then
            path(0).SpecularBounce2 = path(0).Sample.PDF <> 1
          Else
            path(i).SpecularBounce2 = (bRefraction Or bReflection)
          End If

          ' No lobe and no emission: PathWrong shortens the path to its last diffuse vertex.
          If Not (bDiffuse Or bReflection Or bRefraction Or bDirectLight) Then
            path(i).I = Sampler.i
            PathWrong(i, path, Sampler)
            Exit For
          End If
        Else

          ' A material that is not a Surface ends the path as a Direct vertex with NearZero
          ' colour.
          path(i).I = Sampler.i
          path(i).Color = ColorF.NearZero
          path(i).RType = Ray.RayType.Direct

          Exit For
        End If

      Else

        ' On a miss, camera paths record the environment colour, dropped under the same
        ' DirectLightChannel rule as emitters. Light paths just drop the vertex.
        If Not bLightPath Then
          If Not DirectLightChannel Or (i > 0 And Not bSChanged) Then
            EnvColor = v_RTParameters.Scene.EnvironmentMap.Get_Value(r_RenderSession)
            path(i).objRenderSession = r_RenderSession

            path(i).Color = EnvColor
            path(i).RType = Ray.RayType.Environment
          Else
            i -= 1
          End If
        Else
          i -= 1
        End If
        Exit For
      End If

    Next

    ' When the loop runs to the end, i equals path.Length and is pulled back: 13 slots end with i
    ' = 12.
    If i > path.Length - 1 Then i = path.Length - 1
    ReDim Preserve path(i)

    Return i
  End Function

  ''' <summary>
  ''' Shortens a failed path to its last diffuse vertex at or before length, or to -1 if there is
  ''' none. It then calls BackSteps with the number of sampler steps taken since that vertex
  ''' recorded its index.
  ''' </summary>
  Private Sub PathWrong(ByRef length As Integer,
                        ByVal path As PathVertex(),
                        ByRef Sampler As MetroSampler6i)

    Dim z As Integer = -1

    For i As Integer = length To 0 Step -1
      If path(i).RType = Ray.RayType.Diffuse Then
        z = i
        Exit For
      End If
    Next i

    length = z

    If length >= 0 Then
      Sampler.BackSteps(Sampler.i - path(length).I)
    End If

  End Sub

#End Region

  Private m_DirectLights As DirectLight()
  Private m_lightDistribution As Distribution.Distribution1D

  ''' <summary>
  ''' Builds the light list: every visible, renderable, sampleable instance whose Surface light map
  ''' has positive intensity. The environment is added as one more light when EnvironmentHowLight is
  ''' on and its intensity exceeds 1e-9.
  ''' </summary>
  Private Function GetDirectLights(ByVal v_RTParameters As Scene.RT_Parameters) As DirectLight()

    Dim Lights As New List(Of DirectLight)

    For Each obj As Instance.BaseInstance In v_RTParameters.Scene.Objects

      With obj
        If .Visible AndAlso
          .CanRender AndAlso
          .CanRenderScanline AndAlso
          .Shape IsNot Nothing AndAlso
          .Shape.CanSample AndAlso
          .Material IsNot Nothing AndAlso
          TypeOf .Material Is Material.Surface AndAlso
          CType(.Material, Material.Surface).LightMap.Intensity > 0 Then

          Lights.Add(New DirectLight(obj, CType(.Material, Material.Surface), obj.Shape, DirectLightType.Shape))
        End If
      End With
    Next

    ' A stale myEnvMap is disposed here, even when environment lighting is off.
    If Not m_EnvMapPrecalc Then
      If myEnvMap IsNot Nothing Then
        myEnvMap.Dispose()

        myEnvMap = Nothing
      End If
    End If

    ' A different linked connection (compared by hash code), or no connection at all, forces a
    ' rebuild.
    If EnvironmentHowLight Then
      If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing Then
        If m_EnvMapConnHashCode <> v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection.GetHashCode Then
          m_EnvMapPrecalc = False
          m_EnvMapConnHashCode = v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection.GetHashCode
        End If
      Else
        m_EnvMapConnHashCode = 0
        m_EnvMapPrecalc = False
      End If

      If Not m_EnvMapPrecalc Then
        m_EnvMapPrecalc = True

        ' The rebuild is bracketed by LockPush and UnLockPush on the undo manager.
        Dim iUID As Integer = Undo.UndoModule.g_UndoManager.LockPush()

        If myEnvMap IsNot Nothing Then
          myEnvMap.Dispose()

          myEnvMap = Nothing
        End If

        myEnvMap = New Environment(v_RTParameters.Scene.EnvironmentMap)

        Undo.UndoModule.g_UndoManager.UnLockPush(iUID)
      End If

      If myEnvMap.Intensity > 0.000000001 Then
        Lights.Add(New DirectLight(myEnvMap, Nothing, Nothing, DirectLightType.Environment))
      End If
    Else
      m_EnvMapPrecalc = False
    End If

    Return Lights.ToArray
  End Function

  Public Property EnvironmentHowLight As Boolean = True

  ''' <summary>
  ''' Light-choice weights: shape lights get intensity * area * π, and the environment gets the sum
  ''' of all shape-light powers. Example: shape powers 2 and 6 give the environment 8, so it is
  ''' chosen with probability 0.5 and the shapes with 0.125 and 0.375.
  ''' </summary>
  Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
    Dim nLights As Integer = m_DirectLights.Count
    Dim lightPower(nLights - 1) As Single
    Dim maxArea As Single = 1
    Dim totalPower, maxPower As Single

    For Each light As DirectLight In m_DirectLights
      Dim area As Single = light.objInstance.Shape.Area(light.objInstance)
      If area > maxArea Then
        maxArea = area
      End If
    Next

    totalPower = 0
    maxPower = 0

    For i As Integer = 0 To nLights - 1
      Dim objInstance As BaseInstance = m_DirectLights(i).objInstance
      If Not TypeOf objInstance Is Environment Then
        Dim intensity As Single = CType(objInstance.Material, Material.Surface).LightMap.Intensity
        lightPower(i) = intensity * objInstance.Shape.Area(objInstance) * Math.PI
        totalPower += lightPower(i)
        maxPower = Math.Max(maxPower, lightPower(i))
      End If
    Next

    If totalPower > 0 Then
      For i As Integer = 0 To nLights - 1
        If TypeOf m_DirectLights(i).objInstance Is Environment Then
          lightPower(i) = totalPower
          Exit For
        End If
      Next
    End If

    Return New Distribution.Distribution1D(lightPower, nLights)
  End Function

  ''' <summary>
  ''' Picks one light for the path. With a single light it is used with choice probability 1;
  ''' otherwise the sampler's Light value selects an index from m_lightDistribution.
  ''' </summary>
  Private Function GetDirectLightRay(ByVal v_RTParameters As Scene.RT_Parameters,
                                     ByRef LightSampler As MetroSampler6i,
                                     ByVal VertexIndex As Integer) As LightRay
    Dim lightVertices As New List(Of PathVertex)
    Dim result As LightRay
    Dim lightIndex As Integer
    Dim pdfChoose As Single = 1

    If m_DirectLights.Length = 0 Then
      result = New LightRay
    Else
      Dim chosen As LightRay
      If m_DirectLights.Length > 1 Then
        Dim u As Single = LightSampler.value(VertexIndex).Light
        lightIndex = m_lightDistribution.SampleDiscrete(u, pdfChoose)
      End If

      chosen = RT_GetDirectLightRay(v_RTParameters, LightSampler, lightIndex, VertexIndex)

      If chosen.PDF <= 0 Then
        chosen.Color = ColorF.Zero
      Else
        ' PDFChoose holds the inverse choice probability for GetRTColor; probability 0.25 gives 4.
        ' A failed light sample gets zero colour, so pathl skips it.
        chosen.PDFChoose = 1 / pdfChoose
        chosen.Instance = m_DirectLights(lightIndex).objInstance
      End If
      result = chosen
    End If

    Return result
  End Function

  Public Property LightWTNew As Boolean = True

  ''' <summary>
  ''' Builds a LightRay at a sampled point on light LID. It holds a ray from the point along its
  ''' normal, the light colour, a radius and the sample PDF. With LightWTNew off, the colour is
  ''' scaled by area, or by area / 4π for the environment.
  ''' </summary>
  Private Function RT_GetDirectLightRay(ByVal v_RTParameters As Scene.RT_Parameters,
                                        ByRef LightSampler As MetroSampler6i,
                                        ByVal LID As Integer,
                                        ByVal VertexIndex As Integer) As LightRay
    Dim result As New LightRay

    Dim objInstance As BaseInstance = m_DirectLights(LID).objInstance
    Dim objMaterial As Material.Surface = m_DirectLights(LID).objMaterial
    Dim objShape As Shape.BaseShape = m_DirectLights(LID).objShape
    Dim LightColor As ColorF = ColorF.Zero

    Dim lightSample As New Shape.SampleType
    lightSample = Get_LightSample(v_RTParameters.ViewPort.Camera, LightSampler, objInstance, VertexIndex, LightColor)

    If lightSample.PDF > 0 Then
      result.Ray = New Ray(lightSample.Sample, lightSample.N, Ray.RayType.Direct)

      Dim RS As New RenderSession
      RS.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, objInstance, objMaterial, result.Ray, LightSampler)
      RS.Intersections = 0
      RS.Depth = 0
      RS.P = lightSample.Sample
      RS.N = lightSample.N
      RS.Ray = Ray.GetRayByNewDirection(RS, lightSample.N, Ray.RayType.Direct)
      RS.V = RS.Ray.D
      RS.V.Normalize()
      RS.Ray.N = lightSample.N
      RS.Ray.P = lightSample.Sample

      result.Ray = RS.Ray

      If TypeOf objInstance Is Environment Then
        Dim envColor As ColorF = LightColor
        If LightWTNew Then
          result.Color = envColor
        Else
          result.Color = CType(objInstance, Environment).Area * envColor
          result.Color /= CSng(4 * Math.PI)
        End If
        result.Radius = 2000000000.0F
        result.EnvMapType = True
      Else
        Dim lightMapColor As ColorF = objMaterial.LightMap.Get_Value(RS)
        If LightWTNew Then
          result.Color = lightMapColor
        Else
          result.Color = objShape.Area(objInstance) * lightMapColor
        End If
        ' The radius is half the shape's maximum width; the environment uses 2e9.
        result.Radius = objShape.MaxWidth(objInstance) * 0.5
        result.EnvMapType = False
      End If

      result.PDF = lightSample.PDF
      result.ID = LID
    End If

    Return result
  End Function

  ''' <summary>
  ''' Draws a point on a light from the light sampler's Direct values at VertexIndex. The
  ''' environment returns its radiance through LightColor along with a direction. Shape lights
  ''' return a transformed point and normal with weight 1.
  ''' </summary>
  Protected Function Get_LightSample(ByVal objCamera As BaseCamera,
                                     ByRef LightSampler As MetroSampler6i,
                                     ByVal objLightInstance As BaseInstance,
                                     ByVal VertexIndex As Integer,
                                     ByRef LightColor As ColorF) As Shape.SampleType
    Dim result As Shape.SampleType
    Dim sampleValues As MetroSampler6i.SampleType = LightSampler.value(VertexIndex)
    Dim L As Point3D
    Dim pdf As Single
    Dim P, N As Point3D

    If TypeOf objLightInstance Is Environment Then
      LightColor = CType(objLightInstance, Environment).Sample_Li(sampleValues.Direct, L, pdf)
      ' Sample_Li's pdf is stored inverted. The direction is reordered to (X, Z, -Y), transformed
      ' by the camera, and the point is placed 2e9 along it, facing back.
      pdf = 1 / pdf
      L = New Point3D(L.X, L.Z, -L.Y)
      L = objCamera.Get_TransformNormal(L)
      result = New Shape.SampleType(L * 2000000000.0F, -L, pdf)
    Else
      Dim u(1) As Single
      u(0) = sampleValues.Direct.X
      u(1) = sampleValues.Direct.Y

      objLightInstance.Shape.Sample(New PointF2D(u(0), u(1)), N, P, objLightInstance, Nothing)

      P = objLightInstance.Get_TransformPoint(P)
      N = objLightInstance.Get_TransformNormal(N)
      result = New Shape.SampleType(P, N, 1)
    End If

    Return result
  End Function

  ''' <summary>
  ''' Takes a direct-light sample for one camera vertex, then folds the BRDF toward the light
  ''' divided by |cos| into Sample.PDF, which GetRTColor uses as the weight.
  ''' </summary>
  Private Function GetDirectLightsSample(ByRef CameraVertex As PathVertex,
                                         ByVal CameraSampler As MetroSampler6i,
                                         ByVal CameraVertexIndex As Integer,
                                         ByVal LightRay As LightRay) As PathVertex

    Dim result As PathVertex = RT_GetDirectLightSample(CameraVertex.objRenderSession, LightRay.ID, CameraSampler, CameraVertexIndex)
    result.RType = Ray.RayType.Direct

    If result.Color <> ColorF.Zero AndAlso result.newRay IsNot Nothing AndAlso CameraVertex.oldRay IsNot Nothing Then
      Dim L As Point3D = -result.newRay.D
      Dim cosTheta As Single = CameraVertex.objRenderSession.N.DOT(L)
      Dim brdfValue As Single = BRDFD(CameraVertex.objRenderSession, CameraVertex.oldRay.D, L, CType(CameraVertex.objRenderSession.Material, Material.Surface).BRDFD).Average
      result.Sample.PDF *= (brdfValue / Math.Abs(cosTheta))
    End If

    Return result
  End Function

  Public Property EnvMapDebug As Boolean
    Get
      Return g_bTestEnvMap
    End Get
    Set(ByVal value As Boolean)
      g_bTestEnvMap = value
    End Set
  End Property

  ''' <summary>
  ''' Samples light LID from a camera vertex and traces a shadow ray; if the ray is unblocked, it
  ''' evaluates the emission at the sampled point. Colour = shadow term * |cos at light| * |cos at
  ''' surface| / sample PDF * emission / π. It stays at its default when sampling fails or the ray
  ''' is blocked.
  ''' </summary>
  Private Function RT_GetDirectLightSample(ByRef CameraVertexRS As RenderSession,
                                           ByVal LID As Integer,
                                           ByRef CameraSampler As MetroSampler6i,
                                           ByVal CameraVertexIndex As Integer) As PathVertex
    Dim result As New PathVertex

    Dim objInstance As BaseInstance = m_DirectLights(LID).objInstance
    Dim objMaterial As Material.Surface = m_DirectLights(LID).objMaterial

    Dim RS As RenderSession = CameraVertexRS.Clone
    RS.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)

    Dim ShapeSamples As New Shape.RTSamples(1)
    Get_DirectLightSamples(RS, RS.P, objInstance, ShapeSamples, CameraSampler, CameraVertexIndex)

    result.objRenderSession = RS
    result.Sample.PDF = 1
    result.Sample.Sample = ShapeSamples.Samples(0).Sample

    If ShapeSamples.Samples(0).PDF > 0 Then
      Dim lightPoint As Point3D = ShapeSamples.Samples(0).Sample
      Dim distance As Single = 0
      Dim shadowRay As Ray

      ' Environment samples use a ray along the sampled normal with distance 2e9. Shape samples
      ' use a ray to the point, which sets the distance.
      If TypeOf objInstance Is Environment Then
        shadowRay = Ray.GetRayByNewDirection(CameraVertexRS.P, ShapeSamples.Samples(0).N, Ray.RayType.Direct)
        distance = 2000000000.0F
      Else
        shadowRay = Ray.GetRayDirectLight(CameraVertexRS, lightPoint, distance, Ray.RayType.Direct)
      End If

      Dim L As Point3D = shadowRay.D

      Dim lightColor As ColorF = RT_GetLightShadow(CameraVertexRS, objInstance, shadowRay, distance, CameraVertexRS.Depth + 1, True)

      If lightColor <> ColorF.Zero Then
        result.newRay = shadowRay

        Dim oldP As Point3D = CameraVertexRS.P
        Dim oldN As Point3D = CameraVertexRS.N
        Dim oldNOld As Point3D = CameraVertexRS.NOld
        Dim oldDepth As Integer = CameraVertexRS.Depth
        Dim oldInstance As BaseInstance = CameraVertexRS.Instance
        Dim oldMaterial As Material.BaseMaterial = CameraVertexRS.Material

        ' The caller's session is pointed at the light point and instance so the emission maps
        ' evaluate there. Position, normals, depth, instance and material are saved and restored
        ' afterwards.
        CameraVertexRS.P = lightPoint
        CameraVertexRS.N = ShapeSamples.Samples(0).N
        CameraVertexRS.NOld = CameraVertexRS.N
        CameraVertexRS.Depth += 1

        Dim emission As ColorF
        CameraVertexRS.Instance = objInstance

        If TypeOf objInstance Is Environment Then
          CameraVertexRS.V = L
          emission = CType(objInstance, Environment).EnvMap.Get_Value(CameraVertexRS)
        Else
          emission = objMaterial.LightMap.Get_Value(CameraVertexRS)
        End If

        CameraVertexRS.P = oldP
        CameraVertexRS.N = oldN
        CameraVertexRS.NOld = oldNOld
        CameraVertexRS.Depth = oldDepth
        CameraVertexRS.Instance = oldInstance
        CameraVertexRS.Material = oldMaterial

        lightColor = lightColor * Math.Abs(ShapeSamples.Samples(0).N.DOT(shadowRay.D))
        lightColor = lightColor * Math.Abs(RS.N.DOT(shadowRay.D))
        lightColor /= ShapeSamples.Samples(0).PDF
        lightColor *= emission
        lightColor *= CSng(1 / Math.PI)
      End If

      result.Color += lightColor
    End If

    Return result
  End Function

#Region "GetBRDFsCoefficients"

  ''' <summary>
  ''' Picks one lobe from the material's energy-preserving weights, using the sampler's ChooseBxDF
  ''' value at the session depth. It then applies depth-based Russian roulette with the sampler's RR
  ''' value. The chosen coefficient becomes 1.
  ''' </summary>
  Public Sub GetBRDFsCoefficients(ByVal objMatSurface As Material.Surface,
                            ByVal r_RenderSession As RenderSession,
                            ByRef D As Single,
                            ByRef S As Single,
                            ByRef T As ColorF,
                            ByRef CoeffT As Single,
                            ByRef bD As Boolean,
                            ByRef bS As Boolean,
                            ByRef bT As Boolean,
                            ByRef SpecularColorMapValue As ColorF,
                            ByRef ColorMapValue As ColorF,
                            ByRef nSpecularComponents As Integer
                            )

    Dim DA, DB As Single
    Dim SA, SB As Single
    Dim TisC As Single
    Dim ColorMapValueA As ColorF

    objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, DA, DB, TisC, SA, SB, ColorMapValueA)

    ' Weights that sum above 1 are scaled down: D 0.6, S 0.6, T 0 become 0.5, 0.5, 0.
    Dim dmax = D + S + TisC
    If dmax > 1 Then
      dmax = 1 / dmax
      D *= dmax
      S *= dmax
      TisC *= dmax
    End If
    Dim R As Single = 0
    Dim T_CoeffT As Single = TisC

    ' Counts the nonzero specular and transmission weights and adds them to the caller's value.
    If S > 0 Then
      nSpecularComponents += 1
    End If
    If T_CoeffT > 0 Then
      nSpecularComponents += 1
    End If

    Dim RRArray As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)

    ' Lobe selection by intervals: with D 0.5, S 0.3, T 0.1, a value of 0.6 picks specular and
    ' 0.95 picks none.
    Dim rrc As Single = RRArray.ChooseBxDF
    If rrc < D Then
      bD = True
      bS = False
      bT = False
      S = 0
      R = D
      CoeffT = 0
      D = 1

    ElseIf rrc < D + S Then
      bD = False
      bS = True
      bT = False
      D = 0
      R = S
      CoeffT = 0
      S = 1

    ElseIf rrc < D + S + T_CoeffT Then
      bD = False
      bS = False
      bT = True
      D = 0
      S = 0
      R = T_CoeffT
      T_CoeffT = 1
      CoeffT = T_CoeffT
    Else
      bD = False
      bS = False
      bT = False
      D = 0
      S = 0
      CoeffT = 0
      R = 0
    End If

    ' Past depth MaxDepth * 0.5, survival needs RR ≤ R * CInt(MaxDepth * 0.5) / depth. MaxDepth
    ' 10, depth 8 and R 0.8 give 0.5, so an RR above 0.5 ends the path.
    If R > 0 AndAlso ((r_RenderSession.Depth > MaxDepth * DepthRRThreshold) Or R <= 0) Then
      Dim q As Single = CInt(MaxDepth * DepthRRThreshold) / r_RenderSession.Depth

      R *= q

      If RRArray.RR > R Then
        bD = False
        bS = False
        bT = False
        D = 0
        S = 0
        CoeffT = 0
        R = 0
      End If

    End If

  End Sub

#End Region

#Region "GetBRDFsSamples"

  ''' <summary>
  ''' Samples the diffuse BRDF in a local frame built from N and the BRDF's X direction, using two
  ''' numbers from the sampler at the session depth. The direction is mapped to world space and
  ''' negated. Its PDF is replaced by the averaged BRDF value / |cos|, the factor GeneratePath
  ''' multiplies into Alpha.
  ''' </summary>
  Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession,
                           v_BRDFS As BRDF.BaseBRDFD,
                           ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

    Dim GlobalProjectionNormal As Point3D
    Dim GlobalOutgoingVector As Point3D
    Dim j As Integer
    Dim Sample As Point3D
    Dim LocalProjectionXdir, LocalProjectionZDir As Point3D
    Dim cosTheta As Single
    Dim PDF As Single
    Dim u(1) As Single

    GlobalProjectionNormal = r_RenderSession.N
    GlobalOutgoingVector = -r_RenderSession.V
    Dim GlobalIncomingVector As Point3D

    GlobalIncomingVector = r_RenderSession.Ray.D
    LocalProjectionXdir = v_BRDFS.GetXDir(r_RenderSession)

    LocalProjectionZDir = GlobalProjectionNormal * LocalProjectionXdir

    j = 0

    Dim sampler = CType(r_RenderSession.Sampler, MetroSampler6i)

    r_RenderSession.wo = Point3D.WorldToLocal(GlobalOutgoingVector, LocalProjectionXdir, LocalProjectionZDir, GlobalProjectionNormal)

    If j = 0 Then
      u(0) = CType(CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth), MetroSampler6i.SampleType).BSDF.X
      u(1) = CType(CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth), MetroSampler6i.SampleType).BSDF.Y

    Else
      u(0) = RandUnit()
      u(1) = RandUnit()
    End If

    Sample.Y = u(0)
    Sample.Z = u(1)

    BrdfSamples.Samples(j) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Sample.Y, Sample.Z))

    With BrdfSamples.Samples(j)
      If .PDF > 0 Then
        .Sample = Point3D.LocalToWorld(.Sample, LocalProjectionXdir, LocalProjectionZDir, GlobalProjectionNormal)
        .Sample = (-.Sample)
        cosTheta = (GlobalProjectionNormal.DOT(.Sample))

        Dim sampleBrdfD As ColorF
        sampleBrdfD = BRDFD(r_RenderSession, GlobalIncomingVector, .Sample * -1, v_BRDFS)
        PDF = sampleBrdfD.Average

        .PDF = PDF / Math.Abs(cosTheta)
      Else
        .PDF = 0
      End If

      If .PDF > 0 Then
        If j > 0 Then
          Dim I_Index As Integer = sampler.i
          Dim value As MetroSampler6i.SampleType = sampler.value(I_Index)
          value.BSDF = New PointF2D(u(0), u(1))
          sampler.setValues(I_Index, value)
        End If
      Else
        j += 1
      End If
    End With
  End Sub

  ''' <summary>
  ''' Same pattern for specular and transmission lobes, but only when V lies on the normal's side.
  ''' The sampled PDF is replaced by averaged BRDF * |cos| / sampled PDF, evaluated with V and L set
  ''' temporarily and then restored.
  ''' </summary>
  Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession,
                           v_BRDFS As BRDF.iBRDFS,
                           ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

    Dim GlobalProjectionNormal As Point3D
    Dim GlobalOutgoingVector As Point3D
    Dim Sample As Point3D
    Dim LocalProjectionXdir, LocalProjectionZDir As Point3D
    Dim cosTheta As Single
    Dim PDF As Single
    Dim u(1) As Single

    GlobalProjectionNormal = r_RenderSession.N
    GlobalOutgoingVector = r_RenderSession.V

    If GlobalProjectionNormal.DOT(GlobalOutgoingVector) > 0 Then
      LocalProjectionXdir = v_BRDFS.GetXDir(r_RenderSession)

      LocalProjectionZDir = GlobalProjectionNormal * LocalProjectionXdir

      Dim j = 0

      Dim sampler = CType(r_RenderSession.Sampler, MetroSampler6i)
      Dim eType = r_RenderSession.Ray.Type

      r_RenderSession.wo = Point3D.WorldToLocal(GlobalOutgoingVector, LocalProjectionXdir, LocalProjectionZDir, GlobalProjectionNormal)

      If j = 0 Then
        u(0) = CType(CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth), MetroSampler6i.SampleType).BSDF.X
        u(1) = CType(CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth), MetroSampler6i.SampleType).BSDF.Y

      Else
        u(0) = RandUnit()
        u(1) = RandUnit()
      End If

      Sample.Y = u(0)
      Sample.Z = u(1)

      BrdfSamples.Samples(0) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Sample.Y, Sample.Z))

      With BrdfSamples.Samples(0)
        If .PDF > 0 Then
          .Sample = Point3D.LocalToWorld(.Sample, LocalProjectionXdir, LocalProjectionZDir, GlobalProjectionNormal)

          cosTheta = (GlobalProjectionNormal.DOT(.Sample))

          Dim oV = r_RenderSession.V
          r_RenderSession.V = GlobalOutgoingVector

          Dim oL = r_RenderSession.L
          r_RenderSession.L = .Sample * -1

          PDF = v_BRDFS.BRDFS(r_RenderSession).Average
          r_RenderSession.V = oV
          r_RenderSession.L = oL

          .PDF = PDF * Math.Abs(cosTheta) / .PDF
        Else
          .PDF = 0
        End If

        If .PDF > 0 Then
          If j > 0 Then
            Dim I_Index As Integer = sampler.i
            Dim value As MetroSampler6i.SampleType = sampler.value(I_Index)
            value.BSDF = New PointF2D(u(0), u(1))
            sampler.setValues(I_Index, value)
          End If
        Else
          j += 1
        End If
      End With

    Else
      BrdfSamples.Samples(0).PDF = 0
    End If

  End Sub

#End Region

#Region "DLA Module"

  Public Property EnvPDFFactor As Single = 1

  Private _DirectLightCameraIndex As Boolean = False

  Public Property DirectLightCameraIndex As Boolean

    Set(ByVal value As Boolean)
      _DirectLightCameraIndex = value
    End Set
    Get
      Return _DirectLightCameraIndex
    End Get
  End Property

  ''' <summary>
  ''' Draws a light sample seen from a camera vertex, reading the camera sampler's Direct values one
  ''' slot past the vertex index.
  ''' </summary>
  Protected Sub Get_DirectLightSamples(ByRef CameraVertexRS As RenderSession,
                                  Origin As Point3D,
                                  objLightInstance As Instance.BaseInstance,
                                  ByRef ShapeSamples As Shape.RTSamples,
                                  ByRef CameraSampler As MetroSampler6i,
                                  CameraVertexIndex As Integer)

    Dim vertexSampler As MetroSampler6i = CameraVertexRS.Sampler
    Dim directSample As MetroSampler6i.SampleType
    directSample = CameraSampler.value(CameraVertexIndex + 1)

    ' Environment: the Sample_Li direction is remapped like in Get_LightSample and serves as the
    ' normal and, scaled by 2e9, as the point. Its value is scaled by EnvPDFFactor, or by the
    ' fixed constant over the area when LightWTNew is off.
    If TypeOf objLightInstance Is Instance.Environment Then

      Dim brdfd As Single

      Dim normalLight As Point3D

      CType(objLightInstance, Instance.Environment).Sample_Li(directSample.Direct, normalLight, brdfd)

      If LightWTNew Then
        brdfd *= EnvPDFFactor
      Else
        brdfd *= 1.6E+19F
        brdfd /= CType(objLightInstance, Instance.Environment).Area
      End If

      normalLight = New Point3D(normalLight.X, normalLight.Z, -normalLight.Y)
      normalLight = CameraVertexRS.Camera.Get_TransformNormal(normalLight)
      ShapeSamples.Samples(0) = New Shape.SampleType(normalLight * 2000000000.0F, normalLight, brdfd)

    Else
      Dim L, N As Point3D
      Dim SPDF As Single
      Dim localOrigin As Point3D

      localOrigin = objLightInstance.Get_OriginPoint(Origin)

      '*** Metto il campione
      objLightInstance.Shape.Sample(localOrigin, directSample.Direct, L, N, SPDF, objLightInstance, Nothing)

      ' Here Shape.Sample writes the point into N and the normal into L. The sample is kept only
      ' when that normal faces the shading point; otherwise Samples(0) keeps its default.
      Dim lightDir As Point3D = (localOrigin - N).NormalizeFun

      If L.DOT(lightDir) > 0 Then
        N = objLightInstance.Get_TransformPoint(N)
        L = objLightInstance.Get_TransformNormal(L)
        ShapeSamples.Samples(0) = New Shape.SampleType(N, L, SPDF)
      End If

    End If

  End Sub

#End Region

#End Region

#Region ":: FILTRI"

  ''' <summary>
  ''' Reconstruction filter used when DrawSamples splats samples. None puts each sample into a
  ''' single pixel.
  ''' </summary>
  Public Enum Filters
    None = 0
    CatmullRom = 1
    MitchellNetravali = 2
    Lanczos = 3
  End Enum

  Protected m_Filter As Filters
  ''' <summary>
  ''' 10001 filter weights for distances 0..1 in steps of 0.0001, passed to the multichannel's
  ''' AddValue.
  ''' </summary>
  Public m_arFilter() As Single

  <Browsable(False)>
  Public Property Filter As Filters
    Set(value As Filters)

      m_Filter = value

      PrecalcFilter()
    End Set
    Get
      Return m_Filter
    End Get
  End Property

  ''' <summary>
  ''' Recomputed on every Filter assignment.
  ''' </summary>
  Private Sub PrecalcFilter()
    For i As Integer = 0 To 10000
      m_arFilter(i) = ApplyFilters(i / 10000)
    Next
  End Sub

  ''' <summary>
  ''' The 0..1 input is doubled, so each kernel is tabulated over 0..2.
  ''' </summary>
  Private Function ApplyFilters(ByVal X As Single) As Single
    Select Case m_Filter
      Case Filters.None
        Return 1

      Case Filters.CatmullRom
        ' For X ≥ 0 the last two pieces apply: X = 0 gives 1, and at X = 2 no branch matches, so 0
        ' is returned.
        X *= 2
        Dim ret As Single
        If X < -2 Then
          ret = 0
        ElseIf X < -1 Then
          ret = 0.5 * (4 + X * (8 + X * (5 + X)))
        ElseIf X < 0 Then
          ret = 0.5 * (2 + X * X * (-5 - 3 * X))
        ElseIf X < 1 Then
          ret = 0.5 * (2 + X * X * (-5 + 3 * X))
        ElseIf X < 2 Then
          ret = 0.5 * (4 + X * (-8 + X * (5 - X)))
        End If
        Return ret

      ' B = C = 1/3. X = 0 gives (6 - 2/3) / 6 ≈ 0.889, X = 1 gives (1/3) / 6 ≈ 0.056, and X = 2
      ' gives 0.
      Case Filters.MitchellNetravali
        X *= 2

        Const B As Single = 1.0F / 3.0F
        Const C As Single = 1.0F / 3.0F

        If X > 1 Then
          Return ((-B - 6 * C) * X * X * X + (6 * B + 30 * C) * X * X +
            (-12 * B - 48 * C) * X + (8 * B + 24 * C)) * (1 / 6)
        Else
          Return ((12 - 9 * B - 6 * C) * X * X * X + (-18 + 12 * B + 6 * C) * X * X +
            (6 - 2 * B)) * (1 / 6)
        End If

      ' sinc(X) times sinc(X / 3), using the limit 1 at X = 0.
      Case Filters.Lanczos
        X *= 2
        If X = 0 Then Return 1
        Dim b As Single = Math.Sin(X / 3) / (X / 3)
        Return CSng(Math.Sin(X) / X) * b

    End Select
  End Function

#End Region

  ''' <summary>
  ''' Registers the XML schemas for this engine's settings: the v1.3 set loaded through the resource
  ''' manager, and the v1.2 set without one.
  ''' </summary>
  Public Overrides Sub SetSchemas(Schemas As Generic.List(Of XML.SchemaType))
    Dim Schema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo",
                                             "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd",
                                             Resources.Schemas.ResourceManager, 1.3, "")
    Schema.InnerSchemas = New List(Of XML.SchemaType)
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                "Schemas/BELSAZO.Element.xsd",
                                                Resources.Schemas.ResourceManager, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine",
                                               "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd",
                                               Resources.Schemas.ResourceManager, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                               "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                               Resources.Schemas.ResourceManager,
                                               1.0, "bn"))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                               "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                               Resources.Schemas.ResourceManager, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine",
                                               "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd",
                                               Resources.Schemas.ResourceManager, 2.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing",
                                               "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd",
                                               Resources.Schemas.ResourceManager, 1.2, ""))
    Schemas.Add(Schema)

    '-1.2
    Schema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo",
                                 "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd",
                                 Nothing, 1.2, "")
    Schema.InnerSchemas = New List(Of XML.SchemaType)
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                               "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine",
                                               "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                               "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                               Nothing,
                                               1.0, "bn"))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                               "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                               Nothing, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine",
                                               "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd",
                                               Nothing, 1.0, ""))
    Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing",
                                               "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd",
                                               Nothing, 1.1, ""))
    Schemas.Add(Schema)
  End Sub

  Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
    MyBase.WriteAttributes(Attributes)
  End Sub

  Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
    MyBase.ReadAttributes(Attributes)
  End Sub

  <Browsable(False)>
  Public ReadOnly Property SamplePerPixel As Integer Implements iMetropolis.SamplePerPixel
    Get
      Return Status.SamplePerPixel
    End Get
  End Property

  <Browsable(False)>
  Public ReadOnly Property SaveBackUp As Boolean Implements iMetropolis.SaveBackUp
    Get
      Return SaveHDRBackUp
    End Get
  End Property

  <Browsable(False)>
  Public ReadOnly Property NewMetropolis As Boolean Implements iMetropolis.NewMetropolis
    Get
      ' Always reports False.
      Return False
    End Get
  End Property

#Region "DEBUG SERVICE"

#Region "private class utility"

  ''' <summary>
  ''' Point n of a scrambled two-dimensional low-discrepancy sequence: van der Corput in x and a
  ''' Sobol-style sequence in y, each XOR-scrambled.
  ''' </summary>
  Private Shared Sub Sample02(ByVal n As UInteger, ByVal scramble() As UInteger, ByRef sample() As Single)
    sample(0) = VanDerCorput(n, scramble(0))
    sample(1) = Sobol2(n, scramble(1))
  End Sub

  Private Shared Function VanDerCorput(ByVal n As UInteger, ByVal scramble As UInteger) As Single
    ' The five swaps (halves, bytes, nibbles, bit pairs, single bits) reverse the 32 bits of n.
    n = (n << 16) Or (n >> 16)
    n = Convert.ToUInt32(((n And &HFF00FF) << 8) Or ((n And &HFF00FF00) >> 8))
    n = Convert.ToUInt32(((n And &HF0F0F0F) << 4) Or ((n And &HF0F0F0F0) >> 4))
    n = Convert.ToUInt32(((n And &H33333333) << 2) Or ((n And &HCCCCCCCC) >> 2))
    n = Convert.ToUInt32(((n And &H55555555) << 1) Or ((n And &HAAAAAAAA) >> 1))
    n = Convert.ToUInt32(n Xor scramble)
    ' The top 24 bits divided by 2^24, capped at the largest Single below 1.
    Return Math.Min(((n >> 8) And &HFFFFFFUL) / 16777216.0F, 0.99999994F)
  End Function

  ''' <summary>
  ''' Each set bit of n XORs the current direction value v into scramble, and v ^= v &gt;&gt; 1
  ''' produces the next direction value.
  ''' </summary>
  Private Shared Function Sobol2(ByVal n As UInteger, ByVal scramble As UInteger) As Single
    Dim v As UInteger = &H80000000UI
    While n <> 0
      If (n And 1UL) <> 0 Then
        scramble = Convert.ToUInt32(scramble Xor v)
      End If
      n >>= 1
      v = Convert.ToUInt32(v Xor (v >> 1))
    End While
    Return Math.Min(((scramble >> 8) And &HFFFFFFUL) / 16777216.0F, 0.99999994F)
  End Function

  ''' <summary>
  ''' Per-pass data for RenderSamples: a jitter pair d from the pass number with fresh random
  ''' scrambles, and a freshly shuffled pixel order. Each pass therefore starts its large steps from
  ''' a new permutation with one shared offset.
  ''' </summary>
  Public Structure ParametersForScreen
    Public d() As Single
    Public largeStepPixelNum() As Integer

    Public Sub New(ByVal IDScreen As Integer, width As Integer, height As Integer)
      Dim Scramble As UInteger() = New UInteger() {RandUInteger(), RandUInteger()}
      ReDim Me.d(2)

      ' Only d(0) and d(1) are written, and those are all GetMetroSamples reads.
      Sample02(Convert.ToUInt32(IDScreen), Scramble, Me.d)

      ReDim largeStepPixelNum(width * height - 1)

      For i As Integer = 0 To largeStepPixelNum.Length - 1
        largeStepPixelNum(i) = i
      Next

      Shuffle(largeStepPixelNum, largeStepPixelNum.Length, 1)
    End Sub

    ''' <summary>
    ''' Replaces the pixel list with an empty array.
    ''' </summary>
    Public Sub EraseItems()
      ReDim Me.largeStepPixelNum(-1)
    End Sub

  End Structure

  ''' <summary>
  ''' Samples-per-pixel setting with named presets for 10, 100, 1000 and 10000. Any other count is
  ''' Custom.
  ''' </summary>
  Public Structure HaltonPresetsType
    Implements Properties.Presets.iPresets

    Private m_Presets As HaltonPresets
    Private m_NumSamples As Integer
    Public MaxVariance As Single

    ''' <summary>
    ''' Goes through the Presets setter; Custom leaves the count at 0.
    ''' </summary>
    Public Sub New(ByVal v_Presets As HaltonPresets)
      Presets = v_Presets
    End Sub

    ''' <summary>
    ''' The preset argument is replaced by the one matching the count, so (Custom, 100) becomes
    ''' Medium.
    ''' </summary>
    Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
      m_Presets = v_Presets
      m_NumSamples = v_NumSamples
      m_Presets = GetHaltonPresets()
    End Sub

    <Browsable(False), Properties.PresetsEnum()>
    Public Property Presets As HaltonPresets
      Get
        Return m_Presets
      End Get
      Set(ByVal value As HaltonPresets)
        m_Presets = value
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
      Set(ByVal value As Integer)
        ' Clamped to 1..10000. 250 stays Custom, and 1000 becomes High.
        m_NumSamples = Clamp(value, 1, 10000)
        m_Presets = GetHaltonPresets()
      End Set
    End Property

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
    ''' Always prefixed with Custom, whatever the preset.
    ''' </summary>
    Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
      Return "Custom " & m_NumSamples.ToString
    End Function
  End Structure

  ''' <summary>
  ''' One light entry. The environment entry has no material or shape.
  ''' </summary>
  Private Structure DirectLight
    Public objInstance As BaseInstance
    Public objMaterial As Material.Surface
    Public objShape As Shape.BaseShape
    Public LightType As DirectLightType

    Public Sub New(ByVal v_objInstance As BaseInstance,
                   ByVal v_objMaterial As Material.Surface,
                   ByVal v_objShape As Shape.BaseShape,
                   ByVal v_LightType As DirectLightType)
      objInstance = v_objInstance
      objMaterial = v_objMaterial
      objShape = v_objShape
      LightType = v_LightType
    End Sub
  End Structure

  ''' <summary>
  ''' One path vertex: hit session, chosen sample, throughput Alpha, incoming and outgoing rays, and
  ''' the DirectVertices added by Lpath or Lbidir.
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
    ''' Carries only the session and the two rays; every other field starts at its default.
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
    ''' Computes the colour when VertexColor is zero and keeps it there, so a nonzero value is
    ''' reused. Refraction has no case, so it returns VertexColor as it stands.
    ''' </summary>
    Public Function getVertexColor() As ColorF
      If Not VertexColor <> ColorF.Zero Then
        Select Case RType
          Case Ray.RayType.Diffuse
            Dim diffuseColor As ColorF = objRenderSession.Instance.Material.ColorMap.Get_Value(objRenderSession)
            VertexColor = diffuseColor
          Case Ray.RayType.Reflect
            Dim specularColor As ColorF = CType(objRenderSession.Instance.Material, Material.Surface).SpecularColorMap.Get_Value(objRenderSession)
            ' The reflect colour includes the sample weight.
            VertexColor = specularColor * Sample.PDF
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

  Private Enum DirectLightType
    Shape = 0
    Environment = 1
  End Enum

  Public Enum HaltonPresets
    Custom = -1
    Low = 0
    Medium = 1
    High = 2
    SuperHigh = 3
  End Enum

  ''' <summary>
  ''' A chosen light: index ID, ray from the sampled point, inverse choice probability, sample PDF,
  ''' colour, instance, radius, and whether it is the environment.
  ''' </summary>
  Public Structure LightRay
    Public ID As Integer
    Public Ray As Ray
    Public PDFChoose As Single
    Public PDF As Single
    Public Color As ColorF
    Public Instance As BaseInstance
    Public Radius As Single
    Public EnvMapType As Boolean
  End Structure

  ''' <summary>
  ''' Any change to the cached environment marks it stale for the next GetDirectLights.
  ''' </summary>
  Private Sub myEnvMap_onChanged() Handles myEnvMap.onChanged
    m_EnvMapPrecalc = False
  End Sub

#End Region

#End Region

#Region "TWO STAGE SUPPORT"
  ''' <summary>
  ''' Enables the coarse luminance map that the bootstrap and the chain divide radiance by.
  ''' </summary>
  Public Property TwoStage As Boolean = False
  Public Property TwoStageDebug As Boolean = False
  Private Class MetroTwoStage
  End Class

  ''' <summary>
  ''' Passes per coarse pixel, grid reduction factor, Gaussian radius (a 5 x 5 window) and standard
  ''' deviation.
  ''' </summary>
  Private MetroTwoStageNCount As Integer = 128
  Private MetroTwoStageResize As Integer = 16
  Private MetroTwoStageGaussianRadius As Integer = 2
  Private MetroTwoStageGaussianDev As Single = 0.5
  Private m_imgTwoStage() As Single
  Private TwoStageScreenSize As Point2D

  ''' <summary>
  ''' Bilinear lookup in a row-major grid at fractional position pUV, clamped to the grid. CInt
  ''' rounds to nearest, so the offset can be negative and its sign picks the neighbour: Ux = 2.7
  ''' gives base 3 and neighbour 2, with weights 0.7 and 0.3.
  ''' </summary>
  Private Function ImgBifilterPixel(ByRef arImg() As Single,
                                  picSize As Point2D,
                                  ByRef pUV As PointF2D) As Single

    Dim Ux As Single = pUV.X
    Dim Uy As Single = pUV.Y

    Ux = Clamp(Ux, 0.0F, CSng(picSize.X - 1))
    Dim Fu As Single = Clamp(Uy, 0.0F, CSng(picSize.Y - 1))

    Dim top_left As Single
    Dim top_right As Single
    Dim bot_left As Single
    Dim bot_right As Single

    Dim xled As Integer = CInt(Ux)
    Dim xsx As Integer = xled
    Dim xdx As Integer
    Dim hx As Single

    Dim yled As Integer = CInt(Fu)
    Dim ydwn As Integer = yled
    Dim ystp As Integer
    Dim hy As Single

    hx = Ux - xled

    xdx = xled + Math.Sign(hx)
    hx = Math.Abs(hx)
    Dim hx1 = 1 - hx

    hy = Fu - yled
    ystp = yled + Math.Sign(hy)
    hy = Math.Abs(hy)
    Dim hy1 = 1 - hy

    ' When an axis has no fraction, only the other axis is blended. With no fraction on either
    ' axis, the base pixel alone is returned.
    If hx = 0 Or hy = 0 Then
      If hx = 0 And hy <> 0 Then

        top_right = 0
        top_left = hy
        bot_right = 0
        bot_left = hy1
      ElseIf hx <> 0 And hy = 0 Then

        top_right = 0
        top_left = 0
        bot_right = hx
        bot_left = hx1
      Else

        top_right = 0
        top_left = 0
        bot_right = 0
        bot_left = 1
      End If

    Else
      top_right = hx * hy
      top_left = hx1 * hy
      bot_right = hx * hy1
      bot_left = hx1 * hy1
    End If

    Return bot_left * ImgGetValue(arImg, picSize, xsx, ydwn) +
          bot_right * ImgGetValue(arImg, picSize, xdx, ydwn) +
            top_left * ImgGetValue(arImg, picSize, xsx, ystp) +
           top_right * ImgGetValue(arImg, picSize, xdx, ystp)
  End Function

  ''' <summary>
  ''' Row-major index X + Y * width.
  ''' </summary>
  Private Function ImgGetValue(ByRef arImg() As Single,
                               picSize As Point2D,
                               X As Integer, Y As Integer) As Single
    Dim idMat As Integer
    idMat = X + Y * picSize.X
    Return arImg(idMat)

  End Function

  ''' <summary>
  ''' Gaussian-weighted sum over a 5 x 5 window. A tap outside the grid is mirrored to the other
  ''' side of the centre and skipped if it is still outside. The centre weight is 1 / (2π * 0.25) ≈
  ''' 0.637, and each direct neighbour gets ≈ 0.637 * e^-2 ≈ 0.086.
  ''' </summary>
  Private Function imgGaussPixel(ByRef arOrigImg() As Single,
  picOriginSize As Point2D,
  ByRef pDestUV As Point2D) As Single

    Dim pX As Single = pDestUV.X
    Dim pY As Single = pDestUV.Y

    Dim pOrigX As Integer = CInt(Math.Floor(pX))
    Dim pOrigY As Integer = CInt(Math.Floor(pY))

    pOrigX = Clamp(pOrigX, 0, picOriginSize.X - 1)
    pOrigY = Clamp(pOrigY, 0, picOriginSize.Y - 1)

    Dim NewColor As Single = 0

    For yl As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
      For xl As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
        Dim xc = pOrigX + xl
        Dim yc = pOrigY + yl
        If xc < 0 Or xc >= picOriginSize.X Then
          xc = pOrigX - xl
        End If

        If yc < 0 Or yc >= picOriginSize.Y Then
          yc = pOrigY - yl
        End If

        If Not (xc < 0 Or xc >= picOriginSize.X Or yc < 0 Or yc >= picOriginSize.Y) Then
          Dim wG As Single = 1 / (2 * Math.PI * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev) *
            Math.Exp(-(xl * xl + yl * yl) / (2 * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev))
          Dim val0 As Single = arOrigImg(xc + yc * picOriginSize.X)

          NewColor += wG * val0

        End If
      Next
    Next

    Return NewColor
  End Function
#End Region

End Class
End Namespace
