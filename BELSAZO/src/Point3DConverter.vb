Imports System.ComponentModel
Imports BELSAZO.File

''' <summary>
''' Lets a property grid show and edit a Point3D (a position, rotation, scale or size) as the
''' "x y z" text that ToString writes and Parse reads, in the culture of the files. Not expandable:
''' X, Y and Z are fields, which a grid does not list.
''' </summary>
Friend Class Point3DConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Return New Point3D().Parse(CStr(value), FileManager.EngCultureInfo)
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is Point3D Then
            Return CType(value, Point3D).ToString(FileManager.EngCultureInfo)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class
