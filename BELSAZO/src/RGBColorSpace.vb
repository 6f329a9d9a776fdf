' Defines a sigmoid-wrapped polynomial in wavelength, and an RGB color space built from three
' primary chromaticities and an illuminant. The constructor samples the illuminant densely and
' takes its XYZ as the white point. It then scales each primary's XYZ column so that RGB (1,1,1)
' maps to that white, and inverts the result for the XYZ-to-RGB direction. ToRGBCoeffs passes RGB
' to the space's lookup table, and ToRGB applies the inverse matrix. Initialize reads
' RGBToSpectrumTable.sRGB, so that table must be initialized first.
Imports BELSAZO.Color

Friend Structure RGBSigmoidPolynomial
  Dim c0 As Single, c1 As Single, c2 As Single
  Public Sub New(_c0 As Single, _c1 As Single, _c2 As Single)
    c0 = _c0
    c1 = _c1
    c2 = _c2
  End Sub
  Public Function items(lambda As Single) As Single
    Return s(EvaluatePolynomial(lambda, c2, {c1, c0}))
  End Function
  Private Function s(x As Single) As Single
    If Single.IsInfinity(x) Then Return If(x > 0, 1, 0)
    ' Maps any finite x into (0, 1): x = 0 gives 0.5 and x = 1 gives about 0.854. Infinities are
    ' handled before this line because ∞/∞ would be NaN.
    Return 0.5 + x / (2 * Math.Sqrt(1 + Sqr(x)))
  End Function

End Structure


Friend Class RGBColorSpace
  Public Shared sRGB As RGBColorSpace
  Public Shared DCI_P3 As RGBColorSpace
  Public Shared Rec2020 As RGBColorSpace
  Public Shared ACES2065_1 As RGBColorSpace

  Dim r As PointF2D, g As PointF2D, b As PointF2D, w As PointF2D
  Public illuminant As DenselySampledSpectrum
  Dim XYZFromRGB As modMatrix.Matrix3, RGBFromXYZ As modMatrix.Matrix3
  Dim _rgbToSpectrumTable As RGBToSpectrumTable

  Public Sub New(_r As PointF2D, _g As PointF2D, _b As PointF2D, _illuminant As iSpectrum, rgbToSpec As RGBToSpectrumTable)
    r = _r
    g = _g
    b = _b
    illuminant = New DenselySampledSpectrum(_illuminant)
    _rgbToSpectrumTable = rgbToSpec

    Dim Wxyz As XYZ = SpectrumToXYZ(Me.illuminant)
    w = Wxyz.xy

    Dim XYZr As XYZ = XYZ.FromxyY(r), XYZg As XYZ = XYZ.FromxyY(g), XYZb As XYZ = XYZ.FromxyY(b)
    ' Columns are the XYZ of the red, green and blue primaries, each at luminance 1.
    Dim XYZFromRGBT As New modMatrix.Matrix3({XYZr.X, XYZg.X, XYZb.X, XYZr.Y, XYZg.Y, XYZb.Y, XYZr.Z, XYZg.Z, XYZb.Z})
    ' Solves for per-primary weights whose weighted sum of primaries reproduces the white point
    ' Wxyz.
    Dim rgb As XYZ = modMatrix.Matrix3.Inverse(XYZFromRGBT) * Wxyz
    ' Scaling each column by its weight makes RGB (1,1,1) land exactly on the illuminant's white.
    XYZFromRGB = XYZFromRGBT * modMatrix.Matrix3.Diag(New Single() {rgb.X, rgb.Y, rgb.Z})
    RGBFromXYZ = modMatrix.Matrix3.Inverse(XYZFromRGB)
  End Sub

  Public Shared Sub Initialize()
    sRGB = New RGBColorSpace(New PointF2D(0.64F, 0.33F), New PointF2D(0.3F, 0.6F), New PointF2D(0.15F, 0.06F),
                               GetNamedSpectrum("stdillum-D65"),
                               RGBToSpectrumTable.sRGB
                               )
  End Sub


  Public Function ToRGBCoeffs(rgb As ColorF) As RGBSigmoidPolynomial
    Return Me._rgbToSpectrumTable.Items(rgb)
  End Function

  Public Function ToRGB(_xyz As XYZ) As ColorF
    Return Mul(RGBFromXYZ, _xyz)
  End Function

  Private Function Mul(m As modMatrix.Matrix3, v As XYZ) As ColorF
    Dim a(2) As Single
    For i As Integer = 0 To 2
      a(i) = 0
      For j As Integer = 0 To 2
        a(i) += m.M3(i, j) * v(j)
      Next
    Next
    Return New ColorF(a(2), a(1), a(0))
  End Function
End Class
