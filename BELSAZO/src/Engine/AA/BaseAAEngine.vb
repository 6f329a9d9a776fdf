' Keeps a row-major list of one sample per pixel of the viewport's clip area and hands it out a
' row at a time, as the base for antialiasing engines that decide how many sub-samples each pixel
' gets. PrecalcSamples must run first: it fills m_Samples and resets the m_SampleIndex cursor,
' which getNextSamples advances and getDrawingStartPoint and getPercentageRender read. Subclasses
' supply GetAASamples and GetMaxSamples. The same file holds the property-grid converter and modal
' editor used to pick an engine, and the XML schema and tag settings used when an engine is saved.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace Engine.AA

    ''' <summary>
    ''' Every instance publishes itself through an output connection keyed "AAEngine", which the
    ''' constructor sets up.
    ''' </summary>
    <TypeConverter(GetType(AAEngineConverter)), _
    Editor(GetType(AAEngineEditor), GetType(UITypeEditor))> _
    Public MustInherit Class BaseAAEngine
        Inherits Node.BaseNode

#Region " Variables "

        ''' <summary>
        ''' One sample per pixel, stored row by row by PrecalcSamples; it stays Nothing until then,
        ''' so SampleNumber, getPercentageRender and getNextSamples all depend on that call.
        ''' </summary>
        Protected m_Samples() As Sample
        ''' <summary>
        ''' Count of samples already handed out by getNextSamples, from 0 up to m_Samples.Length; it
        ''' is also the index of the next one.
        ''' </summary>
        Protected m_SampleIndex As Integer
        ''' <summary>
        ''' Set equal to the row width by PrecalcSamples and exposed as RefreshNumPixel.
        ''' </summary>
        Protected m_NumSampleRefresh As Integer
        ''' <summary>
        ''' Width of one row of the render area in pixels: the batch size of getNextSamples and the
        ''' divisor in getDrawingStartPoint.
        ''' </summary>
        Protected m_DrawingNumPixel As Integer

#End Region

#Region " Properties "

        <Browsable(False)> _
        Public ReadOnly Property RefreshNumPixel() As Integer
            Get
                Return m_NumSampleRefresh
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property DrawingNumPixel() As Integer
            Get
                Return m_DrawingNumPixel
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property SampleIndex() As ULong
            Get
                Return m_SampleIndex
            End Get
        End Property

        <Browsable(False)> _
        Public Overridable ReadOnly Property SampleNumber() As ULong
            Get
                Return m_Samples.Count
            End Get
        End Property

#End Region

#Region " Initialize - Clear "

        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Removing any existing "AAEngine" entry before adding keeps a single output connection
        ''' under that key, and that connection carries this engine as its value. Any failure is
        ''' rewrapped in the project's Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_colOutConnection.Remove("AAEngine")
                Dim objConnection As New Node.Connection.BaseAAEngine(Me)
                objConnection.SetValue(Me)
                m_colOutConnection.Add(objConnection, "AAEngine", False)

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Hook for subclasses that keep per-pixel state; the base keeps none.
        ''' </summary>
        Public Overridable Sub ResetPixel()
            'Do Nothing
        End Sub

        Public MustOverride Function GetAASamples(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Pixel As Sample, ByRef Samples() As Sample, ByVal NumGeneratedSamples As Integer) As Integer
        Friend MustOverride Function GetMaxSamples() As Integer

        ''' <summary>
        ''' Rebuilds the whole sample list from the current clip area and rewinds the cursor, so any
        ''' batches handed out earlier are started over.
        ''' </summary>
        Public Overridable Sub PrecalcSamples(ByVal v_RTParameters As Scene.RT_Parameters)
            Dim RenderArea As ClipArea

            m_SampleIndex = 0
            RenderArea = v_RTParameters.ViewPort.ClipArea
            ' Right and Down are reduced by one because the loops below include both ends. With
            ' Left 0, Right 640, Top 0 and Down 480 this gives 640 columns by 480 rows, 307200
            ' samples at indices 0 to 307199, and a row width of 640.
            RenderArea.Right -= 1
            RenderArea.Down -= 1
            ReDim m_Samples((RenderArea.Down - RenderArea.Top + 1) * (RenderArea.Right - RenderArea.Left + 1) - 1)
            For iY As Integer = RenderArea.Top To RenderArea.Down
                For iX As Integer = RenderArea.Left To RenderArea.Right
                    ' The cursor is bumped before each store, so samples land in order at 0, 1, 2
                    ' and so on. It is reset to 0 at the end so getNextSamples starts from the
                    ' first row.
                    m_SampleIndex += 1
                    m_Samples(m_SampleIndex - 1) = New Sample(New PointF2D(iX, iY))
                Next
            Next
            m_DrawingNumPixel = RenderArea.Right - RenderArea.Left + 1
            m_NumSampleRefresh = m_DrawingNumPixel
            m_SampleIndex = 0
        End Sub

        ''' <summary>
        ''' Returns the row of the batch most recently taken by getNextSamples, counted from zero.
        ''' With width 640, a cursor of 1280 gives Ceiling(2) - 1 = 1, and a partial last batch
        ''' rounds up (1300 gives 2). Before any batch the cursor is 0, so the row is -1. X is
        ''' always the clip area's left edge.
        ''' </summary>
        Public Overridable Function getDrawingStartPoint(ByVal v_RTParameters As Scene.RT_Parameters) As Point2D
            Dim y As Integer

            y = Math.Ceiling(m_SampleIndex / m_DrawingNumPixel) - 1
            Return New Point2D(v_RTParameters.ViewPort.ClipArea.Left, y)
        End Function

        ''' <summary>
        ''' Fraction from 0 to 1, not a percentage: 153600 of 307200 samples handed out gives 0.5.
        ''' </summary>
        Public Overridable Function getPercentageRender() As Single
            Return m_SampleIndex / m_Samples.Length
        End Function

        Public Overridable Function getNextSamples(ByVal v_RTParameters As Scene.RT_Parameters) As Sample()
            Dim arSamples() As Sample = New Sample() {}
            Dim numSamples As Integer

            numSamples = m_DrawingNumPixel
            ' Near the end, the batch shrinks to whatever remains. Once the cursor reaches the
            ' end, numSamples is 0, so ReDim to -1 yields an empty array and the cursor does not
            ' move.
            If m_SampleIndex + numSamples >= m_Samples.Length Then
                numSamples = m_Samples.Length - m_SampleIndex
                If numSamples < 0 Then numSamples = 0
            End If
            ReDim arSamples(numSamples - 1)
            For i As Integer = 1 To numSamples
                ' Sample is a structure, so the returned elements are copies; changing them leaves
                ' m_Samples as it was.
                arSamples(i - 1) = m_Samples(m_SampleIndex - 1 + i)
            Next
            m_SampleIndex += numSamples
            Return arSamples
        End Function

        ''' <summary>
        ''' Writes each sample's Color, not its OriginalColor, at the sample's own position in the
        ''' multichannel buffer.
        ''' </summary>
        Public Overridable Sub DrawSamples(ByVal objMultiChannel As Drawing.Multichannel, ByRef arSamples() As Sample)
            For Each objSample As Sample In arSamples
                objMultiChannel.SetValue(objSample.Position.X, objSample.Position.Y, objSample.Color)
            Next
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Only hides the name from the property grid; the value is read and stored by the base
        ''' node unchanged.
        ''' </summary>
        <Browsable(False)> _
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal Value As String)
                MyBase.Name = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Registers this type's XSD together with the schemas it builds on. The BaseNode schema is
        ''' bound to the "bn" prefix, which is the same prefix SetWriterMainTag falls back to.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim CurrentSchema As XML.SchemaType

            CurrentSchema = New XML.SchemaType("BELSAZO.Engine.AA.BaseAAEngine", "Schemas/BELSAZO.Engine.AA.BaseAAEngine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "")
            CurrentSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
            CurrentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            Schemas.Add(CurrentSchema)
        End Sub

        ''' <summary>
        ''' When the caller passes no namespace, the engine is written as a generic bn:node element
        ''' typed nt:aaengine. Otherwise the caller's tag settings are used as given.
        ''' </summary>
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            If v_MainElementNS <> "" Then
                MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
            Else
                MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:aaengine", "nt", True)
            End If
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' After the base class writes its attributes, key and name are taken out again, so
            ' neither is saved for an engine.
            Attributes.Remove("key")
            Attributes.Remove("name")
        End Sub
    End Class

    ''' <summary>
    ''' Shows an engine by its Name in the grid, and "(none)" when there is no engine.
    ''' </summary>
    Friend Class AAEngineConverter
        Inherits ExpandableObjectConverter

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If value IsNot Nothing Then
                If destinationType Is GetType(System.String) AndAlso TypeOf value Is BaseAAEngine Then
                    Return CType(value, BaseAAEngine).Name
                Else
                    Return MyBase.ConvertTo(context, culture, value, destinationType)
                End If
            Else
                Return "(none)"
            End If
        End Function

        ''' <summary>
        ''' Anything that is not already an engine, Nothing included, yields a new Pixel instance
        ''' instead of an error.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If value IsNot Nothing Then
                If TypeOf value Is BaseAAEngine Then
                    Return CType(value, BaseAAEngine)
                Else
                    Return New Pixel
                End If
            Else
                Return New Pixel
            End If
        End Function

        ''' <summary>
        ''' Every source and destination type is reported as convertible; the actual outcome is
        ''' decided by ConvertFrom and ConvertTo.
        ''' </summary>
        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            Return True
        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Lets the user choose an antialiasing engine from the libraries through a modal
    ''' ElementDialog.
    ''' </summary>
    Public Class AAEngineEditor
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        ''' <summary>
        ''' The current value is kept if the host offers no IWindowsFormsEditorService or if the
        ''' dialog returns no element. The dialog is disposed in Finally even when showing it
        ''' throws.
        ''' </summary>
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Dim dlgElement As ElementDialog
            Dim svr As IWindowsFormsEditorService = CType(provider.GetService _
                (GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If Not svr Is Nothing Then
                dlgElement = New ElementDialog("AntiAliasing Engine", GetType(BaseAAEngine), GetType(BaseAAEngine), Nothing, False, ElementDialog.DialogType.OnlyLibraries, Nothing)
                Try
                    dlgElement.ShowDialog()
                    If dlgElement.ReturnElement IsNot Nothing Then
                        Return CType(dlgElement.ReturnElement, BaseAAEngine)
                    Else
                        Return value
                    End If
                Finally
                    dlgElement.Dispose()
                End Try
            End If
            Return value
        End Function

    End Class

End Namespace
