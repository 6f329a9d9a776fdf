Namespace Element

    ''' <summary>
    ''' Attached to BaseElements through its TypeConverter attribute, so a property grid shows each
    ''' collection as its element count in parentheses instead of a type name.
    ''' </summary>
    Friend Class BaseElementsConverter
        Inherits System.ComponentModel.TypeConverter

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, _
                                            culture As System.Globalization.CultureInfo, _
                                            value As Object, _
                                            destinationType As System.Type) As Object

            ' Any value that is not a BaseElements, including Nothing, shows as "(none)".
            If destinationType Is GetType(System.String) Then
                If TypeOf value Is BaseElements Then
                    Dim objElements As BaseElements = DirectCast(value, BaseElements)
                    ' Count reads the underlying Collection, so three elements show as "(3)" and
                    ' an empty collection as "(0)", which is distinct from "(none)".
                    Return "(" & objElements.Count & ")"
                Else
                    Return "(none)"
                End If
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)

        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            ' Strings are handled here; any other destination type is left to the base converter.
            If destinationType Is GetType(System.String) Then
                ' This agrees with ConvertTo, whose String branch returns text in both of its
                ' cases.
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

    End Class

End Namespace
