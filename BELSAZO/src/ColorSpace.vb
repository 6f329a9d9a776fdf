' Turns an RGB color into three sigmoid-polynomial coefficients by looking them up in a
' precomputed table, and defines an XYZ tristimulus value with chromaticity conversion, scaling,
' indexing and matrix multiplication. Initialize builds the shared sRGB table once from the stored
' scale and coefficient data. It must run before RGBColorSpace.Initialize, which reads
' RGBToSpectrumTable.sRGB. items takes the largest RGB component as z, scales the other two into
' grid coordinates x and y, and blends the eight surrounding table cells. XYZ values feed the
' color-space matrix setup and the spectrum-to-RGB path.
Imports BELSAZO.Color

''' <summary>
''' coeffs is indexed as (largest channel, z node, y cell, x cell, coefficient 0..2).
''' </summary>
Friend Class RGBToSpectrumTable
  ''' <summary>
  ''' Grid resolution on every axis; x and y cell indices stay within 0..res-2 so that index+1 is
  ''' still inside the table.
  ''' </summary>
  Const res As Integer = 64
  ''' <summary>
  ''' Stays Nothing until Initialize runs.
  ''' </summary>
  Public Shared sRGB As RGBToSpectrumTable
  Public zNodes() As Single
  Public coeffs(,,,,) As Single

  Public Sub New(_zNodes() As Single, _coeffs(,,,,) As Single)
    zNodes = _zNodes
    coeffs = _coeffs
  End Sub

  Public Shared Sub Initialize()
    sRGB = New RGBToSpectrumTable(Spectra.modInnerSpectrum.sRGBToSpectrumTable_Scale, Spectra.modInnerSpectrum.sRGBToSpectrumTable_Data)
  End Sub


  Public Function items(ByVal rgb As ColorF) As RGBSigmoidPolynomial
    ' Grey colors skip the table. c2 is chosen so that s(c2) equals R: R=0.25 gives c2 ≈ -0.577
    ' and s ≈ 0.25. R=0 or R=1 gives an infinite c2, which s maps to 0 or 1.
    If rgb.R = rgb.G And rgb.G = rgb.B Then
      Return New RGBSigmoidPolynomial(0.0F, 0.0F, CSng((rgb.R - 0.5F) / Math.Sqrt(rgb.R * (1.0F - rgb.R))))
    Else
      ' Index of the largest channel; ties go to the later channel, so (0.2, 0.5, 0.5) picks 2.
      Dim maxc As Integer = If(rgb.R > rgb.G, If(rgb.R > rgb.B, 0, 2), If(rgb.G > rgb.B, 1, 2))
      Dim z As Single = rgb(maxc)
      ' The other two channels, taken in cyclic order after maxc, are divided by the maximum,
      ' which puts x and y in 0..res-1.
      Dim x As Single = rgb(CInt((maxc + 1) Mod 3)) * (res - 1) / z
      Dim y As Single = rgb(CInt((maxc + 2) Mod 3)) * (res - 1) / z
      ' Clamping keeps xi+1 in range. x = 63 gives xi = 62 and dx = 1, so the top edge is still
      ' interpolated exactly.
      Dim xi As Integer = Math.Min(CInt(Math.Floor(x)), res - 2)
      Dim yi As Integer = Math.Min(CInt(Math.Floor(y)), res - 2)
      ' x and y are found by scaling, but z's cell comes from a search over zNodes. dz is then z's
      ' fraction between zNodes(zi) and zNodes(zi+1).
      Dim zi As Integer = FindInterval(res, Function(i As Integer) CBool(Me.zNodes(i) < z))
      Dim dx As Single = x - xi
      Dim dy As Single = y - yi
      Dim dz As Single = (z - Me.zNodes(zi)) / (Me.zNodes(zi + 1) - Me.zNodes(zi))
      Dim c(2) As Single
      For i As Integer = 0 To 2
        ' Trilinear blend for coefficient i: first along x, then along y, then between the two z
        ' slices.
        c(i) = Lerp(dz, Lerp(dy, Lerp(dx, Me.coeffs(maxc, zi + 0, yi + 0, xi + 0, i), Me.coeffs(maxc, zi + 0, yi + 0, xi + 1, i)), Lerp(dx, Me.coeffs(maxc, zi + 0, yi + 1, xi + 0, i), Me.coeffs(maxc, zi + 0, yi + 1, xi + 1, i))), Lerp(dy, Lerp(dx, Me.coeffs(maxc, zi + 1, yi + 0, xi + 0, i), Me.coeffs(maxc, zi + 1, yi + 0, xi + 1, i)), Lerp(dx, Me.coeffs(maxc, zi + 1, yi + 1, xi + 0, i), Me.coeffs(maxc, zi + 1, yi + 1, xi + 1, i))))
      Next
      Return New RGBSigmoidPolynomial(c(0), c(1), c(2))
    End If
  End Function
End Class


Friend Structure XYZ
  Public X As Single
  Public Y As Single
  Public Z As Single

  Public Sub New(_X As Single, _Y As Single, _Z As Single)
    X = _X
    Y = _Y
    Z = _Z
  End Sub

  ''' <summary>
  ''' Chromaticity (x, y); an all-zero XYZ gives NaN.
  ''' </summary>
  Public Function xy() As PointF2D
    Return New PointF2D(X / (X + Y + Z), Y / (X + Y + Z))
  End Function
  ''' <summary>
  ''' Inverse of xy at luminance Y; y = 0 returns black instead of dividing by zero. (0.64, 0.33)
  ''' with Y = 1 gives X ≈ 1.939, Z ≈ 0.091.
  ''' </summary>
  Public Shared Function FromxyY(xy As PointF2D, Optional Y As Single = 1.0) As XYZ
    If xy.Y = 0 Then Return New XYZ(0, 0, 0)
    Return New BELSAZO.XYZ(xy.X * Y / xy.Y, Y, (1 - xy.X - xy.Y) * Y / xy.Y)
  End Function
  Public Shared Operator /(this As XYZ, a As Single) As XYZ
    Dim nvalue As XYZ = New XYZ(this.X, this.Y, this.Z)
    nvalue.X /= a
    nvalue.Y /= a
    nvalue.Z /= a
    Return nvalue
  End Operator
  ''' <summary>
  ''' r starts at all zeros; each row of m is dotted with v through the default indexer.
  ''' </summary>
  Public Shared Operator *(m As modMatrix.Matrix3, v As XYZ) As XYZ
    Dim r As XYZ = Nothing
    For i As Integer = 0 To 2
      For j As Integer = 0 To 2
        r(i) += m.M3(i, j) * v(j)
      Next
    Next
    Return r
  End Operator

  ''' <summary>
  ''' Any index other than 0 or 1 reads or writes Z.
  ''' </summary>
  Default Public Property items(c As Integer) As Single
    Get
      If c = 0 Then Return X
      If c = 1 Then Return Y
      Return Z
    End Get
    Set(value As Single)
      If c = 0 Then X = value : Exit Property
      If c = 1 Then Y = value : Exit Property
      Z = value : Exit Property
    End Set
  End Property
End Structure
