' Renders an image by Metropolis light transport on top of the MonteCarlo engine, reusing its
' light list, channel settings and environment map. Precalc must run first. It can render a
' direct-light layer with a nested engine, builds the light-selection distribution, can build a
' low-resolution luminance map for two-stage mode, and traces independent bootstrap paths whose
' mean luminance becomes ToneFactor. The caller then uses getNextSamples for batch sizes,
' RenderSamples to run one Markov chain per batch through GetMetroSamples, and DrawSamples to
' splat results and refresh the image. Shared counters change through Interlocked, and the
' per-screen table is guarded by SyncLock.
Imports System.Threading
Imports System.Reflection
Imports System.ComponentModel
Imports BELSAZO.Xml
Imports BELSAZO.Color
Imports System.Drawing

Imports BELSAZO.BRDF
Imports BELSAZO.Material
Imports BELSAZO.Instance

Imports BELSAZO.Engine.AA
Imports BELSAZO.Engine.AA.Sampling


Namespace Engine.Render


#Region "Metropolis Light Transport"

    ''' <summary>
    ''' Every path value is produced by pathl: it builds a camera path with GeneratePath, joins it
    ''' to a light with Lpath or Lbidir, and sums it with GetRTColor. GetMetroSamples turns these
    ''' values into weighted splats.
    ''' </summary>
    Public Class Metropolis
        Inherits MonteCarlo
        Implements IMetropolis

        ''' <summary>
        ''' Counts the completed passes, measured in samples per pixel. DrawSamples advances it each
        ''' time the drawn samples cross the next whole pass, and SamplePerPixel exposes it.
        ''' </summary>
        <Browsable(False)> _
        Public Property Status As RTStatus


        ''' <summary>
        ''' Exposed to callers through the read-only IMetropolis.SaveBackUp property.
        ''' </summary>
        <Browsable(False)> _
        Public Property SaveHDRBackUp As Boolean = True



#Region " Costruttore "
        ''' <summary>
        ''' The constructor and Clear both go through Initialize, so a cleared engine gets the same
        ''' defaults as a new one.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub
        ''' <summary>
        ''' Raised while Precalc runs the two-stage and bootstrap passes, and lowered again when
        ''' each pass finishes.
        ''' </summary>
        Private m_BootStrap As Boolean = False

        Private Sub Initialize()
            Try

                MyBase.m_Sampling = MonteCarlo.Sampling.Custom

                ' The MaxDepth setter also derives the sampler size. For 10 it sets m_MaxDepth2 to
                ' CInt(12.5) = 12, because CInt rounds halves to even, and m_MaxSamples to 72.
                Me.MaxDepth = 10


                ' A new DirectLightAttributes starts with Type none and 32 samples, so by default
                ' Precalc runs no direct-light prepass.
                m_DirectLight = New DirectLightAttributes

                ' Sample positions are chosen inside GetMetroSamples, not by an anti-aliasing
                ' engine, so the AAEngine input connection is dropped from the base collection.
                MyBase.m_colInConnection.Remove("AAEngine")


                ' The Medium preset sets NumSamples to 100. Precalc multiplies this by the pixel
                ' count to get the total number of chain steps.
                Me.m_Quality = New HaltonPresetsType(HaltonPresets.Medium)

                ' ReDim takes an upper bound, so the table holds 10001 entries, indices 0 to
                ' 10000. It must exist before the Filter setter runs, because that setter calls
                ' PrecalcFilter, which fills every entry.
                ReDim Me.m_arFilter(10000)


                ' Assigning Filter also fills m_arFilter through PrecalcFilter.
                Me.Filter = Filters.MitchellNetravali


                Me.Status = New RTStatus()

                ' The bootstrap traces 0.25 times the pixel count of independent paths. For an
                ' 800x600 image that is 120000 paths.
                Me.ToneMapPercSamples = 0.25
                ' Each Metropolis step is a large step, a fresh sample, with probability 0.3;
                ' otherwise it is a small mutation of the current state.
                Me.LargeProb = 0.3

                ' Closes every file that was opened through the Visual Basic FileSystem functions.
                FileSystem.Reset()

            Catch ex As System.Exception
                ' Any failure during setup is rethrown wrapped in the project's own exception
                ' type.
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                ' The base class resets first, then Initialize puts this engine's defaults back
                ' over it.
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        <Browsable(False)> Public ReadOnly Property MSRayErrors As Integer
            Get
                ' Reads a module-wide counter shared by every engine in the process, not one kept
                ' per instance.
                Return modNow3D.g_MSRayErrors
            End Get
        End Property
#End Region

#Region "Property BaseRenderEngine"

        <Browsable(False)> _
        Public Overrides Property AAEngine() As BaseAAEngine
            Get
                Return MyBase.AAEngine
            End Get
            Set(ByVal value As BaseAAEngine)
                MyBase.AAEngine = value
            End Set
        End Property

        ''' <summary>
        ''' These channel properties hand back the base class fields unchanged. Browsable(False)
        ''' only hides them from the property grid.
        ''' </summary>
        <Browsable(False)> _
        Public Overrides ReadOnly Property Diffusion As ChannelAttributes
            Get
                Return m_Diffusion
            End Get
        End Property


        <Browsable(False)> _
        Public Overrides ReadOnly Property Reflection As ChannelAttributes
            Get
                Return m_Reflection
            End Get
        End Property


        <Browsable(False)> _
        Public Overrides ReadOnly Property ReflectionInternal As ChannelAttributes
            Get
                Return m_ReflectionInternal
            End Get
        End Property


        <Browsable(False)> _
        Public Overrides ReadOnly Property Refraction As ChannelAttributes
            Get
                Return m_Refraction
            End Get
        End Property


        <Browsable(False)> _
        Public Overrides ReadOnly Property [Shadows] As ChannelAttributes
            Get
                Return m_Shadows
            End Get
        End Property


        ''' <summary>
        ''' When True, GetRTColor multiplies the running colour by the BRDF of the next vertex
        ''' wherever two diffuse vertices follow each other.
        ''' </summary>
        <Browsable(False)> Public Overrides Property Mutual As Boolean = False


        <Browsable(False)> Public Overrides Property PDFTryDirect As Integer = 100


        <Browsable(False)> Public Overrides Property NoCausticByDiffusion As Boolean
            Get
                Return m_NoCausticByDiffusion
            End Get
            Set(ByVal value As Boolean)
                m_NoCausticByDiffusion = value
            End Set
        End Property

        <Browsable(False)> Public Overrides Property AdjustSampleByIntensity As Boolean
            Get
                Return m_AdjustSampleByIntensity
            End Get
            Set(ByVal value As Boolean)
                m_AdjustSampleByIntensity = value
            End Set
        End Property


        ''' <summary>
        ''' Shadows the base property and maps straight onto m_DepthOfField.Enable. When it is on,
        ''' pathl takes the lens position from the camera sampler's first slot.
        ''' </summary>
        Public Shadows Property DepthOfField As Boolean
            Get
                Return Me.m_DepthOfField.Enable
            End Get
            Set(ByVal value As Boolean)
                Me.m_DepthOfField.Enable = value
            End Set
        End Property
#End Region

#Region " Property Modificate "

        ''' <summary>
        ''' Russian roulette in GetBRDFsCoefficients starts once the depth passes MaxDepth times
        ''' this value, which is 5 for MaxDepth 10.
        ''' </summary>
        Private Property DepthRRThreshold As Single = 0.5


        ''' <summary>
        ''' When True and DirectMetropolis is False, pathl also traces a light path and joins it to
        ''' the camera path with Lbidir; otherwise Lpath does light sampling only.
        ''' </summary>
        <Browsable(False)> _
        Public Property Bidirectional As Boolean = True

        ''' <summary>
        ''' When a direct-light prepass is active, pathl scales path radiance by 1 -
        ''' CoeffReduceIndirect, which is 0.8 by default.
        ''' </summary>
        <Browsable(False)> _
        Public Property CoeffReduceIndirect As Single = 0.2

#End Region

#Region " Nuove Property "
        Private m_MaxDepth, m_MaxDepth2, m_MaxSamples As Integer

        <Browsable(False)> _
        Public Overridable Property MaxDepth As Integer
            Get
                Return m_MaxDepth
            End Get
            Set(ByVal value As Integer)
                ' The value is clamped to 0..100. pathl sizes its path arrays as CInt(MaxDepth *
                ' 1.25) + 1 elements, and m_MaxDepth2 uses the same expression, so path length and
                ' sampler size stay in step.
                m_MaxDepth = Clamp(value, 0, 100)
                Me.m_MaxSamples = CInt(m_MaxDepth * 1.25) * 6
                Me.m_MaxDepth2 = CInt(m_MaxDepth * 1.25)
            End Set
        End Property


        ''' <summary>
        ''' Holds the viewport clip area with Right and Down already reduced by one in Precalc.
        ''' Every MetroSampler6i is built with it.
        ''' </summary>
        Protected m_RTClipArea As ClipArea

        ''' <summary>
        ''' Set on the nested engine that Precalc creates for a Metropolis direct-light pass. It
        ''' makes pathl use Lpath, and it makes GeneratePath stop after the first diffuse bounce
        ''' unless the hit is emissive.
        ''' </summary>
        <Browsable(False)> Public Property DirectMetropolis As Boolean = False
#End Region

#Region "Aggiunte per sessione RT"

        Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
            ' The base preparation runs before any of this engine's own state is built.
            MyBase.Precalc(v_RTParameters)


            ' New stopwatches for every render. pathl starts and stops g_Time_Shader around each
            ' path.
            modNow3D.g_Time_CheckPolyIntersect = New Stopwatch
            modNow3D.g_Time_Traversal = New Stopwatch
            modNow3D.g_Time_Shader = New Stopwatch

            ' Reset here and raised by PathWrong and GetMetroSamples during rendering.
            modNow3D.g_MSPathWrong = 0

            ' Passed ByRef to RunRendering and PrecalcRaytracing. When it comes back True, Precalc
            ' jumps to EndSub and skips all later setup.
            Dim GenerateImage As Boolean = False

            With v_RTParameters.ViewPort
                Dim v_ClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea
                ' Right and Down become the last pixel indices, because the loops below include
                ' both ends.
                v_ClipArea.Right -= 1
                v_ClipArea.Down -= 1

                'CALCOLO DEL NUMERO DI PIXEL
                Dim NumPixel As ULong = CULng(.ScreenSize.X) * CULng(.ScreenSize.Y)


                Me.m_DirectLights = Me.GetDirectLights(v_RTParameters)

                ' Builds the power-weighted light selection distribution. It relies on
                ' m_DirectLights, which must already be filled by the line above.
                Me.m_lightDistribution = Me.ComputeLightSamplingCDF()

                ' Direct-light prepass: a nested engine renders the scene once, and its channels
                ' are then kept as fixed direct-light layers under the Metropolis image.
                If m_DirectLight.Type <> DirectType.none Then
                    If Me.m_DirectLight.Type = DirectType.MonteCarlo Then
                        ' The nested MonteCarlo gets no diffuse bounces. Reflection, internal
                        ' reflection, refraction and shadows go to this engine's depth with 3
                        ' samples and BounceQuality 0.1. Anti-aliasing is Halton with
                        ' m_DirectLight.Samples per pixel.
                        Dim m_MonteCarlo As New MonteCarlo

                        m_MonteCarlo.Diffusion.MaxDepth = 0
                        m_MonteCarlo.Reflection.MaxDepth = Me.m_MaxDepth
                        CType(m_MonteCarlo.Reflection, ChannelAttributes_MC).BounceQuality = 0.1F
                        CType(m_MonteCarlo.Reflection, ChannelAttributes_MC).MaxSamples = 3

                        m_MonteCarlo.ReflectionInternal.MaxDepth = Me.m_MaxDepth
                        CType(m_MonteCarlo.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1F
                        CType(m_MonteCarlo.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3

                        m_MonteCarlo.Refraction.MaxDepth = Me.m_MaxDepth
                        CType(m_MonteCarlo.Refraction, ChannelAttributes_MC).BounceQuality = 0.1F
                        CType(m_MonteCarlo.Refraction, ChannelAttributes_MC).MaxSamples = 3
                        m_MonteCarlo.TransmissionShadow = False
                        m_MonteCarlo.Shadows.MaxDepth = Me.m_MaxDepth
                        CType(m_MonteCarlo.Shadows, ChannelAttributes_MC).BounceQuality = 0.1F
                        CType(m_MonteCarlo.Shadows, ChannelAttributes_MC).MaxSamples = 3

                        If Me.DepthOfField Then
                            m_MonteCarlo.DepthOfField.MaxDepth = Me.m_MaxDepth
                            m_MonteCarlo.DepthOfField.Samples = 3
                            m_MonteCarlo.DepthOfField.Enable = True
                        End If

                        m_MonteCarlo.EnvironmentHowLight = Me.EnvironmentHowLight


                        m_MonteCarlo.EnvMap = Me.EnvMap
                        m_MonteCarlo.CanRenderLightScanline = False

                        Dim m_AA As BELSAZO.Engine.AA.Sampling = New BELSAZO.Engine.AA.Sampling
                        m_AA.Quality = New BELSAZO.Engine.AA.Sampling.HaltonPresetsType(BELSAZO.Engine.AA.Sampling.HaltonPresets.Custom, m_DirectLight.Samples)
                        m_AA.Type = BELSAZO.Engine.AA.Sampling.SamplingType.Halton

                        m_MonteCarlo.AAEngine = m_AA

                        ' A second RT_Parameters, built from the current one, binds the scene to
                        ' the nested engine.
                        Dim objRTParameters_MC = New Scene.RT_Parameters(v_RTParameters, m_MonteCarlo)
                        Try
                            ' A failure in the nested render is logged, rendering is switched off,
                            ' and GenerateImage is forced True so Precalc stops.
                            v_RTParameters.Scene.RunRendering(objRTParameters_MC, GenerateImage)
                        Catch ex As System.Exception
                            BELSAZO.Exception.Exception.ErrorLog(ex)
                            GenerateImage = True
                            v_RTParameters.Rendering = False
                        End Try

                        ' The nested engine was handed this engine's EnvMap; it is detached before
                        ' Dispose is called.
                        m_MonteCarlo.EnvMap = Nothing

                        m_MonteCarlo.Dispose()
                        m_MonteCarlo = Nothing
                    ElseIf Me.m_DirectLight.Type = DirectType.Metropolis Then
                        ' The new Metropolis instance keeps DirectLight.Type none, so its own
                        ' Precalc does not start a further prepass. Only DirectMetropolis,
                        ' quality, depth of field, two-stage and environment settings are passed
                        ' to it.
                        Dim m_Metropolis As New Metropolis
                        m_Metropolis.DirectMetropolis = True
                        m_Metropolis.Quality = New HaltonPresetsType(HaltonPresets.Custom, m_DirectLight.Samples)
                        m_Metropolis.DepthOfField = Me.DepthOfField

                        m_Metropolis.TwoStage = Me.TwoStage

                        m_Metropolis.MaxDepth = Me.MaxDepth

                        m_Metropolis.EnvironmentHowLight = Me.EnvironmentHowLight

                        m_Metropolis.EnvMapMipMap = Me.EnvMapMipMap

                        m_Metropolis.EnvMap = Me.EnvMap
                        Dim objRTParameters_M = New Scene.RT_Parameters(v_RTParameters, m_Metropolis)
                        Try
                            v_RTParameters.Scene.RunRendering(objRTParameters_M, GenerateImage)
                        Catch ex As System.Exception
                            BELSAZO.Exception.Exception.ErrorLog(ex)
                            GenerateImage = True
                            v_RTParameters.Rendering = False
                        End Try
                        m_Metropolis.EnvMap = Nothing
                        m_Metropolis.Dispose()
                        m_Metropolis = Nothing
                    End If
                    ' Stops when the nested render asked to generate the image or failed.
                    If GenerateImage Then
                        GoTo EndSub
                    End If

                    ' HDR objects are built from the prepass channels before ResetBuffer
                    ' reinitialises the buffers. They are then installed as direct-light channels.
                    Dim OpacityHDR As New Drawing.HDR(v_RTParameters.Channels.OpacityChannelHDR)
                    Dim DiffuseHDR As New Drawing.HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                    Dim SpecularHDR As New Drawing.HDR(v_RTParameters.Channels.SpecularChannelHDR)
                    Dim EmissionHDR As New Drawing.HDR(v_RTParameters.Channels.EmissionChannelHDR)
                    Dim TransmissionHDR As New Drawing.HDR(v_RTParameters.Channels.TransmissionChannelHDR)


                    v_RTParameters.Channels.ResetBuffer(New Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)

                    v_RTParameters.Channels.SetDirectLightChannels(OpacityHDR, DiffuseHDR, SpecularHDR, EmissionHDR, TransmissionHDR)

                    ' Refreshes every pixel of the clip area, both ends included, then pushes the
                    ' buffer to the bitmap and lets the UI process pending messages.
                    For j As Integer = v_ClipArea.Top To v_ClipArea.Down
                        For i As Integer = v_ClipArea.Left To v_ClipArea.Right
                            .Multichannel.RefreshValue(i, j, 1, 1, False)
                        Next
                    Next

                    .Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)

                    .Get_ImageBuffer()
                    System.Windows.Forms.Application.DoEvents()
                End If
                ' Sizes and shuffles the large-step permutation and stores width and height.
                ' ParametersForScreen later reads width and height in RenderSamples.
                Me.ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)

                Me.m_RTClipArea = v_ClipArea


                'TWO-STAGE
                If Me.TwoStage And m_DirectLight.Type = DirectType.none Then
                    Dim picSize As Point2D = v_RTParameters.ViewPort.ScreenSize
                    ' Low resolution is the screen size divided by MetroTwoStageResize. For
                    ' example, 800x600 with 10 gives 80x60.
                    Me.TwoStageScreenSize = New Point2D(CInt(picSize.X / Me.MetroTwoStageResize), CInt(picSize.Y / Me.MetroTwoStageResize))

                    ' The camera is projected at the low resolution, so pathl coordinates in this
                    ' pass are low-resolution pixels. The full size is restored after the pass.
                    .Camera.RefreshProjectionMatrix(Me.TwoStageScreenSize)


                    ' Both arrays have X*Y+1 elements because ReDim takes an upper bound. Indexing
                    ' is row-major, x + y * width.
                    Dim arImgLow(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single, m_LargeProbTwoStage As Single, num As Integer
                    Me.m_BootStrap = True
                    m_LargeProbTwoStage = Me.LargeProb
                    Dim arImgLowCount(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Integer

                    v_RTParameters.Scene.PrecalcRaytracing(0, "TwoStage", -1, GenerateImage)
                    If GenerateImage Then
                        GoTo EndSub
                    End If
                    num = 0
                    ' Each of MetroTwoStageNCount rounds traces X*Y paths. num keeps counting
                    ' across rounds, so the Halton points in bases 2 and 3 do not repeat.
                    For k As Integer = 1 To Me.MetroTwoStageNCount

                        For i As Integer = 0 To TwoStageScreenSize.X - 1
                            For j As Integer = 0 To TwoStageScreenSize.Y - 1

                                ResetPixel()
                                num += 1
                                ' Fresh samplers for every path, so these are independent samples
                                ' with no mutation between them.
                                Dim smp As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                                Dim rndX, rndY As Single
                                ' rndX lies in [0, X-1], and CInt rounds it to the pixel that
                                ' collects the luminance.
                                rndX = modNow3D.Halton(num, 2, 0) * (TwoStageScreenSize.X - 1)
                                rndY = modNow3D.Halton(num, 3, 0) * (TwoStageScreenSize.Y - 1)
                                smp.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, rndX, rndY))
                                Dim vertexSample = New PointF2D(smp.value(0).Screen.X, smp.value(0).Screen.Y)

                                Dim sampler2 = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                                Dim cradiance = Me.pathl(v_RTParameters, vertexSample.pX, vertexSample.pY, smp, sampler2)

                                ' Null results, where pathl found no valid first vertex, are left
                                ' out of both the sum and the count.
                                If cradiance.isNull = False Then
                                    arImgLow(CInt(rndX) + CInt(rndY) * TwoStageScreenSize.X) += CSng(cradiance.ToColorF.Luminance())
                                    arImgLowCount(CInt(rndX) + CInt(rndY) * TwoStageScreenSize.X) += 1
                                End If
                            Next
                        Next

                        ' Reports progress as k / MetroTwoStageNCount * 100 percent and checks for
                        ' an abort.
                        v_RTParameters.Scene.PrecalcRaytracing(CSng(k / Me.MetroTwoStageNCount) * 100, "TwoStage", -1, GenerateImage)
                        If GenerateImage Then
                            GoTo EndSub
                        End If
                    Next

                    ' Turns each pixel's sum into its mean luminance.
                    For i As Integer = 0 To TwoStageScreenSize.X - 1
                        For j As Integer = 0 To TwoStageScreenSize.Y - 1
                            arImgLow(i + j * TwoStageScreenSize.X) /= arImgLowCount(i + j * TwoStageScreenSize.X)
                        Next
                    Next

                    ' A 5x5 Gaussian pass (radius 2) smooths the low-resolution estimate before it
                    ' is enlarged.
                    Dim arImgLowGauss(TwoStageScreenSize.X * TwoStageScreenSize.Y) As Single
                    For i As Integer = 0 To TwoStageScreenSize.X - 1
                        For j As Integer = 0 To TwoStageScreenSize.Y - 1
                            arImgLowGauss(i + j * TwoStageScreenSize.X) = Me.imgGaussPixel(arImgLow, TwoStageScreenSize, New Point2D(i, j))
                        Next
                    Next
                    arImgLow = arImgLowGauss

                    ReDim m_imgTwoStage(picSize.X * picSize.Y)

                    ' Each full-resolution pixel reads the low-resolution map bilinearly. Pixel
                    ' (25,37) with factor 10 samples at (2.5, 3.7).
                    For i As Integer = 0 To picSize.X - 1
                        For j As Integer = 0 To picSize.Y - 1
                            Dim x As Single = i, y As Single = j
                            x /= Me.MetroTwoStageResize
                            y /= Me.MetroTwoStageResize
                            m_imgTwoStage(i + j * picSize.X) = Me.ImgBifilterPixel(arImgLow, TwoStageScreenSize, New PointF2D(x, y))
                        Next
                    Next

                    ' Writes the full-resolution estimate as TestTwoStage.hdr in a test folder
                    ' beside the executing assembly, creating the folder when needed.
                    If Me.TwoStageDebug Then
                        Dim strDir As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).AbsolutePath
                        strDir = IO.Path.GetDirectoryName(strDir) & "\test\"
                        If Not IO.Directory.Exists(strDir) Then
                            IO.Directory.CreateDirectory(strDir)
                        End If
                        Dim hdr As New Drawing.HDR
                        hdr.ResetBuffer(New Size(picSize.X, picSize.Y), ColorF.Zero)
                        For j As Integer = 0 To picSize.Y - 1
                            For i As Integer = 0 To picSize.X - 1
                                Dim val = m_imgTwoStage(i + j * picSize.X)
                                hdr.SetValue(i, j, New ColorF(val))
                            Next
                        Next
                        hdr.SavePicture(strDir & "TestTwoStage.hdr")
                        hdr.Dispose()
                    End If

                    ' Restores the full-resolution projection for the bootstrap and the main
                    ' render.
                    .Camera.RefreshProjectionMatrix(picSize)


                    Me.m_BootStrap = False
                    Me.LargeProb = m_LargeProbTwoStage
                End If


                ' Bootstrap: traces ToneMapPercSamples * NumPixel independent paths at Halton
                ' points over the whole screen. Their mean luminance sets ToneFactor.
                m_BootStrap = True
                Dim m_LargeProbSave As Single = Me.LargeProb
                Me.ToneFactor = 1.0F
                Dim m_TMNumOfSamp As Integer = CInt(Me.ToneMapPercSamples * NumPixel)
                Dim m_TMB As Single = 0.0F

                Dim VOM As Integer = 0
                v_RTParameters.Scene.PrecalcRaytracing(0, "Bootstrap", -1, GenerateImage)
                For j As Integer = 1 To m_TMNumOfSamp
                    Me.ResetPixel()
                    Dim smp As New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
                    Dim rndX, rndY As Single
                    rndX = modNow3D.Halton(j, 2, 0) * v_RTParameters.ViewPort.ScreenSize.X
                    rndY = modNow3D.Halton(j, 3, 0) * v_RTParameters.ViewPort.ScreenSize.Y
                    smp.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, rndX, rndY))
                    Dim vertexSample = New PointF2D(smp.value(0).Screen.X, smp.value(0).Screen.Y)

                    Dim sampler2 = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)

                    Dim cradiance = Me.pathl(v_RTParameters, vertexSample.pX, vertexSample.pY, smp, sampler2)

                    ' Applies the same two-stage division that GetMetroSamples uses, so ToneFactor
                    ' is measured in the same relative units. A zero estimate makes the sample
                    ' Null, which leaves it out of the mean.
                    If Me.TwoStage And Me.TwoStageApplyPrecal Then
                        Dim luminance As Single = 0
                        Dim pxX As Integer = Clamp(CInt(vertexSample.pX), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                        Dim pxY As Integer = Clamp(CInt(vertexSample.pY), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                        luminance = m_imgTwoStage(pxX + pxY * v_RTParameters.ViewPort.ScreenSize.X)
                        If luminance > 0 Then
                            cradiance.Multiply(1.0F / luminance)
                        Else
                            cradiance = RTColor.Null
                        End If

                    End If

                    If cradiance.isNull = False Then
                        m_TMB += CSng(cradiance.ToColorF.Luminance())
                        VOM += 1
                    End If

                    ' Progress is reported, and an abort checked, every 100 paths.
                    If j Mod 100 = 0 Then
                        v_RTParameters.Scene.PrecalcRaytracing(CSng(j / m_TMNumOfSamp) * 100, "Bootstrap", -1, GenerateImage)
                        If GenerateImage Then
                            GoTo EndSub
                        End If
                    End If
                Next
                v_RTParameters.Scene.PrecalcRaytracing(100, "Bootstrap", -1, GenerateImage)
                If VOM > 0 Then
                    ' Mean luminance divided by samples per pixel, times 2. A mean of 0.5 with 100
                    ' samples gives 0.01. When no path was valid, ToneFactor stays 1.
                    Me.ToneFactor = m_TMB / VOM / m_Quality.NumSamples * 2
                End If
                m_BootStrap = False

                Me.LargeProb = m_LargeProbSave
                ' Reshuffles the permutation and resets the per-render counters before any task
                ' asks for samples.
                Me.ResetMetropolis(.ScreenSize.X, .ScreenSize.Y)
                Me.ResetPixel()

                Status.Reset()

                m_SampleIndex = 0
                m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
                ' Total chain steps is samples per pixel times pixels. For example, 100 * 480000 =
                ' 48,000,000.
                m_NumSamples = m_Quality.NumSamples * CLng(m_DrawingNumPixel)
                m_SamplesDone = 0
                m_SamplesDone2 = 0
                m_TotalWeight = 0
                ' Number of tasks needed to cover every pixel once with large steps. For 480000
                ' pixels and 5000 per task that is 96; for 12345 pixels it is 3.
                m_NumTasksForScreen = CInt(Math.Ceiling(m_DrawingNumPixel / m_NumSampleRefresh))

                m_ParametersForScreen = New Dictionary(Of Integer, ParametersForScreen)

            End With

' Target of every early exit in Precalc.
EndSub:
        End Sub


        ''' <summary>
        ''' Per-screen data, where one screen is the set of m_NumTasksForScreen tasks. d is a jitter
        ''' point from Sample02, and largeStepPixelNum is a shuffled list of every pixel index.
        ''' Large steps in one screen therefore visit each pixel once, all with the same sub-pixel
        ''' offset.
        ''' </summary>
        Public Structure ParametersForScreen
            Public d As Single()
            Public largeStepPixelNum As Integer()

            Public Sub New(ByVal IDScreen As Integer, ByVal width As Integer, ByVal height As Integer)

                ' Random scrambles feed the XOR in VanDerCorput and Sobol2, so two screens with
                ' the same index still get different offsets.
                Dim scramble As UInteger() = {RandUInteger(), RandUInteger()}


                ' Three entries are allocated, and Sample02 fills only the first two.
                ReDim Me.d(2)
                Sample02(CUInt(IDScreen), scramble, Me.d)


                ' Identity list of width * height pixel indices, shuffled in place.
                ReDim Me.largeStepPixelNum(width * height - 1)
                For i = 0 To Me.largeStepPixelNum.Length - 1
                    Me.largeStepPixelNum(i) = i
                Next
                modNow3D.Shuffle(Me.largeStepPixelNum, Me.largeStepPixelNum.Length, 1)
            End Sub

            Public Sub EraseItems()
                ' Replaces the permutation with an empty array.
                Me.largeStepPixelNum = New Integer() {}
            End Sub

        End Structure

        ''' <summary>
        ''' Number of samples handed to each task by getNextSamples.
        ''' </summary>
        Private m_NumSampleRefresh As Integer = 5000

        <Browsable(False)> _
        Public Property NumSampleRefresh As Integer
            Get
                Return m_NumSampleRefresh
            End Get
            Set(ByVal value As Integer)
                m_NumSampleRefresh = value
            End Set
        End Property

        Private m_NumTasksForScreen As Integer = 0
        ''' <summary>
        ''' Number of samples handed out so far by getNextSamples.
        ''' </summary>
        Private m_SampleIndex As Long
        Private m_DrawingNumPixel As Integer
        Private m_NumSamples As Long
        ''' <summary>
        ''' m_SamplesDone counts input samples drawn and m_SamplesDone2 counts splats drawn. Both
        ''' are raised in DrawSamples.
        ''' </summary>
        Private m_SamplesDone As Long
        Private m_SamplesDone2 As Long = 0
        ''' <summary>
        ''' Sum of splat Weight2 values, kept in millionths as a Long so that Interlocked.Add, which
        ''' has no Single overload, can update it.
        ''' </summary>
        Private m_TotalWeight As Long = 0

        ''' <summary>
        ''' Returns placeholder samples at (0,0); RenderSamples uses only their count. The task
        ''' whose index is a multiple of m_NumTasksForScreen takes the remainder of the screen. For
        ''' 12345 pixels, tasks 1 and 2 get 5000 each and task 3 gets 2345.
        ''' </summary>
        Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As AA.Sample()
            Dim arSamples(-1) As AA.Sample
            Dim nSamples As Integer = m_NumSampleRefresh
            If m_NumTasksForScreen > 0 AndAlso TaskIndex Mod m_NumTasksForScreen = 0 Then
                nSamples = m_DrawingNumPixel - m_NumSampleRefresh * (m_NumTasksForScreen - 1)
            End If
            ' Caps the batch at the remaining total. Past the end the count becomes 0, and
            ' ReDim(-1) returns an empty array.
            If m_SampleIndex + nSamples >= m_NumSamples Then
                nSamples = CInt(m_NumSamples - m_SampleIndex)
                If nSamples < 0 Then
                    nSamples = 0
                End If
            End If
            ReDim arSamples(nSamples - 1)
            For i As Integer = 1 To nSamples
                arSamples(i - 1) = New AA.Sample(New PointF2D(0, 0))
            Next
            ' Tasks can ask concurrently, so the hand-out index is advanced atomically.
            System.Threading.Interlocked.Add(m_SampleIndex, nSamples)
            Return arSamples
        End Function

        ''' <summary>
        ''' Splats every output sample into the Multichannel. With Filter None it goes to the
        ''' floored pixel; otherwise it is spread using the m_arFilter table. Weight and Weight2 are
        ''' passed through.
        ''' </summary>
        Public Overrides Sub DrawSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As AA.Sample, ByRef arSamplesOut() As AA.Sample)

            Dim multichannel As Drawing.Multichannel = v_RTParameters.ViewPort.Multichannel

            Dim m_TotalFilteredWeight As Single = 0.0F
            For Each s As AA.Sample In arSamplesOut
                If m_Filter = Filters.None Then
                    multichannel.AddValue(CInt(Math.Floor(s.Position.X)), CInt(Math.Floor(s.Position.Y)), s.OriginalColor, s.Weight, s.Weight2)
                Else
                    multichannel.AddValue(s.Position.X, s.Position.Y, s.OriginalColor, Me.m_arFilter, s.Weight, s.Weight2)
                End If

                m_TotalFilteredWeight += s.Weight2
            Next

            System.Threading.Interlocked.Add(m_SamplesDone, arSamplesIn.Count)
            System.Threading.Interlocked.Add(m_SamplesDone2, arSamplesOut.Count)
            ' Weight2 sums are scaled to millionths. For example, 2.5 becomes 2,500,000.
            System.Threading.Interlocked.Add(m_TotalWeight, CLng(m_TotalFilteredWeight * 1000000.0F))

            ' Refreshes the image when drawn samples reach the next whole pass or the total. With
            ' 480000 pixels and SamplePerPixel 3, that happens once m_SamplesDone reaches
            ' 1,920,000.
            If Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= Me.Status.SamplePerPixel + 1 Or m_SamplesDone >= m_NumSamples Then
                Dim SampleFactor As Integer = Me.m_Quality.NumSamples
                ' Rescales the bootstrap ToneFactor by total steps over accumulated Weight2. The
                ' refresh is skipped while the weight is zero, but the pass counter still
                ' advances.
                Dim ToneFactor As Single = CSng(Me.ToneFactor * (m_NumSamples / (m_TotalWeight / 1000000.0)))
                If m_TotalWeight > 0 Then
                    multichannel.RefreshAllValues(ToneFactor, SampleFactor, True)
                End If
                Me.Status.IncSamplePerPixel()
            End If

        End Sub
        ''' <summary>
        ''' Keyed by screen index. RenderSamples adds entries and removes the previous screen's
        ''' entry.
        ''' </summary>
        Private m_ParametersForScreen As Dictionary(Of Integer, ParametersForScreen)

        ''' <summary>
        ''' Runs one Markov chain per call. The samplers and current-state locals survive across
        ''' loop iterations, so every step mutates the last accepted state. Each input sample runs
        ''' GetMetroSamples until it returns a large step, about 1/LargeProb proposals with up to
        ''' two splats each. Results therefore starts at Count*2*Ceiling(1/LargeProb)+1 slots, for
        ''' example 5000*2*4+1 = 40001, and doubles when full.
        ''' </summary>
        Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByRef Results() As AA.Sample)
            ReDim Results(CInt(Samples.Count * 2 * Math.Ceiling(1 / Me.LargeProb)))


            Dim oneSample(-1) As AA.Sample


            Dim id As Integer = -1

            Dim sampler1 = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim sampler2 = New MetroSampler6i(m_MaxDepth2, m_RTClipArea)
            Dim CurrSampleVertex As PointF2D
            Dim radianceSample1 As RTColor = RTColor.Zero
            Dim luminanceRadianceSample1 As Single = 0.0F
            Dim radianceRaySample1W As Single = 0.0F
            Dim radianceRaySample1Pdf As Single = 0.0F

            ' Tasks 1..N belong to screen 1 and N+1..2N to screen 2. With N = 96, task 97 is in
            ' screen 2.
            Dim IDScreen As Integer = CInt(Math.Ceiling(TaskIndex / m_NumTasksForScreen))
            ' The dictionary is tested and read only inside SyncLock, so two tasks of the same
            ' screen never both add the entry and no read meets an add or remove. Creating the
            ' entry for screen n also removes the entry for screen n - 1.
            Dim d As Single()
            Dim largeStepPixelNum As Integer()
            SyncLock Me.m_ParametersForScreen
                If Not Me.m_ParametersForScreen.ContainsKey(IDScreen) Then
                    ' The width and height here are the values stored by ResetMetropolis.
                    Me.m_ParametersForScreen.Add(IDScreen, New ParametersForScreen(IDScreen, width, height))
                    If Me.m_ParametersForScreen.ContainsKey(IDScreen - 1) Then
                        Me.m_ParametersForScreen(IDScreen - 1).EraseItems()
                        Me.m_ParametersForScreen.Remove(IDScreen - 1)
                    End If
                End If

                d = m_ParametersForScreen(IDScreen).d
                largeStepPixelNum = m_ParametersForScreen(IDScreen).largeStepPixelNum
            End SyncLock

            For i As Integer = 1 To Samples.Count
                ' Position of this sample in the screen's permutation. With N = 96, task 98 and i
                ' = 1 gives 5000 * 1 + 0 = 5000. The tasks of one screen cover indices 0 to pixels
                ' - 1 between them.
                Dim SampleIndex As Integer = CInt(m_NumSampleRefresh * (CInt(((TaskIndex - 1) Mod m_NumTasksForScreen)) + 1 - 1) + i - 1)

                Dim ok As Boolean = False
                While (Not ok)
                    ' On abort, the splats written so far are kept and the rest of Results is
                    ' trimmed away.
                    If Not v_RTParameters.Rendering Then
                        ReDim Preserve Results(id)
                        Exit Sub
                    End If
                    ' GetMetroSamples fills entries 1 and 2, so entry 0 is never read.
                    ReDim oneSample(2)
                    ok = Me.GetMetroSamples(SampleIndex, largeStepPixelNum, d, v_RTParameters, oneSample, 0, sampler1, sampler2, CurrSampleVertex, radianceSample1, luminanceRadianceSample1, radianceRaySample1W, radianceRaySample1Pdf)
                    For k As Integer = 1 To oneSample.Count - 1
                        ' Only positively weighted splats are kept, with AA forced to 1.
                        If oneSample(k).Weight > 0 Then
                            oneSample(k).OriginalColor.AA = 1.0F
                            id += 1
                            If id > Results.Length - 1 Then ReDim Preserve Results(Results.Length * 2)
                            Results(id) = oneSample(k)
                        End If
                    Next
                End While

            Next

            ReDim Preserve Results(id)
        End Sub

        <Browsable(False)> Public Overrides ReadOnly Property SampleIndex As ULong
            Get
                ' Reports samples already drawn, not samples handed out.
                Return CULng(Me.m_SamplesDone)
            End Get
        End Property

        <Browsable(False)> Public Overrides ReadOnly Property SampleNumber As ULong
            Get
                Return CULng(Me.m_NumSamples)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Returns a uniform random number; the render session is not used.
        ''' </summary>
        Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            Return modCommons.RandUnit()
        End Function

#Region "Metropolis"

        ''' <summary>
        ''' Set by the bootstrap in Precalc. DrawSamples multiplies it by total steps over total
        ''' weight before each refresh.
        ''' </summary>
        <Browsable(False)> Public Property ToneFactor As Single

        <Browsable(False)> Public Property ToneMapPercSamples As Single

        <Browsable(False)> Public Property LargeProb As Single

        Public Sub ResetPixel()
        End Sub
        Private largeStepPixelNum() As Integer
        Private width, height As Integer
        ''' <summary>
        ''' Fills largeStepPixelNum with the pixel indices 0 to width*height-1, shuffles them, and
        ''' stores width and height for ParametersForScreen.
        ''' </summary>
        Public Sub ResetMetropolis(ByVal v_width As Integer, ByVal v_height As Integer)

            ReDim Me.largeStepPixelNum(v_width * v_height - 1)
            For i = 0 To Me.largeStepPixelNum.Length - 1
                Me.largeStepPixelNum(i) = i
            Next

            modNow3D.Shuffle(Me.largeStepPixelNum, Me.largeStepPixelNum.Length - 1, 1)

            width = v_width
            height = v_height
        End Sub
#Region "Halton Presets Metropolis"
        ''' <summary>
        ''' Each named preset stands for a fixed samples-per-pixel count: 10, 100, 1000 or 10000.
        ''' Custom covers any other count.
        ''' </summary>
        Public Enum HaltonPresets
            Custom = -1
            Low = 0
            Medium = 1
            High = 2
            SuperHigh = 3
        End Enum
        ''' <summary>
        ''' Keeps the preset and the count consistent. Setting Presets fills in the count, with
        ''' Custom leaving it as it is. Setting NumSamples works the preset back out from the count.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements Properties.Presets.iPresets

            Private m_Presets As HaltonPresets
            Private m_NumSamples As Integer
            Public MaxVariance As Single

            Public Sub New(ByVal v_Presets As HaltonPresets)
                Me.Presets = v_Presets

            End Sub
            ''' <summary>
            ''' The preset argument is overwritten from the count, so (Custom, 100) becomes Medium
            ''' and (Custom, 32) stays Custom. This constructor does not clamp the count.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                Me.m_Presets = v_Presets
                Me.m_NumSamples = v_NumSamples
                Me.m_Presets = Me.GetHaltonPresets()

            End Sub

            <Browsable(False), Properties.PresetsEnum()> _
            Public Property Presets As HaltonPresets
                Get
                    Return m_Presets
                End Get
                Set(ByVal value As HaltonPresets)
                    Me.m_Presets = value
                    Select Case m_Presets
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
            Public Property NumSamples As Integer
                Get
                    Return m_NumSamples
                End Get
                Set(ByVal v_Samples As Integer)
                    ' Clamped to 1..10000, so 0 becomes 1 (Custom) and 1000 maps to High.
                    m_NumSamples = modCommons.Clamp(v_Samples, 1, 10000)
                    Me.m_Presets = Me.GetHaltonPresets()
                End Set
            End Property


            ''' <summary>
            ''' Used by the preset property editor. It applies the chosen preset to this copy, then
            ''' returns a new structure carrying the resulting preset and count.
            ''' </summary>
            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
                Me.Presets = CType(v_Valore, HaltonPresets) 'imposto i preset in base al valore nell'enumerato
                Return New HaltonPresetsType(m_Presets, m_NumSamples) 'restituisco la copia della struttura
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
            Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
                ' The text is always "Custom n", even for a named preset.
                Return "Custom " & m_NumSamples.ToString
            End Function
        End Structure

        ''' <summary>
        ''' Samples per pixel: sets the total step count in Precalc, divides the bootstrap mean, and
        ''' is passed as SampleFactor in DrawSamples.
        ''' </summary>
        Protected m_Quality As HaltonPresetsType
        <TypeConverterAttribute(GetType(Properties.Presets.PresetsConverter)), _
         Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property Quality As HaltonPresetsType
            Get
                Return m_Quality
            End Get
            Set(ByVal value As HaltonPresetsType)
                Me.m_Quality = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' One Metropolis step. Both samplers propose a large or small mutation, and a large step
        ''' puts the camera sample on the next pixel of the permutation plus the d offset. pathl
        ''' evaluates the proposal, and the acceptance probability is min(1, Lnew/Lcur). Both the
        ''' current state and the proposal are splatted, weighted by their share of that
        ''' probability. The ByRef state takes the proposal when it is accepted. The return value
        ''' tells RenderSamples whether a large step happened.
        ''' </summary>
        Private Function GetMetroSamples(ByVal SampleIndex As Integer, ByRef largeStepPixelNum() As Integer, d() As Single, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByVal NumGeneratedSamples As Integer, ByRef v_SampleCamera As MetroSampler6i, ByRef v_SampleLight As MetroSampler6i, ByRef v_Position As PointF2D, ByRef v_Radiance As RTColor, ByRef v_LumeRadiance As Single, ByRef v_RadianceW As Single, ByRef v_PDF As Single) As Boolean

            'parto da una proposta a grande o piccolo salto e la valuto,
            'poi scelgo tra la proposta corrente e la nuova in base ai rispettivi contributi in luminosita

            Dim nlarge As Boolean = False
            'CALCOLO EVENTUALE MUTAZIONE GRANDE O PICCOLA
            If ((RandUnit() < LargeProb) Or (SampleIndex = 0)) Then
                ' Sample index 0 always takes a large step, so the first chain state is not a
                ' mutation of an empty sampler.
                nlarge = True
            End If

            'CALCOLO DELLE NUOVE COORDINATE-SAMPLE
            Dim v_SampleCameranew = v_SampleCamera.next(nlarge)
            Dim v_SampleLightnew = v_SampleLight.next(nlarge)

            Dim v_Positionnew As PointF2D, v_Radiancenew As RTColor
            Dim v_LumeRadiancenew, v_RadianceWnew, v_PDFnew As Single
            Dim RectSample As ClipArea


            If nlarge = True Then
                'modifico il sample della camera solo nel caso
                'in cui sto facendo un grande salto

                With v_RTParameters.ViewPort
                    RectSample.left = 0
                    RectSample.top = 0

                    RectSample.right = RectSample.left + v_RTParameters.ViewPort.ScreenSize.X

                    ' Pixel index to coordinates. Index 1234 on an 800-wide screen gives x = 434 +
                    ' d(0) and y = 1 + d(1).
                    Dim x1 As Single = RectSample.left + largeStepPixelNum(SampleIndex) Mod (RectSample.right - RectSample.left) + d(0)
                    Dim y1 As Single = CSng(RectSample.top + (largeStepPixelNum(SampleIndex) \ (RectSample.right - RectSample.left))) + d(1)
                    v_SampleCameranew.setValues(0, New MetroSampler6i.SampleType(MetroSampler6i.SampleEnum.Screen, x1, y1))
                End With

            End If

            v_Positionnew = v_SampleCameranew.value(0).Screen

            'QUI RENDERIZZARE IL RAGGIO E RITORNARE IL COLORE
            v_Radiancenew = Me.pathl(v_RTParameters, v_Positionnew.X, v_Positionnew.Y, v_SampleCameranew, v_SampleLightnew)

            If (v_Radiancenew.DiffuseChannel.R = -1) Then
                'il raggio non è stato tracciato bene
                modNow3D.g_MSPathWrong += 1UL


            End If

            v_LumeRadiancenew = 0
            v_RadianceWnew = 1
            ' Two-stage mode divides the radiance by the low-resolution luminance estimate at this
            ' pixel, so the chain follows relative rather than absolute brightness. v_RadianceWnew
            ' keeps the divisor so the splat weight can multiply it back in. An estimate of zero
            ' makes the proposal Zero, as the bootstrap leaves such paths out.
            If Me.TwoStage Then
                Dim x, y As Integer
                x = Clamp(CInt(v_Positionnew.X), 0, v_RTParameters.ViewPort.ScreenSize.X - 1)
                y = Clamp(CInt(v_Positionnew.Y), 0, v_RTParameters.ViewPort.ScreenSize.Y - 1)
                v_RadianceWnew = Me.m_imgTwoStage(x + y * v_RTParameters.ViewPort.ScreenSize.X)
                If v_RadianceWnew > 0 Then
                    v_Radiancenew.Multiply(1 / v_RadianceWnew)
                Else
                    v_Radiancenew = RTColor.Zero
                End If

            End If
            v_LumeRadiancenew = v_Radiancenew.ToColorF().Luminance
            ' Acceptance probability. With Lcur 2.0 and Lnew 0.5 it is 0.25; with Lnew above Lcur
            ' it is 1.
            v_PDFnew = modCommons.QuickMin(1.0F, v_LumeRadiancenew / v_LumeRadiance)

            Dim a As Single
            If (v_LumeRadiance > 0 And v_PDFnew < 1) Then
                ' Weight of the current state: (1 - a) / Lcur. With Lcur 2 and a 0.25 that is
                ' 0.375. Dividing by luminance gives each splat unit luminance, and ToneFactor
                ' later restores the absolute level.
                a = (1 / v_LumeRadiance) * (1 - v_PDFnew)
                If Me.TwoStage Then
                    ' In two-stage mode v_PDF holds the accepted state's two-stage divisor, which
                    ' puts its relative brightness back.
                    a *= v_PDF
                End If

                ' A tiny luminance can make 1/L overflow to infinity; such a splat is replaced by
                ' a zero sample.
                If Single.IsInfinity(a) Then
                    Samples(1) = AA.Sample.Zero
                Else
                    ' The fourth argument, 1 - a here and a for the proposal, is the Weight2 that
                    ' DrawSamples sums into m_TotalWeight.
                    Samples(1) = New AA.Sample(v_Position, v_Radiance, a, 1 - v_PDFnew, RTColor.Zero)
                End If
            Else
                Samples(1) = AA.Sample.Zero
            End If
            If (v_LumeRadiancenew > 0) Then
                ' Weight of the proposal: a / Lnew. With a 0.25 and Lnew 0.5 that is 0.5.
                a = (1 / v_LumeRadiancenew) * v_PDFnew
                If Me.TwoStage Then
                    a *= v_RadianceWnew
                End If
                If Single.IsInfinity(a) Then
                    Samples(2) = AA.Sample.Zero
                Else
                    Samples(2) = New AA.Sample(v_Positionnew, v_Radiancenew, a, v_PDFnew, RTColor.Zero)
                End If
            Else
                Samples(2) = AA.Sample.Zero

            End If

            ' Accepts with probability a. The samplers, position, radiance, luminance and
            ' two-stage divisor all become the proposal's.
            If RandUnit() < v_PDFnew Then
                'qui estrapola la proposta e aggiorna il sampler e la radianza
                v_SampleCamera = New MetroSampler6i(v_SampleCameranew)
                v_SampleLight = New MetroSampler6i(v_SampleLightnew)

                v_Position = v_Positionnew
                v_Radiance = v_Radiancenew
                v_LumeRadiance = v_LumeRadiancenew
                v_PDF = v_RadianceWnew

            End If
            Return nlarge
        End Function

        ''' <summary>
        ''' Builds a 2D point from index n: the first coordinate from VanDerCorput and the second
        ''' from Sobol2, each XOR-scrambled.
        ''' </summary>
        Private Shared Sub Sample02(ByVal n As UInteger, ByVal scramble() As UInteger, ByRef sample() As Single)
            sample(0) = VanDerCorput(n, scramble(0))
            sample(1) = Sobol2(n, scramble(1))
        End Sub

        Private Shared Function VanDerCorput(ByVal n As UInteger, ByVal scramble As UInteger) As Single
            ' Five swap steps reverse the 32 bits of n: halves, bytes, nibbles, bit pairs, then
            ' single bits.
            n = (n << 16) Or (n >> 16)
            n = CType(((n And &HFF00FF00) >> 8) Or ((n And &HFF00FF) << 8), UInt32)
            n = CType(((n And &HF0F0F0F0) >> 4) Or ((n And &HF0F0F0F) << 4), UInt32)
            n = CType(((n And &HCCCCCCCC) >> 2) Or ((n And &H33333333) << 2), UInt32)
            n = CType(((n And &HAAAAAAAA) >> 1) Or ((n And &H55555555) << 1), UInt32)
            n = CType(n Xor scramble, UInteger)

            ' Takes the top 24 bits as a fraction of 2^24 and keeps it strictly below 1.
            ' Unscrambled, n = 1 gives 0.5 and n = 2 gives 0.25.
            Return Math.Min(((n >> 8) And &HFFFFFF) / CSng(1 << 24), 0.99999994F)

        End Function

        ''' <summary>
        ''' For each set bit of n, XORs the running v into scramble, and v takes v Xor (v &gt;&gt;
        ''' 1) after each bit. Unscrambled, n = 1 gives 0.5, n = 2 gives 0.75 and n = 3 gives 0.25.
        ''' </summary>
        Private Shared Function Sobol2(ByVal n As UInteger, ByVal scramble As UInteger) As Single
            Dim v As UInteger = &H80000000UI

            While n <> 0
                If (n And &H1) = &H1 Then
                    scramble = CType(scramble Xor v, UInteger) 'scramble ^= v
                End If
                n = n >> 1 'n >>= 1
                v = CType(v Xor (v >> 1), UInteger) 'v ^= v >> 1
            End While

            Return Math.Min(((scramble >> 8) And &HFFFFFF) / CSng(1 << 24), 0.99999994F)

        End Function

        Public Property TwoStage As Boolean = False
        ''' <summary>
        ''' Affects only the bootstrap. When True, bootstrap radiance is divided by the two-stage
        ''' estimate, just as the chain steps are.
        ''' </summary>
        <Browsable(False)> Public Property TwoStageApplyPrecal As Boolean = True
        <Browsable(False)> Public Property MetroTwoStageNCount As Integer = 128
        ''' <summary>
        ''' Divides the screen size to get the low-resolution two-stage size, and later maps
        ''' full-resolution pixels back into it.
        ''' </summary>
        <Browsable(False)> Public Property MetroTwoStageResize As Integer = 10
        <Browsable(False)> Public Property TwoStageDebug As Boolean = False
        ''' <summary>
        ''' Full-resolution luminance estimate, row-major i + j * width. The bootstrap and
        ''' GetMetroSamples read it.
        ''' </summary>
        Private m_imgTwoStage As Single()
        Private TwoStageScreenSize As Point2D

        ''' <summary>
        ''' Bilinear lookup. CInt rounds to the nearest index, so fx is in [-0.5, 0.5], and x1 is
        ''' the neighbour on the side of its sign. At x = 2.3, index 2 gets weight 0.7 and index 3
        ''' gets 0.3. At x = 2.7, index 3 gets 0.7 and index 2 gets 0.3. After clamping, neighbours
        ''' never leave the image.
        ''' </summary>
        Private Function ImgBifilterPixel(ByRef arImg() As Single, ByVal picSize As Point2D, ByRef pUV As PointF2D) As Single
            Dim x, y As Single
            x = pUV.X
            y = pUV.Y
            x = Clamp(x, 0, picSize.X - 1)
            y = Clamp(y, 0, picSize.Y - 1)
            Dim x0, y0, x1, y1 As Integer
            Dim fx, fx1, fy, fy1 As Single
            x0 = CInt(x)
            fx = x - x0
            x1 = x0 + Math.Sign(fx)
            fx = Math.Abs(fx)
            fx1 = 1 - fx
            y0 = CInt(y)
            fy = y - y0
            y1 = y0 + Math.Sign(fy)
            fy = Math.Abs(fy)
            fy1 = 1 - fy
            Dim w00, w01, w10, w11 As Single
            ' When a fraction is zero no neighbour exists on that axis, so all the weight goes to
            ' the existing samples, for example entirely to (x0, y0) when both are zero.
            If fx = 0 Or fy = 0 Then
                If fx = 0 And fy <> 0 Then
                    w00 = 0
                    w01 = fy
                    w10 = 0
                    w11 = fy1
                ElseIf fx <> 0 And fy = 0 Then
                    w00 = 0
                    w01 = 0
                    w10 = fx
                    w11 = fx1
                Else
                    w00 = 0
                    w01 = 0
                    w10 = 0
                    w11 = 1
                End If
            Else
                w00 = fx * fy
                w01 = fx1 * fy
                w10 = fx * fy1
                w11 = fx1 * fy1
            End If
            Return w11 * ImgGetValue(arImg, picSize, x0, y0) _
              + w10 * ImgGetValue(arImg, picSize, x1, y0) _
              + w01 * ImgGetValue(arImg, picSize, x0, y1) _
              + w00 * ImgGetValue(arImg, picSize, x1, y1)
        End Function
        Private Function ImgGetValue(ByRef arImg() As Single, ByVal picSize As Point2D, ByVal X As Integer, ByVal Y As Integer) As Single
            ' Row-major read with no bounds check; callers keep coordinates inside the image.
            Return arImg(X + Y * picSize.X)
        End Function

        Private MetroTwoStageGaussianRadius As Integer = 2
        Private MetroTwoStageGaussianDev As Single = 0.5
        ''' <summary>
        ''' Sums a 5x5 neighbourhood with Gaussian weights exp(-(ix² + iy²) / (2 dev²)) times a
        ''' constant. It does not divide by the total weight. A tap outside the image is mirrored to
        ''' the opposite offset, so at x0 = 0 the offset -2 reads column 2; a tap still outside is
        ''' skipped.
        ''' </summary>
        Private Function imgGaussPixel(ByRef arOrigImg() As Single, ByVal picOriginSize As Point2D, ByRef pDestUV As Point2D) As Single
            'prendo le coordinate del punto in funzione dell'immagine di destinazione
            Dim x, y As Single
            x = pDestUV.X
            y = pDestUV.Y

            Dim x0, y0 As Integer
            x0 = CInt(Math.Floor(x))
            y0 = CInt(Math.Floor(y))
            x0 = Clamp(x0, 0, picOriginSize.X - 1)
            y0 = Clamp(y0, 0, picOriginSize.Y - 1)
            Dim wx0 As Single

            Dim sx, sy As Integer
            Dim wt As Single
            For iy As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
                For ix As Integer = -MetroTwoStageGaussianRadius To MetroTwoStageGaussianRadius
                    sx = x0 + ix
                    sy = y0 + iy
                    If sx < 0 Or sx >= picOriginSize.X Then
                        sx = x0 - ix
                    End If
                    If sy < 0 Or sy >= picOriginSize.Y Then
                        sy = y0 - iy
                    End If
                    If sx < 0 Or sx >= picOriginSize.X Or sy < 0 Or sy >= picOriginSize.Y Then
                        Continue For
                    End If
                    wt = CSng((1 / (6.28318530717958 * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev)) * Math.Exp(-(ix * ix + iy * iy) / (2 * MetroTwoStageGaussianDev * MetroTwoStageGaussianDev)))
                    Dim arPhotonMap As Single = arOrigImg(sx + sy * picOriginSize.X)
                    wx0 += wt * arPhotonMap
                Next ix
            Next iy
            Return wx0

        End Function


#End Region

#Region "DirectLight"

        ''' <summary>
        ''' none means no prepass. MonteCarlo or Metropolis chooses the nested engine that Precalc
        ''' uses for the direct-light layer.
        ''' </summary>
        Public Enum DirectType
            none = 0
            MonteCarlo = 1
            Metropolis = 2
        End Enum

        ''' <summary>
        ''' Classe che ha il compito di ottimizzare il calcolo dell'iluminazione diretta
        ''' </summary>
        <TypeConverterAttribute(GetType(DirectLightConverter)), _
        Editor(GetType(System.Drawing.Design.UITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Class DirectLightAttributes

            Public Property Type As DirectType = DirectType.none

            Public Property Samples As Integer = 32

            Public Sub New()
                Me.Samples = 32 'default
            End Sub
        End Class


        Friend Class DirectLightConverter : Inherits ComponentModel.ExpandableObjectConverter

            ''' <summary>
            ''' Shows "none", or the type name followed by the sample count in parentheses. Other
            ''' target types go to the base converter.
            ''' </summary>
            Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
                If destinationType Is GetType(String) Then
                    Dim m_DirectLight As DirectLightAttributes = CType(value, DirectLightAttributes)
                    Select Case m_DirectLight.Type
                        Case DirectType.none : Return "none"
                        Case Else
                            Return System.Enum.GetName(GetType(DirectType), m_DirectLight.Type) & " (" & CStr(m_DirectLight.Samples) & ")"
                    End Select

                Else
                    Return MyBase.ConvertTo(context, culture, value, destinationType)
                End If
            End Function

            Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
                Return True
            End Function

        End Class

        ''' <summary>
        ''' Attributi per il calcolo di irradianza
        ''' </summary>
        Private m_DirectLight As DirectLightAttributes

        ''' <summary>
        ''' A chosen light: ID indexes m_DirectLights, Ray leaves a sampled point on it, PDFChoose
        ''' holds the reciprocal of the selection probability, PDF is the shape sample's pdf, and
        ''' Color is the emitted radiance.
        ''' </summary>
        Public Structure LightRay
            Public ID As Integer
            Public Ray As Ray
            Public PDFChoose As Single
            Public PDF As Single
            Public Color As ColorF
            Public Instance As BaseInstance
        End Structure

#End Region

#Region "Classe Lista percorsi"
        Public Structure PathVertex
            '''<summary>Colore dell'alpha fino a quel punto</summary>
            Public Alpha As ColorF
            '''<summary>Sessione r_renderSession del vertice</summary>
            Public objRenderSession As RenderSession

            Public Sample As BRDF.SampleType

            Public DirectVertices As List(Of PathVertex)
            Public Color As ColorF
            Public RType As Ray.RayType
            Public oldRay As Ray

            Public I As Integer

            Public newRay As Ray


            Public Opacity, Environment As ColorF
            Public cosAltezza As Single

            Public VertexColor As ColorF
            Public nSpecularComponents As Integer
            Public SpecularBounce2 As Boolean

            Public Index As Integer

            Public Glossy As Single
            Public TGlossy As Single
            Public TEnter As Boolean

            ''' <summary>
            ''' Copies only the session and the two rays; every other field starts at its default.
            ''' </summary>
            Public Sub New(ByVal v_PathVertex As PathVertex)
                Me.objRenderSession = v_PathVertex.objRenderSession
                Me.newRay = v_PathVertex.newRay
                Me.oldRay = v_PathVertex.oldRay
            End Sub
            Public Sub New(ByVal v_objRenderSession As RenderSession)
                Me.objRenderSession = v_objRenderSession
            End Sub


            ''' <summary>
            ''' Computes the colour once and caches it in VertexColor: the diffuse colour map, the
            ''' specular colour times the sample weight for reflections, and the stored Color for
            ''' direct and environment vertices. A truly black result is recomputed on every call.
            ''' Refraction vertices keep VertexColor at zero.
            ''' </summary>
            Public Function getVertexColor() As ColorF
                If Not Me.VertexColor <> ColorF.Zero Then
                    Select Case Me.RType
                        Case Ray.RayType.Diffuse
                            Dim VertexColor As ColorF = Me.objRenderSession.Material.ColorMap.Get_Value(Me.objRenderSession)
                            Me.VertexColor = VertexColor
                        Case Ray.RayType.Reflect
                            Dim VertexColor As ColorF = CType(Me.objRenderSession.Material, Surface).SpecularColorMap.Get_Value(Me.objRenderSession)
                            Me.VertexColor = VertexColor * Me.Sample.PDF
                        Case Ray.RayType.Direct
                            Me.VertexColor = Me.Color
                        Case Ray.RayType.Environment
                            Me.VertexColor = Me.Color
                    End Select
                End If
                Return Me.VertexColor
            End Function

            Public Function specularBounce() As Boolean
                ' True for reflection and refraction vertices.
                Return (Me.RType = Ray.RayType.Reflect Or Me.RType = Ray.RayType.Refraction)
            End Function
        End Structure

        Public ReadOnly Property DirectLight As DirectLightAttributes
            Get
                ' Read-only reference; the prepass settings are changed through the returned
                ' object.
                Return Me.m_DirectLight
            End Get
        End Property
        ''' <summary>
        ''' Traces one path value at screen (X, Y). It builds the camera path and picks a light from
        ''' the light sampler's slot 0. It then joins the two with Lpath, or with a light path and
        ''' Lbidir, and GetRTColor sums the result. The sum goes into the channel that matches the
        ''' first vertex type. Null means the path had no valid first vertex.
        ''' </summary>
        Public Function pathl(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef CSampler As Sampler = Nothing, Optional ByRef LSampler As Sampler = Nothing) As RTColor

            Dim rtResult As RTColor
            modNow3D.g_Time_Shader.Start()
            Dim objRayX As Ray
            Dim r_Cursor, v_Cursor As Point3D
            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, r_Cursor, v_Cursor)
            r_Cursor.Normalize()

            If Me.DepthOfField Then
                Dim Lens As PointF2D = DirectCast(CSampler, MetroSampler6i).value(0).Lens

                objRayX = Me.Get_DOFSample(r_Cursor, Lens)

            Else
                objRayX = New Ray(v_Cursor, r_Cursor, Ray.RayType.Screen)

            End If


            ' CInt(MaxDepth * 1.25) + 1 slots. GeneratePath trims the array to the vertices it
            ' actually built.
            Dim cameraPath(CInt(MaxDepth * 1.25)) As PathVertex


            Dim cameraPathLength As Integer = Me.GeneratePath(v_RTParameters, False, New LightRay, ColorF.One, objRayX, cameraPath, CSampler, False)
            ' GeneratePath returns the last index; adding one turns it into a count.
            cameraPathLength += 1

            Dim lightPathLength As Integer = 0
            Dim lightPath() As PathVertex
            Dim lightChoose As LightRay
            ' After the trim, a path whose only vertex is an environment hit needs no light
            ' connection.
            If (cameraPath.Length <> 1 OrElse cameraPath(0).RType <> Ray.RayType.Environment) Then 'escludo il caso in cui prendo un raggio dell'environment

                ReDim lightPath(CInt(MaxDepth * 1.25))

                lightChoose = Me.GetDirectLightRay(v_RTParameters, LSampler, 0)
                ' Connections are made only when the chosen light reports colour above zero and a
                ' positive pdf.
                If lightChoose.Color > ColorF.Zero And lightChoose.PDF > 0 Then
                    If Me.Bidirectional = False Or Me.DirectMetropolis Then

                        Me.Lpath(v_RTParameters, cameraPath, cameraPathLength, CSampler, lightChoose)

                    Else
                        'BIDIRECTIONAL PATH TRACING
                        lightPathLength = -1
                        lightPathLength = Me.GeneratePath(v_RTParameters, True, lightChoose, lightChoose.Color, lightChoose.Ray, lightPath, LSampler, False)
                        lightPathLength += 1
                        Me.Lbidir(v_RTParameters, cameraPath, cameraPathLength, CSampler, lightPath, lightPathLength, LSampler, lightChoose)
                    End If
                End If
            End If


            '5) Radianza
            Dim myRadiance As ColorF = ColorF.Zero
            ' Back to the last vertex index, which is what GetRTColor expects.
            cameraPathLength -= 1

            If cameraPathLength >= 0 Then
                Call Me.GetRTColor(cameraPathLength, cameraPath, myRadiance, lightChoose)
                If Me.m_DirectLight.Type <> Metropolis.DirectType.none Then
                    ' With a prepass active, the prepass layer already holds part of the light, so
                    ' the path value is scaled down by CoeffReduceIndirect.
                    myRadiance *= (1 - Me.CoeffReduceIndirect)
                End If


                Select Case cameraPath(0).RType

                    Case Ray.RayType.Diffuse
                        rtResult = New RTColor(myRadiance, ColorF.Zero, ColorF.Zero, ColorF.Zero, cameraPath(0).Opacity, 1.0F, 0.0F, Ray.RayType.Diffuse)
                    Case Ray.RayType.Reflect
                        rtResult = New RTColor(ColorF.Zero, myRadiance, ColorF.Zero, ColorF.Zero, cameraPath(0).Opacity, 1.0F, 0.0F, Ray.RayType.Reflect)
                    Case Ray.RayType.Refraction
                        ' A black refraction result is stored as NearZero rather than exact zero.
                        If myRadiance = ColorF.Zero Then myRadiance = ColorF.NearZero
                        rtResult = New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, myRadiance, cameraPath(0).Opacity, 1.0F, 0.0F, Ray.RayType.Refraction)
                    Case Ray.RayType.Environment
                        rtResult = New RTColor(ColorF.Zero, ColorF.Zero, myRadiance, ColorF.Zero, cameraPath(0).Opacity, 1.0F, 0.0F, Ray.RayType.Environment)
                    Case Else
                End Select

            End If

            'sample con valore sempre 0 da usare poi nella fase di cancellazione
            If cameraPathLength = -1 Then
                rtResult = RTColor.Null
            ElseIf cameraPathLength = -2 Then
                rtResult = RTColor.Zero
            End If

            modNow3D.g_Time_Shader.Stop()
            Return rtResult
        End Function

#Region "Bidirectional"
        ''' <summary>
        ''' Bidirectional connections. For every non-specular camera vertex it samples the light
        ''' directly, subject to the caustic rule, and joins the vertex to every usable light-path
        ''' vertex. Each result is divided by the number of strategies that can form a path of that
        ''' length, so all strategies share the contribution.
        ''' </summary>
        Public Sub Lbidir(ByVal v_RTParameters As Scene.RT_Parameters, ByRef cameraPath() As PathVertex, ByVal cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i, ByRef lightPath() As PathVertex, ByVal lightPathLength As Integer, ByRef LightSampler As MetroSampler6i, ByVal LightChoose As LightRay)
            Dim lastSpecularChamera As Boolean = True
            Dim CheckCausticRay As Boolean = True

            'creo vettore di salti
            Dim jumpDistance(cameraPathLength + lightPathLength + 1) As Integer
            For s As Integer = 0 To lightPathLength - 1
                For t As Integer = 0 To cameraPathLength - 1
                    ' With 2 camera and 1 light vertex and nothing specular, every count stays 0,
                    ' so the pair t = 1, s = 0 is later divided by 3.
                    If cameraPath(t).SpecularBounce2 Or lightPath(s).SpecularBounce2 Then jumpDistance(t + s + 2) += 1
                Next t
            Next s

            'ricerco le interazioni possibili
            For t As Integer = 0 To cameraPathLength - 1

                cameraPath(t).DirectVertices = New List(Of PathVertex)
                With cameraPath(t)
                    If Not .RType = Ray.RayType.Environment AndAlso .objRenderSession IsNot Nothing Then


                        Dim Pcamera As Point3D = .objRenderSession.P
                        Dim Ncamera As Point3D = .objRenderSession.N

                        ' CheckCausticRay is still True while every earlier camera vertex was
                        ' specular. With a prepass active, light sampling is skipped there,
                        ' because the prepass layer already holds that light.
                        If Me.m_DirectLight.Type = DirectType.none Or CheckCausticRay = False Then

                            Dim DirectSample = GetDirectLightSample(cameraPath(t), CameraSampler, t, LightChoose)

                            DirectSample.Color *= .Alpha
                            'calcolo la probabilità che la funzione mi generi un raggio che possa ricombinarsi con uno della bi
                            If Not .SpecularBounce2 And Not lastSpecularChamera Then
                                DirectSample.Color /= CSng((t + 1) - jumpDistance(t + 1))
                            End If
                            .DirectVertices.Add(DirectSample)


                        End If

                        lastSpecularChamera = .SpecularBounce2
                        CheckCausticRay = CheckCausticRay And lastSpecularChamera

                        If Not lastSpecularChamera Then 'se non è specular...
                            For s As Integer = 0 To lightPathLength - 1

                                With lightPath(s)
                                    ' Light-path environment vertices are joined only when
                                    ' EnvironmentHowLight is set.
                                    If (.RType <> Ray.RayType.Environment Or Me.EnvironmentHowLight) AndAlso .objRenderSession IsNot Nothing Then


                                        Dim lastSpecularLight As Boolean = .SpecularBounce2


                                        Dim Plight As Point3D = .objRenderSession.P
                                        Dim Nlight As Point3D = .objRenderSession.N

                                        If Not lastSpecularLight Then 'se non è specular...
                                            Dim y As New PathVertex
                                            y.Color = Me.getDirectBidirectional(cameraPath(t), lightPath(s), Pcamera, Ncamera, Plight, Nlight, LightChoose)
                                            ' Strategy weight for this length. At t = 1, s = 0
                                            ' with nothing specular it is 1/3.
                                            Dim Kst As Single = 1.0F / ((t + s + 2) - jumpDistance(t + s + 2))


                                            y.Color *= Kst
                                            ' GetRTColor multiplies Color by Sample.PDF and
                                            ' PDFChoose, so the light's pdf is stored here.
                                            y.Sample.PDF = LightChoose.PDF
                                            cameraPath(t).DirectVertices.Add(y)
                                        End If

                                    End If
                                End With

                            Next s
                        End If
                    End If
                End With


            Next t
        End Sub

        <Browsable(False)> Public Property DirectLightNew As Boolean = True


        Private Property BidirectionalIncreaseFactor As Single = 1.1
        ''' <summary>
        ''' Joins a camera vertex to a light vertex. It takes the BRDF at each end, scaled by 1 +
        ''' nSpecularComponents, and the light-side colour map. The product of both cosines over the
        ''' squared distance is applied only when the shadow ray is unblocked. The distance is
        ''' shortened by 0.11, so 2.0 becomes 1.89 and enters the squared term.
        ''' </summary>
        Private Function getDirectBidirectional(ByRef VC As PathVertex, ByRef VL As PathVertex, ByVal pc As Point3D, ByVal nc As Point3D, ByVal pl As Point3D, ByVal nl As Point3D, ByVal LightChoose As LightRay) As ColorF


            Dim v As Point3D = (pl - pc).NormalizeFun
            Dim RayShadow As Ray = Ray.GetRayByNewDirection(pc, v, Ray.RayType.Shadow)
            Dim distanceray As Single = (pl - pc).Length
            distanceray -= 0.1F * Me.BidirectionalIncreaseFactor

            Dim radianceLight As ColorF = ColorF.Zero
            Dim BrdfLV As ColorF = BRDFD(VC.objRenderSession, VC.objRenderSession.Ray.D, -v, CType(VC.objRenderSession.Material, Surface).BRDFD)
            BrdfLV *= 1 + VC.nSpecularComponents
            If BrdfLV <> ColorF.Zero Then
                Dim BrdfLX As ColorF = BRDFD(VL.objRenderSession, VL.objRenderSession.Ray.D, v, CType(VL.objRenderSession.Material, Surface).BRDFD)
                BrdfLX *= 1 + VL.nSpecularComponents

                BrdfLX *= VL.objRenderSession.Material.ColorMap.Get_Value(VL.objRenderSession)
                If BrdfLX <> ColorF.Zero Then

                    ' Only whether the shadow result is non-zero matters; its value is replaced
                    ' below.
                    radianceLight = RT_GetLightShadow(VC.objRenderSession, Nothing, RayShadow, distanceray, VC.objRenderSession.Depth + 1, True)

                    If radianceLight <> ColorF.Zero Then
                        Dim costLightNorm As Single = Math.Abs(nc.DOT(v))
                        Dim costLightLuce As Single = Math.Abs(nl.DOT(v))

                        Dim delta As Single = (costLightNorm * costLightLuce) / (distanceray * distanceray)

                        radianceLight = VC.Alpha * BrdfLV * delta * BrdfLX * VL.Alpha
                    End If

                End If


            End If

            Return radianceLight


        End Function

        ''' <summary>
        ''' Light sampling only: every camera vertex gets at most one direct sample, under the same
        ''' caustic rule as Lbidir. There is no light path and no strategy division.
        ''' </summary>
        Public Sub Lpath(ByRef v_RTParameters As Scene.RT_Parameters, ByRef cameraPath() As PathVertex, ByVal cameraPathLength As Integer, ByRef CameraSampler As MetroSampler6i, ByVal LightChoose As LightRay)
            Dim lastSpecularChamera As Boolean = True
            Dim CheckCausticRay As Boolean = True


            'ricerco le interazioni possibili
            For t As Integer = 0 To cameraPathLength - 1

                cameraPath(t).DirectVertices = New List(Of PathVertex)
                With cameraPath(t)
                    If .objRenderSession IsNot Nothing And Not .RType = Ray.RayType.Environment Then


                        If Me.m_DirectLight.Type = DirectType.none Or CheckCausticRay = False Then

                            Dim DirectSample = GetDirectLightSample(cameraPath(t), CameraSampler, t, LightChoose)

                            .DirectVertices.Add(DirectSample)


                        End If

                        lastSpecularChamera = .SpecularBounce2
                        CheckCausticRay = CheckCausticRay And lastSpecularChamera


                    End If
                End With

            Next t

        End Sub
#End Region


        Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As RTColor
            ' The base ray-tracing entry point is served by the same path evaluation that the
            ' chain uses.
            Return pathl(v_RTParameters, X, Y, Sampler, Sampler2)
        End Function


        ''' <summary>
        ''' Evaluates the BRDF for view V and light L. They are set on the session returned by
        ''' Clone, not on r_RenderSession.
        ''' </summary>
        Private Function BRDFD(ByRef r_RenderSession As RenderSession, ByVal V As Point3D, ByVal L As Point3D, ByVal objBRDFD As BaseBRDFD) As ColorF
            Dim newrender_session = r_RenderSession.Clone

            newrender_session.V = V
            newrender_session.L = L

            Return objBRDFD.BRDFS(newrender_session)


        End Function


        ''' <summary>Esegue la somma della radianza greggia lungo il percorso</summary>
        ''' <param name="iLength">Punta all'ultimo indice del percorso da tenere in considerazione</param>
        ''' <param name="path">Percorso da esaminare</param>
        ''' <param name="myColor">Radianza TOTALE</param>
        ''' <param name="LightChoose">Luce scelta per l'illuminazione diretta</param>
        Private Sub GetRTColor(ByVal iLength As Integer, ByRef path() As PathVertex, ByRef myColor As ColorF, ByVal LightChoose As LightRay)
            ' Walks from the last vertex back to the camera. Emission and environment terms are
            ' added, diffuse vertices add their light connections, and every vertex multiplies by
            ' its colour. For a red 0.8 diffuse vertex before an environment value of 1.0, with no
            ' connections, the result is 0.8.
            myColor = ColorF.Zero
            If iLength >= 0 Then
                For i As Integer = iLength To 0 Step -1
                    Select Case path(i).RType
                        Case Ray.RayType.Diffuse
                            ' Optional extra factor: the BRDF of the following diffuse vertex,
                            ' evaluated along its outgoing ray.
                            If Me.Mutual AndAlso i + 1 <= iLength AndAlso path(i + 1).RType = Ray.RayType.Diffuse Then

                                Dim objsess = path(i + 1).objRenderSession
                                If objsess IsNot Nothing AndAlso objsess.Instance IsNot Nothing Then
                                    Dim Material = CType(objsess.Material, Surface)
                                    If Material IsNot Nothing AndAlso path(i + 1).newRay IsNot Nothing Then


                                        Dim BRDFND = BRDFD(objsess, path(i + 1).newRay.D, path(i + 1).newRay.D, Material.BRDFD)
                                        myColor *= BRDFND
                                    End If
                                End If

                            End If
                            If path(i).DirectVertices IsNot Nothing Then
                                For Each direct As PathVertex In path(i).DirectVertices
                                    'qui la somma dell'integrale
                                    myColor += direct.Color * direct.Sample.PDF * LightChoose.PDFChoose
                                Next
                            End If
                            myColor *= path(i).getVertexColor



                        Case Ray.RayType.Reflect
                            myColor *= path(i).getVertexColor

                        Case Ray.RayType.Refraction
                            If path(i).objRenderSession Is Nothing OrElse path(i).objRenderSession.Ray Is Nothing Then Continue For

                            ' Only inside a medium, and not at the first vertex, the transmission
                            ' colour filters what passes back.
                            If path(i).objRenderSession.Ray.Inside Then
                                If i > 0 Then
                                    'se sono dentro l'oggetto e non è il vertice iniziale
                                    myColor *= (ColorF.One - path(i).Color)
                                Else
                                    myColor = myColor
                                End If
                            Else
                                'caso in cui sono fuori dall'oggetto
                                myColor = myColor
                            End If
                        Case Ray.RayType.Direct
                            myColor += path(i).getVertexColor
                        Case Ray.RayType.Environment

                            ' With EnvironmentHowLight, an environment hit right after a diffuse
                            ' vertex was already counted by light sampling, so it is not added
                            ' again.
                            If Not Me.EnvironmentHowLight OrElse (i - 1 < 0 OrElse path(i - 1).RType <> Ray.RayType.Diffuse) Then
                                myColor += path(i).Color
                            End If
                    End Select
                Next

            End If
        End Sub

#Region "Environment Property"

        ''' <summary>
        ''' With EnvironmentHowLight also on, an environment miss after a reflection or refraction
        ''' reads a blurred mip level. The blur is (1 - glossy)² * EnvMapMipMapCoeff; for glossy 0.5
        ''' that is 0.25 * 0.035 = 0.00875.
        ''' </summary>
        <Browsable(False)> Public Property EnvMapMipMap As Boolean = True

        <Browsable(False)> Public Property EnvMapMipMapCoeff As Single = 0.035

#End Region

        ''' <summary>
        ''' Builds a camera or light path in place. At each vertex it intersects, applies bump,
        ''' works out inside or outside, lets GetBRDFsCoefficients pick one lobe, samples a
        ''' direction and multiplies Alpha by the sample weight. It stops at an emissive or
        ''' non-surface hit, a miss, a roulette kill, a bad sample or a full array. It returns the
        ''' last valid index and trims the array to it.
        ''' </summary>
        Private Function GeneratePath(ByVal v_RTParameters As Scene.RT_Parameters, ByVal bLightPath As Boolean, ByVal Light As LightRay, ByVal Alpha As ColorF, ByVal RTRay As Ray, ByRef path() As PathVertex, ByRef Sampler As MetroSampler6i, Optional ByVal v_bFromScanRT As Boolean = False) As Integer
            Dim LenRay, FirstSpecularColorMapCoeff As Single
            Dim bDiffuse, bSpecular, bTransmission As Boolean
            Dim FirstDiffuseColorMapCoeff As Single
            Dim objRay, objRayX As Ray
            objRay = RTRay
            objRayX = Ray.Zero
            ' Records the sampler position before the first vertex, so PathWrong can rewind to it.
            path(0).I = Sampler.i
            path(0).Opacity = ColorF.One
            Dim r_RenderSession As New RenderSession
            Dim EnvironmentMapValue As ColorF = ColorF.Null
            Dim diffuseAndIndirect As Boolean = True
            Dim bFirstRefraction As Boolean = True
            Dim bFirstReflect As Boolean = True
            Dim i As Integer = -1
            For i = 0 To path.Length - 1
                path(i).Index = i
                path(i).Alpha = Alpha
                Dim rt As IntersectionPoint = Nothing
                Try

                    rt = v_RTParameters.Scene.CheckIntersection(objRay)
                Catch ex As System.Exception
                    BELSAZO.Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                    ' A traversal failure drops the current vertex and ends the path.
                    i -= 1
                    Exit For

                End Try
                Dim Material As BaseMaterial = Nothing
                If rt.Instance IsNot Nothing Then Material = rt.Shape.Material(rt)
                r_RenderSession = New RenderSession
                r_RenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, rt.Instance, Material, objRay, Sampler)

                r_RenderSession.Intersections = rt.IntersectionCount
                ' Depth is i + 1, and it selects the sampler slot that GetBRDFsCoefficients and
                ' the BRDF sampling read for this vertex.
                r_RenderSession.Depth = i + 1
                r_RenderSession.V = objRay.D
                r_RenderSession.V.Normalize()
                r_RenderSession.SubIndex = rt.SubIndex
                r_RenderSession.UV = rt.UV

                Ray.AddRay(objRay.Type)


                If r_RenderSession.Instance IsNot Nothing Then
                    r_RenderSession.N = rt.N
                    r_RenderSession.N.Normalize()
                    r_RenderSession.NOld = r_RenderSession.N
                    r_RenderSession.P = rt.P
                    RTRay.Length = rt.Distance


                    Dim m As Surface = Nothing
                    m = TryCast(Material, Surface)
                    ' Surface materials continue the path. Any other material closes it as a
                    ' Direct vertex with NearZero colour.
                    If m IsNot Nothing Then

                        If m.BumpMap.Intensity > 0 Then
                            Dim AddBumpMap As BELSAZO.Map.Bump = m.BumpMap
                            If AddBumpMap.InConnectionLinked IsNot Nothing Then
                                Dim CoeffBump As Point3D = AddBumpMap.Get_Value(r_RenderSession)
                                r_RenderSession.N += CoeffBump
                                r_RenderSession.N.Normalize()
                            End If
                            AddBumpMap = Nothing
                        End If

                        Dim bInternal As Boolean = False
                        ' For partly opaque materials, a ray along the normal counts as outside.
                        ' Otherwise Pair of the intersection count decides, and the normal is
                        ' flipped for an inside hit and flipped back before transmission.
                        If Material.OpacityMap.Intensity < 1 Then
                            If r_RenderSession.N.DOT(r_RenderSession.Ray.D) > 0 Then
                                bInternal = False
                            Else
                                bInternal = Not modNow3D.Pair(r_RenderSession.Intersections)
                            End If
                            r_RenderSession.Ray.Inside = bInternal

                            If bInternal Then r_RenderSession.N.Invert()
                        End If

                        Dim SColorMapRay, SColorMapRayK, SColorMapSpecular As ColorF
                        SColorMapRay = ColorF.Null
                        SColorMapRayK = ColorF.Null
                        SColorMapSpecular = ColorF.Null

                        Dim nSpecularComponents As Integer = 0

                        ' GetBRDFsCoefficients chooses exactly one of the diffuse, specular and
                        ' transmission lobes, or none. Its T output lands in SColorMapRay, which
                        ' becomes Opacity and the transmission colour.
                        Me.GetBRDFsCoefficients(m, r_RenderSession, LenRay, FirstSpecularColorMapCoeff, SColorMapRay, FirstDiffuseColorMapCoeff, bDiffuse, bSpecular, bTransmission, SColorMapRayK, SColorMapSpecular, nSpecularComponents)


                        ' An emissive surface counts as a light only when neither this ray nor the
                        ' previous vertex is diffuse. At diffuse vertices light is gathered by
                        ' Lpath or Lbidir instead.
                        Dim bLuce As Boolean = False
                        If m.LightMap.Intensity > 0 Then
                            If i > 0 Then
                                If path(i - 1).RType <> Ray.RayType.Diffuse AndAlso objRay.Type <> Ray.RayType.Diffuse Then bLuce = True
                            Else
                                If objRay.Type <> Ray.RayType.Diffuse Then bLuce = True

                            End If
                        End If
                        path(i).Opacity = SColorMapRay
                        path(i).nSpecularComponents = nSpecularComponents
                        bFirstRefraction = True
                        bFirstReflect = True

                        If bDiffuse Then
                            diffuseAndIndirect = False
                            bFirstRefraction = False
                            bFirstReflect = False

                            ' The temporary session's ray points into the surface along -N.
                            ' Get_BrdfDSamples then returns a direction plus a weight, not a
                            ' density.
                            Dim ray1 As Ray = Ray.GetRayByNewDirection(r_RenderSession, -r_RenderSession.N, Ray.RayType.Diffuse)
                            Dim r_RenderSessionTmp As RenderSession = r_RenderSession.Clone
                            r_RenderSessionTmp.P = ray1.O
                            r_RenderSessionTmp.V = -ray1.D
                            r_RenderSessionTmp.Ray = ray1
                            Dim ss As New Surface.RTBrdfSamples(1, r_RenderSession.N)
                            Get_BrdfDSamples(r_RenderSessionTmp, m.BRDFD, ss)

                            path(i).objRenderSession = r_RenderSession
                            path(i).Sample = ss.Samples(0)
                            path(i).RType = Ray.RayType.Diffuse
                            path(i).I = Sampler.i
                            If path(i).Sample.PDF > 0 Then
                                objRayX = objRay
                                objRay = Ray.GetRayByNewDirection(r_RenderSessionTmp, path(i).Sample.Sample, Ray.RayType.Diffuse)

                                path(i).newRay = objRay
                                path(i).oldRay = objRayX
                                path(i).cosAltezza = (-(objRay.D)).DOT(r_RenderSession.N)
                                Dim w As Single = 1

                                w = path(i).Sample.PDF
                                Alpha *= w


                                ' A Metropolis prepass keeps only the first diffuse bounce unless
                                ' the hit is emissive.
                                If Me.DirectMetropolis And bLuce = False Then
                                    Exit For
                                End If
                            Else
                                ' A zero-weight sample makes PathWrong cut the path back to its
                                ' last diffuse vertex.
                                Me.PathWrong(i, path, Sampler)
                                Exit For
                            End If
                        End If

                        If bInternal Then r_RenderSession.N.Invert()
                        If bTransmission Then
                            bFirstRefraction = False
                            Dim ior = m.IORMap.Get_Value(r_RenderSession)

                            Dim objT = Ray.GetRefractionRay(r_RenderSession, ior)

                            ' From outside, the BTDF is sampled around the refraction ray. From
                            ' inside, the path continues straight along that ray with weight 1.
                            If r_RenderSession.Ray.Inside = False Then
                                Dim r_RenderSession2 = r_RenderSession.Clone

                                If r_RenderSession2.Ray.Inside = False Then
                                    r_RenderSession2.V = -objT.D
                                    r_RenderSession2.N = -objT.D
                                End If
                                r_RenderSession2.Ray = objT


                                Dim ss As New Surface.RTBrdfSamples(1, r_RenderSession2.N)
                                Get_BrdfSamples(r_RenderSession2, CType(m.BTDF, iBRDFS), ss)

                                path(i).objRenderSession = r_RenderSession
                                path(i).Sample = ss.Samples(0)
                                path(i).RType = Ray.RayType.Refraction
                                path(i).Color = SColorMapRay
                                path(i).I = Sampler.i
                                path(i).TEnter = True

                                If path(i).Sample.PDF > 0 Then
                                    objRayX = objRay
                                    objRay = Ray.GetRayByNewDirection(r_RenderSession2, path(i).Sample.Sample, Ray.RayType.Refraction)
                                    path(i).newRay = objRay
                                    path(i).oldRay = objRayX
                                    path(i).cosAltezza = (-(objRay.D)).DOT(r_RenderSession.N)

                                    If Me.EnvMapMipMap And Me.EnvironmentHowLight Then
                                        path(i).TGlossy = Clamp(m.BTDF.GlossyMap.Get_Value(r_RenderSession2), 0, 1)
                                    End If

                                    Dim w As Single = 1

                                    w = path(i).Sample.PDF


                                    Alpha *= w

                                Else
                                    Me.PathWrong(i, path, Sampler)
                                    Exit For

                                End If

                            Else
                                path(i).objRenderSession = r_RenderSession

                                path(i).Sample = New BRDF.SampleType(objT.D, 1)
                                path(i).RType = Ray.RayType.Refraction
                                path(i).I = Sampler.i

                                path(i).Color = SColorMapRay

                                objRayX = objRay
                                objRay = objT
                                path(i).newRay = objRay
                                path(i).oldRay = objRayX
                                path(i).cosAltezza = (-(objRay.D)).DOT(r_RenderSession.N)


                            End If

                        End If

                        If bSpecular Then
                            bFirstReflect = False

                            Dim rr As Ray = Ray.Reflection(r_RenderSession)
                            ' When the reflected direction has a positive dot with NOld, the
                            ' normal before bump, the reflection is recomputed with NOld and N is
                            ' restored afterwards.
                            If rr.D.DOT(r_RenderSession.NOld) > 0 Then
                                Dim t = r_RenderSession.N
                                r_RenderSession.N = r_RenderSession.NOld
                                rr = Ray.Reflection(r_RenderSession)
                                r_RenderSession.N = t
                            End If
                            Dim r_RenderSession2 = r_RenderSession.Clone
                            r_RenderSession2.Ray = rr

                            Dim ss As New Surface.RTBrdfSamples(1, r_RenderSession.N)
                            Get_BrdfSamples(r_RenderSession2, CType(m.BRDFS, iBRDFS), ss)

                            path(i).objRenderSession = r_RenderSession
                            path(i).Sample = ss.Samples(0)
                            path(i).RType = Ray.RayType.Reflect
                            path(i).I = Sampler.i
                            If path(i).Sample.PDF > 0 Then

                                objRayX = objRay

                                objRay = Ray.GetRayByNewDirection(r_RenderSession2, path(i).Sample.Sample, Ray.RayType.Reflect)

                                path(i).newRay = objRay
                                path(i).oldRay = objRayX
                                path(i).cosAltezza = (-(objRay.D)).DOT(r_RenderSession.N)
                                If Me.EnvMapMipMap And Me.EnvironmentHowLight Then
                                    path(i).Glossy = Clamp(m.BRDFS.GlossyMap.Get_Value(r_RenderSession2), 0, 1)
                                End If

                                Dim w As Single = 1

                                w = path(i).Sample.PDF


                                Alpha *= w
                            Else
                                Me.PathWrong(i, path, Sampler)
                                Exit For
                            End If
                        End If

                        If bLuce Then

                            ' The emission is recorded as the last vertex when there is no
                            ' prepass, or past the first vertex once a diffuse bounce has
                            ' occurred. Otherwise the vertex is dropped.
                            If Me.m_DirectLight.Type = DirectType.none Or (i > 0 AndAlso diffuseAndIndirect = False) Then
                                EnvironmentMapValue = m.LightMap.Get_Value(r_RenderSession)
                                path(i).I = Sampler.i
                                path(i).objRenderSession = r_RenderSession
                                path(i).Color = EnvironmentMapValue
                                path(i).RType = Ray.RayType.Environment

                                Exit For

                            End If
                            i -= 1
                            Exit For
                        End If
                        path(i).SpecularBounce2 = (bSpecular Or bTransmission)

                        ' No lobe was chosen, either from a roulette kill or with every
                        ' probability zero.
                        If bDiffuse = False AndAlso bSpecular = False AndAlso bTransmission = False AndAlso bLuce = False Then

                            path(i).I = Sampler.i

                            Call PathWrong(i, path, Sampler)
                            Exit For

                        End If


                    Else
                        path(i).I = Sampler.i
                        path(i).Color = ColorF.NearZero
                        path(i).RType = Ray.RayType.Direct
                        Exit For
                    End If

                Else

                    ' Light paths that miss simply end. Camera paths record an environment vertex
                    ' under the same prepass rule as emission.
                    If Not bLightPath Then

                        If Me.m_DirectLight.Type = DirectType.none Or (i > 0 AndAlso diffuseAndIndirect = False) Then
                            If Me.EnvMapMipMap And Me.EnvironmentHowLight And (bFirstRefraction Or bFirstReflect) And i - 1 >= 0 AndAlso Me.m_EnvMap IsNot Nothing Then
                                Dim normCam As Point3D = r_RenderSession.V
                                normCam = v_RTParameters.ViewPort.Camera.Get_OriginNormalCamera(normCam)
                                Dim GlossySingle As Single = 0
                                ' After a reflection the blur comes from that vertex's Glossy.
                                ' After a transmission it comes from TGlossy of the nearest
                                ' earlier vertex that entered one.
                                If bFirstRefraction Then
                                    GlossySingle = CSng(((1 - path(i - 1).Glossy) ^ 2) * Me.EnvMapMipMapCoeff)
                                ElseIf bFirstReflect Then
                                    For ii = i - 1 To 0 Step -1
                                        If path(ii).TEnter Then
                                            GlossySingle = CSng(((1 - path(ii).TGlossy) ^ 2) * Me.EnvMapMipMapCoeff)

                                            Exit For
                                        End If
                                    Next
                                End If
                                EnvironmentMapValue = m_EnvMap.MipMapValue(normCam, GlossySingle, Nothing)
                            Else
                                EnvironmentMapValue = v_RTParameters.Scene.EnvironmentMap.Get_Value(r_RenderSession)
                            End If
                            path(i).objRenderSession = r_RenderSession
                            path(i).Color = EnvironmentMapValue
                            path(i).RType = Ray.RayType.Environment
                            Exit For
                        End If

                    End If

                    i -= 1
                    Exit For
                End If
            Next


            ' Caps the index when the loop ran to the end. ReDim Preserve with -1 leaves an empty
            ' array.
            If i > path.Length - 1 Then i = path.Length - 1
            ReDim Preserve path(i)
            Return i
        End Function

        <Browsable(False)> Public Property PathWrongNoUse As Boolean = False

        ''' <summary>
        ''' Cuts the path back to the last diffuse vertex at or before length, setting length to -1
        ''' when there is none. It rewinds the sampler by the steps used since that vertex, so the
        ''' chain's random numbers stay aligned with vertices.
        ''' </summary>
        Private Sub PathWrong(ByRef length As Integer, ByVal path() As PathVertex, ByRef Sampler As MetroSampler6i)
            If Not Me.PathWrongNoUse Then
                modNow3D.g_MSPathWrong += 1UL
                Dim lastDiffuse As Integer = -1
                For i As Integer = length To 0 Step -1
                    If path(i).RType = Ray.RayType.Diffuse Then
                        lastDiffuse = i
                        Exit For
                    End If
                Next
                length = lastDiffuse
                If length >= 0 Then
                    Sampler.BackSteps(Sampler.i - path(length).I)
                End If
            End If
        End Sub

        Private m_lightDistribution As Distribution.Distribution1D

        ''' <summary>
        ''' Each area light's weight is intensity times area times Pi. An environment light gets the
        ''' sum of the others, so with lights of power 3 and 1 it gets 4 and is chosen half the
        ''' time.
        ''' </summary>
        Private Function ComputeLightSamplingCDF() As Distribution.Distribution1D
            Dim nLights As Integer = m_DirectLights.Count
            Dim lightPower(nLights - 1) As Single
            Dim maxArea As Single = 1
            Dim totalPower, maxPower As Single
            For Each objDirectLight As MonteCarlo.DirectLight In m_DirectLights
                Dim area As Single = objDirectLight.objInstance.Shape.Area(objDirectLight.objInstance)
                If area > maxArea Then
                    maxArea = area
                End If
            Next
            totalPower = 0
            maxPower = 0
            For i As Integer = 0 To nLights - 1
                Dim objInstance As BaseInstance = m_DirectLights(i).objInstance
                If Not TypeOf objInstance Is BELSAZO.Instance.Environment Then
                    If objInstance.Material IsNot Nothing Then
                        Dim intensity As Single = CType(objInstance.Material, ILightMaterial).LightMap.Intensity
                        lightPower(i) = CSng(intensity * objInstance.Shape.Area(objInstance) * modCommons.Pi)
                    End If
                    totalPower += lightPower(i)
                    maxPower = Math.Max(maxPower, lightPower(i))
                End If
            Next
            If totalPower > 0 Then
                For i As Integer = 0 To nLights - 1
                    If TypeOf m_DirectLights(i).objInstance Is BELSAZO.Instance.Environment Then
                        lightPower(i) = totalPower
                        Exit For
                    End If
                Next
            End If
            Return New Distribution.Distribution1D(lightPower, nLights)
        End Function

        ''' <summary>
        ''' Chooses a light from the Light value of sampler slot VertexIndex; with a single light it
        ''' is index 0 with probability 1. An environment light yields a direction placed very far
        ''' away. An area light yields a world-space point and normal with pdf 1. An empty light
        ''' list returns a default LightRay, which pathl skips.
        ''' </summary>
        Private Function GetDirectLightRay(ByVal v_RTParameters As Scene.RT_Parameters, ByRef LightSampler As MetroSampler6i, ByVal VertexIndex As Integer) As LightRay
            Dim result As LightRay
            Dim lightSample As MetroSampler6i.SampleType = LightSampler.value(VertexIndex)
            Dim lightIndex As Integer
            Dim pdfChoose As Single = 1
            If m_DirectLights.Length = 0 Then
                result = New LightRay
            Else
                If m_DirectLights.Length > 1 Then
                    lightIndex = m_lightDistribution.SampleDiscrete(lightSample.Light, pdfChoose)
                End If
                Dim objLightRay As New LightRay
                Dim objDirectLight As MonteCarlo.DirectLight = m_DirectLights(lightIndex)
                Dim objInstance As BaseInstance = objDirectLight.objInstance
                Dim objLightMaterial As ILightMaterial = objDirectLight.objLightMaterial
                Dim shapeSample As New BELSAZO.Shape.SampleType
                If objDirectLight.LightType = MonteCarlo.DirectLightType.Environment Then
                    Dim direction As Point3D
                    Dim pdf As Single
                    objLightRay.Color = CType(objInstance, BELSAZO.Instance.Environment).Sample_Li(lightSample.Direct, direction, pdf)
                    ' The environment's pdf is turned into its reciprocal before it is stored.
                    pdf = 1 / pdf
                    ' Axes are reordered to (X, Z, -Y) before the camera transform, as in
                    ' GetDirectLightSample.
                    direction = New Point3D(direction.X, direction.Z, -direction.Y)
                    direction = v_RTParameters.ViewPort.Camera.Get_TransformNormal(direction)
                    shapeSample = New BELSAZO.Shape.SampleType(direction * 2000000000.0F, -direction, pdf)
                Else
                    Dim uv(1) As Single
                    uv(0) = lightSample.Direct.X
                    uv(1) = lightSample.Direct.Y
                    Dim lightNormal, lightPoint As Point3D
                    objInstance.Shape.Sample(New PointF2D(uv(0), uv(1)), lightNormal, lightPoint, objInstance, Nothing)
                    lightPoint = objInstance.Get_TransformPoint(lightPoint)
                    lightNormal = objInstance.Get_TransformNormal(lightNormal)
                    shapeSample = New BELSAZO.Shape.SampleType(lightPoint, lightNormal, 1)
                End If
                If shapeSample.PDF > 0 Then
                    objLightRay.Ray = Ray.GetRayByNewDirection(shapeSample.Sample, shapeSample.N, Ray.RayType.Direct)
                    If objDirectLight.LightType <> MonteCarlo.DirectLightType.Environment Then
                        Dim r_RenderSession As New RenderSession(shapeSample.Sample, shapeSample.N, shapeSample.N, shapeSample.N, 0, v_RTParameters.ViewPort, v_RTParameters.ViewPort.Camera, v_RTParameters.Scene, objInstance, CType(objLightMaterial, BaseMaterial), objLightRay.Ray, Nothing)
                        objLightRay.Color = objLightMaterial.LightMap.Get_Value(r_RenderSession)
                    End If
                    objLightRay.PDF = shapeSample.PDF
                    objLightRay.ID = lightIndex
                    ' Stores the reciprocal of the selection probability; a probability of 0.25
                    ' becomes 4.
                    objLightRay.PDFChoose = 1 / pdfChoose
                    objLightRay.Instance = objInstance
                Else
                    objLightRay.Color = ColorF.Zero
                End If
                result = objLightRay
            End If
            Return result
        End Function

        ''' <summary>
        ''' Light sampling from a camera vertex. It reads the Direct value of the same sampler slot
        ''' the vertex used for its BSDF, traces a shadow ray, and scales the result by both
        ''' cosines, the emission and one over the sample pdf. Sample.PDF is then multiplied by the
        ''' average BRDF over the cosine, and GetRTColor applies it.
        ''' </summary>
        Private Function GetDirectLightSample(ByRef CameraVertex As PathVertex, ByVal CameraSampler As MetroSampler6i, ByVal CameraVertexIndex As Integer, ByVal LightRay As LightRay) As PathVertex
            Dim r_RenderSession As RenderSession = CameraVertex.objRenderSession
            Dim DirectVertex As New PathVertex
            Dim objDirectLight As MonteCarlo.DirectLight = m_DirectLights(LightRay.ID)
            Dim objInstance As BaseInstance = objDirectLight.objInstance
            Dim objLightMaterial As ILightMaterial = objDirectLight.objLightMaterial
            Dim r_RenderSessionLight As RenderSession = r_RenderSession.Clone
            r_RenderSessionLight.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)
            Dim ShapeSamples As New BELSAZO.Shape.RTSamples(1)
            Dim sp As MetroSampler6i.SampleType = CameraSampler.value(CameraVertexIndex + 1)
            Dim LightColor As ColorF
            Dim LightDirection As Point3D
            Dim LightPDF As Single
            Dim LightNormal, LightPoint As Point3D
            Dim SamplePDF As Single
            If objDirectLight.LightType = MonteCarlo.DirectLightType.Environment Then
                LightColor = CType(objInstance, BELSAZO.Instance.Environment).Sample_Li(sp.Direct, LightDirection, LightPDF)
                LightDirection = New Point3D(LightDirection.X, LightDirection.Z, -LightDirection.Y)
                LightDirection = r_RenderSession.Camera.Get_TransformNormal(LightDirection)
                ShapeSamples.Samples(0) = New BELSAZO.Shape.SampleType(LightDirection * 2000000000.0F, LightDirection, LightPDF)
            Else
                Dim OriginPoint As Point3D = objInstance.Get_OriginPoint(r_RenderSessionLight.P)
                objInstance.Shape.Sample(OriginPoint, sp.Direct, LightNormal, LightPoint, SamplePDF, objInstance, Nothing)
                Dim toOrigin As Point3D = OriginPoint - LightPoint
                Dim dirToOrigin As Point3D = toOrigin.NormalizeFun
                ' An area-light sample is kept only when its normal faces the shading point.
                If LightNormal.DOT(dirToOrigin) > 0 Then
                    LightPoint = objInstance.Get_TransformPoint(LightPoint)
                    LightNormal = objInstance.Get_TransformNormal(LightNormal)
                    ShapeSamples.Samples(0) = New BELSAZO.Shape.SampleType(LightPoint, LightNormal, SamplePDF)
                End If
            End If
            DirectVertex.objRenderSession = r_RenderSessionLight
            DirectVertex.Sample.PDF = 1
            DirectVertex.Sample.Sample = ShapeSamples.Samples(0).Sample
            If ShapeSamples.Samples(0).PDF > 0 Then
                Dim LightSamplePoint As Point3D = ShapeSamples.Samples(0).Sample
                Dim Distance As Single = 0
                Dim ShadowRay As Ray
                If objDirectLight.LightType = MonteCarlo.DirectLightType.Environment Then
                    ShadowRay = Ray.GetRayByNewDirection(r_RenderSession.P, ShapeSamples.Samples(0).N, Ray.RayType.Direct)
                    Distance = 2000000000.0F
                Else
                    ShadowRay = Ray.GetRayDirectLight(r_RenderSession, LightSamplePoint, Distance, Ray.RayType.Direct)
                End If
                ' Shadow test toward the sampled point, with the light's own instance passed in. A
                ' blocked ray returns zero and the vertex stays black.
                Dim Radiance As ColorF = RT_GetLightShadow(r_RenderSession, objInstance, ShadowRay, Distance, r_RenderSession.Depth + 1, True)
                If Radiance <> ColorF.Zero Then
                    DirectVertex.newRay = ShadowRay
                    If objDirectLight.LightType <> MonteCarlo.DirectLightType.Environment Then
                        Dim r_RenderSessionEmission As New RenderSession(LightSamplePoint, ShapeSamples.Samples(0).N, r_RenderSession.N, r_RenderSession.V, r_RenderSession.Depth + 1, r_RenderSession.Viewport, r_RenderSession.Camera, r_RenderSession.Scene, objInstance, CType(objLightMaterial, BaseMaterial), r_RenderSession.Ray, r_RenderSession.Sampler)
                        LightColor = objLightMaterial.LightMap.Get_Value(r_RenderSessionEmission)
                    End If
                    If LightColor <> ColorF.Zero Then
                        Radiance *= Math.Abs(ShapeSamples.Samples(0).N.DOT(ShadowRay.D))
                        Radiance *= Math.Abs(r_RenderSessionLight.N.DOT(ShadowRay.D))
                        Radiance /= ShapeSamples.Samples(0).PDF
                        Radiance *= LightColor
                        Radiance *= 0.31830987F
                    Else
                        Radiance = ColorF.Zero
                    End If
                End If
                DirectVertex.Color += Radiance
            End If
            Dim result As PathVertex = DirectVertex
            result.RType = Ray.RayType.Direct
            ' The BRDF factor is applied only when there is light, a shadow ray and an incoming
            ' camera ray.
            If result.Color <> ColorF.Zero AndAlso result.newRay IsNot Nothing AndAlso CameraVertex.oldRay IsNot Nothing Then
                Dim wi As Point3D = -result.newRay.D
                Dim cosTheta As Single = CameraVertex.objRenderSession.N.DOT(wi)
                Dim brdf As Single = BRDFD(CameraVertex.objRenderSession, CameraVertex.oldRay.D, wi, CType(CameraVertex.objRenderSession.Material, Surface).BRDFD).Average()
                result.Sample.PDF *= brdf / Math.Abs(cosTheta)
            End If
            Return result
        End Function

        <Browsable(False)> Public Property EnvMapDebug As Boolean
            Get
                ' Backed by a module-wide flag, so it changes every engine in the process.
                Return modNow3D.g_bTestEnvMap
            End Get
            Set(ByVal value As Boolean)
                modNow3D.g_bTestEnvMap = value
            End Set
        End Property


#Region "Coeff BRDFs"
        ''' <summary>
        ''' Picks one lobe for a vertex. Energy-preserving weights are normalised when D + S +
        ''' DiffusePro exceeds 1: 0.6, 0.5 and 0.4 become 0.4, 0.333 and 0.267. The ChooseBxDF value
        ''' then picks diffuse, specular, transmission or nothing. Beyond depth MaxDepth * 0.5,
        ''' survival is scaled by CInt(MaxDepth * 0.5) / Depth: at MaxDepth 10, depth 8 and
        ''' probability 0.4 it is 0.25, and RR above that kills the path.
        ''' </summary>
        Public Overloads Sub GetBRDFsCoefficients(ByVal objMatSurface As Surface, ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As ColorF, ByRef ColorMapValue As ColorF, ByRef nSpecularComponents As Integer)

            Dim SpecularPro, TransmissionPro, DiffusePro, ColorMapCoeff, SpecularColorMapCoeff As Single
            Dim TransmissionColor As ColorF
            objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, SpecularPro, TransmissionPro, DiffusePro, ColorMapCoeff, SpecularColorMapCoeff, TransmissionColor)

            Dim Somma2 As Single = D + S + DiffusePro


            If Somma2 > 1 Then
                Somma2 = 1 / Somma2
                D *= Somma2
                S *= Somma2
                DiffusePro *= Somma2
            End If
            Dim RaggioProb As Single = 0

            'Calcolo delle pro proporzionali alle loro Intensità
            Dim CheckDiffuse As Single = DiffusePro

            ' Counts lobes present before the choice; the connection code scales BRDFs by this
            ' count plus one.
            If S > 0 Then nSpecularComponents += 1

            If CheckDiffuse > 0 Then nSpecularComponents += 1


            Dim roulette As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)

            Dim RouletteRay As Single = roulette.ChooseBxDF

            If RouletteRay < D Then
                bD = True
                bS = False
                bT = False
                S = 0
                RaggioProb = D
                CoeffT = 0
                D = 1


            ElseIf RouletteRay < D + S Then
                bD = False
                bS = True
                bT = False
                D = 0
                RaggioProb = S
                CoeffT = 0
                S = 1

            ElseIf RouletteRay < D + S + CheckDiffuse Then
                bD = False
                bS = False
                bT = True
                D = 0
                S = 0
                RaggioProb = CheckDiffuse
                CheckDiffuse = 1
                CoeffT = CheckDiffuse

            Else
                bD = False
                bS = False
                bT = False
                D = 0
                S = 0
                CoeffT = 0
                RaggioProb = 0
            End If

            If RaggioProb > 0 AndAlso (r_RenderSession.Depth > Me.MaxDepth * DepthRRThreshold Or RaggioProb <= 0) Then

                Dim n As Single = CSng(CInt(Me.MaxDepth * DepthRRThreshold) / r_RenderSession.Depth)
                RaggioProb *= n

                If roulette.RR > RaggioProb Then
                    bD = False
                    bS = False
                    bT = False

                    D = 0
                    S = 0
                    CoeffT = 0
                    RaggioProb = 0

                End If

            End If

        End Sub
#End Region

#End Region

#Region "Sample generation"
        ''' <summary>
        ''' Samples a diffuse direction from the sampler's BSDF pair at this depth. It works in the
        ''' tangent frame T1, Ns * T1, Ns, then moves back to world space and negates the result.
        ''' The PDF field is replaced by the average BRDF over |cos|, the weight GeneratePath
        ''' multiplies into Alpha. Only entry 0 is filled.
        ''' </summary>
        Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BaseBRDFD, ByRef BrdfSamples As Surface.RTBrdfSamples)
            Dim Ns As Point3D = r_RenderSession.N
            Dim wi As Point3D = -r_RenderSession.V

            Dim i As Integer
            Dim Coeff_F As Single
            Dim IndexSamples As Point3D
            Dim CosNsBi As Single

            Dim wo As Point3D = r_RenderSession.Ray.D

            Dim T1 As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim T2 As Point3D = Ns * T1

            r_RenderSession.wo = Point3D.WorldToLocal(wi, T1, T2, Ns)

            Dim sp As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
            IndexSamples.Y = sp.BSDF.X
            IndexSamples.Z = sp.BSDF.Y
            '----------------------------
            '   Generazione dei raggi
            '----------------------------
            BrdfSamples.Samples(i) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(IndexSamples.Y, IndexSamples.Z))


            With BrdfSamples.Samples(i)
                If .PDF > 0 Then
                    .Sample = Point3D.LocalToWorld(.Sample, T1, T2, Ns)
                    .Sample = -.Sample


                    CosNsBi = Ns.DOT(.Sample)
                    Coeff_F = BRDFD(r_RenderSession, wo, -(.Sample), v_BRDFS).Average

                    .PDF = Coeff_F / Math.Abs(CosNsBi)

                Else
                    .PDF = 0
                End If
            End With


        End Sub

        ''' <summary>
        ''' Samples a specular or transmission direction only when V faces the normal; otherwise the
        ''' PDF is 0, and the caller treats that as a failed path. The PDF field becomes average
        ''' BRDF times |cos| over the sampled pdf. V and L are changed only for the evaluation and
        ''' then restored.
        ''' </summary>
        Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As iBRDFS, ByRef BrdfSamples As Surface.RTBrdfSamples)
            Dim Ns As Point3D = r_RenderSession.N
            Dim wi As Point3D = r_RenderSession.V

            Dim i As Integer
            Dim IndexSamples As Point3D
            Dim CosNsBi As Single

            If Ns.DOT(wi) > 0 Then


                Dim T1 As Point3D = v_BRDFS.GetXDir(r_RenderSession)
                Dim toNormalOri As Point3D = Ns * T1

                Dim fdotns As Single

                r_RenderSession.wo = Point3D.WorldToLocal(wi, T1, toNormalOri, Ns)


                Dim sp As MetroSampler6i.SampleType = CType(r_RenderSession.Sampler, MetroSampler6i).value(r_RenderSession.Depth)
                IndexSamples.Y = sp.BSDF.X
                IndexSamples.Z = sp.BSDF.Y


                'INTEGRAZIONE DEL BSDF NEI CAMPIONI
                BrdfSamples.Samples(i) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(IndexSamples.Y, IndexSamples.Z))


                With BrdfSamples.Samples(i)
                    If .PDF > 0 Then
                        .Sample = Point3D.LocalToWorld(.Sample, T1, toNormalOri, Ns)

                        CosNsBi = Ns.DOT(.Sample)

                        Dim wo As Point3D = r_RenderSession.V
                        r_RenderSession.V = wi

                        Dim wi2 As Point3D = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1

                        fdotns = v_BRDFS.BRDFS(r_RenderSession).Average()

                        r_RenderSession.V = wo
                        r_RenderSession.L = wi2

                        BrdfSamples.Samples(i).PDF = (fdotns * Math.Abs(CosNsBi)) / .PDF

                    Else

                        .PDF = 0
                    End If
                End With


            Else
                BrdfSamples.Samples(0).PDF = 0

            End If

        End Sub


#End Region

#Region "Filters"
        Public Enum Filters
            None = 0
            CatmullRom = 1
            MitchellNetravali = 2
            Lanczos = 3
        End Enum

        Protected m_Filter As Filters
        Public m_arFilter() As Single

        <Browsable(False)> _
        Public Property Filter As Filters
            Get
                Return m_Filter
            End Get
            Set(ByVal value As Filters)
                m_Filter = value
                Me.PrecalcFilter()
            End Set
        End Property

        ''' <summary>
        ''' Tabulates the filter at x = i / 10000 for i from 0 to 10000. DrawSamples passes the
        ''' table to Multichannel.AddValue.
        ''' </summary>
        Private Sub PrecalcFilter()
            For i As Integer = 0 To 10000
                Me.m_arFilter(i) = Me.ApplyFilters(CSng(i / 10000))
            Next
        End Sub
        ''' <summary>
        ''' Takes x in [0, 1] and doubles it to [0, 2]. Mitchell-Netravali gives about 0.889 at 0,
        ''' 0.056 at 1 and 0 at 2. Catmull-Rom gives 1 at 0 and 0 at 1 and 2. Lanczos returns 1 at
        ''' 0, and None is 1 everywhere.
        ''' </summary>
        Private Function ApplyFilters(ByVal X As Single) As Single
            Select Case Me.m_Filter
                Case Filters.None
                    Return 1
                Case Filters.MitchellNetravali
                    '2/3,1/3

                    X *= 2 'scalo da 0,2 a 0,4

                    If (X > 1) Then
                        Return CSng((-7.0F / 3.0F * X * X * X + 12 * X * X - 20 * X + 32.0F / 3.0F) *
                          (1 / 6))
                    Else
                        Return CSng((7 * X * X * X - 12 * X * X + 16.0F / 3.0F) *
                          (1 / 6))

                    End If
                Case Filters.Lanczos
                    X *= 2
                    If X = 0 Then Return 1
                    Dim part As Single = Math.Sin(X * 3) / (X * 3)
                    Return CSng(Math.Sin(X) / X) * part
                Case Filters.CatmullRom
                    X *= 2
                    ' The doubled input is never negative here, so only the last two Catmull-Rom
                    ' pieces are reached.
                    If (X < -2) Then Return 0
                    If (X < -1) Then Return CSng((0.5 * (4 + X * (8 + X * (5 + X)))))
                    If (X < 0) Then Return CSng((0.5 * (2 + X * X * (-5 - 3 * X))))
                    If (X < 1) Then Return CSng((0.5 * (2 + X * X * (-5 + 3 * X))))
                    If (X < 2) Then Return CSng((0.5 * (4 + X * (-8 + X * (5 - X)))))
                    Return 0

            End Select
            Return 0
        End Function
#End Region


        ''' <summary>
        ''' Registers the v1.1 and v1.0 schemas for this engine; both use the same inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim aSchema As XML.SchemaType = New XML.SchemaType("BELSAZO.Engine.Render.Metropolis", "Schemas/BELSAZO.Engine.Render.Metropolis.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")
            aSchema.InnerSchemas = New List(Of XML.SchemaType)
            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))

            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
            Schemas.Add(aSchema)

            aSchema = New XML.SchemaType("BELSAZO.Engine.Render.Metropolis", "Schemas/BELSAZO.Engine.Render.Metropolis.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            aSchema.InnerSchemas = New List(Of XML.SchemaType)
            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "bn"))
            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))

            aSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
            Schemas.Add(aSchema)
        End Sub

        ''' <summary>
        ''' Drops key and name, then writes depth of field and two-stage as lowercase booleans,
        ''' samples per pixel, the direct-light type by enum name and its sample count.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            Attributes.Remove("key")
            Attributes.Remove("name")

            Attributes.Add(New XML.Attribute("depthoffield", Me.m_DepthOfField.Enable.ToString.ToLower))

            Attributes.Add(New XML.Attribute("numsamples", Me.m_Quality.NumSamples.ToString))
            Attributes.Add(New XML.Attribute("twostage", Me.TwoStage.ToString.ToLower))
            Attributes.Add(New XML.Attribute("directlighttype", System.Enum.GetName(GetType(DirectType), Me.m_DirectLight.Type)))
            Attributes.Add(New XML.Attribute("directlightnumsamples", Me.m_DirectLight.Samples.ToString))

        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim att As String = ""
            If Attributes.Contains("depthoffield") = False Then
                att = Attributes.Read("depthoffield", False)
                If att IsNot Nothing Then Me.m_DepthOfField.Enable = Boolean.Parse(att)
            End If

            If Attributes.Contains("numsamples") = False Then
                att = Attributes.Read("numsamples", False)
                If att IsNot Nothing Then Me.m_Quality.NumSamples = Integer.Parse(att)
            End If

            If Attributes.Contains("twostage") = False Then
                att = Attributes.Read("twostage", False)
                If att IsNot Nothing Then Me.TwoStage = Boolean.Parse(att)
            End If

            If Attributes.Contains("directlighttype") = False Then
                att = Attributes.Read("directlighttype", False)
                If att IsNot Nothing Then Me.m_DirectLight.Type = CType([Enum].Parse(GetType(DirectType), att), DirectType)
            End If
            If Attributes.Contains("directlightnumsamples") = False Then
                att = Attributes.Read("directlightnumsamples", False)
                If att IsNot Nothing Then Me.m_DirectLight.Samples = Integer.Parse(att)
            End If

        End Sub

        <Browsable(False)> _
        Public ReadOnly Property SamplePerPixel As Integer Implements IMetropolis.SamplePerPixel
            Get
                ' Passes the completed-pass count from Status.
                Return Status.SamplePerPixel
            End Get
        End Property

        <Browsable(False)> Public ReadOnly Property SaveBackUp As Boolean Implements Engine.Render.IMetropolis.SaveBackUp
            Get
                Return Me.SaveHDRBackUp

            End Get
        End Property
        <Browsable(False)> Public ReadOnly Property NewMetropolis As Boolean Implements Engine.Render.IMetropolis.NewMetropolis
            Get
                ' Always reports False to IMetropolis callers.
                Return False
            End Get
        End Property
    End Class

#End Region

End Namespace
