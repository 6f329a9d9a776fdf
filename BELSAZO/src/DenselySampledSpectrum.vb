''' <summary>
''' Stores a spectrum as one value per integer wavelength from lambda_min to lambda_max (360 to 830
''' by default), copied once from the source spectrum when it is built, so 360..830 gives 471
''' entries. items and Sample both round the wavelength to the nearest integer with CInt and read
''' the shared values array: 500.4 nm reads offset 140. Any wavelength outside the stored range
''' returns 0. A default-constructed value has no values array.
''' </summary>
Friend Structure DenselySampledSpectrum
  Implements iSpectrum

  Dim lambda_min As Integer, lambda_max As Integer
  Private values() As Single

  Public Sub New(s As iSpectrum)
    DenselySampledSpectrumNew(spec:=s, _lambda_min:=360, _lambda_max:=830)
  End Sub
  Public Sub New(ByVal spec As iSpectrum, ByVal _lambda_min As Integer, ByVal Optional _lambda_max As Integer = 830)
    DenselySampledSpectrumNew(spec, _lambda_min, _lambda_max)
  End Sub

  Private Sub DenselySampledSpectrumNew(ByVal spec As iSpectrum, ByVal Optional _lambda_min As Integer = 360, ByVal Optional _lambda_max As Integer = 830)
    Me.lambda_min = _lambda_min
    Me.lambda_max = _lambda_max
    ReDim values(lambda_max - lambda_min)
    For l As Integer = lambda_min To lambda_max
      values(l - lambda_min) = spec.items(l)
    Next
  End Sub


  Function Sample(ByVal lambda As SampledWavelengths) As SampledSpectrum Implements iSpectrum.Sample
    Dim s As SampledSpectrum = New SampledSpectrum(True)
    For i As Integer = 0 To 3
      Dim offset As Integer = CInt(lambda.lambda(i) - lambda_min)
      If offset < 0 Or offset >= values.Length Then
        s.values(i) = 0
      Else
        s.values(i) = values(offset)
      End If
    Next
    Return s
  End Function

  Public Function items(ByVal lambda As Single) As Single Implements iSpectrum.items
    Dim offset As Integer = CInt(lambda) - lambda_min
    If offset < 0 Or offset >= values.Length Then
      items = 0
    Else
      items = values(offset)
    End If
  End Function

End Structure
