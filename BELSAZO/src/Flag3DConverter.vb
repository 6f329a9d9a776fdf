' Converts Flag3D values to and from text, such as for editing in a property grid, because Flag3D
' names this class in its TypeConverter attribute. Text goes in through ConvertFrom as three
' semicolon-separated Boolean words. ConvertTo writes the same "x; y; z" layout, so its output can
' be read back by ConvertFrom.
Option Compare Text

Imports System.ComponentModel
Imports System.Globalization

Friend Class Flag3DConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

        If TypeOf value Is String Then
            Try
                ' Parts are taken in order as X, Y and Z, and any extra parts are ignored. For
                ' example, "True; False; True" gives X True, Y False and Z True, since
                ' Boolean.Parse trims the leading spaces. Fewer than three parts makes the
                ' indexing fail, and so does any word that is not a Boolean. Both failures are
                ' caught and rethrown as an ArgumentException that shows the expected layout.
                Dim s() As String = Split(value, ";")

                If Not IsNothing(s) Then
                    Dim v As New Flag3D
                    If Not IsNothing(s(0)) Then
                        v.X = Boolean.Parse(s(0))
                    End If
                    If Not IsNothing(s(1)) Then
                        v.Y = Boolean.Parse(s(1))
                    End If
                    If Not IsNothing(s(2)) Then
                        v.Z = Boolean.Parse(s(2))
                    End If

                    Return v


                End If
            Catch ex As System.Exception
                Throw New ArgumentException("Can not convert '" & value.ToString() & "' to type Flag3D (es: 'x; y; z')")
            End Try

        End If
        Return MyBase.ConvertFrom(context, culture, value)

    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object

        If destinationType Is GetType(System.String) AndAlso TypeOf value Is Flag3D Then

            Dim v As Flag3D = value

            ' Each flag is formatted with the engine's English culture, and the parts are joined
            ' with "; " so the text matches what ConvertFrom splits on.
            Return v.X.ToString(File.FileManager.EngCultureInfo) & "; " & v.Y.ToString(File.FileManager.EngCultureInfo) & "; " & v.Z.ToString(File.FileManager.EngCultureInfo)

        Else
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End If
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        ' Only a String target is handled here. All other targets are decided by the base
        ' converter.
        If destinationType Is GetType(System.String) = True Then
            Return True
        Else
            Return MyBase.CanConvertTo(context, destinationType)
        End If
    End Function
End Class
