' Turns an RGB reflectance into a spectrum. The color space's table fits sigmoid-polynomial
' coefficients to the color, and Sample evaluates them at each of the four sampled wavelengths.
Imports BELSAZO.Color

Friend Structure RGBAlbedoSpectrum
  Implements iSpectrum
  Dim scale As Single
  Dim rsp As RGBSigmoidPolynomial

  Public Sub New(cs As RGBColorSpace, rgb As ColorF)
    scale = 1.0
    rsp = cs.ToRGBCoeffs(rgb)
  End Sub
  Public Function Sample(ByVal lambda As SampledWavelengths) As SampledSpectrum Implements iSpectrum.Sample
    Dim s As SampledSpectrum = New SampledSpectrum(True)
    For i As Integer = 0 To 3
      s.values(i) = rsp.Items(lambda.lambda(i))
    Next
    Return s
  End Function
  Public Function items(lambda As Single) As Single Implements iSpectrum.items
    Return 0.0!
  End Function
End Structure
