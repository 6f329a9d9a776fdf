' SampledSpectrum holds spectral values at exactly four wavelengths, and SampledWavelengths holds
' those wavelengths with their sampling densities. Wavelengths come from SampleUniform or
' SampleVisible given a random u, and a spectrum's Sample fills a SampledSpectrum at them. ToXYZ
' forms a Monte Carlo estimate of each CIE component from the matching functions and the pdf, and
' ToRGB passes the result through a color space. The operators, ToPDF and ToXYZ assume
' four-element arrays.
Imports BELSAZO.Color

Public Structure SampledSpectrum

  ''' <summary>
  ''' Every constructor allocates four entries; a default-constructed structure has Nothing here.
  ''' </summary>
  Dim values() As Single

  ''' <summary>
  ''' Copies the first four entries, so v must have at least four.
  ''' </summary>
  Public Sub New(v() As Single)
    ReDim values(3)
    For i As Integer = 0 To 3
      values(i) = v(i)
    Next
  End Sub

  Public Sub New(c As Single)
    ReDim values(3)
    For i As Integer = 0 To 3
      values(i) = c
    Next
  End Sub


  ''' <summary>
  ''' The argument is ignored; the result is four zeros.
  ''' </summary>
  Public Sub New(ByVal [default] As Boolean)
    ReDim values(3)
  End Sub
  Public Function IsBlack() As Boolean
    For i As Integer = 0 To 3
      If values(i) <> 0 Then Return False
    Next
    Return True
  End Function

  Public Function Average() As Single
    Average = values(0)
    For i As Integer = 1 To 3
      Average = Average + values(i)
    Next
    Average = Average / 4
  End Function

  ''' <summary>
  ''' Works on a fresh copy, so neither operand's array is changed.
  ''' </summary>
  Public Shared Operator *(s As SampledSpectrum, [this] As SampledSpectrum) As SampledSpectrum

    Dim ret As SampledSpectrum = New SampledSpectrum([this].values)
    For i = 0 To 3
      ret.values(i) *= s.values(i)
    Next

    Return ret
  End Operator
  Public Shared Operator *(a As Single, [this] As SampledSpectrum) As SampledSpectrum

    Dim ret As SampledSpectrum = New SampledSpectrum([this].values)

    For i As Integer = 0 To 3
      ret.values(i) *= a
    Next
    Return ret
  End Operator

  ''' <summary>
  ''' Averages x̄(λ)·S(λ)/p(λ) over the four samples and normalizes by the Y integral. Samples with
  ''' zero pdf add nothing instead of dividing by zero.
  ''' </summary>
  Private Function getXYZComponent(XYZComponent As SampledSpectrum, pdf As SampledSpectrum) As Single

    Dim sum As Single = 0

    For i As Integer = 0 To 3
      Dim value As Single = XYZComponent.values(i) * values(i)
      sum += If(pdf.values(i) = 0.0F, 0.0F, value / pdf.values(i))
    Next

    Return sum / 4.0! / modSpectrum.CIE_Y_integral
  End Function

  Friend Function ToXYZ(lambda As SampledWavelengths) As XYZ
    Dim x, y, z As SampledSpectrum
    x = Spectra.modInnerSpectrum.x.Sample(lambda)
    y = Spectra.modInnerSpectrum.y.Sample(lambda)
    z = Spectra.modInnerSpectrum.z.Sample(lambda)

    ' The same wavelengths supply both the matching-function samples and the densities, so every
    ' term divides by its own sample's pdf.
    Dim pdf As SampledSpectrum = lambda.ToPDF
    Return New XYZ(getXYZComponent(x, pdf), getXYZComponent(y, pdf), getXYZComponent(z, pdf))
  End Function

  Friend Function ToRGB(lambda As SampledWavelengths, cs As RGBColorSpace) As ColorF
    Dim xyz As XYZ = Me.ToXYZ(lambda)
    Return cs.ToRGB(xyz)
  End Function
End Structure

Public Class SampledWavelengths
  Public lambda() As Single
  Public pdf() As Single
  ''' <summary>
  ''' Compares both arrays; &lt;&gt; returns exactly the negation of this test.
  ''' </summary>
  Public Shared Operator =(A As SampledWavelengths, B As SampledWavelengths) As Boolean
    If Not AreArraysEqual(Of Single)(A.lambda, B.lambda) Then Return False
    If Not AreArraysEqual(Of Single)(A.pdf, B.pdf) Then Return False
    Return True
  End Operator
  Public Shared Operator <>(A As SampledWavelengths, B As SampledWavelengths) As Boolean
    If Not AreArraysEqual(Of Single)(A.lambda, B.lambda) Then Return True
    If Not AreArraysEqual(Of Single)(A.pdf, B.pdf) Then Return True
    Return False
  End Operator


  Public Sub New()
    ReDim lambda(3)
    ReDim pdf(3)
  End Sub

  ''' <summary>
  ''' pdf stays Nothing here, so ToPDF and ToXYZ need it assigned first.
  ''' </summary>
  Public Sub New(_lambda As Single())
    lambda = _lambda
  End Sub

  Public Shared Function SampleUniform(ByVal u As Single, Optional lambda_min As Single = 360.0F, Optional lambda_max As Single = 830.0F) As SampledWavelengths
    Dim swl As New SampledWavelengths
    ' Only the first wavelength comes from u; the other three are spaced a quarter of the range
    ' apart and wrap past lambda_max. u = 0.9 gives 783, 430.5, 548 and 665.5.
    swl.lambda(0) = Lerp(u, lambda_min, lambda_max)
    ' Initialize _lambda_ for remaining wavelengths
    Dim delta = (lambda_max - lambda_min) / 4
    For i As Integer = 1 To 3
      swl.lambda(i) = swl.lambda(i - 1) + delta
      If swl.lambda(i) > lambda_max Then swl.lambda(i) = lambda_min + (swl.lambda(i) - lambda_max)
    Next

    ' Compute PDF for sampled wavelengths
    For i As Integer = 0 To 3
      ' Uniform density: 1/470 ≈ 0.00213 per nm for the default range.
      swl.pdf(i) = 1.0F / (lambda_max - lambda_min)
    Next

    Return swl
  End Function
  Shared Function cosh(ByVal value As Double) As Double
    ' cos(ix) = cosh(x)
    Dim ex As Double = Math.Exp(value)
    cosh = (ex + 1 / ex) / 2
  End Function

  ''' <summary>
  ''' Density of SampleVisibleWavelengths. It is zero outside 360..830 and peaks at 538 nm, where
  ''' cosh is 1 and the value is 0.0039398042.
  ''' </summary>
  Private Shared Function VisibleWavelengthsPDF(lambda As Single) As Single
    If lambda < 360.0F Or lambda > 830.0F Then Return 0.0F
    Return 0.0039398042! / Sqr(CSng(cosh(0.0072F * (lambda - 538.0!))))
  End Function

  Private Shared Function SampleVisibleWavelengths(u As Single) As Single
    ' Inverse-CDF sampling: u = 0 gives about 360 nm, u = 0.5 about 545.9 nm and u = 1 about 830
    ' nm.
    Return 538.0F - 138.888889F * atanh(0.85691065F - 1.82750197F * u)
  End Function

  Private Shared Function atanh(x As Single) As Single
    Return CSng((Math.Log(1 + x) - Math.Log(1 - x)) / 2)
  End Function

  Public Shared Function SampleVisible(ByVal u As Single) As SampledWavelengths
    Dim swl As New SampledWavelengths
    For i As Integer = 0 To 3
      ' Compute up for ith wavelength sample and update
      Dim up As Single = u + CSng(i) / 4.0F
      If up > 1 Then up -= 1
      swl.lambda(i) = SampleVisibleWavelengths(up)
      swl.pdf(i) = VisibleWavelengthsPDF(swl.lambda(i))
    Next
    Return swl
  End Function
  Friend Function ToPDF() As SampledSpectrum
    ' Copies the densities into a SampledSpectrum for per-sample division in ToXYZ.
    Return New SampledSpectrum(Me.pdf)
  End Function
End Class
