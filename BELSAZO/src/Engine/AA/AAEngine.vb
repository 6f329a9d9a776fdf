' Two anti-aliasing engines derived from BaseAAEngine. Simple places a fixed pattern of four or
' five sub-pixel samples around each pixel it is given. Sampling spreads a budget of samples over
' the whole screen, using Halton bases 2 and 3 or random points. In Sampling, PrecalcSamples must
' run first to set the planned total and reset the counters. After that, getNextSamples hands out
' batches of screen positions, GetAASamples traces one of them, and DrawSamples adds results
' through a precomputed filter table and rescales the image after each completed pass. Both
' classes save their settings as XML attributes and register their schemas in SetSchemas.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Linq

Namespace Engine.AA

    ''' <summary>
    ''' Fixed-pattern supersampling: every pixel gets a 2×2 grid of offsets, and the AA5 mode adds a
    ''' centre sample.
    ''' </summary>
    Public Class Simple
        Inherits BaseAAEngine

#Region "Declarations"
        ''' <summary>
        ''' Selects the pattern. Initialize resets it to AA4, so Clear discards any earlier choice.
        ''' </summary>
        Protected m_SimpleType As SimpleTypeEnum
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Empty constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Initialize()
        End Sub

#End Region

#Region "Functions"
        ''' <summary>
        ''' Sets the defaults. The constructor and Clear both call it, so they leave the same state;
        ''' any failure is rethrown wrapped in the project's own Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_SimpleType = SimpleTypeEnum.AA4

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()

            Try
                ' Base state is cleared first, then this class's defaults are restored.
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        Public Property SimpleType() As SimpleTypeEnum
            Get
                Return m_SimpleType
            End Get
            Set(value As SimpleTypeEnum)
                m_SimpleType = value
            End Set
        End Property

#Region "IAAEngine implementation"
        ''' <summary>
        ''' Gives the sample count for the current pattern: 4 for AA4 and 5 for AA5. Any other value
        ''' leaves the function result at its default of 0.
        ''' </summary>
        Friend Overrides Function GetMaxSamples() As Integer
            Select Case m_SimpleType
                Case SimpleTypeEnum.AA4
                    GetMaxSamples = 4
                Case SimpleTypeEnum.AA5
                    GetMaxSamples = 5
            End Select
        End Function

        ''' <summary>
        ''' Fills Samples with the pattern for one pixel and returns how many were written. Samples
        ''' are produced only when NumGeneratedSamples is 0; later calls return 0 and add nothing.
        ''' Samples is reallocated here, so the array the caller passed in is replaced.
        ''' </summary>
        Public Overrides Function GetAASamples(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Pixel As Sample, ByRef Samples() As Sample, ByVal NumGeneratedSamples As Integer) As Integer
            If NumGeneratedSamples > 0 Then
                Return 0
            End If

            Dim x As Single, y As Single
            Dim i As Integer, j As Integer

            ' Only indices 1 and 2 are used; index 0 stays 0 and is never read, which is why the
            ' loops run 1 To 2.
            Dim vXOffset(2) As Single

            Dim arrIndex As Integer = 0

            Select Case m_SimpleType
                Case SimpleTypeEnum.AA4
                    ReDim Samples(3)
                    ' Offsets of ±0.25. For example, pixel (10, 20) gives (9.75, 19.75), (9.75,
                    ' 20.25), (10.25, 19.75) and (10.25, 20.25).
                    vXOffset(1) = -1 / 4
                    vXOffset(2) = 1 / 4
                    arrIndex = 4

                Case SimpleTypeEnum.AA5
                    ReDim Samples(4)
                    ' AA5 spreads the grid wider, to ±0.35, and leaves index 4 free for the centre
                    ' sample added after the loops.
                    vXOffset(1) = -0.35
                    vXOffset(2) = 0.35
                    arrIndex = 5
            End Select

            x = Pixel.Position.X
            y = Pixel.Position.Y

            ' Starts at -1 so the first increment writes index 0. The outer loop fixes X and the
            ' inner loop varies Y, so indices 0 to 3 hold (−,−), (−,+), (+,−) and (+,+).
            Dim sampleIdx As Integer = -1
            For i = 1 To 2
                Dim SuperX As Single = x + vXOffset(i)
                For j = 1 To 2
                    Dim SuperY As Single = y + vXOffset(j)
                    sampleIdx += 1
                    Samples(sampleIdx) = New Sample(New PointF2D(SuperX, SuperY))
                Next
            Next
            If m_SimpleType = SimpleTypeEnum.AA5 Then
                ' The centre sample goes last and is built with 2 as its extra constructor
                ' argument, unlike the four grid samples.
                Samples(4) = New Sample(New PointF2D(x, y), 2)
            End If

            ' Equals the number of filled entries, 4 or 5, which matches GetMaxSamples.
            Return arrIndex
        End Function

#End Region


#End Region

#Region "SettingsSerializable"
        ''' <summary>
        ''' Adds one schema entry for this class. The schemas for its element, engine connection,
        ''' base node, connections and base AA engine are nested inside it.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim objSchema As New XML.SchemaType("BELSAZO.Engine.AA.Simple", "Schemas/BELSAZO.Engine.AA.Simple.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "")
            objSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.AA.BaseAAEngine", "Schemas/BELSAZO.Engine.AA.BaseAAEngine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schemas.Add(objSchema)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            ' Writes the enum name, for example "AA5", which ReadAttributes parses back by name.
            Attributes.Add(New XML.Attribute("type", m_SimpleType.ToString))
        End Sub
        ''' <summary>
        ''' Reads this class's attribute before delegating to the base class. The type value is read
        ''' only when Contains returns False for it. Enum.Parse here is case-sensitive and throws on
        ''' a name that is not in SimpleTypeEnum.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim strValue As String

            If Not Attributes.Contains("type") Then
                strValue = Attributes.Read("type", False)
                If strValue IsNot Nothing Then
                    m_SimpleType = [Enum].Parse(GetType(SimpleTypeEnum), strValue, False)
                End If
            End If
            MyBase.ReadAttributes(Attributes)

        End Sub

#End Region

        ''' <summary>
        ''' AA4 = 0 and AA5 = 1. Values are saved by name, so renaming a member stops saved settings
        ''' from being read.
        ''' </summary>
        Public Enum SimpleTypeEnum
            AA4
            AA5
        End Enum

    End Class


    ''' <summary>
    ''' Progressive whole-screen sampling: samples are placed over the full screen rather than pixel
    ''' by pixel, added into a multichannel buffer through a filter table, and the image is rescaled
    ''' each time another sample-per-pixel pass is reached.
    ''' </summary>
    Public Class Sampling
        Inherits BaseAAEngine

#Region "Declarations"
        Protected m_Quality As HaltonPresetsType
        Protected m_Filter As Filters

        ''' <summary>
        ''' Filter weights for distances 0 to 1 in steps of 1/10000, giving 10001 entries.
        ''' PrecalcFilter rebuilds the table whenever Filter is set, and DrawSamples passes it to
        ''' the multichannel buffer.
        ''' </summary>
        Public m_arFilter() As Single

        Private m_BootStrap As Boolean

        ''' <summary>
        ''' Numero di campioni totali effettuati
        ''' </summary>
        ''' <remarks></remarks>
        Private m_NumSamples As ULong

        ''' <summary>
        ''' PrecalcSamples sets this to 2 divided by the samples per pixel. DrawSamples scales it
        ''' into the factor passed to RefreshAllValues.
        ''' </summary>
        Private _ToneFactor As Single
        Private _ToneMapSamples As Integer

        ''' <summary>
        ''' After PrecalcSamples, holds every pixel index from 0 to pixel count − 1, passed through
        ''' Shuffle.
        ''' </summary>
        Private largeStepPixelNum() As Integer
#End Region


#Region "Structure"
        ''' <summary>
        ''' Pairs a named quality preset with a per-pixel sample count, and keeps the preset
        ''' consistent with the count. Counts 10, 100, 1000 and 10000 map to Low, Medium, High and
        ''' SuperHigh; any other count maps to Custom.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements Properties.Presets.iPresets

            Private m_Presets As HaltonPresets
            Private m_NumSamples As Integer
            Public MaxVariance As Single


            ''' <summary>
            ''' Goes through the Presets setter, so a named preset also sets its sample count.
            ''' Custom leaves the count at its default of 0.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets)
                Me.Presets = v_Presets
            End Sub

            ''' <summary>
            ''' The preset argument is overwritten by the preset derived from the count, so New(Low,
            ''' 100) yields Medium. The count is stored as given, without the bounds applied by the
            ''' NumSamples setter.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_NumSamples As Integer)
                m_Presets = v_Presets
                m_NumSamples = v_NumSamples

                m_Presets = GetHaltonPresets()
            End Sub


            <Browsable(False)>
            <Properties.PresetsEnum()>
            Property Presets() As HaltonPresets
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
                        ' Custom keeps the current count.
                        Case HaltonPresets.Custom
                            'Gestito a seconda del tipo di numsamples
                    End Select
                End Set
            End Property

            Property NumSamples() As Integer
                Get
                    Return m_NumSamples
                End Get
                Set(ByVal value As Integer)
                    ' The value goes through modCommons.Clamp with bounds 1 and 10000, then the
                    ' preset is derived again from the result, so 250 gives Custom.
                    m_NumSamples = modCommons.Clamp(value, 1, 10000)

                    m_Presets = GetHaltonPresets() 'Imposta il tipo di qualitá
                End Set
            End Property


            ''' <summary>
            ''' Applies the chosen preset to this value and returns a new value built from the
            ''' result. Choosing Custom keeps the current count, and the result comes back as Custom
            ''' only if that count is not one of the four named counts; a count of 100 yields
            ''' Medium.
            ''' </summary>
            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
                Me.Presets = v_Valore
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
            ''' Always starts with "Custom", whatever the preset; Medium gives "Custom 100".
            ''' </summary>
            Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
                Return "Custom " & m_NumSamples.ToString
            End Function

        End Structure

        ''' <summary>
        ''' Counts how many full sample-per-pixel passes DrawSamples has completed. That count
        ''' decides when the next tone refresh happens.
        ''' </summary>
        Public Class RTStatus
            Private m_SamplePerPixel As Integer

            Public Sub New()
            End Sub

            Public ReadOnly Property SamplePerPixel() As Integer
                Get
                    Return m_SamplePerPixel
                End Get
            End Property

            Public Sub Reset()
                m_SamplePerPixel = 0
            End Sub

            Public Sub IncSamplePerPixel()
                ' Interlocked makes the increment atomic even when it is called from several
                ' threads; Reset is a plain assignment.
                Threading.Interlocked.Increment(m_SamplePerPixel)
            End Sub
        End Class
#End Region

#Region "Enums"
        Public Enum Filters
            None = 0
            CatmullRom = 1
            MitchellNetravali = 2
            Lanczos = 3
        End Enum

        ''' <summary>
        ''' Custom is -1, so the named presets run from Low = 0 to SuperHigh = 3.
        ''' </summary>
        Public Enum HaltonPresets
            Custom = -1
            Low
            Medium
            High
            SuperHigh
        End Enum

        Public Enum SamplingType
            Halton
            Random
        End Enum
#End Region

#Region "Property"

        ''' <summary>
        ''' Quality of AA
        ''' </summary>
        ''' <remarks></remarks>
        <TypeConverter(GetType(Properties.Presets.PresetsConverter)), Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property Quality() As HaltonPresetsType
            Get
                ' The structure is returned by value, so changing a field of the result leaves
                ' m_Quality untouched; assign the whole value back instead.
                Return m_Quality
            End Get
            Set(ByVal value As HaltonPresetsType)
                m_Quality = value
            End Set
        End Property

        ''' <summary>
        ''' Filter used for AA
        ''' </summary>
        <Browsable(True)>
        Public Property Filter() As Filters
            Get
                Return m_Filter
            End Get
            Set(ByVal value As Filters)
                m_Filter = value
                ' DrawSamples reads m_arFilter directly, so the table is recomputed here. The
                ' array must already be allocated, which is why Initialize sizes it before setting
                ' Filter.
                PrecalcFilter() 'Precalcola tabella
            End Set
        End Property

        Public Property Type() As SamplingType

        <Browsable(False)>
        Public Property Status() As RTStatus

        Friend Overrides Function GetMaxSamples() As Integer
            ' One sample per call, because GetAASamples traces a single ray for the pixel it
            ' receives.
            Return 1
        End Function

        ''' <summary>
        ''' Represent a count of taken samples
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property SampleNumber() As ULong
            Get
                ' Total samples planned for the render: the per-pixel count multiplied by the
                ' screen's pixel count, set by PrecalcSamples.
                Return m_NumSamples
            End Get
        End Property

        ''' <summary>
        ''' Indicate a factor to divide the final color 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ToneFactor() As Single
            Get
                Return _ToneFactor
            End Get
            Set(ByVal value As Single)
                _ToneFactor = value
            End Set
        End Property

        ''' <summary>
        ''' Indicate the number of SPP between two toneFactor calculate
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ToneMapSamples() As Integer
            Get
                Return _ToneMapSamples
            End Get
            Set(ByVal value As Integer)
                _ToneMapSamples = value
            End Set
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Empty constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Initialize()
        End Sub

#End Region

#Region "Functions"

        Private Sub Initialize()
            Try
                ' Medium gives 100 samples per pixel by default.
                m_Quality = New HaltonPresetsType(HaltonPresets.Medium)
                ' Allocated before the Filter assignment below, because the Filter setter fills
                ' this array at once. An upper bound of 10000 gives the 10001 slots that
                ' PrecalcFilter writes.
                ReDim m_arFilter(10000)
                Filter = Filters.MitchellNetravali
                ToneMapSamples = 10000

                Status = New RTStatus()

                Type = SamplingType.Halton

                Reset()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()

            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        Public Overrides Sub ResetPixel()
            MyBase.ResetPixel()

        End Sub
#End Region

#Region "Functions RayTracing"
        ''' <summary>
        ''' Remove all element and Set the Status
        ''' </summary>
        ''' <param name="v_RTParameters"></param>
        ''' <remarks></remarks>
        Public Overrides Sub PrecalcSamples(ByVal v_RTParameters As Scene.RT_Parameters)
            ' Batch size handed out by each getNextSamples call.
            m_NumSampleRefresh = 20000
            m_BootStrap = True
            ToneFactor = 1
            ' Base tone factor is 2 divided by the samples per pixel, for example 0.02 for 100.
            ToneFactor = CSng(1 / m_Quality.NumSamples) * 2
            m_BootStrap = False 'Solo Debug

            Status.Reset()

            m_SampleIndex = 0
            m_DrawingNumPixel = v_RTParameters.ViewPort.ScreenSize.X * v_RTParameters.ViewPort.ScreenSize.Y
            ' Multiplied as ULong so large counts do not overflow Integer, for example 100 × 640 ×
            ' 480 = 30,720,000 samples.
            m_NumSamples = CULng(m_Quality.NumSamples) * CULng(m_DrawingNumPixel)
            m_SamplesDone = 0

            'Calcolo le posizioni che dovrò prendere durante il PathTracing
            ReDim largeStepPixelNum(m_DrawingNumPixel - 1)
            ' Fills the array with 0 to pixels − 1 in order before handing it to Shuffle.
            For i = 0 To largeStepPixelNum.Length - 1
                largeStepPixelNum(i) = i
            Next
            Shuffle(largeStepPixelNum, largeStepPixelNum.Length - 1, 1)
        End Sub

        Public Overrides Function getPercentageRender() As Single
            ' Returns a fraction from 0 to 1, not a percentage: the samples handed out so far
            ' divided by the planned total.
            Return m_SampleIndex / CSng(m_NumSamples)
        End Function


        Public Overrides Function getDrawingStartPoint(ByVal v_RTParameters As Scene.RT_Parameters) As Point2D
            Return New Point2D(0, 0)
        End Function

        ''' <summary>
        ''' Hands out the next batch of screen positions. A batch holds at most m_NumSampleRefresh
        ''' entries, and the last batch holds fewer: with 30,720,000 planned and 30,710,000 already
        ''' given, it returns 10,000. m_SampleIndex advances by the batch size, so the next call
        ''' continues the same sequence.
        ''' </summary>
        Public Overrides Function getNextSamples(ByVal v_RTParameters As Scene.RT_Parameters) As Sample()
            Dim Tmp() As Sample = {}

            Dim vSamplePosition As PointF2D

            Dim m_ClipIndex As Integer
            Dim vHalton(2) As Single

            Dim vClipArea As ClipArea = v_RTParameters.ViewPort.ClipArea
            With vClipArea
                .Right -= 1 'TEMP, to avoid out of range
                .Down -= 1 'TEMP, to avoid out of range
            End With

            'I've to check the ramaining sample, if the necessary numbers of Sample it's available
            m_ClipIndex = m_NumSampleRefresh
            If m_SampleIndex + m_ClipIndex >= m_NumSamples Then
                ' Caps the batch at what remains of the planned total.
                m_ClipIndex = m_NumSamples - m_SampleIndex
                If m_ClipIndex < 0 Then m_ClipIndex = 0 '<-- Solo debug
            End If
            ' A count of 0 makes this ReDim Tmp(-1), which is an empty array.
            ReDim Tmp(m_ClipIndex - 1)

            For i = 1 To m_ClipIndex

                Select Case Type
                    Case SamplingType.Halton 'Halton sampling

                        ' Indices start at m_SampleIndex + 1, so Halton index 0 is never used and
                        ' successive batches never repeat an index. Base 2 gives X and base 3
                        ' gives Y.
                        vHalton(1) = (Halton(m_SampleIndex + i, 2, 0))
                        vHalton(2) = (Halton(m_SampleIndex + i, 3, 0))

                        vSamplePosition = New PointF2D(vHalton(1), vHalton(2))


                    Case SamplingType.Random 'Random sampling
                        vSamplePosition = New PointF2D(RandUnit(), RandUnit())

                End Select

                ' Scales the generated coordinate by the screen size to bring it into screen
                ' space.
                vSamplePosition *= v_RTParameters.ViewPort.ScreenSize

                Tmp(i - 1) = New Sample(vSamplePosition)
            Next

            m_SampleIndex += m_ClipIndex

            Return Tmp
        End Function


        ''' <summary>
        ''' On the first call for a pixel, traces exactly one ray at the sample's own, possibly
        ''' fractional, position and returns 1; later calls return 0. It writes Samples(0) without
        ''' resizing, so the array must already have at least one element.
        ''' </summary>
        Public Overrides Function GetAASamples(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Pixel As Sample, ByRef Samples() As Sample, ByVal NumGeneratedSamples As Integer) As Integer
            If NumGeneratedSamples > 0 Then
                Return 0
            End If

            Samples(0) = Pixel
            Dim objColor As BELSAZO.Color.RTColor = v_RTParameters.RenderEngine.ScanRaytracing(v_RTParameters, Samples(0).Position.X, Samples(0).Position.Y, Nothing, Nothing)
            Samples(0) = New Sample(Samples(0).Position, objColor, 1, 1, objColor)
            Return 1
        End Function

        Public Overrides Sub DrawSamples(ByVal objMultiChannel As Drawing.Multichannel, ByRef arSamples() As Sample)
            Dim TmpPixelN As Sample

            For Each objSample In arSamples

                ' Each sample is rebuilt with weights 1 and 1 and a zero last colour before it is
                ' added.
                TmpPixelN = New Sample(objSample.Position, objSample.Color, 1, 1, BELSAZO.Color.RTColor.Zero)

                If Filter = Filters.None Then
                    ' With no filter, the position is floored to a whole pixel, so (12.7, 3.2)
                    ' goes to (12, 3). Otherwise the fractional position is passed together with
                    ' the filter table.
                    objMultiChannel.AddValue(System.Math.Floor(TmpPixelN.Position.X), System.Math.Floor(TmpPixelN.Position.Y), TmpPixelN.OriginalColor, 0.5, 1)
                Else
                    objMultiChannel.AddValue(TmpPixelN.Position.X, TmpPixelN.Position.Y, TmpPixelN.OriginalColor, m_arFilter, TmpPixelN.Weight, TmpPixelN.Weight2)
                End If

            Next

            ' Counts the samples drawn across all batches since PrecalcSamples.
            m_SamplesDone += arSamples.Count


            ' Fires once per completed pass. With 307,200 pixels, the first batch that brings the
            ' total to 307,200 or more makes the floor 1 and triggers a refresh; the next comes at
            ' 614,400. Batches of 20000 do not line up with passes, so the refresh falls on the
            ' batch that crosses the boundary. The final batch always refreshes.
            If Math.Floor(m_SamplesDone / m_DrawingNumPixel) >= Status.SamplePerPixel + 1 Or m_SamplesDone >= m_NumSamples Then

                Dim toneMapX As Integer = m_Quality.NumSamples
                ' ToneFactor × total / done simplifies to 2 divided by the completed passes,
                ' because ToneFactor is 2/NumSamples and total is NumSamples × pixels. With 100
                ' samples per pixel this gives 2.0 after the first pass and 0.02 at the end.
                Dim calcToneFactor As Single = (Me.ToneFactor * (m_NumSamples / m_SamplesDone))
                objMultiChannel.RefreshAllValues(calcToneFactor, toneMapX, True)

                Status.IncSamplePerPixel()
            End If

        End Sub

        ''' <summary>
        ''' PrecalcSamples resets this to 0, and DrawSamples reads it to decide when to refresh.
        ''' </summary>
        Private m_SamplesDone As ULong = 0


        ''' <summary>
        ''' Pre-calcola tutto il Filtro x ogni 
        ''' campionamento 
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub PrecalcFilter()
            Dim i As Integer
            For i = 0 To 10000 'Massima precisione
                ' Entry i holds the filter value at distance i/10000, so the table covers 0 to 1
                ' inclusive.
                m_arFilter(i) = ApplyFilters(CSng(i / 10000))
            Next
        End Sub

        ''' <summary>
        ''' Input X from 0 to 1 is doubled, so the table spans the kernel from 0 to 2. A filter
        ''' value not listed here returns 0.
        ''' </summary>
        Private Function ApplyFilters(ByVal X As Single) As Single
            Select Case Me.m_Filter
                Case Filters.CatmullRom

                    ' Only X ≥ 0 arrives from PrecalcFilter, so the two negative branches are not
                    ' reached on that path. X = 0 gives 1, and input 0.5 (X = 1) gives 0. Input 1
                    ' (X = 2) matches no branch and returns 0.
                    X *= 2

                    If X < -2 Then
                        Return 0
                    End If

                    If X < -1 Then
                        Return 0.5 * (4 + X * (8 + X * (5 + X)))
                    End If

                    If X < 0 Then
                        Return 0.5 * (2 + X * X * (-5 - 3 * X))
                    End If

                    If X < 1 Then
                        Return 0.5 * (2 + X * X * (-5 + 3 * X))
                    End If

                    If X < 2 Then
                        Return 0.5 * (4 + X * (-8 + X * (5 - X)))
                    End If

                Case Filters.MitchellNetravali

                    ' Mitchell–Netravali cubic with B = C = 1/3. X = 0 gives (16/3)/6 ≈ 0.889, and
                    ' the outer piece reaches 0 at X = 2.
                    X *= 2


                    If X > 1 Then
                        Return ((-7.0F / 3.0F) * X * X * X + 12.0F * X * X + -20.0F * X + 32.0F / 3.0F) * (1.0 / 6.0)
                    Else
                        Return (7.0F * X * X * X + -12.0F * X * X + 16.0F / 3.0F) * (1.0 / 6.0)
                    End If

                Case Filters.Lanczos

                    ' Input 0 is handled separately to avoid dividing by zero. Otherwise the
                    ' result is sin(X)/X × sin(3X)/(3X); input 0.5 gives sin 1 × sin 3 / 3 ≈
                    ' 0.040.
                    X *= 2
                    If X = 0 Then
                        Return 1
                    End If
                    Dim XX As Single
                    XX = CSng(Math.Sin(X * 3) / (X * 3))
                    Return CSng(Math.Sin(X) / X) * XX

                Case Filters.None
                    ' Puts a constant 1 in every slot; DrawSamples does not read the table in this
                    ' case.
                    Return 1 'Nessun filtro
            End Select
        End Function

#End Region

#Region "SettingsSerializable"
        ''' <summary>
        ''' Registers the v1.1 schema for this class. It then adds a second entry under the
        ''' HaltonAdaptive name with the same nested list, but with Nothing in place of the resource
        ''' manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim objSchema As New XML.SchemaType("BELSAZO.Engine.AA.Sampling", "Schemas/BELSAZO.Engine.AA.Sampling.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "")
            objSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.AA.BaseAAEngine", "Schemas/BELSAZO.Engine.AA.BaseAAEngine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schemas.Add(objSchema)

            'Compatibilit
            objSchema = New XML.SchemaType("BELSAZO.Engine.AA.HaltonAdaptive", "Schemas/BELSAZO.Engine.AA.HaltonAdaptive.v1.0.xsd", Nothing, 1, "")
            objSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            objSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.AA.BaseAAEngine", "Schemas/BELSAZO.Engine.AA.BaseAAEngine.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(objSchema)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            ' Named presets are saved by name, for example presets="Medium", and Custom is saved
            ' by count, for example numsamples="250". ReadAttributes rebuilds the count from
            ' either form.
            If m_Quality.Presets <> HaltonPresets.Custom Then
                Attributes.Add(New XML.Attribute("presets", m_Quality.Presets.ToString))
            Else
                Attributes.Add(New XML.Attribute("numsamples", m_Quality.NumSamples.ToString))
            End If

            Attributes.Add(New XML.Attribute("filter", m_Filter.ToString))
        End Sub
        ''' <summary>
        ''' Starts from the current quality, so missing attributes keep their present values. Each
        ''' attribute is read only when Contains returns False for it.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim strValue As String
            Dim MyNumSamples As Integer
            Dim MyPresets As HaltonPresets


            MyPresets = m_Quality.Presets
            MyNumSamples = m_Quality.NumSamples

            'This data is overridden by Quality\Presets\Presets or num_samples
            'I read it only for back compatibility
            If Not Attributes.Contains("presets") Then
                strValue = Attributes.Read("presets", False)
                If strValue IsNot Nothing Then
                    MyPresets = [Enum].Parse(GetType(HaltonPresets), strValue, False)
                    ' A preset resets the count to that preset's value. A numsamples or maxsamples
                    ' value read afterwards can override it, and maxsamples is read last, so it
                    ' wins.
                    m_Quality = New HaltonPresetsType(MyPresets)
                    MyNumSamples = m_Quality.NumSamples
                End If
            End If
            If Not Attributes.Contains("numsamples") Then
                strValue = Attributes.Read("numsamples", False)
                If strValue IsNot Nothing Then
                    MyNumSamples = CInt(strValue)
                End If
            End If
            If Not Attributes.Contains("maxsamples") Then
                strValue = Attributes.Read("maxsamples", False)
                If strValue IsNot Nothing Then
                    'I read it only for back compatibility
                    MyNumSamples = CInt(strValue)
                End If
            End If
            ' The two-argument constructor derives the preset from the count, so MyPresets does
            ' not decide the result and the count is not bounded: numsamples="250" gives Custom
            ' with 250.
            m_Quality = New HaltonPresetsType(MyPresets, MyNumSamples)

            If Not Attributes.Contains("filter") Then
                strValue = Attributes.Read("filter", False)
                If strValue IsNot Nothing Then
                    ' Assigned through the property so that the filter table is rebuilt.
                    Filter = [Enum].Parse(GetType(Filters), strValue, False)
                End If
            End If

            ' Base attributes are read after this class's own.
            MyBase.ReadAttributes(Attributes)
        End Sub

#End Region
    End Class


End Namespace
