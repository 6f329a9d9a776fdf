' Decides, pixel by pixel, how many sub-samples to trace. A first call places the quality's
' minimum number of samples on Halton points around the pixel. Each later call measures how
' unevenly the colors (or depths, in Geometric mode) already stored in those samples are spread,
' and adds up to three more while that spread exceeds a threshold and the maximum is not reached.
' Each sample is weighted by a reconstruction filter, tabulated once whenever Filter changes.
' HaltonPresetsType keeps the minimum and maximum counts, their preset label and the threshold
' consistent, and the XML methods store quality, filter and the geometric flag.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports BELSAZO.Color

Namespace Engine.AA
    Public Class HaltonAdaptive
        Inherits BaseAAEngine

#Region " Enums "
        ''' <summary>
        ''' Named pairs of minimum and maximum sample counts; Custom labels any pair that matches
        ''' none of them.
        ''' </summary>
        Enum HaltonPresets
            Custom = -1
            Low = 0
            Medium = 1
            High = 2
            SuperHigh = 3
        End Enum

        ''' <summary>
        ''' Weighting given to each sample according to its distance from the pixel position.
        ''' </summary>
        Enum Filters
            None
            CatmullRom
            MitchellNetravali
            Lanczos
        End Enum
#End Region

#Region " Struct "
        ''' <summary>
        ''' Setting MinSamples or MaxSamples re-derives the preset label from the resulting pair of
        ''' counts.
        ''' </summary>
        Public Structure HaltonPresetsType
            Implements Properties.Presets.iPresets

            Private m_Presets As HaltonPresets
            Private m_MinSamples As Integer
            Private m_MaxSamples As Integer
            ''' <summary>
            ''' Threshold that GetAASamples compares the sample variance against; PrecalcMaxVariance
            ''' derives it from m_MaxSamples alone.
            ''' </summary>
            Public MaxVariance As Single

            <Browsable(False), Properties.PresetsEnum> _
            Public Property Presets() As HaltonPresets
                Get
                    Return m_Presets
                End Get
                Set(ByVal value As HaltonPresets)
                    ' A named preset overwrites both counts, while Custom leaves them as they are.
                    ' MaxVariance is not refreshed here, which is why the preset constructor calls
                    ' PrecalcMaxVariance right after this setter.
                    m_Presets = value
                    Select Case m_Presets
                        Case HaltonPresets.Low
                            m_MinSamples = 6
                            m_MaxSamples = 12
                        Case HaltonPresets.Medium
                            m_MinSamples = 12
                            m_MaxSamples = 36
                        Case HaltonPresets.High
                            m_MinSamples = 24
                            m_MaxSamples = 96
                        Case HaltonPresets.SuperHigh
                            m_MinSamples = 48
                            m_MaxSamples = 240
                        Case HaltonPresets.Custom
                    End Select
                End Set
            End Property

            Public Property MinSamples() As Integer
                Get
                    Return m_MinSamples
                End Get
                Set(ByVal value As Integer)
                    ' Clamped to 3..625, then capped at the current maximum: with a maximum of 36,
                    ' setting 50 stores 36. The label is then re-derived, so setting 24 while the
                    ' maximum is 96 gives High.
                    m_MinSamples = Clamp(value, 3, 625)
                    If m_MinSamples > m_MaxSamples Then m_MinSamples = m_MaxSamples
                    m_Presets = GetHaltonPresets()
                End Set
            End Property

            Public Property MaxSamples() As Integer
                Get
                    Return m_MaxSamples
                End Get
                Set(ByVal value As Integer)
                    ' Clamped to 3..625 and raised to at least the current minimum. MaxVariance
                    ' depends only on this count, so it is refreshed here and not in the
                    ' MinSamples setter.
                    m_MaxSamples = Clamp(value, 3, 625)
                    If m_MaxSamples < m_MinSamples Then m_MaxSamples = m_MinSamples
                    PrecalcMaxVariance()
                    m_Presets = GetHaltonPresets()
                End Set
            End Property

            Public Sub New(ByVal v_Presets As HaltonPresets)
                Presets = v_Presets
                PrecalcMaxVariance()
            End Sub

            ''' <summary>
            ''' Counts are taken as given, without the clamps of the properties. The preset argument
            ''' is then replaced by whichever preset the pair matches: (High, 12, 36) yields Medium,
            ''' and (Low, 10, 20) yields Custom.
            ''' </summary>
            Public Sub New(ByVal v_Presets As HaltonPresets, ByVal v_MinSamples As Integer, ByVal v_MaxSamples As Integer)
                m_Presets = v_Presets
                m_MinSamples = v_MinSamples
                m_MaxSamples = v_MaxSamples
                PrecalcMaxVariance()
                m_Presets = GetHaltonPresets()
            End Sub

            ''' <summary>
            ''' Applies the given preset to this instance, then returns a fresh copy built from the
            ''' resulting counts, which also refreshes MaxVariance.
            ''' </summary>
            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
                Presets = CType(v_Valore, HaltonPresets)
                Return New HaltonPresetsType(m_Presets, m_MinSamples, m_MaxSamples)
            End Function

            Private Function GetHaltonPresets() As HaltonPresets
                If m_MinSamples = 6 And m_MaxSamples = 12 Then Return HaltonPresets.Low
                If m_MinSamples = 12 And m_MaxSamples = 36 Then Return HaltonPresets.Medium
                If m_MinSamples = 24 And m_MaxSamples = 96 Then Return HaltonPresets.High
                If m_MinSamples = 48 And m_MaxSamples = 240 Then Return HaltonPresets.SuperHigh
                Return HaltonPresets.Custom
            End Function

            ''' <summary>
            ''' With M = m_MaxSamples and v = 1/M, the first expression equals the sum of squared
            ''' deviations that Get_VarianceArray finds when one of M samples holds a whole channel
            ''' and the rest hold nothing, which is (M-1)/M. Multiplying by v gives that variance,
            ''' (M-1)/M², which is then squared. For M = 36 this is 35/1296 ≈ 0.0270, so MaxVariance
            ''' ≈ 0.000729.
            ''' </summary>
            Private Sub PrecalcMaxVariance()
                Dim Variance As Single

                Variance = 1 / m_MaxSamples
                MaxVariance = Variance * Variance * (m_MaxSamples - 1) + (1 - Variance) * (1 - Variance)
                MaxVariance *= Variance
                MaxVariance *= MaxVariance
            End Sub

            ''' <summary>
            ''' Always uses the Custom wording with both counts, whatever the preset.
            ''' </summary>
            Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
                Return "Custom " & m_MinSamples.ToString & "; " & m_MaxSamples.ToString
            End Function
        End Structure
#End Region

#Region " Variables "
        Protected m_Quality As HaltonPresetsType
        ''' <summary>
        ''' Scale of the sub-sample offsets around the pixel position: 0.6 with no filter and 0.75
        ''' with one, as set by the Filter setter.
        ''' </summary>
        Protected m_AntialiasingSize As Single

        ''' <summary>
        ''' When True, refinement is driven by how much the sample depths vary rather than the
        ''' colors.
        ''' </summary>
        Protected m_Geometric As Boolean
        Protected m_Filter As Filters

        ''' <summary>
        ''' m_arFilter holds m_iFilterRes + 1 weights, covering normalized distances 0 to 1 in steps
        ''' of 1/10000.
        ''' </summary>
        Private Const m_iFilterRes As Integer = 10000
        Protected m_arFilter() As Single
#End Region

#Region " Initialize - Clear "
        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Quality = New HaltonPresetsType(HaltonPresets.Medium)
                m_Geometric = False

                ' The table must exist before Filter is assigned, because the Filter setter fills
                ' it through PrecalcFilter.
                ReDim m_arFilter(m_iFilterRes)
                Filter = Filters.MitchellNetravali

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Resets the base node, then restores Medium quality, geometric off and the
        ''' Mitchell-Netravali filter.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region

#Region " Properties "
        <TypeConverter(GetType(Properties.Presets.PresetsConverter)), _
        Editor(GetType(Properties.Presets.PresetsEditor), GetType(UITypeEditor))> _
        Public Property Quality() As HaltonPresetsType
            Get
                Return m_Quality
            End Get
            Set(ByVal Value As HaltonPresetsType)
                m_Quality = Value
            End Set
        End Property

        Public Property Geometric() As Boolean
            Get
                Return m_Geometric
            End Get
            Set(ByVal Value As Boolean)
                m_Geometric = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property Filter() As Filters
            Get
                Return m_Filter
            End Get
            Set(ByVal Value As Filters)
                ' Besides storing the choice, this sets the sampling spread and recomputes all
                ' 10001 table weights.
                m_Filter = Value

                If m_Filter = Filters.None Then
                    m_AntialiasingSize = 0.6F
                Else
                    m_AntialiasingSize = 0.75F
                End If
                PrecalcFilter()
            End Set
        End Property
#End Region

        ''' <summary>
        ''' GetAASamples writes entries up to index MaxSamples - 1, so its Samples array must have
        ''' at least this many elements.
        ''' </summary>
        Friend Overrides Function GetMaxSamples() As Integer
            Return m_Quality.MaxSamples
        End Function

        ''' <summary>
        ''' Returns how many samples this call added. With NumGeneratedSamples = 0 it lays out
        ''' MinSamples fresh samples and returns that count; otherwise it adds 0 to 3. For Medium
        ''' (12 to 36) the first call returns 12, then each call with high variance adds 3 until 36
        ''' is reached, after which it returns 0.
        ''' </summary>
        Public Overrides Function GetAASamples(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Pixel As Sample, ByRef Samples() As Sample, ByVal NumGeneratedSamples As Integer) As Integer
            Const m_iFilterRes As Integer = 10000
            Dim maxa As Single
            Dim NewSamples As Integer
            Dim HaltonPoint As PointF2D, QuasiRandomPoint2D As PointF2D
            Dim Filter As Single
            Dim FilterMultiplier As Single
            Dim Element As Integer

            ' Distance normalizer sqrt(2 × size), about 1.2247 for size 0.75. An offset of length
            ' 0.75 then maps to table index 6124, and an offset (0.75, 0.75) of length 1.0607 maps
            ' to 8660.
            maxa = Math.Sqrt(m_AntialiasingSize + m_AntialiasingSize)
            NewSamples = NumGeneratedSamples
            If NumGeneratedSamples > 0 Then
                Dim Variance As ColorF
                Dim maxv As Single
                Dim VarianceNotOk As Boolean

                maxv = m_Quality.MaxVariance

                VarianceNotOk = False
                If m_Geometric Then
                    ' Pixel.OriginalColor is handed to the helpers in place of the sum over the
                    ' existing samples.
                    VarianceNotOk = Get_VarianceArrayDepth(Samples, Pixel.OriginalColor, NumGeneratedSamples).Depth > maxv
                Else
                    ' Scaling by 1/N and back by N cancels out but converts the color to ColorF.
                    ' Refinement starts if any single channel exceeds the threshold.
                    Variance = Get_VarianceArray(Samples, (Pixel.OriginalColor * (1 / NumGeneratedSamples)).ToColorF() * NumGeneratedSamples, NumGeneratedSamples)
                    VarianceNotOk = Variance.R > maxv Or Variance.G > maxv Or Variance.B > maxv
                End If

                If VarianceNotOk Then
                    Dim SamplesIterator As Integer = 1
                    ' New samples continue the Halton sequence at the next index, so points
                    ' already used for this pixel are not repeated.
                    Do While SamplesIterator <= 3 And NewSamples < m_Quality.MaxSamples
                        NewSamples += 1
                        Element = NewSamples - 1
                        HaltonPoint = g_HaltonSamples(Element)
                        ' Each Halton coordinate h becomes an offset of size × (1 - 2h): h = 0
                        ' gives +size, 0.5 gives 0, and 1 gives -size.
                        QuasiRandomPoint2D = (1 - 2 * HaltonPoint) * m_AntialiasingSize

                        FilterMultiplier = Math.Sqrt(QuasiRandomPoint2D.X * QuasiRandomPoint2D.X + QuasiRandomPoint2D.Y * QuasiRandomPoint2D.Y)
                        QuasiRandomPoint2D += Pixel.Position
                        Samples(NewSamples - 1) = New Sample(QuasiRandomPoint2D)
                        ' The offset's length divided by maxa selects the filter weight, and Clamp
                        ' keeps the index within 0..10000 for any length.
                        Samples(NewSamples - 1).Weight = m_arFilter(Clamp(CInt(FilterMultiplier / maxa * m_iFilterRes), 0, m_iFilterRes))
                        SamplesIterator += 1
                    Loop
                End If
            Else
                NewSamples = m_Quality.MinSamples
                For Iterator As Integer = 0 To NewSamples - 1
                    HaltonPoint = g_HaltonSamples(Iterator)
                    QuasiRandomPoint2D = (1 - 2 * HaltonPoint) * m_AntialiasingSize

                    Filter = Math.Sqrt(QuasiRandomPoint2D.X * QuasiRandomPoint2D.X + QuasiRandomPoint2D.Y * QuasiRandomPoint2D.Y) / maxa
                    QuasiRandomPoint2D += Pixel.Position
                    Samples(Iterator) = New Sample(QuasiRandomPoint2D)
                    Samples(Iterator).Weight = m_arFilter(Clamp(CInt(Filter * m_iFilterRes), 0, m_iFilterRes))
                Next
            End If

            Return NewSamples - NumGeneratedSamples
        End Function

        ''' <summary>
        ''' For each channel, each sample's value is divided by the channel total, so the normalized
        ''' values sum to 1 and average Density = 1/N. The result is their mean squared deviation
        ''' from that average. For N = 2 with red values 0.2 and 0.6: total 0.8, normalized 0.25 and
        ''' 0.75, deviations ±0.25, result 0.0625. A channel whose total is not above 1e-9 reports
        ''' 0.
        ''' </summary>
        Private Function Get_VarianceArray(ByRef Samples() As Sample, ByRef RTSum As ColorF, ByVal OldNumSamples As Integer) As ColorF
            Dim iSample As Integer
            Dim Var As ColorF
            Dim RTtmp As ColorF
            Dim Density As Single
            Dim Delta As Single

            Density = 1 / CDbl(OldNumSamples)

            ' A red value of -1 in RTSum asks for the total to be summed from the samples here.
            If RTSum.R = -1 Then
                For iSample = 0 To OldNumSamples - 1
                    RTtmp += Samples(iSample).OriginalColor.ToColorF()
                Next
            Else
                RTtmp = RTSum
            End If

            If RTtmp.R > 0.000000001 Then
                RTtmp.R = 1 / RTtmp.R
                For iSample = 0 To OldNumSamples - 1
                    Delta = Samples(iSample).OriginalColor.ToColorF().R * RTtmp.R - Density
                    Var.R += Delta * Delta
                Next
                Var.R *= Density
            End If

            If RTtmp.G > 0.000000001 Then
                RTtmp.G = 1 / RTtmp.G
                For iSample = 0 To OldNumSamples - 1
                    Delta = Samples(iSample).OriginalColor.ToColorF().G * RTtmp.G - Density
                    Var.G += Delta * Delta
                Next
                Var.G *= Density
            End If

            If RTtmp.B > 0.000000001 Then
                RTtmp.B = 1 / RTtmp.B
                For iSample = 0 To OldNumSamples - 1
                    Delta = Samples(iSample).OriginalColor.ToColorF().B * RTtmp.B - Density
                    Var.B += Delta * Delta
                Next
                Var.B *= Density
            End If

            Return Var
        End Function

        ''' <summary>
        ''' Same measure as Get_VarianceArray, applied to Depth. A Depth of -1 in RTSum requests
        ''' summing, and a total not above 1e-9 gives 0.
        ''' </summary>
        Public Function Get_VarianceArrayDepth(ByRef Samples() As Sample, ByRef RTSum As RTColor, ByVal OldNumSamples As Integer) As RTColor
            Dim iSample As Integer
            Dim Var As RTColor
            Dim RTtmp As RTColor
            Dim Density As Single
            Dim Delta As Single

            Density = 1 / CDbl(OldNumSamples)

            If RTSum.Depth = -1 Then
                For iSample = 0 To OldNumSamples - 1
                    RTtmp.Depth += Samples(iSample).OriginalColor.Depth
                Next
            Else
                RTtmp = RTSum
            End If

            If RTtmp.Depth > 0.000000001 Then
                RTtmp.Depth = 1 / RTtmp.Depth
                For iSample = 0 To OldNumSamples - 1
                    Delta = Samples(iSample).OriginalColor.Depth * RTtmp.Depth - Density
                    Var.Depth += Delta * Delta
                Next
                Var.Depth *= Density
            End If

            Return Var
        End Function

        ''' <summary>
        ''' Entry X holds the filter value at distance X / 10000, so entry 0 is distance 0 and entry
        ''' 10000 is distance 1.
        ''' </summary>
        Private Sub PrecalcFilter()
            For X As Integer = 0 To m_iFilterRes
                m_arFilter(X) = ApplyFilters(X / m_iFilterRes)
            Next X
        End Sub

        Private Function ApplyFilters(ByVal X As Single) As Single
            Select Case m_Filter
                Case Filters.CatmullRom
                    ' Only the 0..1 and 1..2 branches are reached from PrecalcFilter. Over the
                    ' table the weight falls from 1 at X = 0 to 0 at X = 1.
                    If X >= -2 And X < -1 Then
                        Return 0.5 * (4 + X * (8 + X * (5 + X)))
                    ElseIf X >= -1 And X < 0 Then
                        Return 0.5 * (2 + X * X * (-5 - 3 * X))
                    ElseIf X >= 0 And X < 1 Then
                        Return 0.5 * (2 + X * X * (-5 + 3 * X))
                    ElseIf X >= 1 And X < 2 Then
                        Return 0.5 * (4 + X * (-8 + X * (5 - X)))
                    Else
                        Return 0
                    End If
                Case Filters.MitchellNetravali
                    ' With B = C = 1/3 the weight is about 0.889 at X = 0 and 0.056 at X = 1. X =
                    ' 1 still takes the inner polynomial, because the test is X > 1.
                    Dim B As Single = CSng(1) / CSng(3)
                    Dim C As Single = CSng(1) / CSng(3)
                    If X > 1 Then
                        Return ((-B - 6 * C) * X * X * X + (6 * B + 30 * C) * X * X + (-12 * B - 48 * C) * X + (8 * B + 24 * C)) * (1 / 6)
                    Else
                        Return ((12 - 9 * B - 6 * C) * X * X * X + (-18 + 12 * B + 6 * C) * X * X + (6 - 2 * B)) * (1 / 6)
                    End If
                Case Filters.Lanczos
                    ' X = 0 is handled first to avoid dividing by zero. The result is sin(X)/X ×
                    ' sin(3X)/(3X), about 0.040 at X = 1.
                    If X = 0 Then Return 1
                    Dim FilterTmp As Single
                    FilterTmp = Math.Sin(X * 3) / (X * 3)
                    Return CSng(Math.Sin(X) / X) * FilterTmp
                Case Filters.None
                    ' Every sample carries the same weight.
                    Return 1
            End Select
            Return 0
        End Function

#Region " XML "
        ''' <summary>
        ''' Same schema set as the base class, plus the BaseAAEngine XSD added as an inner schema.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim CurrentSchema As XML.SchemaType

            CurrentSchema = New XML.SchemaType("BELSAZO.Engine.AA.HaltonAdaptive", "Schemas/BELSAZO.Engine.AA.HaltonAdaptive.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "")
            CurrentSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.AA.BaseAAEngine", "Schemas/BELSAZO.Engine.AA.BaseAAEngine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            Schemas.Add(CurrentSchema)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' A named preset is saved by name alone; Custom saves both counts instead.
            If m_Quality.Presets <> HaltonPresets.Custom Then
                Attributes.Add(New XML.Attribute("presets", m_Quality.Presets.ToString))
            Else
                Attributes.Add(New XML.Attribute("minsamples", m_Quality.MinSamples.ToString))
                Attributes.Add(New XML.Attribute("maxsamples", m_Quality.MaxSamples.ToString))
            End If
            Attributes.Add(New XML.Attribute("filter", m_Filter.ToString))
            ' Formatted with the fixed culture and lowercased, giving "true" or "false".
            Attributes.Add(New XML.Attribute("geometric", m_Geometric.ToString(File.FileManager.EngCultureInfo).ToLower))
        End Sub

        ''' <summary>
        ''' Starts from the current quality, so absent attributes keep their values. A preset
        ''' attribute loads that preset's counts, and explicit counts override them. The final
        ''' constructor takes the counts unclamped and relabels the preset from them, so a stored
        ''' 24/96 pair reads back as High. Filter is set through its property so the weights are
        ''' rebuilt, and the base class reads its attributes last.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim Value As String
            Dim Preset As HaltonPresets
            Dim MinSamples As Integer
            Dim MaxSamples As Integer

            Preset = m_Quality.Presets
            MinSamples = m_Quality.MinSamples
            MaxSamples = m_Quality.MaxSamples
            If Attributes.Contains("presets") = False Then
                Value = Attributes.Read("presets", False)
                If Value IsNot Nothing Then
                    Preset = [Enum].Parse(GetType(HaltonPresets), Value, False)
                    m_Quality = New HaltonPresetsType(Preset)
                    MinSamples = m_Quality.MinSamples
                    MaxSamples = m_Quality.MaxSamples
                End If
            End If
            If Attributes.Contains("minsamples") = False Then
                Value = Attributes.Read("minsamples", False)
                ' Assigned through VB's implicit String-to-Integer conversion, which throws on
                ' non-numeric text.
                If Value IsNot Nothing Then MinSamples = Value
            End If
            If Attributes.Contains("maxsamples") = False Then
                Value = Attributes.Read("maxsamples", False)
                If Value IsNot Nothing Then MaxSamples = Value
            End If
            m_Quality = New HaltonPresetsType(Preset, MinSamples, MaxSamples)

            If Attributes.Contains("filter") = False Then
                Value = Attributes.Read("filter", False)
                If Value IsNot Nothing Then Filter = CType([Enum].Parse(GetType(Filters), Value, False), Filters)
            End If
            If Attributes.Contains("geometric") = False Then
                Value = Attributes.Read("geometric", False)
                If Value IsNot Nothing Then m_Geometric = Boolean.Parse(Value)
            End If

            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

    End Class

End Namespace
