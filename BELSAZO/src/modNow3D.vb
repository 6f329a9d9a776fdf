' Module-wide lookup tables, constants and numeric helpers for the ray tracer, plus the
' IntersectionPoint structure that carries hit data. Initialize must run before any table is read.
' It sets up the spectrum and colour-space tables, then calls GetTable, which fills the
' cosine/sine, glossy-exponent, cosine-to-sine, Halton and HDR-exponent arrays. Initialize also
' creates the default material and the hit-test sphere. The other functions are standalone helpers
' for sampling, variance estimation, interpolation and root finding. Option Compare Text makes
' string = comparisons in this file ignore case.
Option Compare Text

Imports BELSAZO.Color
Imports BELSAZO.CComplex

#Region " Intersezioni =========================================================== "

''' <summary>
'''     Fornisce le informazioni sull' intersezione tra 
''' </summary>
Public Structure IntersectionPoint
    Public Distance As Single
    Public IntersectionCount As Integer

    Public P As Point3D
    Public N As Point3D
    Public SubIndex As Integer


    Public Instance As BELSAZO.Instance.BaseInstance
    Public UV As PointF2D

    Public t As Single
    Public RTParameters As Scene.RT_Parameters
    Public checked As Dictionary(Of Integer, Integer)
    Public Shape As BELSAZO.Shape.BaseShape

    ''' <summary>
    ''' Each constructor sets only the owner it is given, plus SubIndex in the third one. Distance,
    ''' P, N, the checked dictionary and the other fields keep their default values, Nothing for the
    ''' reference fields, until a caller sets them.
    ''' </summary>
    Public Sub New(_shape As BELSAZO.Shape.BaseShape)
        Shape = _shape
    End Sub

    Public Sub New(_instance As BELSAZO.Instance.BaseInstance)
        Instance = _instance
    End Sub

    Public Sub New(_instance As BELSAZO.Instance.BaseInstance, _subIndex As Integer)
        Instance = _instance
        SubIndex = _subIndex
    End Sub

End Structure


#End Region


#Region " Funzioni RayTracing ==================================================== "

Module modNow3D


    '   Dithering
    Public N3DGlossyTable(,) As Single
    ''' <summary>
    ''' These lookup tables stay unallocated until GetTable runs. N3DConvertCosSin maps index x, a
    ''' cosine of x / cstConvertCosSinRes, to the matching sine.
    ''' </summary>
    Public N3DConvertCosSin() As Single
    Public N3DCos(), N3DSin() As Single
    Public g_DefaultMaterial As Material.Simple
    Public g_ShapeHitTest As Shape.BaseShape

    'debug
    Public g_kdtree_check_poly As Long
    Public g_kdtree_just_checked_poly As Long
    Public g_kdtree_displacement_check_tmin As Long

    'debug test
    Public g_bTestSaveIntersect As Boolean
    Public g_bTestUseSavedIntersect As Boolean
    Public g_bTestEnvMap As Boolean

    Public g_Time_CheckPolyIntersect As System.Diagnostics.Stopwatch
    Public g_Time_Traversal As System.Diagnostics.Stopwatch
    Public g_Time_Shader As System.Diagnostics.Stopwatch

#Region " Dichiarazioni di Costanti =============================================== "

    Public Const cstMaxPrespectiveNumber As Integer = 1000000000
    Public Const cstMaxPosition As Single = 2000000000

    ''' <summary>
    '''     Se il valore non supera 1e-9 viene considerato zero
    ''' </summary>
    Public Const cstLimitToZero As Single = 0.000000001
    Public Const cstLessNearZero As Single = -0.00000000000001 'e-14

    Public Const cstMoreThenOne As Single = 1
    Public Const cstMoreThenOneBis As Single = 1.0000001

    ''' <summary>
    '''     La risoluzione degli angoli
    ''' </summary>
    Public Const cstAngRes As Integer = 100

    Public Const cstAng360Res As Integer = 36000
    Public Const cstGlossyCoeffRes As Integer = 100


    Public Const cstMaxSample As Integer = 1024

    Public Const cstGlossyOmegaRes As Integer = 10000
    Public Const cstConvertCosSinRes As Integer = 100000
    Public Declare Function FillMemory Lib "kernel32" Alias "RtlFillMemory" (ByVal dest As IntPtr, ByVal bytes As Integer, ByVal bFill As Byte) As Integer

    ''' <summary>
    ''' Converts an 8-bit channel to the 0..1 range: 255 * cstColorCoeff = 1.
    ''' </summary>
    Public Const cstColorCoeff As Single = 1 / 255
    Public Const cstColorCoeffDbl As Double = 1 / 255
    Public Const cstInv3 As Single = 1 / 3 '0.3333333

    Public Const cstInvMaxUShort As Single = 1 / UShort.MaxValue

    Public Const cstInv360 As Single = 1 / 360

    Public Const cstIOR_Air As Single = 1.0003

    Public Const OneMinusEpsilon As Single = 0.99999994F


    Public Const cstRealLightMult As Integer = 10000000
    Public Const cstRayIncreasingFactor As Single = 1.1 - 1

    ''' <summary>
    '''     Definisce ta risoluzione della tabella del filtraggio
    ''' </summary>
    Public Const cstFilterRes As Integer = 10000

    Public Const cst4Pi As Single = 4 * Math.PI
    Public Const cstEnvRadiusFactor As Single = 1.25

    ''' <summary>
    '''     pi/2
    ''' </summary>
    Public Const PiOver2 As Double = Math.PI / 2
    Public Const PiOver4 As Double = Math.PI / 4
    Public Const SinglePI As Single = Math.PI
    Public Const INV_PI As Single = 1 / Math.PI
    Public Const INV_TWOPI As Single = 1 / (2 * Math.PI)
    Public Const INV_4_PI As Single = 1 / (4 * Math.PI)
    Public Declare Function PolyPolygon Lib "gdi32" _
        (hdc As IntPtr,
         lpPoint As IntPtr,
         INT As IntPtr,
         nCount As Integer) As Integer


#End Region


    Public g_BlackPen As New System.Drawing.Pen(System.Drawing.Color.Black)
    ''' <summary>
    ''' Has 3001 slots; PrecalcHalton fills indices 0 to 2999 with base-2 and base-3 Halton pairs.
    ''' </summary>
    Public g_HaltonSamples(3000) As PointF2D
    Public g_HDRExp(255) As Double
    Public g_displacement_check_tmin As Boolean = True

    Public g_MSRayErrors As Integer = 0
    Public g_MSPathWrong As ULong = 0

    Public g_AreaLightNew As Boolean = True
    Public ReadOnly NullColorF As ColorF = ColorF.Null

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure PointAPI
        Public X As Integer
        Public Y As Integer
    End Structure

    Public Declare Function BitBlt Lib "gdi32" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, _
                   ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, _
                   ByVal nYSrc As Integer, ByVal dwRop As Integer) As Integer

    Public Declare Function StretchDIBits Lib "gdi32" _
        (ByVal hdc As IntPtr, _
       ByVal X As Integer, _
       ByVal Y As Integer, _
       ByVal DX As Integer, _
       ByVal DY As Integer, _
       ByVal SrcX As Integer, _
       ByVal SrcY As Integer, _
       ByVal wSrcWidth As Integer, _
       ByVal wSrcHeight As Integer, _
       ByVal lpBits As IntPtr, _
       ByVal lpBitsInfo As IntPtr, _
       ByVal wUsage As Integer, _
       ByVal dwRop As Integer) As Integer

    '   Questo mi serve per essere certo che quando parte il programma, tutte le tabelle siano inizializzate.
    Public Sub Initialize()
        ' The static flag is set before any table is built. Repeated calls therefore return at
        ' once, including a call made while these initialisers are still running.
        Static bDone As Boolean = False
        If bDone = True Then Return
        bDone = True


        Spectra.modInnerSpectrum.Initialize()
        RGBToSpectrumTable.Initialize()
        RGBColorSpace.Initialize()

        GetTable()

        g_ShapeHitTest = New Shape.Primitive.Sphere(32)
    End Sub


    Public Sub GetTable()

        '   Angolo
        ReDim N3DCos(36000)
        ReDim N3DSin(36000)
        ' Index x maps to Angle = x / cstAngRes before Radians is applied, so index 4500 holds the
        ' cosine and sine for Angle 45 and index 36000 those for Angle 360.
        For x As Integer = 0 To cstAng360Res
            Dim Angle As Single = x / cstAngRes
            N3DCos(x) = Math.Cos(Radians(Angle))
            N3DSin(x) = Math.Sin(Radians(Angle))
        Next


        '   Glossy esponente
        ReDim N3DGlossyTable(100, 10000)
        For y As Integer = 0 To cstGlossyCoeffRes
            Dim Exp As Single

            For x As Integer = 0 To cstGlossyOmegaRes
                ' The exponent depends only on the row and reduces to 2 ^ (0.22 * y - 6). Row 0
                ' uses 2^-6, row 50 uses 32 and row 100 uses 2^16.
                Exp = 2 ^ CSng(y / CSng(cstGlossyCoeffRes) * cstGlossyCoeffRes / 4.545454545454546 - 6)

                Dim omega As Single = x / cstGlossyOmegaRes
                ' The entry in column x is (1 - omega^2)^(Exp/2), with omega = x /
                ' cstGlossyOmegaRes. Column 0 is 1 in every row, and column 10000 is 0 because
                ' every exponent is positive.
                Dim cos_x As Single = Math.Sqrt(QuickMax(0, 1 - omega * omega))

                N3DGlossyTable(y, x) = cos_x ^ Exp
            Next
        Next


        '   Convert Cos in Sin
        ReDim N3DConvertCosSin(cstConvertCosSinRes)
        For x As Integer = 0 To cstConvertCosSinRes
            Dim Cos As Single = x / cstConvertCosSinRes
            ' Entry x holds sqrt(1 - c^2) for c = x / cstConvertCosSinRes, so index 60000 (c =
            ' 0.6) holds about 0.8.
            N3DConvertCosSin(x) = Math.Sqrt(QuickMax(0, 1 - Cos * Cos))
        Next


        PrecalcHalton()

        g_DefaultMaterial = New Material.Simple

        ' HDR
        For i As Integer = 0 To 255
            ' Entry i holds 2^(i - 136): index 136 holds 1, index 137 holds 2 and index 0 holds
            ' 2^-136.
            g_HDRExp(i) = Math.Pow(2, i - (127 + 9))
        Next


    End Sub


    Private Sub Hammersley2Distrib(I As Integer, N As Integer, ByRef U As Single, ByRef V As Single)
        U = 0

        Dim p As Single = 0.5
        Dim u_int As Integer = I

        While u_int
            If u_int Mod 2 = 1 Then U += p
            p *= 0.5
            u_int \= 2
        End While

        V = (I + 0.5) / N
    End Sub

    '   Query
    Public Function getByteByInteger(iValue As Integer, iIndex As Integer) As Byte
        ' iIndex counts bytes from 1. The mask 2^(8*iIndex) - 2^(8*(iIndex-1)) selects one byte
        ' and the integer division shifts it down, so iValue &H1234 with iIndex 2 masks &HFF00 and
        ' returns &H12.
        Return CByte((CLng(iValue) And CLng((2 ^ (8 * iIndex)) - (2 ^ (8 * (iIndex - 1))))) \ CLng(2 ^ (8 * (iIndex - 1))))
    End Function


    Private Sub PrecalcHalton()
        For i As Integer = 0 To 2999
            g_HaltonSamples(i).X = Halton(i, 2, 0)
            g_HaltonSamples(i).Y = Halton(i, 3, 0)
        Next
    End Sub

    '   Calcolo Halton Sequence
    Public Function Halton(ByVal I As Integer, ByVal Base As Integer, ByVal offset As Integer) As Single
        ' Radical inverse of I + offset in the given base, with each digit, lowest first, weighted
        ' by 1/Base, 1/Base^2 and so on. For I 3 and Base 2, the digits 1 and 1 give 0.5 + 0.25 =
        ' 0.75; a total index of 0 returns 0.
        Dim Result As Single

        Dim s As Single
        Dim Inv_Base As Single

        Result = 0
        Inv_Base = 1 / Base
        s = Inv_Base

        I += offset
        While I > 0
            Result += (I Mod Base) * s
            I \= Base
            s *= Inv_Base
        End While

        Halton = Result

    End Function

    ''' <summary>
    ''' Measures, per channel, how unevenly the total is spread over the samples. Each value is
    ''' divided by the channel sum, compared with the even share 1/N, and the squared differences
    ''' are averaged. RTSum.R = -1 makes the function sum the samples itself; any other RTSum is
    ''' used as the total. Samples with R 1 and 3 give shares 0.25 and 0.75, deviations ±0.25 and
    ''' variance 0.0625.
    ''' </summary>
    Public Function Get_VarianceArray(ByRef RTInput() As BELSAZO.Color.RTColor, ByRef RTSum As ColorF) As ColorF
        Dim Variance, Sum As ColorF
        Dim Val As Single
        Dim indexArray As Integer
        Dim N_inv As Single = 1 / (RTInput.Length)

        If RTSum.R = -1 Then
            For indexArray = 0 To RTInput.Length - 1
                Sum += RTInput(indexArray).ToColorF
            Next
        Else
            Sum = RTSum
        End If


        'RED
        If Sum.R > cstLimitToZero Then
            ' A channel whose total does not exceed cstLimitToZero is skipped and keeps zero
            ' variance. Sum.R is reused to hold the reciprocal of the total.
            Sum.R = 1 / Sum.R

            For indexArray = 0 To RTInput.Length - 1
                Val = RTInput(indexArray).ToColorF.R * Sum.R - N_inv
                Variance.R += Val * Val
            Next
            Variance.R *= N_inv
        End If

        'GREEN
        If Sum.G > cstLimitToZero Then
            Sum.G = 1 / Sum.G

            For indexArray = 0 To RTInput.Length - 1

                Val = RTInput(indexArray).ToColorF.G * Sum.G - N_inv
                Variance.G += Val * Val
            Next
            Variance.G *= N_inv
        End If

        'BLUE
        If Sum.B > cstLimitToZero Then
            Sum.B = 1 / Sum.B

            For indexArray = 0 To RTInput.Length - 1
                Val = RTInput(indexArray).ToColorF.B * Sum.B - N_inv
                Variance.B += Val * Val
            Next
            Variance.B *= N_inv
        End If

        Return (Variance)



    End Function


    ''' <summary>
    ''' Same normalised-variance calculation, on Depth only, with RTSum.Depth = -1 as the request to
    ''' sum. An empty array then leaves the total at zero and returns zero variance. When a total is
    ''' supplied, the whole RTSum is copied but only its Depth is read.
    ''' </summary>
    Public Function Get_VarianceArrayDepth(ByRef RTInput() As RTColor, ByRef RTSum As RTColor) As RTColor
        Dim Variance, Sum As RTColor
        Dim Val As Single
        Dim indexArray As Integer
        Dim N_inv As Single = 1 / (RTInput.Length)

        If RTSum.Depth = -1 Then
            For indexArray = 0 To RTInput.Length - 1
                Sum.Depth += RTInput(indexArray).Depth
            Next
        Else
            Sum = RTSum
        End If

        If Sum.Depth > cstLimitToZero Then
            Sum.Depth = 1 / Sum.Depth

            For indexArray = 0 To RTInput.Length - 1
                Val = RTInput(indexArray).Depth * Sum.Depth - N_inv
                Variance.Depth += Val * Val
            Next
            Variance.Depth *= N_inv
        End If

        Return (Variance)

    End Function

    Public Function Pair(ByVal sValue As Single) As Boolean
        ' True for even whole numbers: 4 gives 2 <= 2, while 3 gives 1.5 <= 1, which is false.
        ' Fractional inputs such as 2.5 also return False.
        Return (sValue * 0.5F <= Fix(sValue * 0.5F))
    End Function


    ''' <summary>
    ''' Gives one sample count per depth from 1 to MaxDepth, starting at MaxSamples and multiplying
    ''' by QualityFactor at each step. Each count is rounded by CInt, raised to 1 if it rounds to
    ''' zero or below, then raised to MinSamples. MaxSamples 64, factor 0.5, MinSamples 4 and depth
    ''' 6 give 64, 32, 16, 8, 4, 4; index 0 stays zero.
    ''' </summary>
    Public Sub Get_BounceQuality(ByVal MaxDepth As Integer, ByVal MinSamples As Integer, ByVal MaxSamples As Integer, ByVal QualityFactor As Single, ByRef arBounceQuality() As Integer)
        ReDim arBounceQuality(MaxDepth)
        Dim D As Integer

        '   Calcola La Qualita delle luci per bounce
        Dim Value As Single = MaxSamples
        For D = 1 To MaxDepth
            If CInt(Value) > 0 Then arBounceQuality(D) = CInt(Value) Else arBounceQuality(D) = 1
            If arBounceQuality(D) < MinSamples Then arBounceQuality(D) = MinSamples
            Value *= QualityFactor
        Next

    End Sub

    Public Function CheckNameSpace(ByVal typeObj As Type, ByVal strType As String) As Boolean
        If Not typeObj Is Nothing Then
            ' Walks up the BaseType chain until a FullName matches, ignoring case because of
            ' Option Compare Text. Reaching Nothing ends the search with False.
            If typeObj.FullName = strType Then
                Return True
            Else
                Return CheckNameSpace(typeObj.BaseType, strType)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Wraps a coordinate by one unit into 0..1: -0.25 gives 0.75 and 1.25 gives 0.25. Values more
    ''' than one unit outside, such as 2.5, come back still outside the range.
    ''' </summary>
    Public Function FindUV(A As Single) As Single

        If (A < 0) Then
            Return (1 + A)
        ElseIf (A > 1) Then
            Return (A - 1)
        Else
            Return (A)
        End If

    End Function

    Public Function Atan2(X As Single, Y As Single) As Single
        Return Radians(CercaAngolo(X, Y))
    End Function

    ''' <summary>
    '''     Riordina un array
    ''' </summary>
    Public Sub Shuffle(Of t)(samp() As t, count As Integer, dims As Integer)
        '   Per ogni elemento
        For i As Integer = 0 To count - 1

            '   Estrae casualmente la posizione dell'elemento che verra scambiato
            Dim other As Integer = i + CInt(Math.Floor(RandUnit() * &H7FFFFFFF Mod (count - i)))

            '   Sposta tutti i campioni
            For j As Integer = 0 To dims - 1
                ' samp holds count groups of dims consecutive values, so swapping group i with
                ' group other moves all dimensions of a sample together. other is i plus a
                ' remainder modulo count - i. For a non-negative random product this picks an
                ' index from i to count - 1; for example, i 3 with count 5 gives 3 or 4.
                swap2(samp(dims * i + j), samp(dims * other + j))
            Next

        Next
    End Sub

    ''' <summary>
    '''     Scambia due parametri
    ''' </summary>
    Public Sub swap2(Of t)(ByRef a As t, ByRef b As t)
        Dim temp As t = a
        a = b
        b = temp
    End Sub


    ''' <summary>
    ''' Colori interpolate, viene indicato un delta i colori A e B si inverti la proporzione 
    ''' </summary>
    Public Function Lerp(ByVal sDelta As Single, ByVal A As BELSAZO.Color.ColorF, ByVal B As BELSAZO.Color.ColorF) As BELSAZO.Color.ColorF
        ' sDelta weights A, the reverse of the scalar Lerp below where x weights b: sDelta 1
        ' returns A and sDelta 0 returns B.
        Return New BELSAZO.Color.ColorF(A.R * sDelta + B.R * (1 - sDelta), _
                                     A.G * sDelta + B.G * (1 - sDelta), _
                                     A.B * sDelta + B.B * (1 - sDelta))
    End Function

    Public Function Lerp(x As Single, a As Single, b As Single) As Single
        ' x 0 returns a and x 1 returns b; x 0.25 with a 0 and b 8 returns 2.
        Return ((1 - x) * a + x * b)
    End Function

    Public Function solveQuadratic(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByRef x0 As Single, ByRef x1 As Single) As Boolean
        ' With a at zero the equation is linear, bx + c = 0, and both roots are set to -c/b. If a
        ' and b are both zero, the function reports no solution.
        If (a = 0) Then
            If (b <> 0) Then
                x1 = -c / b
                x0 = x1
                Return True
            End If
            Return False
        End If

        Dim delta As Single = b * b - 4 * a * c
        If (delta < 0) Then
            Return False
        End If

        Dim q As Single

        ' q takes the sign of -b, so b and the square root are added rather than subtracted. The
        ' second root then comes from c / q, which avoids cancellation when b*b dominates 4ac. For
        ' a 1, b -3, c 2: delta is 1 and q is 2, giving x0 2 and x1 1, which are swapped so the
        ' roots come back ascending.
        Dim deltaSqrt As Single = Math.Sqrt(delta)
        If (b < 0) Then
            q = -0.5 * (b - deltaSqrt)
        Else
            q = -0.5 * (b + deltaSqrt)
        End If
        x0 = q / a
        x1 = c / q

        If (x0 > x1) Then
            Swap(x0, x1)
        End If

        Return True
    End Function

    Public Function squareToUniformConePdf(cosCutoff As Single) As Single
        ' Grows without bound as cosCutoff approaches 1; at exactly 1 the Single division gives
        ' infinity.
        Return 0.15915494F / (1 - cosCutoff)
    End Function

    Public Function EvaluatePolynomial(ByVal t As Single, ByVal c As Single, ByVal ParamArray args As Single()) As Single
        ' Recursive Horner form: each level takes args(0) as its coefficient, copies the rest into
        ' Newarray and recurses. An empty args returns c, which also ends the recursion after a
        ' one-element tail. If FMA(a, b, c) is a*b + c, then EvaluatePolynomial(t, c0, c1, c2)
        ' computes c0 + t*(c1 + t*c2).
        If args.Length = 0 Then Return (c)
        Dim Newarray As Single() = New Single(args.Length - 2) {}
        If Newarray.Length > 0 Then
            For i As Integer = 1 To args.Length - 1
                Newarray(i - 1) = args(i)
            Next
        End If
        Return (FMA(t, EvaluatePolynomial(t, args(0), Newarray), c))
    End Function


End Module

#End Region
