' Renders an image by Metropolis sampling on top of the MonteCarlo engine. Precalc can first
' prerender a direct-light layer with a separate MonteCarlo engine, then traces a bootstrap set of
' paths to estimate ToneFactor and fixes the budget of samples per pixel × pixels. getNextSamples
' hands out batches of placeholder samples, RenderSamples runs one chain step per placeholder
' through GetMetroSamples, and DrawSamples splats the weighted results into the viewport's
' Multichannel and rescales it as whole samples per pixel complete. Each step maps a
' MetroSampler3's values to a screen position and a path: GeneratePath draws lobe choices, BRDF
' directions and light points from that sampler, and GetRTColor folds the vertices back into a
' color. Random retries are written back into the sampler so that replaying it reproduces the
' accepted path.
Namespace Engine.Render
    ''' <summary>
    ''' Keeps per-render state in fields: the budget counters m_NumSamples, m_SampleIndex and
    ''' m_SamplesDone, m_DrawingNumPixel, the emitter list m_DirectLights, the filter table
    ''' m_arFilter and ToneFactor. Precalc must run before getNextSamples, RenderSamples and
    ''' DrawSamples because it sets these, and DrawSamples divides by m_DrawingNumPixel.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Class MetropolisPulito
        Inherits MonteCarlo


        ''' <summary>
        ''' One emissive scene object found by GetDirectLights. Its Surface material and shape are
        ''' cached so that RT_GetDirectLightSample can sample the shape and evaluate the LightMap
        ''' without reading the instance again.
        ''' </summary>
        Private Structure DirectLight
            Public objInstance As BELSAZO.Instance.BaseInstance
            Public objMaterial As BELSAZO.Material.Surface
            Public objShape As BELSAZO.Shape.BaseShape
            Public Sub New(ByVal v_objInstance As BELSAZO.Instance.BaseInstance, _
                           ByVal v_objMaterial As BELSAZO.Material.Surface, _
                           ByVal v_objShape As BELSAZO.Shape.BaseShape)
                objInstance = v_objInstance
                objMaterial = v_objMaterial
                objShape = v_objShape
            End Sub
        End Structure

        ''' <summary>
        ''' One vertex of a traced path. GeneratePath fills one per bounce, GetDirectLightsSample
        ''' builds extra vertices of RType Direct for light samples, and GetRTColor reads them back
        ''' from the last vertex to the first.
        ''' </summary>
        Structure PathVertex
            Public objRenderSession As RenderSession
            ''' <summary>
            ''' After the BRDF helpers run, Sample.PDF carries a ready weight (BRDF value divided by
            ''' or multiplied with the cosine) rather than a plain density, and getVertexColor
            ''' multiplies by it.
            ''' </summary>
            Public Sample As BELSAZO.BRDF.SampleType
            ''' <summary>
            ''' Light-sample vertices gathered at a diffuse vertex, one per entry of m_DirectLights;
            ''' GetRTColor adds up their Color × PDF before it applies the diffuse weight.
            ''' </summary>
            Public DirectVertices As Generic.List(Of PathVertex)
            Public Color As BELSAZO.Color.ColorF
            Public RType As Ray.RayType
            Public oldRay As Ray
            Public oldI As Integer
            Public I As Integer
            Public newRay As Ray
            Public Opacity As BELSAZO.Color.ColorF
            Public Environment As BELSAZO.Color.ColorF
            ''' <summary>
            ''' cosAltezza stores -newRay.D · N for the ray leaving this vertex.
            ''' </summary>
            Public cosAltezza As Single
            ''' <summary>
            ''' Written one iteration later, when the next intersection gives the hit distance of
            ''' the ray leaving this vertex.
            ''' </summary>
            Public Distance As Single

            ''' <summary>
            ''' Cache for getVertexColor. Zero means not yet computed, so a weight that really is
            ''' Zero is computed again on every call.
            ''' </summary>
            Public VertexColor As BELSAZO.Color.ColorF
            ''' <summary>
            ''' Returns the vertex weight, texture color × Sample.PDF. Diffuse reads the ColorMap,
            ''' Reflect reads the SpecularColorMap and Direct uses its own Color; for Refraction and
            ''' Environment it returns VertexColor as it stands. Because PathVertex is a structure,
            ''' the cache only sticks when the method is called on a variable or an array element
            ''' such as path(i), not on a copy taken in a For Each.
            ''' </summary>
            Public Function getVertexColor() As BELSAZO.Color.ColorF
                If VertexColor <> BELSAZO.Color.ColorF.Zero Then
                    Return VertexColor
                End If

                Select Case RType
                    Case BELSAZO.Ray.RayType.Diffuse
                        Dim VC As BELSAZO.Color.ColorF
                        ' The map is evaluated through objRenderSession at this vertex's hit, so
                        ' GeneratePath must set the session on Diffuse and Reflect vertices.
                        VC = objRenderSession.Material.ColorMap.Get_Value(objRenderSession)
                        Me.VertexColor = VC * Sample.PDF
                    Case BELSAZO.Ray.RayType.Reflect
                        Dim VC As BELSAZO.Color.ColorF
                        VC = CType(objRenderSession.Material, BELSAZO.Material.Surface).SpecularColorMap.Get_Value(objRenderSession)
                        Me.VertexColor = VC * Sample.PDF
                    Case BELSAZO.Ray.RayType.Direct
                        Me.VertexColor = Me.Color * Sample.PDF
                End Select
                Return VertexColor
            End Function

        End Structure

        ''' <summary>
        ''' Sample-count setting edited in a property grid; Presets and NumSamples keep each other
        ''' in step. Setting Presets maps Low, Medium, High and SuperHigh to 10, 100, 1000 and 10000
        ''' samples. Setting NumSamples clamps the count to 1..10000 and derives the preset back,
        ''' which gives Custom for any other count.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements BELSAZO.Properties.Presets.iPresets

            ''' <summary>
            ''' Goes through the Presets property so the matching count is set too;
            ''' HaltonPresets.Medium gives 100.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets)
                Me.Presets = v_Presets
            End Sub
            ''' <summary>
            ''' The preset argument is replaced by the one derived from v_NumSamples, so (Low, 100)
            ''' ends as Medium and (Medium, 32) ends as Custom. The count is stored without the
            ''' 1..10000 clamp that NumSamples applies.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                m_Presets = v_Presets
                m_NumSamples = v_NumSamples
                m_Presets = GetHaltonPresets()
            End Sub

            Private m_Presets As HaltonPresets
            <System.ComponentModel.Browsable(False), BELSAZO.Properties.PresetsEnum()> _
            Public Property Presets As HaltonPresets
                Get
                    Return m_Presets
                End Get
                Set(ByVal value As HaltonPresets)
                    m_Presets = value
                    ' Custom matches no case, so it keeps whatever count was already stored.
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
                Set(ByVal value As Integer)
                    ' Example: 0 becomes 1, 50000 becomes 10000, and 250 stays 250 and turns the
                    ' preset to Custom.
                    m_NumSamples = Clamp(value, 1, 10000)
                    m_Presets = GetHaltonPresets()
                End Set
            End Property
            ''' <summary>
            ''' Called by the preset editor with an enum value. The integer goes through Presets so
            ''' the count follows, and because this is a value type a new copy carrying both is
            ''' returned.
            ''' </summary>
            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements BELSAZO.Properties.Presets.iPresets.GetPresetsByEnum
                Presets = CInt(v_Valore)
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
            ''' Shows the word Custom followed by the count for every preset, e.g. Custom 100 for
            ''' Medium.
            ''' </summary>
            Public Overrides Function ToString() As String Implements BELSAZO.Properties.Presets.iPresets.ToString
                Return "Custom " & m_NumSamples.ToString
            End Function

            Public MaxVariance As Single
        End Structure

        ''' <summary>
        ''' Custom (-1) marks any count outside the four fixed ones, as returned by
        ''' GetHaltonPresets.
        ''' </summary>
        Public Enum HaltonPresets
            Custom = -1
            Low = 0
            Medium = 1
            High = 2
            SuperHigh = 3
        End Enum

        ''' <summary>
        ''' Pixel reconstruction filter for DrawSamples. None (0) sends each sample to a single
        ''' pixel; the others weight it through the m_arFilter table.
        ''' </summary>
        Public Enum Filters
            None = 0
            CatmullRom = 1
            MitchellNetravali = 2
            Lanczos = 3
        End Enum


#Region " AA.Sampling.RTStatus "

        Private _Status As BELSAZO.Engine.AA.Sampling.RTStatus
        <System.ComponentModel.Browsable(False)> _
        Public Property Status() As BELSAZO.Engine.AA.Sampling.RTStatus
            Get
                Return _Status
            End Get
            Set(ByVal value As BELSAZO.Engine.AA.Sampling.RTStatus)
                _Status = value
            End Set
        End Property

#End Region

        Private _SaveHDRBackUp As Boolean = True
        <System.ComponentModel.Browsable(False)> _
        Public Property SaveHDRBackUp() As Boolean
            Get
                Return _SaveHDRBackUp
            End Get
            Set(ByVal value As Boolean)
                _SaveHDRBackUp = value
            End Set
        End Property

        ''' <summary>
        ''' True only while Precalc traces its tone-mapping bootstrap paths.
        ''' </summary>
        Private m_BootStrap As Boolean = False
        Private _Mutual As Boolean
        Private _Bidirectional As Boolean
        ''' <summary>
        ''' m_MaxSamples is derived from MaxDepth in the MaxDepth setter.
        ''' </summary>
        Private m_MaxDepth As Integer
        Private m_MaxSamples As Integer
        ''' <summary>
        ''' Set in Precalc and used there to refresh and show the direct-light layer.
        ''' </summary>
        Protected m_Viewport As Viewport

        ''' <summary>
        ''' The constructor and Clear share Initialize, so both produce the same defaults.
        ''' </summary>
        Public Sub New()

            Me.Initialize()
        End Sub
        ''' <summary>
        ''' Restores the defaults: Custom sampling, MaxDepth 10, Medium quality (100 samples per
        ''' pixel), the Mitchell-Netravali filter, a fresh status, 10% of the pixels for tone
        ''' mapping and a large-step probability of 0.3. Any failure is rethrown wrapped in
        ''' BELSAZO's exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_Sampling = Sampling.Custom
                Mutual = False
                MaxDepth = 10

                m_Quality = New HaltonPresetsType(HaltonPresets.Medium)
                ' The table must exist before Filter is assigned on the next line, because the
                ' Filter setter fills all 10001 entries through PrecalcFilter.
                ReDim m_arFilter(10000)
                Filter = Filters.MitchellNetravali

                Status = New BELSAZO.Engine.AA.Sampling.RTStatus

                ToneMapPercSamples = 0.1
                LargeProb = 0.3

                Reset()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try

        End Sub

#Region " RenderEngine "

        ''' <summary>
        ''' The base state is cleared first and then this engine's defaults are rebuilt, so any
        ''' settings changed since construction are lost.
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
        ''' Ray errors counted in g_MSRayErrors since the last Precalc, which sets the count back to
        ''' 0.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property MSRayErrors As Integer
            Get
                Return g_MSRayErrors
            End Get
        End Property

#End Region

#Region " AA.BaseAAEngine "

        ''' <summary>
        ''' Only forwards to the base engine; Browsable(False) hides it from the property grid.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property AAEngine() As AA.BaseAAEngine
            Get
                Return MyBase.AAEngine
            End Get
            Set(ByVal value As AA.BaseAAEngine)
                MyBase.AAEngine = value
            End Set
        End Property

#End Region

#Region " Metropolis.MetroEngine "

        ''' <summary>
        ''' These channel overrides return the inherited channel settings unchanged, and
        ''' Browsable(False) hides them from the property grid.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property Diffusion As ChannelAttributes
            Get
                Return m_Diffusion
            End Get
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property Reflection As ChannelAttributes
            Get
                Return m_Reflection
            End Get
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property ReflectionInternal As ChannelAttributes
            Get
                Return m_ReflectionInternal
            End Get
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property Refraction As ChannelAttributes
            Get
                Return m_Refraction
            End Get
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property [Shadows] As ChannelAttributes
            Get
                Return m_Shadows
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property Mutual() As Boolean
            Get
                Return _Mutual
            End Get
            Set(ByVal value As Boolean)
                _Mutual = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property NoCausticByDiffusion() As Boolean
            Get
                Return m_NoCausticByDiffusion
            End Get
            Set(ByVal value As Boolean)
                m_NoCausticByDiffusion = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property AdjustSampleByIntensity() As Boolean
            Get
                Return m_AdjustSampleByIntensity
            End Get
            Set(ByVal value As Boolean)
                m_AdjustSampleByIntensity = value
            End Set
        End Property

        Public Property Bidirectional() As Boolean
            Get
                Return _Bidirectional
            End Get
            Set(ByVal value As Boolean)
                _Bidirectional = value
            End Set
        End Property

        ''' <summary>
        ''' Clamped to 0..100. m_MaxSamples = CInt(depth × 1.25) × 6; for 10, CInt(12.5) rounds to
        ''' the even 12, which gives 72. ScanRaytracing sizes each path to CInt(MaxDepth × 1.25) + 1
        ''' vertices, and Russian roulette starts above 0.75 × MaxDepth.
        ''' </summary>
        Public Overridable Property MaxDepth() As Integer
            Get
                Return Me.m_MaxDepth
            End Get
            Set(ByVal value As Integer)
                Me.m_MaxDepth = Clamp(value, 0, 100)
                m_MaxSamples = CInt(m_MaxDepth * 1.25) * 6
            End Set
        End Property


        ''' <summary>
        ''' Runs once before sampling, in this order: base Precalc, the optional direct-light
        ''' prerender, a Metropolis reset, a bootstrap pass for ToneFactor, a second reset, then the
        ''' sample budget. If the prerender throws or is aborted, the method jumps to Fine and
        ''' leaves the budget fields as they were.
        ''' </summary>
        Public Overrides Sub Precalc(ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters)
            MyBase.Precalc(v_RTParameters)


            ' Per-render counters, read through MSRayErrors and increased by GetMetroSamples.
            g_MSPathWrong = 0
            g_MSRayErrors = 0
            Dim Abort As Boolean = False

            m_Viewport = v_RTParameters.ViewPort
            Dim ViewPort As Viewport = v_RTParameters.ViewPort
            With ViewPort
                Dim area As ClipArea = .ClipArea
                ' Right and Down are lowered by one so the inclusive For loops further down stay
                ' inside the clip area.
                With area
                    .Right -= 1
                    .Down -= 1
                End With

                ' The pixel count is taken in ULong so width × height cannot overflow here.
                Dim NumPixel As ULong = CULng(.ScreenSize.X) * CULng(.ScreenSize.Y)
                Dim TotSamples As Long = 1 * Me.m_Quality.NumSamples

                ' Collected once per render; every diffuse vertex built by GeneratePath loops over
                ' this array in GetDirectLightsSample.
                m_DirectLights = GetDirectLights(v_RTParameters)

                ' Direct-light pass: a separate MonteCarlo engine first renders the image with no
                ' diffuse bounces, reflection, refraction and shadow depth QuickMax(MaxDepth ×
                ' 0.5, 5), and a Halton AA engine using DirectLightNumSamples. Its channels are
                ' kept as the direct-light layer, and ScanRaytracing then drops the light samples
                ' at the first diffuse vertex of each Metropolis path.
                If DirectLightChannel Then
                    Dim myRaytracing As New MonteCarlo

                    myRaytracing.Diffusion.MaxDepth = 0
                    myRaytracing.Reflection.MaxDepth = CInt(QuickMax(Me.m_MaxDepth * 0.5, 5))
                    CType(myRaytracing.Reflection, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(myRaytracing.Reflection, ChannelAttributes_MC).MaxSamples = 3
                    myRaytracing.ReflectionInternal.MaxDepth = CInt(QuickMax(Me.m_MaxDepth * 0.5, 5))
                    CType(myRaytracing.ReflectionInternal, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(myRaytracing.ReflectionInternal, ChannelAttributes_MC).MaxSamples = 3
                    myRaytracing.Refraction.MaxDepth = CInt(QuickMax(Me.m_MaxDepth * 0.5, 5))
                    CType(myRaytracing.Refraction, ChannelAttributes_MC).BounceQuality = 0.1
                    CType(myRaytracing.Refraction, ChannelAttributes_MC).MaxSamples = 3
                    myRaytracing.TransmissionShadow = False
                    myRaytracing.Shadows.MaxDepth = CInt(QuickMax(Me.m_MaxDepth * 0.5, 5))
                    CType(myRaytracing.Shadows, ChannelAttributes_MC).BounceQuality = 0.3
                    CType(myRaytracing.Shadows, ChannelAttributes_MC).MaxSamples = 9
                    Dim aares As New AA.Sampling
                    aares.Quality = New AA.Sampling.HaltonPresetsType(AA.Sampling.HaltonPresets.Custom, DirectLightNumSamples)
                    aares.Type = AA.Sampling.SamplingType.Halton
                    myRaytracing.AAEngine = aares

                    ' The prerender runs synchronously through the scene. An exception is logged,
                    ' sets Abort and turns Rendering off, so the Metropolis stage is skipped.
                    Dim myPersonalRT_Params As New BELSAZO.Scene.RT_Parameters(v_RTParameters, CType(myRaytracing, BaseRenderEngine))
                    Try
                        v_RTParameters.Scene.RunRendering(myPersonalRT_Params, Abort)
                    Catch ex As System.Exception
                        BELSAZO.Exception.Exception.ErrorLog(ex)
                        Abort = True
                        v_RTParameters.Rendering = False
                    End Try

                    If Abort Then GoTo Fine

                    ' Each HDR channel is copied before ResetBuffer clears the buffers, and the
                    ' copies are handed back as the direct-light channels.
                    Dim bfO As New BELSAZO.Drawing.HDR(v_RTParameters.Channels.OpacityChannelHDR)
                    Dim bfD As New BELSAZO.Drawing.HDR(v_RTParameters.Channels.DiffuseChannelHDR)
                    Dim bfS As New BELSAZO.Drawing.HDR(v_RTParameters.Channels.SpecularChannelHDR)
                    Dim bfE As New BELSAZO.Drawing.HDR(v_RTParameters.Channels.EmissionChannelHDR)
                    Dim bfT As New BELSAZO.Drawing.HDR(v_RTParameters.Channels.TransmissionChannelHDR)

                    v_RTParameters.Channels.ResetBuffer(New System.Drawing.Size(v_RTParameters.ViewPort.Width, v_RTParameters.ViewPort.Height), v_RTParameters.BackGroundColor, v_RTParameters.ViewPort.Buffer)
                    v_RTParameters.Channels.SetDirectLightChannels(bfO, bfD, bfS, bfE, bfT)

                    ' Every pixel of the clip area is refreshed with factor 1 so the prerendered
                    ' light shows in the bitmap before Metropolis sampling starts; DoEvents lets
                    ' the UI repaint.
                    With area
                        For y As Integer = .Top To .Down
                            For x As Integer = .Left To .Right
                                m_Viewport.Multichannel.RefreshValue(x, y, 1, 1, False)
                            Next
                        Next
                    End With
                    m_Viewport.Multichannel.ToBitmapBuffer(New Point2D(0, 0), 0)
                    m_Viewport.Get_ImageBuffer()
                    System.Windows.Forms.Application.DoEvents()
                End If
                ' First reset: the chain tables must exist before the bootstrap paths run.
                Me.ResetMetropolis(Me.m_Quality.NumSamples, .ScreenSize.X, .ScreenSize.Y)

                'ON
                m_BootStrap = True
                ' LargeProb is saved here and written back after the bootstrap loop.
                Dim tmpLargeProb As Single = LargeProb

                ToneFactor = 1
                ' Bootstrap size is ToneMapPercSamples of the pixel count; with 0.1 on 640 × 480
                ' that is 30720 paths.
                Dim ToneMapSamples As Integer = CInt(ToneMapPercSamples * NumPixel)
                Dim lum As Single = 0
                Dim v_Samples(2) As BELSAZO.Engine.AA.Sample
                Dim num As Integer = 0
                Dim v_MSampler As New MetroSampler3
                Dim v_RadianceSum As BELSAZO.Color.RTColor = BELSAZO.Color.RTColor.Zero

                ' Each bootstrap path uses a fresh sampler whose screen slots 0 and 1 are preset
                ' to Halton(i, 2, 0) and Halton(i, 3, 0), so positions spread over the image
                ' without a Markov chain. Later sampler values are drawn as the path needs them.
                For i As Integer = 1 To ToneMapSamples

                    Me.ResetPixel()
                    v_MSampler = New MetroSampler3
                    v_RadianceSum = BELSAZO.Color.RTColor.Zero
                    Dim RadianceW As Single = 0
                    ReDim v_Samples(2)
                    Dim Sampler As MetroSampler3 = New MetroSampler3
                    Dim xx As Single = Halton(i, 2, 0)
                    Dim yy As Single = Halton(i, 3, 0)

                    ' Writing the slots and reading them back gives ScanRaytracing the same values
                    ' the sampler holds, as in GetMetroSamples.
                    Sampler.setValues(0, Ray.RayType.Screen, xx)
                    Sampler.setValues(1, Ray.RayType.Screen, yy)
                    Dim tX As Single = Sampler.value(0, Ray.RayType.Screen)
                    Dim tY As Single = Sampler.value(1, Ray.RayType.Screen)
                    Dim v_Position As New PointF2D(tX, tY)
                    v_Position *= v_RTParameters.ViewPort.ScreenSize

                    Dim v_Radiance As BELSAZO.Color.RTColor = Me.ScanRaytracing(v_RTParameters, v_Position.pX, v_Position.pY, Sampler)

                    ' Null results (GeneratePath returned -1) are left out of the average, while
                    ' Zero results still count.
                    If Not v_Radiance.isNull() Then
                        lum += v_Radiance.ToColorF.Luminance()
                        num += 1
                    End If
                Next

                ' ToneFactor = average luminance / samples per pixel × 2. Example: a total
                ' luminance of 5000 over 25000 paths at 100 samples per pixel gives 0.2 / 100 × 2
                ' = 0.004. With no valid path it stays 1.
                If num > 0 Then
                    ToneFactor = lum / num / Me.m_Quality.NumSamples * 2
                End If
                m_BootStrap = False
                LargeProb = tmpLargeProb

                'reinit
                ResetMetropolis(Me.m_Quality.NumSamples, .ScreenSize.X, .ScreenSize.Y)
                ResetPixel()

                ' Progress restarts from zero; the chains themselves start fresh in each
                ' RenderSamples call.
                Status.Reset()
                m_SampleIndex = 0

                ' m_NumSamples is the whole budget, samples per pixel × pixels, e.g. 100 × 307200
                ' = 30,720,000. DrawSamples uses m_DrawingNumPixel to count completed passes.
                m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
                m_NumSamples = CULng(m_Quality.NumSamples) * CULng(m_DrawingNumPixel)
                m_SamplesDone = 0

            End With
Fine:

        End Sub

        ''' <summary>
        ''' Batch size handed out by getNextSamples; the default is 20000.
        ''' </summary>
        Public Property NumSampleRefresh As Integer
            Get
                Return m_NumSampleRefresh
            End Get
            Set(ByVal value As Integer)
                m_NumSampleRefresh = value
            End Set
        End Property

        ''' <summary>
        ''' Hands out placeholder samples at (0,0). Only their count matters, since RenderSamples
        ''' takes positions from the Markov chain. Each batch holds NumSampleRefresh samples except
        ''' the last, which is cut to what remains of m_NumSamples. Example: a budget of 100000, an
        ''' index of 90000 and a batch of 20000 give 10000; once the budget is spent the array is
        ''' empty.
        ''' </summary>
        Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters) As AA.Sample()
            Dim outSamples() As AA.Sample = {}
            Dim ViewPort As Viewport = v_RTParameters.ViewPort
            With ViewPort
                Dim area As ClipArea = .ClipArea
                With area
                    .Right -= 1
                    .Down -= 1
                End With
                Dim NumS As Integer = Me.m_NumSampleRefresh
                If m_SampleIndex + NumS >= m_NumSamples Then
                    NumS = CInt(m_NumSamples - m_SampleIndex)
                    If NumS < 0 Then NumS = 0
                End If
                ' With NumS = 0 this ReDim gives an empty array.
                ReDim outSamples(NumS - 1)
                For i As Integer = 1 To NumS
                    outSamples(i - 1) = New AA.Sample(New PointF2D(0, 0))
                Next
                m_SampleIndex += NumS
            End With
            Return outSamples
        End Function


        Private m_NumSampleRefresh As Integer = 20000


        ''' <summary>
        ''' Splats the results of RenderSamples. With Filter None each sample goes to the pixel
        ''' under its floored position. Otherwise AddValue spreads it using the m_arFilter table and
        ''' the sample's two weights.
        ''' </summary>
        Public Overrides Sub DrawSamples(ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters, ByRef arSamplesIn() As BELSAZO.Engine.AA.Sample, ByRef arSamplesOut() As BELSAZO.Engine.AA.Sample)

            Dim multi As Drawing.Multichannel = v_RTParameters.ViewPort.Multichannel

            For Each s As AA.Sample In arSamplesOut
                If Filter = 0 Then
                    multi.AddValue(CInt(Math.Floor(s.Position.X)), CInt(Math.Floor(s.Position.Y)), s.OriginalColor, 0.5, 1)
                Else
                    multi.AddValue(s.Position.X, s.Position.Y, s.OriginalColor, m_arFilter, s.Weight, s.Weight2)

                End If
            Next
            ' Progress counts input placeholders, not output samples, which matches the budget set
            ' in Precalc.
            m_SamplesDone += arSamplesIn.Count

            ' Rescales the image each time another whole sample per pixel is done, and at the end.
            ' Example: with 1000 pixels and SamplePerPixel 3 it triggers when m_SamplesDone
            ' reaches 4000. tFactor = ToneFactor × budget / done, so with a budget of 100000 and
            ' 50000 done the splatted sums are doubled to stand for the full count.
            If Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= Status.SamplePerPixel + 1 Or m_SamplesDone >= m_NumSamples Then
                Dim SPP As Integer = m_Quality.NumSamples

                Dim tFactor As Single = ToneFactor * (m_NumSamples / m_SamplesDone)
                multi.RefreshAllValues(tFactor, SPP, True)
                Status.IncSamplePerPixel()
            End If

        End Sub

        Private m_DrawingNumPixel As Integer

        ''' <summary>
        ''' Runs one Metropolis step per input sample while Rendering is on. Each step gives an
        ''' old-state sample and a new-state sample. Only those with positive weight are kept, with
        ''' their AA set to 1, and Results is trimmed to the number kept, which is empty when none
        ''' are.
        ''' </summary>
        Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters, ByRef Samples() As BELSAZO.Engine.AA.Sample, ByRef Results() As BELSAZO.Engine.AA.Sample)
            ' Sized for two outputs per input plus one spare entry.
            ReDim Results(Samples.Count * 2)
            Dim outSamples() As AA.Sample = {}
            Dim index As Integer = -1
            ' Chain state lives only for this call: a fresh sampler with luminance 0, so the first
            ' step's old-state sample always has zero weight and is dropped.
            Dim v_MSampler As New MetroSampler3
            Dim v_Position As PointF2D
            Dim v_Radiance As BELSAZO.Color.RTColor = BELSAZO.Color.RTColor.Zero
            Dim v_LumeRadiance As Single = 0
            Dim v_RadianceW As Single = 0


            For i As Integer = 1 To Samples.Count
                If v_RTParameters.Rendering Then
                    ReDim outSamples(2)
                    ' GetMetroSamples fills indices 1 and 2, which the loop below reads.
                    GetMetroSamples(v_RTParameters, outSamples, 0, v_MSampler, v_Position, v_Radiance, v_LumeRadiance, v_RadianceW)
                    For ii As Integer = 1 To 2

                        If outSamples(ii).Weight > 0 Then
                            outSamples(ii).OriginalColor.AA = 1
                            index += 1

                            Results(index) = outSamples(ii)
                        End If
                    Next
                End If
            Next
            ReDim Preserve Results(index)
        End Sub

        ''' <summary>
        ''' Counts placeholders handed out by getNextSamples; m_SamplesDone counts those that come
        ''' back through DrawSamples.
        ''' </summary>
        Private m_SampleIndex As ULong

        ''' <summary>
        ''' Reports the drawn count m_SamplesDone, not the handed-out m_SampleIndex.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property SampleIndex As ULong
            Get
                Return m_SamplesDone
            End Get
        End Property
        ''' <summary>
        ''' Both are set in Precalc; DrawSamples increases m_SamplesDone and compares it with
        ''' m_NumSamples.
        ''' </summary>
        Private m_SamplesDone As ULong
        Private m_NumSamples As ULong
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property SampleNumber As ULong
            Get
                Return m_NumSamples
            End Get
        End Property


#End Region

        ''' <summary>
        ''' Retry limits for BRDF sampling. A failed first draw is retried with RandUnit up to this
        ''' many more times, so 101 tries in all at the default 100.
        ''' </summary>
        Public Property PDFTryDiffuse As Integer = 100
        Public Property PDFTryBRDF As Integer = 100


#Region "DirectLights"
        ''' <summary>
        ''' When True, Precalc prerenders direct light and ScanRaytracing requires a diffuse vertex
        ''' in each path.
        ''' </summary>
        Private _DirectLightChannel As Boolean = False
        Public Property DirectLightChannel As Boolean
            Get
                Return _DirectLightChannel
            End Get
            Set(ByVal value As Boolean)
                _DirectLightChannel = value
            End Set
        End Property
        ''' <summary>
        ''' Sample count for the Halton AA engine of the direct-light prerender.
        ''' </summary>
        Private _DirectLightNumSamples As Integer = 32
        Public Property DirectLightNumSamples As Integer
            Get
                Return _DirectLightNumSamples
            End Get
            Set(ByVal value As Integer)
                _DirectLightNumSamples = value
            End Set
        End Property
        ''' <summary>
        ''' Filled in Precalc by GetDirectLights and indexed by LID.
        ''' </summary>
        Private m_DirectLights() As DirectLight
#End Region

        ''' <summary>
        ''' Samples per pixel, which sets the Metropolis budget and the scale of ToneFactor.
        ''' </summary>
        Protected m_Quality As HaltonPresetsType

        ''' <summary>
        ''' Traces one camera path at screen point X, Y with Sampler and returns its color in one
        ''' RTColor channel, chosen by the first vertex type: diffuse, specular (Reflect),
        ''' environment, or transmission (Refraction). Sampler is cast to MetroSampler3 for
        ''' GeneratePath. Returns Null when GeneratePath gives -1, and Zero when the direct-light
        ''' mode finds no diffuse vertex.
        ''' </summary>
        Public Overrides Function ScanRaytracing(ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As BELSAZO.Sampler = Nothing, Optional ByRef Sampler2 As BELSAZO.Sampler = Nothing) As BELSAZO.Color.RTColor

            Dim v_Ray As Point3D
            Dim v_Org As Point3D
            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, v_Ray, v_Org)
            v_Ray.Normalize()

            Dim RTRay As New Ray(v_Org, v_Ray, Ray.RayType.Screen)
            Dim path() As PathVertex
            ' MaxDepth 10 gives indices 0..12, so 13 vertices; GeneratePath trims the array to the
            ' length it used.
            ReDim path(CInt(MaxDepth * 1.25))

            Dim RL As Integer = GeneratePath(v_RTParameters, RTRay, path, CType(Sampler, MetroSampler3), False, False, False, 0, True)
            Dim tempRadiance As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim Radiance As BELSAZO.Color.RTColor
            If RL >= 0 Then
                If Me.DirectLightChannel Then
                    Dim ok As Boolean = False
                    ' Only the first diffuse vertex loses its light samples; later diffuse
                    ' vertices keep theirs.
                    For j As Integer = 0 To RL
                        If path(j).RType = Ray.RayType.Diffuse Then
                            path(j).DirectVertices.Clear()
                            ok = True
                            Exit For
                        End If
                    Next

                    If Not ok Then
                        RL = -2
                        Return BELSAZO.Color.RTColor.Zero
                    Else
                        If RL < 0 Then
                            Return BELSAZO.Color.RTColor.Zero
                        End If
                    End If
                End If


                GetRTColor(RL, path, tempRadiance)
                Select Case path(0).RType
                    Case BELSAZO.Ray.RayType.Diffuse
                        Radiance = New BELSAZO.Color.RTColor(tempRadiance, BELSAZO.Color.ColorF.Zero, BELSAZO.Color.ColorF.Zero, BELSAZO.Color.ColorF.Zero, path(0).Opacity, 1, 0, BELSAZO.Ray.RayType.Diffuse)
                        Return Radiance
                    Case BELSAZO.Ray.RayType.Reflect
                        Radiance = New BELSAZO.Color.RTColor(BELSAZO.Color.ColorF.Zero, tempRadiance, BELSAZO.Color.ColorF.Zero, BELSAZO.Color.ColorF.Zero, path(0).Opacity, 1, 0, BELSAZO.Ray.RayType.Reflect)
                        Return Radiance
                    Case BELSAZO.Ray.RayType.Refraction

                        ' A refractive first vertex with Zero radiance is stored as NearZero, so
                        ' the result is not Zero.
                        If tempRadiance = BELSAZO.Color.ColorF.Zero Then
                            tempRadiance = BELSAZO.Color.ColorF.NearZero
                        End If
                        Radiance = New BELSAZO.Color.RTColor(BELSAZO.Color.ColorF.Zero, BELSAZO.Color.ColorF.Zero, BELSAZO.Color.ColorF.Zero, tempRadiance, path(0).Opacity, 1, 0, BELSAZO.Ray.RayType.Refraction)
                        Return Radiance
                    Case BELSAZO.Ray.RayType.Environment

                        Radiance = New BELSAZO.Color.RTColor(BELSAZO.Color.ColorF.Zero, BELSAZO.Color.ColorF.Zero, tempRadiance, BELSAZO.Color.ColorF.Zero, path(0).Opacity, 1, 0, BELSAZO.Ray.RayType.Environment)
                        Return Radiance
                End Select

            Else
                If RL = -1 Then
                    Return BELSAZO.Color.RTColor.Null
                ElseIf RL = -2 Then
                    'trovato solo diffuse
                    Return BELSAZO.Color.RTColor.Zero
                Else
                    Return Radiance
                End If
            End If


        End Function

        ''' <summary>
        ''' Folds the path from its last vertex back to the camera. Emission and environment add to
        ''' the running color, diffuse and specular vertices multiply it by their weight, and a
        ''' diffuse vertex first adds its light samples. Example: a diffuse vertex with weight 0.5
        ''' and light samples summing to 0.5, then an environment of 2, gives 0 + 2 = 2, then (2 +
        ''' 0.5) × 0.5 = 1.25.
        ''' </summary>
        Private Sub GetRTColor(ByRef iLength As Integer, ByRef path() As PathVertex, ByRef myColor As BELSAZO.Color.ColorF)

            myColor = BELSAZO.Color.ColorF.Zero

            If iLength >= 0 Then
                Dim tArPass(-1) As PathVertex

                For i As Integer = iLength To 0 Step -1
                    Select Case path(i).RType
                        Case Ray.RayType.Diffuse 'diffuse

                            ' v is a copy, so the weight is computed inline here instead of
                            ' through the cached getVertexColor.
                            For Each v As PathVertex In path(i).DirectVertices
                                myColor += v.Color * v.Sample.PDF
                            Next

                            myColor *= path(i).getVertexColor
                        Case Ray.RayType.Reflect     'specular
                            myColor *= path(i).getVertexColor
                        Case Ray.RayType.Refraction    'refraction
                            ' Inside a transparent object, every refraction vertex except the
                            ' first scales the color by One minus its opacity color; otherwise the
                            ' color passes unchanged.
                            If path(i).objRenderSession Is Nothing = False Then
                                If path(i).objRenderSession.Ray Is Nothing = False Then
                                    If path(i).objRenderSession.Ray.Inside Then
                                        If i > 0 Then
                                            myColor *= BELSAZO.Color.ColorF.One - path(i).Color
                                        Else
                                            myColor = myColor
                                        End If
                                    Else
                                        myColor = myColor
                                    End If
                                End If
                            End If

                        Case Ray.RayType.Direct 'direct
                            myColor += path(i).getVertexColor
                            ' A Zero environment is replaced by NearZero, so a path ending here
                            ' never adds exactly nothing; the Environment case below does the
                            ' same.
                            If path(i).Environment = BELSAZO.Color.ColorF.Zero Then
                                myColor = myColor + BELSAZO.Color.ColorF.NearZero
                            Else
                                myColor = myColor + path(i).Environment
                            End If
                        Case Ray.RayType.Environment 'environment
                            If path(i).Color = BELSAZO.Color.ColorF.Zero Then
                                myColor = myColor + BELSAZO.Color.ColorF.NearZero
                            Else
                                myColor = myColor + path(i).Color
                            End If
                    End Select
                Next

            End If

        End Sub

        ''' <summary>
        ''' Builds a path from RTRay into path(), one vertex per bounce, and returns the last filled
        ''' index or -1. Each bounce intersects the scene, picks one lobe from the sampler, samples
        ''' a direction and moves on. The path ends on a miss, on an emitter seen from a non-diffuse
        ''' ray, on a non-Surface material, on a zero-PDF sample, or when the array is full. The
        ''' force flags override the lobe choice at the first hit only, and v_IDOffset is added to
        ''' every Depth.
        ''' </summary>
        Private Function GeneratePath(ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters, _
                                      ByVal RTRay As Ray, _
                                      ByRef path() As PathVertex, _
                                      ByRef Sampler As MetroSampler3, _
                                      Optional ByVal bForceDiffuse As Boolean = False, _
                                      Optional ByVal bForceSpecular As Boolean = False, _
                                      Optional ByVal bForceTransmission As Boolean = False, _
                                      Optional ByVal v_IDOffset As Integer = 0, _
                                      Optional ByVal v_bFromScanRT As Boolean = False) As Integer

            ' B is the sampler index before this bounce's draws and is saved as oldI.
            Dim B As Integer = Sampler.i
            Dim v_Ray As Ray = RTRay
            Dim oldRay As Ray = Ray.Zero
            path(0).I = Sampler.i
            path(0).Opacity = BELSAZO.Color.ColorF.One

            Dim renderSession As New RenderSession
            Dim RTCol As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Null

            Dim Length As Integer = -1

            ' Length is the vertex being filled. On Exit For it keeps that value; when the loop
            ' completes it ends one past the last index and is clamped after the loop.
            For Length = 0 To path.Length - 1
                Dim RI_IP As New IntersectionPoint
                Dim Material As BELSAZO.Material.BaseMaterial
                B = Sampler.i

                Try
                    RI_IP = v_RTParameters.Scene.CheckIntersection(v_Ray)

                Catch ex As System.Exception
                    ' A failed traversal is logged, and Length steps back so the path ends at the
                    ' previous vertex, or at -1 on the first bounce.
                    Dim TEX As New System.Exception("TRAVERSAL ERROR", ex)
                    BELSAZO.Exception.Exception.ErrorLog(TEX)
                    Length -= 1
                    Exit For
                End Try

                Material = Nothing
                If RI_IP.Instance Is Nothing = False Then
                    Material = RI_IP.Instance.Material
                    ' Instances without a material use the shared default material with its
                    ' ColorMap input set to the instance color, so that default is rewritten on
                    ' every such hit.
                    If Material Is Nothing Then
                        g_DefaultMaterial.ColorMap.InConnection.SetValue(RI_IP.Instance.Color)
                        Material = g_DefaultMaterial
                    End If
                End If

                renderSession = New RenderSession
                renderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, _
                                       RI_IP.Instance, Material, v_Ray, Sampler)

                renderSession.Intersections = RI_IP.IntersectionCount
                ' Depth counts from 1 at the first hit, plus v_IDOffset; Russian roulette in
                ' GetBRDFsCoefficients reads it.
                renderSession.Depth = Length + 1 + v_IDOffset ' Voffset la voglio fissa maxdepth di v_offset
                renderSession.V = v_Ray.D
                renderSession.V.Normalize()
                renderSession.SubIndex = RI_IP.SubIndex
                Ray.AddRay(v_Ray.Type)
                If Length > 0 Then
                    path(Length - 1).Distance = RI_IP.Distance
                End If



                If Not renderSession.Instance Is Nothing Then
                    renderSession.N = RI_IP.N
                    renderSession.N.Normalize()
                    ' NOld keeps the unbumped normal; the specular branch falls back to it.
                    renderSession.NOld = renderSession.N
                    renderSession.P = RI_IP.P
                    RTRay.Length = RI_IP.Distance


                    Dim objMatSurface As BELSAZO.Material.Surface = Nothing
                    objMatSurface = TryCast(Material, BELSAZO.Material.Surface)

                    If Not objMatSurface Is Nothing Then


                        If objMatSurface.BumpMap.Intensity > 0 Then
                            With objMatSurface.BumpMap
                                If .InConnectionLinked Is Nothing = False Then
                                    Dim tBump As Point3D = .Get_Value(renderSession)
                                    renderSession.N += tBump
                                    renderSession.N.Normalize()
                                End If
                            End With
                        End If

                        Dim inside As Boolean = False
                        ' Only for partly transparent surfaces: a hit with N · D > 0 counts as
                        ' outside, otherwise inside is Not Pair(Intersections). When inside, N is
                        ' flipped for the diffuse branch and flipped back before refraction.
                        If objMatSurface.OpacityMap.Intensity < 1 Then
                            If renderSession.N.DOT(renderSession.Ray.D) > 0 Then
                                inside = False
                            Else
                                inside = Not Pair(renderSession.Intersections)
                            End If

                            renderSession.Ray.Inside = inside
                            If inside Then renderSession.N.Invert()
                        End If

                        Dim opacityValue As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Null

                        Dim SpecularColorMapValue As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Null
                        Dim ColorMapValue As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Null

                        Dim CoeffT, CoeffD, CoeffS As Single

                        Dim bD, bS, bT As Boolean

                        ' Chooses at most one of bD, bS and bT from a sampler value; none chosen
                        ' means the surface scatters nothing or Russian roulette cut the path.
                        GetBRDFsCoefficients(objMatSurface, renderSession, CoeffD, CoeffS, opacityValue, CoeffT, bD, bS, bT, ColorMapValue, SpecularColorMapValue)


                        ' Emission is recorded only when neither the previous vertex nor the
                        ' incoming ray is diffuse. Light reached after a diffuse bounce is counted
                        ' instead through the light samples from GetDirectLightsSample.
                        Dim bDirect As Boolean = False
                        If objMatSurface.LightMap.Intensity > 0 Then
                            If Length > 0 Then
                                If path(Length - 1).RType <> BELSAZO.Ray.RayType.Diffuse AndAlso v_Ray.Type <> BELSAZO.Ray.RayType.Diffuse Then
                                    bDirect = True
                                End If
                            Else
                                If v_Ray.Type <> BELSAZO.Ray.RayType.Diffuse Then
                                    bDirect = True
                                End If
                            End If
                        End If

                        ' A force flag replaces another chosen lobe with the forced one, and all
                        ' three flags are cleared after the first hit, so they affect only
                        ' path(0). If no lobe was chosen they change nothing; bForceDiffuse with
                        ' all three False still lets the path end.
                        If bForceDiffuse Then
                            If bS Or bT Then
                                bD = True
                                bS = False
                                bT = False
                            End If
                        End If
                        bForceDiffuse = False

                        If bForceSpecular Then
                            If bT Or bD Then
                                bD = False
                                bS = True
                                bT = False
                            End If
                        End If
                        bForceSpecular = False

                        If bForceTransmission Then
                            If bS Or bD Then
                                bD = False
                                bS = False
                                bT = True
                            End If
                        End If
                        bForceTransmission = False

                        path(Length).Opacity = opacityValue
                        'DIFFUSION
                        If bD Then


                            ' diffDir only gives the session an origin, a view and a ray type for
                            ' the BRDF helper; the real outgoing direction comes from the BRDF
                            ' sample.
                            Dim diffDir As Ray = Ray.GetRayByNewDirection(renderSession, -renderSession.N, Ray.RayType.Diffuse)

                            Dim diffSession As RenderSession = renderSession.Clone
                            diffSession.P = diffDir.O
                            diffSession.V = -(diffDir.D)
                            diffSession.Ray = diffDir
                            Dim brdfSamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, renderSession.N)
                            'ed avvio il brdf in cui ho un direction incidente

                            Get_BrdfDSamples(diffSession, objMatSurface.BRDFD, brdfSamples)
                            path(Length).objRenderSession = renderSession
                            path(Length).Sample = brdfSamples.Samples(0)
                            path(Length).RType = Ray.RayType.Diffuse
                            path(Length).I = Sampler.i
                            ' A positive PDF continues the path and gathers light samples at this
                            ' vertex. Otherwise PathWrong trims the path back to this diffuse
                            ' vertex, which keeps an empty light list.
                            If path(Length).Sample.PDF > 0 Then

                                oldRay = v_Ray
                                v_Ray = Ray.GetRayByNewDirection(diffSession, path(Length).Sample.Sample, Ray.RayType.Diffuse)
                                path(Length).newRay = v_Ray
                                path(Length).oldRay = oldRay
                                path(Length).oldI = B
                                path(Length).cosAltezza = -v_Ray.D.DOT(renderSession.N)

                                path(Length).DirectVertices = Me.GetDirectLightsSample(path(Length))

                            Else
                                path(Length).DirectVertices = New Generic.List(Of PathVertex)
                                PathWrong(Length, path, Sampler)

                                Exit For
                            End If
                        End If

                        ' Undoes the flip made for inside hits, so refraction and specular use the
                        ' normal as it was.
                        If inside Then renderSession.N.Invert()
                        'REFRACTION
                        If bT Then

                            Dim nc As Single = objMatSurface.IORMap.Get_Value(renderSession)


                            Dim refrRay As Ray = Ray.GetRefractionRay(renderSession, nc)


                            ' From outside, the direction is drawn from the BTDF. From inside, the
                            ' exact refracted ray is taken with PDF 1, so no sampler values are
                            ' used there.
                            If renderSession.Ray.Inside = False Then

                                Dim myRenderSessionT As RenderSession = renderSession.Clone
                                If Not myRenderSessionT.Ray.Inside Then
                                    myRenderSessionT.V = -refrRay.D
                                    myRenderSessionT.N = -refrRay.D
                                End If

                                myRenderSessionT.Ray = refrRay

                                Dim brdfSamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, myRenderSessionT.N)

                                Get_BrdfSamples(myRenderSessionT, objMatSurface.BTDF, brdfSamples)

                                path(Length).objRenderSession = renderSession
                                path(Length).Sample = brdfSamples.Samples(0)
                                path(Length).RType = Ray.RayType.Refraction
                                path(Length).Color = opacityValue
                                path(Length).I = Sampler.i
                                If path(Length).Sample.PDF > 0 Then
                                    oldRay = v_Ray
                                    v_Ray = Ray.GetRayByNewDirection(myRenderSessionT, path(Length).Sample.Sample, Ray.RayType.Refraction)
                                    path(Length).newRay = v_Ray
                                    path(Length).oldRay = oldRay
                                    path(Length).oldI = B
                                    path(Length).cosAltezza = -v_Ray.D.DOT(renderSession.N)
                                Else
                                    PathWrong(Length, path, Sampler)
                                    Exit For
                                End If

                            Else

                                path(Length).objRenderSession = renderSession
                                path(Length).Sample = New BELSAZO.BRDF.SampleType(refrRay.D, 1)
                                path(Length).RType = Ray.RayType.Refraction
                                path(Length).I = Sampler.i
                                path(Length).Color = opacityValue
                                oldRay = v_Ray
                                v_Ray = refrRay
                                path(Length).newRay = v_Ray
                                path(Length).oldRay = oldRay
                                path(Length).oldI = B
                                path(Length).cosAltezza = -v_Ray.D.DOT(renderSession.N)
                            End If
                        End If
                        'SPECULAR
                        If bS Then

                            Dim reflRay As Ray = Ray.Reflection(renderSession)
                            ' If the reflection about the bumped normal lies on the positive side
                            ' of the geometric normal NOld, it is recomputed about NOld and N is
                            ' restored afterwards.
                            If reflRay.D.DOT(renderSession.NOld) > 0 Then
                                Dim ntemp As Point3D = renderSession.N
                                renderSession.N = renderSession.NOld
                                reflRay = Ray.Reflection(renderSession)
                                renderSession.N = ntemp
                            End If




                            Dim myRenderSessionS As RenderSession = renderSession.Clone
                            myRenderSessionS.Ray = reflRay


                            Dim brdfSamples As New BELSAZO.Material.Surface.RTBrdfSamples(1, renderSession.N)
                            'ed avvio il brdf in cui ho un direction incidente
                            Get_BrdfSamples(myRenderSessionS, objMatSurface.BRDFS, brdfSamples)

                            path(Length).objRenderSession = renderSession
                            path(Length).Sample = brdfSamples.Samples(0)
                            path(Length).RType = Ray.RayType.Reflect
                            path(Length).I = Sampler.i
                            If path(Length).Sample.PDF > 0 Then
                                oldRay = v_Ray
                                v_Ray = Ray.GetRayByNewDirection(myRenderSessionS, path(Length).Sample.Sample, Ray.RayType.Reflect)
                                path(Length).newRay = v_Ray
                                path(Length).oldRay = oldRay
                                path(Length).oldI = B
                                path(Length).cosAltezza = -v_Ray.D.DOT(renderSession.N)
                            Else
                                PathWrong(Length, path, Sampler)
                                Exit For
                            End If
                        End If

                        ' An emissive hit overwrites this vertex as Environment with the LightMap
                        ' value and ends the path, even if a lobe was just sampled; GetRTColor
                        ' then adds that value.
                        If bDirect Then
                            RTCol = objMatSurface.LightMap.Get_Value(renderSession)

                            path(Length).I = Sampler.i
                            path(Length).objRenderSession = renderSession
                            path(Length).Color = RTCol
                            path(Length).RType = Ray.RayType.Environment
                            Exit For
                        End If

                        ' No lobe and no emission: PathWrong trims back to the last diffuse vertex
                        ' and rewinds the sampler.
                        If Not bD And Not bS And Not bT And Not bDirect Then
                            path(Length).I = Sampler.i
                            PathWrong(Length, path, Sampler)

                            Exit For
                        End If
                    Else
                        ' A hit whose material is not a Surface ends the path with a NearZero
                        ' Direct vertex.
                        path(Length).I = Sampler.i
                        path(Length).Color = BELSAZO.Color.ColorF.NearZero
                        path(Length).RType = Ray.RayType.Direct
                        Exit For
                    End If
                Else

                    ' A miss reads the environment map when its input is linked, and the
                    ' background color otherwise, and ends the path as Environment.
                    If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                        RTCol = v_RTParameters.BackGroundColor
                    Else
                        RTCol = v_RTParameters.Scene.EnvironmentMap.Get_Value(renderSession)
                    End If
                    path(Length).objRenderSession = renderSession
                    path(Length).Color = RTCol
                    path(Length).RType = Ray.RayType.Environment
                    Exit For
                End If

            Next

            ' Only changes anything after a full loop, where Length equals path.Length.
            If Length > path.Length - 1 Then Length = path.Length - 1

            ' Trims the array to Length + 1 vertices; with -1 the array becomes empty.
            ReDim Preserve path(Length)

            Return Length

        End Function

        ''' <summary>
        ''' Sets length to the last diffuse vertex at or before it, or to -1. It then rewinds the
        ''' sampler by Sampler.i - path(length).I, so values drawn after that vertex can be drawn
        ''' again. GeneratePath passes its loop variable, which therefore carries the trimmed index
        ''' out.
        ''' </summary>
        Private Sub PathWrong(ByRef length As Integer, ByVal path() As PathVertex, ByRef Sampler As MetroSampler3)
            Dim t As Integer = -1
            For i As Integer = length To 0 Step -1
                If path(i).RType = Ray.RayType.Diffuse Then
                    t = i
                    Exit For
                End If
            Next
            length = t
            If length >= 0 Then
                Sampler.BackSteps(Sampler.i - path(length).I)
            End If

        End Sub

        ''' <summary>
        ''' Collects every scene object that is visible, renderable and renderable in scanline, and
        ''' has a samplable shape and a Surface material with LightMap intensity above 0. The array
        ''' follows the order of Scene.Objects, and that position is the LID used by
        ''' RT_GetDirectLightSample.
        ''' </summary>
        Private Function GetDirectLights(ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters) As DirectLight()
            Dim Lights As New Generic.List(Of DirectLight)
            For Each i As BELSAZO.Instance.BaseInstance In v_RTParameters.Scene.Objects
                With i
                    If .Visible Then
                        If .CanRender Then
                            If .CanRenderScanline Then
                                If (Not .Shape Is Nothing) Then
                                    If .Shape.CanSample Then
                                        If (Not .Material Is Nothing) AndAlso (TypeOf (.Material) Is BELSAZO.Material.Surface) Then

                                            If CType(.Material, BELSAZO.Material.Surface).LightMap.Intensity > 0 Then

                                                Lights.Add(New DirectLight(i, CType(.Material, BELSAZO.Material.Surface), i.Shape))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next
            Return Lights.ToArray
        End Function


#Region " Get Direct Lights "

        ''' <summary>
        ''' Returns one Direct vertex per light in m_DirectLights order, including lights whose
        ''' color came back Zero. For a lit sample with a shadow ray, PDF becomes the diffuse BRDF
        ''' average at the vertex (V the incoming ray, L toward the light) divided by |N · L|.
        ''' Without a shadow ray or an incoming ray it is 1.
        ''' </summary>
        Private Function GetDirectLightsSample(ByRef DiffuseVertex As PathVertex) As Generic.List(Of PathVertex)
            Dim Vertices As Generic.List(Of PathVertex)
            Vertices = New Generic.List(Of PathVertex)


            ' With no emissive objects the list is empty and the diffuse vertex gathers no direct
            ' light.
            For LID As Integer = 0 To m_DirectLights.Length - 1
                Dim LightVertex As PathVertex = RT_GetDirectLightSample(DiffuseVertex.objRenderSession, LID)
                LightVertex.RType = Ray.RayType.Direct

                If LightVertex.Color <> BELSAZO.Color.ColorF.Zero Then
                    ' The clone is the one changed, so the vertex's own session keeps its V and L.
                    Dim backRenderSession As RenderSession = DiffuseVertex.objRenderSession.Clone


                    If Not LightVertex.newRay Is Nothing Then
                        Dim rD As Point3D = -LightVertex.newRay.D

                        Dim altezza As Single = backRenderSession.N.DOT(rD)

                        If Not DiffuseVertex.oldRay Is Nothing Then
                            backRenderSession.V = DiffuseVertex.oldRay.D
                            backRenderSession.L = rD
                            ' The cast holds because diffuse vertices are only created in
                            ' GeneratePath's Surface branch.
                            Dim bSdir As Single = CType(backRenderSession.Material, BELSAZO.Material.Surface).BRDFD.BRDFS(backRenderSession).Average()
                            LightVertex.Sample.PDF = bSdir / Math.Abs(altezza)
                        Else
                            LightVertex.Sample.PDF = 1

                        End If

                    Else
                        LightVertex.Sample.PDF = 1
                    End If

                End If
                Vertices.Add(LightVertex)
            Next
            Return Vertices
        End Function

#End Region

        ''' <summary>
        ''' Samples one point on light LID and returns a vertex whose Color is the unoccluded,
        ''' distance- and cosine-weighted emission reaching r_RenderSession.P; with Iter = 1 one
        ''' point is taken. Example: shadow 1, both cosines 1, distance 2, area 1 and LightMap 1
        ''' give 1 / (4π × 4) ≈ 0.0199, below the MapValue cap.
        ''' </summary>
        Private Function RT_GetDirectLightSample(ByRef r_RenderSession As RenderSession, _
                                                 Optional LID As Integer = 0) As PathVertex

            Dim LightVertex As PathVertex = Nothing


            With Me.m_DirectLights(LID)
                Dim objInstance As BELSAZO.Instance.BaseInstance = .objInstance, _
                    objMaterial As BELSAZO.Material.Surface = .objMaterial, _
                    objShape As BELSAZO.Shape.BaseShape = .objShape, _
                    myRenderSession As RenderSession = r_RenderSession.Clone
                ' The clone's ray type Direct tags the sampler values drawn for the light point.
                myRenderSession.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)
                Dim Iter As Integer = 1
                Dim ShapeSamples As New BELSAZO.Shape.RTSamples(Iter)
                ' Draws the light point as seen from P; the clone's sampler supplies the values.
                Get_DirectLightSamples(myRenderSession, myRenderSession.P, objInstance, ShapeSamples)

                LightVertex.objRenderSession = myRenderSession
                LightVertex.Sample.PDF = ShapeSamples.Samples(0).PDF
                LightVertex.Sample.Sample = ShapeSamples.Samples(0).Sample

                For j As Integer = 0 To Iter - 1
                    If ShapeSamples.Samples(j).PDF > 0 Then
                        Dim lCheckPoint As Point3D = ShapeSamples.Samples(j).Sample

                        Dim distance As Single = 0
                        Dim newRay As Ray = Ray.GetRayDirectLight(r_RenderSession, lCheckPoint, distance, Ray.RayType.Direct)
                        Dim targetDir As Point3D = newRay.D

                        ' Zero from the shadow test means the light is blocked; no light is added
                        ' and newRay stays unset.
                        Dim lightShadowColor As BELSAZO.Color.ColorF = RT_GetLightShadow(r_RenderSession, objInstance, newRay, distance, r_RenderSession.Depth + 1, True)

                        Dim MapValue As BELSAZO.Color.ColorF

                        If lightShadowColor <> BELSAZO.Color.ColorF.Zero Then
                            LightVertex.newRay = newRay

                            ' The light's map is evaluated at the light point by moving the
                            ' caller's session there for a moment; every field changed is restored
                            ' right after.
                            Dim OLDP As Point3D = r_RenderSession.P
                            Dim OLDN As Point3D = r_RenderSession.N
                            Dim OLDNold As Point3D = r_RenderSession.NOld
                            Dim OldDepth As Integer = r_RenderSession.Depth
                            Dim oldInstance As BELSAZO.Instance.BaseInstance = r_RenderSession.Instance
                            Dim OldMaterial As BELSAZO.Material.BaseMaterial = r_RenderSession.Material

                            r_RenderSession.P = lCheckPoint
                            r_RenderSession.N = ShapeSamples.Samples(j).N
                            r_RenderSession.NOld = r_RenderSession.N
                            r_RenderSession.Depth += 1
                            r_RenderSession.Instance = objInstance
                            MapValue = objMaterial.LightMap.Get_Value(r_RenderSession)

                            r_RenderSession.P = OLDP
                            r_RenderSession.N = OLDN
                            r_RenderSession.NOld = OLDNold
                            r_RenderSession.Depth = OldDepth
                            r_RenderSession.Instance = oldInstance
                            r_RenderSession.Material = OldMaterial

                            ' Converts to the receiver: cosine at the light over 4π d², then the
                            ' cosine at the receiver, then area and emission.
                            lightShadowColor = lightShadowColor * Math.Abs(ShapeSamples.Samples(j).N.DOT(newRay.D)) / CSng(4 * Math.PI * distance * distance)
                            lightShadowColor *= Math.Abs(myRenderSession.N.DOT(newRay.D))
                            lightShadowColor *= objShape.Area(objInstance) * MapValue

                            If lightShadowColor > MapValue Then
                                lightShadowColor = MapValue
                            End If
                        End If
                        LightVertex.Color += lightShadowColor
                    End If
                Next
                ' Averages over Iter samples; with Iter = 1 it is the single value.
                LightVertex.Color /= Iter
            End With
            Return LightVertex
        End Function

        ''' <summary>
        ''' Picks one scattering lobe by comparing a single value u with the energy-preserving
        ''' weights D, S and Tr. Example with D 0.5, S 0.3, Tr 0.1: u = 0.3 gives diffuse, 0.6
        ''' specular, 0.85 transmission and 0.95 none. The chosen weight is set to 1, and TrcSr
        ''' keeps its selection probability for Russian roulette.
        ''' </summary>
        Public Overrides Sub GetBRDFsCoefficients(ByVal objMatSurface As BELSAZO.Material.Surface, ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As BELSAZO.Color.ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As BELSAZO.Color.ColorF, ByRef ColorMapValue As BELSAZO.Color.ColorF)

            Dim Df, Sp, Tr, Cm, Sr As Single
            Dim Scm As BELSAZO.Color.ColorF
            objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, Df, Sp, Tr, Cm, Sr, Scm)
            Dim TrcSr As Single = 0

            Dim Trc As Single = Tr
            ' u comes from the session's sampler, so lobe choices follow the sampler's values; the
            ' roulette below draws RandUnit instead.
            Dim u As Single = r_RenderSession.Sampler.valueNext(Ray.RayType.Dummy)
            If u < D Then

                bD = True
                bS = False
                bT = False

                S = 0
                TrcSr = D

                CoeffT = 0
                D = 1
            ElseIf u < D + S Then
                bD = False
                bS = True
                bT = False

                D = 0
                TrcSr = S

                CoeffT = 0
                S = 1
            ElseIf u < (D + S + Trc) Then

                bD = False
                bS = False
                bT = True

                D = 0
                S = 0
                TrcSr = Trc
                Trc = 1
                CoeffT = Trc
            Else
                bD = False
                bS = False
                bT = False

                D = 0
                S = 0
                CoeffT = 0
                TrcSr = 0

            End If

            'Russian roulette!!!
            If (TrcSr > 0) AndAlso (r_RenderSession.Depth > (Me.MaxDepth * 0.75) Or TrcSr <= 0) Then
                ' Above 0.75 × MaxDepth the lobe probability is scaled by CInt(0.75 × MaxDepth) /
                ' Depth, and the path is cut when RandUnit exceeds the result. With MaxDepth 10
                ' this starts at Depth 8 with the factor 8 / 8 = 1; at Depth 10 a lobe of
                ' probability 0.5 survives when RandUnit is at most 0.4.
                Dim tc As Single = CInt(Me.MaxDepth * 0.75) / r_RenderSession.Depth
                TrcSr *= tc
                If RandUnit() > TrcSr Then
                    bD = False
                    bS = False
                    bT = False

                    D = 0
                    S = 0
                    CoeffT = 0
                    TrcSr = 0

                End If
            End If

        End Sub

        ''' <summary>
        ''' Samples a diffuse direction in the frame y = GetXDir, x = n * y and normal n, with wo
        ''' the local form of -V. The first try reads two sampler values, and up to PDFTryDiffuse
        ''' more tries use RandUnit. The accepted direction is turned into world space and negated,
        ''' and PDF becomes the BRDF average over |cos θ|, e.g. 0.3 / 0.5 = 0.6. All writes go to
        ''' BrdfSamples.Samples(0).
        ''' </summary>
        Protected Overrides Sub Get_BrdfDSamples(ByRef r_RenderSession As BELSAZO.RenderSession, ByVal v_BRDFS As BELSAZO.BRDF.BaseBRDFD, ByRef BrdfSamples As BELSAZO.Material.Surface.RTBrdfSamples)

            Dim n As Point3D = r_RenderSession.N, _
                v As Point3D = -r_RenderSession.V
            Dim i As Integer

            Dim iOld As Point3D = r_RenderSession.Ray.D
            Dim samplePoint As Point3D

            Dim y As Point3D, x As Point3D


            y = v_BRDFS.GetXDir(r_RenderSession)
            x = n * y

            Dim j As Integer = 0

            Dim MS As MetroSampler3 = r_RenderSession.Sampler

            r_RenderSession.wo = Point3D.WorldToLocal(v, y, x, n)

            Dim sv(1) As Single

            Do While j <= PDFTryDiffuse
                '  PATHSAMPLING


                If j = 0 Then
                    sv(0) = MS.valueNext(r_RenderSession.Ray.Type)
                    sv(1) = MS.valueNext(r_RenderSession.Ray.Type)
                Else
                    sv(0) = RandUnit()
                    sv(1) = RandUnit()
                End If

                samplePoint.Y = sv(0)
                samplePoint.Z = sv(1)

                BrdfSamples.Samples(i) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(samplePoint.Y, samplePoint.Z))

                With BrdfSamples.Samples(i)

                    If .PDF > 0 Then

                        .Sample = Point3D.LocalToWorld(.Sample, y, x, n)
                        .Sample = -.Sample

                        Dim cosTheta As Single = n.DOT(.Sample)
                        Dim OldV As Point3D = r_RenderSession.V, OLDL As Point3D = r_RenderSession.L
                        ' The BRDF is evaluated with V set to the incoming ray direction and L to
                        ' the reversed sample, then V and L are restored for the caller.
                        r_RenderSession.V = iOld
                        r_RenderSession.L = .Sample * -1
                        Dim BSdir As Single = v_BRDFS.BRDFS(r_RenderSession).Average()

                        r_RenderSession.V = OldV
                        r_RenderSession.L = OLDL

                        .PDF = BSdir / Math.Abs(cosTheta)

                    Else
                        .PDF = 0
                    End If
                    If .PDF > 0 Then
                        ' When a RandUnit retry succeeds, its two values are written over the
                        ' sampler's last two slots, so replaying the sampler reproduces this
                        ' direction.
                        If j > 0 Then
                            Dim I1 As Integer = MS.i
                            MS.setValues(I1 - 1, Ray.RayType.Diffuse, sv(0))
                            MS.setValues(I1, Ray.RayType.Diffuse, sv(1))
                        End If
                        ' Setting j past the limit ends the loop on the first success.
                        j = PDFTryDiffuse + 1
                    Else
                        j += 1
                    End If
                End With
            Loop
        End Sub

        ''' <summary>
        ''' Uses the same retry and write-back scheme as Get_BrdfDSamples, for the specular and
        ''' transmission lobes. Here the direction is not negated, and the weight is BRDF × |cos θ|
        ''' / pdf, e.g. 0.5 × 0.8 / 2 = 0.2.
        ''' </summary>
        Protected Overrides Sub Get_BrdfSamples(ByRef r_RenderSession As BELSAZO.RenderSession, ByVal v_BRDFS As BELSAZO.BRDF.iBRDFS, ByRef BrdfSamples As BELSAZO.Material.Surface.RTBrdfSamples)

            Dim n As Point3D = r_RenderSession.N, _
                v As Point3D = r_RenderSession.V
            Dim i As Integer

            Dim samplePoint As Point3D

            Dim y As Point3D, x As Point3D


            y = v_BRDFS.GetXDir(r_RenderSession)
            x = n * y

            Dim j As Integer = 0

            Dim MS As MetroSampler3 = r_RenderSession.Sampler

            ' The type is read before sampling so that the write-back uses the same tag as the
            ' draws.
            Dim vtype As Ray.RayType = r_RenderSession.Ray.Type
            r_RenderSession.wo = Point3D.WorldToLocal(v, y, x, n)

            Dim sv(1) As Single

            Do While j <= PDFTryBRDF
                '  PATHSAMPLING


                If j = 0 Then
                    sv(0) = MS.valueNext(r_RenderSession.Ray.Type)
                    sv(1) = MS.valueNext(r_RenderSession.Ray.Type)
                Else
                    sv(0) = RandUnit()
                    sv(1) = RandUnit()
                End If

                samplePoint.Y = sv(0)
                samplePoint.Z = sv(1)

                BrdfSamples.Samples(i) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(samplePoint.Y, samplePoint.Z))

                With BrdfSamples.Samples(i)

                    If .PDF > 0 Then

                        .Sample = Point3D.LocalToWorld(.Sample, y, x, n)

                        Dim cosTheta As Single = n.DOT(.Sample)
                        Dim OldV As Point3D = r_RenderSession.V, OLDL As Point3D = r_RenderSession.L
                        r_RenderSession.V = v
                        r_RenderSession.L = .Sample * -1
                        Dim BSdir As Single = v_BRDFS.BRDFS(r_RenderSession).Average()

                        r_RenderSession.V = OldV
                        r_RenderSession.L = OLDL

                        .PDF = BSdir * Math.Abs(cosTheta) / .PDF

                    Else
                        .PDF = 0
                    End If
                    If .PDF > 0 Then
                        If j > 0 Then
                            Dim I1 As Integer = MS.i
                            MS.setValues(I1 - 1, vtype, sv(0))
                            MS.setValues(I1, vtype, sv(1))
                        End If
                        j = PDFTryBRDF + 1
                    Else
                        j += 1
                    End If
                End With
            Loop
        End Sub

        ''' <summary>
        ''' Draws light points on objLightInstance, one per ShapeSamples entry. A point is kept when
        ''' its normal dotted with the direction toward Get_OriginPoint(Origin) is at least a
        ''' RandUnit draw; a dot of 0.7, for example, passes when the draw is 0.7 or less. Kept
        ''' points are transformed to world space and stored with PDF 1.
        ''' </summary>
        Protected Overrides Sub Get_DirectLightSamples(ByRef r_RenderSession As BELSAZO.RenderSession, ByVal Origin As Point3D, ByVal objLightInstance As BELSAZO.Instance.BaseInstance, ByRef ShapeSamples As BELSAZO.Shape.RTSamples)
            Dim i As Integer
            Dim sv(1) As Single
            Dim MS As MetroSampler3 = r_RenderSession.Sampler
            Dim L1 As Integer = ShapeSamples.SampleNumber

            Dim ptSobj As Point3D = objLightInstance.Get_OriginPoint(Origin)
            Dim j As Integer = 0
            For i = 0 To L1 - 1
                j = 0
                ' Up to PDFTryDirect + 1 tries. The first reads the sampler when one exists, and
                ' the later ones use RandUnit.
                Do While j <= PDFTryDirect

                    If j = 0 And Not MS Is Nothing Then
                        sv(0) = MS.valueNext(r_RenderSession.Ray.Type)
                        sv(1) = MS.valueNext(r_RenderSession.Ray.Type)
                    Else
                        sv(0) = RandUnit()
                        sv(1) = RandUnit()
                    End If

                    Dim v_Pt As Point3D, v_N As Point3D
                    objLightInstance.Shape.Sample(New PointF2D(sv(0), sv(1)), v_N, v_Pt, objLightInstance, New BELSAZO.Shape.SampleType)

                    Dim dist1 As Point3D = ptSobj - v_Pt
                    dist1.Normalize()
                    If v_N.DOT(dist1) < RandUnit() Then
                        ' After the last rejected try, a point is found from the direction toward
                        ' the origin point. It is jittered by up to ±0.05 per coordinate and
                        ' wrapped into 0..1 (0.98 + 0.04 becomes 0.02), then written to the
                        ' sampler and stored without the facing test.
                        If j >= PDFTryDirect Then
                            Dim newP2D As PointF2D
                            objLightInstance.Shape.SampleByDirection(ptSobj.NormalizeFun(), objLightInstance, v_N, v_Pt, newP2D)
                            sv(0) = newP2D.X
                            sv(1) = newP2D.Y
                            sv(0) += If(RandUnit() > 0.5, 1, -1) * (RandUnit() * 0.05)
                            If sv(0) < 0 Then
                                sv(0) += 1
                            End If
                            If sv(0) > 1 Then
                                sv(0) -= 1
                            End If
                            sv(1) += If(RandUnit() > 0.5, 1, -1) * (RandUnit() * 0.05)
                            If sv(1) < 0 Then
                                sv(1) += 1
                            End If
                            If sv(1) > 1 Then
                                sv(1) -= 1
                            End If

                            Dim I1 As Integer = MS.i
                            MS.setValues(I1 - 1, Ray.RayType.Direct, sv(0))
                            MS.setValues(I1, Ray.RayType.Direct, sv(1))

                            objLightInstance.Shape.Sample(New PointF2D(sv(0), sv(1)), v_N, v_Pt, objLightInstance, New BELSAZO.Shape.SampleType)
                            v_Pt = objLightInstance.Get_TransformPoint(v_Pt)
                            v_N = objLightInstance.Get_TransformNormal(v_N)

                            ShapeSamples.Samples(i) = New BELSAZO.Shape.SampleType(v_Pt, v_N, 1)

                        End If
                        j += 1
                    Else
                        v_Pt = objLightInstance.Get_TransformPoint(v_Pt)
                        v_N = objLightInstance.Get_TransformNormal(v_N)
                        ' A retry that succeeds overwrites the sampler's last two slots so the
                        ' path can be replayed.
                        If j > 0 And Not MS Is Nothing Then
                            Dim I1 As Integer = MS.i
                            MS.setValues(I1 - 1, Ray.RayType.Direct, sv(0))
                            MS.setValues(I1, Ray.RayType.Direct, sv(1))
                        End If
                        j = PDFTryDirect + 1
                        ShapeSamples.Samples(i) = New BELSAZO.Shape.SampleType(v_Pt, v_N, 1)
                    End If
                Loop
            Next

        End Sub

        ''' <summary>
        ''' Random source for inherited code: the session's sampler when one is set, so the draw is
        ''' tagged with the ray type, and RandUnit otherwise.
        ''' </summary>
        Protected Overrides Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            If Not r_RenderSession.Sampler Is Nothing Then
                Return r_RenderSession.Sampler.valueNext(r_RenderSession.Ray.Type)
            Else
                Return RandUnit()
            End If
        End Function


        ''' <summary>
        ''' Luminance scale set by the bootstrap pass in Precalc and applied in DrawSamples.
        ''' </summary>
        Public Property ToneFactor As Single
        ''' <summary>
        ''' Fraction of the pixel count traced in the bootstrap pass, 0.1 by default.
        ''' </summary>
        Public Property ToneMapPercSamples As Single
        ''' <summary>
        ''' Probability that a Metropolis step drops the chain state and draws a fresh sampler, 0.3
        ''' by default.
        ''' </summary>
        Public Property LargeProb As Single
        Public Sub ResetPixel()

        End Sub

        ''' <summary>
        ''' Chain bookkeeping set by ResetMetropolis: a shuffled list of pixel indices with an
        ''' offset into it, the image size, the large-step rate and a counter.
        ''' </summary>
        Private largeStepPixelNum() As Integer
        Private pixelNumOffset As Integer
        Private width As Integer
        Private height As Integer
        Private largeStepRate As Integer
        Private largeTimes As Integer
        ''' <summary>
        ''' Rebuilds the pixel list 0..width × height - 1, shuffles it through Shuffle, and resets
        ''' the offset and counter. Precalc passes the samples per pixel as v_largeStepRate.
        ''' </summary>
        Public Sub ResetMetropolis(ByVal v_largeStepRate As Integer, ByVal v_width As Integer, _
                            ByVal v_height As Integer)

            largeStepRate = v_largeStepRate

            ReDim largeStepPixelNum(v_width * v_height - 1)

            For i = 0 To largeStepPixelNum.Length - 1
                largeStepPixelNum(i) = i
            Next

            Shuffle(Of Integer)(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)
            pixelNumOffset = 0
            width = v_width
            height = v_height
            largeTimes = 1
        End Sub

        ''' <summary>
        ''' The type converter and editor let the property grid show presets. A new value takes
        ''' effect at the next Precalc, which reads NumSamples.
        ''' </summary>
        <System.ComponentModel.TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter)), _
         System.ComponentModel.Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property Quality As HaltonPresetsType
            Get
                Return m_Quality
            End Get
            Set(ByVal value As HaltonPresetsType)
                m_Quality = value
            End Set
        End Property


        ''' <summary>
        ''' One Metropolis step in sample space. With probability LargeProb a fresh sampler is
        ''' drawn, otherwise the current one is mutated by next(). Both states are splatted,
        ''' weighted by acceptance: the current one by (1 - fact) / its luminance and the proposal
        ''' by fact / its luminance, where fact = QuickMin(1, new / old). Example: old 2 and new 1
        ''' give fact 0.5, weights 0.25 and 0.5, and acceptance half the time. Samples needs indices
        ''' 1 and 2, and the return value is always True.
        ''' </summary>
        Private Function GetMetroSamples(ByVal v_RTParameters As BELSAZO.Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByVal NumGeneratedSamples As Integer, ByRef v_Sample As MetroSampler3, _
                                           ByRef v_Position As BELSAZO.PointF2D, ByRef v_Radiance As BELSAZO.Color.RTColor, ByRef v_LumeRadiance As Single, ByRef v_RadianceW As Single) As Boolean

            Dim largeStepProb As Single = LargeProb
            Dim largeStep As Boolean = RandUnit() < largeStepProb

            Dim PathType As BELSAZO.Ray.RayType = v_Sample.FirstType
            Dim id As Integer = v_Sample.FirstObjectID

            Dim newSample As MetroSampler3 = If(largeStep, New MetroSampler3(), v_Sample.next())
            Dim newSamplef As New MetroSampler3(newSample, -1)
            ' The proposal takes the current FirstType and FirstObjectID before tracing.
            newSample.Large = largeStep
            newSample.FirstType = PathType
            newSample.FirstObjectID = id
            ' Sampler slots 0 and 1 hold the screen position in 0..1, which is then scaled by
            ' ScreenSize.
            Dim tX As Single = newSample.value(0, Ray.RayType.Screen)
            Dim tY As Single = newSample.value(1, Ray.RayType.Screen)

            Dim newPosition As BELSAZO.PointF2D = New BELSAZO.PointF2D(tX, tY)
            newPosition *= v_RTParameters.ViewPort.ScreenSize

            Dim newRadiance As BELSAZO.Color.RTColor = Me.ScanRaytracing(v_RTParameters, newPosition.pX, newPosition.pY, newSample)

            ' A result whose diffuse red is -1 is counted in g_MSPathWrong.
            If newRadiance.DiffuseChannel.R = -1 Then
                g_MSPathWrong += 1
            End If


            Dim newLumeRad As Single = newRadiance.ToColorF.Luminance()
            Dim fact As Single = QuickMin(1, newLumeRad / v_LumeRadiance)


            ' The current state gets weight only when it had positive luminance and the proposal
            ' is not certain to be accepted.
            If v_LumeRadiance > 0 And fact < 1 Then
                Dim wmulti As Single = (1 / v_LumeRadiance * (1 - fact))
                Samples(1) = New AA.Sample(v_Position, v_Radiance, wmulti, (1 - fact), BELSAZO.Color.RTColor.Zero)
            Else
                Samples(1) = BELSAZO.Engine.AA.Sample.Zero
            End If


            If newLumeRad > 0 Then
                Dim wmulti As Single = (1 / newLumeRad * fact)
                Samples(2) = New AA.Sample(newPosition, newRadiance, wmulti, fact, BELSAZO.Color.RTColor.Zero)
            Else
                Samples(2) = BELSAZO.Engine.AA.Sample.Zero
            End If

            ' Acceptance copies the proposal into a new sampler. Rejection keeps the old values
            ' but takes the proposal's FirstType, FirstObjectID and Large flag.
            If RandUnit() < fact Then
                v_Sample = New MetroSampler3(newSample, -1)
                v_Position = newPosition
                v_Radiance = newRadiance
                v_LumeRadiance = newLumeRad
            Else
                v_Sample.FirstType = newSample.FirstType
                v_Sample.FirstObjectID = newSample.FirstObjectID
                v_Sample.Large = newSample.Large
            End If


            Return True

        End Function

        Protected m_Filter As Filters
        <System.ComponentModel.Browsable(False)>
        Public Property Filter() As Filters
            Get
                Return m_Filter
            End Get
            Set(ByVal value As Filters)
                ' Changing the filter rebuilds the whole lookup table at once.
                m_Filter = value
                PrecalcFilter()
            End Set
        End Property

        ''' <summary>
        ''' 10001 filter weights for distances 0..1 in steps of 1/10000, allocated in Initialize.
        ''' </summary>
        Public m_arFilter() As Single

        ''' <summary>
        ''' Entry i holds ApplyFilters(i / 10000). The filters double this value, so the table
        ''' covers filter arguments 0..2.
        ''' </summary>
        Private Sub PrecalcFilter()
            For i As Integer = 0 To 10000
                m_arFilter(i) = Me.ApplyFilters(i / 10000)
            Next
        End Sub

        ''' <summary>
        ''' Evaluates the chosen kernel for an input in 0..1 after scaling it to 0..2. Catmull-Rom
        ''' gives 1 at 0 and 0 at 1 and 2. Mitchell-Netravali is the cubic with B = C = 1/3: 16/3 /
        ''' 6 ≈ 0.889 at 0, 1/18 ≈ 0.056 at 1 and 0 at 2. None gives 1, and any value no branch
        ''' catches returns 0.
        ''' </summary>
        Private Function ApplyFilters(ByVal X As Single) As Single
            Select Case m_Filter
                Case Filters.CatmullRom
                    X *= 2
                    ' PrecalcFilter never passes an X below 0, so the negative branches are not
                    ' reached from there; at X = 2 no branch matches and the function returns 0.
                    If X < -2 Then
                        Return 0
                    ElseIf X < -1 Then
                        Return 1 / 2 * (4 + X * (8 + X * (5 + X)))
                    ElseIf X < 0 Then
                        Return 1 / 2 * (2 + X * X * (-5 - 3 * X))
                    ElseIf X < 1 Then
                        Return 1 / 2 * (2 + X * X * (-5 + 3 * X))
                    ElseIf X < 2 Then
                        Return 1 / 2 * (4 + X * (-8 + X * (5 - X)))
                    End If
                Case Filters.MitchellNetravali
                    X *= 2
                    ' Outer piece for 1 < X ≤ 2 and inner piece for 0 ≤ X ≤ 1; both give 1/18 at X
                    ' = 1.
                    If X > 1 Then
                        Return (-7.0F / 3 * X * X * X + 12 * X * X - 20 * X + 32.0F / 3) * (1 / 6)

                    Else
                        Return (7 * X * X * X - 12 * X * X + 16.0F / 3) * (1 / 6)
                    End If
                Case Filters.Lanczos
                    X *= 2
                    ' Returns the limit value 1 at X = 0, which avoids 0 / 0. Elsewhere the result
                    ' is sin(X)/X times sin(X/3)/(X/3).
                    If X = 0 Then Return 1
                    ' SC is the window term with lobe width 3; at X = 2 the result is about 0.455
                    ' × 0.928 ≈ 0.422.
                    Dim SC As Single = Math.Sin(X / 3) / (X / 3)

                    Return CSng(Math.Sin(X) / X) * SC
                Case Filters.None
                    Return 1
            End Select
            Return 0
        End Function


#Region "Save / Load"

        ''' <summary>
        ''' Registers two schema sets for loading. The first is MonteCarlo v1.3 with its inner
        ''' schemas, read through BELSAZO.Resources.Schemas. The second is MonteCarlo v1.2 with no
        ''' resource manager and the BaseRenderEngine v1.0 and RayTracing v1.1 inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As Generic.List(Of XML.SchemaType))
            Dim mySchemas As XML.SchemaType
            mySchemas = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, "")

            mySchemas.InnerSchemas = New Generic.List(Of XML.SchemaType)
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
            Schemas.Add(mySchemas)

            mySchemas = New XML.SchemaType("BELSAZO.Engine.Render.MonteCarlo", "Schemas/BELSAZO.Engine.Render.MonteCarlo.v1.2.xsd", Nothing, 1.2, "")
            mySchemas.InnerSchemas = New Generic.List(Of XML.SchemaType)
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))
            mySchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(mySchemas)

        End Sub


        ''' <summary>
        ''' Delegates entirely to the base class; nothing specific to this engine is added here.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

        End Sub

        ''' <summary>
        ''' Delegates entirely to the base class, mirroring WriteAttributes.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            MyBase.ReadAttributes(Attributes)

        End Sub

#End Region

    End Class

End Namespace
