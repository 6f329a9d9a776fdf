' Provides two property-grid editors. One shows and edits BELSAZO ColorF values through a colour
' swatch and the standard colour dialog. The other edits numbers with a drop-down TrackBar whose
' integer positions stand for hundredths of the value. Both ask the host for
' IWindowsFormsEditorService and give the value back unchanged when it is absent.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace AttributeEditors
Public Class ColorEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function GetPaintValueSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only ColorF values get a swatch, filled with the colour from ToColor(True) over the bounds
    ''' the grid gives; any other value type is left to the base painter.
    ''' </summary>
    Public Overrides Sub PaintValue(e As System.Drawing.Design.PaintValueEventArgs)
        Dim mycolor As System.Drawing.Color
        If TypeOf (e.Value) Is BELSAZO.Color.ColorF Then
            mycolor = CType(e.Value, BELSAZO.Color.ColorF).ToColor(True)
            Dim mybrush As New System.Drawing.SolidBrush(mycolor)
            e.Graphics.FillRectangle(mybrush, e.Bounds)
            mybrush.Dispose()

        End If
        MyBase.PaintValue(e)
    End Sub

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim svc = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        If svc IsNot Nothing Then

            Dim mycolor As System.Drawing.Color
            If TypeOf (value) Is BELSAZO.Color.ColorF Then
                mycolor = CType(value, BELSAZO.Color.ColorF).ToColor(True)
            Else
                ' Any value that is not a ColorF must already be a System.Drawing.Color for this
                ' cast to succeed.
                mycolor = CType(value, System.Drawing.Color)
            End If

            Dim Mydialog As New ColorDialog With {.AllowFullOpen = True, .FullOpen = True, .SolidColorOnly = False, .Color = mycolor}
            ' The dialog is modal rather than shown through the editor service, and its result is
            ' not checked. On Cancel it keeps the colour it started with, so that colour is
            ' rebuilt as a ColorF and returned.
            Mydialog.ShowDialog()
            value = BELSAZO.Color.ColorF.BuildByColor(Mydialog.Color)
            Mydialog.Dispose()
            Return value
        Else
            Return value
        End If
    End Function

End Class

Public Class SliderEditor
    Inherits UITypeEditor

    Private m_Ticks As Integer
    Private m_MinValue As Integer
    Private m_MaxValue As Integer

    ''' <summary>
    ''' Ticks, MinValue and MaxValue are in slider units, hundredths of the edited value, so a range
    ''' of 0 to 100 covers values 0.0 to 1.0.
    ''' </summary>
    Public Sub New(ByVal v_Ticks As Integer, ByVal v_MinValue As Integer, ByVal v_MaxValue As Integer)
        m_Ticks = v_Ticks
        m_MinValue = v_MinValue
        m_MaxValue = v_MaxValue
    End Sub

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

        Dim check_type As Boolean
        ' Only Double, Single and Integer values are edited; any other type is returned untouched
        ' before the editor service is queried.
        If value.GetType Is GetType(Double) Then
            check_type = True
        ElseIf value.GetType Is GetType(Single) Then
            check_type = True
        ElseIf value.GetType Is GetType(Integer) Then
            check_type = True
        Else
            Return value
        End If

        ' Access the property browser's UI display service, 
        ' IWindowsFormsEditorService
        Dim editorService As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        If editorService IsNot Nothing Then

            ' Create an instance of the UI editor, in this
            ' case, a TrackBar
            Dim myTrackBar As New Windows.Forms.TrackBar

            myTrackBar.TickFrequency = m_Ticks
            myTrackBar.Maximum = m_MaxValue
            myTrackBar.Minimum = m_MinValue
            ' Scales to slider units and clamps so the TrackBar will accept the value. For
            ' example, 1.234 gives CInt(123.4) = 123, while 2.5 gives 250, which a 0..100 range
            ' brings down to 100.
            Dim val As Integer = CInt(CSng(value) * 100.0F)
            val = Clamp(val, m_MinValue, m_MaxValue)
            myTrackBar.Value = val

            ' Use the IWindowsFormsEditorService to display a 
            ' drop-down UI in the Properties browser
            editorService.DropDownControl(myTrackBar)
            ' DropDownControl blocks until the drop-down closes. The position is then scaled back,
            ' so 123 returns 1.23, always as Single whatever type came in.
            Return CSng(myTrackBar.Value / 100)
        Else
            Return value
        End If

    End Function

    Public Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return False
    End Function

End Class

End Namespace
