' Provides two analytic spectra: a constant value at every wavelength, and a blackbody at
' temperature T scaled so that its peak equals 1. BlackbodySpectrum is also a string-convertible
' value that formats and parses as just its temperature. BlackbodySpectrumConverter sends
' TypeConverter string conversions through those ToString and Parse methods using the engineering
' culture. Two blackbodies compare equal when their temperatures match.
Imports System.ComponentModel

Friend Structure ConstantSpectrum
  Implements iSpectrum

  Public c As Single
  Sub New(_c As Single)
    c = _c
  End Sub

  Public Function items(lambda As Single) As Single Implements iSpectrum.items
    Return c
  End Function

  Function Sample(ByVal lambda As SampledWavelengths) As SampledSpectrum Implements iSpectrum.Sample
    Return New SampledSpectrum(c)
  End Function

End Structure


<TypeConverter(GetType(BlackbodySpectrumConverter))>
Public Structure BlackbodySpectrum
  Implements iSpectrum
  Implements System.IFormattable
  Implements IParseable(Of BlackbodySpectrum)

  Dim T As Single
  Dim normalizationFactor As Single

  Sub New(_T As Single)
    T = _T
    ' Wien's displacement law gives the peak wavelength in metres. T = 6500 gives about 4.458e-7
    ' m, which the next line converts to about 445.8 nm.
    Dim lambdaMax As Single = 0.0028977721F / T
    ' Dividing by the peak value makes items return 1 at the peak wavelength and less elsewhere.
    normalizationFactor = 1 / Blackbody(lambdaMax * 1000000000.0F, Me.T)
  End Sub

  Function items(lambda As Single) As Single Implements iSpectrum.items
    Return Blackbody(lambda, Me.T) * Me.normalizationFactor
  End Function

  Function Sample(ByVal lambda As SampledWavelengths) As SampledSpectrum Implements iSpectrum.Sample
    Dim s As SampledSpectrum = New SampledSpectrum(True)
    For i As Integer = 0 To 3
      s.values(i) = Blackbody(lambda.lambda(i), Me.T) * Me.normalizationFactor
    Next
    Return s
  End Function

  ''' <summary>
  ''' Only T is compared, because normalizationFactor is derived from T alone.
  ''' </summary>
  Public Shared Operator =(A As BlackbodySpectrum, B As BlackbodySpectrum) As Boolean
    Return A.T = B.T
  End Operator

  Public Shared Operator <>(A As BlackbodySpectrum, B As BlackbodySpectrum) As Boolean
    Return Not (A.T = B.T)
  End Operator

  Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
    ' The format argument is not used; only the provider decides how T is written.
    Return T.ToString(formatProvider)
  End Function
  Overloads Function ToString(ByVal format As String) As String
    ' Its format argument is not used either, and the output always follows EngCultureInfo;
    ' ToString() comes here too.
    Return ToString("", File.FileManager.EngCultureInfo)
  End Function
  Overrides Function ToString() As String
    Return ToString("")
  End Function
  Overloads Function ToString(ByVal formatProvider As System.IFormatProvider) As String
    Return ToString("", formatProvider)
  End Function

  ''' <summary>
  ''' An instance method whose result depends only on Value. Any parse failure is rethrown as
  ''' "Spectrum type mismatch" with the original exception as its inner exception.
  ''' </summary>
  Overloads Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As BlackbodySpectrum Implements IParseable(Of BlackbodySpectrum).Parse
    Try
      Dim v_T As Single = Single.Parse(Value, formatProvider)
      Return New BlackbodySpectrum(v_T)
    Catch ex As System.Exception
      Throw New System.Exception("Spectrum type mismatch", ex)
    End Try
  End Function
  Overloads Function Parse(ByVal Value As String) As BlackbodySpectrum
    Return Parse(Value, File.FileManager.EngCultureInfo)
  End Function

End Structure


Friend Class BlackbodySpectrumConverter : Inherits TypeConverter
  Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
    If sourceType Is GetType(String) Then
      Return True
    Else
      CanConvertFrom = MyBase.CanConvertFrom(context, sourceType)
    End If
  End Function

  ' Overrides the ConvertFrom method of TypeConverter.
  Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
    ' Parse is an instance member, so a default value is created only to call it.
    Dim V As New BlackbodySpectrum
    V = V
    ' The culture argument passed in is not used; text is always read with EngCultureInfo.
    Return V.Parse(CStr(value), File.FileManager.EngCultureInfo)
  End Function

  Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext,
                                    ByVal culture As System.Globalization.CultureInfo,
                                    ByVal value As Object,
                                    ByVal destinationType As Type) As Object
    ' String output is the temperature from ToString(); every other case goes to the base
    ' converter.
    If destinationType Is GetType(String) AndAlso TypeOf value Is BlackbodySpectrum Then
      value = DirectCast(value, BlackbodySpectrum).ToString()
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
    If destinationType Is GetType(BlackbodySpectrum) Then
      Return True
    Else
      CanConvertTo = MyBase.CanConvertTo(context, destinationType)

    End If
  End Function

End Class
