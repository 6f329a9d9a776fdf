Imports System.ComponentModel
Imports BELSAZO.File

''' <summary>
''' Lets a property grid show and edit a Matrix4 as the 16 values ToString writes.
''' </summary>
Friend Class Matrix4Converter
    Inherits ExpandableObjectConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' The culture passed in is not used: the text is read with the culture ToString writes.
        Return New Matrix4().Parse(CStr(value), FileManager.EngCultureInfo)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is Matrix4 Then
            value = CType(value, Matrix4).ToString
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        If destinationType Is GetType(Matrix4) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

End Class
