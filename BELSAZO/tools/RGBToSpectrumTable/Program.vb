Imports System.IO
Imports System.Resources
Imports System.Threading.Tasks
Imports RGBToSpectrumTable.Spectra.modInnerSpectrum

''' <summary>
''' Computes the sRGB-to-spectrum table that Spectra.modInnerSpectrum reads from the resource
''' BELSAZO.RGBSpectrumTable. For every grid colour it fits the coefficients of
''' s(λ) = sigmoid(c0 λ² + c1 λ + c2), sigmoid(x) = 0.5 + x / (2 √(1 + x²)), so that s lit by D65
''' gives that colour, by Gauss-Newton on the CIELab difference. The layout is the one
''' RGBToSpectrumTable.items in ColorSpace.vb reads: coeffs(maxc, z, y, x, c) with 64 steps per axis.
''' Usage: mono RGBToSpectrumTable.exe [output .resources file]
''' </summary>
Module Program
  ''' <summary>
  ''' Grid steps per axis; the table holds 3 * res³ cells of three coefficients, one block of res³
  ''' for each channel that can be the largest.
  ''' </summary>
  Const res As Integer = 64
  Const lambdaMin As Integer = 360, lambdaMax As Integer = 830
  ''' <summary>
  ''' 471 samples at 1 nm with both ends included, so u in SpectrumRGB runs i / 470 from 0 to 1.
  ''' </summary>
  Const nLambda As Integer = lambdaMax - lambdaMin + 1

  ' RGB weight of each nanometre: RGBFromXYZ * cmf(λ) * D65(λ) / Σ D65 ȳ.
  Dim rgbWeights(2, nLambda - 1) As Double
  ''' <summary>
  ''' Filled by InitColorSpace as the XYZ of a constant reflectance of 1 under D65, with Y equal to
  ''' 1; Lab uses it as its white and the primaries are scaled to it.
  ''' </summary>
  Dim xyzWhite(2) As Double
  Dim xyzFromRgb(2, 2) As Double, rgbFromXyz(2, 2) As Double

  ''' <summary>
  ''' InitColorSpace has to run first, because every fit reads rgbWeights, xyzWhite and xyzFromRgb;
  ''' Check then reads back the file just written.
  ''' </summary>
  Sub Main(args() As String)
    Dim outPath As String = If(args.Length > 0, args(0), Path.Combine("..", "..", "src", "Resources", "RGBSpectrumTable.resources"))
    InitColorSpace()

    Dim scale(res - 1) As Single
    For k As Integer = 0 To res - 1
      ' SmoothStep applied twice packs the z nodes near both ends: k = 0 gives 0, k = 63 gives 1,
      ' and k = 1 gives about 0.0000017 (1/63 → 0.00075 → 0.0000017).
      scale(k) = CSng(SmoothStep(SmoothStep(k / (res - 1.0))))
    Next

    ' 3 * 64³ * 3 = 2,359,296 Singles.
    Dim data(3 * res * res * res * 3 - 1) As Single
    ' Each (l, j) pair writes only the cells with its own l and j, so the threads never share an
    ' output cell; the shared module arrays are only read here.
    Parallel.For(0, 3 * res, Sub(lj As Integer)
                               Dim l As Integer = lj \ res, j As Integer = lj Mod res
                               Dim y As Double = j / (res - 1.0)
                               For i As Integer = 0 To res - 1
                                 Dim x As Double = i / (res - 1.0)
                                 ' Each fit starts from the previous z, upwards and then downwards from res/5.
                                 Dim start As Integer = res \ 5
                                 ' Zeros give a flat spectrum of 0.5; GaussNewton updates c in
                                 ' place, so each k starts from the solution of the k before it.
                                 Dim c(2) As Double
                                 For k As Integer = start To res - 1
                                   FitAt(l, x, y, k, scale, c, data, i, j)
                                 Next
                                 ' Reset, so the downward pass does not start from the k = 63 fit;
                                 ' k = start is fitted twice and the second result is kept.
                                 c = New Double(2) {}
                                 For k As Integer = start To 0 Step -1
                                   FitAt(l, x, y, k, scale, c, data, i, j)
                                 Next
                               Next
                             End Sub)

    Dim scaleBytes(scale.Length * 4 - 1) As Byte, dataBytes(data.Length * 4 - 1) As Byte
    Buffer.BlockCopy(scale, 0, scaleBytes, 0, scaleBytes.Length)
    Buffer.BlockCopy(data, 0, dataBytes, 0, dataBytes.Length)
    Using w As New ResourceWriter(outPath)
      w.AddResource("sRGBToSpectrumTable_Scale", scaleBytes)
      w.AddResource("sRGBToSpectrumTable_Data", dataBytes)
    End Using
    Console.WriteLine("Written " & Path.GetFullPath(outPath))

    Check(outPath)
  End Sub

  ''' <summary>
  ''' The largest channel l gets the brightness b, and the next two channels in cyclic order get x·b
  ''' and y·b; Lookup undoes exactly this layout.
  ''' </summary>
  Private Sub FitAt(l As Integer, x As Double, y As Double, k As Integer, scale() As Single, c() As Double, data() As Single, i As Integer, j As Integer)
    Dim b As Double = scale(k)
    Dim rgb(2) As Double
    rgb(l) = b
    rgb((l + 1) Mod 3) = x * b
    rgb((l + 2) Mod 3) = y * b
    GaussNewton(rgb, c)

    ' From the normalised wavelength u = (λ - 360) / 470 to λ in nanometres.
    Dim c0 As Double = lambdaMin, c1 As Double = 1.0 / (lambdaMax - lambdaMin)
    ' Row-major order (l, k, j, i, coefficient), the same order as the .NET array coeffs(2, res-1,
    ' res-1, res-1, 2) that Check copies the bytes into.
    Dim idx As Integer = (((l * res + k) * res + j) * res + i) * 3
    ' Here c0 and c1 are lambdaMin and 1/470. Substituting u = (λ - c0)·c1 and expanding gives
    ' these terms; at λ = 360 the λ² and λ parts cancel and the polynomial equals c(2), as it does
    ' at u = 0.
    data(idx + 0) = CSng(c(0) * c1 * c1)
    data(idx + 1) = CSng(c(1) * c1 - 2 * c(0) * c0 * c1 * c1)
    data(idx + 2) = CSng(c(2) - c(1) * c0 * c1 + c(0) * (c0 * c1) * (c0 * c1))
  End Sub

  Private Function SmoothStep(x As Double) As Double
    ' Maps 0 to 0, 0.5 to 0.5 and 1 to 1, with zero slope at both ends.
    Return x * x * (3.0 - 2.0 * x)
  End Function

  Private Function Sigmoid(x As Double) As Double
    ' Keeps every reflectance inside (0, 1): 0 gives 0.5 and 1 gives about 0.854.
    Return 0.5 + x / (2 * Math.Sqrt(1 + x * x))
  End Function

  Private Sub InitColorSpace()
    ' D65 at 1 nm, linear between the 5 nm samples, scaled so that its Y is 1, as
    ' PiecewiseLinearSpectrum.FromInterleaved(..., True) does.
    Dim d65(nLambda - 1) As Double
    For i As Integer = 0 To nLambda - 1
      ' The clamp keeps k + 1 a valid index into CIE_D65; at multiples of 5 the fraction is 0, so
      ' the sample is taken as it is.
      Dim k As Integer = Math.Min(i \ 5, CIE_D65.Length - 2)
      d65(i) = CIE_D65(k) + (CIE_D65(k + 1) - CIE_D65(k)) * (i - 5 * k) / 5.0
    Next
    Dim yInt As Double = 0
    For i As Integer = 0 To nLambda - 1
      ' Dividing the weights by this sum gives Y = 1 for a reflectance of 1.
      yInt += d65(i) * CIE_Y(i)
    Next
    Dim xyzWeights(2, nLambda - 1) As Double
    For i As Integer = 0 To nLambda - 1
      xyzWeights(0, i) = CIE_X(i) * d65(i) / yInt
      xyzWeights(1, i) = CIE_Y(i) * d65(i) / yInt
      xyzWeights(2, i) = CIE_Z(i) * d65(i) / yInt
      For c As Integer = 0 To 2
        xyzWhite(c) += xyzWeights(c, i)
      Next
    Next

    ' The sRGB primaries and the white of the illuminant, as RGBColorSpace builds them.
    Dim prim(,) As Double = {{0.64, 0.33}, {0.3, 0.6}, {0.15, 0.06}}
    Dim m(2, 2) As Double
    For p As Integer = 0 To 2
      ' Each column is a primary's XYZ with Y = 1 from its chromaticity, for example red:
      ' (0.64/0.33 ≈ 1.939, 1, 0.03/0.33 ≈ 0.091).
      m(0, p) = prim(p, 0) / prim(p, 1)
      m(1, p) = 1
      m(2, p) = (1 - prim(p, 0) - prim(p, 1)) / prim(p, 1)
    Next
    ' Solves m·s = white, so RGB (1, 1, 1) maps exactly to xyzWhite.
    Dim s() As Double = Mul(Inverse(m), xyzWhite)
    For r As Integer = 0 To 2
      For p As Integer = 0 To 2
        xyzFromRgb(r, p) = m(r, p) * s(p)
      Next
    Next
    rgbFromXyz = Inverse(xyzFromRgb)

    ' Folds the matrix into the per-wavelength weights, so one pass over a spectrum gives linear
    ' RGB directly; reflectance 1 gives about (1, 1, 1).
    For i As Integer = 0 To nLambda - 1
      For r As Integer = 0 To 2
        For c As Integer = 0 To 2
          rgbWeights(r, i) += rgbFromXyz(r, c) * xyzWeights(c, i)
        Next
      Next
    Next
  End Sub

  Private Function Mul(m(,) As Double, v() As Double) As Double()
    Dim r(2) As Double
    For i As Integer = 0 To 2
      r(i) = m(i, 0) * v(0) + m(i, 1) * v(1) + m(i, 2) * v(2)
    Next
    Return r
  End Function

  ''' <summary>
  ''' Adjugate over determinant: the cyclic indices give the cofactor signs, and taking rows from j
  ''' and columns from i transposes them.
  ''' </summary>
  Private Function Inverse(m(,) As Double) As Double(,)
    Dim det As Double = m(0, 0) * (m(1, 1) * m(2, 2) - m(1, 2) * m(2, 1)) - m(0, 1) * (m(1, 0) * m(2, 2) - m(1, 2) * m(2, 0)) + m(0, 2) * (m(1, 0) * m(2, 1) - m(1, 1) * m(2, 0))
    Dim r(2, 2) As Double
    For i As Integer = 0 To 2
      For j As Integer = 0 To 2
        Dim a As Integer = (j + 1) Mod 3, b As Integer = (j + 2) Mod 3, c As Integer = (i + 1) Mod 3, d As Integer = (i + 2) Mod 3
        r(i, j) = (m(a, c) * m(b, d) - m(a, d) * m(b, c)) / det
      Next
    Next
    Return r
  End Function

  Private Function Lab(rgb() As Double) As Double()
    Dim xyz() As Double = Mul(xyzFromRgb, rgb)
    Dim f(2) As Double
    For i As Integer = 0 To 2
      Dim t As Double = xyz(i) / xyzWhite(i)
      ' Cube root above the threshold and a linear segment below it, so colours near black get a
      ' finite slope instead of the infinite slope of the cube root at 0.
      f(i) = If(t > 216.0 / 24389.0, Math.Pow(t, 1.0 / 3.0), (24389.0 / 27.0 * t + 16.0) / 116.0)
    Next
    Return {116.0 * f(1) - 16.0, 500.0 * (f(0) - f(1)), 200.0 * (f(1) - f(2))}
  End Function

  ''' <summary>
  ''' RGB of the sigmoid spectrum with coefficients c over the normalised wavelength, lit by D65.
  ''' </summary>
  Private Function SpectrumRGB(c() As Double) As Double()
    Dim rgb(2) As Double
    For i As Integer = 0 To nLambda - 1
      ' Fitting over u in [0, 1] instead of nanometres keeps the three coefficients on comparable
      ' scales; FitAt converts them afterwards.
      Dim u As Double = i / (nLambda - 1.0)
      Dim s As Double = Sigmoid((c(0) * u + c(1)) * u + c(2))
      rgb(0) += s * rgbWeights(0, i)
      rgb(1) += s * rgbWeights(1, i)
      rgb(2) += s * rgbWeights(2, i)
    Next
    Return rgb
  End Function

  Private Function Residual(c() As Double, targetLab() As Double) As Double()
    Dim outLab() As Double = Lab(SpectrumRGB(c))
    Return {targetLab(0) - outLab(0), targetLab(1) - outLab(1), targetLab(2) - outLab(2)}
  End Function

  ''' <summary>
  ''' Up to 15 steps; c is both the starting point and the result, which is what the warm starts in
  ''' Main rely on.
  ''' </summary>
  Private Sub GaussNewton(rgb() As Double, c() As Double)
    Dim targetLab() As Double = Lab(rgb)
    Const eps As Double = 0.00001
    For it As Integer = 0 To 14
      Dim r() As Double = Residual(c, targetLab)
      ' J(q, p) = ∂r_q/∂c_p by central differences with step eps.
      Dim J(2, 2) As Double
      For p As Integer = 0 To 2
        Dim t() As Double = CType(c.Clone(), Double())
        t(p) -= eps
        Dim r0() As Double = Residual(t, targetLab)
        t(p) += 2 * eps
        Dim r1() As Double = Residual(t, targetLab)
        For q As Integer = 0 To 2
          J(q, p) = (r1(q) - r0(q)) / (2 * eps)
        Next
      Next
      Dim det As Double = J(0, 0) * (J(1, 1) * J(2, 2) - J(1, 2) * J(2, 1)) - J(0, 1) * (J(1, 0) * J(2, 2) - J(1, 2) * J(2, 0)) + J(0, 2) * (J(1, 0) * J(2, 1) - J(1, 1) * J(2, 0))
      ' A near-singular Jacobian ends the fit, leaving c as it is.
      If Math.Abs(det) < 1.0E-15 Then Exit For
      ' Three residuals and three unknowns make the step a plain Newton step. Because r = target -
      ' output, the correction J⁻¹r is subtracted.
      Dim d() As Double = Mul(Inverse(J), r)
      Dim maxC As Double = 0
      For p As Integer = 0 To 2
        c(p) -= d(p)
        maxC = Math.Max(maxC, Math.Abs(c(p)))
      Next
      ' Bounds the coefficients while keeping their ratios: (300, -150, 10) becomes (200, -100,
      ' 6.67).
      If maxC > 200 Then
        For p As Integer = 0 To 2
          c(p) *= 200 / maxC
        Next
      End If
      ' Tests the residual measured before this step's update.
      If Math.Sqrt(r(0) * r(0) + r(1) * r(1) + r(2) * r(2)) < 0.000001 Then Exit For
    Next
  End Sub

  ''' <summary>
  ''' Reads the written resource back, looks colours up the way ColorSpace.vb does, and prints how
  ''' far the spectrum's RGB (in λ, in Single, as the renderer evaluates it) is from the colour.
  ''' </summary>
  Private Sub Check(outPath As String)
    Dim scale(res - 1) As Single, coeffs(2, res - 1, res - 1, res - 1, 2) As Single
    Using rr As New ResourceReader(outPath)
      Dim typeName As String = Nothing, bytes() As Byte = Nothing
      rr.GetResourceData("sRGBToSpectrumTable_Scale", typeName, bytes)
      ' The first four bytes are the length prefix that the resource format keeps in front of
      ' byte-array data.
      Buffer.BlockCopy(bytes, 4, scale, 0, bytes.Length - 4)
      rr.GetResourceData("sRGBToSpectrumTable_Data", typeName, bytes)
      Buffer.BlockCopy(bytes, 4, coeffs, 0, bytes.Length - 4)
    End Using

    ' The fixed seed makes the printed errors the same on every run.
    Dim rnd As New Random(1)
    Dim maxErr As Double = 0, sumErr As Double = 0, n As Integer = 20000
    For t As Integer = 1 To n
      Dim rgb() As Single = {CSng(rnd.NextDouble()), CSng(rnd.NextDouble()), CSng(rnd.NextDouble())}
      Dim c() As Single = Lookup(scale, coeffs, rgb)
      Dim back(2) As Double
      For i As Integer = 0 To nLambda - 1
        Dim lambda As Single = lambdaMin + i
        Dim s As Double = Sigmoid(CSng(c(2) + lambda * (c(1) + lambda * c(0))))
        For q As Integer = 0 To 2
          back(q) += s * rgbWeights(q, i)
        Next
      Next
      ' The largest per-channel difference in linear RGB, not in Lab.
      Dim e As Double = Math.Max(Math.Abs(back(0) - rgb(0)), Math.Max(Math.Abs(back(1) - rgb(1)), Math.Abs(back(2) - rgb(2))))
      maxErr = Math.Max(maxErr, e)
      sumErr += e
      If t <= 5 Then Console.WriteLine(String.Format("rgb {0:F4} {1:F4} {2:F4} -> {3:F4} {4:F4} {5:F4}", rgb(0), rgb(1), rgb(2), back(0), back(1), back(2)))
    Next
    Console.WriteLine(String.Format("round trip over {0} random colours: mean error {1:F5}, max error {2:F5}", n, sumErr / n, maxErr))
  End Sub

  Private Function Lookup(zNodes() As Single, coeffs(,,,,) As Single, rgb() As Single) As Single()
    ' Index of the largest channel, which selects the block that FitAt filled with l equal to that
    ' index.
    Dim maxc As Integer = If(rgb(0) > rgb(1), If(rgb(0) > rgb(2), 0, 2), If(rgb(1) > rgb(2), 1, 2))
    Dim z As Single = rgb(maxc)
    ' Example: rgb (0.2, 0.8, 0.4) gives maxc 1 and z 0.8, then x = 0.4·63/0.8 = 31.5 and y =
    ' 0.2·63/0.8 = 15.75.
    Dim x As Single = rgb((maxc + 1) Mod 3) * (res - 1) / z
    Dim y As Single = rgb((maxc + 2) Mod 3) * (res - 1) / z
    ' When a channel equals the maximum, x is 63; the Min turns that into xi 62 and dx 1, so xi +
    ' 1 stays in range.
    Dim xi As Integer = Math.Min(CInt(Math.Floor(x)), res - 2)
    Dim yi As Integer = Math.Min(CInt(Math.Floor(y)), res - 2)
    Dim zi As Integer = 0
    ' Linear search over the uneven z nodes, stopping at the last node below z, at most res - 2.
    While zi < res - 2 AndAlso zNodes(zi + 1) < z
      zi += 1
    End While
    Dim dx As Single = x - xi, dy As Single = y - yi
    ' Fraction between the two uneven nodes that surround z.
    Dim dz As Single = (z - zNodes(zi)) / (zNodes(zi + 1) - zNodes(zi))
    Dim c(2) As Single
    For i As Integer = 0 To 2
      ' Trilinear blend: x first, then y, then between the two z slices.
      c(i) = Lerp(dz, Lerp(dy, Lerp(dx, coeffs(maxc, zi, yi, xi, i), coeffs(maxc, zi, yi, xi + 1, i)), Lerp(dx, coeffs(maxc, zi, yi + 1, xi, i), coeffs(maxc, zi, yi + 1, xi + 1, i))),
                     Lerp(dy, Lerp(dx, coeffs(maxc, zi + 1, yi, xi, i), coeffs(maxc, zi + 1, yi, xi + 1, i)), Lerp(dx, coeffs(maxc, zi + 1, yi + 1, xi, i), coeffs(maxc, zi + 1, yi + 1, xi + 1, i))))
    Next
    Return c
  End Function

  Private Function Lerp(t As Single, a As Single, b As Single) As Single
    ' t = 0 gives a and t = 1 gives b.
    Return (1 - t) * a + t * b
  End Function
End Module
