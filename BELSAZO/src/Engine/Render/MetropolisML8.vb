' Renders a picture by Metropolis sampling on top of the MonteCarlo engine: a chain of camera and
' light sample vectors is mutated, each proposal is traced by pathl, and it is accepted with
' probability min(1, new luminance / current luminance). Precalc gathers lights, optionally runs a
' direct-light pass and a low-resolution two-stage importance image, and estimates ToneFactor from
' a bootstrap. getNextSamples hands out batch sizes, RenderSamples runs the chain through
' GetMetroSamples, and DrawSamples splats the weighted results and rescales the buffer. Precalc
' must run first, since it sets the counters, screen size and per-screen dictionary these calls
' read.
Imports System.ComponentModel
Imports BELSAZO.Color
Imports BELSAZO.Drawing

Namespace Engine.Render
    ''' <historyc>
    '''     Multialgorithm 
    ''' </historyc>
    <Browsable(False)>
    Public Class MetropolisML8
        Inherits MonteCarlo
        Implements iMetropolis



#Region " iMetropolis "

        ''' <summary>
        '''     Registro lo status per la lettura dei backup
        ''' </summary>
        <Browsable(False)>
        Public Property Status As BELSAZO.Engine.AA.Sampling.RTStatus

        ''' <summary>
        ''' Backing value for SaveHDRBackUp, true by default; the iMetropolis SaveBackUp property
        ''' returns it.
        ''' </summary>
        Private _SaveHDRBackUp As Boolean = True

        <Browsable(False)>
        Public Property SaveHDRBackUp As Boolean
            Get
                Return _SaveHDRBackUp
            End Get
            Set(Value As Boolean)
                _SaveHDRBackUp = Value
            End Set
        End Property

        ''' <summary>
        ''' Set to True while Precalc runs its bootstrap traces (the two-stage image and the tone
        ''' estimate) and reset to False after each one.
        ''' </summary>
        Private m_BootStrap As Boolean = False

        Public Sub New()
            MyBase.New()

            ' Initialize runs on construction, so a new engine already has its depth, preset,
            ' filter table, status and Metropolis defaults before Precalc is called.
            Me.Initialize()
        End Sub

        ''' <summary>
        '''     <para>
        '''         Inizializza le variabili
        '''     </para>
        ''' </summary>
        ''' <remarks>
        '''     Non modificare le variabili tranne per effettive nuove variabili!
        ''' </remarks>
        Private Sub Initialize()
            ' Sets every default this class relies on, and Clear calls it again. The order
            ' matters: MaxDepth derives the sampler lengths, and the filter table must be
            ' allocated before Filter is assigned.
            Try

                ' Selects the base engine's Custom sampling mode; this class overrides
                ' CustomRandom to return RandUnit().
                MyBase.m_Sampling = MonteCarlo.Sampling.Custom

                ' Going through the MaxDepth setter also sets m_MaxSamples and m_MaxDepth2; with
                ' 10, m_MaxDepth2 becomes 12, the length every MetroSampler6i in this class is
                ' built with.
                MaxDepth = 10

                ' The Medium preset sets NumSamples to 100 through the Presets setter, and Precalc
                ' multiplies that by the pixel count to get the total sample budget.
                m_Quality = New HaltonPresetsType(HaltonPresets.Medium)

                ' PrecalcFilter writes indexes 0 to 10000, so this array (upper bound 10000, 10001
                ' entries) has to exist before the Filter assignment on the next line triggers it.
                ReDim m_arFilter(10000)
                Filter = Filters.MitchellNetravali
                Status = New BELSAZO.Engine.AA.Sampling.RTStatus()

                ' A quarter of the pixel count is traced for the tone estimate in Precalc; for 800
                ' by 600 that is 120000 paths.
                ToneMapPercSamples = 0.25
                ' Probability that GetMetroSamples takes a large step. RenderSamples divides by it
                ' to size its result array, so it must stay above zero.
                LargeProb = 0.3

                Reset()

            Catch ex As System.Exception
                ' Any failure is rewrapped in the project's Exception.Exception type before it
                ' propagates.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        '''     Pulisce tutte le variabili e resetta lo stato iniziale
        ''' </summary>
        Public Overrides Sub Clear()
            ' Clears the base engine first and then reruns Initialize, so this class's defaults
            ' are applied after the base state has been reset.
            Try

                MyBase.Clear()

                Call Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        <Browsable(False)>
        Public ReadOnly Property MSRayErrors As Integer
            Get
                ' Reports the global g_MSRayErrors counter rather than a per-instance value.
                Return g_MSRayErrors
            End Get
        End Property

#End Region


#Region " Irender Implements "


        ''' <summary>
        ''' Passes straight through to the base AAEngine; Precalc gives its separate direct-light
        ''' tracer its own Halton engine instead of changing this one.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property AAEngine As BELSAZO.Engine.AA.BaseAAEngine
            Get
                Return MyBase.AAEngine
            End Get
            Set(value As BELSAZO.Engine.AA.BaseAAEngine)
                MyBase.AAEngine = value
            End Set
        End Property


#End Region

#Region "Channels"

        ''' <summary>
        ''' The channel properties hand back the inherited channel settings unchanged; Precalc
        ''' configures the channels of its separate direct-light tracer, not these.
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

        ''' <summary>
        ''' When True, GetRTColor multiplies the light gathered so far by the diffuse BRDF of the
        ''' following diffuse vertex, evaluated with that vertex's outgoing direction as both view
        ''' and light direction.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property Mutual As Boolean = False

        <Browsable(False)>
        Public Overrides Property PDFTryDirect As Integer = 100

        <Browsable(False)>
        Public Overrides Property NoCausticByDiffusion As Boolean
            Get
                Return m_NoCausticByDiffusion
            End Get
            Set
                m_NoCausticByDiffusion = value
            End Set
        End Property

        <Browsable(False)>
        Public Overrides Property AdjustSampleByIntensity As Boolean
            Get
                Return m_AdjustSampleByIntensity
            End Get
            Set
                m_AdjustSampleByIntensity = value
            End Set
        End Property


#End Region

#Region " DepthOfField "

        ''' <summary>
        ''' Forwards to m_DepthOfField.Enable. GenerateCameraSubpath reads it to build the camera
        ''' ray from the sampler's lens values, and Precalc passes it on to the direct-light tracer.
        ''' </summary>
        Public Property DepthOfField As Boolean
            Get
                Return m_DepthOfField.Enable
            End Get
            Set(value As Boolean)
                m_DepthOfField.Enable = value
            End Set
        End Property

        ''' <summary>
        ''' Russian roulette starts once a session's depth exceeds MaxDepth times this value; with
        ''' MaxDepth 10, GetBRDFsCoefficients starts culling after depth 5.
        ''' </summary>
        Private Property DepthRRThreshold As Single = 0.5

#End Region

        ''' <summary>
        ''' Makes pathl use Lbidir instead of Lpath, and is the only case in which
        ''' GenerateLightSubpath traces light-path vertices.
        ''' </summary>
        Public Property Bidirectional As Boolean = True

        Private m_MaxDepth As Integer

        Public Overridable Property MaxDepth As Integer
            Get
                Return m_MaxDepth
            End Get
            Set(value As Integer)
                ' Depth is clamped to 0..100 and the two sampler sizes derive from it. CInt rounds
                ' half to even, so MaxDepth 10 gives 10 * 1.25 = 12.5, rounded to 12: m_MaxDepth2
                ' = 12 and m_MaxSamples = 72.
                m_MaxDepth = modCommons.Clamp(value, 0, 100)
                'max sample per vertex in bidirectional
                m_MaxSamples = CInt(m_MaxDepth * 1.25) * 6
                'max samples for unidirectional path
                m_MaxDepth2 = CInt(m_MaxDepth * 1.25)

            End Set
        End Property

        'max sample per vertex in bidirectional
        Private m_MaxSamples As Integer

        'max samples for unidirectional path
        Private m_MaxDepth2 As Integer

        ''' <summary>
        ''' Clip area with Right and Down lowered by one in Precalc; every MetroSampler6i created in
        ''' this class receives it.
        ''' </summary>
        Protected m_RTClipArea As ClipArea

        ''' <summary>
        ''' Prepares a render in a fixed order: lights and their selection CDF, an optional
        ''' direct-light pass, an optional two-stage importance image, a bootstrap tone estimate,
        ''' and finally the counters and per-screen dictionary that getNextSamples, RenderSamples
        ''' and DrawSamples read. If the direct-light pass throws, rendering is stopped and the
        ''' method returns early.
        ''' </summary>
        Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
            MyBase.Precalc(v_RTParameters)

            ' pathl starts and stops g_Time_Shader, so these timers have to exist before any
            ' tracing below.
            g_Time_CheckPolyIntersect = New Stopwatch()
            g_Time_Traversal = New Stopwatch()
            g_Time_Shader = New Stopwatch()


            ' Counts paths rejected by PathWrong or flagged by GetMetroSamples; restarted for each
            ' render.
            g_MSPathWrong = 0
            Dim IsLine As Boolean = False
            Dim viewport = v_RTParameters.ViewPort
            Dim cliparea = v_RTParameters.ViewPort.ClipArea
            ' Right and Down are lowered by one so they act as inclusive last indexes in the For
            ' ... To loops below and in m_RTClipArea.
            cliparea.Right -= 1
            cliparea.Down -= 1
            ' Multiplied as ULong so the product cannot overflow an Integer on large screens; only
            ' the tone-sample count uses it.
            Dim numPixel = CULng(viewport.ScreenSize.X) * CULng(viewport.ScreenSize.Y)

            ' The CDF is built from m_DirectLights, so it must follow GetDirectLights;
            ' GenerateLightSubpath and GetDirectLightSample both index m_DirectLights by the
            ' chosen light.
            m_DirectLights = GetDirectLights(v_RTParameters)
            m_lightDistribution = ComputeLightSamplingCDF()

            'Disegno la ImageBuffr pulita e i HDR
            If DirectLightChannel Then
                ' With DirectLightChannel set, a separate MonteCarlo tracer renders the image
                ' first: diffusion depth 0, the other channels limited to MaxDepth bounces with 3
                ' samples and bounce quality 0.1, sampled by a Halton engine with
                ' DirectLightNumSamples per pixel. Its channel buffers then become the
                ' direct-light channels, and GeneratePath, Lpath and Lbidir apply their
                ' DirectLightChannel rules later.
                Dim ProphetTracer = New MonteCarlo

                'MaxDepth DirectLights
                ProphetTracer.Diffusion.MaxDepth = 0
                ProphetTracer.Reflection.MaxDepth = MaxDepth
                CType(ProphetTracer.Reflection, ChannelAttributes_MC).BounceQuality = 0.1
                CType(ProphetTracer.Reflection, ChannelAttributes_MC).MaxSamples = 3
                ProphetTracer.ReflectionInternal.MaxDepth = MaxDepth
                CType(ProphetTracer.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1
                CType(ProphetTracer.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3
                ProphetTracer.Refraction.MaxDepth = MaxDepth
                CType(ProphetTracer.Refraction, ChannelAttributes_MC).BounceQuality = 0.1
                CType(ProphetTracer.Refraction, ChannelAttributes_MC).MaxSamples = 3
                ProphetTracer.TransmissionShadow = False
                ProphetTracer.Shadows.MaxDepth = MaxDepth
                CType(ProphetTracer.Shadows, ChannelAttributes_MC).BounceQuality = 0.1
                CType(ProphetTracer.Shadows, ChannelAttributes_MC).MaxSamples = 3
                If DepthOfField Then
                    ProphetTracer.DepthOfField.MaxDepth = MaxDepth
                    ProphetTracer.DepthOfField.Samples = 3
                    ProphetTracer.DepthOfField.Enable = True
                End If

                ProphetTracer.EnvironmentHowLight = Me.EnvironmentHowLight

                ProphetTracer.EnvMap = EnvMap

                'Messo in comune con la Direct light
                ProphetTracer.CanRenderLightScanline = False

                Dim SamplingPath = New BELSAZO.Engine.AA.Sampling
                ' A Custom preset with an explicit count, so HaltonPresetsType derives the preset
                ' from DirectLightNumSamples: 32 stays Custom, 100 would report Medium.
                SamplingPath.Quality = New BELSAZO.Engine.AA.Sampling.HaltonPresetsType(BELSAZO.Engine.AA.Sampling.HaltonPresets.Custom, DirectLightNumSamples)
                SamplingPath.Type = BELSAZO.Engine.AA.Sampling.SamplingType.Halton

                ProphetTracer.AAEngine = SamplingPath

                Dim StratoRT_Parameters As New Scene.RT_Parameters(v_RTParameters, ProphetTracer)

                ' A failure in the preliminary pass is logged rather than thrown; IsLine and
                ' Rendering = False make the method leave once the tracer has been disposed.
                Try
                    v_RTParameters.Scene.RunRendering(StratoRT_Parameters, IsLine)
                Catch ex As System.Exception
                    Exception.Exception.ErrorLog(ex)
                    IsLine = True
                    v_RTParameters.Rendering = False
                End Try

                ProphetTracer.EnvMap = Nothing

                ProphetTracer.Dispose()
                ProphetTracer = Nothing

                If IsLine Then Exit Sub

                ' The five channel buffers are captured into new HDR objects before ResetBuffer
                ' runs, and are handed to SetDirectLightChannels once the buffer has been reset.
                Dim HOpacity = New Drawing.HDR(v_RTParameters.Channels.OpacityChannelHDR)
                Dim HDiffuse = New Drawing.HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                Dim HSpecular = New Drawing.HDR(v_RTParameters.Channels.SpecularChannelHDR)
                Dim HEmission = New Drawing.HDR(v_RTParameters.Channels.EmissionChannelHDR)
                Dim HTransmission = New Drawing.HDR(v_RTParameters.Channels.TransmissionChannelHDR)

                v_RTParameters.Channels.ResetBuffer(New System.Drawing.Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)

                v_RTParameters.Channels.SetDirectLightChannels(HOpacity, HDiffuse, HSpecular, HEmission, HTransmission)

                ' Refreshes every pixel of the inclusive clip area with factor 1.0 and sample
                ' count 1, before the buffer is copied to the bitmap and DoEvents lets the UI
                ' process its messages.
                For j As Integer = cliparea.Top To cliparea.Down
                    For i As Integer = cliparea.Left To cliparea.Right
                        viewport.Multichannel.RefreshValue(i, j, 1.0, 1, False)
                    Next

                Next

                viewport.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)

                viewport.Get_ImageBuffer()

                System.Windows.Forms.Application.DoEvents()
            End If

            ' Stores width and height, which RenderSamples passes to each ParametersForScreen, and
            ' builds a shuffled pixel list; it runs again before the final render at the end of
            ' Precalc.
            ResetMetropolis(viewport.ScreenSize.X, viewport.ScreenSize.Y)

            m_RTClipArea = cliparea

            ' Two-stage mode: paths are traced at 1/16 resolution, averaged over 128 passes,
            ' blurred and upsampled into m_imgTwoStage, a per-pixel luminance image. Later
            ' radiance is divided by its value, and pixels where it is zero contribute nothing.
            If TwoStage = True Then
                Dim myScreenSize = v_RTParameters.ViewPort.ScreenSize

                ' For 800 by 600, 800/16 = 50 and 600/16 = 37.5, which CInt rounds to 38, giving a
                ' 50 by 38 image.
                Me.TwoStageScreenSize = New Point2D(CInt(myScreenSize.X / MetroTwoStageResize), CInt(myScreenSize.Y / MetroTwoStageResize))

                ' The camera is reprojected onto the small size so pathl's screen coordinates are
                ' small-image pixels; the full size is restored after the upsampling.
                viewport.Camera.RefreshProjectionMatrix(Me.TwoStageScreenSize)

                Dim image = New Single(Me.TwoStageScreenSize.X * Me.TwoStageScreenSize.Y - 1 + 1) {}
                m_BootStrap = True

                Dim myTempLargeProb = LargeProb
                ' Each of the 128 passes adds 1/128 of a luminance, so the image holds the mean
                ' over passes.
                Dim myWeight As Single = 1 / MetroTwoStageNCount

                For N As Integer = 1 To MetroTwoStageNCount
                    For i As Integer = 0 To Me.TwoStageScreenSize.X - 1
                        For j As Integer = 0 To Me.TwoStageScreenSize.Y - 1
                            ResetPixel()

                            ' A fresh sampler gets its screen value fixed to the corner of small
                            ' pixel (i, j), which is read back from value(0) so pathl traces
                            ' exactly that position.
                            Dim CScreen = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                            Dim CXValue As Single = i
                            Dim CYValue As Single = j
                            CScreen.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, CXValue, CYValue))

                            Dim Values = CScreen.value(0)
                            Dim XValue = Values.Screen.X
                            Dim YValue = Values.Screen.Y

                            Dim screenPoint = New PointF2D(XValue, YValue)

                            Dim LScreen = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                            Dim Radiance = pathl(v_RTParameters, screenPoint.pX, screenPoint.pY, CScreen, LScreen)

                            ' Null radiance, which pathl returns when the camera path has no
                            ' vertex, adds nothing.
                            If Not Radiance.isNull Then image(i + j * Me.TwoStageScreenSize.X) += Radiance.ToColorF.Luminance * myWeight

                        Next
                    Next
                Next
                ' Blurred into a separate array, since imgGaussPixel reads neighbours from the
                ' unmodified image.
                Dim filteredimage = New Single(Me.TwoStageScreenSize.X * Me.TwoStageScreenSize.Y - 1 + 1) {}
                For i As Integer = 0 To Me.TwoStageScreenSize.X - 1
                    For j As Integer = 0 To Me.TwoStageScreenSize.Y - 1
                        filteredimage(i + j * Me.TwoStageScreenSize.X) = imgGaussPixel(image, Me.TwoStageScreenSize, New Point2D(i, j))
                    Next
                Next
                image = filteredimage

                ' Upsamples to full resolution: full pixel (i, j) reads the blurred image at
                ' (i/16, j/16) with bilinear weights, so pixel (40, 8) samples (2.5, 0.5).
                ReDim m_imgTwoStage(myScreenSize.X * myScreenSize.Y - 1 + 1)
                For i As Integer = 0 To myScreenSize.X - 1
                    For j As Integer = 0 To myScreenSize.Y - 1
                        Dim iFirstStageX = CSng(i)
                        Dim iFirstStageY = CSng(j)

                        iFirstStageX /= MetroTwoStageResize
                        iFirstStageY /= MetroTwoStageResize

                        m_imgTwoStage(i + j * myScreenSize.X) = ImgBifilterPixel(image, Me.TwoStageScreenSize, New PointF2D(iFirstStageX, iFirstStageY))
                    Next
                Next

                ' Debug output: writes the importance image as TestTwoStage.hdr in a test folder
                ' beside the executing assembly, creating the folder when it is missing.
                If TwoStageDebug = True Then
                    Dim strPath = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).AbsolutePath
                    strPath = IO.Path.GetDirectoryName(strPath)

                    strPath += "\test\"
                    If Not IO.Directory.Exists(strPath) Then
                        IO.Directory.CreateDirectory(strPath)
                    End If

                    Dim Debug = New Drawing.HDR()
                    Debug.ResetBuffer(New System.Drawing.Size(myScreenSize.X, myScreenSize.Y), ColorF.Zero)

                    For j As Integer = 0 To myScreenSize.Y - 1
                        For i As Integer = 0 To myScreenSize.X - 1
                            Dim myValue As Single = m_imgTwoStage(i + j * myScreenSize.X)
                            Debug.SetValue(i, j, New Color.ColorF(myValue))
                        Next
                    Next
                    Debug.SavePicture(strPath + "TestTwoStage.hdr")
                    Debug.Dispose()

                End If

                ' Restores the full-size projection before any full-resolution tracing.
                viewport.Camera.RefreshProjectionMatrix(myScreenSize)


                m_BootStrap = False
                LargeProb = myTempLargeProb
            End If

            ' Tone bootstrap: traces toneSamples paths at Halton points (bases 2 and 3) across the
            ' screen and averages the luminance of the results that are not Null.
            m_BootStrap = True

            Dim myTempLargeProb2 = LargeProb
            ToneFactor = 1.0

            ' 0.25 of 480000 pixels gives 120000 paths.
            Dim toneSamples = CInt(ToneMapPercSamples * numPixel)
            Dim avgLum As Single = 0,
                numResults = 0

            For i As Integer = 1 To toneSamples
                ResetPixel()

                Dim CScreen = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                Dim newPositionX As Single = Halton(i, 2, 0) * v_RTParameters.ViewPort.ScreenSize.X
                Dim newPositionY As Single = Halton(i, 3, 0) * v_RTParameters.ViewPort.ScreenSize.Y
                CScreen.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, newPositionX, newPositionY))

                Dim Values = CScreen.value(0)
                Dim XValue = Values.Screen.X
                Dim YValue = Values.Screen.Y

                Dim screenPoint = New PointF2D(XValue, YValue)
                Dim LScreen = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                Dim Radiance = pathl(v_RTParameters, screenPoint.pX, screenPoint.pY, CScreen, LScreen)
                ' In two-stage mode the radiance is divided by the importance at the clamped
                ' pixel; zero importance turns the path into Null so it is left out of the
                ' average.
                If TwoStage = True Then
                    Dim scale As Single = 0
                    Dim X = Clamp(CInt(XValue), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                    Dim Y = Clamp(CInt(YValue), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                    scale = m_imgTwoStage(X + Y * v_RTParameters.ViewPort.ScreenSize.X)

                    If scale > 0.0 Then
                        Radiance.Multiply(1 / scale)
                    Else
                        Radiance = Color.RTColor.Null
                    End If

                End If

                If Not Radiance.isNull Then
                    avgLum += Radiance.ToColorF.Luminance
                    numResults += 1
                End If
            Next

            ' ToneFactor = mean luminance / NumSamples * 2; a mean of 0.5 with 100 samples per
            ' pixel gives 0.01. With no result counted it stays 1.0.
            If numResults > 0 Then ToneFactor = avgLum / numResults / m_Quality.NumSamples * 2.0F
            m_BootStrap = False
            LargeProb = myTempLargeProb2

            ' A new shuffled pixel list replaces the one used during the bootstrap.
            ResetMetropolis(viewport.ScreenSize.X, viewport.ScreenSize.Y)

            ResetPixel()

            Status.Reset()

            m_SampleIndex = 0
            ' Budget counters: with 480000 pixels and 100 samples per pixel, m_NumSamples is
            ' 48000000 as Long, and m_NumTasksForScreen is ceil(480000 / 5000) = 96 tasks per pass
            ' over the screen.
            m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
            m_NumSamples = CLng(m_Quality.NumSamples) * CLng(m_DrawingNumPixel)
            m_SamplesDone = 0
            m_SamplesDone2 = 0
            m_TotalWeight = 0
            m_NumTasksForScreen = CInt(Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh))

            ' Emptied so RenderSamples builds new per-screen offsets and permutations for this
            ' render.
            m_ParametersForScreen = New Dictionary(Of Integer, ParametersForScreen)
        End Sub

        ''' <summary>
        ''' Parameters shared by all tasks of one pass over the screen: d holds two offsets in [0,
        ''' 1) from a scrambled (0,2) pair for the screen id, added to large-step positions, and
        ''' largeStepPixelNum is a shuffled list of every pixel index that large steps walk through.
        ''' </summary>
        Public Structure ParametersForScreen
            Dim d As Single()
            Dim largeStepPixelNum As Integer()

            Public Sub New(ByVal IDScreen As Integer, ByVal width As Integer, ByVal height As Integer)
                ' Two random scrambles make each screen's offset pair vary between constructions
                ' even for the same IDScreen.
                Dim data(1) As UInteger
                data(0) = RandUInteger()
                data(1) = RandUInteger()

                ' Upper bound 2 gives three entries; Sample02 fills indexes 0 and 1.
                ReDim d(2)
                Sample02(IDScreen, data, d)

                ' Holds 0 .. width*height-1 before shuffling; width and height are the values
                ' ResetMetropolis stored.
                ReDim largeStepPixelNum(width * height - 1)
                For k As Integer = 0 To largeStepPixelNum.Length - 1
                    largeStepPixelNum(k) = k
                Next
                Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length, 1)

            End Sub

            ''' <summary>
            ''' Replaces the pixel list with an empty array.
            ''' </summary>
            Public Sub EraseItems()
                ReDim largeStepPixelNum(-1)
            End Sub

        End Structure

        ''' <summary>
        ''' Keyed by screen id; RenderSamples locks it, adds a screen on first use and removes the
        ''' entry of the previous id at that moment.
        ''' </summary>
        Private m_ParametersForScreen As Dictionary(Of Integer, ParametersForScreen)

        ''' <summary>
        ''' Reports the number of placeholder samples rendered, as counted by DrawSamples, not the
        ''' number handed out by getNextSamples.
        ''' </summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property SampleIndex As ULong
            Get
                Return (m_SamplesDone)
            End Get
        End Property

        <Browsable(False)>
        Public Overrides ReadOnly Property SampleNumber As ULong
            Get
                Return (m_NumSamples)
            End Get
        End Property

        ''' <summary>
        ''' Batch size per task; a pass over all pixels is split into m_NumTasksForScreen batches of
        ''' this size, the last one taking the remainder.
        ''' </summary>
        Private m_NumSampleRefresh As Integer = 5000

        <Browsable(False)>
        Public Property NumSampleRefresh As Integer
            Get
                Return m_NumSampleRefresh
            End Get
            Set(value As Integer)
                m_NumSampleRefresh = value
            End Set
        End Property

        Private m_SampleIndex As Long
        Private m_DrawingNumPixel As Integer

        Private m_NumSamples As Long
        Private m_SamplesDone As Long

        Private m_NumTasksForScreen As Integer = 0

        ''' <summary>
        ''' Hands out a batch of placeholder samples at (0, 0); only their count matters, since
        ''' RenderSamples picks positions from the chain. Task indexes start at 1 and form screens
        ''' of m_NumTasksForScreen tasks each.
        ''' </summary>
        Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As BELSAZO.Engine.AA.Sample()
            Dim samples(-1) As BELSAZO.Engine.AA.Sample

            Dim numSamples = m_NumSampleRefresh

            ' The task whose index is a multiple of m_NumTasksForScreen is the last of its screen
            ' and takes the remainder: 480800 pixels with 97 tasks gives 480800 - 5000 * 96 = 800.
            If (TaskIndex Mod m_NumTasksForScreen) = 0 Then
                numSamples = m_DrawingNumPixel - m_NumSampleRefresh * (m_NumTasksForScreen - 1)
            End If

            ' The final batch is cut to what is left of m_NumSamples; nothing left gives an empty
            ' array.
            If (m_SampleIndex + numSamples) >= m_NumSamples Then
                numSamples = CInt(m_NumSamples - m_SampleIndex)
                If numSamples < 0 Then numSamples = 0
            End If

            ReDim samples(numSamples - 1)

            For i As Integer = 1 To numSamples
                samples(i - 1) = New BELSAZO.Engine.AA.Sample(New PointF2D(0, 0))
            Next

            ' Advanced with Interlocked so concurrent callers each have their batch counted.
            Threading.Interlocked.Add(m_SampleIndex, numSamples)

            Return samples
        End Function

        Private m_SamplesDone2 As Long = 0
        Private m_TotalWeight As Long = 0

        ''' <summary>
        ''' Splats each output sample into the multichannel buffer, unfiltered at its floor pixel
        ''' when Filter is None and through the m_arFilter table otherwise, then adds up the input
        ''' count, the output count and the summed Weight2.
        ''' </summary>
        Public Overrides Sub DrawSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn As BELSAZO.Engine.AA.Sample(), ByRef arSamplesOut As BELSAZO.Engine.AA.Sample())
            Dim multichannel = v_RTParameters.ViewPort.Multichannel
            Dim totalWeight As Single = 0
            For Each Sample In arSamplesOut

                If Filter = Filters.None Then
                    multichannel.AddValue(CInt(Math.Floor(Sample.Position.X)), CInt(Math.Floor(Sample.Position.Y)), Sample.OriginalColor, Sample.Weight, Sample.Weight2)
                Else
                    multichannel.AddValue(Sample.Position.X, Sample.Position.Y, Sample.OriginalColor, m_arFilter, Sample.Weight, Sample.Weight2)
                End If

                totalWeight += Sample.Weight2
            Next

            Threading.Interlocked.Add(m_SamplesDone, arSamplesIn.Count)
            Threading.Interlocked.Add(m_SamplesDone2, arSamplesOut.Count)
            ' Interlocked.Add has no Single overload, so the weight is kept as a Long in
            ' millionths: 2.5 is stored as 2500000.
            Threading.Interlocked.Add(m_TotalWeight, CLng(totalWeight * 1000000))

            ' Normalises the whole buffer each time completed samples pass another multiple of the
            ' pixel count, or when the budget is spent: with 480000 pixels and Status at 1, it
            ' fires once m_SamplesDone reaches 960000.
            If Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= Me.Status.SamplePerPixel + 1 Or m_SamplesDone >= m_NumSamples Then
                Dim iNumSamples = m_Quality.NumSamples
                ' factor = ToneFactor * planned samples / total weight; ToneFactor 0.01, 48000000
                ' planned and a weight of 2400000 give 0.2.
                Dim factor As Single = CSng(ToneFactor * (m_NumSamples / (m_TotalWeight / 1000000.0)))

                ' With no weight yet the factor would come from a division by zero, so the refresh
                ' is skipped, while the status still advances.
                If (m_TotalWeight > 0) Then
                    multichannel.RefreshAllValues(factor, iNumSamples, True)
                End If
                Status.IncSamplePerPixel()
            End If
        End Sub

        ''' <summary>
        ''' Runs one Metropolis chain per task. Each placeholder sample is a slot in the screen's
        ''' pixel list, and the chain keeps proposing until GetMetroSamples reports a large step,
        ''' emitting up to two weighted samples per proposal. The chain state (samplers, position,
        ''' radiance, luminance, importance) carries over from slot to slot within the task.
        ''' </summary>
        Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As BELSAZO.Engine.AA.Sample, ByRef Results() As BELSAZO.Engine.AA.Sample)
            ' Sized for the expected number of proposals, about 1/LargeProb per slot with two
            ' outputs each: 5000 slots and 0.3 give CInt(33333.33) = 33333 as upper bound; trimmed
            ' to the used count at the end.
            ReDim Results(CInt(Samples.Count * 2 * (1 / LargeProb)))
            Dim arBufferSamples() As Engine.AA.Sample = {}
            Dim index = -1

            Dim v_SampleCamera = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim v_SampleLight = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim v_position = New PointF2D()

            ' While the current luminance is zero, GetMetroSamples emits no sample for the current
            ' state.
            Dim v_Radiance = Color.RTColor.Zero
            Dim v_LumeRadiance = CSng(0)
            Dim v_radianceW = CSng(0)
            Dim v_PDF = CSng(0)

            ' With 96 tasks per screen, tasks 1 to 96 map to screen 1 and tasks 97 to 192 to
            ' screen 2.
            Dim idScreen = CInt(Math.Ceiling(CDbl(TaskIndex) / m_NumTasksForScreen))
            Dim d As Single()
            Dim largeStepPixelNum As Integer()
            ' The first task of a new screen creates its parameters and drops those of the
            ' previous screen; later tasks of the same screen reuse d and the pixel list.
            SyncLock m_ParametersForScreen
                If Not m_ParametersForScreen.ContainsKey(idScreen) Then
                    m_ParametersForScreen.Add(idScreen, New ParametersForScreen(idScreen, width, height))

                    If m_ParametersForScreen.ContainsKey(idScreen - 1) Then
                        m_ParametersForScreen(idScreen - 1).EraseItems()
                        m_ParametersForScreen.Remove(idScreen - 1)
                    End If
                End If

                d = m_ParametersForScreen(idScreen).d

                largeStepPixelNum = m_ParametersForScreen(idScreen).largeStepPixelNum
            End SyncLock

            For s = 1 To Samples.Count
                ' Zero-based slot in the screen's pixel list: task 3 with 5000 per batch starts at
                ' 1 + 5000 * 2 - 1 = 10000.
                Dim SampleIndex = s + m_NumSampleRefresh * ((TaskIndex - 1) Mod m_NumTasksForScreen)
                SampleIndex -= 1
                Dim bDone = False

                While Not bDone
                    ' Cancellation trims Results to the samples produced so far and returns.
                    If Not v_RTParameters.Rendering Then
                        ReDim Preserve Results(index)
                        Exit Sub
                    End If

                    ' GetMetroSamples writes indexes 1 and 2 (current state and proposal); index 0
                    ' is not read here.
                    ReDim arBufferSamples(2)
                    bDone = GetMetroSamples(SampleIndex, largeStepPixelNum, d, v_RTParameters, arBufferSamples, 0, v_SampleCamera, v_SampleLight, v_position, v_Radiance, v_LumeRadiance, v_radianceW, v_PDF)

                    ' Only positive weights are kept; the alpha of each kept colour is set to
                    ' full.
                    For s2 As Integer = 1 To 2
                        If arBufferSamples(s2).Weight > 0 Then
                            arBufferSamples(s2).OriginalColor.AA = 1.0
                            index += 1

                            Results(index) = arBufferSamples(s2)
                        End If
                    Next

                End While
            Next

            ReDim Preserve Results(index)
        End Sub

#Region " CustomSampling "

        ''' <summary>
        ''' Returns RandUnit() for the Custom sampling mode selected in Initialize.
        ''' </summary>
        Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            Return RandUnit()
        End Function

#End Region

#Region " MetropolisProprietà "

        ''' <summary>
        ''' Scale applied by DrawSamples, estimated by Precalc from the bootstrap luminance.
        ''' </summary>
        <Browsable(False)>
        Public Property ToneFactor As Single
        <Browsable(False)>
        Public Property ToneMapPercSamples As Single
        <Browsable(False)>
        Public Property LargeProb As Single

        ''' <summary>
        ''' Has no body; the bootstrap loops call it before each path.
        ''' </summary>
        Public Sub ResetPixel()
        End Sub

        Private width As Integer
        Private height As Integer

        Private largeStepPixelNum As Integer()

        ''' <summary>
        ''' Rebuilds a shuffled list of the pixel indexes 0 .. width*height-1 and stores the
        ''' dimensions that ParametersForScreen uses.
        ''' </summary>
        Public Sub ResetMetropolis(ByVal v_width As Integer, ByVal v_height As Integer)
            ReDim largeStepPixelNum(v_width * v_height - 1)

            For k As Integer = 0 To largeStepPixelNum.Length - 1
                largeStepPixelNum(k) = k
            Next
            Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)

            width = v_width
            height = v_height
        End Sub

#End Region

        ''' <summary>
        ''' Samples per pixel come from m_Quality.NumSamples; Precalc multiplies it by the pixel
        ''' count for the budget and DrawSamples passes it to RefreshAllValues.
        ''' </summary>
        <TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter))>
        <Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property Quality As HaltonPresetsType
            Get
                Return m_Quality
            End Get
            Set(value As HaltonPresetsType)
                m_Quality = value
            End Set
        End Property

        ''' <summary>
        ''' One Metropolis step: derive a proposal from the chain's samplers, trace it with pathl,
        ''' compute a = min(1, new luminance / current luminance), and record both states with
        ''' complementary weights: Samples(1) is the current state weighted (1 - a) / current
        ''' luminance, Samples(2) the proposal weighted a / new luminance. Current 2 and new 1 give
        ''' a = 0.5 and weights 0.25 and 0.5. The proposal then replaces the chain state with
        ''' probability a. Returns whether the step was large.
        ''' </summary>
        Private Function GetMetroSamples(ByVal SampleIndex As Integer, ByRef largeStepPixelNum As Integer(), ByVal d As Single(), ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples As Engine.AA.Sample(), ByVal NumGeneratedSamples As Integer, ByRef v_SampleCamera As MetroSampler6i, ByRef v_SampleLight As MetroSampler6i, ByRef v_Position As PointF2D, ByRef v_Radiance As Color.RTColor, ByRef v_LumeRadiance As Single, ByRef v_RadianceW As Single, ByRef v_PDF As Single) As Boolean

            ' Index 0, the first slot of a screen, is forced to be a large step.
            Dim isLarge As Boolean = (RandUnit() < LargeProb) Or SampleIndex = 0

            Dim screenPoint As PointF2D
            Dim Radiance As Color.RTColor

            ' Proposals come from the chain's samplers; the chain samplers themselves are replaced
            ' only when the proposal is accepted further down.
            Dim CScreen = v_SampleCamera.next(isLarge)
            Dim LScreen = v_SampleLight.next(isLarge)

            Dim newLuminance As Single
            Dim accpt As Single
            Dim params As Single

            If isLarge = True Then
                Dim m_imgd As Single()
                m_imgd = d

                Dim x0, y0, x1, y1 As Integer
                Dim x, y As Single

                x0 = 0
                y0 = 0
                ' With x0 and y0 at zero, x1 - x0 is the screen width used for the column and row
                ' split below.
                x1 = x0 + v_RTParameters.ViewPort.ScreenSize.X
                y1 = y0 + v_RTParameters.ViewPort.ScreenSize.Y

                ' A large step places the sample at the pixel that the shuffled permutation gives
                ' for this SampleIndex, shifted by this screen's offsets in d. x is the column. y
                ' is the row, the pixel number divided by the width in whole numbers. Pixel number
                ' 1925 at width 800 gives x = 325 + d(0) and y = 2 + d(1).
                x = CSng(x0 + (largeStepPixelNum(SampleIndex) Mod (x1 - x0)) + m_imgd(0))
                y = CSng(y0 + largeStepPixelNum(SampleIndex) \ (x1 - x0)) + m_imgd(1)

                CScreen.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, x, y))
            End If


            Dim CValues = CScreen.value(0)
            screenPoint = CValues.Screen

            Radiance = pathl(v_RTParameters, screenPoint.X, screenPoint.Y, CScreen, LScreen)
            ' Radiance with a diffuse red value of -1 is counted in g_MSPathWrong.
            If Radiance.DiffuseChannel.R = -1 Then
                g_MSPathWrong += 1
            End If

            newLuminance = 0
            accpt = 1

            ' Two-stage mode divides the radiance by the importance image at the clamped pixel and
            ' keeps that importance in accpt for the proposal's weight; zero importance zeroes the
            ' radiance.
            If TwoStage = True Then
                Dim X = Clamp(CInt(screenPoint.X), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                Dim Y = Clamp(CInt(screenPoint.Y), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                accpt = m_imgTwoStage(X + Y * v_RTParameters.ViewPort.ScreenSize.X)
                If accpt > 0 Then
                    Radiance.Multiply(1 / accpt)
                Else
                    Radiance = Color.RTColor.Zero
                End If
            End If

            newLuminance = Radiance.ToColorF.Luminance

            params = QuickMin(1.0F, newLuminance / v_LumeRadiance) 'a

            ' The current state gets a sample only when it has luminance and the acceptance is
            ' below 1; in two-stage mode its weight is scaled by its stored importance. An
            ' infinite weight becomes an empty sample.
            If v_LumeRadiance > 0 And params < 1 Then
                Dim w = 1 / v_LumeRadiance * (1 - params)
                If TwoStage Then
                    w *= v_PDF
                End If

                If Single.IsInfinity(w) Then
                    Samples(1) = Engine.AA.Sample.Zero
                Else
                    Samples(1) = New Engine.AA.Sample(v_Position, v_Radiance, w, 1 - params, Color.RTColor.Zero)
                End If

            Else
                Samples(1) = Engine.AA.Sample.Zero
            End If

            ' The proposal's sample needs positive luminance; in two-stage mode its weight is
            ' scaled by the proposal's importance.
            If newLuminance > 0 Then
                Dim w = 1 / newLuminance * params
                If TwoStage = True Then
                    w *= accpt
                End If

                If Single.IsInfinity(w) Then
                    Samples(2) = Engine.AA.Sample.Zero
                Else
                    Samples(2) = New Engine.AA.Sample(screenPoint, Radiance, w, params, Color.RTColor.Zero)
                End If
            Else
                Samples(2) = Engine.AA.Sample.Zero
            End If

            ' Accepted with probability a: the proposals are wrapped in new MetroSampler6i
            ' instances, and the position, radiance, luminance and importance become the new
            ' current state.
            If RandUnit() < params Then
                v_SampleCamera = New MetroSampler6i(CScreen)
                v_SampleLight = New MetroSampler6i(LScreen)
                v_Position = screenPoint
                v_Radiance = Radiance
                v_LumeRadiance = newLuminance
                v_PDF = accpt
            End If

            Return isLarge
        End Function

        ''' <summary>
        ''' When True, Precalc renders a preliminary pass into the direct-light channels, and
        ''' GeneratePath, Lpath and Lbidir switch to their DirectLightChannel rules.
        ''' </summary>
        Public Property DirectLightChannel As Boolean = False

        ''' <summary>
        ''' Halton samples per pixel for the preliminary pass.
        ''' </summary>
        Public Property DirectLightNumSamples As Integer = 32

        ''' <summary>
        ''' Computes the radiance for screen point (X, Y): builds the camera subpath and, unless it
        ''' is a lone environment hit, a light subpath, then attaches per-vertex light contributions
        ''' with Lpath or Lbidir; GetRTColor folds the vertices into an RTColor. Both samplers are
        ''' cast to MetroSampler6i.
        ''' </summary>
        Public Function pathl(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, ByRef CSampler As Sampler, ByRef LSampler As Sampler) As Color.RTColor
            g_Time_Shader.Start()

            Dim LightChoose = New LightRay

            ' Generate first two vertices of eye and light subpaths
            Dim cameraPath(-1) As PathVertex
            Dim cameraPathLength = GenerateCameraSubpath(v_RTParameters, X, Y, MaxDepth, cameraPath, CType(CSampler, MetroSampler6i))

            If cameraPath.Length = 1 AndAlso cameraPath(0).RType = Ray.RayType.Environment Then
            ElseIf True Then

                Dim lightPath(-1) As PathVertex
                Dim lightPathLength = GenerateLightSubpath(v_RTParameters, MaxDepth, lightPath, LightChoose, CType(LSampler, MetroSampler6i))

                ' Every early return in GenerateLightSubpath leaves LightChoose.PDF at 0, so this
                ' test skips the light contributions in those cases.
                If LightChoose.Color > ColorF.Zero And LightChoose.PDF > 0 Then
                    If Not Bidirectional Then
                        Lpath(v_RTParameters, cameraPath, cameraPathLength, CType(CSampler, MetroSampler6i), LightChoose)
                    Else
                        Lbidir(v_RTParameters, cameraPath, cameraPathLength, CType(CSampler, MetroSampler6i), lightPath, lightPathLength, CType(LSampler, MetroSampler6i), LightChoose)
                    End If
                End If

            End If

            Dim Length = cameraPathLength - 1
            Dim Radiance As Color.RTColor
            If Length >= 0 Then
                Radiance = GetRTColor(Length, cameraPath, LightChoose)
            End If

            ' A camera path with no vertex (GeneratePath gave -1, or MaxDepth is 0) yields Null,
            ' which the Precalc loops skip.
            If Length = -1 Then
                Radiance = Color.RTColor.Null
            ElseIf Length = -2 Then
                Radiance = Color.RTColor.Zero
            End If

            g_Time_Shader.Stop()

            Return Radiance

        End Function

        ''' <summary>
        ''' Attaches light to each camera vertex t: a direct-light sample and, from non-specular
        ''' vertices, a connection to each non-specular light vertex s. Each term is divided by the
        ''' number of strategies for its path length, t + s + 2, minus those involving a specular
        ''' vertex, so the strategies of one length share the result.
        ''' </summary>
        Public Sub Lbidir(ByVal v_RTParameters As Scene.RT_Parameters, ByRef cameraPath As PathVertex(), ByVal cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i, ByRef lightPath As PathVertex(), ByVal lightPathLength As Integer, ByRef LightSampler As MetroSampler6i, ByVal LightChoose As LightRay)
            Dim mySpecularBounce = True
            Dim SOK = True

            ' CoefNum(k) counts camera/light vertex pairs with t + s + 2 = k where either vertex
            ' is specular. The largest index reached is (c - 1) + (l - 1) + 2 = c + l, inside the
            ' array's upper bound c + l + 1.
            Dim nStrategies = cameraPathLength + lightPathLength + 2 - 1
            Dim CoefNum(nStrategies) As Integer
            For s As Integer = 0 To lightPathLength - 1
                For t As Integer = 0 To cameraPathLength - 1
                    If cameraPath(t).SpecularBounce2 = True Or lightPath(s).SpecularBounce2 = True Then
                        CoefNum(t + s + 2) += 1
                    End If
                Next
            Next

            For t As Integer = 0 To cameraPathLength - 1
                cameraPath(t).DirectVertices = New List(Of PathVertex)
                Dim cameraVertex = cameraPath(t)
                With cameraVertex
                    If .RType <> Ray.RayType.Environment AndAlso Not .objRenderSession Is Nothing Then
                        Dim PrimaryVertexPosition = .objRenderSession.P
                        Dim PrimaryVertexNormal = .objRenderSession.N

                        ' With DirectLightChannel set, direct samples are added only while all
                        ' earlier camera vertices were specular (SOK); without it, at every
                        ' non-environment vertex that has a session.
                        If Not (DirectLightChannel = True AndAlso SOK = False) Then
                            Dim SampleCamera = New PathVertex(cameraVertex)

                            Dim DirectVertex As PathVertex = GetDirectLightSample(SampleCamera, CameraSampler, t, LightChoose)

                            DirectVertex.Color *= .Alpha

                            ' The direct sample is divided by its strategy count only when this
                            ' and the previous vertex are both non-specular; mySpecularBounce
                            ' still holds the previous vertex's flag here. At t = 2 with
                            ' CoefNum(3) = 1 it is halved.
                            If .SpecularBounce2 = False AndAlso mySpecularBounce = False Then
                                DirectVertex.Color /= (t + 1 - CoefNum(t + 1))
                            End If
                            .DirectVertices.Add(DirectVertex)

                        End If

                        ' From here mySpecularBounce describes this vertex, so connections are
                        ' made only from non-specular camera vertices, and SOK drops to False
                        ' after the first non-specular one.
                        mySpecularBounce = .SpecularBounce2
                        SOK = SOK And mySpecularBounce
                        If mySpecularBounce = False Then
                            For s As Integer = 0 To lightPathLength - 1

                                Dim l_lightPath = lightPath(s)
                                ' Environment light vertices join only when EnvironmentHowLight is
                                ' set; specular light vertices are never connected.
                                If (l_lightPath.RType <> Ray.RayType.Environment) Or EnvironmentHowLight Then
                                    If l_lightPath.objRenderSession IsNot Nothing Then
                                        Dim lSpecularBounce = l_lightPath.SpecularBounce2

                                        Dim PrimaryVertex2Position = l_lightPath.objRenderSession.P
                                        Dim PrimaryVertex2Normal = l_lightPath.objRenderSession.N

                                        If Not (lSpecularBounce) Then
                                            Dim DirectVertex2 As New PathVertex()

                                            DirectVertex2.Color = getDirectBidirectional(cameraVertex, l_lightPath, PrimaryVertexPosition, PrimaryVertexNormal, PrimaryVertex2Position, PrimaryVertex2Normal, LightChoose)
                                            ' Each connection is weighted by one over the
                                            ' non-specular strategy count: t = 1, s = 0 and
                                            ' CoefNum(3) = 0 give 1/3.
                                            Dim weight = CSng(1 / (CSng((t + s + 2) - CoefNum(t + s + 2))))
                                            DirectVertex2.Color *= weight
                                            ' GetRTColor multiplies Color by Sample.PDF and by
                                            ' LightChoose.PDFChoose, so the light sample's PDF is
                                            ' stored here.
                                            DirectVertex2.Sample.PDF = LightChoose.PDF
                                            .DirectVertices.Add(DirectVertex2)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End With
            Next

        End Sub

        Private _DirectLightNew As Boolean = True

        <Browsable(False)>
        Public Property DirectLightNew As Boolean
            Get
                Return _DirectLightNew
            End Get
            Set(value As Boolean)
                _DirectLightNew = value
            End Set
        End Property

        Private Property BidirectionalIncreaseFactor As Single = 1.1

        ''' <summary>
        ''' Connects camera point pc to light point pl: diffuse BRDFs at both ends, each scaled by 1
        ''' plus its specular component count, the light end also by its material colour, a shadow
        ''' test, the geometric term |nc·d| |nl·d| / length², and both vertices' Alpha. Returns zero
        ''' when either BRDF is zero or the segment is blocked.
        ''' </summary>
        Private Function getDirectBidirectional(ByRef VC As PathVertex, ByRef VL As PathVertex, ByVal pc As Point3D, ByVal nc As Point3D, ByVal pl As Point3D, ByVal nl As Point3D, LightChoose As LightRay) As ColorF
            Dim shadowDir As New Point3D, shadowLength As Single

            shadowDir = (pl - pc).NormalizeFun()
            Dim WShadowRay = Ray.GetRayByNewDirection(pc, shadowDir, Ray.RayType.Shadow)
            shadowLength = (pl - pc).Length
            ' The segment is shortened by 0.1 * 1.1 = 0.11 so the shadow ray stops before the
            ' light vertex; a length of 2 becomes 1.89, and the geometric term below uses that
            ' shortened length.
            shadowLength -= 0.1 * BidirectionalIncreaseFactor

            Dim directLight = ColorF.Zero

            Dim BRDF_V As ColorF = BRDFD(VC.objRenderSession, VC.objRenderSession.Ray.D, -shadowDir, CType(VC.objRenderSession.Instance.Material, Material.Surface).BRDFD)

            ' A surface with both a specular lobe and transmission counts two components, so its
            ' diffuse BRDF is tripled.
            BRDF_V *= (1 + VC.nSpecularComponents)

            If BRDF_V <> ColorF.Zero Then

                Dim BRDF_L = BRDFD(VL.objRenderSession, VL.objRenderSession.Ray.D, shadowDir, CType(VL.objRenderSession.Instance.Material, Material.Surface).BRDFD)

                BRDF_L *= (1 + VL.nSpecularComponents)

                BRDF_L *= VL.objRenderSession.Instance.Material.ColorMap.Get_Value(VL.objRenderSession)

                If BRDF_L <> ColorF.Zero Then
                    ' we need to check visibility here
                    directLight = RT_GetLightShadow(VC.objRenderSession, Nothing, WShadowRay, shadowLength, VC.objRenderSession.Depth + 1, True)

                    ' The shadow result only decides visibility; its value is replaced by the full
                    ' product.
                    If directLight <> ColorF.Zero Then

                        Dim G = Math.Abs(nc.DOT(shadowDir)) * Math.Abs(nl.DOT(shadowDir)) / (shadowLength * shadowLength)
                        directLight = VC.Alpha * BRDF_V * G * BRDF_L * VL.Alpha

                    End If

                End If

            End If

            Return directLight
        End Function


        '// Use bidirectional rendering to compute Monte Carlo estimate of ray color
        Public Sub Lpath(ByRef v_RTParameters As Scene.RT_Parameters, ByRef cameraPath As PathVertex(), ByVal cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i, ByVal LightChoose As LightRay)
            ' Unidirectional case: attaches one direct-light sample to each camera vertex that has
            ' a session and is not an environment hit, with no strategy division; the
            ' DirectLightChannel rule is the same as in Lbidir.
            Dim mySpecularBounce = True
            Dim SOK = True

            For t As Integer = 0 To cameraPathLength - 1
                cameraPath(t).DirectVertices = New List(Of PathVertex)
                With cameraPath(t)
                    If .objRenderSession IsNot Nothing And (Not .RType = Ray.RayType.Environment) Then

                        If Not (DirectLightChannel = True AndAlso SOK = False) Then
                            Dim SampleCamera = New PathVertex(cameraPath(t))

                            Dim DirectVertex As PathVertex = GetDirectLightSample(SampleCamera, CameraSampler, t, LightChoose)

                            DirectVertex.Color *= .Alpha

                            .DirectVertices.Add(DirectVertex)

                        End If

                        mySpecularBounce = .SpecularBounce2
                        SOK = SOK And mySpecularBounce

                    End If
                End With
            Next


        End Sub

        Public Overrides Function ScanRaytracing(v_RTParameters As Scene.RT_Parameters, X As Single, Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As Color.RTColor
            ' pathl casts both samplers to MetroSampler6i, so callers have to pass that type.
            Return pathl(v_RTParameters, X, Y, Sampler, Sampler2)
        End Function

        Private Function BRDFD(ByRef r_RenderSession As RenderSession, ByVal V As Point3D, ByVal L As Point3D, ByVal objBRDFD As BRDF.BaseBRDFD) As ColorF
            ' Evaluates the diffuse BRDF for view V and light L by setting both on
            ' r_RenderSession.Clone() rather than on the passed session, then calling BRDFS on it.
            Dim objRS = r_RenderSession.Clone()
            objRS.V = V
            objRS.L = L
            Return objBRDFD.BRDFS(objRS)
        End Function

        ''' <summary>
        ''' Folds the path from its last vertex back to the first: diffuse vertices add their direct
        ''' contributions (Color * Sample.PDF * PDFChoose) and then filter by the surface colour,
        ''' reflections filter by specular colour times sample weight, refractions seen from inside
        ''' filter by 1 - BTDF except at the first vertex, and direct and environment vertices add
        ''' their colour. With EnvironmentHowLight off, [Diffuse, Environment] gives (environment +
        ''' direct terms) * diffuse colour.
        ''' </summary>
        Private Function GetRTColor(ByVal iLength As Integer, ByRef path As Engine.Render.MetropolisML8.PathVertex(), ByVal LightChoose As Engine.Render.MetropolisML8.LightRay) As Color.RTColor

            Dim rtColor As Color.RTColor
            Dim Radiance = Color.ColorF.Zero

            If iLength >= 0 Then

                For I = iLength To 0 Step -1

                    Select Case path(I).RType

                        Case Ray.RayType.Diffuse

                            If Mutual AndAlso I + 1 <= iLength Then
                                If path(I + 1).RType = Ray.RayType.Diffuse Then
                                    Dim lrs = path(I + 1).objRenderSession
                                    If lrs IsNot Nothing AndAlso lrs.Instance IsNot Nothing Then
                                        Dim lm = CType(lrs.Instance.Material, Material.Surface)

                                        If Not lm Is Nothing AndAlso path(I + 1).newRay IsNot Nothing Then
                                            Radiance *= BRDFD(lrs, path(I + 1).newRay.D, path(I + 1).newRay.D, lm.BRDFD)
                                        End If
                                    End If

                                End If
                            End If

                            If path(I).DirectVertices IsNot Nothing Then
                                For Each dVertex In path(I).DirectVertices
                                    Radiance += (dVertex.Color * dVertex.Sample.PDF * LightChoose.PDFChoose)
                                Next
                            End If

                            Radiance *= path(I).getVertexColor

                        Case Ray.RayType.Reflect

                            Radiance *= path(I).getVertexColor

                        Case Ray.RayType.Refraction

                            If path(I).objRenderSession IsNot Nothing AndAlso path(I).objRenderSession.Ray IsNot Nothing Then
                                If path(I).objRenderSession.Ray.Inside = True Then
                                    If I > 0 Then
                                        Radiance *= ColorF.One - path(I).Color
                                    Else
                                        Radiance = Radiance

                                    End If
                                Else
                                    Radiance = Radiance
                                End If
                            End If

                        Case Ray.RayType.Direct
                            Radiance += (path(I).getVertexColor)

                        Case Ray.RayType.Environment
                            ' An environment vertex right after a diffuse one is left out when
                            ' EnvironmentHowLight is set; at the first vertex it is always added.
                            If Not EnvironmentHowLight OrElse (I - 1) < 0 OrElse path(I - 1).RType <> Ray.RayType.Diffuse Then
                                Radiance += (path(I).Color)
                            End If

                    End Select

                Next


            End If

            ' The first vertex's type picks the colour argument that receives the radiance: first
            ' for diffuse, second for reflect, third for environment, fourth for refraction.
            Select Case path(0).RType
                Case Ray.RayType.Diffuse
                    rtColor = New Color.RTColor(Radiance, Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero, path(0).Opacity, 1, 0, Ray.RayType.Diffuse)

                Case Ray.RayType.Reflect
                    rtColor = New Color.RTColor(Color.ColorF.Zero, Radiance, Color.ColorF.Zero, Color.ColorF.Zero, path(0).Opacity, 1, 0, Ray.RayType.Reflect)

                Case Ray.RayType.Refraction
                    ' A black refraction is raised to ColorF.NearZero before it is stored.
                    If Radiance = Color.ColorF.Zero Then
                        Radiance = Color.ColorF.NearZero
                    End If
                    rtColor = New Color.RTColor(Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero, Radiance, path(0).Opacity, 1, 0, Ray.RayType.Refraction)

                Case Ray.RayType.Environment
                    rtColor = New Color.RTColor(Color.ColorF.Zero, Color.ColorF.Zero, Radiance, Color.ColorF.Zero, path(0).Opacity, 1, 0, Ray.RayType.Environment)

            End Select

            Return rtColor
        End Function

        Private Function GenerateCameraSubpath(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, ByVal v_maxDepth As Integer, ByRef path As PathVertex(), ByRef Sampler As MetroSampler6i) As Integer
            ' Builds the camera ray for (X, Y), from the lens sample when DepthOfField is on, and
            ' traces up to v_maxDepth + 1 vertices; returns the vertex count, 0 when MaxDepth is 0
            ' or the path ended empty.
            If v_maxDepth = 0 Then
                Return 0
            End If
            ' Generate ray for the camera subpath
            Dim from As New Point3D, dir As New Point3D
            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, dir, from)
            dir.Normalize()

            Dim cameraRay As Ray

            If DepthOfField Then
                cameraRay = Get_DOFSample(dir, Sampler.value(0).Lens)
            Else
                cameraRay = New Ray(from, dir, Ray.RayType.Screen)
            End If

            ReDim path(v_maxDepth)

            ' Trace ray to sample eye subpath vertices
            Dim nVertices = GeneratePath(v_RTParameters, False, Nothing, Color.ColorF.One, cameraRay, path, Sampler, False) + 1
            Return nVertices
        End Function

        Private Function GenerateLightSubpath(ByVal v_RTParameters As Scene.RT_Parameters, ByVal v_maxDepth As Integer, ByRef path As Engine.Render.MetropolisML8.PathVertex(), ByRef myLightRay As Engine.Render.MetropolisML8.LightRay, ByRef Sampler As MetroSampler6i) As Integer

            ' Chooses a light from the power CDF, samples a starting point and colour on it, fills
            ' myLightRay, and in bidirectional mode traces the light subpath from it. Returns the
            ' vertex count, 0 on every failure.
            Dim SampleL = Sampler.value(0)

            Dim choosePDF As Single = 1
            Dim lightidx As Integer

            If m_DirectLights.Length = 0 Then Return 0
            ' With one light the index stays 0 and choosePDF 1; if SampleDiscrete returns a
            ' choosePDF of 0.25, PDFChoose becomes 4.
            If m_DirectLights.Length > 1 Then
                lightidx = m_lightDistribution.SampleDiscrete(SampleL.Light, choosePDF)
            End If
            Dim l = m_DirectLights(lightidx)

            Dim objInstance = l.objInstance
            Dim objMaterial = l.objLightMaterial

            Dim samp As Shape.SampleType
            '8/1/2011: lo setto a nothing. Altriemnti creava problemi di altro tipo.
            samp = Nothing
            If (l.LightType = DirectLightType.Environment) Then

                Dim lightDir As Point3D
                Dim lightPDF As Single

                myLightRay.Color = CType(objInstance, BELSAZO.Instance.Environment).Sample_Li(SampleL.Direct, lightDir, lightPDF)

                If myLightRay.Color = ColorF.Zero Then Return 0

                ' The environment's PDF is stored inverted: 0.5 becomes 2.
                lightPDF = 1 / lightPDF
                ' Remaps the environment direction's axes to (x, z, -y) before the camera
                ' transform; the light ray then starts 2000000000 units out along it, pointing
                ' back toward the scene.
                lightDir = New Point3D(lightDir.X, lightDir.Z, -lightDir.Y)
                lightDir = v_RTParameters.ViewPort.Camera.Get_TransformNormal(lightDir)
                samp = New Shape.SampleType(lightDir * 2000000000, -lightDir, lightPDF)

            Else

                Dim lPos As New Point3D, lNrm As New Point3D

                ' Area lights: a point and normal are sampled in object space and transformed to
                ' world space with PDF 1; the colour comes from the LightMap at that point.
                objInstance.Shape.Sample(SampleL.Direct, lNrm, lPos, objInstance, Nothing)

                lPos = objInstance.Get_TransformPoint(lPos)
                lNrm = objInstance.Get_TransformNormal(lNrm)

                samp = New Shape.SampleType(lPos, lNrm, 1)

            End If


            If samp.PDF > 0 Then
                myLightRay.Ray = Ray.GetRayByNewDirection(samp.Sample, samp.N, Ray.RayType.Direct)

                If l.LightType <> DirectLightType.Environment Then

                    Dim cBuff = New RenderSession(samp.Sample, samp.N, samp.N, samp.N, 0, v_RTParameters.ViewPort, v_RTParameters.ViewPort.Camera, v_RTParameters.Scene, objInstance, CType(objMaterial, Material.BaseMaterial), myLightRay.Ray, Nothing)
                    myLightRay.Color = objMaterial.LightMap.Get_Value(cBuff)

                    If myLightRay.Color = ColorF.Zero Then Return 0
                End If

                myLightRay.PDF = samp.PDF
                myLightRay.ID = lightidx
                myLightRay.PDFChoose = 1 / choosePDF
                myLightRay.Instance = objInstance


            Else
                Return 0
            End If

            Dim nVertices As Integer
            ' Without Bidirectional no vertices are traced, but myLightRay is still filled, so
            ' Lpath can reach the chosen light through its ID and PDFChoose.
            If Bidirectional Then
                ReDim path(v_maxDepth)
                nVertices = GeneratePath(v_RTParameters, True, myLightRay, myLightRay.Color, myLightRay.Ray, path, Sampler, False) + 1
            Else
                nVertices = 0
            End If

            Return nVertices

        End Function


        Public Property EnvMapDebug As Boolean
            Get
                Return g_bTestEnvMap
            End Get
            Set(value As Boolean)
                g_bTestEnvMap = value

            End Set
        End Property

        Public Property PathWrongNoUse As Boolean = False

#Region " PrivateFunction "

        Private Function GeneratePath(ByVal v_RTParameters As Scene.RT_Parameters, ByVal bLightPath As Boolean, ByVal Light As Engine.Render.MetropolisML8.LightRay, ByVal Alpha As ColorF, ByVal RTRay As Ray, ByRef path As PathVertex(), ByRef Sampler As MetroSampler6i, Optional ByVal v_bFromScanRT As Boolean = False) As Integer
            ' Traces RTRay through the scene, one vertex per hit: GetBRDFsCoefficients picks at
            ' most one lobe, whose sample sets the next ray and scales Alpha. Tracing stops on an
            ' emissive or environment vertex, a non-surface material, a miss, a traversal error, a
            ' failed sample, or a full array. Returns the last kept index and trims path to it; -1
            ' means no vertex.
            Dim RayNormal As Ray = RTRay
            Dim RayLight As Ray = Ray.Zero

            ' Each vertex records the sampler position i it was reached at, so PathWrong can
            ' rewind the sampler to the last diffuse vertex.
            path(0).I = Sampler.i
            path(0).Opacity = ColorF.One

            Dim objRS As New RenderSession

            Dim Env As ColorF = ColorF.Null
            Dim SOK = True
            Dim I = -1


            For I = 0 To path.Length - 1
                path(I).Index = I
                ' Alpha is stored before this vertex's sample multiplies it, so it is the
                ' throughput arriving at the vertex.
                path(I).Alpha = Alpha

                Dim rInt As New IntersectionPoint

                Try
                    ' A traversal exception is logged, the current slot is dropped and tracing
                    ' stops.
                    rInt = v_RTParameters.Scene.CheckIntersection(RayNormal)
                Catch ex As System.Exception
                    Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                    I -= 1
                    Exit For
                End Try

                Dim objMaterial As Material.BaseMaterial = Nothing
                If rInt.Instance IsNot Nothing Then
                    objMaterial = rInt.Instance.Material
                End If


                'SetRTAttributes deriva da IntersectionPoint.clone
                objRS = New RenderSession
                objRS.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, rInt.Instance, objMaterial, RayNormal, Sampler)
                objRS.Intersections = rInt.IntersectionCount
                ' Depth is one-based; the lobe choice and both BRDF samplers read sampler
                ' value(Depth), and Russian roulette compares it with MaxDepth.
                objRS.Depth = I + 1
                objRS.V = RayNormal.D
                objRS.V.Normalize()
                objRS.SubIndex = rInt.SubIndex
                objRS.UV = rInt.UV
                Ray.AddRay(RayNormal.Type)

                If Not objRS.Instance Is Nothing Then

                    objRS.N = rInt.N
                    objRS.N.Normalize()
                    objRS.NOld = objRS.N

                    objRS.P = rInt.P
                    RTRay.Length = rInt.Distance

                    '//--------------------------------------------------------------------------------
                    '//  Test to see if there is going to be scattering at intersection point.
                    '//--------------------------------------------------------------------------------
                    Dim objSurface As Material.Surface = Nothing


                    objSurface = TryCast(objMaterial, Material.Surface)
                    If Not objSurface Is Nothing Then

                        ' A bump map changes the normal only when it is connected, after which the
                        ' normal is renormalised.
                        If objSurface.BumpMap.Intensity > 0 Then
                            With objSurface.BumpMap
                                If .InConnectionLinked Is Nothing = False Then
                                    'Modifico la normale in base alla MapPerretation
                                    Dim bump = .Get_Value(objRS)
                                    objRS.N += bump

                                    objRS.N.Normalize()
                                End If
                            End With
                        End If

                        Dim invert As Boolean = False

                        ' For a material with opacity below 1, the normal is flipped when N·D is
                        ' not positive and Pair(objRS.Intersections) is False; Ray.Inside records
                        ' the flip, which is undone after diffuse sampling, before transmission
                        ' and specular sampling.
                        If objMaterial.OpacityMap.Intensity < 1 Then
                            If objRS.N.DOT(objRS.Ray.D) > 0 Then
                                invert = False
                            Else
                                invert = Not Pair(objRS.Intersections)
                            End If
                            objRS.Ray.Inside = invert
                            If (invert) Then objRS.N.Invert()
                        End If


                        Dim BTDF As ColorF = ColorF.Null
                        Dim SpecularColorMapValue As ColorF = ColorF.Null
                        Dim ColorMapValue As ColorF = ColorF.Null
                        Dim D, S As Single
                        Dim coeffT As Single

                        Dim bD As Boolean
                        Dim bS As Boolean
                        Dim bT As Boolean

                        Dim nSpecularComponents As Integer = 0

                        GetBRDFsCoefficients(objSurface, objRS, D, S, BTDF, coeffT, bD, bS, bT, SpecularColorMapValue, ColorMapValue, nSpecularComponents)

                        '// Use emission/Environment only if previous vertex bsdf is singular
                        Dim bEnv As Boolean = False
                        ' Emission counts only after a non-diffuse bounce: on the first hit the
                        ' arriving ray must not be diffuse, on later hits the previous vertex must
                        ' not be either. This is evaluated before lobe sampling replaces
                        ' RayNormal.
                        If objSurface.LightMap.Intensity > 0 Then
                            If I > 0 Then
                                If path(I - 1).RType <> Ray.RayType.Diffuse AndAlso RayNormal.Type <> Ray.RayType.Diffuse Then
                                    bEnv = True
                                End If
                            Else
                                If RayNormal.Type <> Ray.RayType.Diffuse Then
                                    bEnv = True
                                End If
                            End If
                        End If

                        path(I).Opacity = BTDF
                        path(I).nSpecularComponents = nSpecularComponents
                        '//--------------------------------------------------------------------------------
                        '//  Set up components to sample at current vertex
                        '//--------------------------------------------------------------------------------

                        If bD Then

                            ' SOK turns False once a diffuse lobe is taken; the emission and
                            ' environment rules below read it.
                            SOK = False

                            Dim RayReflectD As Ray = Ray.GetRayByNewDirection(objRS, -objRS.N, Ray.RayType.Diffuse)
                            Dim objRSTempReflectD = objRS.Clone

                            objRSTempReflectD.P = RayReflectD.O
                            objRSTempReflectD.V = -RayReflectD.D
                            objRSTempReflectD.Ray = RayReflectD
                            Dim SampleNormal = objRS.N
                            Dim brdfdSamples As New Material.Surface.RTBrdfSamples(1, SampleNormal)


                            ' The returned PDF is a weight, the BRDF average over |cos|, and it is
                            ' what multiplies Alpha below.
                            Get_BrdfDSamples(objRSTempReflectD, objSurface.BRDFD, brdfdSamples)

                            path(I).objRenderSession = objRS
                            path(I).Sample = brdfdSamples.Samples(0)
                            path(I).RType = Ray.RayType.Diffuse
                            path(I).I = Sampler.i

                            If path(I).Sample.PDF > 0 Then
                                RayLight = RayNormal
                                RayNormal = Ray.GetRayByNewDirection(objRSTempReflectD, path(I).Sample.Sample, Ray.RayType.Diffuse)
                                path(I).newRay = RayNormal
                                path(I).oldRay = RayLight
                                path(I).cosAltezza = (-RayNormal.D).DOT(objRS.N)

                                Dim sampleWeight As Single = 1
                                sampleWeight = path(I).Sample.PDF
                                Alpha *= sampleWeight
                            Else
                                ' A failed diffuse sample rewinds to this vertex, which is already
                                ' marked diffuse, so it stays as the end of the path.
                                PathWrong(I, path, Sampler)
                                Exit For
                            End If

                        End If


                        If invert Then
                            objRS.N.Invert()
                        End If


                        If bT Then
                            Dim ior As Single
                            ior = objSurface.IORMap.Get_Value(objRS)
                            Dim bsdfRay As Ray = Ray.GetRefractionRay(objRS, ior)

                            ' From outside, the BTDF is sampled around the refraction direction;
                            ' from inside, the refracted ray is followed directly with weight 1
                            ' and Alpha left unchanged.
                            If objRS.Ray.Inside = False Then
                                Dim objRSTempRefractT = objRS.Clone

                                If Not objRSTempRefractT.Ray.Inside Then

                                    objRSTempRefractT.V = -bsdfRay.D
                                    objRSTempRefractT.N = -bsdfRay.D

                                End If

                                objRSTempRefractT.Ray = bsdfRay

                                Dim brdfsTempNormaliz = objRSTempRefractT.N
                                Dim brdfsSamples As New Material.Surface.RTBrdfSamples(1, brdfsTempNormaliz)
                                Get_BrdfSamples(objRSTempRefractT, CType(objSurface.BTDF, BRDF.iBRDFS), brdfsSamples)

                                path(I).objRenderSession = objRS
                                path(I).Sample = brdfsSamples.Samples(0)
                                path(I).RType = Ray.RayType.Refraction
                                path(I).Color = BTDF
                                path(I).I = Sampler.i
                                If path(I).Sample.PDF > 0 Then
                                    RayLight = RayNormal
                                    RayNormal = Ray.GetRayByNewDirection(objRSTempRefractT, path(I).Sample.Sample, Ray.RayType.Refraction)
                                    path(I).newRay = RayNormal
                                    path(I).oldRay = RayLight
                                    path(I).cosAltezza = (-RayNormal.D).DOT(objRS.N)
                                    Dim sampleWeight As Single = 1
                                    sampleWeight = path(I).Sample.PDF
                                    Alpha *= sampleWeight

                                Else
                                    PathWrong(I, path, Sampler)
                                    Exit For
                                End If

                            Else
                                'must be inside object?
                                path(I).objRenderSession = objRS
                                path(I).Sample = New BRDF.SampleType(bsdfRay.D, 1)
                                path(I).RType = Ray.RayType.Refraction
                                path(I).I = Sampler.i

                                path(I).Color = BTDF

                                RayLight = RayNormal
                                RayNormal = bsdfRay
                                path(I).newRay = RayNormal
                                path(I).oldRay = RayLight
                                path(I).cosAltezza = (-RayNormal.D).DOT(objRS.N)
                            End If
                        End If

                        If bS Then
                            Dim objRSTempReflectionS As RenderSession
                            Dim RayReflectionS = Ray.Reflection(objRS)


                            ' If the reflected direction has a positive dot product with the
                            ' unbumped normal NOld, the reflection is recomputed with NOld and the
                            ' bumped normal restored.
                            If RayReflectionS.D.DOT(objRS.NOld) > 0 Then
                                Dim temp = objRS.N
                                objRS.N = objRS.NOld
                                RayReflectionS = Ray.Reflection(objRS)
                                objRS.N = temp
                            End If

                            objRSTempReflectionS = objRS.Clone
                            objRSTempReflectionS.Ray = RayReflectionS

                            Dim TempNormal = objRS.N
                            Dim brdfsSamples As New Material.Surface.RTBrdfSamples(1, TempNormal)
                            Get_BrdfSamples(objRSTempReflectionS, CType(objSurface.BRDFS, BRDF.iBRDFS), brdfsSamples)
                            path(I).objRenderSession = objRS
                            path(I).Sample = brdfsSamples.Samples(0)
                            path(I).RType = Ray.RayType.Reflect
                            path(I).I = Sampler.i
                            If path(I).Sample.PDF > 0 Then
                                RayLight = RayNormal
                                RayNormal = Ray.GetRayByNewDirection(objRSTempReflectionS, path(I).Sample.Sample, Ray.RayType.Reflect)
                                path(I).newRay = RayNormal
                                path(I).oldRay = RayLight
                                path(I).cosAltezza = (-RayNormal.D).DOT(objRS.N)

                                Dim temp As Single = 1
                                temp = path(I).Sample.PDF

                                Alpha *= temp

                            Else
                                PathWrong(I, path, Sampler)
                                Exit For
                            End If

                        End If

                        If bEnv Then
                            ' With DirectLightChannel off, or past the first vertex once a diffuse
                            ' lobe was taken, the emission becomes an environment vertex that ends
                            ' the path; otherwise this vertex is dropped.
                            If (Not DirectLightChannel) Or (I > 0 And SOK = False) Then
                                'If the last ray was perfectly specular go here
                                Env = objSurface.LightMap.Get_Value(objRS)
                                path(I).I = Sampler.i

                                path(I).objRenderSession = objRS
                                path(I).Color = Env
                                path(I).RType = Ray.RayType.Environment
                                Exit For
                            Else

                                I -= 1
                                Exit For
                            End If
                        End If

                        ' Marks reflection and transmission vertices as specular for Lbidir's
                        ' strategy counts and connection rules.
                        path(I).SpecularBounce2 = (bS Or bT)

                        ' No lobe, because the random choice fell above the coefficients or
                        ' Russian roulette culled it, sends the path to PathWrong.
                        If Not bD And Not bS And Not bT And Not bEnv Then


                            path(I).I = Sampler.i
                            PathWrong(I, path, Sampler)
                            Exit For
                        End If
                    Else


                        'Trovato
                        path(I).I = Sampler.i
                        ' A hit whose material is not a Surface ends the path as a Direct vertex
                        ' with colour NearZero.
                        path(I).Color = ColorF.NearZero

                        path(I).RType = Ray.RayType.Direct
                        Exit For

                    End If

                Else
                    ' A miss: camera paths add an environment vertex under the same
                    ' DirectLightChannel rule as emission; light paths just drop the slot.
                    If bLightPath = False Then
                        '//--------------------------------------------------------------------------------
                        '//  Get environment color if ray diverges (towards infinity)
                        '//--------------------------------------------------------------------------------
                        If (Not DirectLightChannel) Or (I > 0 And SOK = False) Then
                            Env = v_RTParameters.Scene.EnvironmentMap.Get_Value(objRS)

                            path(I).objRenderSession = objRS
                            path(I).Color = Env
                            path(I).RType = Ray.RayType.Environment
                            Exit For
                        Else
                            I -= 1
                            Exit For
                        End If
                    Else
                        I -= 1
                        Exit For
                    End If
                End If
            Next

            If I > path.Length - 1 Then I = path.Length - 1


            ' Keeps I + 1 vertices; I = -1 gives an empty array.
            ReDim Preserve path(I)
            Return I
        End Function

        Private Sub PathWrong(ByRef length As Integer, ByVal path As PathVertex(), ByRef Sampler As MetroSampler6i)
            ' Counts the failure and cuts the path back to the last diffuse vertex at or before
            ' length (-1 if none), rewinding the sampler by the positions used since that vertex:
            ' vertex I = 7 with Sampler.i = 10 calls BackSteps(3). With PathWrongNoUse set,
            ' nothing changes.
            If Not PathWrongNoUse Then
                g_MSPathWrong += 1
                Dim lastDiffuse = -1
                For index As Integer = length To 0 Step -1
                    If path(index).RType = Ray.RayType.Diffuse Then
                        lastDiffuse = index
                        Exit For
                    End If
                Next
                length = lastDiffuse
                If length >= 0 Then
                    Sampler.BackSteps(Sampler.i - path(length).I)
                End If
            End If
        End Sub

        Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
            ' Weights each non-environment light by intensity * area * π; the first environment
            ' light gets the total of the others, so it weighs as much as all of them together.
            ' Intensity 1 with area 2 and intensity 2 with area 1 each give 2π, and the
            ' environment 4π. With zero total, the environment entries stay 0.
            Dim nLights = m_DirectLights.Count
            Dim lightPower(nLights - 1) As Single
            Dim maxArea As Single = 1
            Dim totalPower, maxPower As Single

            For Each light In m_DirectLights
                Dim area = light.objInstance.Shape.Area(light.objInstance)
                If area > maxArea Then
                    maxArea = area
                End If
            Next

            totalPower = 0
            maxPower = 0
            For index As Integer = 0 To nLights - 1
                Dim objInstance = m_DirectLights(index).objInstance
                If Not TypeOf objInstance Is BELSAZO.Instance.Environment Then
                    Dim intensity = CType(objInstance.Material, Material.Surface).LightMap.Intensity
                    lightPower(index) = CSng(intensity * objInstance.Shape.Area(objInstance) * Math.PI)
                    totalPower += lightPower(index)
                    maxPower = Math.Max(maxPower, lightPower(index))
                End If
            Next

            If totalPower > 0 Then
                For index As Integer = 0 To nLights - 1
                    If TypeOf m_DirectLights(index).objInstance Is BELSAZO.Instance.Environment Then
                        lightPower(index) = totalPower
                        Exit For
                    End If
                Next
            End If

            Return New Distribution.Distribution1D(lightPower, nLights)
        End Function

        Private Function GetDirectLightSample(ByRef CameraVertex As PathVertex, ByVal CameraSampler As MetroSampler6i, ByVal CameraVertexIndex As Integer, ByVal LightRay As LightRay) As PathVertex
            ' Next-event estimate at a camera vertex toward the same light chosen for the light
            ' path: samples a point (or direction for the environment), tests the shadow ray, and
            ' returns a Direct vertex whose Color is the unoccluded contribution and whose
            ' Sample.PDF holds a BRDF weight.
            Dim objRS = CameraVertex.objRenderSession
            Dim DirectVertex As New PathVertex
            Dim light = m_DirectLights(LightRay.ID)
            Dim objInstance = light.objInstance
            Dim objMaterial = light.objLightMaterial

            Dim objRSLight = objRS.Clone()
            objRSLight.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)
            Dim lightSamples As New Shape.RTSamples(1)

            ' Uses the sampler dimensions one past the vertex index, so vertex t reads value(t +
            ' 1).
            Dim SampleL = CameraSampler.value(CameraVertexIndex + 1)
            Dim lightColor As ColorF
            Dim lightDir As Point3D
            Dim lightPDF As Single
            Dim lPos, lNrm As Point3D
            Dim lPDF As Single

            If light.LightType = DirectLightType.Environment Then
                lightColor = CType(objInstance, BELSAZO.Instance.Environment).Sample_Li(SampleL.Direct, lightDir, lightPDF)
                lightDir = New Point3D(lightDir.X, lightDir.Z, -lightDir.Y)
                lightDir = objRS.Camera.Get_TransformNormal(lightDir)
                lightSamples.Samples(0) = New Shape.SampleType(lightDir * 2000000000, lightDir, lightPDF)
            Else
                Dim origin = objInstance.Get_OriginPoint(objRSLight.P)
                objInstance.Shape.Sample(origin, SampleL.Direct, lNrm, lPos, lPDF, objInstance, Nothing)
                Dim toLight = origin - lPos
                Dim dir = toLight.NormalizeFun()
                ' A light point facing away from the shaded point gives no sample, leaving
                ' lightSamples.Samples(0) as it was created.
                If lNrm.DOT(dir) > 0 Then
                    lPos = objInstance.Get_TransformPoint(lPos)
                    lNrm = objInstance.Get_TransformNormal(lNrm)
                    lightSamples.Samples(0) = New Shape.SampleType(lPos, lNrm, lPDF)
                End If
            End If

            DirectVertex.objRenderSession = objRSLight
            DirectVertex.Sample.PDF = 1
            DirectVertex.Sample.Sample = lightSamples.Samples(0).Sample

            If lightSamples.Samples(0).PDF > 0 Then
                Dim lightPoint = lightSamples.Samples(0).Sample
                Dim lightDistance As Single = 0
                Dim shadowRay As Ray

                If light.LightType = DirectLightType.Environment Then
                    shadowRay = Ray.GetRayByNewDirection(objRS.P, lightSamples.Samples(0).N, Ray.RayType.Direct)
                    lightDistance = 2000000000
                Else
                    shadowRay = Ray.GetRayDirectLight(objRS, lightPoint, lightDistance, Ray.RayType.Direct)
                End If

                Dim directLight As ColorF = RT_GetLightShadow(objRS, objInstance, shadowRay, lightDistance, objRS.Depth + 1, True)
                If directLight <> ColorF.Zero Then
                    DirectVertex.newRay = shadowRay

                    If light.LightType <> DirectLightType.Environment Then
                        Dim objRSSample = New RenderSession(lightPoint, lightSamples.Samples(0).N, objRS.N, objRS.V, objRS.Depth + 1, objRS.Viewport, objRS.Camera, objRS.Scene, objRS.Instance, objRS.Material, objRS.Ray, objRS.Sampler)
                        lightColor = objMaterial.LightMap.Get_Value(objRSSample)
                    End If

                    If lightColor <> ColorF.Zero Then
                        ' Contribution = shadow * |cos at light| * |cos at surface| / PDF * light
                        ' colour / π: 1 * 0.5 * 0.8 / 2 * 10 / π ≈ 0.64.
                        directLight = directLight * Math.Abs(lightSamples.Samples(0).N.DOT(shadowRay.D))
                        directLight = directLight * Math.Abs(objRSLight.N.DOT(shadowRay.D))
                        directLight /= lightSamples.Samples(0).PDF
                        directLight *= lightColor
                        directLight *= CSng(1 / Math.PI)
                    Else
                        directLight = ColorF.Zero
                    End If
                End If

                DirectVertex.Color += directLight
            End If

            Dim result = DirectVertex
            result.RType = Ray.RayType.Direct

            ' Sample.PDF, starting at 1, is multiplied by the camera vertex's diffuse BRDF average
            ' over |cos|, the same weight form as Get_BrdfDSamples; GetRTColor later multiplies
            ' Color by it.
            If result.Color <> ColorF.Zero AndAlso result.newRay IsNot Nothing AndAlso CameraVertex.oldRay IsNot Nothing Then
                Dim L As Point3D = -result.newRay.D
                Dim cosTheta = CameraVertex.objRenderSession.N.DOT(L)
                Dim brdfValue = BRDFD(CameraVertex.objRenderSession, CameraVertex.oldRay.D, L, CType(CameraVertex.objRenderSession.Material, Material.Surface).BRDFD).Average()
                result.Sample.PDF *= brdfValue / Math.Abs(cosTheta)
            End If

            Return result
        End Function

        Public Sub GetBRDFsCoefficients(ByVal objMatSurface As Material.Surface, ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As ColorF, ByRef ColorMapValue As ColorF, ByRef nSpecularComponents As Integer)
            ' Gets energy-preserving diffuse, specular and transmission coefficients, picks one
            ' lobe with the sampler's ChooseBxDF value, and applies Russian roulette after depth
            ' MaxDepth * DepthRRThreshold. The chosen coefficient is set to 1 and the others to 0;
            ' CoeffT is nonzero only for transmission.
            Dim extraA, extraB, transCoef, extraC, extraD As Single
            Dim extraColor As ColorF

            objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, extraA, extraB, transCoef, extraC, extraD, extraColor)

            Dim total = D + S + transCoef
            ' Coefficients summing past 1 are scaled down: 0.6, 0.6 and 0.3 sum to 1.5 and become
            ' 0.4, 0.4 and 0.2.
            If total > 1 Then
                total = 1 / total
                D = D * total
                S = S * total
                transCoef *= total
            End If

            Dim chosen As Single = 0
            Dim transmission = transCoef

            ' Counted before the lobe choice, so nSpecularComponents reflects the material rather
            ' than the sampled lobe; getDirectBidirectional uses it.
            If S > 0 Then
                nSpecularComponents = nSpecularComponents + 1
            End If
            If transmission > 0 Then
                nSpecularComponents = nSpecularComponents + 1
            End If

            Dim SampleRS = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
            Dim choose = SampleRS.ChooseBxDF

            ' With 0.4, 0.4 and 0.2, a ChooseBxDF of 0.5 picks specular and 0.95 transmission;
            ' when the coefficients sum below 1, values above the sum pick nothing.
            If choose < D Then
                bD = True
                bS = False
                bT = False
                S = 0
                chosen = D
                CoeffT = 0
                D = 1
            ElseIf choose < D + S Then
                bD = False
                bS = True
                bT = False
                D = 0
                chosen = S
                CoeffT = 0
                S = 1
            ElseIf choose < D + S + transmission Then
                bD = False
                bS = False
                bT = True
                D = 0
                S = 0
                chosen = transmission
                transmission = 1
                CoeffT = transmission
            Else
                bD = False
                bS = False
                bT = False
                D = 0
                S = 0
                CoeffT = 0
                chosen = 0
            End If

            ' With MaxDepth 10, depth 8 and chosen 0.4, chosen becomes 0.4 * 5 / 8 = 0.25, and the
            ' path ends when the RR value exceeds it.
            If chosen > 0 AndAlso (r_RenderSession.Depth > MaxDepth * DepthRRThreshold Or chosen <= 0) Then
                Dim rrFactor = CSng(CInt(MaxDepth * DepthRRThreshold) / r_RenderSession.Depth)
                chosen *= rrFactor

                If SampleRS.RR > chosen Then
                    bD = False
                    bS = False
                    bT = False
                    D = 0
                    S = 0
                    CoeffT = 0
                    chosen = 0
                End If
            End If
        End Sub

        Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.BaseBRDFD, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
            ' Samples the diffuse BRDF in a local frame from GetXDir and the normal, using the
            ' sampler's BSDF values at the session depth; the direction goes back to world space
            ' negated, and PDF is replaced by the BRDF average over |cos|, the weight GeneratePath
            ' multiplies into Alpha. A zero PDF stays zero.
            Dim normal = r_RenderSession.N
            Dim wo = -r_RenderSession.V
            Dim index As Integer = 0
            Dim uv As Point3D
            Dim xDir, yDir As Point3D
            Dim brdfValue, cosTheta As Single
            Dim rayDir = r_RenderSession.Ray.D

            xDir = v_BRDFS.GetXDir(r_RenderSession)
            yDir = normal * xDir

            r_RenderSession.wo = Point3D.WorldToLocal(wo, xDir, yDir, normal)

            Dim SampleRS = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
            uv.Y = SampleRS.BSDF.X
            uv.Z = SampleRS.BSDF.Y

            BrdfSamples.Samples(index) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(uv.Y, uv.Z))

            With BrdfSamples.Samples(index)
                If .PDF > 0 Then
                    .Sample = Point3D.LocalToWorld(.Sample, xDir, yDir, normal)
                    .Sample = -.Sample
                    cosTheta = normal.DOT(.Sample)
                    brdfValue = BRDFD(r_RenderSession, rayDir, .Sample * -1.0F, v_BRDFS).Average()
                    .PDF = brdfValue / Math.Abs(cosTheta)
                Else
                    .PDF = 0
                End If
            End With
        End Sub

        Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.iBRDFS, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
            ' Samples a specular or transmission lobe when the view lies on the normal's side,
            ' else returns PDF 0, which GeneratePath treats as a failed sample. PDF becomes BRDF *
            ' |cos| / PDF; V and L are restored after the evaluation.
            Dim normal = r_RenderSession.N
            Dim wo = r_RenderSession.V
            Dim uv As Point3D

            If normal.DOT(wo) > 0 Then
                Dim xDir = v_BRDFS.GetXDir(r_RenderSession)
                Dim yDir = normal * xDir

                r_RenderSession.wo = Point3D.WorldToLocal(wo, xDir, yDir, normal)

                Dim brdfValue, cosTheta As Single
                Dim SampleRS = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
                uv.Y = SampleRS.BSDF.X
                uv.Z = SampleRS.BSDF.Y

                BrdfSamples.Samples(0) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(uv.Y, uv.Z))

                With BrdfSamples.Samples(0)
                    If .PDF > 0 Then
                        .Sample = Point3D.LocalToWorld(.Sample, xDir, yDir, normal)
                        cosTheta = normal.DOT(.Sample)

                        Dim oldV = r_RenderSession.V
                        r_RenderSession.V = wo
                        Dim oldL = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1.0F
                        brdfValue = v_BRDFS.BRDFS(r_RenderSession).Average()
                        r_RenderSession.V = oldV
                        r_RenderSession.L = oldL

                        .PDF = brdfValue * Math.Abs(cosTheta) / .PDF
                    Else
                        .PDF = 0
                    End If
                End With
            Else
                BrdfSamples.Samples(0).PDF = 0
            End If
        End Sub

        Private Shared Sub Sample02(ByVal n As UInteger, ByVal scramble As UInteger(), ByRef sample As Single())
            ' Fills a scrambled (0,2) pair for index n: van der Corput in the first dimension,
            ' Sobol in the second.
            sample(0) = VanDerCorput(n, scramble(0))
            sample(1) = Sobol2(n, scramble(1))
        End Sub

        Private Shared Function VanDerCorput(ByVal n As UInteger, ByVal scramble As UInteger) As Single
            ' Reverses the 32 bits of n by swapping halves, bytes, nibbles, pairs and single bits,
            ' XORs the scramble, and keeps the top 24 bits over 2^24, capped below 1. Ignoring the
            ' scramble, n = 1 gives 0.5 and n = 2 gives 0.25.
            n = (n << 16) Or (n >> 16)
            n = CUInt(((n And &HFF00FF) << 8) Or ((n And &HFF00FF00) >> 8))
            n = CUInt(((n And &HF0F0F0F) << 4) Or ((n And &HF0F0F0F0) >> 4))
            n = CUInt(((n And &H33333333) << 2) Or ((n And &HCCCCCCCC) >> 2))
            n = CUInt(((n And &H55555555) << 1) Or ((n And &HAAAAAAAA) >> 1))
            n = n Xor scramble
            Return Math.Min(((n >> 8) And &HFFFFFFUL) / 16777216.0F, 0.99999994F)
        End Function

        Private Shared Function Sobol2(ByVal n As UInteger, ByVal scramble As UInteger) As Single
            ' XORs a direction number into the scramble for each set bit of n, starting at the top
            ' bit and updating v ^= v >> 1 per bit; ignoring the scramble, n = 1 gives 0.5, n = 2
            ' gives 0.75 and n = 3 gives 0.25.
            Dim v As UInteger = &H80000000UI
            While n <> 0UL
                If (n And 1UL) <> 0UL Then
                    scramble = scramble Xor v
                End If
                n >>= 1
                v = v Xor (v >> 1)
            End While
            Return Math.Min(((scramble >> 8) And &HFFFFFFUL) / 16777216.0F, 0.99999994F)
        End Function

        Private _TwoStage As Boolean = False

        ''' <summary>
        ''' Enables the low-resolution importance pass in Precalc and the importance division in the
        ''' bootstrap and in GetMetroSamples.
        ''' </summary>
        Public Property TwoStage As Boolean
            Get
                Return _TwoStage
            End Get
            Set(value As Boolean)
                _TwoStage = value
            End Set
        End Property

        ''' <summary>
        ''' Number of low-resolution passes averaged into the importance image.
        ''' </summary>
        Private MetroTwoStageNCount As Integer = 128

        ''' <summary>
        ''' Divisor between full and low resolution in the two-stage pass.
        ''' </summary>
        Private MetroTwoStageResize As Integer = 16

        Private _TwoStageDebug As Boolean = False

        Public Property TwoStageDebug As Boolean
            Get
                Return _TwoStageDebug
            End Get
            Set(value As Boolean)
                _TwoStageDebug = value
            End Set
        End Property

        ''' <summary>
        ''' Radius 2 gives a 5 by 5 Gaussian window; with deviation 0.5 the centre weight is 1 / (2π
        ''' * 0.25) ≈ 0.64 and a direct neighbour gets e^-2 of that, about 0.086.
        ''' </summary>
        Private MetroTwoStageGaussianRadius As Integer = 2

        Private MetroTwoStageGaussianDev As Single = 0.5


        ''' <summary>
        ''' Full-resolution importance, row-major X + Y * width; read by the tone bootstrap and
        ''' GetMetroSamples.
        ''' </summary>
        Private m_imgTwoStage As Single()
        Private TwoStageScreenSize As Point2D

        Private Function ImgBifilterPixel(ByRef arImg As Single(), ByVal picSize As Point2D, ByRef pUV As PointF2D) As Single

            ' Bilinear lookup that rounds to the nearest pixel and takes its neighbour on the side
            ' of the point: x = 2.3 blends columns 2 and 3 at 0.7 and 0.3, x = 2.7 blends column 3
            ' at 0.7 with column 2 at 0.3. As the point is clamped to the image and the neighbour
            ' lies toward it, every read stays inside.
            Dim iFirstStageX As Single = pUV.X
            Dim iFirstStageY As Single = pUV.Y

            iFirstStageX = Clamp(iFirstStageX, 0, picSize.X - 1)
            Dim Y = Clamp(iFirstStageY, 0, picSize.Y - 1)

            Dim Risultato, Risultato2, Risultato3, Risultato4 As Single

            Dim iX0 As Integer = CInt(iFirstStageX)
            Dim iXI2 As Integer

            Dim iDeltaX As Single = iFirstStageX - iX0

            iXI2 = iX0 + Math.Sign(iDeltaX)
            iDeltaX = System.Math.Abs(iDeltaX)

            Dim iDeltaXI1 As Single = 1 - iDeltaX

            Dim iY0 As Integer = CInt(Y)
            Dim iYI1 As Integer

            Dim iDeltaY As Single = Y - iY0

            iYI1 = iY0 + Math.Sign(iDeltaY)
            iDeltaY = System.Math.Abs(iDeltaY)

            Dim iDeltaYI1 As Single = 1 - iDeltaY

            ' A zero offset on one axis collapses to a linear blend on the other, and on both to
            ' the single nearest pixel.
            If iDeltaX = 0.0 Or iDeltaY = 0.0 Then
                If iDeltaX = 0.0 And Not iDeltaY = 0.0 Then
                    Risultato4 = 0.0F
                    Risultato3 = iDeltaY
                    Risultato2 = 0.0F
                    Risultato = iDeltaYI1
                ElseIf Not iDeltaX = 0.0 And iDeltaY = 0.0 Then
                    Risultato4 = 0.0F
                    Risultato3 = 0.0F
                    Risultato2 = iDeltaX
                    Risultato = iDeltaXI1

                Else
                    Risultato4 = 0.0F
                    Risultato3 = 0.0F
                    Risultato2 = 0.0F
                    Risultato = 1.0F
                End If
            Else

                Risultato4 = iDeltaX * iDeltaY
                Risultato3 = iDeltaXI1 * iDeltaY
                Risultato2 = iDeltaX * iDeltaYI1
                Risultato = iDeltaXI1 * iDeltaYI1
            End If
            Return Risultato * ImgGetValue(arImg, picSize, iX0, iY0) +
                        Risultato2 * ImgGetValue(arImg, picSize, iXI2, iY0) +
                        Risultato3 * ImgGetValue(arImg, picSize, iX0, iYI1) +
                        Risultato4 * ImgGetValue(arImg, picSize, iXI2, iYI1)
        End Function


        Private Function ImgGetValue(ByRef arImg As Single(), ByVal picSize As Point2D, ByVal X As Integer, ByVal Y As Integer) As Single
            ' Row-major index X + Y * width.
            Return arImg(X + Y * picSize.X)
        End Function

        Private Function imgGaussPixel(ByRef arOrigImg As Single(), ByVal picOriginSize As Point2D, ByRef pDestUV As Point2D) As Single

            ' Sums a Gaussian-weighted window around the pixel; an offset falling outside on an
            ' axis is mirrored to the other side, and taps still outside are skipped. The weights
            ' are not divided by their total, so the sum is returned as it is.
            Dim originX As Single = pDestUV.X
            Dim originY As Single = pDestUV.Y


            Dim iX0 As Integer = CInt(System.Math.Floor(originX))
            Dim iY0 As Integer = CInt(System.Math.Floor(originY))

            iX0 = Clamp(iX0, 0, picOriginSize.X - 1)
            iY0 = Clamp(iY0, 0, picOriginSize.Y - 1)

            Dim sum As Single = 0

            For iY As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
                For iX As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius

                    Dim origImgX = iX0 + iX
                    Dim origImgY = iY0 + iY

                    If origImgX < 0 Or origImgX >= picOriginSize.X Then
                        origImgX = iX0 - iX
                    End If

                    If origImgY < 0 Or origImgY >= picOriginSize.Y Then
                        origImgY = iY0 - iY
                    End If

                    If origImgX < 0 Or origImgX >= picOriginSize.X Or origImgY < 0 Or origImgY >= picOriginSize.Y Then
                        Continue For
                    End If

                    Dim wt As Single = 1 / (2 * Math.PI * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev) * Math.Exp(-(iX * iX + iY * iY) / (2 * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev))
                    Dim buff As Single = arOrigImg(origImgX + origImgY * picOriginSize.X)

                    sum += wt * buff

                Next
            Next

            Return sum
        End Function
#End Region


        Public Structure HaltonPresetsType
            Implements Properties.Presets.iPresets

            ''' <summary>
            ''' Couples a preset with a per-pixel sample count: the preset setter fixes counts of
            ''' 10, 100, 1000 or 10000 and leaves Custom's count, while the count setter clamps to
            ''' 1..10000 and rederives the preset, so setting 100 reports Medium.
            ''' </summary>
            Private m_Presets As HaltonPresets
            Private m_NumSamples As Integer

            Public MaxVariance As Single

            Public Sub New(ByVal v_Presets As HaltonPresets)
                Presets = v_Presets
            End Sub

            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                ' The preset argument is replaced by the one derived from v_NumSamples, and the
                ' count is not clamped here: (Custom, 100) becomes Medium, (Medium, 32) becomes
                ' Custom.
                m_Presets = v_Presets
                m_NumSamples = v_NumSamples

                m_Presets = GetHaltonPresets()
            End Sub

            <Browsable(False), Properties.PresetsEnum()>
            Public Property Presets As HaltonPresets
                Get
                    Return m_Presets
                End Get
                Set(value As HaltonPresets)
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
                Set(value As Integer)
                    m_NumSamples = Clamp(value, 1, 10000)

                    m_Presets = GetHaltonPresets()
                End Set
            End Property

            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
                ' Applies the preset passed in and returns a new value built from the resulting
                ' preset and count.
                Presets = v_Valore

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

            Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
                ' Labels the value Custom with its count, whatever the preset.
                Return "Custom " & m_NumSamples.ToString()
            End Function
        End Structure

        Public Structure PathVertex
            ''' <summary>
            ''' One path vertex: its session, the lobe sample whose PDF holds a weight, incoming and
            ''' outgoing rays, throughput Alpha, the sampler position I, and the direct
            ''' contributions attached by Lpath or Lbidir.
            ''' </summary>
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

            Public Sub New(ByVal v_PathVertex As PathVertex)
                ' Copies only the session and both rays; every other field starts at its default,
                ' which GetDirectLightSample builds on.
                objRenderSession = v_PathVertex.objRenderSession
                newRay = v_PathVertex.newRay
                oldRay = v_PathVertex.oldRay
            End Sub

            Public Sub New(ByVal v_objRenderSession As RenderSession)
                objRenderSession = v_objRenderSession
            End Sub

            Public Function getVertexColor() As ColorF
                ' Computes the vertex colour once and caches it in VertexColor; a zero result is
                ' recomputed on the next call. Reflections multiply the specular colour by the
                ' sample weight; refraction has no case and returns the cached value, initially
                ' zero.
                If Not (VertexColor <> ColorF.Zero) Then
                    Select Case RType
                        Case Ray.RayType.Diffuse
                            Dim diffuseColor = objRenderSession.Instance.Material.ColorMap.Get_Value(objRenderSession)
                            VertexColor = diffuseColor
                        Case Ray.RayType.Reflect
                            Dim specularColor = CType(objRenderSession.Instance.Material, Material.Surface).SpecularColorMap.Get_Value(objRenderSession)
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
                ' Derived from RType; GeneratePath stores the sampled flags in SpecularBounce2
                ' instead.
                Return RType = Ray.RayType.Reflect Or RType = Ray.RayType.Refraction
            End Function
        End Structure

        Public Enum HaltonPresets
            ''' <summary>
            ''' Custom is -1; the others match the presets whose counts the Presets setter assigns.
            ''' </summary>
            Custom = -1
            Low = 0
            Medium = 1
            High = 2
            SuperHigh = 3
        End Enum

        Public Structure LightRay
            ''' <summary>
            ''' The light chosen for a path: ID indexes m_DirectLights, PDFChoose is the reciprocal
            ''' of the selection probability, PDF the starting point's PDF, and Ray and Color the
            ''' emitted ray and radiance.
            ''' </summary>
            Public ID As Integer
            Public Ray As Ray
            Public PDFChoose As Single
            Public PDF As Single
            Public Color As ColorF
            Public Instance As BELSAZO.Instance.BaseInstance
        End Structure

        Protected m_Quality As HaltonPresetsType


        Public Enum Filters
            None
            CatmullRom
            MitchellNetravali
            Lanczos
        End Enum

        ''' <summary>
        ''' Built in Precalc from light powers; GenerateLightSubpath samples it to choose a light.
        ''' </summary>
        Private m_lightDistribution As Distribution.Distribution1D

        Protected m_Filter As Filters

        ''' <summary>
        ''' Entry i holds the filter value at i / 10000; DrawSamples hands the table to AddValue.
        ''' </summary>
        Public m_arFilter As Single()

        <Browsable(False)>
        Public Property Filter As Filters
            Get
                Return m_Filter
            End Get
            Set(value As Filters)
                ' Setting the filter rebuilds m_arFilter at once, so the array must already be
                ' allocated.
                m_Filter = value
                PrecalcFilter()
            End Set
        End Property


        Private Sub PrecalcFilter()


            For i As Integer = 0 To 10000
                m_arFilter(i) = ApplyFilters(i / 10000)
            Next
        End Sub

        Private Function ApplyFilters(ByVal X As Single) As Single
            ' X in [0, 1] is doubled to [0, 2] for every filter except None. Catmull-Rom gives 1
            ' at 0 and 0 at input 0.5; Mitchell-Netravali gives 32/36 ≈ 0.89 at 0 and 0 at input
            ' 1; Lanczos gives 1 at 0 and sin(1) * sin(3) / 3 ≈ 0.040 at input 0.5.
            Dim Radiance As Single

            Select Case m_Filter

                Case Filters.CatmullRom
                    X *= 2
                    If (X < -2.0F) Then
                        Radiance = 0
                    ElseIf (X < -1.0F) Then
                        Radiance = 0.5 * (4.0F + X * (8.0F + X * (5.0F + X)))
                    ElseIf (X < 0.0F) Then
                        Radiance = 0.5 * (2.0F + X * X * (-5.0F - 3.0F * X))
                    ElseIf (X < 1.0F) Then
                        Radiance = 0.5 * (2.0F + X * X * (-5.0F + 3.0F * X))
                    ElseIf (X < 2.0F) Then
                        Radiance = 0.5 * (4.0F + X * (-8.0F + X * (5.0F - X)))
                    End If

                Case Filters.MitchellNetravali


                    X *= 2
                    If (X > 1.0F) Then
                        Radiance = (-(7.0F / 3.0F) * X * X * X + 12.0F * X * X - 20.0F * X + 32.0F / 3.0F) * (1 / 6)
                    Else
                        Radiance = (7.0F * X * X * X - 12.0F * X * X + 32.0F / 6.0F) * (1 / 6)
                    End If

                Case Filters.Lanczos

                    X *= 2
                    Dim sinc_X As Single
                    Dim sinc_tX As Single
                    Dim lanczos As Single

                    If X = 0 Then
                        sinc_tX = 1.0F
                        sinc_X = 1.0F
                    Else
                        sinc_tX = CSng(Math.Sin(X * 3) / (X * 3))
                        sinc_X = CSng(Math.Sin(X) / X)
                    End If

                    lanczos = sinc_X * sinc_tX

                    Radiance = lanczos

                Case Filters.None
                    'Modulates with the mean filter function ("box filter")
                    Radiance = 1.0F
            End Select

            Return Radiance

        End Function

        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim Schema As XML.SchemaType

            ' Registers the MonteCarlo v1.3 schema with its inner schemas, loaded through the
            ' resource manager, followed by the v1.2 set whose entries pass Nothing as resource
            ' manager.
            Schema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, "")

            Schema.InnerSchemas = New List(Of XML.SchemaType)

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))

            Schemas.Add(Schema)

            ' ''************Previous schemas*************
            Schema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", Nothing, 1.2, "")

            Schema.InnerSchemas = New List(Of XML.SchemaType)

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1, ""))

            Schemas.Add(Schema)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            ' Adds nothing beyond the base attributes; ReadAttributes does the same.
            MyBase.WriteAttributes(Attributes)

        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            MyBase.ReadAttributes(Attributes)

        End Sub

        <Browsable(False)>
        Public ReadOnly Property SamplePerPixel As Integer Implements iMetropolis.SamplePerPixel
            Get
                ' Whole samples per pixel completed, advanced by DrawSamples at each buffer
                ' refresh.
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
                ' Fixed False for this engine.
                Return False
            End Get
        End Property

    End Class
End Namespace
