' Turns spectra into CIE XYZ and photometric values by summing products at whole-nanometre
' wavelengths from 360 to 830, reads named spectra and the x, y, z matching curves from
' Spectra.modInnerSpectrum, and adds safe per-sample division and blackbody radiance.
Option Strict On
Option Explicit On
Option Infer Off

Friend Module modSpectrum
   Public Const g_Lambda_min As Single = 360
   Public Const g_Lambda_max As Single = 830
   Public Const NSpectrumSamples As Int32 = 4
   Public Const CIE_Y_integral As Single = 106.856895

   Public Function GetNamedSpectrum(ByVal name As String) As iSpectrum
      Return Spectra.modInnerSpectrum.namedSpectra.Item(name)
   End Function

   Public Function InnerProduct(ByVal f As iSpectrum, ByVal g As iSpectrum) As Single
      Dim integral As Single = 0
      ' With step 1 this visits the 471 wavelengths 360 through 830 inclusive, and each is passed
      ' to items as a Single.
      For lambda As Single = g_Lambda_min To g_Lambda_max
         integral += f.items(lambda) * g.items(lambda)
      Next lambda
      Return integral
   End Function

   Public Function SpectrumToPhotometric(ByVal s As iSpectrum) As Single
      Dim integral As Single = 0
      For lambda As Single = g_Lambda_min To g_Lambda_max
         integral += Spectra.modInnerSpectrum.y.items(lambda) * s.items(lambda)
      Next lambda
      Return integral
   End Function

   Public Function SpectrumToXYZ(ByVal s As iSpectrum) As XYZ
      ' One shared division by CIE_Y_integral scales all three sums.
      Return New XYZ(InnerProduct(CType(Spectra.modInnerSpectrum.x, iSpectrum), s), InnerProduct(CType(Spectra.modInnerSpectrum.y, iSpectrum), s), InnerProduct(CType(Spectra.modInnerSpectrum.z, iSpectrum), s)) / CIE_Y_integral
   End Function

   Public Function SafeDiv(ByVal a As SampledSpectrum, ByVal b As SampledSpectrum) As SampledSpectrum
      Dim res As New SampledSpectrum(True)
      For i As Int32 = 0 To NSpectrumSamples - 1
         ' A zero divisor gives 0 rather than Infinity or NaN.
         If b.values(i) <> 0 Then
            res.values(i) = a.values(i) / b.values(i)
         Else
            res.values(i) = 0
         End If
      Next i
      Return res
   End Function

   Public Function Blackbody(ByVal lambda As Single, ByVal T As Single) As Single
      ' A non-positive temperature returns 0 before T is used as a divisor.
      If T <= 0 Then
         Return 0
      End If
      Dim c As Single = 2.9979245E+08F
      Dim h As Single = 6.6260697E-34F
      Dim kb As Single = 1.3806487E-23F
      ' Converts nanometres to metres, so 500 becomes 5E-07, as Planck's formula expects.
      Dim l As Single = lambda * 1.0E-09F
      Return CSng(2 * h * c * c / (l ^ 5 * (Math.Exp(h * c / (l * kb * T)) - 1)))
   End Function

End Module
