' Renders an image with Metropolis light transport on top of the MonteCarlo engine. Precalc
' prepares shared state in a fixed order: the light list and light-selection distribution, an
' optional direct-light prepass by a nested engine, the optional two-stage luminance map, a tone
' factor bootstrapped from Halton-placed paths, and the per-render counters. After that,
' getNextSamples hands out sample counts per task, RenderSamples runs Markov chains whose steps
' come from GetMetroSamples, and DrawSamples splats the weighted results into the viewport's
' multichannel buffer and rescales it. Each step calls pathl, which builds camera and light
' subpaths with GeneratePath driven by two MetroSampler6i streams, attaches light with Lpath or
' Lbidir, and collapses the vertices in GetRTColor. Worker threads share m_SampleIndex, the done
' counters and m_ParametersForScreen, which are updated through Interlocked calls or a SyncLock.
Namespace Engine.Render

    ''' <summary>
    ''' The state built in Precalc (tone factor, light distribution, clip area, two-stage map, pass
    ''' permutations) is read by every later worker call. Precalc must therefore run before
    ''' getNextSamples, RenderSamples or DrawSamples.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Class MetropolisML8b
        Inherits MonteCarlo
        Implements IMetropolis

        ''' <summary>
        ''' Reset in Precalc, and advanced by DrawSamples each time the finished chain starts reach
        ''' one more whole sample per pixel. SamplePerPixel reports it.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property Status As Engine.AA.Sampling.RTStatus

        ''' <summary>
        ''' Exposed to callers through the SaveBackUp property of the Metropolis interface.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property SaveHDRBackUp As Boolean = True

        ''' <summary>
        ''' Only RandomWalk takes this as a parameter. In Radiance mode a ray that hits nothing
        ''' still adds an escape vertex; in Importance mode it does not.
        ''' </summary>
        Private Enum TransportMode
            Radiance = 0
            Importance = 1
        End Enum

        ''' <summary>
        ''' Set to True while the two-stage and tone bootstrap loops in Precalc run, and reset
        ''' afterwards. The code shown only writes it.
        ''' </summary>
        Private m_BootStrap As Boolean = False

        ''' <summary>
        ''' Every default is applied through Initialize, so a new engine and one reset with Clear
        ''' start from the same settings.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Order matters here. m_arFilter must be allocated before Filter is assigned, because the
        ''' Filter setter fills it through PrecalcFilter. MaxDepth = 10 also sets the derived sizes:
        ''' m_MaxDepth2 = CInt(12.5) = 12 (VB rounds halves to even), and m_MaxSamples = 72.
        ''' </summary>
        Private Sub Initialize()
            Try

                m_Sampling = MonteCarlo.Sampling.Custom

                MaxDepth = 10

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'MAIN SETTINGS
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                m_DirectLight = New DirectLightAttributes

                Me.m_colInConnection.Remove("AAEngine")

                ' The one-argument preset constructor goes through the Presets setter, so Medium
                ' gives NumSamples = 100. That value later fixes the total sample budget and the
                ' tone factor divisor.
                Me.m_Quality = New HaltonPresetsType(HaltonPresets.Medium)

                ' ReDim with upper bound 10000 gives 10001 entries, matching the inclusive 0 to
                ' 10000 loop in PrecalcFilter.
                ReDim m_arFilter(10000)
                Filter = Filters.MitchellNetravali

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Status
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Status = New Engine.AA.Sampling.RTStatus

                ' The fraction of the screen's pixel count used as bootstrap paths for the tone
                ' factor. For 640x480 = 307200 pixels, 0.25 gives 76800 paths.
                ToneMapPercSamples = 0.25

                ' In GetMetroSamples a large step (a fresh screen position) is taken when
                ' RandUnit() < 0.3, so chains average about 1 / 0.3 ≈ 3.3 steps per chain start.
                ' RenderSamples sizes its result buffer with Ceiling(1 / LargeProb) = 4.
                LargeProb = 0.3

                Reset()
            Catch ex As System.Exception
                ' Any failure during setup is rewrapped in the engine's own exception type and
                ' rethrown, so a half-initialised engine is never returned silently.
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clear runs the base reset and then Initialize again. Quality, filter, LargeProb, tone
        ''' settings and MaxDepth are therefore all back to their defaults afterwards.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        <System.ComponentModel.Browsable(False)> ReadOnly Property MSRayErrors As Integer
            Get
                Return g_MSRayErrors
            End Get
        End Property

#Region "Inherited method from BaseRenderEngine"

        <System.ComponentModel.Browsable(False)> Public Overrides Property AAEngine() As Engine.AA.BaseAAEngine
            Get
                Return MyBase.AAEngine
            End Get
            Set(ByVal value As Engine.AA.BaseAAEngine)
                MyBase.AAEngine = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property Diffusion() As ChannelAttributes
            Get
                Return m_Diffusion
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property Reflection() As ChannelAttributes
            Get
                Return m_Reflection
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property ReflectionInternal() As ChannelAttributes
            Get
                Return m_ReflectionInternal
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property Refraction() As ChannelAttributes
            Get
                Return m_Refraction
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public Overrides ReadOnly Property [Shadows]() As ChannelAttributes
            Get
                Return m_Shadows
            End Get
        End Property

        ''' <summary>
        ''' Read by GetRTColor: when True, a diffuse vertex followed by another diffuse vertex has
        ''' beta multiplied by that next vertex's BRDF value.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Public Overrides Property Mutual() As Boolean = False

        <System.ComponentModel.Browsable(False)> Public Overrides Property PDFTryDirect() As Integer = 100

        <System.ComponentModel.Browsable(False)> Public Overrides Property NoCausticByDiffusion() As Boolean
            Get
                Return m_NoCausticByDiffusion
            End Get

            Set(ByVal value As Boolean)
                m_NoCausticByDiffusion = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> Public Overrides Property AdjustSampleByIntensity() As Boolean
            Get
                Return m_AdjustSampleByIntensity
            End Get

            Set(ByVal value As Boolean)
                m_AdjustSampleByIntensity = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Forwards to the inherited depth-of-field settings. When it is on, GenerateCameraSubpath
        ''' builds the primary ray with Get_DOFSample from the camera sampler's lens value in slot
        ''' 0.
        ''' </summary>
        Property DepthOfField() As Boolean
            Get
                Return m_DepthOfField.Enable
            End Get
            Set(ByVal value As Boolean)
                m_DepthOfField.Enable = value
            End Set
        End Property

        ''' <summary>
        ''' Russian roulette in GetBRDFsCoefficients applies only when the vertex depth is greater
        ''' than MaxDepth * 0.5. With MaxDepth 10 it starts at depth 6.
        ''' </summary>
        Private Property DepthRRThreshold As Single = 0.5F

        ''' <summary>
        ''' When True, GenerateLightSubpath traces a real light subpath and pathl combines the two
        ''' paths with Lbidir. When False, the light subpath length is 0 and only Lpath's light
        ''' samples are attached.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property Bidirectional As Boolean = True

        <System.ComponentModel.Browsable(False)> Property CoeffReduceIndirect As Single = 0.2F

        ''' <summary>
        ''' The setter clamps to 0 to 100 and derives both sampler sizes from the clamped value. For
        ''' MaxDepth 3: 3 * 1.25 = 3.75 gives m_MaxDepth2 = 4 and m_MaxSamples = 24. m_MaxDepth2
        ''' sizes every MetroSampler6i created here.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Overridable Property MaxDepth As Integer
            Get
                Return m_MaxDepth
            End Get
            Set(value As Integer)
                m_MaxDepth = Clamp(value, 0, 100)
                m_MaxSamples = CInt(m_MaxDepth * 1.25) * 6
                m_MaxDepth2 = CInt(m_MaxDepth * 1.25)
            End Set
        End Property
        Private m_MaxDepth As Integer
        Private m_MaxDepth2 As Integer
        Private m_MaxSamples As Integer

        ''' <summary>
        ''' Copied in Precalc after its right and bottom edges were decremented, and passed to every
        ''' MetroSampler6i this engine creates.
        ''' </summary>
        Protected m_RTClipArea As ClipArea

#Region "Render Session"

        ''' <summary>
        ''' Set only on the nested engine used for a Metropolis direct-light prepass. GeneratePath
        ''' then ends a path right after its first diffuse vertex unless that vertex is an emitter.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property DirectMetropolis As Boolean = False

        ''' <summary>
        ''' Every step reads the one before, so the order is fixed: lights and distribution,
        ''' optional prepass, ResetMetropolis, optional two-stage map, tone bootstrap, then a second
        ''' ResetMetropolis and the counters. Whenever bInRendering turns True the method returns at
        ''' once and leaves the later steps undone.
        ''' </summary>
        Public Overrides Sub Precalc(v_RTParameters As Scene.RT_Parameters)
            MyBase.Precalc(v_RTParameters)

            g_Time_CheckPolyIntersect = New Stopwatch()
            g_Time_Traversal = New Stopwatch()
            g_Time_Shader = New Stopwatch()

            g_MSPathWrong = 0
            Dim bInRendering As Boolean = False

            Dim vp As Viewport = v_RTParameters.ViewPort
            Dim clClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea

            ' Turns the right and bottom edges into inclusive last indices, so the For ... To
            ' loops over the clip area below stay inside it.
            clClipArea.Right -= 1
            clClipArea.Down -= 1

            ' Both factors are converted to ULong before multiplying, so the pixel count is not
            ' formed in Integer arithmetic.
            Dim TotalPixels As ULong = CULng(vp.ScreenSize.X) * CULng(vp.ScreenSize.Y)

            Dim l_Samples As Long = m_Quality.NumSamples

            'COMPUTA LE LUCI DIRETTE
            m_DirectLights = GetDirectLights(v_RTParameters)

            'si calcola LightDistribution
            m_lightDistribution = Me.ComputeLightSamplingCDF

            ' The prepass renders direct light once with a nested engine. Its output channels are
            ' kept as direct-light channels, and the Metropolis stages below then skip the light
            ' those channels already hold.
            If m_DirectLight.Type <> DirectType.none Then
                'se esiste almeno una luce diretta allora si calcolano le luci
                If m_DirectLight.Type = DirectType.MonteCarlo Then

                    ' A plain MonteCarlo engine with diffusion depth 0, so it follows no diffuse
                    ' bounces. Reflection, internal reflection, refraction and shadows go down to
                    ' m_MaxDepth with 3 samples each and bounce quality 0.1.
                    Dim MM_DirectLight As New MonteCarlo

                    'IMPOSTAZIONI PER NON CALCOLARE CAUSTICHE E GLOBAL ILLUMINATION CON IL DIFFUSO
                    MM_DirectLight.Diffusion.MaxDepth = 0
                    'SE NON SI METTONO I MAXSAMPLES CON 1 PER CANALE SI ROMPE
                    MM_DirectLight.Reflection.MaxDepth = m_MaxDepth
                    CType(MM_DirectLight.Reflection, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(MM_DirectLight.Reflection, ChannelAttributes_MC).MaxSamples = 3
                    MM_DirectLight.ReflectionInternal.MaxDepth = m_MaxDepth
                    CType(MM_DirectLight.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(MM_DirectLight.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3
                    MM_DirectLight.Refraction.MaxDepth = m_MaxDepth
                    CType(MM_DirectLight.Refraction, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(MM_DirectLight.Refraction, ChannelAttributes_MC).MaxSamples = 3
                    MM_DirectLight.TransmissionShadow = False
                    MM_DirectLight.Shadows.MaxDepth = m_MaxDepth
                    CType(MM_DirectLight.Shadows, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(MM_DirectLight.Shadows, ChannelAttributes_MC).MaxSamples = 3

                    If DepthOfField Then
                        MM_DirectLight.DepthOfField.MaxDepth = m_MaxDepth
                        MM_DirectLight.DepthOfField.Samples = 3
                        MM_DirectLight.DepthOfField.Enable = True

                    End If

                    MM_DirectLight.EnvironmentHowLight = Me.EnvironmentHowLight
                    MM_DirectLight.EnvMap = EnvMap

                    MM_DirectLight.CanRenderLightScanline = False

                    ' A Halton anti-aliasing sampler with a Custom preset of DirectLight.Samples
                    ' samples per pixel (32 by default) drives the nested pass.
                    Dim mt = New Engine.AA.Sampling
                    mt.Quality = New Engine.AA.Sampling.HaltonPresetsType(Engine.AA.Sampling.HaltonPresets.Custom, Me.m_DirectLight.Samples)
                    mt.Type = Engine.AA.Sampling.SamplingType.Halton
                    MM_DirectLight.AAEngine = mt

                    ' The nested engine is wrapped in new render parameters that keep the scene
                    ' and viewport, and it is rendered to completion here, before any Metropolis
                    ' work.
                    Dim l_RTParameters = New Scene.RT_Parameters(v_RTParameters, CType(MM_DirectLight, BaseRenderEngine))
                    Try
                        v_RTParameters.Scene.RunRendering(l_RTParameters, bInRendering)
                    Catch ex As System.Exception
                        ' A failure in the prepass is logged rather than thrown. bInRendering is
                        ' set and rendering is stopped, so the check below makes Precalc return.
                        BELSAZO.Exception.Exception.ErrorLog(ex)
                        bInRendering = True
                        v_RTParameters.Rendering = False
                    End Try
                    MM_DirectLight.EnvMap = Nothing
                    MM_DirectLight.Dispose()

                    MM_DirectLight = Nothing

                    '' Metropolis as first renderer but only direct light
                ElseIf m_DirectLight.Type = DirectType.Metropolis Then
                    ' A nested MetropolisML8b gets its own DirectLight from Initialize, whose Type
                    ' is none. Its Precalc therefore starts no prepass of its own, while
                    ' DirectMetropolis limits its paths to the first diffuse hit.
                    Dim secondMM = New MetropolisML8b()
                    secondMM.DirectMetropolis = True
                    secondMM.Quality = New MetropolisML8b.HaltonPresetsType(HaltonPresets.Custom, Me.m_DirectLight.Samples)
                    secondMM.DepthOfField = Me.DepthOfField
                    secondMM.TwoStage = Me.TwoStage
                    secondMM.MaxDepth = Me.MaxDepth
                    secondMM.EnvironmentHowLight = Me.EnvironmentHowLight
                    secondMM.EnvMapMipMap = Me.EnvMapMipMap
                    secondMM.EnvMap = EnvMap
                    Dim secondParams = New Scene.RT_Parameters(v_RTParameters, CType(secondMM, BaseRenderEngine))

                    Try
                        v_RTParameters.Scene.RunRendering(secondParams, bInRendering)
                    Catch ex As System.Exception
                        BELSAZO.Exception.Exception.ErrorLog(ex)
                        bInRendering = True
                        v_RTParameters.Rendering = False
                    End Try
                    secondMM.EnvMap = Nothing
                    secondMM.Dispose()
                    secondMM = Nothing

                End If

                ' bInRendering is passed by reference to RunRendering and may also be set by the
                ' catch blocks above. When it is True, the Metropolis stages are not prepared.
                If bInRendering Then Exit Sub

                ' The five HDR channels written by the prepass are copied before ResetBuffer
                ' clears the channels. They are then installed as the direct-light channels.
                Dim tmpO As Drawing.HDR = New Drawing.HDR(v_RTParameters.Channels.OpacityChannelHDR)
                Dim tmpD As Drawing.HDR = New Drawing.HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                Dim tmpS As Drawing.HDR = New Drawing.HDR(v_RTParameters.Channels.SpecularChannelHDR)
                Dim tmpE As Drawing.HDR = New Drawing.HDR(v_RTParameters.Channels.EmissionChannelHDR)
                Dim tmpLT As Drawing.HDR = New Drawing.HDR(v_RTParameters.Channels.TransmissionChannelHDR)

                v_RTParameters.Channels.ResetBuffer(New System.Drawing.Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)

                v_RTParameters.Channels.SetDirectLightChannels(tmpO, tmpD, tmpS, tmpE, tmpLT)

                'qui si dovrebbe aggiungere tutto nel BufferEmission e si va
                For y = clClipArea.Top To clClipArea.Down
                    For x = clClipArea.Left To clClipArea.Right
                        vp.Multichannel.RefreshValue(x, y, 1.0F, 1, False)
                    Next
                Next
                vp.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)
                'NB 27/6/2012
                'forza una conversione
                'dopo saranno messi nella scanline con normalizzazione?
                vp.Get_ImageBuffer()

                ' Processes pending window messages so the interface can repaint and respond
                ' during the long setup.
                System.Windows.Forms.Application.DoEvents()

            End If

            'reset Metropolis random arrays
            ResetMetropolis(vp.ScreenSize.X, vp.ScreenSize.Y)

            m_RTClipArea = clClipArea

            Dim picSize As Point2D

            ' The two-stage map is built only when there is no prepass. It estimates luminance on
            ' a grid reduced by MetroTwoStageResize in each axis: a 640x480 screen with resize 10
            ' gives 64x48 cells.
            If (Me.TwoStage = True) And m_DirectLight.Type = DirectType.none Then

                'calcola PRECALC
                'SCENDE LE ALTRE VARIABILI MOLTICANALE ETC
                picSize = v_RTParameters.ViewPort.ScreenSize

                'MODIFICA CAMERA
                Me.TwoStageScreenSize = New Point2D(CInt(picSize.X / Me.MetroTwoStageResize), CInt(picSize.Y / Me.MetroTwoStageResize))

                ' The camera projects to the coarse size until the matching
                ' RefreshProjectionMatrix(picSize) further down, so every path traced in between
                ' uses coarse screen coordinates.
                vp.Camera.RefreshProjectionMatrix(TwoStageScreenSize)

                ' Indexed as x + y * width. The VB upper bound X * Y leaves one spare entry at the
                ' end.
                Dim img(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single
                Me.m_BootStrap = True

                Dim tmpLargeProb = LargeProb

                Dim totSamples As Single = 1.0F / MetroTwoStageNCount

                Dim numImageSample As Integer()
                ReDim numImageSample(TwoStageScreenSize.X * TwoStageScreenSize.Y)

                v_RTParameters.Scene.PrecalcRaytracing(0, "TwoStage", -1, bInRendering)
                If bInRendering Then Exit Sub

                Dim imagesample As Integer = 0
                ' MetroTwoStageNCount passes each fire width * height paths at Halton positions
                ' (bases 2 and 3) scaled to 0 .. size - 1. Cells therefore collect uneven hit
                ' counts, which the mean below corrects. With 64x48 and 128 passes, 393216 paths
                ' are traced.
                For s As Integer = 1 To MetroTwoStageNCount
                    For x As Integer = 0 To TwoStageScreenSize.X - 1
                        For Y As Integer = 0 To TwoStageScreenSize.Y - 1
                            ResetPixel()
                            imagesample += 1

                            'tightens the view up according current sample
                            Dim cameraSampler As New MetroSampler6i(Me.m_MaxDepth2, Me.m_RTClipArea)
                            Dim tmpx As Single = Halton(imagesample, 2, 0) * (TwoStageScreenSize.X - 1)
                            Dim tmpy As Single = Halton(imagesample, 3, 0) * (TwoStageScreenSize.Y - 1)
                            cameraSampler.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, tmpx, tmpy))

                            Dim nextSample As MetroSampler6i.SampleType = cameraSampler.value(0)

                            Dim px As Single = nextSample.Screen.X
                            Dim py As Single = nextSample.Screen.Y
                            'se ho un faro è qui che devo applicarlo?

                            Dim Position As New PointF2D(px, py)
                            ' The depth budget cycles through 0 .. MaxDepth with the running
                            ' index, so every path length is used equally often. With MaxDepth 10,
                            ' index 23 gives 23 Mod 11 = 1.
                            Dim nramps = imagesample Mod (Me.MaxDepth + 1)

                            Dim lightSampler As New MetroSampler6i(Me.m_MaxDepth2, Me.m_RTClipArea)

                            Dim tmpColorTS = pathl(v_RTParameters, Position.pX, Position.pY, CType(cameraSampler, Sampler), CType(lightSampler, Sampler), nramps)

                            If Not tmpColorTS.isNull Then
                                ' CInt rounds to the nearest integer, so a position of 12.7 adds
                                ' to column 13. Null results are left out of both the sum and the
                                ' count.
                                img(CInt(tmpx) + CInt(tmpy) * TwoStageScreenSize.X) += tmpColorTS.ToColorF.Luminance
                                numImageSample(CInt(tmpx) + CInt(tmpy) * TwoStageScreenSize.X) += 1
                            End If
                        Next
                    Next
                    ' Progress is reported as the share of finished passes, and cancellation is
                    ' checked after each pass.
                    v_RTParameters.Scene.PrecalcRaytracing(CSng(s / MetroTwoStageNCount) * 100, "TwoStage", -1, bInRendering)
                    If bInRendering Then Exit Sub
                Next

                'get mean
                For x As Integer = 0 To TwoStageScreenSize.X - 1
                    For Y As Integer = 0 To TwoStageScreenSize.Y - 1
                        img(x + Y * TwoStageScreenSize.X) /= numImageSample(x + Y * TwoStageScreenSize.X)
                    Next
                Next

                ' Each cell is smoothed over its 5x5 neighbourhood by imgGaussPixel into a
                ' separate array, so the smoothing never reads cells it has already written.
                Dim imgTS = New Single(TwoStageScreenSize.X * TwoStageScreenSize.Y) {}
                Dim coo As Point2D
                Dim infocusvalue As Single
                For x As Integer = 0 To TwoStageScreenSize.X - 1
                    For Y As Integer = 0 To TwoStageScreenSize.Y - 1
                        coo = New Point2D(x, Y)
                        infocusvalue = imgGaussPixel(img, TwoStageScreenSize, coo)
                        imgTS(x + Y * TwoStageScreenSize.X) = infocusvalue
                    Next
                Next

                img = imgTS

                ' The smoothed coarse map is resampled bilinearly to full resolution.
                ' Full-resolution pixel x maps to coarse coordinate x / resize: x = 137 with
                ' resize 10 reads 13.7.
                Me.m_imgTwoStage = New Single(picSize.X * picSize.Y) {}

                Dim xx As Single
                Dim yy As Single
                Dim pDestUV As PointF2D
                For x As Integer = 0 To picSize.X - 1
                    For Y As Integer = 0 To picSize.Y - 1
                        xx = x
                        yy = Y
                        xx = xx / (MetroTwoStageResize)
                        yy = yy / (MetroTwoStageResize)
                        pDestUV = New PointF2D(xx, yy)
                        Me.m_imgTwoStage(x + Y * picSize.X) = ImgBifilterPixel(img, TwoStageScreenSize, pDestUV)
                    Next
                Next

                Dim colorValue As Single

                ' When debugging is on, the full-resolution map is saved as a greyscale HDR image
                ' in a "test" folder beside the executing assembly.
                If TwoStageDebug Then
                    Dim pathDebug1 As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).AbsolutePath
                    pathDebug1 = System.IO.Path.GetDirectoryName(pathDebug1) + "\test\"
                    If System.IO.Directory.Exists(pathDebug1) = False Then System.IO.Directory.CreateDirectory(pathDebug1)
                    Dim NewHDR As New Drawing.HDR
                    NewHDR.ResetBuffer(New System.Drawing.Size(picSize.X, picSize.Y), Color.ColorF.Zero)
                    For Y As Integer = 0 To picSize.Y - 1
                        For x As Integer = 0 To picSize.X - 1
                            colorValue = Me.m_imgTwoStage(x + Y * picSize.X)
                            NewHDR.SetValue(x, Y, New Color.ColorF(colorValue))
                        Next
                    Next
                    NewHDR.SavePicture(pathDebug1 + "TestTwoStage.hdr")
                    NewHDR.Dispose()
                End If

                vp.Camera.RefreshProjectionMatrix(picSize)

                'rimetti a posto le variabili
                Me.m_BootStrap = False
                Me.LargeProb = tmpLargeProb

            End If

            'end two stage

            'bootstrap 2
            '' Evaluating maximal luminance radiance for tone mapping
            Me.m_BootStrap = True
            Dim tmpLargeProb2 = Me.LargeProb
            Me.ToneFactor = 1.0F
            ' CInt of Single * ULong. For 1920x1080 and 0.25 this gives 518400 bootstrap paths.
            Dim nSamplesToneMap As Integer = CInt(Me.ToneMapPercSamples * TotalPixels)

            Dim maxLumeRadiance As Single = 0
            'trovare il valore toned max su 0.25% di pixel
            'qui possono servire fino a 0,7 sec per pixel a secondo di tone mapping EV
            'altrimenti il valore di default sarà basso
            Dim tmpSamples As AA.Sample() = New AA.Sample(2) {}
            Dim totSamples_ As Integer = 0

            v_RTParameters.Scene.PrecalcRaytracing(0, "Bootstrap", -1, bInRendering)
            Dim tmpcolor = Color.RTColor.Zero
            ' These positions run over the whole screen rather than the coarse grid, and every
            ' path again gets its own samplers and a depth budget of i Mod (MaxDepth + 1).
            For i = 1 To nSamplesToneMap
                ResetPixel()

                tmpcolor = Color.RTColor.Zero

                tmpSamples = New AA.Sample(2) {}
                Dim cameraSampler As New MetroSampler6i(Me.m_MaxDepth2, Me.m_RTClipArea)
                Dim tmpx As Single = Halton(i, 2, 0) * v_RTParameters.ViewPort.ScreenSize.X
                Dim tmpy As Single = Halton(i, 3, 0) * v_RTParameters.ViewPort.ScreenSize.Y
                cameraSampler.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, tmpx, tmpy))

                Dim nextSample As MetroSampler6i.SampleType = cameraSampler.value(0)

                Dim px As Single = nextSample.Screen.X
                Dim py As Single = nextSample.Screen.Y

                Dim Position As New PointF2D(px, py)
                Dim nramps = i Mod (Me.MaxDepth + 1)

                Dim lightSampler As New MetroSampler6i(Me.m_MaxDepth2, Me.m_RTClipArea)

                tmpcolor = pathl(v_RTParameters, Position.pX, Position.pY, CType(cameraSampler, Sampler), CType(lightSampler, Sampler), nramps)

                'sostituisci i sample della candidate - usato INDIRETTA
                If TwoStage And TwoStageApplyPrecal AndAlso m_imgTwoStage IsNot Nothing Then
                    Dim factor As Single = 0
                    Dim px1 = Clamp(CInt(px), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                    Dim py1 = Clamp(CInt(py), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                    factor = m_imgTwoStage(px1 + py1 * v_RTParameters.ViewPort.ScreenSize.X)
                    If factor > 0 Then
                        tmpcolor.Multiply(1 / factor)
                    Else
                        tmpcolor = Color.RTColor.Null
                    End If
                End If

                If Not tmpcolor.isNull Then
                    maxLumeRadiance += tmpcolor.ToColorF.Luminance
                    totSamples_ += 1
                End If
                ' Progress and cancellation are checked once every 100 paths rather than on each
                ' one.
                If i Mod 100 = 0 Then
                    v_RTParameters.Scene.PrecalcRaytracing(CSng(i / nSamplesToneMap) * 100, "Bootstrap", -1, bInRendering)
                    If bInRendering Then Exit Sub
                End If

            Next
            v_RTParameters.Scene.PrecalcRaytracing(100, "Bootstrap", -1, bInRendering)

            ' When no path produced a non-null color, ToneFactor keeps the 1.0 set before the
            ' loop.
            If totSamples_ > 0 Then
                ToneFactor = maxLumeRadiance / totSamples_ / m_Quality.NumSamples * 2
            End If

            Me.m_BootStrap = False
            Me.LargeProb = tmpLargeProb2

            '' Metropolis render
            '' Reset Metropolis
            ResetMetropolis(vp.ScreenSize.X, vp.ScreenSize.Y)

            ResetPixel()

            'reset Sampling status
            Status.Reset()

            ' Counters read by getNextSamples, RenderSamples and DrawSamples. Example: 307200
            ' pixels at 100 samples gives m_NumSamples = 30720000. With m_NumSampleRefresh 5000,
            ' m_NumTasksForScreen = Ceiling(61.44) = 62 tasks per screen pass.
            m_SampleIndex = 0
            m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
            m_NumSamples = CLng(m_Quality.NumSamples) * m_DrawingNumPixel
            m_SamplesDone = 0
            m_SamplesDone2 = 0
            m_TotalWeight = 0
            m_NumTasksForScreen = CInt(Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh))
            m_ParametersForScreen = New Dictionary(Of Integer, ParametersForScreen)

        End Sub

        ''' <summary>
        ''' State for one screen pass: a two-value jitter d shared by every chain start in the pass,
        ''' and its own random permutation of all pixel indices. The permutation lets each chain
        ''' start in the pass begin at a distinct pixel.
        ''' </summary>
        Public Structure ParametersForScreen
            Public d As Single()
            Public largeStepPixelNum As Integer()

            Sub New(IDScreen As Integer, width As Integer, height As Integer)

                Dim RndSequence = New UInteger() {RandUInteger(), RandUInteger()}
                d = New Single(2) {}
                ' d(0) comes from VanDerCorput and d(1) from Sobol2, both seeded by the pass
                ' number and a random scramble. Each pass therefore shifts all of its start pixels
                ' by a different sub-pixel offset.
                Sample02(CUInt(IDScreen), RndSequence, d)

                ' Upper bound width * height - 1, so there is one entry per pixel, and the shuffle
                ' that follows receives the full length.
                largeStepPixelNum = New Integer(width * height - 1) {}

                For i = 0 To largeStepPixelNum.Length - 1
                    largeStepPixelNum(i) = i
                Next
                'Shuffle
                Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length, 1)
            End Sub

            ''' <summary>
            ''' Drops the permutation of a pass that is finished. RenderSamples calls it just before
            ''' removing the pass from the dictionary.
            ''' </summary>
            Public Sub EraseItems()
                largeStepPixelNum = New Integer() {}
            End Sub
        End Structure

        ''' <summary>
        ''' Built in Precalc by ComputeLightSamplingCDF. SampleDiscrete maps a uniform number to an
        ''' index into m_DirectLights and returns that light's selection density.
        ''' </summary>
        Private m_lightDistribution As Distribution.Distribution1D

        Protected m_Filter As Filters

        ''' <summary>
        ''' A lookup table of the chosen filter kernel sampled at x = index / 10000 for x in [0, 1].
        ''' DrawSamples passes it to the multichannel buffer when the filter is not None.
        ''' </summary>
        Public m_arFilter As Single()

        Public Enum Filters
            None = 0
            CatmullRom = 1
            MitchellNetravali = 2
            Lanczos = 3
        End Enum

        Property TwoStage As Boolean = False

        ''' <summary>
        ''' Full-resolution importance map, Nothing until a two-stage Precalc fills it. Both the
        ''' bootstrap and GetMetroSamples divide radiance by its value at the sample's pixel.
        ''' </summary>
        Private m_imgTwoStage As Single()
        Private TwoStageScreenSize As Point2D

        ''' <summary>
        ''' When False, the bootstrap ignores the two-stage map, but GetMetroSamples still uses it
        ''' whenever TwoStage is set.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property TwoStageApplyPrecal As Boolean = True

        ''' <summary>
        ''' Defaults: 128 passes and a coarse grid 10 times smaller per axis. The Gaussian radius of
        ''' 2 gives a 5x5 window with deviation 0.5.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property MetroTwoStageNCount As Integer = 128
        <System.ComponentModel.Browsable(False)> Property MetroTwoStageResize As Integer = 10
        <System.ComponentModel.Browsable(False)> Property TwoStageDebug As Boolean = False
        Private MetroTwoStageGaussianRadius As Integer = 2
        Private MetroTwoStageGaussianDev As Single = 0.5
#End Region

#Region "Sampling"

        ''' <summary>
        ''' Samples the diffuse lobe from the Metropolis sampler's BSDF pair at the session's depth,
        ''' in a local frame built from wi, wj and n. The returned PDF field does not hold the
        ''' sampler's density: it is replaced by the averaged BRDF over |cos|, and GeneratePath
        ''' multiplies that value into Alpha.
        ''' </summary>
        Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.BaseBRDFD, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
            Dim SampleN As Integer = 0

            ' Get samples from BRDF if specular is effective
            Dim n As Point3D = r_RenderSession.N
            Dim v As Point3D = -r_RenderSession.V

            ' Compute sampled direction and PDF for BRDF sample
            Dim u As Point3D

            Dim oldL = r_RenderSession.Ray.D

            Dim wi As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            ' wi, wj and n form the frame used for both WorldToLocal and LocalToWorld. The
            ' conversion back below therefore matches the one done here.
            Dim wj As Point3D = n * wi

            Dim CustomSampler As MetroSampler6i = CType(r_RenderSession.Sampler, MetroSampler6i)

            r_RenderSession.wo = Point3D.WorldToLocal(v, wi, wj, n)

            Dim nsample As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)

            'Get BrdfSamples into u
            u.Y = nsample.BSDF.X
            u.Z = nsample.BSDF.Y

            ' The two BSDF numbers of this depth's sample pick the direction, so mutating the
            ' sampler mutates the bounce.
            BrdfSamples.Samples(SampleN) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(u.Y, u.Z))

            With BrdfSamples.Samples(SampleN)
                If .PDF > 0 Then
                    .Sample = Point3D.LocalToWorld(.Sample, wi, wj, n)

                    ' The direction is flipped before it is stored. GeneratePath builds the next
                    ' diffuse ray from this stored value, and the BRDF below is evaluated with the
                    ' flip undone.
                    .Sample = -.Sample

                    Dim Cos = n.DOT(.Sample)

                    Dim fvalue = BRDFD(r_RenderSession, oldL, .Sample * -1.0F, v_BRDFS).Average

                    ' A sample whose original PDF was 0 keeps PDF 0, which makes GeneratePath end
                    ' the path through PathWrong.
                    .PDF = (fvalue) / Math.Abs(Cos)

                Else
                    .PDF = 0
                End If
            End With

        End Sub

        Private m_DirectLight As DirectLightAttributes

        <System.ComponentModel.TypeConverter(GetType(DirectLightConverter))>
        <System.ComponentModel.Editor(GetType(System.Drawing.Design.UITypeEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Class DirectLightAttributes
            Property Type() As DirectType

            Property Samples As Integer

            Public Sub New()
                Me.Samples = 32
                Me.Type = DirectType.none
                Me.Samples = 32
            End Sub
        End Class

        Friend Class DirectLightConverter
            Inherits System.ComponentModel.ExpandableObjectConverter

            ''' <summary>
            ''' Shows the settings in the property grid as "none" or as the type name with its
            ''' sample count, for example "MonteCarlo (32)". Other target types fall back to the
            ''' base converter.
            ''' </summary>
            Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
                If destinationType Is GetType(String) Then
                    Dim attributes As DirectLightAttributes = CType(value, DirectLightAttributes)
                    If attributes.Type = DirectType.none Then
                        Return "none"
                    Else
                        Return [Enum].GetName(GetType(DirectType), attributes.Type) & " (" & CStr(attributes.Samples) & ")"
                    End If
                Else
                    Return MyBase.ConvertTo(context, culture, value, destinationType)
                End If
            End Function

            Public Overrides Function CanConvertTo(context As System.ComponentModel.ITypeDescriptorContext, destinationType As System.Type) As Boolean
                Return True
            End Function
        End Class

        Public Enum DirectType
            none
            MonteCarlo
            Metropolis
        End Enum

        <System.ComponentModel.Browsable(False)> Property DirectLightNew As Boolean = True

        ''' <summary>
        ''' getDirectBidirectional shortens every connection's shadow distance by 0.1 * 1.1 = 0.11,
        ''' so the shadow ray stops just short of the light vertex's own surface.
        ''' </summary>
        Private Property BidirectionalIncreaseFactor As Single = 1.1F

        ReadOnly Property DirectLight() As DirectLightAttributes
            Get
                Return Me.m_DirectLight
            End Get
        End Property

#End Region

#Region "Raytracing"

        ''' <summary>
        ''' Evaluates one sample. One total length of v_MaxDepth + 1 vertices is split at random
        ''' between the light and camera subpaths. Both subpaths must come out exactly that long,
        ''' otherwise the result is Zero. Light is attached per vertex, the vertices are collapsed
        ''' by GetRTColor, and the result is scaled by the number of possible splits.
        ''' </summary>
        Public Function pathl(v_RTParameters As Scene.RT_Parameters, X As Single, Y As Single, ByRef CSampler As Sampler, ByRef LSampler As Sampler, v_MaxDepth As Integer) As Color.RTColor
            Dim val As Color.RTColor
            g_Time_Shader.Start()
            Dim LRay As New LightRay

            Try

                Dim nRammps As Integer
                Dim ncamverts As Integer
                Dim nlightverts As Integer

                'CreateCamera Path
                If v_MaxDepth = 0 Then
                    ' With a budget of 0 the path is the camera's first hit alone, with no light
                    ' vertices.
                    nRammps = 1
                    nlightverts = 0
                    ncamverts = 1
                Else
                    nRammps = v_MaxDepth + 1
                    ' The split uses RandUnit rather than the samplers, so it is not part of the
                    ' mutated chain state. With budget 4: nRammps = 5, and RandUnit 0.45 gives
                    ' Floor(2.25) = 2 light and 3 camera vertices.
                    nlightverts = Math.Min(CInt(Math.Floor(RandUnit() * nRammps)), nRammps - 1)
                    ncamverts = (nRammps - nlightverts)
                End If

                ' Upper bound ncamverts + 1 leaves room for one vertex more than needed.
                ' GeneratePath trims the array to what it actually traced.
                Dim cameraVertices = New PathVertex(ncamverts + 1) {}

                Dim lenCameraPath = Me.GenerateCameraSubpath(v_RTParameters, X, Y, v_MaxDepth, cameraVertices, CType(CSampler, MetroSampler6i))

                ' GenerateCameraSubpath returns a vertex count, so a path that stopped early or
                ' ran long is rejected, which keeps the chosen split exact.
                If Not lenCameraPath = ncamverts Then Return Color.RTColor.Zero

                'CreateLightPath
                Dim lightVertices = New PathVertex(nlightverts + 1) {}

                Dim lenLightPath = Me.GenerateLightSubpath(v_RTParameters, v_MaxDepth, lightVertices, LRay, CType(LSampler, MetroSampler6i))

                ' GenerateLightSubpath returns 0 when there are no lights, the light sample is
                ' empty, or Bidirectional is off, so any split that needs light vertices is
                ' rejected in those cases.
                If Not lenLightPath = nlightverts Then Return Color.RTColor.Zero

                Dim bestLength As Integer

                ' Light is attached only when a light with a nonzero color and a positive PDF was
                ' drawn. LRay is filled even when no light subpath is traced.
                If LRay.Color > Color.ColorF.Zero And LRay.PDF > 0 Then

                    If Bidirectional = False Then
                        Lpath(v_RTParameters, cameraVertices, lenCameraPath, CType(CSampler, MetroSampler6i), LRay)
                    Else
                        Lbidir(v_RTParameters, cameraVertices, lenCameraPath, CType(CSampler, MetroSampler6i), lightVertices, lenLightPath, CType(LSampler, MetroSampler6i), LRay)
                    End If

                End If

                'Trace path
                'CAMERA PATH
                bestLength = lenCameraPath - 1
                If bestLength >= 0 Then
                    val = GetRTColor(bestLength, cameraVertices, LRay)
                    val *= nRammps
                End If

                If bestLength = -1 Then
                    val = Color.RTColor.Null
                ElseIf bestLength = -2 Then
                    val = Color.RTColor.Zero
                End If

            Catch ex As System.Exception
                ' The Finally block stops the shader timer on every exit, including the early Zero
                ' returns above.
                Throw ex
            Finally
                g_Time_Shader.Stop()
            End Try

            Return val
        End Function

        Private Function ConnectBDPT(v_RTParameters As Scene.RT_Parameters, ByRef cameraPath As PathVertex(), t As Integer, ByRef CameraSampler As MetroSampler6i,
                                      ByRef lightVertices As PathVertex(), s As Integer, ByRef LightSampler As MetroSampler6i,
                                      LightChoose As LightRay, ByRef misWeightPtr As Single) As Color.ColorF

            Dim L As Color.ColorF

            If (t > 0) And (s <> -1) And cameraPath(t).IsLight Then Return Color.ColorF.Zero

            If s = 0 Then
                Dim pt As PathVertex = cameraPath(t - 1)
                If pt.IsLight Then
                    L = pt.Le(v_RTParameters, cameraPath(t - 2)) * pt.beta
                End If
            ElseIf t = 1 Then
                Dim ps As PathVertex = lightVertices(s - 1)
                If ps.IsConnectible Then
                End If
            End If

            Dim lum = L.Luminance
            L *= lum

            If misWeightPtr <> 0 Then misWeightPtr = lum

            Return L

        End Function

        Private Function ConnectBDPT(v_RTParameters As Scene.RT_Parameters, ByRef cameraPath As PathVertex(), cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i,
                                     ByRef lightPath As PathVertex(), lightPathLength As Integer, ByRef LightSampler As MetroSampler6i, LightChoose As LightRay) As Color.ColorF
            Dim L As Color.ColorF
            Dim pc As PathVertex

            Dim wc As Point3D
            Dim wl As Point3D
            Dim nc As Point3D
            Dim nl As Point3D

            Dim LightChoosePdf, CamPdf As Single
            Dim WZeroLz As Single
            Dim ll As Color.ColorF

            Dim s = lightPathLength
            Dim t = cameraPathLength

            If t > 1 And s <> 0 And cameraPath(t).IsLight Then Return Color.ColorF.Zero

            If s = 0 Then
                Dim pt As PathVertex = cameraPath(t - 1)
                If pt.IsLight Then
                    L = pt.Le(v_RTParameters, cameraPath(t - 2))
                End If
            ElseIf t = 1 Then

                Dim ps As PathVertex = lightPath(s)
                If ps.IsConnectible AndAlso (CamPdf > 0 And wc <> Point3D.Zero) Then

                    L = ps.beta * ps.f(pc) * pc.beta

                    If ps.IsOnSurface Then
                    End If

                    If L = Color.ColorF.Zero Then

                    End If
                End If

            ElseIf s = 1 Then

                Dim pt As PathVertex = cameraPath(t)

                If pt.IsConnectible Then

                    Dim samp = LightSampler.value(0)
                    If m_DirectLights.Length = 0 Then Return New Color.ColorF

                    Dim lightNum As Integer = m_lightDistribution.SampleDiscrete(samp.Light, LightChoosePdf)

                    Dim light As MonteCarlo.DirectLight = m_DirectLights(lightNum)

                    If WZeroLz > 0 And ll <> Color.ColorF.Zero Then

                    End If
                End If

            Else

                Dim ps As PathVertex = lightPath(s)
                Dim pt As PathVertex = cameraPath(t)

                If ps.IsConnectible And pt.IsConnectible Then
                    wc = pt.objRenderSession.P
                    nc = pt.objRenderSession.N
                    wl = ps.objRenderSession.P
                    nl = ps.objRenderSession.N

                    L = getDirectBidirectional(pt, ps, wc, nc, wl, nl, LightChoose)

                End If

            End If

            Dim misW = Me.MisWeight(s, t)

            L *= misW

            Return L

        End Function

        Private Function MisWeight(s As Integer, t As Integer) As Single
            If s + t = 2 Then Return 1
            Dim sum As Single = 0.0F

            Return (1.0F / (1.0F + sum))

        End Function

        Private Function G(v0 As PathVertex, v1 As PathVertex) As Color.ColorF
        End Function

        ''' <summary>
        ''' Attaches light to each camera vertex as a list of DirectVertices. There is one light
        ''' sample from GetDirectLightSample, plus one connection to each non-specular light vertex
        ''' through getDirectBidirectional. Each connection of total length k = camv + lightv + 2 is
        ''' divided by the number of vertex pairs of that length in which neither vertex is
        ''' specular.
        ''' </summary>
        Private Sub Lbidir(v_RTParameters As Scene.RT_Parameters, ByRef cameraPath As PathVertex(), cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i,
                                     ByRef lightPath As PathVertex(), lightPathLength As Integer, ByRef LightSampler As MetroSampler6i, LightChoose As LightRay)

            'Tutta questa modifica serve per evitare che il coefficiente del direct light cali con l'aumento del path length lungo la luce (diventi sempre più scarsa)
            'In pratica l'aumento del path length sulla luce deve premiare il valore di quel vertice non diminuirlo

            Dim last As Boolean = True

            Dim last2 As Boolean = True

            ' Indexed by total length k = camv + lightv + 2. The upper bound covers the largest k
            ' reached by both loops.
            Dim LightPath_VertDirectVetPosition As Integer() = New Integer(cameraPathLength + lightPathLength + 1) {}

            'Prima cicla per trovare quanto indico maxdepth delle Dpair luminose
            For lightv As Integer = 0 To lightPathLength - 1
                ' Counts, for each total length, the pairs in which at least one vertex is
                ' specular. Example: k = 3 has the pairs (1, 0) and (0, 1). If one of them holds a
                ' specular vertex, the count is 1 and each remaining connection of that length
                ' gets weight 1 / (3 - 1) = 1/2.
                For camv As Integer = 0 To cameraPathLength - 1

                    If cameraPath(camv).SpecularBounce2 Or lightPath(lightv).SpecularBounce2 Then LightPath_VertDirectVetPosition(camv + lightv + 2) += 1

                Next

            Next

            ' last holds the previous vertex's specular flag. last2 stays True only while every
            ' vertex so far was specular.
            For camv As Integer = 0 To cameraPathLength - 1

                cameraPath(camv).DirectVertices = New List(Of PathVertex)
                Dim tmpVert As PathVertex = cameraPath(camv)
                If tmpVert.RType <> Ray.RayType.Environment AndAlso tmpVert.objRenderSession IsNot Nothing Then

                    Dim wc As Point3D = tmpVert.objRenderSession.P
                    Dim nc As Point3D = tmpVert.objRenderSession.N

                    ' With a prepass, the light sample is skipped until some earlier vertex was
                    ' non-specular, because those first vertices are already lit by the prepass
                    ' channels. With no prepass, every vertex gets a sample. At camv 0, last2 is
                    ' still True.
                    If m_DirectLight.Type = DirectType.none Or last2 = False Then
                        Dim tmpV As PathVertex = GetDirectLightSample(New PathVertex(tmpVert), CameraSampler, camv, LightChoose)

                        tmpV.Color *= tmpVert.Alpha

                        ' A non-specular vertex after a non-specular one shares its light sample
                        ' with the other strategies of its length. At camv 2, with one specular
                        ' pair counted for length 3, the color is divided by 3 - 1 = 2.
                        If tmpVert.SpecularBounce2 = False And last = False Then
                            'funziona meglio così per la luce indiretta
                            tmpV.Color /= (camv + 1 - LightPath_VertDirectVetPosition(camv + 1))
                        End If
                        cameraPath(camv).DirectVertices.Add(tmpV)
                    End If

                    ' These updates happen after the sample above, so they describe the current
                    ' vertex for the next iteration and for the connection loop below.
                    last = tmpVert.SpecularBounce2

                    last2 = last2 And last

                    ' Only a non-specular camera vertex is connected to the light path, since a
                    ' specular lobe cannot be evaluated toward an arbitrary direction.
                    If last = False Then
                        For lightv As Integer = 0 To lightPathLength - 1

                            Dim tmpVert2 As PathVertex = lightPath(lightv)
                            ' An environment light vertex is connected only when the environment
                            ' counts as a light. A vertex with no render session is always
                            ' skipped.
                            If (tmpVert2.RType <> Ray.RayType.Environment Or EnvironmentHowLight) AndAlso tmpVert2.objRenderSession IsNot Nothing Then
                                Dim lastV2 = tmpVert2.SpecularBounce2

                                Dim wl As Point3D = tmpVert2.objRenderSession.P
                                Dim nl As Point3D = tmpVert2.objRenderSession.N

                                If lastV2 = False Then
                                    ' PK starts empty. Its Sample.PDF holds the light's surface
                                    ' PDF, which GetRTColor multiplies with Color and the light's
                                    ' PDFChoose.
                                    Dim PK As PathVertex = Nothing

                                    PK.Color = (getDirectBidirectional(tmpVert, tmpVert2, wc, nc, wl, nl, LightChoose))

                                    ' Same weight as in the counting loop. With k = 4 and no
                                    ' specular pairs, each of the connections of length 4
                                    ' contributes one quarter.
                                    Dim Weight As Single = 1.0F / ((camv + lightv + 2) - LightPath_VertDirectVetPosition(camv + lightv + 2))
                                    PK.Color *= Weight
                                    PK.Sample.PDF = LightChoose.PDF
                                    cameraPath(camv).DirectVertices.Add(PK)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Connects a camera vertex to a light vertex. Both BRDFs are evaluated along the joining
        ''' direction, each scaled by one plus its vertex's specular component count, with the light
        ''' side also scaled by its color map. A shadow ray is traced only when both are nonzero.
        ''' The shadow result is used only to test visibility: the value returned is built from the
        ''' alphas, the BRDFs and the geometry term.
        ''' </summary>
        Private Function getDirectBidirectional(ByRef VC As PathVertex, ByRef VL As PathVertex, pc As Point3D, nc As Point3D, pl As Point3D, nl As Point3D, LightChoose As LightRay) As Color.ColorF

            Dim wo__L As Point3D

            wo__L = (pl - pc).NormalizeFun

            Dim Ray__ As Ray = Ray.GetRayByNewDirection(pc, wo__L, Ray.RayType.Shadow)

            Dim DistanceLight = (pl - pc).Length
            ' The shadow test stops 0.11 short of the light vertex. That shortened distance is
            ' also the one squared in the falloff below.
            DistanceLight -= 0.1F * BidirectionalIncreaseFactor

            Dim LumeRadiance = Color.ColorF.Zero

            ' Zero here skips both the second BRDF and the shadow ray, the two costly parts of the
            ' connection.
            Dim fDotC As Color.ColorF = BRDFD(VC.objRenderSession, VC.objRenderSession.Ray.D, -wo__L, DirectCast(VC.objRenderSession.Material, Material.Surface).BRDFD)
            fDotC *= CSng(1 + VC.nSpecularComponents)

            If fDotC <> Color.ColorF.Zero Then

                Dim fDotL = BRDFD(VL.objRenderSession, VL.objRenderSession.Ray.D, wo__L, DirectCast(VL.objRenderSession.Material, Material.Surface).BRDFD)
                fDotL *= CSng(1 + VL.nSpecularComponents)
                fDotL *= (VL.objRenderSession.Material.ColorMap.Get_Value(VL.objRenderSession))

                If fDotL <> Color.ColorF.Zero Then
                    ' The depth passed is one past the camera vertex.
                    LumeRadiance = RT_GetLightShadow(VC.objRenderSession, Nothing, Ray__, DistanceLight, VC.objRenderSession.Depth + 1, True)

                    If LumeRadiance <> Color.ColorF.Zero Then
                        ' Cosines at both ends over distance squared. With both cosines 0.5 and a
                        ' shortened distance of 2, the factor is 0.25 / 4 = 0.0625.
                        Dim factor = Math.Abs(nc.DOT(wo__L)) * Math.Abs(nl.DOT(wo__L)) / (DistanceLight * DistanceLight)
                        LumeRadiance = VC.Alpha * fDotC * factor * fDotL * VL.Alpha
                    End If
                End If
            End If

            Return LumeRadiance
        End Function

        ''' <summary>
        ''' The unidirectional form of Lbidir: each camera vertex gets at most one light sample and
        ''' there are no connections, with the same prepass gating through last2.
        ''' </summary>
        Private Sub Lpath(ByRef v_RTParameters As Scene.RT_Parameters, ByRef cameraPath As PathVertex(), cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i, LightChoose As LightRay)
            'Solo per la prima RO come è giusto che sia ci mette solo il direct light

            Dim last As Boolean = True
            Dim last2 As Boolean = True

            For camv As Integer = 0 To cameraPathLength - 1

                cameraPath(camv).DirectVertices = New List(Of PathVertex)

                Dim tmpVert As PathVertex = cameraPath(camv)

                If Not tmpVert.objRenderSession Is Nothing And Not tmpVert.RType = Ray.RayType.Environment Then

                    ' With a prepass and only specular vertices so far, the sample is skipped, so
                    ' light the prepass already holds is not added a second time.
                    If m_DirectLight.Type = DirectType.none Or last2 = False Then
                        Dim tmpV As PathVertex = Me.GetDirectLightSample(New PathVertex(tmpVert), CameraSampler, camv, LightChoose)
                        cameraPath(camv).DirectVertices.Add(tmpV)
                    End If

                    last = tmpVert.SpecularBounce2
                    last2 = last2 And last
                End If
            Next

        End Sub

#End Region

#Region "Raytracing2"
        ''' <summary>
        ''' Renders a single sample with the full MaxDepth budget. The two sampler arguments must be
        ''' MetroSampler6i, since pathl casts them.
        ''' </summary>
        Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As Color.RTColor
            Return pathl(v_RTParameters, X, Y, Sampler, Sampler2, Me.MaxDepth)
        End Function

        ''' <summary>
        ''' Works on a clone of the session, so changing V and L here never alters the caller's
        ''' vertex.
        ''' </summary>
        Private Function BRDFD(ByRef r_RenderSession As RenderSession, V As Point3D, L As Point3D, objBRDFD As BRDF.BaseBRDFD) As Color.ColorF
            Dim rr = r_RenderSession.Clone

            rr.V = V
            rr.L = L

            Dim val = objBRDFD.BRDFS(rr)

            Return val
        End Function

        ''' <summary>
        ''' Collapses a path from its last vertex back to its first into one beta. A diffuse vertex
        ''' adds its light list and multiplies by its diffuse color. A reflect vertex multiplies by
        ''' specular color times its PDF field. A direct or emitter vertex adds its color. Example
        ''' for [Diffuse, Environment]: beta = C * (E + light sums). The first vertex's type picks
        ''' the output channel.
        ''' </summary>
        Private Function GetRTColor(ByVal iLength As Integer, ByRef path As PathVertex(), LightChoose As LightRay) As Color.RTColor

            Dim retval As Color.RTColor

            Dim beta As Color.ColorF = Color.ColorF.Zero

            If iLength >= 0 Then

                Dim i As Integer
                ' The back-to-front order is required: each multiply scales everything gathered
                ' farther along the path, and each add enters under all the vertices nearer the
                ' camera.
                For i = iLength To 0 Step -1

                    Select Case path(i).RType
                        Case Ray.RayType.Diffuse
                            ' With Mutual on, one diffuse-to-diffuse step also multiplies beta by
                            ' the next vertex's BRDF evaluated with its own outgoing direction as
                            ' both V and L.
                            If Mutual Then
                                ' Account for light passing through diffuse surface
                                If i + 1 <= iLength AndAlso path(i + 1).RType = Ray.RayType.Diffuse Then
                                    Dim rs = path(i + 1).objRenderSession
                                    If rs IsNot Nothing AndAlso rs.Instance IsNot Nothing Then
                                        Dim objMaterial = DirectCast(rs.Material, Material.Surface)

                                        If objMaterial IsNot Nothing AndAlso path(i + 1).newRay IsNot Nothing Then

                                            Dim tmpcolorB = BRDFD(rs, path(i + 1).newRay.D, path(i + 1).newRay.D, objMaterial.BRDFD)
                                            beta *= tmpcolorB

                                        End If

                                    End If
                                End If

                            End If

                            ' Each light entry adds Color * Sample.PDF * PDFChoose. With PDFChoose
                            ' 4 (a light picked with density 0.25), an entry of color 0.1 and PDF
                            ' 0.5 adds 0.2.
                            If Not path(i).DirectVertices Is Nothing Then
                                For Each pk As PathVertex In path(i).DirectVertices
                                    beta += pk.Color * pk.Sample.PDF * LightChoose.PDFChoose
                                Next
                            End If

                            beta *= path(i).getVertexColor

                        Case Ray.RayType.Reflect

                            beta *= path(i).getVertexColor

                        Case Ray.RayType.Refraction

                            ' A refraction vertex changes beta only while its ray is inside the
                            ' object and it is not the first vertex. Beta is then scaled by 1
                            ' minus the vertex color, which GeneratePath set to the transmission
                            ' value.
                            If path(i).objRenderSession IsNot Nothing Then
                                If path(i).objRenderSession.Ray IsNot Nothing AndAlso path(i).objRenderSession.Ray.Inside = True Then

                                    If i > 0 Then
                                        beta *= (Color.ColorF.One - path(i).Color)
                                    Else
                                        beta = beta
                                    End If
                                Else
                                    beta = beta
                                End If

                            End If

                        Case Ray.RayType.Direct
                            beta += path(i).getVertexColor

                        Case Ray.RayType.Environment

                            ' When the environment is a light and the previous vertex is diffuse,
                            ' that vertex's light sample already covers the environment, so the
                            ' hit itself is not added.
                            If EnvironmentHowLight AndAlso i - 1 >= 0 AndAlso path(i - 1).RType = Ray.RayType.Diffuse Then
                                Exit Select
                            End If

                            beta += path(i).Color

                    End Select
                Next

            End If

            ' A first vertex of any other type (Direct or Screen) matches no case, and the default
            ' RTColor is returned.
            Select Case path(0).RType
                Case Ray.RayType.Diffuse
                    retval = (New Color.RTColor(beta, Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero, path(0).Opacity, 1, 0, Ray.RayType.Diffuse))

                Case Ray.RayType.Reflect
                    retval = New Color.RTColor(Color.ColorF.Zero, beta, Color.ColorF.Zero, Color.ColorF.Zero, path(0).Opacity, 1, 0, Ray.RayType.Reflect)

                Case Ray.RayType.Refraction
                    ' A refraction result is never exactly Zero: NearZero keeps it distinguishable
                    ' from an empty color.
                    If beta = Color.ColorF.Zero Then beta = Color.ColorF.NearZero
                    retval = New Color.RTColor(Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero, beta, path(0).Opacity, 1, 0, Ray.RayType.Refraction)

                Case Ray.RayType.Environment

                    retval = New Color.RTColor(Color.ColorF.Zero, Color.ColorF.Zero, beta, Color.ColorF.Zero, path(0).Opacity, 1, 0, Ray.RayType.Environment)

            End Select

            Return retval

        End Function

#End Region

#Region "EnvMap mipmap"

        <System.ComponentModel.Browsable(False)> Public Property EnvMapMipMap As Boolean = True

        <System.ComponentModel.Browsable(False)> Public Property EnvMapMipMapCoeff As Single = 0.035F

#End Region

#Region "Path"

#Region "Camere Path"

        ''' <summary>
        ''' Builds the camera subpath from the perspective ray through X, Y. GeneratePath returns
        ''' the last vertex index, so adding 1 gives the vertex count: a last index of 2 means 3
        ''' vertices.
        ''' </summary>
        Private Function GenerateCameraSubpath(v_RTParameters As Scene.RT_Parameters, X As Single, Y As Single, v_maxDepth As Integer, ByRef path As PathVertex(), ByRef Sampler As MetroSampler6i) As Integer
            Dim origin As Point3D
            Dim direction As Point3D
            ' Sample initial ray for camera subpath
            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, direction, origin)

            Dim nRay As Ray
            direction.Normalize()

            ' The depth-of-field ray uses the lens value of sampler slot 0, the same slot that
            ' holds the screen position.
            If Me.DepthOfField Then
                nRay = Me.Get_DOFSample(direction, Sampler.value(0).Lens)
            Else
                nRay = New Ray(origin, direction, Ray.RayType.Screen)
            End If

            Return Me.GeneratePath(v_RTParameters, False, Nothing, Color.ColorF.One, nRay, path, Sampler) + 1

        End Function

#End Region

#Region "Light Path"
        ''' <summary>
        ''' Draws one light from slot 0's Light value through the power distribution, then samples a
        ''' point and normal on it (or a direction for an environment light) and fills Light. A
        ''' light subpath is traced only when Bidirectional is set. Returns a vertex count, or 0
        ''' when nothing was traced.
        ''' </summary>
        Private Function GenerateLightSubpath(v_RTParameters As Scene.RT_Parameters, v_maxDepth As Integer, ByRef path As PathVertex(), ByRef Light As LightRay, ByRef Sampler As MetroSampler6i) As Integer

            ' Sample initial ray for light subpath
            Dim nsv_Sample As MetroSampler6i.SampleType = Sampler.value(0)

            Dim nDensity As Single = 1.0F

            ' With no lights, Light stays empty. pathl then attaches nothing, and rejects any
            ' split that asked for light vertices.
            If Me.m_DirectLights.Length = 0 Then
                Return 0
            End If

            Dim nlight As Integer

            'go to next step only if nsv_TotalSubLight is >0
            If Me.m_DirectLights.Length > 1 Then
                ' With a single light, nlight stays 0 and the density stays 1, so PDFChoose
                ' becomes 1.
                nlight = Me.m_lightDistribution.SampleDiscrete(nsv_Sample.Light, nDensity)
            End If

            Dim RandLight = Me.m_DirectLights(nlight)

            Dim SurfaceNormal As Point3D
            Dim SurfacePoint As Point3D

            Dim LightInstance = RandLight.objInstance
            Dim LightMaterial = RandLight.objLightMaterial
            Dim LightSurface As Shape.SampleType = Nothing

            ' For an environment light, Sample_Li returns the color, a direction and a density.
            ' The density is inverted, the direction's components are reordered as (x, z, -y) and
            ' moved into camera space, and the point is placed far out along that direction,
            ' facing back.
            If RandLight.LightType = MonteCarlo.DirectLightType.Environment Then
                Dim vd As Point3D
                Dim pdf As Single
                Light.Color = CType(LightInstance, Instance.Environment).Sample_Li(nsv_Sample.Direct, vd, pdf)
                If Light.Color = Color.ColorF.Zero Then Return 0
                ' Sample_Li's density is stored as its reciprocal.
                pdf = 1 / pdf

                vd = New Point3D(vd.X, vd.Z, -vd.Y)
                vd = v_RTParameters.ViewPort.Camera.Get_TransformNormal(vd)

                LightSurface = New Shape.SampleType(vd * 2000000000.0F, -vd, pdf)
            Else
                ' A surface light is sampled uniformly over its shape in object space and moved to
                ' world space. Its PDF is fixed at 1.
                LightInstance.Shape.Sample(nsv_Sample.Direct, SurfaceNormal, SurfacePoint, LightInstance, Nothing)

                SurfacePoint = LightInstance.Get_TransformPoint(SurfacePoint)
                SurfaceNormal = LightInstance.Get_TransformNormal(SurfaceNormal)

                LightSurface = New Shape.SampleType(SurfacePoint, SurfaceNormal, 1.0F)

            End If

            If LightSurface.PDF <= 0 Then
                Return 0
            Else

                ' The light path starts at the sampled point and leaves along the light's normal.
                Light.Ray = Ray.GetRayByNewDirection(LightSurface.Sample, LightSurface.N, Ray.RayType.Direct)

                If RandLight.LightType <> MonteCarlo.DirectLightType.Environment Then
                    Dim LightrSession = New RenderSession(LightSurface.Sample,
                                                          LightSurface.N,
                                                          LightSurface.N,
                                                          LightSurface.N,
                                                          0,
                                                          v_RTParameters.ViewPort,
                                                          v_RTParameters.ViewPort.Camera,
                                                          v_RTParameters.Scene,
                                                          LightInstance,
                                                          LightMaterial,
                                                          Light.Ray,
                                                          Nothing)

                    'MIS
                    Light.Color = LightMaterial.LightMap.Get_Value(LightrSession)

                    If Light.Color = Color.ColorF.Zero Then
                        Return 0
                    End If
                End If
                Light.PDF = LightSurface.PDF
                'PATH
                Light.ID = nlight
                ' The reciprocal of the selection density. A light drawn with density 0.25 gets
                ' PDFChoose = 4, which GetRTColor multiplies into every light entry.
                Light.PDFChoose = 1 / nDensity

                Light.Instance = LightInstance

                If Bidirectional Then
                    ' Replaces the caller's array, which is passed ByRef, with v_maxDepth + 1
                    ' slots before tracing, so its length no longer follows pathl's split.
                    path = New PathVertex(v_maxDepth) {}
                    Return Me.GeneratePath(v_RTParameters, True, Light, Light.Color, Light.Ray, path, Sampler) + 1
                Else
                    Return 0
                End If

            End If

        End Function

#End Region

#Region "Path common"

        Private Function RandomWalk(v_RTParameters As Scene.RT_Parameters, Ray As Ray, ByRef Sampler As MetroSampler6i, beta As Color.ColorF, pdf As Single, mode As TransportMode, ByRef path As PathVertex()) As Integer
            If MaxDepth = -1 Then Return 0

            Dim bounces As Integer = -1
            Dim pdfFwd As Single = pdf

            Dim D, S As Single
            Dim bD, bS, bT As Boolean
            Dim CoeffT As Single
            Dim wi As Point3D
            Dim bsdf As Color.ColorF

            Do
                Dim isect As IntersectionPoint = v_RTParameters.Scene.CheckIntersection(Ray)
                If beta = Color.ColorF.Zero Then Exit Do

                Dim vertex As PathVertex = path(bounces)
                Dim prev As PathVertex = path(bounces - 1)

                If isect.IntersectionCount = 0 Then
                    If mode = TransportMode.Radiance Then
                        path(bounces) = PathVertex.CreateLight(New Ray(Ray), beta, pdfFwd)
                        bounces += 1
                    End If
                    Exit Do
                End If

                Dim rs As New RenderSession
                rs.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, isect.Instance, isect.Instance.Material, Ray, Sampler)
                rs.Intersections = isect.IntersectionCount
                rs.Depth = bounces + 1
                rs.V = Ray.D
                rs.V.Normalize()
                rs.SubIndex = isect.SubIndex
                rs.N = isect.N
                rs.N.Normalize()
                rs.NOld = rs.N
                rs.P = isect.P
                rs.UV = isect.UV

                Dim T As Color.ColorF = Color.ColorF.Null
                Dim SpecularColorMapValue As Color.ColorF = Color.ColorF.Null
                Dim ColorMapValue As Color.ColorF = Color.ColorF.Null
                Dim nSpecularComponents As Integer = 0

                GetBRDFsCoefficients(CType(isect.Instance.Material, Material.Surface), rs, D, S, T, CoeffT, bD, bS, bT, SpecularColorMapValue, ColorMapValue, nSpecularComponents)

                path(bounces) = PathVertex.CreateSurface(New Ray(Ray), beta, pdfFwd, prev)
                bounces += 1

                If bounces >= MaxDepth OrElse (bsdf = Color.ColorF.Zero Or pdfFwd = 0) Then Exit Do

                beta *= bsdf * Math.Abs(wi.DOT(isect.N)) / pdfFwd
            Loop

            Return bounces
        End Function

        ''' <summary>
        ''' Traces a path from RTRay into path. At each hit it builds a render session, applies bump
        ''' and inside/outside, and lets GetBRDFsCoefficients pick at most one lobe from the
        ''' sampler's ChooseBxDF at that depth. It then samples that lobe, stores the vertex, and
        ''' multiplies Alpha by the sample's PDF field; the next vertex inherits that Alpha.
        ''' Emitters, misses, non-surface materials and failed samples end the path. Returns the
        ''' last valid index and trims the array to it; -1 means an empty path.
        ''' </summary>
        Private Function GeneratePath(v_RTParameters As Scene.RT_Parameters, bLightPath As Boolean, Light As LightRay, Alpha As Color.ColorF, RTRay As Ray, ByRef path As PathVertex(), ByRef Sampler As MetroSampler6i) As Integer
            Dim D, S As Single
            Dim bD, bS, bT As Boolean
            Dim CoeffT As Single

            Dim currRay As Ray = RTRay
            Dim oldRay As Ray = Ray.Zero

            ' Each vertex records the sampler position in I, so PathWrong can rewind the sampler
            ' to a vertex when a later bounce fails.
            path(0).I = Sampler.i
            path(0).Opacity = Color.ColorF.One

            Dim rs As New RenderSession
            Dim lightColor As Color.ColorF = Color.ColorF.Null

            Dim bNoDiffuse As Boolean = True
            Dim bLastReflect As Boolean = True
            Dim bLastRefract As Boolean = True

            Dim i As Integer = -1
            ' The array's capacity bounds the depth. Every terminal case below leaves the loop
            ' with Exit For.
            For i = 0 To path.Length - 1
                path(i).Index = i
                path(i).Alpha = Alpha

                Dim isect As IntersectionPoint = Nothing
                Dim objMaterial As Material.BaseMaterial

                Try
                    isect = v_RTParameters.Scene.CheckIntersection(currRay)
                Catch ex As System.Exception
                    BELSAZO.Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                    i -= 1
                    Exit For
                End Try

                objMaterial = Nothing
                ' A hit without an instance leaves objMaterial Nothing, and the miss (environment)
                ' branch below handles it.
                If isect.Instance IsNot Nothing Then
                    objMaterial = isect.Shape.Material(isect)
                End If

                rs = New RenderSession
                rs.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, isect.Instance, objMaterial, currRay, Sampler)
                rs.Intersections = isect.IntersectionCount
                rs.Depth = i + 1
                rs.V = currRay.D
                rs.V.Normalize()
                rs.SubIndex = isect.SubIndex
                rs.UV = isect.UV

                Ray.AddRay(currRay.Type)

                If rs.Instance IsNot Nothing Then
                    rs.N = isect.N
                    rs.N.Normalize()
                    rs.NOld = rs.N
                    rs.P = isect.P

                    path(i).P = rs.P
                    path(i).N = rs.N

                    RTRay.Length = isect.Distance

                    Dim objSurface As Material.Surface = Nothing
                    objSurface = TryCast(objMaterial, Material.Surface)

                    If objSurface IsNot Nothing Then
                        Dim bInside As Boolean

                        If objSurface.BumpMap.Intensity > 0 Then
                            With objSurface.BumpMap
                                If .InConnectionLinked IsNot Nothing Then
                                    Dim bumpValue As Point3D = .Get_Value(rs)
                                    rs.N = rs.N + bumpValue
                                    rs.N.Normalize()
                                End If
                            End With
                        End If

                        bInside = False
                        ' Inside/outside is worked out only for materials with opacity below 1. If
                        ' the ray faces along the normal it is outside; otherwise the parity test
                        ' on the intersection count decides. An inside hit inverts the normal for
                        ' the diffuse branch.
                        If objMaterial.OpacityMap.Intensity < 1 Then
                            If rs.N.DOT(rs.Ray.D) > 0 Then
                                bInside = False
                            Else
                                bInside = Not Pair(rs.Intersections)
                            End If
                            rs.Ray.Inside = bInside
                            If bInside Then
                                rs.N.Invert()
                            End If
                        End If

                        Dim T As Color.ColorF = Color.ColorF.Null
                        Dim SpecularColorMapValue As Color.ColorF = Color.ColorF.Null
                        Dim ColorMapValue As Color.ColorF = Color.ColorF.Null
                        Dim nSpecularComponents As Integer = 0

                        GetBRDFsCoefficients(objSurface, rs, D, S, T, CoeffT, bD, bS, bT, SpecularColorMapValue, ColorMapValue, nSpecularComponents)

                        ' An emitter counts as a light hit only when it was not reached through a
                        ' diffuse bounce. Light reached diffusely is already covered by the
                        ' explicit light samples of Lpath and Lbidir.
                        Dim bLight As Boolean = False
                        If objSurface.LightMap.Intensity > 0 Then
                            If i > 0 Then
                                If path(i - 1).RType <> Ray.RayType.Diffuse AndAlso currRay.Type <> Ray.RayType.Diffuse Then
                                    bLight = True
                                End If
                            ElseIf currRay.Type <> Ray.RayType.Diffuse Then
                                bLight = True
                            End If
                        End If

                        ' The transmission color from GetBRDFsCoefficients is kept as the vertex
                        ' opacity.
                        path(i).Opacity = T
                        path(i).nSpecularComponents = nSpecularComponents

                        bLastReflect = True
                        bLastRefract = True

                        'Diffuse
                        If bD Then
                            ' GetBRDFsCoefficients sets at most one of bD, bS and bT, so at most
                            ' one of the three lobe branches below runs at each vertex.
                            bNoDiffuse = False
                            bLastReflect = False
                            bLastRefract = False

                            ' The diffuse session is a clone repositioned at the new ray's origin.
                            ' Sampling therefore does not disturb rs, which is stored on the
                            ' vertex.
                            Dim diffRay As Ray = Ray.GetRayByNewDirection(rs, -rs.N, Ray.RayType.Diffuse)
                            Dim rsD As RenderSession = rs.Clone
                            rsD.P = diffRay.O
                            rsD.V = -diffRay.D
                            rsD.Ray = diffRay

                            Dim nD As Point3D = rs.N
                            Dim BrdfDSamples As New Material.Surface.RTBrdfSamples(1, nD)
                            Get_BrdfDSamples(rsD, objSurface.BRDFD, BrdfDSamples)

                            path(i).objRenderSession = rs
                            path(i).Sample = BrdfDSamples.Samples(0)
                            path(i).RType = Ray.RayType.Diffuse
                            path(i).I = Sampler.i

                            ' The sample's PDF field already holds Get_BrdfDSamples' weight, so
                            ' multiplying Alpha by it carries the BRDF ratio into later vertices.
                            If path(i).Sample.PDF > 0 Then
                                oldRay = currRay
                                currRay = Ray.GetRayByNewDirection(rsD, path(i).Sample.Sample, Ray.RayType.Diffuse)
                                path(i).newRay = currRay
                                path(i).oldRay = oldRay
                                path(i).cosAltezza = (-currRay.D).DOT(rs.N)

                                Dim pdfD As Single = 1
                                pdfD = path(i).Sample.PDF
                                Alpha *= pdfD

                                ' In a direct-only nested render, the path stops at its first
                                ' diffuse hit.
                                If DirectMetropolis And Not bLight Then Exit For
                            Else
                                PathWrong(i, path, Sampler)
                                Exit For
                            End If
                        End If

                        ' Undoes the inversion made for an inside hit, so the transmission and
                        ' reflection branches use the intersection normal.
                        If bInside Then
                            rs.N.Invert()
                        End If

                        'Transmit
                        If bT Then
                            ' Entering an object samples the BTDF from the sampler. A ray already
                            ' inside follows the refraction ray exactly, with PDF 1, and does not
                            ' touch Alpha.
                            bLastReflect = False

                            Dim ior As Single = objSurface.IORMap.Get_Value(rs)
                            Dim refrRay As Ray = Ray.GetRefractionRay(rs, ior)

                            If Not rs.Ray.Inside Then
                                Dim rsT As RenderSession = rs.Clone
                                If Not rsT.Ray.Inside Then
                                    rsT.V = -refrRay.D
                                    rsT.N = -refrRay.D
                                End If
                                rsT.Ray = refrRay

                                Dim nT As Point3D = rsT.N
                                Dim BrdfTSamples As New Material.Surface.RTBrdfSamples(1, nT)
                                Get_BrdfSamples(rsT, CType(objSurface.BTDF, BRDF.iBRDFS), BrdfTSamples)

                                path(i).objRenderSession = rs
                                path(i).Sample = BrdfTSamples.Samples(0)
                                path(i).RType = Ray.RayType.Refraction
                                path(i).Color = T
                                path(i).I = Sampler.i
                                path(i).TEnter = True

                                If path(i).Sample.PDF > 0 Then
                                    oldRay = currRay
                                    currRay = Ray.GetRayByNewDirection(rsT, path(i).Sample.Sample, Ray.RayType.Refraction)
                                    path(i).newRay = currRay
                                    path(i).oldRay = oldRay
                                    path(i).cosAltezza = (-currRay.D).DOT(rs.N)

                                    If EnvMapMipMap And EnvironmentHowLight Then
                                        path(i).TGlossy = Clamp(objSurface.BTDF.GlossyMap.Get_Value(rsT), 0.0F, 1.0F)
                                    End If

                                    Dim pdfT As Single = 1
                                    pdfT = path(i).Sample.PDF
                                    Alpha *= pdfT
                                Else
                                    PathWrong(i, path, Sampler)
                                    Exit For
                                End If
                            Else
                                path(i).objRenderSession = rs
                                path(i).Sample = New BRDF.SampleType(refrRay.D, 1)
                                path(i).RType = Ray.RayType.Refraction
                                path(i).I = Sampler.i
                                path(i).Color = T

                                oldRay = currRay
                                currRay = refrRay
                                path(i).newRay = currRay
                                path(i).oldRay = oldRay
                                path(i).cosAltezza = (-currRay.D).DOT(rs.N)
                            End If
                        End If

                        'Reflect
                        If bS Then
                            ' The bumped normal can push the mirror direction to the wrong side.
                            ' When the reflected direction has a positive dot with the unbumped
                            ' NOld, it is recomputed with NOld, and N is restored afterwards.
                            bLastRefract = False

                            Dim reflRay As Ray = Ray.Reflection(rs)
                            If reflRay.D.DOT(rs.NOld) > 0 Then
                                Dim tmpN As Point3D = rs.N
                                rs.N = rs.NOld
                                reflRay = Ray.Reflection(rs)
                                rs.N = tmpN
                            End If

                            Dim rsS As RenderSession = rs.Clone
                            rsS.Ray = reflRay

                            Dim nS As Point3D = rs.N
                            Dim BrdfSSamples As New Material.Surface.RTBrdfSamples(1, nS)
                            Get_BrdfSamples(rsS, CType(objSurface.BRDFS, BRDF.iBRDFS), BrdfSSamples)

                            path(i).objRenderSession = rs
                            path(i).Sample = BrdfSSamples.Samples(0)
                            path(i).RType = Ray.RayType.Reflect
                            path(i).I = Sampler.i

                            If path(i).Sample.PDF > 0 Then
                                oldRay = currRay
                                currRay = Ray.GetRayByNewDirection(rsS, path(i).Sample.Sample, Ray.RayType.Reflect)
                                path(i).newRay = currRay
                                path(i).oldRay = oldRay
                                path(i).cosAltezza = (-currRay.D).DOT(rs.N)

                                ' Glossiness is recorded only when mip-mapped environment lighting
                                ' is active. A later miss uses it to choose how blurred a level to
                                ' read.
                                If EnvMapMipMap And EnvironmentHowLight Then
                                    path(i).Glossy = Clamp(objSurface.BRDFS.GlossyMap.Get_Value(rsS), 0.0F, 1.0F)
                                End If

                                Dim pdfS As Single = 1
                                pdfS = path(i).Sample.PDF
                                Alpha *= pdfS
                            Else
                                PathWrong(i, path, Sampler)
                                Exit For
                            End If
                        End If

                        'Light
                        If bLight Then
                            ' An emitter hit is kept as an Environment-type vertex holding the
                            ' emitted color, and the path ends there. This happens when there is
                            ' no prepass or a diffuse bounce came earlier. Otherwise the vertex is
                            ' dropped, because the prepass already shows it.
                            If m_DirectLight.Type = DirectType.none Or (i > 0 And Not bNoDiffuse) Then
                                lightColor = objSurface.LightMap.Get_Value(rs)
                                path(i).I = Sampler.i
                                path(i).objRenderSession = rs
                                path(i).Color = lightColor
                                path(i).RType = Ray.RayType.Environment
                                path(i).LightType = MonteCarlo.DirectLightType.Shape
                                Exit For
                            End If
                            i -= 1
                            Exit For
                        End If

                        ' Read by Lpath and Lbidir to decide where light samples and connections
                        ' may attach.
                        path(i).SpecularBounce2 = bS Or bT

                        ' No lobe and no light means GetBRDFsCoefficients chose nothing or Russian
                        ' roulette ended the path. PathWrong then cuts it back to its last diffuse
                        ' vertex.
                        If Not bD And Not bS And Not bT And Not bLight Then
                            path(i).I = Sampler.i
                            PathWrong(i, path, Sampler)
                            Exit For
                        End If
                    Else
                        ' A hit whose material is not a surface ends the path with a Direct vertex
                        ' of NearZero color.
                        path(i).I = Sampler.i
                        path(i).Color = Color.ColorF.NearZero
                        path(i).RType = Ray.RayType.Direct
                        Exit For
                    End If
                Else
                    'Environment
                    path(i).LightType = MonteCarlo.DirectLightType.Environment
                    If Not bLightPath Then
                        If m_DirectLight.Type = DirectType.none Or (i > 0 And Not bNoDiffuse) Then
                            ' After a specular bounce, the environment is read from a mip level.
                            ' The level is (1 - glossy)² * EnvMapMipMapCoeff: glossy 0.8 with
                            ' coefficient 0.035 gives 0.04 * 0.035 = 0.0014.
                            If EnvMapMipMap And EnvironmentHowLight And (bLastReflect Or bLastRefract) And i - 1 >= 0 And m_EnvMap IsNot Nothing Then
                                Dim dirV As Point3D = rs.V
                                dirV = v_RTParameters.ViewPort.Camera.Get_OriginNormalCamera(dirV)
                                Dim mipLevel As Single = 0
                                If bLastReflect Then
                                    mipLevel = CSng(Math.Pow(1.0F - path(i - 1).Glossy, 2) * EnvMapMipMapCoeff)
                                ElseIf bLastRefract Then
                                    ' For refraction, the nearest earlier vertex where the ray
                                    ' entered an object supplies the glossiness.
                                    For k As Integer = i - 1 To 0 Step -1
                                        If path(k).TEnter Then
                                            mipLevel = CSng(Math.Pow(1.0F - path(k).TGlossy, 2) * EnvMapMipMapCoeff)
                                            Exit For
                                        End If
                                    Next
                                End If
                                lightColor = m_EnvMap.MipMapValue(dirV, mipLevel, Nothing)
                            Else
                                lightColor = v_RTParameters.Scene.EnvironmentMap.Get_Value(rs)
                            End If
                            path(i).objRenderSession = rs
                            path(i).Color = lightColor
                            path(i).RType = Ray.RayType.Environment
                            Exit For
                        End If
                        i -= 1
                        Exit For
                    End If
                    i -= 1
                    Exit For
                End If
            Next

            ' When the loop runs to its end without Exit For, VB leaves i at path.Length, so it is
            ' pulled back to the last slot.
            If i > path.Length - 1 Then
                i = path.Length - 1
            End If

            ' Keeps vertices 0 .. i. An i of -1 leaves an empty array, and the camera path's count
            ' then becomes 0.
            ReDim Preserve path(i)

            Return i
        End Function

        <System.ComponentModel.Browsable(False)> Property PathWrongNoUse As Boolean = False

        ''' <summary>
        ''' Counts the failure, then cuts the path back to its last diffuse vertex at or before
        ''' length. The sampler is rewound by the draws made since that vertex, so a later mutation
        ''' resumes from there. Example: a failure at 4, last diffuse at 2 with I = 5 and Sampler.i
        ''' = 9 gives BackSteps(4) and length 2. With no diffuse vertex, length becomes -1.
        ''' </summary>
        Private Sub PathWrong(ByRef length As Integer, path As PathVertex(), ByRef Sampler As MetroSampler6i)
            If Not PathWrongNoUse Then
                g_MSPathWrong += 1UL
                Dim lastDiffuse As Integer = -1
                ' length is ByRef, so the caller's loop index is changed and the ReDim Preserve
                ' after the loop trims to it.
                For k As Integer = length To 0 Step -1
                    If path(k).RType = Ray.RayType.Diffuse Then
                        lastDiffuse = k
                        Exit For
                    End If
                Next
                length = lastDiffuse
                If length >= 0 Then
                    Sampler.BackSteps(Sampler.i - path(length).I)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Weights each surface light by LightMap intensity * area * π. An environment light gets
        ''' the total power of all the others, or keeps 0 when that total is 0. Example: surface
        ''' powers 2 and 6 plus one environment give the weights 2, 6 and 8.
        ''' </summary>
        Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
            Dim nLights As Integer = m_DirectLights.Count
            Dim lightPower As Single() = New Single(nLights - 1) {}
            Dim maxArea As Single = 1
            Dim totalPower As Single
            Dim maxPower As Single

            For Each light As MonteCarlo.DirectLight In m_DirectLights
                Dim area As Single = light.objInstance.Shape.Area(light.objInstance)
                If area > maxArea Then
                    maxArea = area
                End If
            Next

            totalPower = 0
            maxPower = 0
            For l As Integer = 0 To nLights - 1
                Dim LightInstance As Instance.BaseInstance = m_DirectLights(l).objInstance
                If Not TypeOf LightInstance Is Instance.Environment Then
                    If LightInstance.Material IsNot Nothing Then
                        Dim intensity As Single = CType(LightInstance.Material, Material.Surface).LightMap.Intensity
                        lightPower(l) = CSng(intensity * LightInstance.Shape.Area(LightInstance) * Math.PI)
                    End If
                    totalPower += lightPower(l)
                    maxPower = Math.Max(maxPower, lightPower(l))
                End If
            Next

            ' Only the first environment light found receives the total, because of the Exit For.
            If totalPower > 0 Then
                For p As Integer = 0 To nLights - 1
                    If TypeOf m_DirectLights(p).objInstance Is Instance.Environment Then
                        lightPower(p) = totalPower
                        Exit For
                    End If
                Next
            End If

            Return New Distribution.Distribution1D(lightPower, nLights)
        End Function

        ''' <summary>
        ''' Draws a light and a point on it exactly as GenerateLightSubpath does, but traces no
        ''' path. It returns an empty LightRay when there are no lights and a zero color when the
        ''' point's PDF is not positive.
        ''' </summary>
        Private Function GetDirectLightRay(v_RTParameters As Scene.RT_Parameters, ByRef LightSampler As MetroSampler6i, VertexIndex As Integer) As LightRay
            Dim DirectVertices As New List(Of PathVertex)

            Dim nsv_Sample As MetroSampler6i.SampleType = LightSampler.value(VertexIndex)
            Dim nlight As Integer
            Dim nDensity As Single = 1.0F

            If m_DirectLights.Length = 0 Then
                Return New LightRay
            End If

            If m_DirectLights.Length > 1 Then
                nlight = m_lightDistribution.SampleDiscrete(nsv_Sample.Light, nDensity)
            End If

            Dim tmpLight As New LightRay
            Dim RandLight As MonteCarlo.DirectLight = m_DirectLights(nlight)
            Dim LightInstance As Instance.BaseInstance = RandLight.objInstance
            Dim LightMaterial As Material.Surface = RandLight.objLightMaterial
            Dim LightSurface As Shape.SampleType = Nothing

            Dim vd As Point3D
            Dim pdf As Single
            Dim SurfaceNormal As Point3D
            Dim SurfacePoint As Point3D

            If RandLight.LightType = MonteCarlo.DirectLightType.Environment Then
                tmpLight.Color = CType(LightInstance, Instance.Environment).Sample_Li(nsv_Sample.Direct, vd, pdf)
                pdf = 1 / pdf

                vd = New Point3D(vd.X, vd.Z, -vd.Y)
                vd = v_RTParameters.ViewPort.Camera.Get_TransformNormal(vd)

                LightSurface = New Shape.SampleType(vd * 2000000000.0F, -vd, pdf)
            Else
                Dim pt(1) As Single
                pt(0) = nsv_Sample.Direct.X
                pt(1) = nsv_Sample.Direct.Y

                LightInstance.Shape.Sample(New PointF2D(pt(0), pt(1)), SurfaceNormal, SurfacePoint, LightInstance, Nothing)

                SurfacePoint = LightInstance.Get_TransformPoint(SurfacePoint)
                SurfaceNormal = LightInstance.Get_TransformNormal(SurfaceNormal)

                LightSurface = New Shape.SampleType(SurfacePoint, SurfaceNormal, 1.0F)
            End If

            If LightSurface.PDF > 0 Then
                tmpLight.Ray = Ray.GetRayByNewDirection(LightSurface.Sample, LightSurface.N, Ray.RayType.Direct)

                If RandLight.LightType <> MonteCarlo.DirectLightType.Environment Then
                    Dim LightrSession = New RenderSession(LightSurface.Sample,
                                                          LightSurface.N,
                                                          LightSurface.N,
                                                          LightSurface.N,
                                                          0,
                                                          v_RTParameters.ViewPort,
                                                          v_RTParameters.ViewPort.Camera,
                                                          v_RTParameters.Scene,
                                                          LightInstance,
                                                          LightMaterial,
                                                          tmpLight.Ray,
                                                          Nothing)
                    tmpLight.Color = LightMaterial.LightMap.Get_Value(LightrSession)
                End If

                tmpLight.PDF = LightSurface.PDF
                tmpLight.ID = nlight
                tmpLight.PDFChoose = 1 / nDensity
                tmpLight.Instance = LightInstance
            Else
                tmpLight.Color = Color.ColorF.Zero
            End If

            Return tmpLight
        End Function

        ''' <summary>
        ''' Samples the light already chosen for this path (LightRay.ID) as seen from a camera
        ''' vertex. It traces a shadow ray, and when the light is visible it scales the radiance by
        ''' both cosines, the light color and the inverse point PDF. The returned vertex's
        ''' Sample.PDF then carries the camera BRDF over |cos| toward the light, which GetRTColor
        ''' multiplies in.
        ''' </summary>
        Private Function GetDirectLightSample(ByRef CameraVertex As PathVertex, CameraSampler As MetroSampler6i, CameraVertexIndex As Integer, LightRay As LightRay) As PathVertex
            Dim rs As RenderSession = CameraVertex.objRenderSession
            Dim LightVertex As PathVertex = Nothing

            Dim RandLight As MonteCarlo.DirectLight = m_DirectLights(LightRay.ID)
            Dim LightInstance As Instance.BaseInstance = RandLight.objInstance
            Dim LightMaterial As Material.Surface = RandLight.objLightMaterial

            Dim rsDirect As RenderSession = rs.Clone
            rsDirect.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)

            Dim LightSamples As New Shape.RTSamples(1)

            Dim CustomSampler As MetroSampler6i = CType(rs.Sampler, MetroSampler6i)
            ' Uses slot CameraVertexIndex + 1 of the camera sampler, so each vertex's light sample
            ' moves with that depth's mutations.
            Dim nsv_Sample As MetroSampler6i.SampleType = CameraSampler.value(CameraVertexIndex + 1)

            Dim LightColor As Color.ColorF
            Dim vd As Point3D
            Dim pdf As Single
            Dim pOrigin As Point3D
            Dim SurfacePoint As Point3D
            Dim SurfaceNormal As Point3D
            Dim SurfacePdf As Single

            If RandLight.LightType = MonteCarlo.DirectLightType.Environment Then
                LightColor = CType(LightInstance, Instance.Environment).Sample_Li(nsv_Sample.Direct, vd, pdf)
                vd = New Point3D(vd.X, vd.Z, -vd.Y)
                vd = rs.Camera.Get_TransformNormal(vd)
                LightSamples.Samples(0) = New Shape.SampleType(vd * 2000000000.0F, vd, pdf)
            Else
                ' A surface light is sampled toward the shading point in the light's object space.
                ' The sample is kept only if the light's normal faces that point; otherwise no
                ' light sample is stored.
                pOrigin = LightInstance.Get_OriginPoint(rsDirect.P)
                LightInstance.Shape.Sample(pOrigin, nsv_Sample.Direct, SurfaceNormal, SurfacePoint, SurfacePdf, LightInstance, Nothing)

                Dim toOrigin As Point3D = (pOrigin - SurfacePoint).NormalizeFun
                If SurfaceNormal.DOT(toOrigin) > 0 Then
                    SurfacePoint = LightInstance.Get_TransformPoint(SurfacePoint)
                    SurfaceNormal = LightInstance.Get_TransformNormal(SurfaceNormal)
                    LightSamples.Samples(0) = New Shape.SampleType(SurfacePoint, SurfaceNormal, SurfacePdf)
                End If
            End If

            LightVertex.objRenderSession = rsDirect
            LightVertex.Sample.PDF = 1
            LightVertex.Sample.Sample = LightSamples.Samples(0).Sample

            If LightSamples.Samples(0).PDF > 0 Then
                Dim LightPoint As Point3D = LightSamples.Samples(0).Sample
                Dim Distance As Single = 0
                Dim ShadowRay As Ray

                If RandLight.LightType = MonteCarlo.DirectLightType.Environment Then
                    ShadowRay = Ray.GetRayByNewDirection(rs.P, LightSamples.Samples(0).N, Ray.RayType.Direct)
                    Distance = 2000000000.0F
                Else
                    ShadowRay = Ray.GetRayDirectLight(rs, LightPoint, Distance, Ray.RayType.Direct)
                End If

                Dim ShadowDirection As Point3D = ShadowRay.D

                ' The shadow ray must reach the light unblocked, otherwise the vertex's color
                ' stays at its default.
                Dim LumeRadiance As Color.ColorF = RT_GetLightShadow(rs, LightInstance, ShadowRay, Distance, rs.Depth + 1, True)

                If LumeRadiance <> Color.ColorF.Zero Then
                    LightVertex.newRay = ShadowRay

                    If RandLight.LightType <> MonteCarlo.DirectLightType.Environment Then
                        Dim LightrSession As New RenderSession(LightPoint, LightSamples.Samples(0).N, rs.N, rs.V, rs.Depth + 1, rs.Viewport, rs.Camera, rs.Scene, LightInstance, LightMaterial, rs.Ray, rs.Sampler)
                        LightColor = LightMaterial.LightMap.Get_Value(LightrSession)
                    End If

                    If LightColor <> Color.ColorF.Zero Then
                        LumeRadiance = LumeRadiance * Math.Abs(LightSamples.Samples(0).N.DOT(ShadowRay.D))
                        LumeRadiance = LumeRadiance * Math.Abs(rsDirect.N.DOT(ShadowRay.D))
                        LumeRadiance /= LightSamples.Samples(0).PDF
                        LumeRadiance *= LightColor
                        LumeRadiance *= 0.31830987F
                    Else
                        LumeRadiance = Color.ColorF.Zero
                    End If
                End If

                LightVertex.Color += LumeRadiance
            End If

            Dim retval As PathVertex = LightVertex
            retval.RType = Ray.RayType.Direct

            ' The BRDF factor is applied only when there is light and both rays exist. Otherwise
            ' Sample.PDF stays 1.
            If retval.Color <> Color.ColorF.Zero AndAlso retval.newRay IsNot Nothing AndAlso CameraVertex.oldRay IsNot Nothing Then
                Dim wi As Point3D = -retval.newRay.D
                Dim Cos As Single = CameraVertex.objRenderSession.N.DOT(wi)
                Dim fvalue As Single = BRDFD(CameraVertex.objRenderSession, CameraVertex.oldRay.D, wi, CType(CameraVertex.objRenderSession.Material, Material.Surface).BRDFD).Average
                retval.Sample.PDF *= (fvalue / Math.Abs(Cos))
            End If

            Return retval
        End Function

#End Region

#Region "Samples Modifiers"

        ''' <summary>
        ''' Has an empty body, so its calls in Precalc have no effect.
        ''' </summary>
        Public Sub ResetPixel()

        End Sub

#End Region

#End Region

#Region "Metropolis"

        ''' <summary>
        ''' Set by the bootstrap in Precalc and multiplied into every rescale in DrawSamples.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Property ToneFactor() As Single

        <System.ComponentModel.Browsable(False)> Property ToneMapPercSamples As Single

        <System.ComponentModel.Browsable(False)> Property LargeProb As Single

        ''' <summary>
        ''' Keeps a preset and a sample count consistent. Named presets map to 10, 100, 1000 and
        ''' 10000 samples; any other count is Custom.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements BELSAZO.Properties.Presets.iPresets

            Sub New(ByVal v_Presets As HaltonPresets)
                Me.Presets = v_Presets
            End Sub

            ''' <summary>
            ''' The count is stored without clamping and the preset is then derived from it, so
            ''' (Custom, 100) becomes Medium.
            ''' </summary>
            Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                Me.m_Presets = v_Presets
                Me.m_NumSamples = v_NumSamples

                Me.m_Presets = GetHaltonPresets()
            End Sub

            Private m_NumSamples As Integer

            Private m_Presets As HaltonPresets

            <System.ComponentModel.Browsable(False)>
            <BELSAZO.Properties.PresetsEnum()>
            Property Presets() As HaltonPresets
                Get
                    Return Me.m_Presets
                End Get
                Set(ByVal value As HaltonPresets)
                    Me.m_Presets = value

                    ' Custom leaves the current count unchanged.
                    Select Case Me.m_Presets
                        Case HaltonPresets.Low
                            Me.m_NumSamples = 10
                        Case HaltonPresets.Medium
                            Me.m_NumSamples = 100
                        Case HaltonPresets.High
                            Me.m_NumSamples = 1000
                        Case HaltonPresets.SuperHigh
                            Me.m_NumSamples = 10000
                        Case HaltonPresets.Custom

                    End Select
                End Set
            End Property

            Property NumSamples() As Integer
                Get
                    Return Me.m_NumSamples
                End Get
                Set(ByVal value As Integer)
                    ' Clamped to 1 .. 10000, then the preset is re-derived, so setting 1000
                    ' selects High.
                    Me.m_NumSamples = Clamp(value, 1, 10000)

                    Me.m_Presets = GetHaltonPresets()
                End Set
            End Property

            ''' <summary>
            ''' Applies the preset to this copy and returns a fresh value carrying both fields.
            ''' </summary>
            Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements BELSAZO.Properties.Presets.iPresets.GetPresetsByEnum
                Me.Presets = CType(v_Valore, HaltonPresets)
                Return New HaltonPresetsType(Me.m_Presets, Me.m_NumSamples)
            End Function

            Private Function GetHaltonPresets() As HaltonPresets
                Select Case Me.m_NumSamples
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
            ''' Always prints "Custom" with the count, for example "Custom 100", even for a named
            ''' preset.
            ''' </summary>
            Public Overrides Function ToString() As String Implements BELSAZO.Properties.Presets.iPresets.ToString
                Return "Custom " + Me.m_NumSamples.ToString
            End Function

            Public MaxVariance As Single
        End Structure

        Public Enum HaltonPresets
            Custom = -1
            Low = 0
            Medium = 1
            High = 2
            SuperHigh = 3
        End Enum

        Protected m_Quality As HaltonPresetsType

        <System.ComponentModel.TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter)), System.ComponentModel.Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> Property Quality As HaltonPresetsType
            Get
                Return Me.m_Quality
            End Get
            Set(ByVal value As HaltonPresetsType)
                Me.m_Quality = value
            End Set
        End Property

#Region "MetropolisLayout"

        Private largeStepPixelNum As Integer()

        ''' <summary>
        ''' Recorded by ResetMetropolis. Every ParametersForScreen created in RenderSamples sizes
        ''' its permutation from these.
        ''' </summary>
        Private width As Integer
        Private height As Integer

        Public Sub ResetMetropolis(v_width As Integer, v_height As Integer)

            largeStepPixelNum = New Integer(v_width * v_height - 1) {}

            For i = 0 To largeStepPixelNum.Length - 1
                largeStepPixelNum(i) = i
            Next

            ' Fills 0 .. n - 1 and shuffles it, so each pixel index appears once.
            Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)

            width = v_width
            height = v_height

        End Sub

#End Region

#Region "MetropolisCommon_k"
        ''' <summary>
        ''' One Metropolis step. Both samplers are mutated (or fully resampled on a large step), the
        ''' proposal is evaluated with pathl, and the acceptance a = min(1, new / current) is taken
        ''' from luminances. The current state is recorded with weight (1 - a) / current and the
        ''' proposal with a / new. Example: current 2, new 1 gives a = 0.5, weights 0.25 and 0.5.
        ''' The proposal is accepted with probability a. Returns whether a large step was taken.
        ''' </summary>
        Private Function GetMetroSamples(SampleIndex As Integer, ByRef largeStepPixelNum As Integer(), d As Single(), v_RTParameters As Scene.RT_Parameters, ByRef Samples As AA.Sample(), NumGeneratedSamples As Integer, ByRef v_SampleCamera As MetroSampler6i, ByRef v_SampleLight As MetroSampler6i, ByRef v_Position As PointF2D, ByRef v_Radiance As Color.RTColor, ByRef v_LumeRadiance As Single, ByRef v_RadianceW As Single, ByRef v_PDF As Single, v_MaxDepth As Integer) As Boolean

            ' Index 0 always takes a large step, so a chain's first step never mutates from a
            ' state that does not exist yet.
            Dim bLargeStep As Boolean = RandUnit() < LargeProb Or SampleIndex = 0
            Dim u1 As Single
            Dim u2 As Single
            Dim Position As PointF2D
            Dim Radiance As Color.RTColor

            ' Both samplers mutate together, so camera and light subpaths stay paired within a
            ' chain.
            Dim newSampleCamera As MetroSampler6i = v_SampleCamera.next(bLargeStep)
            Dim newSampleLight As MetroSampler6i = v_SampleLight.next(bLargeStep)

            If bLargeStep = True Then
                '' Start new markov chain
                Dim x0 As Integer = 0

                ' Sample Camera Point in screen space
                Dim y0 As Integer = 0
                ' x0 and y0 are 0, so the pixel comes straight from the shuffled permutation plus
                ' the per-pass jitter d. Mod binds tighter than +, so the column is n Mod width.
                ' The row is the whole quotient. Example: width 640 and n = 1283 give column 3 +
                ' d(0) and row 2 + d(1).
                Dim x1 As Integer = x0 + v_RTParameters.ViewPort.ScreenSize.X
                Dim y1 As Integer = x0 + v_RTParameters.ViewPort.ScreenSize.Y

                ' Bring random numbers in range
                u1 = x0 + largeStepPixelNum(SampleIndex) Mod (x1 - x0) + d(0)
                ' The row is the integer quotient of the permutation entry by the width. Each
                ' chain start in a pass therefore reaches a distinct pixel, offset by the pass
                ' jitter.
                u2 = CSng(y0 + largeStepPixelNum(SampleIndex) \ (x1 - x0)) + d(1)
                newSampleCamera.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, u1, u2))

            End If

            ' After a small step, slot 0 holds the mutated screen position rather than a pixel
            ' from the permutation.
            Position = newSampleCamera.value(0).Screen

            ' Evaluate radiance for proposed sample
            Radiance = pathl(v_RTParameters, Position.X, Position.Y, CType(newSampleCamera, Sampler), CType(newSampleLight, Sampler), v_MaxDepth)

            ' A diffuse red value of -1 is counted as a failed path.
            If Radiance.DiffuseChannel.R = -1 Then g_MSPathWrong += 1UL

            Dim newRadianceW As Single = 0.0F
            Dim PDF As Single = 1

            ' The two-stage map divides the proposal's radiance by the map value at its pixel.
            ' That value becomes the proposal's PDF, and it also scales the recorded weights
            ' below.
            If Me.TwoStage AndAlso m_imgTwoStage IsNot Nothing Then

                'sostituisci i sample della candidate - usato DIRETTA
                Dim px1 = Clamp(CInt(Position.X), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                Dim py1 = Clamp(CInt(Position.Y), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                PDF = m_imgTwoStage(px1 + py1 * v_RTParameters.ViewPort.ScreenSize.X)

                If PDF > 0 Then
                    Radiance.Multiply(1 / PDF)
                Else
                    Radiance = Color.RTColor.Zero
                End If
            End If

            newRadianceW = Radiance.ToColorF.Luminance
            ' When the chain has no current luminance yet, the state-sample branch below is
            ' skipped, so only the proposal can be recorded.
            Dim newGathering As Single = QuickMin(1.0F, newRadianceW / v_LumeRadiance)

            ' The current state is recorded only when it has luminance and the proposal is not
            ' certain to be accepted.
            If v_LumeRadiance > 0 And newGathering < 1 Then
                Dim wi As Single = 1.0F / v_LumeRadiance * (1 - newGathering)
                If Me.TwoStage Then wi *= v_PDF

                ' Record contribution of current sample
                If Single.IsInfinity(wi) Then
                    ' An infinite weight is stored as an empty sample, so it never reaches the
                    ' frame buffer.
                    Samples(1) = AA.Sample.Zero
                Else
                    Samples(1) = New AA.Sample(v_Position, v_Radiance, wi, 1 - newGathering, Color.RTColor.Zero)
                End If
            Else
                Samples(1) = AA.Sample.Zero
            End If

            ' Record contribution of proposed sample
            If newRadianceW > 0 Then
                ' Under two-stage, the weight is multiplied by the map value that divided the
                ' radiance, so the two cancel in the splat.
                Dim wi As Single = 1.0F / newRadianceW * newGathering
                If Me.TwoStage Then wi *= PDF

                If Single.IsInfinity(wi) Then
                    Samples(2) = AA.Sample.Zero
                Else
                    Samples(2) = New AA.Sample(Position, Radiance, wi, newGathering, Color.RTColor.Zero)
                End If
            Else
                Samples(2) = AA.Sample.Zero
            End If

            ' Randomly accept proposed path mutation
            If (RandUnit() < newGathering) Then
                ' The accepted samplers are copied into new instances, so a later mutation of the
                ' proposals cannot change the stored chain state.
                v_SampleCamera = New MetroSampler6i(newSampleCamera)
                v_SampleLight = New MetroSampler6i(newSampleLight)

                v_Position = Position
                v_Radiance = Radiance
                v_LumeRadiance = newRadianceW
                v_PDF = PDF
            End If

            ' RenderSamples keeps calling until this is True, so each chain start gives one run of
            ' small steps ending in one large step.
            Return bLargeStep

        End Function

        <System.ComponentModel.Browsable(False)> Property EnvMapDebug() As Boolean
            Get
                Return g_bTestEnvMap
            End Get
            Set(ByVal value As Boolean)
                g_bTestEnvMap = value
            End Set
        End Property

#Region "Samples Generation"

        ''' <summary>
        ''' Picks at most one lobe from the energy-preserving coefficients. First D + S + Ta is
        ''' scaled down to 1 when it is larger: 0.6, 0.5 and 0.4 become 0.4, 0.333 and 0.267.
        ''' ChooseBxDF then falls into [0, D) diffuse, [D, D + S) specular, [D + S, D + S + Ta)
        ''' transmission, or none. The chosen lobe's weight is set to 1 and Russian roulette may
        ''' then cancel it.
        ''' </summary>
        Sub GetBRDFsCoefficients(ByVal objMatSurface As Material.Surface, ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As Color.ColorF, ByRef ColorMapValue As Color.ColorF, ByRef nSpecularComponents As Integer)
            'BRDFS
            Dim Da As Single
            Dim Sa As Single
            Dim Ta As Single
            Dim DNPa As Single
            Dim SNPa As Single
            Dim ColorMapa As Color.ColorF

            objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, Da, Sa, Ta, DNPa, SNPa, ColorMapa)

            'NEW CODE - standard limit 1
            Dim standardColorMapTotal = D + S + Ta

            ' The scaling leaves the chosen probabilities summing to at most 1, so the lobe choice
            ' below is a proper split of [0, 1).
            If standardColorMapTotal > 1 Then
                standardColorMapTotal = 1 / standardColorMapTotal
                D = D * standardColorMapTotal
                S = S * standardColorMapTotal
                Ta = Ta * standardColorMapTotal
            End If

            Dim Neg As Single = 0
            Dim CoeffTNP = Ta

            ' Counts the nonzero specular and transmission coefficients before the choice zeroes
            ' them. The count is added onto the caller's value.
            If S > 0 Then nSpecularComponents += 1
            If CoeffTNP > 0 Then nSpecularComponents += 1

            ' Both the lobe choice and the roulette draw come from the sampler slot at this depth,
            ' so they mutate along with the rest of the path.
            Dim crValue = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
            Dim pdftmp = crValue.ChooseBxDF
            ' The chosen lobe's original probability is kept in Neg for the roulette test.
            If pdftmp < D Then
                bD = True
                bS = False
                bT = False
                S = 0
                Neg = D
                CoeffT = 0
                D = 1
            ElseIf pdftmp < D + S Then
                bD = False
                bS = True
                bT = False
                D = 0
                Neg = S
                CoeffT = 0
                S = 1
            ElseIf pdftmp < D + S + CoeffTNP Then
                bD = False
                bS = False
                bT = True
                D = 0
                S = 0

                Neg = CoeffTNP
                CoeffTNP = 1
                CoeffT = CoeffTNP
            Else
                bD = False
                bS = False
                bT = False
                D = 0
                S = 0
                CoeffT = 0

                Neg = 0
            End If

            ' Past MaxDepth * DepthRRThreshold, the lobe survives only if RR <= Neg *
            ' CInt(MaxDepth * threshold) / depth. MaxDepth 10 at depth 8 gives 5 / 8; D = 0.4
            ' gives Neg = 0.25, and RR = 0.3 ends the path.
            If Neg > 0 AndAlso ((r_RenderSession.Depth > Me.MaxDepth * Me.DepthRRThreshold) Or (Neg <= 0)) Then
                ' Compute RR throughput and termination probability
                Dim termProb As Single = CInt(Me.MaxDepth * Me.DepthRRThreshold) / r_RenderSession.Depth
                ' Possibly terminate tracing using Russian roulette
                Neg = Neg * termProb

                If crValue.RR > Neg Then
                    bD = False
                    bS = False
                    bT = False
                    D = 0
                    S = 0
                    CoeffT = 0
                    Neg = 0
                End If

            End If

        End Sub

        ''' <summary>
        ''' Samples a specular or transmission lobe only when the view vector lies on the normal's
        ''' side; otherwise the PDF is 0, and GeneratePath ends the path through PathWrong. The PDF
        ''' field becomes f * |cos| / pdf, a throughput weight, unlike the diffuse form f / |cos|.
        ''' </summary>
        Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.iBRDFS, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
            Dim u(1) As Single

            ' Get samples from BRDF if specular is effective
            Dim n As Point3D = r_RenderSession.N
            Dim v As Point3D = r_RenderSession.V
            Dim uv As Point3D

            If n.DOT(v) > 0 Then

                ' Compute sampled direction and PDF for BRDF sample
                Dim wi As Point3D = v_BRDFS.GetXDir(r_RenderSession)
                Dim wj As Point3D = n * wi

                Dim CustomSampler As MetroSampler6i = CType(r_RenderSession.Sampler, MetroSampler6i)

                Dim rayType = r_RenderSession.Ray.Type

                r_RenderSession.wo = Point3D.WorldToLocal(v, wi, wj, n)

                Dim nsample As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)

                'Get BrdfSamples into uv
                uv.Y = nsample.BSDF.X
                uv.Z = nsample.BSDF.Y

                BrdfSamples.Samples(0) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(uv.Y, uv.Z))

                With BrdfSamples.Samples(0)
                    If .PDF > 0 Then
                        .Sample = Point3D.LocalToWorld(.Sample, wi, wj, n)

                        Dim Cos = n.DOT(.Sample)

                        ' V and L are changed only for the BRDF call and restored at once, so the
                        ' caller's session keeps its vectors.
                        Dim oldV = r_RenderSession.V
                        r_RenderSession.V = v
                        Dim oldL = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1.0F

                        Dim fvalue = v_BRDFS.BRDFS(r_RenderSession).Average

                        r_RenderSession.V = oldV
                        r_RenderSession.L = oldL

                        .PDF = fvalue * Math.Abs(Cos) / .PDF
                    Else
                        .PDF = 0
                    End If
                End With

            Else
                BrdfSamples.Samples(0).PDF = 0
            End If

        End Sub

#End Region

        ''' <summary>
        ''' Registers two schema descriptions, both named for the MonteCarlo engine. Version 1.3
        ''' loads its inner schemas through the resource manager; version 1.2 has no resource
        ''' manager and lists older inner versions.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))

            Dim tmpSchema As XML.SchemaType
            tmpSchema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3F, "")
            tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "bn"))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2F, ""))
            Schemas.Add(tmpSchema)

            tmpSchema = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", Nothing, 1.2F, "")
            tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn"))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1F, ""))
            Schemas.Add(tmpSchema)

        End Sub

        ''' <summary>
        ''' Only the base attributes are written. Properties declared here, such as LargeProb,
        ''' TwoStage or DirectLight, are not stored by this override.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
        End Sub

        ''' <summary>
        ''' Reads back only what the base class reads.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            MyBase.ReadAttributes(Attributes)
        End Sub

        <System.ComponentModel.Browsable(False)> ReadOnly Property SaveBackUp() As Boolean Implements IMetropolis.SaveBackUp
            Get
                Return SaveHDRBackUp
            End Get
        End Property
#End Region

#Region "MultiChannelIntegration"

        ''' <summary>
        ''' Pixels per screen pass. getNextSamples splits this count into tasks.
        ''' </summary>
        Private m_DrawingNumPixel As Integer
        ''' <summary>
        ''' Running total of chain starts handed out, advanced atomically by getNextSamples.
        ''' </summary>
        Private m_SampleIndex As Long
        ''' <summary>
        ''' Chain starts per task. One task per screen pass takes the remainder instead.
        ''' </summary>
        Private m_NumSampleRefresh As Integer = 5000

        ''' <summary>
        ''' Keyed by screen pass number. RenderSamples adds a pass's jitter and permutation on first
        ''' use and drops the previous pass.
        ''' </summary>
        Private m_ParametersForScreen As Dictionary(Of Integer, ParametersForScreen)

        Private m_NumSamples As Long
        Private m_SamplesDone As Long
        Private m_SamplesDone2 As Long = 0
        Private m_NumTasksForScreen As Integer = 0
        ''' <summary>
        ''' The sum of Weight2 over all splats, times 1000000, held as Long so Interlocked.Add can
        ''' accumulate it across threads.
        ''' </summary>
        Private m_TotalWeight As Long = 0

#Region "AAEngine"

        <System.ComponentModel.Browsable(False)> Property NumSampleRefresh As Integer
            Get
                Return Me.m_NumSampleRefresh
            End Get
            Set(value As Integer)
                Me.m_NumSampleRefresh = value
            End Set
        End Property

        ''' <summary>
        ''' Returns only a count of placeholder samples, since RenderSamples chooses the actual
        ''' positions. Example: 307200 pixels with 62 tasks per pass: tasks 1 to 61 get 5000, and
        ''' task 62 (62 Mod 62 = 0) gets 307200 - 5000 * 61 = 2200.
        ''' </summary>
        Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As AA.Sample()

            Dim RetVal As AA.Sample() = New AA.Sample() {}

            Dim TaskSample As Integer = m_NumSampleRefresh

            ' The remainder goes to every task whose index is a multiple of the tasks per pass,
            ' which is the last task of each pass.
            If m_NumTasksForScreen > 0 Then
                If TaskIndex Mod m_NumTasksForScreen = 0 Then
                    TaskSample = m_DrawingNumPixel - (m_NumSampleRefresh * (m_NumTasksForScreen - 1))
                End If

            End If

            ' Interlocked reserves the range first, so several worker threads asking at the same
            ' time each see their own running index.
            Dim endIndex As Long = System.Threading.Interlocked.Add(m_SampleIndex, TaskSample)

            ' The reservation that crosses the total is cut to what is left, and later ones get 0.
            If endIndex >= m_NumSamples Then
                TaskSample = CInt(m_NumSamples - (endIndex - TaskSample))
                If TaskSample < 0 Then TaskSample = 0
            End If

            ' A count of 0 gives an upper bound of -1, an empty array.
            RetVal = New AA.Sample(TaskSample - 1) {}

            For i = 1 To TaskSample
                RetVal(i - 1) = New AA.Sample(New PointF2D(0, 0))
            Next

            Return RetVal
        End Function

#End Region

#End Region

#Region "FrameBuffer"

        ''' <summary>
        ''' Splats each output sample into the multichannel buffer, at its floored pixel when the
        ''' filter is None or through the filter table otherwise. The counts and weight are added
        ''' atomically. Once finished chain starts reach one more whole sample per pixel, or all are
        ''' done, the buffer is rescaled.
        ''' </summary>
        Public Overrides Sub DrawSamples(v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn As AA.Sample(), ByRef arSamplesOut As AA.Sample())
            Dim mc = v_RTParameters.ViewPort.Multichannel
            Dim weight As Single = 0

            For Each smp In arSamplesOut

                ' Weight and Weight2 go to the buffer unchanged. Only Weight2 enters the total
                ' used for normalisation.
                If Me.Filter = Filters.None Then
                    mc.AddValue(CInt(Math.Floor(smp.Position.X)), CInt(Math.Floor(smp.Position.Y)), smp.OriginalColor, smp.Weight, smp.Weight2)
                Else
                    mc.AddValue(smp.Position.X, smp.Position.Y, smp.OriginalColor, Me.m_arFilter, smp.Weight, smp.Weight2)
                End If

                weight += smp.Weight2

            Next

            ' Progress counts chain starts (the input samples), not splats, so one sample per
            ' pixel means one start per pixel.
            System.Threading.Interlocked.Add(m_SamplesDone, arSamplesIn.Count)
            System.Threading.Interlocked.Add(m_SamplesDone2, arSamplesOut.Count)
            System.Threading.Interlocked.Add(m_TotalWeight, CLng(weight * 1000000))

            If (Math.Floor(Me.m_SamplesDone / m_DrawingNumPixel) >= Me.Status.SamplePerPixel + 1) Or (Me.m_SamplesDone >= Me.m_NumSamples) Then

                Dim Samples = m_Quality.NumSamples

                ' Scale = ToneFactor * total starts / total weight. ToneFactor 0.01, 30720000
                ' starts and weight 1536000 give 0.2.
                Dim ScaleFactor As Single = CSng(ToneFactor * (Me.m_NumSamples / (m_TotalWeight / 1000000)))

                If Me.m_TotalWeight > 0 Then
                    mc.RefreshAllValues(ScaleFactor, Samples, True)
                End If

                Me.Status.IncSamplePerPixel()

            End If

        End Sub

#End Region

#Region "RenderSamples"

        ''' <summary>
        ''' Runs the Markov chains for one task. Chain state (samplers, position, radiance,
        ''' luminance, PDF) lives only in this call, and each input sample starts a run that ends on
        ''' the next large step. Every non-empty step sample is collected into Results, which grows
        ''' as needed and is trimmed at the end.
        ''' </summary>
        Public Overrides Sub RenderSamples(TaskIndex As Integer, v_RTParameters As Scene.RT_Parameters, ByRef Samples As AA.Sample(), ByRef Results As AA.Sample())

            ' A first guess at the size: two records per step times about Ceiling(1 / LargeProb)
            ' steps per chain start. The buffer doubles when the guess is passed.
            Results = New AA.Sample(CInt(System.Linq.Enumerable.Count(Samples) * 2 * Math.Ceiling(1 / Me.LargeProb))) {}

            Dim arSamples = New AA.Sample() {}

            Dim SampleCount As Integer = -1

            Dim pixelSampler As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim pixelSamplerLight As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim pixelLargePosition As PointF2D
            Dim pixelAverageRadiance = Color.RTColor.Zero
            Dim LumeRadiance As Single = 0
            Dim radianceW As Single = 0
            Dim pdf As Single = 0

            ' Tasks 1 to 62 form pass 1 and tasks 63 to 124 form pass 2, which assumes task
            ' indices start at 1.
            Dim keyrow = CInt(Math.Ceiling(TaskIndex / Me.m_NumTasksForScreen))

            ' Every test and read of the dictionary is made under the lock, which stops two
            ' threads adding the same pass. Creating a pass also drops the previous
            ' pass's permutation, so a task still running in that older pass after the next one
            ' starts is not covered here.
            Dim d As Single()
            Dim largeStepPixelNum As Integer()
            SyncLock Me.m_ParametersForScreen
                If (Not Me.m_ParametersForScreen.ContainsKey(keyrow)) Then
                    Me.m_ParametersForScreen.Add(keyrow, New ParametersForScreen(keyrow, width, height))
                    If (Me.m_ParametersForScreen.ContainsKey(keyrow - 1)) Then
                        Me.m_ParametersForScreen(keyrow - 1).EraseItems()
                        Me.m_ParametersForScreen.Remove(keyrow - 1)
                    End If
                End If

                d = Me.m_ParametersForScreen(keyrow).d
                largeStepPixelNum = Me.m_ParametersForScreen(keyrow).largeStepPixelNum
            End SyncLock

            For s As Integer = 1 To System.Linq.Enumerable.Count(Samples)
                ' Maps the task's samples onto indices within its pass. With 5000 per task, task 3
                ' covers 10000 .. 14999 and task 62 covers 305000 .. 307199, so each pass reaches
                ' every permutation entry once.
                Dim sampleIndex As Integer = s + (m_NumSampleRefresh * (((TaskIndex - 1) Mod m_NumTasksForScreen) + 1 - 1))
                sampleIndex -= 1
                ' The depth budget is fixed for every step of one chain start and cycles with the
                ' index.
                Dim nramps = sampleIndex Mod (Me.MaxDepth + 1)

                Dim woDepth As Boolean = False
                While (Not woDepth)

                    ' Cancellation is checked before every step. Results gathered so far are
                    ' trimmed and kept.
                    If v_RTParameters.Rendering = False Then
                        ReDim Preserve Results(SampleCount)
                        Exit Sub
                    End If
                    arSamples = New AA.Sample(2) {}

                    ' The chain state is passed ByRef and updated only when GetMetroSamples
                    ' accepts a proposal.
                    woDepth = GetMetroSamples(sampleIndex, largeStepPixelNum, d, v_RTParameters, arSamples, 0, pixelSampler, pixelSamplerLight, pixelLargePosition, pixelAverageRadiance, LumeRadiance, radianceW, pdf, nramps)

                    ' Slot 1 holds the current-state record and slot 2 the proposal. Slot 0 is
                    ' never filled.
                    For t = 1 To 2

                        If arSamples(t).Weight > 0 Then
                            arSamples(t).OriginalColor.AA = 1
                            ' When full, the buffer doubles, so appending stays cheap over long
                            ' runs.
                            If SampleCount >= Results.Length - 1 Then ReDim Preserve Results(Results.Length * 2)
                            SampleCount += 1
                            Results(SampleCount) = arSamples(t)
                        End If
                    Next
                End While
            Next
            ' A task that recorded nothing ends with an upper bound of -1, an empty array.
            ReDim Preserve Results(SampleCount)
        End Sub

#End Region

#End Region

#Region "Status"

#Region "Samples"

        <System.ComponentModel.Browsable(False)> Overrides ReadOnly Property SampleIndex() As ULong
            Get
                Return CULng(Me.m_SamplesDone)
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Overrides ReadOnly Property SampleNumber() As ULong
            Get
                Return CULng(Me.m_NumSamples)
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Random draws asked for through the base engine come from RandUnit, not from the
        ''' Metropolis samplers.
        ''' </summary>
        Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            Return RandUnit()
        End Function

#Region "IMetropolis"

        ''' <summary>
        ''' Setting the filter rebuilds m_arFilter at once, so the table must already be allocated.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Public Property Filter() As Filters

            Get
                Return m_Filter
            End Get
            Set(ByVal value As Filters)
                m_Filter = value
                Me.PrecalcFilter()
            End Set
        End Property

        ''' <summary>
        ''' Samples the kernel at 10001 evenly spaced points on [0, 1]. Index 2500 reads x = 0.25.
        ''' </summary>
        Private Sub PrecalcFilter()
            For index = 0 To 10000
                m_arFilter(index) = ApplyFilters(CSng(index / 10000))
            Next
        End Sub

        ''' <summary>
        ''' Each kernel first doubles X, so the table spans a kernel distance of 0 to 2. Catmull-Rom
        ''' gives 1 at 0 and 0 at 1. Mitchell-Netravali gives (16 / 3) / 6 ≈ 0.889 at 0 and 0 at 2.
        ''' Lanczos uses sin(X) / X times sin(3X) / (3X). None gives 1, and an unknown filter gives
        ''' 0.
        ''' </summary>
        Private Function ApplyFilters(ByVal X As Single) As Single

            Select Case m_Filter
                Case Filters.CatmullRom
                    Dim t As Single

                    ' Table inputs are never negative, so only the branches for X >= 0 are
                    ' reached. At X = 2 no branch matches and t stays 0.
                    X *= 2

                    If X < -2.0F Then
                        t = 0.0F
                    ElseIf X < -1.0F Then
                        t = CSng(0.5 * (4.0F + X * (8.0F + X * (5.0F + X))))
                    ElseIf (X < 0.0F) Then
                        t = CSng(0.5 * (2.0F + X * X * (-5.0F - 3.0F * X)))
                    ElseIf (X < 1.0F) Then
                        t = CSng(0.5 * (2.0F + X * X * (-5.0F + 3.0F * X)))
                    ElseIf (X < 2.0F) Then
                        t = CSng(0.5 * (4.0F + X * (-8.0F + X * (5.0F - X))))
                    End If

                    Return t

                Case Filters.MitchellNetravali

                    ' X > 1 uses the outer cubic piece; otherwise the inner piece applies.
                    X *= 2

                    If X > 1 Then
                        Return CSng((-7.0F / 3.0F * X * X * X + 12.0F * X * X - 20.0F * X + 32.0F / 3.0F) * (1 / 6))
                    Else
                        Return CSng((7.0F * X * X * X - 12.0F * X * X + 16.0F / 3.0F) * (1 / 6))
                    End If

                Case Filters.Lanczos

                    X *= 2.0F

                    ' The X = 0 case is handled first, which avoids dividing 0 by 0 in both sinc
                    ' terms.
                    If X = 0 Then Return 1

                    Dim L3 = CSng(Math.Sin(X * 3) / (X * 3))

                    Return CSng(Math.Sin(X) / X) * L3

                Case Filters.None
                    Return 1

            End Select

            Return 0

        End Function

        <System.ComponentModel.Browsable(False)> ReadOnly Property SamplePerPixel() As Integer Implements IMetropolis.SamplePerPixel
            Get
                Return Me.Status.SamplePerPixel
            End Get
        End Property

#End Region

        <System.ComponentModel.Browsable(False)> ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
            Get
                Return False
            End Get
        End Property

#Region "Sampling"

        ''' <summary>
        ''' Builds a two-dimensional low-discrepancy point for index n. With n = 1 and zero
        ''' scrambles both coordinates are 0.5.
        ''' </summary>
        Private Shared Sub Sample02(ByVal n As UInteger, ByVal scramble() As UInteger, ByRef sample() As Single)
            sample(0) = VanDerCorput(n, scramble(0))
            sample(1) = Sobol2(n, scramble(1))
        End Sub

        Private Shared Function VanDerCorput(ByVal n As UInteger, ByVal scramble As UInteger) As Single
            'reverse the order of the bits
            n = (n << 16) Or (n >> 16)
            ' Together with the halves swap above, the masked swaps exchange bytes, nibbles, bit
            ' pairs and single bits, reversing all 32 bits. With n = 1 the result is &H80000000.
            n = CType(((n And &HFF00FF) << 8) Or ((n And &HFF00FF00) >> 8), UInteger)
            n = CType(((n And &HF0F0F0F) << 4) Or ((n And &HF0F0F0F0) >> 4), UInteger)
            n = CType(((n And &H33333333) << 2) Or ((n And &HCCCCCCCC) >> 2), UInteger)
            n = CType(((n And &H55555555) << 1) Or ((n And &HAAAAAAAA) >> 1), UInteger)
            ' XOR with the scramble shifts the whole sequence, so each pass gets a different
            ' jitter.
            n = CType((n Xor scramble), UInteger)
            ' The top 24 bits become a fraction in [0, 1) that a Single holds exactly, and the
            ' minimum keeps the result below 1.
            Return Math.Min(((n >> 8) And &HFFFFFFUL) / 16777216.0F, 0.99999994F)
        End Function

        ''' <summary>
        ''' Each set bit of n XORs the current direction number into the result. n = 2 skips
        ''' &amp;H80000000, then applies &amp;HC0000000, which gives 0.75.
        ''' </summary>
        Private Shared Function Sobol2(n As UInteger, scramble As UInteger) As Single
            Dim v As UInteger = &H80000000UI
            While n <> 0
                If (n And 1UL) <> 0 Then scramble = CUInt(scramble Xor v)
                n >>= 1
                v = CUInt(v Xor (v >> 1))
            End While
            Return Math.Min(((scramble >> 8) And &HFFFFFFUL) / 16777216.0F, 0.99999994F)
        End Function

#End Region

#Region "Two Stage"
        ''' <summary>
        ''' Bilinear read of a coarse map at fractional coordinates. The neighbour column follows
        ''' the sign of the rounding remainder: 13.7 rounds to 14 with remainder -0.3, so it blends
        ''' columns 14 and 13 with weights 0.7 and 0.3. Clamping first keeps both neighbours inside
        ''' the map.
        ''' </summary>
        Private Function ImgBifilterPixel(ByRef arImg As Single(), picSize As Point2D, ByRef pUV As PointF2D) As Single

            Dim valueX, valueY As Single

            valueX = pUV.X
            valueY = pUV.Y

            valueX = Clamp(valueX, 0.0F, CSng(picSize.X - 1))
            valueY = Clamp(valueY, 0.0F, CSng(picSize.Y - 1))

            Dim Q11x, Q21x As Integer
            Dim Q11y, Q12y As Integer
            Dim t, p, nt, np As Single

            Q11x = CInt(valueX)
            t = valueX - Q11x
            '' Q21 is the same, only offset
            Q21x = Q11x + Math.Sign(t)
            t = Math.Abs(t)
            nt = 1.0F - t
            Q11y = CInt(valueY)
            p = valueY - Q11y
            ' Q12 is the same, only offset
            Q12y = Q11y + Math.Sign(p)
            p = Math.Abs(p)
            np = 1.0F - p

            Dim W11, W21, W12, W22 As Single ' Weights for the pixels
            ' When one offset is zero, only that axis is blended. When both are zero, the pixel is
            ' returned unchanged.
            If (t = 0 Or p = 0) Then
                If (t = 0 And p <> 0) Then
                    '' P-Direction
                    W22 = 0
                    W12 = p
                    W21 = 0
                    W11 = np
                ElseIf (t <> 0 And p = 0) Then
                    W22 = 0
                    W12 = 0
                    W21 = t
                    W11 = nt
                Else
                    '' For the (most like) pathological case, that both values fall on
                    '' the same pixel
                    W22 = 0
                    W12 = 0
                    W21 = 0
                    W11 = 1
                End If
            Else
                ' Calculate weights for the other cases
                W22 = t * p
                W12 = nt * p
                W21 = t * np
                W11 = nt * np
            End If

            ' The four weights always sum to 1, so a flat map comes back at the same value.
            Dim finalValue = W11 * ImgGetValue(arImg, picSize, Q11x, Q11y) +
                         W21 * ImgGetValue(arImg, picSize, Q21x, Q11y) +
                         W12 * ImgGetValue(arImg, picSize, Q11x, Q12y) +
                         W22 * ImgGetValue(arImg, picSize, Q21x, Q12y)

            Return finalValue

        End Function

        Private Function ImgGetValue(ByRef arImg As Single(), picSize As Point2D, X As Integer, Y As Integer) As Single
            Return arImg(X + Y * picSize.X)
        End Function

        ''' <summary>
        ''' Gaussian-weighted sum over a (2r + 1)² window. With deviation 0.5 the centre weight is
        ''' about 0.64 and the 25 weights sum to about 1.03, so the result stays close to the local
        ''' mean.
        ''' </summary>
        Private Function imgGaussPixel(ByRef arOrigImg As Single(), picOriginSize As Point2D, ByRef pDestUV As Point2D) As Single
            Dim valueX, valueY As Single

            valueX = pDestUV.X
            valueY = pDestUV.Y

            Dim x, y As Integer

            x = CInt(Math.Floor(valueX))
            y = CInt(Math.Floor(valueY))

            x = Clamp(x, 0, picOriginSize.X - 1)
            y = Clamp(y, 0, picOriginSize.Y - 1)

            Dim distance As Single = 0

            Dim gauss As Single, srcX As Integer, srcY As Integer, valuesRGB As Single

            For dy As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius

                For dx As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius

                    srcX = x + dx
                    srcY = y + dy

                    ' Neighbours outside the map are mirrored through the centre pixel. Any still
                    ' outside after mirroring are skipped.
                    If srcX < (0) Or srcX >= (picOriginSize.X) Then srcX = x - dx
                    If srcY < (0) Or srcY >= (picOriginSize.Y) Then srcY = y - dy

                    If (srcX < 0 Or srcX >= (picOriginSize.X) Or srcY < 0 Or srcY >= (picOriginSize.Y)) Then
                        Continue For
                    End If

                    ' The weight uses the continuous Gaussian density and is not renormalised by
                    ' the sum of the window's weights.
                    gauss = CSng((1 / (2.0 * Math.PI * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev)) * Math.Exp(-(dx * dx + dy * dy) / (2 * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev)))
                    valuesRGB = arOrigImg(srcX + srcY * picOriginSize.X)

                    distance += (gauss * valuesRGB)
                Next

            Next

            Return distance
        End Function

#End Region

#Region "Path structures"

        Private Structure PathVertex
            Public Alpha As Color.ColorF
            Public objRenderSession As RenderSession
            Public Sample As BRDF.SampleType
            Public DirectVertices As List(Of PathVertex)
            Public Color As Color.ColorF
            Public RType As Ray.RayType
            Public oldRay As Ray
            Public I As Integer
            Public newRay As Ray
            Public Opacity As Color.ColorF
            Public Environment As Color.ColorF
            Public cosAltezza As Single
            Public VertexColor As Color.ColorF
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
            Public beta As Color.ColorF

            ''' <summary>
            ''' Copies only the session and the two rays. Every other field starts at its default.
            ''' </summary>
            Public Sub New(v_PathVertex As PathVertex)
                objRenderSession = v_PathVertex.objRenderSession
                newRay = v_PathVertex.newRay
                oldRay = v_PathVertex.oldRay
            End Sub

            Public Sub New(v_objRenderSession As RenderSession)
                objRenderSession = v_objRenderSession
            End Sub

            ''' <summary>
            ''' The computed color is cached in VertexColor. Calling through an array element stores
            ''' the cache in that element. A color that is truly zero is recomputed on every call,
            ''' and refraction vertices always return zero.
            ''' </summary>
            Public Function getVertexColor() As Color.ColorF
                If Not (VertexColor <> BELSAZO.Color.ColorF.Zero) Then
                    Select Case RType
                        Case Ray.RayType.Diffuse
                            Dim diffuseColor As Color.ColorF = objRenderSession.Material.ColorMap.Get_Value(objRenderSession)
                            VertexColor = diffuseColor
                        Case Ray.RayType.Reflect
                            Dim specularColor As Color.ColorF = CType(objRenderSession.Material, Material.Surface).SpecularColorMap.Get_Value(objRenderSession)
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

            ''' <summary>
            ''' GeneratePath marks both emitter hits and environment hits with the Environment type,
            ''' so both count as lights here.
            ''' </summary>
            Public ReadOnly Property IsLight As Boolean
                Get
                    Return RType = Ray.RayType.Environment
                End Get
            End Property

            ''' <summary>
            ''' Returns zero for a non-light or for a neighbour at the same position. Otherwise it
            ''' reads the environment along the direction to the neighbour, or the surface's light
            ''' map.
            ''' </summary>
            Public Function Le(v_RTParameters As Scene.RT_Parameters, v As PathVertex) As Color.ColorF
                If Not IsLight Then Return BELSAZO.Color.ColorF.Zero

                Dim w As Point3D = v.P - P
                If w.LengthSquared = 0 Then Return BELSAZO.Color.ColorF.Zero

                w.Normalize()
                If IsInfiniteLight Then
                    Return CType(objRenderSession.Instance, Instance.Environment).Le(v_RTParameters, New Ray(P, w, Ray.RayType.Environment))
                Else
                    Return CType(objRenderSession.Instance.Material, Material.Surface).LightMap.Get_Value(objRenderSession)
                End If
            End Function

            Public ReadOnly Property IsInfiniteLight As Boolean
                Get
                    Return RType = Ray.RayType.Environment And LightType = MonteCarlo.DirectLightType.Environment
                End Get
            End Property

            Public ReadOnly Property IsConnectible As Boolean
                Get
                    Return True
                End Get
            End Property

            ''' <summary>
            ''' Returns the stored vertex color toward any distinct point that is not an infinite
            ''' light.
            ''' </summary>
            Public Function f([next] As PathVertex) As Color.ColorF
                Dim wi As Point3D = [next].P - P
                If wi.LengthSquared = 0 Then Return BELSAZO.Color.ColorF.Zero

                wi.Normalize()
                If Not IsInfiniteLight Then Return Me.Color

                Return Nothing
            End Function

            Public Shared Function CreateCamera(camera As Instance.BaseCamera, ci As Ray, beta As Color.ColorF) As PathVertex
                Dim vertex As New PathVertex
                vertex.RType = Ray.RayType.Screen
                vertex.newRay = ci
                vertex.Alpha = beta
                vertex.beta = beta
                Return vertex
            End Function

            Public Shared Function CreateLight(ei As Ray, beta As Color.ColorF, pdf As Single) As PathVertex
                Return New PathVertex With {.RType = Ray.RayType.Environment, .newRay = ei, .Alpha = beta, .beta = beta, .pdfFwd = pdf}
            End Function

            Public Shared Function CreateSurface(si As Ray, beta As Color.ColorF, pdf As Single, prev As PathVertex) As PathVertex
                Dim vertex As New PathVertex
                vertex.newRay = si
                vertex.Alpha = beta
                vertex.beta = beta
                vertex.pdfFwd = prev.ConvertDensity(pdf, vertex)
                Return vertex
            End Function

            Public Function ConvertDensity(pdf As Single, [next] As PathVertex) As Single
                If [next].IsInfiniteLight Then Return pdf

                Dim w As Point3D = [next].P - P
                If w.LengthSquared = 0 Then Return 0

                Dim invDist2 As Single = 1 / w.LengthSquared
                If [next].IsOnSurface Then
                End If

                Return 0
            End Function

            Public ReadOnly Property IsOnSurface As Boolean
                Get
                    Return True
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' The light chosen for a whole path. ID indexes m_DirectLights, Ray is where the light
        ''' subpath starts, PDFChoose is the reciprocal of the selection density, PDF is the sampled
        ''' point's density, and Color is the emitted color.
        ''' </summary>
        Public Structure LightRay
            Public ID As Integer
            Public Ray As Ray
            Public PDFChoose As Single
            Public PDF As Single
            Public Color As Color.ColorF
            Public Instance As Instance.BaseInstance
        End Structure

#End Region

    End Class

End Namespace
