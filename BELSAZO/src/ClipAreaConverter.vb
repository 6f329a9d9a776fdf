Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Globalization
Imports BELSAZO.File

''' <summary>
''' Definisce l'aspetto di ClipArea
''' </summary>
''' <remarks></remarks>
Friend Class ClipAreaConverter
    Inherits ExpandableObjectConverter

    ''' <summary>
    ''' Verifica che sourcetype sia string
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="sourceType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Accepting strings lets a property editor take the "Left Top Right Down" text typed by
        ' the user.
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    ''' <summary>
    ''' Richiama il metodo Parse
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="culture"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' Parse is an instance member, so a default ClipArea is needed only as the receiver. Its
        ' field values play no part in the result.
        Dim Effetto As New ClipArea

        ' The culture passed in is not used. EngCultureInfo matches what ClipArea.ToString()
        ' writes, so edited text parses the same way in any locale.
        Return Effetto.Parse(CStr(value), FileManager.EngCultureInfo)
    End Function

    ''' <summary>
    ''' Richiama il metodo ToString
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="culture"></param>
    ''' <param name="value"></param>
    ''' <param name="destinationType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' The value is replaced by its text, and the base converter then returns that string for a
        ' String destination.
        If destinationType Is GetType(String) AndAlso TypeOf value Is ClipArea Then
            value = CType(value, ClipArea).ToString
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ''' <summary>
    ''' Verifica che destinationtype sia ClipArea
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="destinationType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        If destinationType Is GetType(ClipArea) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

End Class
