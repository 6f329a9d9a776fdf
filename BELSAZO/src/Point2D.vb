Imports System.ComponentModel
Imports BELSAZO.File

''' <summary>
''' Integer 2D point or size in pixels (screen and render sizes). The text form is "X Y".
''' </summary>
<TypeConverter(GetType(Point2DConverter))>
Public Structure Point2D
    Implements IFormattable, IParseable(Of Point2D)

    Dim X As Integer
    Dim Y As Integer

    Sub New(ByVal v_X As Integer, ByVal v_Y As Integer)
        X = v_X
        Y = v_Y
    End Sub

    ''' <summary>
    ''' Per-component minimum.
    ''' </summary>
    Public Shared Function Min(ByVal A As Point2D, ByVal B As Point2D) As Point2D
        Return New Point2D(Math.Min(A.X, B.X), Math.Min(A.Y, B.Y))
    End Function

    Public Shared Operator -(ByVal A As Point2D, ByVal B As Point2D) As Point2D
        Return New Point2D(A.X - B.X, A.Y - B.Y)
    End Operator

    ''' <summary>
    ''' The format argument is not used. Output is "X Y", which Parse reads back.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements System.IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString("", FileManager.EngCultureInfo)
    End Function
    Public Overloads Overrides Function ToString() As String
        Return ToString("")
    End Function
    Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As Point2D Implements IParseable(Of Point2D).Parse
        Try
            Dim sVal() As String = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If sVal.Length = 2 Then
                Return New Point2D(Integer.Parse(sVal(0), formatProvider), Integer.Parse(sVal(1), formatProvider))
            Else
                Throw New System.Exception("Wrong Point2D format")
            End If
        Catch ex As System.Exception
            Throw New System.Exception("Point2D type mismatch", ex)
        End Try
    End Function
    Public Overloads Function Parse(ByVal Value As String) As Point2D
        Return Parse(Value, FileManager.EngCultureInfo)
    End Function

End Structure

''' <summary>
''' Lets a property editor take the "X Y" text typed by the user, as ClipAreaConverter does for ClipArea.
''' </summary>
Friend Class Point2DConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Return New Point2D().Parse(CStr(value))
    End Function
End Class
