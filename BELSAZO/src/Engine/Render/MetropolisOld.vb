' Renders an image by Metropolis-style light transport on top of the MonteCarlo engine, splatting
' weighted path samples into the viewport's Multichannel buffer. Precalc must run first. It
' gathers the emissive objects, can prerender a direct-light channel with a separately configured
' MonteCarlo, estimates average luminance into ToneFactor with a Halton-seeded pass of
' ScanRaytracing, and sets the sample budget counters. During rendering, getNextSamples hands out
' batches of placeholder samples, RenderSamples turns each placeholder into one GetMetroSamples
' step yielding up to two weighted splats, and DrawSamples accumulates those and refreshes the
' image once per completed pass over the pixels. Paths are built vertex by vertex in GeneratePath,
' with light samples attached to diffuse vertices, and GetRTColor folds them back into one color.
Imports BELSAZO.Properties
Imports System.ComponentModel
Imports BELSAZO.Engine.Render
Imports BELSAZO.BRDF
Imports BELSAZO.Shape

Imports System.Runtime.InteropServices
Imports System.Runtime
Imports System.Xml.Serialization
Imports BELSAZO.Engine.AA
Imports BELSAZO.Engine.AA.Sampling
Imports BELSAZO.Color
Imports BELSAZO.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports BELSAZO.Map.Mapping
Imports System.Drawing


Imports BELSAZO.Map
Imports System.ComponentModel.TypeConverter
Imports System.Drawing.Design

Namespace Engine.Render
    ''' <summary>
    ''' Hidden from property grids. The engine shares the budget fields m_NumSamples, m_SamplesDone,
    ''' m_SampleIndex and m_DrawingNumPixel across Precalc, getNextSamples, DrawSamples and the
    ''' progress properties, so those must stay in step with each other.
    ''' </summary>
    <Browsable(False)>
    Public Class MetropolisOld
        Inherits MonteCarlo
        Implements IMetropolis

#Region "RenderEngine"

        ''' <summary>
        ''' Holds the pass counter that DrawSamples compares against and advances. Initialize
        ''' replaces it with a new RTStatus and Precalc resets it before rendering starts.
        ''' </summary>
        Private _Status As Engine.AA.Sampling.RTStatus
        <Browsable(False)>
        Public Property Status As Engine.AA.Sampling.RTStatus
            Get
                Status = _Status
            End Get
            Set(ByVal value As Engine.AA.Sampling.RTStatus)
                _Status = value
            End Set
        End Property

        ''' <summary>
        ''' Backing field for the flag reported through IMetropolis.SaveBackUp; the constructor
        ''' turns it on.
        ''' </summary>
        Private _SaveHDRBackUp As Boolean
        <Browsable(False)>
        Public Property SaveHDRBackUp As Boolean
            Get
                Return _SaveHDRBackUp
            End Get
            Set(ByVal v As Boolean)
                _SaveHDRBackUp = v
            End Set
        End Property

        ''' <summary>
        ''' Raised only while Precalc runs its tone-estimation pass and lowered again right after
        ''' it.
        ''' </summary>
        Private m_BootStrap As Boolean
        Private _Mutual As Boolean
        ''' <summary>
        ''' Kept within 0 to 100 by the MaxDepth setter, which also derives m_MaxSamples from it.
        ''' </summary>
        Private m_MaxDepth As Integer
        Private m_MaxSamples As Integer
        ''' <summary>
        ''' Captured from the render parameters in Precalc and used there for screen size,
        ''' direct-light refresh and bitmap update.
        ''' </summary>
        Protected m_Viewport As Viewport

        ''' <summary>
        ''' Sets the defaults that Initialize does not touch, so Clear, which only re-runs
        ''' Initialize after the base, leaves these settings as the user left them.
        ''' </summary>
        Public Sub New()
            Me.SaveHDRBackUp = True
            Me.m_BootStrap = False
            Me.m_NumSampleRefresh = 20000
            Me.SampleUsePosition = False
            Me.PDFTryDiffuse = 100
            Me.PDFTryBRDF = 100
            Me.DirectLightChannel = False
            Me.DirectLightNumSamples = 32
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Rebuilds the per-render defaults. The filter table must be sized before Filter is
        ''' assigned, because the Filter setter immediately fills entries 0 to 10000 through
        ''' PrecalcFilter. Any failure is rethrown wrapped in the project's Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_Sampling = MonteCarlo.Sampling.Custom
                Me.Mutual = False
                Me.MaxDepth = 10
                ' The Medium preset means 100 samples per pixel, which later sets both the total
                ' budget and the refresh weight.
                Me.m_Quality = New HaltonPresetsType(HaltonPresets.Medium)
                ReDim m_arFilter(10000)
                Me.Filter = Filters.MitchellNetravali
                Me.Status = New Engine.AA.Sampling.RTStatus
                Me.ToneMapPercSamples = 0.1
                ' Chance that each Metropolis step in GetMetroSamples starts from a fresh sampler
                ' instead of mutating the current one.
                Me.LargeProb = 0.3
                ' Closes files opened through the Visual Basic FileOpen functions.
                FileSystem.Reset()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Clears the base engine first, then restores this engine's defaults, including a new
        ''' Status and a recomputed filter table.
        ''' </summary>
        Public Overrides Sub Clear()
            Try

                MyBase.Clear()
                Call Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Reports the shared error counter that Precalc zeroes at the start of each render.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property MSRayErrors As Integer
            Get
                Return g_MSRayErrors
            End Get
        End Property

        ''' <summary>
        ''' Passes straight through to the base engine; only hidden from the property grid here.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property AAEngine As Engine.AA.BaseAAEngine
            Get
                Return MyBase.AAEngine
            End Get
            Set(ByVal value As Engine.AA.BaseAAEngine)
                MyBase.AAEngine = value
            End Set
        End Property

        ''' <summary>
        ''' This and the following channel properties return the base engine's channel attributes
        ''' unchanged and are hidden from the grid, so the user cannot edit per-channel depths on
        ''' this engine.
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
        ''' Plain stored flag; Initialize sets it to False.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property Mutual As Boolean
            Get
                Return _Mutual
            End Get
            Set(ByVal value As Boolean)
                _Mutual = value
            End Set
        End Property

        ''' <summary>
        ''' Stored in the base field and hidden from the grid.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property NoCausticByDiffusion As Boolean
            Get
                Return m_NoCausticByDiffusion
            End Get
            Set(ByVal value As Boolean)
                m_NoCausticByDiffusion = value
            End Set
        End Property

        ''' <summary>
        ''' Stored in the base field and hidden from the grid.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property AdjustSampleByIntensity As Boolean
            Get
                Return m_AdjustSampleByIntensity
            End Get
            Set(ByVal value As Boolean)
                m_AdjustSampleByIntensity = value
            End Set
        End Property

        ''' <summary>
        ''' The setter clamps to 0 to 100 and derives m_MaxSamples as CInt(depth * 1.25) * 6; for 10
        ''' that is CInt(12.5) = 12 with banker's rounding, so 72. ScanRaytracing sizes its path
        ''' array from the same depth * 1.25 value.
        ''' </summary>
        Public Overridable Property MaxDepth As Integer
            Get
                Return Me.m_MaxDepth
            End Get
            Set(ByVal value As Integer)
                Me.m_MaxDepth = Clamp(value, 0, 100)
                Me.m_MaxSamples = CInt(Me.m_MaxDepth * 1.25) * 6
            End Set
        End Property

        Public Structure PathVertex
            Public objRenderSession As RenderSession
            Public Sample As BRDF.SampleType
            Public DirectVertices As List(Of PathVertex)
            Public Color As ColorF
            Public RType As Ray.RayType  'RType = Diffuse, Reflect, Refraction, Direct, Environment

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
            ''' Computes and caches VertexColor only while it is still zero, so a result that is
            ''' itself zero is recomputed on each call. The cache persists only when called on an
            ''' array element, as GetRTColor does. Example: a diffuse color of 0.8 with Sample.PDF
            ''' 0.5 gives 0.4. Refraction and Environment vertices fall through and return whatever
            ''' VertexColor already holds.
            ''' </summary>
            Public Function getVertexColor() As ColorF
                'returns a color multiplied by the current vertex pdf
                If Not VertexColor <> ColorF.Zero Then
                    Select Case RType
                        Case Ray.RayType.Diffuse
                            Dim pColor As ColorF = Me.objRenderSession.Instance.Material.ColorMap.Get_Value(Me.objRenderSession)
                            VertexColor = pColor * Sample.PDF
                            Return VertexColor
                        Case Ray.RayType.Reflect
                            Dim sColor As ColorF = CType(Me.objRenderSession.Instance.Material, Material.Surface).SpecularColorMap.Get_Value(Me.objRenderSession)
                            VertexColor = sColor * Sample.PDF
                            Return VertexColor
                        Case Ray.RayType.Direct
                            VertexColor = Me.Color * Sample.PDF
                            Return VertexColor
                    End Select
                End If
                Return VertexColor
            End Function

        End Structure

        ''' <summary>
        ''' Cached description of one emissive object. GetDirectLights builds the array in Precalc,
        ''' and RT_GetDirectLightSample indexes it by light number.
        ''' </summary>
        Private Structure DirectLight
            Public objInstance As Instance.BaseInstance
            Public objMaterial As Material.Surface
            Public objShape As Shape.BaseShape

            Public Sub New(ByVal v_objInstance As Instance.BaseInstance, ByVal v_objMaterial As Material.Surface, ByVal v_objShape As Shape.BaseShape)
                Me.objInstance = v_objInstance
                Me.objMaterial = v_objMaterial
                Me.objShape = v_objShape
            End Sub
        End Structure

        ''' <summary>
        ''' Custom is -1, so the named presets take the values 0 to 3.
        ''' </summary>
        Public Enum HaltonPresets
            Custom = -1
            Low
            Medium
            High
            SuperHigh
        End Enum
        ''' <summary>
        ''' Pairs a preset name with a samples-per-pixel count and keeps them consistent. Setting
        ''' Presets sets the count, and setting NumSamples re-derives the preset, with any count
        ''' outside the four fixed values becoming Custom.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements Properties.Presets.iPresets


            Private m_Presets As HaltonPresets
            Private m_NumSamples As Integer
            Public MaxVariance As Single

            ''' <summary>
            ''' Goes through the Presets setter. Custom leaves the count at the structure's default
            ''' of zero.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets)
                Me.Presets = v_Presets

            End Sub

            ''' <summary>
            ''' Keeps the given count and then recomputes the preset from it, so the preset argument
            ''' is overwritten. For example, Low with 100 ends up as Medium.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                Me.m_Presets = v_Presets
                Me.m_NumSamples = v_NumSamples
                Me.m_Presets = Me.GetHaltonPresets
            End Sub

            <Browsable(False)>
            <PresetsEnum()>
            Public Property Presets() As HaltonPresets
                Get
                    Return Me.m_Presets
                End Get
                Set(ByVal value As HaltonPresets)
                    ' Low, Medium, High and SuperHigh map to 10, 100, 1000 and 10000 samples.
                    ' Custom keeps whatever count is already stored.
                    Me.m_Presets = value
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


            Public Property NumSamples As Integer
                Get
                    Return Me.m_NumSamples
                End Get
                Set(ByVal value As Integer)
                    ' Clamps to 1 to 10000 before re-deriving the preset. For example, 0 becomes
                    ' 1, which is Custom, and 1000 becomes High.
                    Me.m_NumSamples = Clamp(value, 1, 10000)
                    Me.m_Presets = Me.GetHaltonPresets
                End Set
            End Property

            ''' <summary>
            ''' Applies the chosen enum to this instance and returns a new value carrying it.
            ''' Picking Custom therefore keeps the current count.
            ''' </summary>
            Public Function GetPresetsByEnum(v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
                Me.Presets = CType(v_Valore, HaltonPresets)
                Return New HaltonPresetsType(Me.m_Presets, Me.m_NumSamples)
            End Function

            ''' <summary>
            ''' Exact-match lookup; only the four preset counts map back to a named preset.
            ''' </summary>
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
            ''' Always prefixes "Custom", whatever the preset, followed by the current count.
            ''' </summary>
            Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
                Return "Custom " & Me.m_NumSamples.ToString
            End Function

        End Structure

        ''' <summary>
        ''' Prepares a render. The base Precalc runs first. The direct-light prerender runs if
        ''' enabled. The bootstrap pass then sets ToneFactor, and the counters that DrawSamples and
        ''' getNextSamples depend on are set last. A failed prerender jumps straight to TheExit,
        ''' leaving those counters as they were.
        ''' </summary>
        Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
            MyBase.Precalc(v_RTParameters)
            g_MSPathWrong = 0UL
            g_MSRayErrors = 0


            Dim b As Boolean = False


            Me.m_Viewport = v_RTParameters.ViewPort

            Dim r_ClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea
            Dim numPixels As ULong

            ' Right and Down are lowered by one so the inclusive For loops of the direct-light
            ' refresh stop at the last pixel of the clip area.
            With r_ClipArea
                .Right -= 1
                .Down -= 1

                ' Pixel count of the whole screen. It sizes the tone-estimation pass, not the clip
                ' area.
                numPixels = CULng(Me.m_Viewport.ScreenSize.X) * CULng(Me.m_Viewport.ScreenSize.Y)

                Dim NumSamplesl As Long = CLng(Me.m_Quality.NumSamples)
                ' The emitters are gathered before either pass because every diffuse vertex built
                ' by GeneratePath samples each of them.
                Me.m_DirectLights = Me.GetDirectLights(v_RTParameters)
                'preRender First Direct Light Channel
                If Me.DirectLightChannel Then
                    Dim pRaytraceDirectLight As New MonteCarlo
                    pRaytraceDirectLight.Diffusion.MaxDepth = 0
                    pRaytraceDirectLight.Reflection.MaxDepth = QuickMax(Me.m_MaxDepth * 0.5, 5)
                    CType(pRaytraceDirectLight.Reflection, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(pRaytraceDirectLight.Reflection, ChannelAttributes_MC).MaxSamples = 3
                    pRaytraceDirectLight.ReflectionInternal.MaxDepth = QuickMax(Me.m_MaxDepth * 0.5, 5)
                    CType(pRaytraceDirectLight.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(pRaytraceDirectLight.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3
                    pRaytraceDirectLight.Refraction.MaxDepth = QuickMax(Me.m_MaxDepth * 0.5, 5)
                    CType(pRaytraceDirectLight.Refraction, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(pRaytraceDirectLight.Refraction, ChannelAttributes_MC).MaxSamples = 3
                    pRaytraceDirectLight.TransmissionShadow = False
                    pRaytraceDirectLight.Shadows.MaxDepth = QuickMax(Me.m_MaxDepth * 0.5, 5)
                    CType(pRaytraceDirectLight.Shadows, ChannelAttributes_MC).BounceQuality = 0.3
                    CType(pRaytraceDirectLight.Shadows, ChannelAttributes_MC).MaxSamples = 9
                    ' The prerender's antialiasing is a Halton sampler with DirectLightNumSamples
                    ' per pixel, 32 by default.
                    Dim AAEngine As New Engine.AA.Sampling
                    AAEngine.Quality = New Engine.AA.Sampling.HaltonPresetsType(Engine.AA.Sampling.HaltonPresets.Custom, Me.DirectLightNumSamples)
                    AAEngine.Type = SamplingType.Halton

                    pRaytraceDirectLight.AAEngine = AAEngine
                    Dim newRT_Parameters As Scene.RT_Parameters = New Scene.RT_Parameters(v_RTParameters, pRaytraceDirectLight)
                    ' RunRendering can report failure through b. An exception is logged and
                    ' treated the same way, and rendering is switched off so the caller stops.
                    Try
                        v_RTParameters.Scene.RunRendering(newRT_Parameters, b)
                    Catch ex As System.Exception
                        Exception.Exception.ErrorLog(ex)
                        b = True
                        v_RTParameters.Rendering = False
                    End Try

                    If b Then GoTo TheExit
                    ' The five HDR channels of the prerender are captured before ResetBuffer
                    ' resets the viewport buffer, then installed with SetDirectLightChannels.
                    Dim OpacityChannel As New HDR(v_RTParameters.Channels.OpacityChannelHDR)
                    Dim DiffuseChannel As New HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                    Dim SpecularChannel As New HDR(v_RTParameters.Channels.SpecularChannelHDR)
                    Dim EmissionChannel As New HDR(v_RTParameters.Channels.EmissionChannelHDR)
                    Dim TransmissionChannel As New HDR(v_RTParameters.Channels.TransmissionChannelHDR)
                    v_RTParameters.Channels.ResetBuffer(New Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)
                    v_RTParameters.Channels.SetDirectLightChannels(OpacityChannel, DiffuseChannel, SpecularChannel, EmissionChannel, TransmissionChannel)
                    Dim vDirectLightY As Integer
                    ' Refreshes every pixel of the clip area with factor 1 and weight 1 so the
                    ' prerendered result is shown. DoEvents then lets the window process pending
                    ' messages before the long pass begins.
                    For vDirectLightY = r_ClipArea.Top To r_ClipArea.Down
                        Dim vDirectLightX As Integer
                        For vDirectLightX = r_ClipArea.Left To r_ClipArea.Right
                            m_Viewport.Multichannel.RefreshValue(vDirectLightX, vDirectLightY, 1.0F, 1, False)
                        Next vDirectLightX
                    Next vDirectLightY

                    Me.m_Viewport.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)
                    Me.m_Viewport.Get_ImageBuffer()

                    Windows.Forms.Application.DoEvents()
                End If

                ' Uses the samples-per-pixel count as the large-step rate and builds a shuffled
                ' list of all screen pixels.
                Me.ResetMetropolis(Me.m_Quality.NumSamples, Me.m_Viewport.ScreenSize.X, Me.m_Viewport.ScreenSize.Y)
                Me.m_BootStrap = True
                ' LargeProb is saved so it can be put back after the pass. ToneFactor is held at 1
                ' so the pass measures raw luminance.
                Dim PreLargeProb As Single = Me.LargeProb
                Me.ToneFactor = 1
                ' Number of bootstrap paths as a fraction of all pixels. For example, 0.1 of 640 x
                ' 480 = 307200 pixels gives 30720 paths.
                Dim PreScan As Integer = CInt(ToneMapPercSamples * numPixels)

                Dim ToneM As Single = 0
                Dim Samples(2) As Engine.AA.Sample
                Dim NumSamples As Integer = 0
                'Accumulate pixel tone next to current pixel tone

                Dim bfSampler As New MetroSampler3
                Dim bfRadianceL As RTColor = RTColor.Zero

                Dim MaxSamples As Integer = PreScan
                Dim i As Integer
                ' Each bootstrap path uses a fresh sampler whose first two slots hold the base-2
                ' and base-3 Halton values for i. Those fractions are read back and scaled by
                ' ScreenSize, so the paths spread evenly over the screen without any mutation.
                For i = 1 To MaxSamples
                    Me.ResetPixel()
                    bfSampler = New MetroSampler3
                    bfRadianceL = RTColor.Zero
                    ReDim Samples(2)
                    Dim NLuminanceL As Single = 0
                    Dim s As New MetroSampler3
                    Dim xrand As Single = Halton(i, 2, 0)
                    Dim yrand As Single = Halton(i, 3, 0)
                    s.setValues(0, Ray.RayType.Screen, xrand)
                    s.setValues(1, Ray.RayType.Screen, yrand)
                    Dim x As Single
                    Dim y As Single
                    x = s.value(0, Ray.RayType.Screen)
                    y = s.value(1, Ray.RayType.Screen)
                    Dim FirstMRSposition As PointF2D = New PointF2D(x, y)

                    FirstMRSposition *= v_RTParameters.ViewPort.ScreenSize
                    Dim PixelSample As RTColor = Me.ScanRaytracing(v_RTParameters, FirstMRSposition.pX, FirstMRSposition.pY, s)

                    ' Null results, which GeneratePath reports as a length of -1, are left out of
                    ' both the sum and the count.
                    If (Not PixelSample.isNull()) Then
                        ToneM += PixelSample.ToColorF.Luminance
                        NumSamples += 1
                    End If
                Next i
                ' Mean luminance divided by the samples per pixel, times 2. For example, a mean of
                ' 0.5 at 100 samples per pixel gives 0.01. DrawSamples multiplies this into every
                ' refresh. If no sample counted, ToneFactor stays 1.
                If NumSamples > 0 Then Me.ToneFactor = (ToneM / NumSamples) / Me.m_Quality.NumSamples * 2
                Me.m_BootStrap = False
                Me.LargeProb = PreLargeProb
                ' The Metropolis state is rebuilt and all counters are zeroed so the real render
                ' starts clean. The total budget is samples per pixel times pixels, for example
                ' 100 x 307200 = 30,720,000 steps, kept as ULong to avoid Integer overflow.
                Me.ResetMetropolis(Me.m_Quality.NumSamples, Me.m_Viewport.ScreenSize.X, Me.m_Viewport.ScreenSize.Y)
                Me.ResetPixel()
                Me.Status.Reset()
                Me.m_SampleIndex = 0
                Me.m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
                Me.m_NumSamples = CULng(Me.m_Quality.NumSamples) * CULng(Me.m_DrawingNumPixel)
                Me.m_SamplesDone = 0
' Reached directly when the direct-light prerender fails, skipping all of the setup above.
TheExit:
            End With
        End Sub

        ''' <summary>
        ''' Batch size for getNextSamples, 20000 by default.
        ''' </summary>
        Private m_NumSampleRefresh As Integer
        ''' <summary>
        ''' Count of placeholder samples already handed out; it never passes m_NumSamples because
        ''' each batch is capped at the remaining budget.
        ''' </summary>
        Private m_SampleIndex As ULong

        Public Property NumSampleRefresh As Integer
            Get
                Return Me.m_NumSampleRefresh
            End Get
            Set(ByVal value As Integer)
                Me.m_NumSampleRefresh = value
            End Set
        End Property

        'useless now for Metropolis: outdated, but used as is to work with every PDF
        Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As Engine.AA.Sample()
            ' The samples returned are all placeholders at the origin. RenderSamples only uses
            ' their count and DrawSamples only counts the input array, so each placeholder stands
            ' for one Metropolis step. Each batch holds NumSampleRefresh entries, or whatever is
            ' left of the budget. With 5000 steps left the batch is 5000, and once the budget is
            ' used up the array is empty.
            Dim r_Samples() As Engine.AA.Sample = {}
            Dim r_ClipArea As ClipArea
            With v_RTParameters.ViewPort
                r_ClipArea = .ClipArea
            End With

            With r_ClipArea
                .Right -= 1
                .Down -= 1
                Dim iMax As Integer
                iMax = Me.m_NumSampleRefresh
                If Me.m_SampleIndex + iMax >= m_NumSamples Then
                    iMax = CInt(Me.m_NumSamples - Me.m_SampleIndex)
                    If iMax < 0 Then iMax = 0
                End If
                ReDim r_Samples(iMax - 1)
                Dim i As Integer
                For i = 1 To iMax
                    r_Samples(i - 1) = New Engine.AA.Sample(New PointF2D(0, 0))
                Next
                Me.m_SampleIndex += CULng(iMax)
            End With

            Return r_Samples

        End Function
        ''' <summary>
        ''' Adds every output splat to the Multichannel. With no filter, a splat goes to the pixel
        ''' containing its position with fixed arguments. Otherwise it goes through the precomputed
        ''' filter table with both sample weights. Progress counts the input placeholders, so one
        ''' step counts once even when it produced two splats.
        ''' </summary>
        Public Overrides Sub DrawSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As Engine.AA.Sample, ByRef arSamplesOut() As Engine.AA.Sample)
            Dim pMultichannel As Drawing.Multichannel
            pMultichannel = v_RTParameters.ViewPort.Multichannel
            For Each v_Sample As Engine.AA.Sample In arSamplesOut
                If Me.Filter = Filters.None Then
                    pMultichannel.AddValue(CInt(Math.Floor(v_Sample.Position.X)), CInt(Math.Floor(v_Sample.Position.Y)), v_Sample.OriginalColor, 0.5F, 1)
                Else
                    pMultichannel.AddValue(v_Sample.Position.X, v_Sample.Position.Y, v_Sample.OriginalColor, Me.m_arFilter, v_Sample.Weight, v_Sample.Weight2)
                End If
            Next
            Me.m_SamplesDone += CULng(arSamplesIn.Count)

            ' Refreshes once the number of completed passes, steps divided by pixels and rounded
            ' down, reaches the next value, or when the budget is finished. For example, with
            ' 307200 pixels, step 307200 gives 1 >= 0 + 1 and the counter becomes 1.
            If Math.Floor(Me.m_SamplesDone / Me.m_DrawingNumPixel) >= Me.Status.SamplePerPixel + 1 Or Me.m_SamplesDone >= Me.m_NumSamples Then

                Dim weightFactor As Integer = Me.m_Quality.NumSamples
                ' Scales the display by the share of the budget still to come, so partial images
                ' match the final brightness. After one pass out of 100 the factor is ToneFactor x
                ' 100, and at the end it is ToneFactor x 1.
                Dim mFactor As Single = CSng(Me.ToneFactor * (CDbl(Me.m_NumSamples) / CDbl(Me.m_SamplesDone)))
                pMultichannel.RefreshAllValues(mFactor, weightFactor, True)
                Me.Status.IncSamplePerPixel()
            End If

        End Sub

        ''' <summary>
        ''' Steps done, reported against SampleNumber as render progress.
        ''' </summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property SampleIndex As UInt64
            Get
                Return Me.m_SamplesDone
            End Get
        End Property

        <Browsable(False)>
        Public Overrides ReadOnly Property SampleNumber As UInt64
            Get
                Return Me.m_NumSamples
            End Get
        End Property

        ''' <summary>
        ''' Pixel count set in Precalc; DrawSamples divides by it to count completed passes.
        ''' </summary>
        Private m_DrawingNumPixel As Integer
        ''' <summary>
        ''' Total step budget, samples per pixel times pixels, set in Precalc.
        ''' </summary>
        Private m_NumSamples As ULong
        ''' <summary>
        ''' Steps drawn so far; reset in Precalc and advanced in DrawSamples.
        ''' </summary>
        Private m_SamplesDone As ULong
        ''' <summary>
        ''' Runs one Metropolis chain over the batch. Its state (sampler, position, radiance and
        ''' luminance) lives in locals, so every call starts a new chain at zero luminance, and the
        ''' first step's old-state splat is Zero. Results starts with Count x 2 + 1 slots because
        ''' each step can give two splats. Only splats with positive weight are kept, with AA set to
        ''' 1, and the array is trimmed at the end to an empty one if none survive. Once Rendering
        ''' is switched off the remaining placeholders are skipped.
        ''' </summary>
        Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As Engine.AA.Sample, ByRef Results() As Engine.AA.Sample)
            ReDim Results(Samples.Count * 2)
            Dim UseSample() As Engine.AA.Sample = {}
            Dim currentSample As Integer = -1
            Dim S As New MetroSampler3
            Dim SamplePosition As New PointF2D
            Dim SampleRadiance As RTColor = RTColor.Zero
            Dim SampleLumeRadiance As Single = 0
            Dim SampleRadianceW As Single = 0

            For k As Integer = 1 To Samples.Count
                If v_RTParameters.Rendering Then

                    ReDim UseSample(2)
                    Me.GetMetroSamples(v_RTParameters, UseSample, 0, S, SamplePosition, SampleRadiance, SampleLumeRadiance, SampleRadianceW)
                    ' Slot 0 of the step's output is never filled; slot 1 is the old state and
                    ' slot 2 the proposal.
                    For i As Integer = 1 To 2
                        If UseSample(i).Weight > 0 Then
                            UseSample(i).OriginalColor.AA = 1.0F
                            currentSample += 1
                            Results(currentSample) = UseSample(i)
                        End If
                    Next i
                End If
            Next

            ReDim Preserve Results(currentSample)
        End Sub

        ''' <summary>
        ''' When set, GetMetroSamples places the old-state splat from the screen values in its
        ''' sampler instead of from the stored position.
        ''' </summary>
        Private _SampleUsePosition As Boolean
        Public Property SampleUsePosition As Boolean
            Get
                Return _SampleUsePosition
            End Get
            Set(ByVal v As Boolean)
                _SampleUsePosition = v
            End Set
        End Property
        ''' <summary>
        ''' Number of extra random retries in Get_BrdfDSamples when the first draw gives a zero PDF.
        ''' The loop runs from 0 to this value inclusive, so the default of 100 allows 101 tries.
        ''' </summary>
        Private _PDFTryDiffuse As Integer
        Public Property PDFTryDiffuse As Integer
            Get
                Return _PDFTryDiffuse
            End Get
            Set(ByVal v As Integer)
                _PDFTryDiffuse = v
            End Set
        End Property
        ''' <summary>
        ''' Same retry bound for Get_BrdfSamples, used for both specular and transmission sampling.
        ''' </summary>
        Private _PDFTryBRDF As Integer
        Public Property PDFTryBRDF As Integer
            Get
                Return Me._PDFTryBRDF
            End Get
            Set(ByVal v As Integer)
                Me._PDFTryBRDF = v
            End Set
        End Property
        ''' <summary>
        ''' Turns on the direct-light prerender in Precalc. It also makes ScanRaytracing keep only
        ''' paths with a diffuse vertex, with the first such vertex's light samples removed.
        ''' </summary>
        Private _DirectLightChannel As Boolean
        Public Property DirectLightChannel As Boolean
            Get
                Return Me._DirectLightChannel
            End Get
            Set(ByVal v As Boolean)
                Me._DirectLightChannel = v
            End Set
        End Property

        ''' <summary>
        ''' Samples per pixel of the Halton antialiasing engine used by the direct-light prerender.
        ''' </summary>
        Private _DirectLightNumSamples As Integer
        Public Property DirectLightNumSamples As Integer
            Get
                Return Me._DirectLightNumSamples
            End Get
            Set(ByVal v As Integer)
                Me._DirectLightNumSamples = v
            End Set
        End Property
        ''' <summary>
        ''' Emitters found by GetDirectLights; every diffuse vertex gets one light sample per entry.
        ''' </summary>
        Private m_DirectLights As DirectLight()

#End Region


#Region "scanrt"
        ''' <summary>
        ''' Traces one eye path through screen position X, Y using the given sampler, which must be
        ''' a MetroSampler3. The path array has CInt(MaxDepth * 1.25) + 1 slots, for example 13 at
        ''' depth 10. The type of the first vertex decides which argument position of the RTColor
        ''' receives the path color. A length of -1 returns Null, -2 returns Zero and any other case
        ''' returns Nothing.
        ''' </summary>
        Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As Color.RTColor
            Dim Direction As Point3D
            Dim Origin As Point3D
            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, Direction, Origin)
            Direction.Normalize()
            Dim resultColor As RTColor
            Dim RTRay As New Ray(Origin, Direction, Ray.RayType.Screen)
            Dim Path(CInt(Me.MaxDepth * 1.25)) As PathVertex
            Dim pathWeight As Single = 1
            Dim length As Integer = Me.GeneratePath(v_RTParameters, RTRay, Path, CType(Sampler, MetroSampler3), False, False, False, 0, True)
            Dim PathColor As ColorF = ColorF.Zero

            If (length >= 0) Then

                ' Clears the light samples of the first diffuse vertex only, so GetRTColor adds no
                ' light there. A path without any diffuse vertex is turned into a Zero result.
                If Me.DirectLightChannel = True Then
                    Dim containsDiffuse As Boolean = False
                    For k As Integer = 0 To length
                        If Path(k).RType = Ray.RayType.Diffuse Then
                            Path(k).DirectVertices.Clear()
                            containsDiffuse = True
                            Exit For
                        End If
                    Next
                    If containsDiffuse = False Then length = -2
                    If length < 0 Then Return RTColor.Zero
                End If


                GetRTColor(length, Path, PathColor)

                Select Case Path(0).RType
                    Case Ray.RayType.Diffuse
                        resultColor = New RTColor(PathColor, ColorF.Zero, ColorF.Zero, ColorF.Zero, Path(0).Opacity, pathWeight, 0, Ray.RayType.Diffuse)
                        Return resultColor
                    Case Ray.RayType.Reflect
                        resultColor = New RTColor(ColorF.Zero, PathColor, ColorF.Zero, ColorF.Zero, Path(0).Opacity, pathWeight, 0, Ray.RayType.Reflect)
                        Return resultColor
                    Case Ray.RayType.Refraction
                        ' A zero refraction result is lifted to NearZero so it is still
                        ' distinguished from an empty path.
                        If PathColor = ColorF.Zero Then PathColor = ColorF.NearZero
                        resultColor = New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, PathColor, Path(0).Opacity, pathWeight, 0, Ray.RayType.Refraction)
                        Return resultColor
                    Case Ray.RayType.Environment
                        resultColor = New RTColor(ColorF.Zero, ColorF.Zero, PathColor, ColorF.Zero, Path(0).Opacity, pathWeight, 0, Ray.RayType.Environment)
                        Return resultColor
                End Select


            End If
            Select Case length
                Case -1
                    resultColor = RTColor.Null
                Case -2
                    resultColor = RTColor.Zero
                Case Else
                    resultColor = Nothing

            End Select

            Return resultColor


        End Function

        ''' <summary>
        ''' Folds the path from its last vertex back to the eye. Environment and Direct vertices add
        ''' radiance, with NearZero standing in for zero. A diffuse vertex adds its light samples,
        ''' each color times PDF, and then multiplies by its vertex color; a reflect vertex only
        ''' multiplies. Example: a diffuse vertex with color 0.8 and PDF 0.5 before an Environment
        ''' of 1.0, plus one light sample of 0.2 with PDF 1, gives (1.0 + 0.2) x 0.4 = 0.48.
        ''' </summary>
        Private Sub GetRTColor(ByRef iLength As Integer, ByRef path() As PathVertex, ByRef myColor As ColorF)
            Dim i As Integer
            Dim j As Integer

            myColor = ColorF.Zero

            If iLength >= 0 Then
                Dim dPath() As PathVertex = {}
                For i = iLength To 0 Step -1
                    Select Case path(i).RType
                        Case Ray.RayType.Diffuse
                            For Each VTX As PathVertex In path(i).DirectVertices
                                myColor = myColor + VTX.Color * VTX.Sample.PDF
                            Next
                            myColor *= path(i).getVertexColor
                        Case Ray.RayType.Reflect
                            myColor *= path(i).getVertexColor
                        ' Refraction scales by one minus the stored opacity, but only when the ray
                        ' is inside and the vertex is not the eye hit; in every other case the
                        ' color passes unchanged.
                        Case Ray.RayType.Refraction
                            If path(i).objRenderSession IsNot Nothing Then
                                If path(i).objRenderSession.Ray IsNot Nothing Then
                                    If path(i).objRenderSession.Ray.Inside = True Then
                                        If i > 0 Then
                                            myColor *= ColorF.One - path(i).Color
                                        Else
                                            myColor = myColor
                                        End If

                                    Else

                                        myColor = myColor
                                    End If
                                End If
                            End If
                        Case Ray.RayType.Direct
                            myColor += path(i).getVertexColor
                            If path(i).Environment = ColorF.Zero Then
                                myColor += ColorF.NearZero
                            Else
                                myColor += path(i).Environment
                            End If

                        Case Ray.RayType.Environment
                            If path(i).Color = ColorF.Zero Then
                                myColor += ColorF.NearZero
                            Else
                                myColor += path(i).Color
                            End If

                    End Select

                Next i
            End If

        End Sub

#Region "RAY_DIRECTLIGHT"
        ''' <summary>
        ''' Builds the eye path in place and returns the index of its last vertex. Each bounce finds
        ''' the intersection, builds a RenderSession, picks at most one lobe through
        ''' GetBRDFsCoefficients and samples a new direction. The path ends on emission, background,
        ''' a non-surface hit, no lobe or a zero PDF, and the last two cut back to the last diffuse
        ''' vertex through PathWrong. The ByRef array is resized to length + 1, so a traversal error
        ''' at the first vertex leaves it empty.
        ''' </summary>
        Private Function GeneratePath(ByVal v_RTParameters As Scene.RT_Parameters, ByVal RTRay As Ray, ByRef path() As PathVertex, ByRef Sampler As MetroSampler3, Optional ByVal bForceDiffuse As Boolean = False, Optional ByVal bForceSpecular As Boolean = False, Optional ByVal bForceTransmission As Boolean = False, Optional ByVal v_IDOffset As Integer = 0, Optional ByVal v_bFromScanRT As Boolean = False) As Integer
            Dim coeffD As Single, coeffS As Single
            Dim bDiffuse As Boolean, bSpecular As Boolean, bTransmission As Boolean
            Dim coeffT As Single
            Dim prevStart As Integer = Sampler.i
            Dim Ray As Ray = RTRay 'in metropolis the rtray.sampler position is updated with metrosampler position
            Dim prevRay As Ray = Ray.Zero
            Dim ior As Single
            path(0).I = Sampler.i 'in mutation path(0).sampler must remain in first pixel
            path(0).Opacity = ColorF.One 'in metropolis is updated (eye intersection is always opaque)

            Dim newRenderSession As New RenderSession
            Dim RTColor As ColorF = ColorF.Null
            Dim length As Integer = -1
            ' Runs at most path.Length times. Running through every slot leaves length one past
            ' the end, which is clamped after the loop.
            For length = 0 To path.Length - 1
                Dim intersect As New IntersectionPoint

                prevStart = Sampler.i

                Try
                    intersect = v_RTParameters.Scene.CheckIntersection(Ray)
                Catch ex As System.Exception
                    Exception.Exception.ErrorLog(New System.Exception("TRAVERSAL ERROR", ex))
                    ' Steps back so only the vertices before the failed traversal remain; a
                    ' failure at the first vertex yields -1, which ScanRaytracing turns into a
                    ' Null result.
                    length -= 1
                    Exit For
                End Try

                Dim objMaterial As Material.BaseMaterial = Nothing
                If intersect.Instance IsNot Nothing Then objMaterial = intersect.Instance.Material
                newRenderSession = New RenderSession
                newRenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, intersect.Instance, objMaterial, Ray, Sampler)

                newRenderSession.Intersections = intersect.IntersectionCount
                newRenderSession.Depth = length + 1 + v_IDOffset
                newRenderSession.V = Ray.D
                newRenderSession.V.Normalize()
                newRenderSession.SubIndex = intersect.SubIndex
                Ray.AddRay(Ray.Type)

                ' Each vertex's outgoing segment length is only known once the next intersection
                ' is found, so it is written one step late.
                If length > 0 Then path(length - 1).Distance = intersect.Distance

                If newRenderSession.Instance IsNot Nothing Then
                    'a new intersection occurs
                    ior = 1

                    newRenderSession.N = intersect.N

                    newRenderSession.N.Normalize()
                    newRenderSession.NOld = newRenderSession.N

                    newRenderSession.P = intersect.P
                    Ray.Length = intersect.Distance


                    Dim objSurface As Material.Surface = Nothing
                    objSurface = TryCast(objMaterial, Material.Surface)


                    If objSurface IsNot Nothing Then

                        ' Bump perturbation applies only when the map has a linked input. NOld
                        ' keeps the unbumped normal for the specular check further down.
                        If objSurface.BumpMap.Intensity > 0 Then
                            Dim b_map As Map.Bump = objSurface.BumpMap
                            If b_map.InConnectionLinked IsNot Nothing Then
                                Dim v_N As Point3D = b_map.Get_Value(newRenderSession)
                                newRenderSession.N += v_N
                                newRenderSession.N.Normalize()
                            End If
                            b_map = Nothing
                        End If

                        Dim bZero As Boolean
                        Dim bOpacityMap As Boolean = False

                        'I Check if the Ray Is Inside by opacity
                        If objMaterial.OpacityMap.Intensity < 1 Then
                            ' For partly transparent surfaces the ray is inside when it does not
                            ' face away from the normal and Pair of the intersection count is
                            ' False. The normal is flipped for that case and flipped back after
                            ' diffuse sampling, so transmission and specular see the original
                            ' orientation.
                            If newRenderSession.N.DOT(newRenderSession.Ray.D) > 0 Then
                                bOpacityMap = False
                            Else
                                bOpacityMap = Not Pair(newRenderSession.Intersections)
                            End If

                            newRenderSession.Ray.Inside = bOpacityMap
                            If bOpacityMap = True Then newRenderSession.N.Invert()

                        End If

                        Dim newOpacity As ColorF = ColorF.Null
                        Dim newCd As ColorF = ColorF.Null
                        Dim newCs As ColorF = ColorF.Null

                        Me.GetBRDFsCoefficients(objSurface, newRenderSession, coeffD, coeffS, newOpacity, coeffT, bDiffuse, bSpecular, bTransmission, newCs, newCd)
                        Dim bEmission As Boolean = False
                        ' An emitter counts as emission only when neither the incoming ray nor the
                        ' previous vertex is diffuse. Emitters reached from a diffuse bounce then
                        ' add nothing here; they are counted through that diffuse vertex's light
                        ' samples.
                        If objSurface.LightMap.Intensity > 0 Then
                            If length > 0 Then
                                If path(length - 1).RType <> Ray.RayType.Diffuse And Ray.Type <> Ray.RayType.Diffuse Then bEmission = True
                            Else

                                If Ray.Type <> Ray.RayType.Diffuse Then bEmission = True
                            End If
                        End If

                        ' The force flags only override a different lobe that was chosen, never a
                        ' vertex with no lobe, and each is cleared after the first surface hit. So
                        ' they affect the first surface only. Since GetBRDFsCoefficients sets at
                        ' most one flag, at most one of the three lobe blocks below runs.
                        If bForceDiffuse = True AndAlso (bSpecular = True Or bTransmission = True) Then
                            bDiffuse = True
                            bSpecular = False
                            bTransmission = False
                        End If

                        bForceDiffuse = False
                        If bForceSpecular = True AndAlso (bDiffuse = True OrElse bTransmission = True) Then
                            bDiffuse = False
                            bSpecular = True
                            bTransmission = False
                        End If
                        bForceSpecular = False
                        If bForceTransmission = True AndAlso (bSpecular = True OrElse bDiffuse = True) Then
                            bDiffuse = False
                            bSpecular = False
                            bTransmission = True
                        End If
                        bForceTransmission = False
                        path(length).Opacity = newOpacity

                        ' Builds a session around a ray along -N and draws one sample from the
                        ' diffuse BRDF. A positive PDF continues along the sampled direction and
                        ' gathers one light sample per emitter. A zero PDF stores an empty light
                        ' list, so GetRTColor can still iterate it, and cuts the path.
                        If bDiffuse = True Then

                            'I generate a Ray simulating DirectLight to Camera
                            Dim diffuseRay As Ray = Ray.GetRayByNewDirection(newRenderSession, -newRenderSession.N, Ray.RayType.Diffuse)
                            Dim newSession As RenderSession = newRenderSession.Clone
                            newSession.P = diffuseRay.O
                            newSession.V = -diffuseRay.D
                            newSession.Ray = diffuseRay
                            Dim newSamples As New Material.Surface.RTBrdfSamples(1, newRenderSession.N)
                            Me.Get_BrdfDSamples(newSession, objSurface.BRDFD, newSamples)

                            path(length).objRenderSession = newRenderSession
                            path(length).Sample = newSamples.Samples(0)
                            path(length).RType = Ray.RayType.Diffuse
                            path(length).I = Sampler.i

                            If path(length).Sample.PDF > 0 Then
                                prevRay = Ray
                                Ray = Ray.GetRayByNewDirection(newSession, path(length).Sample.Sample, Ray.RayType.Diffuse)
                                path(length).newRay = Ray
                                path(length).oldRay = prevRay
                                path(length).oldI = prevStart

                                path(length).cosAltezza = (-Ray.D).DOT(newRenderSession.N)
                                path(length).DirectVertices = GetDirectLightsSample(path(length))
                            Else
                                path(length).DirectVertices = New List(Of PathVertex)
                                PathWrong(length, path, Sampler)
                                Exit For
                            End If

                        End If


                        If bOpacityMap Then newRenderSession.N.Invert()

                        ' Entering the surface samples the BTDF around the refraction direction. A
                        ' ray already inside follows the refraction ray directly with PDF 1. In
                        ' both cases Color keeps the opacity that GetRTColor reads.
                        If bTransmission = True Then
                            Dim ior_map As Map.Single = objSurface.IORMap

                            Dim ior_value As Single = ior_map.Get_Value(newRenderSession)

                            Dim refractionRay As Ray = Ray.GetRefractionRay(newRenderSession, ior_value)

                            If newRenderSession.Ray.Inside = False Then
                                Dim newSession As RenderSession = newRenderSession.Clone
                                If newSession.Ray.Inside = False Then
                                    newSession.V = -refractionRay.D
                                    newSession.N = -refractionRay.D
                                End If
                                newSession.Ray = refractionRay
                                Dim newSamples As New Material.Surface.RTBrdfSamples(1, newRenderSession.N)
                                Me.Get_BrdfSamples(newSession, objSurface.BTDF, newSamples)


                                path(length).objRenderSession = newRenderSession
                                path(length).Sample = newSamples.Samples(0)
                                path(length).RType = Ray.RayType.Refraction
                                path(length).Color = newOpacity
                                path(length).I = Sampler.i
                                If path(length).Sample.PDF > 0 Then
                                    prevRay = Ray
                                    Ray = Ray.GetRayByNewDirection(newSession, path(length).Sample.Sample, Ray.RayType.Refraction)
                                    path(length).newRay = Ray
                                    path(length).oldRay = prevRay
                                    path(length).oldI = prevStart

                                    path(length).cosAltezza = (-Ray.D).DOT(newRenderSession.N)
                                Else
                                    PathWrong(length, path, Sampler)
                                    Exit For
                                End If
                            Else
                                path(length).objRenderSession = newRenderSession

                                path(length).Sample = New BRDF.SampleType(refractionRay.D, 1)
                                path(length).RType = Ray.RayType.Refraction
                                path(length).I = Sampler.i
                                path(length).Color = newOpacity
                                prevRay = Ray
                                Ray = refractionRay
                                path(length).newRay = Ray
                                path(length).oldRay = prevRay
                                path(length).oldI = prevStart
                                path(length).cosAltezza = (-Ray.D).DOT(newRenderSession.N)
                            End If
                        End If


                        If bSpecular = True Then

                            ' When the mirrored direction has a positive dot product with the
                            ' unbumped normal, the reflection is recomputed with that normal and
                            ' the bumped one is then restored.
                            Dim specularRay As Ray = Ray.Reflection(newRenderSession)
                            If specularRay.D.DOT(newRenderSession.NOld) > 0 Then
                                Dim tmpN As Point3D = newRenderSession.N
                                newRenderSession.N = newRenderSession.NOld
                                specularRay = Ray.Reflection(newRenderSession)
                                newRenderSession.N = tmpN
                            End If
                            Dim newSession As RenderSession = newRenderSession.Clone
                            newSession.Ray = specularRay

                            Dim newSamples As New Material.Surface.RTBrdfSamples(1, newRenderSession.N)
                            Me.Get_BrdfSamples(newSession, objSurface.BRDFS, newSamples)

                            path(length).objRenderSession = newRenderSession
                            path(length).Sample = newSamples.Samples(0)
                            path(length).RType = Ray.RayType.Reflect
                            path(length).I = Sampler.i
                            If path(length).Sample.PDF > 0 Then
                                prevRay = Ray
                                Ray = Ray.GetRayByNewDirection(newSession, path(length).Sample.Sample, Ray.RayType.Reflect)
                                path(length).newRay = Ray
                                path(length).oldRay = prevRay
                                path(length).oldI = prevStart
                                path(length).cosAltezza = (-Ray.D).DOT(newRenderSession.N)
                            Else
                                PathWrong(length, path, Sampler)
                                Exit For
                            End If

                        End If

                        ' Emission overrides any lobe just set up for this vertex. The vertex
                        ' becomes a terminal Environment vertex holding the emitted color.
                        If bEmission = True Then
                            RTColor = objSurface.LightMap.Get_Value(newRenderSession)

                            path(length).I = Sampler.i
                            path(length).objRenderSession = newRenderSession
                            path(length).Color = RTColor
                            path(length).RType = Ray.RayType.Environment
                            Exit For
                        Else
                            ' A surface that picked no lobe and does not emit ends the path by
                            ' cutting back to the last diffuse vertex.
                            If bDiffuse = False And bSpecular = False And bTransmission = False And bEmission = False Then

                                path(length).I = Sampler.i
                                PathWrong(length, path, Sampler)
                                Exit For
                            End If
                        End If
                        ' A surface vertex that did not end the path goes on to the next bounce.
                        Continue For
                    End If
                    path(length).I = Sampler.i
                    path(length).Color = ColorF.NearZero 'need to break loop despite no eigen radiance
                    path(length).RType = Ray.RayType.Direct
                    Exit For
                End If


                ' A miss ends the path with the background color if the environment map has no
                ' linked input, and with the map's value otherwise.
                If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                    RTColor = v_RTParameters.BackGroundColor
                Else
                    RTColor = v_RTParameters.Scene.EnvironmentMap.Get_Value(newRenderSession)
                End If

                path(length).objRenderSession = newRenderSession
                path(length).Color = RTColor
                path(length).RType = Ray.RayType.Environment
                Exit For

            Next length

            If length > path.Length - 1 Then length = path.Length - 1
            ReDim Preserve path(length)

            Return length

        End Function

        ''' <summary>
        ''' Finds the last diffuse vertex at or before length and makes it the new end, or -1 if
        ''' there is none. The sampler is moved back by the values drawn since that vertex recorded
        ''' its position. For example, a vertex with I = 7 and a sampler now at 12 gives
        ''' BackSteps(5).
        ''' </summary>
        Private Sub PathWrong(ByRef length As Integer, ByVal path() As PathVertex, ByRef Sampler As MetroSampler3)
            Dim diffuseLength As Integer = -1
            For i As Integer = length To 0 Step -1
                If path(i).RType = Ray.RayType.Diffuse Then
                    diffuseLength = i
                    Exit For
                End If
            Next
            length = diffuseLength
            If length >= 0 Then
                Sampler.BackSteps(Sampler.i - path(length).I)
            End If
        End Sub

        ''' <summary>
        ''' Collects every object that is visible and renderable, has a sampleable shape and uses a
        ''' Surface material with a positive light map. The order of this array is the light
        ''' numbering used everywhere else.
        ''' </summary>
        Private Function GetDirectLights(ByVal v_RTParameters As Scene.RT_Parameters) As DirectLight()
            Dim r_DirectLights As New List(Of DirectLight)
            For Each pObjInstance As Instance.BaseInstance In v_RTParameters.Scene.Objects
                With pObjInstance
                    If .Visible AndAlso .CanRender AndAlso
                        .CanRenderScanline AndAlso .Shape IsNot Nothing AndAlso
                        .Shape.CanSample AndAlso
                        .Material IsNot Nothing AndAlso TypeOf .Material Is Material.Surface AndAlso
                        DirectCast(.Material, Material.Surface).LightMap.Intensity > 0 Then
                        r_DirectLights.Add(New DirectLight(pObjInstance, DirectCast(.Material, Material.Surface), pObjInstance.Shape))
                    End If
                End With
            Next
            Return r_DirectLights.ToArray
        End Function
#End Region
        ''' <summary>
        ''' Returns exactly one vertex per emitter, including zero-color ones, which add nothing in
        ''' GetRTColor. For a lit sample the PDF becomes the diffuse BRDF average, with V set to the
        ''' incoming ray and L pointing to the light, divided by the absolute cosine at the
        ''' receiver. For example, a BRDF of 0.3 at a cosine of 0.5 gives 0.6.
        ''' </summary>
        Private Function GetDirectLightsSample(ByRef DiffuseVertex As PathVertex) As List(Of PathVertex)

            Dim directVertices As New List(Of PathVertex)
            For i As Integer = 0 To m_DirectLights.Length - 1
                Dim LigthVertex As PathVertex = Me.RT_GetDirectLightSample(DiffuseVertex.objRenderSession, i)
                LigthVertex.RType = Ray.RayType.Direct
                If LigthVertex.Color <> ColorF.Zero Then
                    Dim OldRS As RenderSession = DiffuseVertex.objRenderSession.Clone
                    If LigthVertex.newRay IsNot Nothing Then
                        Dim dirToLight As Point3D = -LigthVertex.newRay.D
                        Dim nlCos As Single = OldRS.N.DOT(dirToLight)
                        If DiffuseVertex.oldRay IsNot Nothing Then
                            OldRS.V = DiffuseVertex.oldRay.D
                            OldRS.L = dirToLight
                            Dim DPDF As Single = DirectCast(OldRS.Material, Material.Surface).BRDFD.BRDFS(OldRS).Average
                            LigthVertex.Sample.PDF = DPDF / Math.Abs(nlCos)
                        Else
                            LigthVertex.Sample.PDF = 1 'specular dirac
                        End If
                    Else
                        LigthVertex.Sample.PDF = 1 'NO DIRECT LIGHT PRESENT
                    End If

                End If

                directVertices.Add(LigthVertex)

            Next

            Return directVertices

        End Function


        ''' <summary>
        ''' Takes one sample on emitter LID as seen from the session's point and returns it as a
        ''' vertex whose Color is the received light. The clone with a Direct ray makes
        ''' Get_DirectLightSamples tag its sampler values as Direct. Color stays zero when the
        ''' sample is rejected or the shadow ray is blocked.
        ''' </summary>
        Private Function RT_GetDirectLightSample(ByRef r_RenderSession As RenderSession, Optional ByVal LID As Integer = 0) As PathVertex


            Dim me_PathVertex As New PathVertex
            With Me.m_DirectLights(LID)
                Dim objLightInstance As Instance.BaseInstance = .objInstance
                Dim objSurface As Material.Surface = .objMaterial
                Dim objShape As Shape.BaseShape = .objShape
                Dim lightRS As RenderSession = r_RenderSession.Clone
                lightRS.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)
                Dim LuminareSamplesNumber As Integer = 1
                Dim ShapeSamples As New RTSamples(LuminareSamplesNumber)
                Me.Get_DirectLightSamples(lightRS, lightRS.P, objLightInstance, ShapeSamples)  'You evaluate now 1 sample on light shape
                me_PathVertex.objRenderSession = lightRS
                me_PathVertex.Sample.PDF = ShapeSamples.Samples(0).PDF
                me_PathVertex.Sample.Sample = ShapeSamples.Samples(0).Sample


                'Throw our samples
                For smp As Integer = 0 To LuminareSamplesNumber - 1
                    If ShapeSamples.Samples(smp).PDF > 0 Then


                        Dim randLuminarePoint As Point3D = ShapeSamples.Samples(smp).Sample
                        Dim lenpre As Single = 0
                        ' Builds the ray between the shading point and the sampled light point;
                        ' lenpre receives the distance.
                        Dim newRay As Ray = Ray.GetRayDirectLight(r_RenderSession, randLuminarePoint, lenpre, Ray.RayType.Direct)
                        Dim RayDir As Point3D = newRay.D
                        'It must manage transparency modifier.
                        Dim DirectRTColor As ColorF = Me.RT_GetLightShadow(r_RenderSession, objLightInstance, newRay, lenpre, r_RenderSession.Depth + 1, True)
                        If DirectRTColor <> ColorF.Zero Then
                            'I calculate Radiance in DirectLight origin

                            me_PathVertex.newRay = newRay

                            ' The session is moved to the light point only long enough to evaluate
                            ' the light map there. Every field, Material included, is put back so
                            ' the caller's vertex is unchanged.
                            Dim oldP As Point3D = r_RenderSession.P
                            Dim oldN As Point3D = r_RenderSession.N
                            Dim oldNOld As Point3D = r_RenderSession.NOld
                            Dim oldDepth As Integer = r_RenderSession.Depth
                            Dim oldInstance As Instance.BaseInstance = r_RenderSession.Instance
                            Dim oldMaterial As Material.BaseMaterial = r_RenderSession.Material
                            r_RenderSession.P = randLuminarePoint
                            r_RenderSession.N = ShapeSamples.Samples(smp).N
                            r_RenderSession.NOld = r_RenderSession.N
                            r_RenderSession.Depth += 1
                            r_RenderSession.Instance = objLightInstance

                            Dim DirectRadiance As ColorF = objSurface.LightMap.Get_Value(r_RenderSession)
                            r_RenderSession.P = oldP
                            r_RenderSession.N = oldN
                            r_RenderSession.NOld = oldNOld
                            r_RenderSession.Depth = oldDepth
                            r_RenderSession.Instance = oldInstance
                            r_RenderSession.Material = oldMaterial

                            ' Received light is shadow color times the light-side cosine over 4 pi
                            ' d squared, times the receiver-side cosine, times light area and
                            ' radiance. With both cosines 1, d = 1 and area 1 that is about 0.0796
                            ' of shadow times radiance. The result is capped at the radiance
                            ' itself.
                            DirectRTColor = DirectRTColor * Math.Abs(ShapeSamples.Samples(smp).N.DOT(newRay.D)) / CSng(4 * System.Math.PI * lenpre * lenpre)
                            DirectRTColor = DirectRTColor * Math.Abs(lightRS.N.DOT(newRay.D))


                            DirectRTColor *= objShape.Area(objLightInstance) * DirectRadiance
                            If DirectRTColor > DirectRadiance Then DirectRTColor = DirectRadiance
                        End If
                        me_PathVertex.Color += DirectRTColor
                    End If
                Next smp

                ' Averages over the light-point samples; only one is taken.
                me_PathVertex.Color /= LuminareSamplesNumber

            End With

            Return me_PathVertex
        End Function


        ''' <summary>
        ''' Chooses one lobe from a single sampler value, so mutations of that value can switch
        ''' lobes. With D = 0.5, S = 0.3 and T = 0.1, the value 0.6 picks specular, 0.85
        ''' transmission and 0.95 none. The chosen lobe's coefficient is replaced by 1.
        ''' </summary>
        Public Overrides Sub GetBRDFsCoefficients(ByVal objMatSurface As Material.Surface, ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As ColorF, ByRef ColorMapValue As ColorF)
            Dim nD, nS, nT As Single
            Dim cT As ColorF

            Dim g_D As Single, g_S As Single, g_T As Single
            Dim g_Tot As Single
            Dim g_Rnd As Single

            Dim g_TD As Single
            Dim g_TS As Single

            objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, nD, nS, nT, g_TD, g_TS, cT)

            g_Tot = 0
            g_D = nD 'controllare se sono normalizzati cioè se sono coefficienti e se vanno lasciati tali con modifica nella pdf
            g_S = nS
            g_T = nT


            g_Rnd = r_RenderSession.Sampler.valueNext(Ray.RayType.Dummy) 'qui va chiamato lo stesso piano

            If g_Rnd < D Then
                'setta le pdf
                bD = True
                bS = False
                bT = False
                S = 0
                g_Tot = D
                CoeffT = 0
                D = 1 'One is a control variable multiplied in color diffusion so multiply always

            ElseIf g_Rnd < D + S Then
                bD = False
                bS = True
                bT = False
                D = 0
                g_Tot = S
                CoeffT = 0
                S = 1

            ElseIf g_Rnd < D + S + g_T Then
                bD = False
                bS = False
                bT = True
                D = 0
                S = 0
                g_Tot = g_T
                g_T = 1
                CoeffT = g_T


            Else
                bD = False
                bS = False
                bT = False
                D = 0
                S = 0
                CoeffT = 0
                g_Tot = 0
            End If

            ' Past three quarters of MaxDepth the path may be cut. For example, MaxDepth 10 gives
            ' CInt(7.5) = 8, and depth 9 gives a scale of 8/9. A chosen D of 0.5 then survives
            ' with probability about 0.44. This draw uses RandUnit, not the Metropolis sampler.
            If g_Tot > 0 And (r_RenderSession.Depth > (Me.MaxDepth * 0.75) Or g_Tot <= 0) Then

                Dim QMC As Single = CInt(Me.MaxDepth * 0.75) / (r_RenderSession.Depth)
                'given a pdf multiplicate weight but stop bounce

                g_Tot *= QMC
                g_Rnd = RandUnit()
                If g_Rnd > g_Tot Then
                    bD = False
                    bS = False
                    bT = False
                    D = 0
                    S = 0
                    CoeffT = 0
                    g_Tot = 0
                End If

            End If

        End Sub


        ''' <summary>
        ''' Draws one diffuse direction and then replaces the PDF with the BRDF average divided by
        ''' the absolute cosine to the normal. For example, 0.3 at a cosine of 0.5 gives 0.6. The
        ''' first try reads two sampler values. Later tries use RandUnit, and a success writes those
        ''' values back over the sampler slots at i - 1 and i, so the stored state matches the
        ''' direction taken. If every try fails the PDF stays 0 and GeneratePath cuts the path.
        ''' </summary>
        Protected Overloads Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BaseBRDFD, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
            Dim N As Point3D = r_RenderSession.N
            Dim V As Point3D = -r_RenderSession.V
            Dim oldV As Point3D = r_RenderSession.Ray.D
            Dim myU As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim myV As Point3D = N * myU

            Dim smp As Integer
            Dim pdf_r() As Single = {0.0!, 0.0!}
            Dim sampler As MetroSampler3 = r_RenderSession.Sampler
            r_RenderSession.wo = Point3D.WorldToLocal(V, myU, myV, N)
            Dim i As Integer = 0
            Dim Loc As Point3D
            Dim f As Single
            Dim NdotL As Single
            While i <= PDFTryDiffuse
                If i = 0 Then
                    pdf_r(0) = sampler.valueNext(r_RenderSession.Ray.Type)
                    pdf_r(1) = sampler.valueNext(r_RenderSession.Ray.Type)
                Else
                    pdf_r(0) = RandUnit()
                    pdf_r(1) = RandUnit()
                End If

                Loc.Y = pdf_r(0)
                Loc.Z = pdf_r(1)
                BrdfSamples.Samples(smp) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Loc.Y, Loc.Z))
                With BrdfSamples.Samples(smp)
                    If .PDF > 0 Then
                        .Sample = Point3D.LocalToWorld(.Sample, myU, myV, N)
                        .Sample = -.Sample
                        NdotL = N.DOT(.Sample)
                        Dim v_old As Point3D = r_RenderSession.V
                        r_RenderSession.V = oldV
                        Dim l_old As Point3D = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1
                        f = v_BRDFS.BRDFS(r_RenderSession).Average
                        r_RenderSession.V = v_old
                        r_RenderSession.L = l_old

                        .PDF = f / Math.Abs(NdotL)
                    Else
                        .PDF = 0
                    End If
                    If .PDF > 0 Then
                        If i > 0 Then
                            Dim patchindex As Integer = sampler.i
                            sampler.setValues(patchindex - 1, Ray.RayType.Diffuse, pdf_r(0))
                            sampler.setValues(patchindex, Ray.RayType.Diffuse, pdf_r(1))
                        End If
                        i = PDFTryDiffuse + 1
                    Else
                        i += 1
                    End If
                End With
            End While

        End Sub

        ''' <summary>
        ''' Same retry scheme for specular and transmission lobes, tagged with the ray's own type.
        ''' Here the PDF becomes the BRDF average times the absolute cosine divided by the sampled
        ''' PDF. For example, 0.4 x 0.5 / 2 = 0.1.
        ''' </summary>
        Protected Overloads Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.iBRDFS, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)
            Dim N As Point3D = r_RenderSession.N
            Dim V As Point3D = r_RenderSession.V

            Dim myU As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim myV As Point3D = N * myU

            Dim smp As Integer
            Dim pdf_r() As Single = {0.0!, 0.0!}
            Dim sampler As MetroSampler3 = r_RenderSession.Sampler
            Dim RayType As Ray.RayType = r_RenderSession.Ray.Type
            r_RenderSession.wo = Point3D.WorldToLocal(V, myU, myV, N)
            Dim i As Integer = 0
            Dim Loc As Point3D
            Dim f As Single
            Dim NdotL As Single
            While i <= PDFTryBRDF
                If i = 0 Then
                    pdf_r(0) = sampler.valueNext(r_RenderSession.Ray.Type)
                    pdf_r(1) = sampler.valueNext(r_RenderSession.Ray.Type)
                Else
                    pdf_r(0) = RandUnit()
                    pdf_r(1) = RandUnit()
                End If

                Loc.Y = pdf_r(0)
                Loc.Z = pdf_r(1)
                BrdfSamples.Samples(smp) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Loc.Y, Loc.Z))
                With BrdfSamples.Samples(smp)
                    If .PDF > 0 Then
                        .Sample = Point3D.LocalToWorld(.Sample, myU, myV, N)
                        NdotL = N.DOT(.Sample)

                        Dim tmpV As Point3D = r_RenderSession.V
                        r_RenderSession.V = V
                        Dim tmpL As Point3D = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1
                        f = v_BRDFS.BRDFS(r_RenderSession).Average
                        r_RenderSession.V = tmpV
                        r_RenderSession.L = tmpL
                        .PDF = f * Math.Abs(NdotL) / .PDF
                    Else
                        .PDF = 0
                    End If
                    If .PDF > 0 Then
                        If i > 0 Then
                            Dim patchindex As Integer = sampler.i
                            sampler.setValues(patchindex - 1, RayType, pdf_r(0))
                            sampler.setValues(patchindex, RayType, pdf_r(1))
                        End If
                        i = PDFTryBRDF + 1
                    Else
                        i += 1
                    End If
                End With
            End While

        End Sub

        ''' <summary>
        ''' Each light sample draws a point on the shape and keeps it when the dot product of its
        ''' normal with the direction to the instance origin point reaches a random threshold. After
        ''' the last rejected try, it falls back to SampleByDirection, moves the UV by up to 0.05
        ''' with wrap-around (0.98 + 0.04 gives 0.02), and writes the values into the sampler. Every
        ''' stored sample has PDF 1.
        ''' </summary>
        Protected Overloads Overrides Sub Get_DirectLightSamples(ByRef r_RenderSession As RenderSession, ByVal Origin As Point3D, ByVal objLightInstance As Instance.BaseInstance, ByRef ShapeSamples As RTSamples)

            Dim smp As Integer
            Dim pdf_r() As Single = {0.0!, 0.0!}
            Dim sampler As MetroSampler3 = r_RenderSession.Sampler

            Dim luminareNumSamples As Integer = ShapeSamples.SampleNumber
            Dim lightOrig As Point3D = objLightInstance.Get_OriginPoint(Origin)
            Dim i As Integer = 0
            Dim sampleUV As PointF2D
            For smp = 0 To luminareNumSamples - 1
                i = 0
                While i <= PDFTryDirect
                    If i = 0 And sampler IsNot Nothing Then
                        pdf_r(0) = sampler.valueNext(r_RenderSession.Ray.Type)
                        pdf_r(1) = sampler.valueNext(r_RenderSession.Ray.Type)
                    Else
                        pdf_r(0) = RandUnit()
                        pdf_r(1) = RandUnit()
                    End If

                    Dim Sample As Point3D
                    Dim Normal As Point3D
                    objLightInstance.Shape.Sample(New PointF2D(pdf_r(0), pdf_r(1)), Normal, Sample, objLightInstance, Nothing)
                    Dim lightDir As Point3D = lightOrig - Sample
                    lightDir.Normalize()
                    Dim dp As Single = Normal.DOT(lightDir)
                    If dp < RandUnit() Then

                        If i >= PDFTryDirect Then
                            objLightInstance.Shape.SampleByDirection(lightOrig.NormalizeFun, objLightInstance, Normal, Sample, sampleUV)
                            pdf_r(0) = sampleUV.X
                            pdf_r(1) = sampleUV.Y

                            pdf_r(0) += If(RandUnit() > 0.5, 1, -1) * (RandUnit() * 0.05)

                            If pdf_r(0) < 0 Then
                                pdf_r(0) = 1 + pdf_r(0)
                            End If
                            If pdf_r(0) > 1 Then
                                pdf_r(0) = pdf_r(0) - 1
                            End If
                            pdf_r(1) += If(RandUnit() > 0.5, 1, -1) * (RandUnit() * 0.05)

                            If pdf_r(1) < 0 Then
                                pdf_r(1) = 1 + pdf_r(1)
                            End If
                            If pdf_r(1) > 1 Then
                                pdf_r(1) = pdf_r(1) - 1
                            End If
                            Dim patchindex As Integer = sampler.i
                            sampler.setValues(patchindex - 1, Ray.RayType.Direct, pdf_r(0))
                            sampler.setValues(patchindex, Ray.RayType.Direct, pdf_r(1))
                            objLightInstance.Shape.Sample(New PointF2D(pdf_r(0), pdf_r(1)), Normal, Sample, objLightInstance, Nothing)
                            Sample = objLightInstance.Get_TransformPoint(Sample)
                            Normal = objLightInstance.Get_TransformNormal(Normal)
                            ShapeSamples.Samples(smp) = New Shape.SampleType(Sample, Normal, 1)
                        End If
                        i += 1
                    Else
                        Sample = objLightInstance.Get_TransformPoint(Sample)
                        Normal = objLightInstance.Get_TransformNormal(Normal)

                        If i > 0 And sampler IsNot Nothing Then
                            Dim patchindex As Integer = sampler.i
                            sampler.setValues(patchindex - 1, Ray.RayType.Direct, pdf_r(0))
                            sampler.setValues(patchindex, Ray.RayType.Direct, pdf_r(1))
                        End If
                        i = PDFTryDirect + 1
                        ShapeSamples.Samples(smp) = New Shape.SampleType(Sample, Normal, 1)
                    End If


                End While
            Next smp

        End Sub
        ''' <summary>
        ''' Sends the base engine's random draws through the Metropolis sampler, so they become part
        ''' of the mutated state; without a sampler it falls back to RandUnit.
        ''' </summary>
        Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            If r_RenderSession.Sampler IsNot Nothing Then

                Return r_RenderSession.Sampler.valueNext(r_RenderSession.Ray.Type)
            Else
                Return RandUnit()
            End If
        End Function
#End Region
#Region "METROPOLIS"
        ''' <summary>
        ''' Set by the Precalc bootstrap and multiplied into every refresh in DrawSamples.
        ''' </summary>
        Private _ToneFactor As Single
        Public Property ToneFactor As Single
            Get
                Return _ToneFactor
            End Get
            Set(ByVal AValue As Single)
                _ToneFactor = AValue
            End Set
        End Property

        ''' <summary>
        ''' Fraction of the screen's pixel count traced in the bootstrap pass; 0.1 by default.
        ''' </summary>
        Private _ToneMapPercSamples As Single
        Public Property ToneMapPercSamples As Single
            Get
                Return _ToneMapPercSamples
            End Get
            Set(ByVal AValue As Single)
                _ToneMapPercSamples = AValue
            End Set
        End Property

        ''' <summary>
        ''' Chance for each step to start a fresh path instead of mutating the current one; 0.3 by
        ''' default.
        ''' </summary>
        Private _LargeProb As Single
        Public Property LargeProb As Single
            Get
                Return _LargeProb
            End Get
            Set(ByVal AValue As Single)
                _LargeProb = AValue
            End Set
        End Property
        ''' <summary>
        ''' Rebuilt by ResetMetropolis: a shuffled list of pixel indices, an offset into it, the
        ''' screen size and the large-step settings.
        ''' </summary>
        Private largeStepPixelNum() As Integer
        Private pixelNumOffset As Integer
        Private width, height As Integer
        Private largeStepRate As Integer
        Private largeTimes As Integer

        Public Sub ResetPixel()


        End Sub


        ''' <summary>
        ''' Fills the list with every pixel index from 0 to width x height - 1, for example 0 to 11
        ''' for 4 x 3, then shuffles it. The offset and counter start over.
        ''' </summary>
        Public Sub ResetMetropolis(ByVal v_largeStepRate As Integer, ByVal v_width As Integer, ByVal v_height As Integer)

            Me.largeStepRate = v_largeStepRate

            ReDim Me.largeStepPixelNum(v_width * v_height - 1)

            For i As Integer = 0 To Me.largeStepPixelNum.Length - 1
                Me.largeStepPixelNum(i) = i
            Next i
            Shuffle(Me.largeStepPixelNum, Me.largeStepPixelNum.Length - 1, 1)

            Me.pixelNumOffset = 0
            Me.width = v_width
            Me.height = v_height
            Me.largeTimes = 1

        End Sub

        ''' <summary>
        ''' Samples per pixel. It sets the total budget, the refresh weight and the divisor of the
        ''' bootstrap tone factor.
        ''' </summary>
        Protected m_Quality As HaltonPresetsType
        <TypeConverter(GetType(Presets.PresetsConverter))>
        <Editor(GetType(Presets.PresetsEditor), GetType(UITypeEditor))>
        Public Property Quality As HaltonPresetsType
            Get
                Return Me.m_Quality
            End Get
            Set(ByVal value As HaltonPresetsType)
                Me.m_Quality = value
            End Set
        End Property

        ''' <summary>
        ''' One Metropolis step. It makes a proposal, either fresh or mutated from the current
        ''' sampler, and traces it. The acceptance is min(1, new luminance / old luminance). Both
        ''' states are splatted: the old one with weight (1 - a) / Lold and the proposal with weight
        ''' a / Lnew. Example: Lold 2 and Lnew 1 give a = 0.5, weights 0.25 and 0.5. The step
        ''' returns True in every case.
        ''' </summary>
        Private Function GetMetroSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As Engine.AA.Sample, ByVal NumGeneratedSamples As Integer, ByRef v_Sample As MetroSampler3, ByRef v_Position As PointF2D, ByRef v_Radiance As RTColor, ByRef v_LumeRadiance As Single, ByRef v_RadianceW As Single) As Boolean

            Dim v_LargeProb As Single
            Dim hitScreen As Boolean


            v_LargeProb = Me.LargeProb

            hitScreen = (RandUnit() < v_LargeProb)


            Dim newPositionU As PointF2D
            Dim newRadiance As RTColor

            Dim FirstType As Ray.RayType = v_Sample.FirstType
            Dim FirstObjectID As Integer = v_Sample.FirstObjectID
            Dim pMetroSampler1 As MetroSampler3

            If hitScreen Then
                pMetroSampler1 = New MetroSampler3()
            Else
                pMetroSampler1 = v_Sample.next()
            End If

            Dim pMetroSampler2 As New MetroSampler3(pMetroSampler1, -1)
            pMetroSampler1.Large = hitScreen

            pMetroSampler1.FirstType = FirstType
            pMetroSampler1.FirstObjectID = FirstObjectID

            Dim x As Single
            Dim y As Single
            x = pMetroSampler1.value(0, Ray.RayType.Screen)
            y = pMetroSampler1.value(1, Ray.RayType.Screen)
            newPositionU = New PointF2D(x, y)
            newPositionU *= v_RTParameters.ViewPort.ScreenSize

            newRadiance = ScanRaytracing(v_RTParameters, newPositionU.pX, newPositionU.pY, pMetroSampler1)
            ' A diffuse red of -1 in the result is counted in the shared wrong-path counter.
            If newRadiance.DiffuseChannel.R = -1 Then g_MSPathWrong += 1
            Dim newLumeRadiance As Single = newRadiance.ToColorF.Luminance
            Dim AcceptanceProbability As Single = QuickMin(1, newLumeRadiance / v_LumeRadiance)
            ' Splats the old state only when its luminance is positive and the proposal is not
            ' certain to be accepted, since weight (1 - a) would otherwise be zero.
            If v_LumeRadiance > 0 And AcceptanceProbability < 1 Then

                'Multiplied by weight and Luminance difference(See Also) Veach Disappearance
                Dim weightOriginalProb As Single = 1 / v_LumeRadiance * (1 - AcceptanceProbability)
                If SampleUsePosition AndAlso v_Sample.ValuesLenth >= 1 Then
                    Samples(1) = New Engine.AA.Sample(New PointF2D(v_Sample.getValue(0), v_Sample.getValue(1)) * v_RTParameters.ViewPort.ScreenSize, v_Radiance, weightOriginalProb, 1 - AcceptanceProbability, RTColor.Zero)
                Else
                    Samples(1) = New Engine.AA.Sample(v_Position, v_Radiance, weightOriginalProb, 1 - AcceptanceProbability, RTColor.Zero)
                End If

            Else
                Samples(1) = Engine.AA.Sample.Zero
            End If


            If newLumeRadiance > 0 Then

                'Multiplied by weight and Luminance difference(See Also) Veach Disappearance
                Dim weightProb As Single = 1 / newLumeRadiance * AcceptanceProbability
                Samples(2) = New Engine.AA.Sample(newPositionU, newRadiance, weightProb, AcceptanceProbability, RTColor.Zero)

            Else
                Samples(2) = Engine.AA.Sample.Zero
            End If
            ' On acceptance the chain moves to a new sampler built from the proposal, with its
            ' position, radiance and luminance. On rejection the current values stay, but the
            ' proposal's first-hit data and large-step flag are carried over.
            If RandUnit() < AcceptanceProbability Then

                v_Sample = New MetroSampler3(pMetroSampler1, -1)
                v_Position = newPositionU
                v_Radiance = newRadiance
                v_LumeRadiance = newLumeRadiance
            Else
                v_Sample.FirstType = pMetroSampler1.FirstType
                v_Sample.FirstObjectID = pMetroSampler1.FirstObjectID
                v_Sample.Large = pMetroSampler1.Large

            End If

            Return True
        End Function

        ''' <summary>
        ''' Setting the filter recomputes the lookup table at once, so m_arFilter must already be
        ''' allocated.
        ''' </summary>
        Protected m_Filter As Filters
        <Browsable(False)>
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
        ''' 10001 entries; entry i holds the kernel at i / 10000. Since ApplyFilters doubles its
        ''' input, the table covers kernel arguments 0 to 2.
        ''' </summary>
        Public m_arFilter() As Single
        Private Sub PrecalcFilter()
            Dim i As Integer
            For i = 0 To 10000
                Me.m_arFilter(i) = Me.ApplyFilters(i / 10000)
            Next
        End Sub

        ''' <summary>
        ''' Evaluates the chosen kernel at 2X. Mitchell-Netravali gives about 0.889 at 0 and exactly
        ''' 0 at 2. Catmull-Rom gives 1 at 0 and 0 at 1 and 2. Lanczos is sin(x)/x times
        ''' sin(3x)/(3x), with 1 at 0. None is 1 everywhere.
        ''' </summary>
        Private Function ApplyFilters(ByVal X As Single) As Single

            Select Case m_Filter
                Case Filters.CatmullRom
                    X *= 2
                    If X < -2 Then Return 0
                    If X < -1 Then Return (0.5 * (4.0F + X * (8.0F + X * (5.0F + X))))
                    If X < 0 Then Return (0.5 * (2.0F + X * X * (-5.0F - 3 * X)))
                    If X < 1 Then Return (0.5 * (2.0F + X * X * (-5.0F + 3 * X)))
                    If X < 2 Then Return (0.5 * (4.0F + X * (-8.0F + X * (5.0F - X))))
                    Return 0.0
                Case Filters.MitchellNetravali
                    X *= 2
                    If X > 1 Then
                        Return CSng((-7.0F / 3.0F * X * X * X + 12.0F * X * X - 20.0F * X + 32.0F / 3.0F) * (1 / 6))
                    Else
                        Return CSng((7.0F * X * X * X - 12.0F * X * X + 16.0F / 3.0F) * (1 / 6))
                    End If

                Case Filters.Lanczos
                    X *= 2
                    If X = 0 Then Return 1.0F
                    Dim factor As Single
                    factor = CSng((Math.Sin(X * 3) / (X * 3)))
                    Return CSng(Math.Sin(X) / X) * factor

                Case Filters.None
                    Return 1.0
            End Select
            Return 0
        End Function

        Public Enum Filters
            None
            CatmullRom
            MitchellNetravali
            Lanczos
        End Enum


#End Region


        ''' <summary>
        ''' Registers two schema entries under the same MonteCarlo type name, versions 1.3 and 1.2.
        ''' They differ in the versions of their BaseRenderEngine and RayTracing inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim newSchemaType As XML.SchemaType
            newSchemaType = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", Nothing, 1.3, "")
            newSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Nothing, 2.0, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Nothing, 1.2, ""))
            Schemas.Add(newSchemaType)
            newSchemaType = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", Nothing, 1.2, "")
            newSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1.0, ""))
            newSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(newSchemaType)
        End Sub
        ''' <summary>
        ''' Adds no attributes of its own, so this engine's settings are written only as far as the
        ''' base class writes them.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
        End Sub

        ''' <summary>
        ''' Reads only what the base class reads.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            MyBase.ReadAttributes(Attributes)
        End Sub

        ''' <summary>
        ''' Returns length elements of data starting at index. A length of 0 gives an empty array,
        ''' and a range running past the end makes Array.Copy throw.
        ''' </summary>
        Public Shared Function SubArray(Of T)(ByVal data As T(), ByVal index As Integer, ByVal length As Integer) As T()
            Dim result(length - 1) As T
            Array.Copy(data, index, result, 0, length)
            Return result
        End Function

        ''' <summary>
        ''' Number of completed refresh passes, as counted by DrawSamples.
        ''' </summary>
        Public ReadOnly Property SamplePerPixel As Integer Implements IMetropolis.SamplePerPixel
            Get
                Return Me.Status.SamplePerPixel
            End Get
        End Property

        Public ReadOnly Property SaveBackUp As Boolean Implements IMetropolis.SaveBackUp
            Get
                Return Me.SaveHDRBackUp
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property NewMetropolis As Boolean Implements IMetropolis.NewMetropolis
            Get
                Return False  'not used in this old mutation implementation
            End Get
        End Property
    End Class
End Namespace
