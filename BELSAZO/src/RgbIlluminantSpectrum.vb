' Builds an emission spectrum from an RGB color. The color is divided by twice its largest
' component, so the fitted sigmoid polynomial sees components of at most 0.5. Evaluated values are
' multiplied back by scale and by the color space's illuminant.
Imports BELSAZO.Color

Friend Structure RGBIlluminantSpectrum
  Implements iSpectrum

  Dim scale As Single
  Dim rsp As RGBSigmoidPolynomial

  Public illuminant As DenselySampledSpectrum

  Friend Sub New(cs As RGBColorSpace, rgb As ColorF)
    illuminant = cs.illuminant
    Dim m As Single = MAX3(rgb.R, rgb.G, rgb.B)
    ' (2, 1, 0) gives m = 2 and scale = 4, so the table is asked for (0.5, 0.25, 0); black uses
    ' ColorF.Zero and scale 0.
    scale = 2 * m
    rsp = cs.ToRGBCoeffs(If(scale <> 0.0F, rgb / scale, ColorF.Zero))
  End Sub
  Public Function items(lambda As Single) As Single Implements iSpectrum.items
    If IsNothing(Me.illuminant) Then Return 0
    Return scale * Me.rsp.Items(lambda) * Me.illuminant.items(lambda)
  End Function
  Public Function Sample(ByVal lambda As SampledWavelengths) As SampledSpectrum Implements iSpectrum.Sample
    If IsNothing(Me.illuminant) Then Return New SampledSpectrum(0.0F)
    Dim s As SampledSpectrum = New SampledSpectrum(True)
    For i As Integer = 0 To 3
      s.values(i) = Me.scale * Me.rsp.Items(lambda.lambda(i))
    Next
    ' Per-wavelength product of the scaled polynomial and the illuminant sampled at the same four
    ' wavelengths.
    Return s * Me.illuminant.Sample(lambda)
  End Function

End Structure
