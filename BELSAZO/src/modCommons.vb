Imports System.Math
Imports BELSAZO.Color

Friend Module modCommons
#Region "Public Constants"
  Public Const Pi As Double = 3.14159265358979
  ''' <summary>
  ''' These are degrees per radian and radians per degree, cut to limited digits, so
  ''' Degree(Radians(x)) is not exactly x.
  ''' </summary>
  Private Const PiRadians As Double = 57.29577952
  Private Const PiDegree As Double = 0.017453292
  ''' <summary>
  ''' These constants are Single, so they carry less precision than Pi.
  ''' </summary>
  Public Const cstInvPi As Single = 1 / Pi
  Public Const cstInv2Pi As Single = 1 / (2 * Pi)
  Public Const cstAtn1 As Single = 1.570796 'radianti del quadrante
  Public Const cstDivideHalf As Single = 1 / 2
  Public Const cstMaxAngle As Integer = 360
  'questoo è un numero talmente piccolo, che quando verifichiamo Cos(x) = 0 (ovvero coseno tende a 0) noi controlliamo la condizione  Math.Abs(Cos(a)) < Limit To Zero. Se questo numero fosse maggiore si corre il rischio che questa condizione sia vera anche se in realtà il coseno è diverso da 0
  Public Const comLimitToZero As Single = 1 / 1000000000
  Public Const Sqrt2 As Double = 1.4142135623730951

  Public Const Inv4Pi As Double = 0.07957747154594767
#End Region

#Region "Angle"
  Public Function Degree(ByVal Radians As Single) As Single
    Return Radians * PiRadians
  End Function
  Public Function Degree(ByVal Radians As Double) As Double
    Return Radians * PiRadians
  End Function
  Public Function Radians(ByVal Degree As Single) As Single
    Return Degree * PiDegree
  End Function
  Public Function Radians(ByVal Degree As Double) As Double
    Return Degree * PiDegree
  End Function

  ''' <summary>
  ''' Verifica che il valore sia compreso nel range
  ''' </summary>
  ''' <param name="Value">il valore da controllare</param>
  ''' <param name="Range">il range</param>
  ''' <returns>il valore stesso se è compreso nel range, o il range stesso se eccede</returns>
  ''' <remarks></remarks>
  Public Function NumberInRange(ByVal Value As Double, ByVal Range As Double) As Double
    ' This clamps symmetrically to [-Range, Range] and expects Range >= 0. For example Value = -7
    ' with Range = 5 gives -5.
    If Math.Abs(Value) > Range Then
      Return Math.Sign(Value) * (Range)
    Else
      Return Value
    End If
  End Function
  ''' <summary>
  ''' Verifica che il valore sia compreso nel range
  ''' </summary>
  ''' <param name="Value">il valore da controllare</param>
  ''' <param name="Range">il range</param>
  ''' <returns>il valore stesso se è compreso nel range, o il range stesso se eccede</returns>
  ''' <remarks></remarks>
  Public Function NumberInRange(ByVal Value As Single, ByVal Range As Single) As Single
    If Math.Abs(Value) > Range Then
      Return Math.Sign(Value) * (Range)
    Else
      Return Value
    End If
  End Function
  ''' <summary>
  ''' Verifica che il valore sia compreso nel range
  ''' </summary>
  ''' <param name="Value">il valore da controllare</param>
  ''' <param name="Range">il range</param>
  ''' <returns>il valore stesso se è compreso nel range, o il range stesso se eccede</returns>
  ''' <remarks></remarks>
  Public Function NumberInRange(ByVal Value As Integer, ByVal Range As Integer) As Integer
    ' Math.Abs(Integer.MinValue) throws OverflowException, so that Value fails here.
    If Math.Abs(Value) > Range Then
      Return Math.Sign(Value) * (Range)
    Else
      Return Value
    End If
  End Function
  ''' <summary>
  ''' The maximum is tested first, so when sMin &gt; sMax any value above sMax returns sMax.
  ''' </summary>
  Public Function Clamp(ByVal A As Single, ByVal sMin As Single, ByVal sMax As Single) As Single
    If A > sMax Then
      Return sMax
    ElseIf A < sMin Then
      Return sMin
    Else
      Return A
    End If
  End Function
  Public Function Clamp(ByVal A As Integer, ByVal sMin As Integer, ByVal sMax As Integer) As Integer
    If A > sMax Then
      Return sMax
    ElseIf A < sMin Then
      Return sMin
    Else
      Return A
    End If
  End Function
  Public Function Clamp(ByVal A As ColorF, ByVal sMin As ColorF, ByVal sMax As ColorF) As ColorF
    If A > sMax Then
      Return sMax
    ElseIf A < sMin Then
      Return sMin
    Else
      Return A
    End If
  End Function
  ''' <summary>
  ''' Values are clamped, not wrapped: 370 gives 360 and -10 gives 0.
  ''' </summary>
  Public Function AngleInRange(ByVal Value As Double) As Double
    If Value > cstMaxAngle Then
      Return cstMaxAngle
    ElseIf Value < 0 Then
      Return 0
    Else
      Return Value
    End If
  End Function
  Public Function AngleInRange(ByVal Value As Single) As Single
    If Value > cstMaxAngle Then
      Return cstMaxAngle
    ElseIf Value < 0 Then
      Return 0
    Else
      Return Value
    End If
  End Function
  Public Function Sinc(ByVal X As Single) As Single
    ' Near zero this returns the limit 1 instead of computing 0/0.
    If Math.Abs(X) < comLimitToZero Then Return 1
    Return Math.Sin(X) / X
  End Function
  ''' <summary>
  ''' Funzione di Fast Convertion 360 deg to TanInverse di [0 - (Pi/2)] 
  ''' </summary>
  ''' <param name="X"></param>
  ''' <param name="Y"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CercaAngolo(ByVal X As Single, ByVal Y As Single) As Single
    ' The result is in degrees in [0, 360). For X = 0 the start is ±90, or 0 when Y = 0.
    If X <> 0 Then
      CercaAngolo = Math.Atan(Y / X) * PiRadians
    Else
      CercaAngolo = Math.Sign(Y) * 90
    End If
    ' Atan alone covers only (-90, 90). For example (-1, 1) gives -45 + 180 = 135, and (1, -1)
    ' gives -45 + 360 = 315.
    If X < 0 Then
      CercaAngolo += 180
    ElseIf Y < 0 Then
      CercaAngolo += 360
    End If
  End Function
  ''' <summary>
  ''' Funzione di Fast Convertion 360 deg to TanInverse di [0 - 2Pi] 
  ''' </summary>
  ''' <param name="X"></param>
  ''' <param name="Y"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CercaAngoloRadians(ByVal X As Single, ByVal Y As Single) As Single
    ' Same quadrant handling as CercaAngolo, but the result is in radians in [0, 2π).
    If X <> 0 Then
      CercaAngoloRadians = Math.Atan(Y / X)
    Else
      CercaAngoloRadians = Math.Sign(Y) * cstAtn1
    End If
    If X < 0 Then
      CercaAngoloRadians += CSng(Math.PI)
    ElseIf Y < 0 Then
      CercaAngoloRadians += CSng(2 * Math.PI)
    End If
  End Function
  ''' <summary>
  ''' Cerca l'angolo, in radianti, data la sua coseno (gradi)
  ''' </summary>
  ''' <param name="Degree"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ArcCos(ByVal Degree As Double) As Double
    ' The argument is a cosine. Inputs with |c| >= 1 return 0 or Pi instead of NaN.
    Dim F As Double = -Degree * Degree + 1
    If F <= 0 Then
      If Degree > 0 Then
        Return 0
      Else
        Return Pi
      End If
    Else
      ' This uses acos(c) = π/2 - atan(c/√(1-c²)). For example c = 0.5 gives -0.5236 + 1.5708 =
      ' 1.0472.
      Return Math.Atan(-Degree / Math.Sqrt(F)) + cstAtn1
    End If
  End Function

  ''' <summary>
  ''' Cerca l'angolo, in radianti, data la sua seno (gradi)
  ''' </summary>
  ''' <param name="Degree"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ArcSin(ByVal Degree As Double) As Double
    ' The argument is a sine. The result is placed in [0, 2π), so a sine of -1 or below gives
    ' 3π/2.
    Dim F As Double = -Degree * Degree + 1
    If F <= 0 Then
      If Degree > 0 Then
        Return Pi / 2
      Else
        Return Pi * 3 / 2
      End If
    Else
      Dim Angle As Double = Math.Atan(Degree / Math.Sqrt(F))
      ' Negative angles are shifted up, so a sine of -0.5 gives -π/6 + 2π ≈ 5.7596.
      If Angle < 0 Then Angle += Pi * 2
      Return Angle
    End If
  End Function

#End Region


  Public Function Sqr(ByVal v As Single) As Single
    Return v * v
  End Function

  ''' <summary>
  ''' Square root of x. If x is less than 0 zero is returned.
  ''' </summary>
  ''' <remarks></remarks>
  Public Function SafeSqrt(ByVal x As Single) As Single
    ' Negative inputs are clamped to 0, so the square root never produces NaN from them.
    Return Math.Sqrt(CSng(Math.Max(0.0F, x)))
  End Function

  ''' <summary>
  ''' Trasferisce il segno di Y su X (LibRaws.dll)
  ''' </summary>
  ''' <param name="x"></param>
  ''' <param name="y"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function copysign(ByVal x As Single, ByVal y As Single) As Single
    ' A y of zero, including -0, counts as non-negative and gives a positive result.
    If (y >= 0) Then Return Math.Abs(x) Else Return -Math.Abs(x)
  End Function

  ''' <summary>
  ''' Calcola il Modulo di A/B
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ModSingle(ByVal A As Single, ByVal B As Integer) As Single
    ' This is a truncating remainder whose sign follows A, and it keeps its fraction. For example
    ' 7.5 mod 2 gives 1.5.
    Return A - B * Microsoft.VisualBasic.Fix(A / B)
  End Function

  ''' <summary>
  ''' Calcola il Modulo di A/B
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ModSingle2(ByVal A As Single, ByVal B As Integer) As Single
    ' This has no rounding. For example -7.5 mod 2 gives -7.5 + 6 = -1.5.
    Return A - B * Microsoft.VisualBasic.Fix(A / B)
  End Function

  ''' <summary>
  ''' Calcola Il modulo di A/B e ne restituisce il risultato sotto forma di intero
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ModSingleInt(ByVal A As Single, ByVal B As Integer) As Integer
    ' CInt rounds half to even, so remainders of 1.5 and 2.5 both become 2.
    Return CInt(A - B * Microsoft.VisualBasic.Fix(A / B))
  End Function

  Public Function QuickMin(ByVal A As Single, ByVal B As Single) As Single
    If A < B Then
      Return A
    Else
      Return B
    End If
  End Function
  Public Function QuickMax(ByVal A As Single, ByVal B As Single) As Single
    If A > B Then
      Return A
    Else
      Return B
    End If
  End Function

  ''' <summary>
  ''' Restituisce il valore di value compreso nel rage [0;255] se Value è ByteUnit
  ''' </summary>
  ''' <param name="Value"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ByteInRangeOneUnit(ByVal Value As Single) As Byte
    ' This maps [0, 1] to [0, 255]. For example 0.5 gives 127.5, which CByte rounds to the even
    ' 128.
    Select Case Value
      Case Is >= 1 : Return 255
      Case Is < 0 : Return 0
      Case Else : Return CByte(Value * 255)
    End Select
  End Function
  ''' <summary>
  ''' Restituisce il valore di value compreso nel rage [0;255]
  ''' </summary>
  ''' <param name="Value"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ByteInRange(ByVal Value As Single) As Byte
    ' CByte rounds half to even, so 254.5 becomes 254.
    Select Case Value
      Case Is >= 255 : Return 255
      Case Is < 0 : Return 0
      Case Else : Return CByte(Value)
    End Select
  End Function

#Region "Trigonometric Function"
  Public Function SinD(ByVal dDegree As Single) As Single
    Return CSng(System.Math.Sin(PiDegree * dDegree))
  End Function
  Public Function CosD(ByVal dDegree As Single) As Single
    Return CSng(Math.Cos(PiDegree * dDegree))
  End Function
#End Region

#Region "MIN / MAX"
  Function MAX3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
    If A > B Then
      If A > C Then Return A Else Return C
    Else
      If B > C Then Return B Else Return C
    End If
  End Function

  Function MIN3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
    If A < B Then
      If A < C Then Return A Else Return C
    Else
      If B < C Then Return B Else Return C
    End If
  End Function
#End Region 'MIN MAX

#Region "SQUARE"
  Function SQ(ByVal X As Single) As Single
    Dim A As Single
    A = X * X
    Return A
  End Function
  Function SQ(ByVal X As Double) As Double
    Dim A As Double
    A = X * X
    Return A
  End Function
#End Region

#Region "CUBE"
  Function Cubed(ByVal X As Single) As Single
    Dim A As Single
    A = X * X * X
    Return A
  End Function
  Function Cubed(ByVal X As Double) As Double
    Dim A As Double
    A = X * X * X
    Return A
  End Function
#End Region

#Region "RANDOMIZE"
  'EFFETTUO IL RANDOMIZE UNA SOLA VOLTA PERCHE SENNò SE LO ESEGUO PIù VOLTE
  'ALL'INTERNO DI QUESTA LIBRERIA, ESSENDO QUESTA RICHIAMATA IN PARALLELO, SI
  'GENERANO DEI NUMERI RANDOM DI QUALITà INFERIORE DENTRO LA RENDERSEQUENCE!
  Private m_Random As New Random()
  Private ReadOnly m_RandomLock As New Object()
  ''' <summary>
  ''' Generates a random number between the AllowedRange
  ''' </summary>
  ''' <param name="A">Il primo valore</param>
  ''' <param name="B">Il secondo valore</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RandFrom(ByVal A As Single, ByVal B As Single) As Single
    ' Narrowing NextDouble to Single can round values just under 1 up to 1, so B itself can be
    ' returned. When A > B the range is simply reversed.
    SyncLock m_RandomLock
      Dim d As Single = m_Random.NextDouble
      ' A draw of exactly 0 replaces the shared generator with a new one and draws once more. That
      ' second draw is used as it is.
      If d = 0 Then
        m_Random = New Random()
        d = m_Random.NextDouble
        Return (A + (B - A) * d)
      Else
        Return (A + (B - A) * d)
      End If
    End SyncLock
  End Function

  ''' <summary>
  ''' Restituisce un numero randomo fra 0 e 1
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RandUnit() As Single
    SyncLock m_RandomLock
      Dim d As Single = m_Random.NextDouble
      If d = 0 Then
        m_Random = New Random()
        d = m_Random.NextDouble
        Return d
      Else
        Return d
      End If
    End SyncLock
  End Function

  ''' <summary>
  ''' A random UInteger over the whole range, from RandUnit; the render engines scramble their
  ''' sample sequences with it.
  ''' </summary>
  Public Function RandUInteger() As UInteger
    Return CUInt(Math.Floor(RandUnit() * CDbl(UInteger.MaxValue)))
  End Function

#End Region

  ''' <summary>
  ''' Swap a Single
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <remarks></remarks>
  Public Sub Swap(ByRef A As Single, ByRef B As Single)
    Dim C As Single
    C = A
    A = B
    B = C
  End Sub
  ''' <summary>
  ''' Swap a Point3D
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <remarks></remarks>
  Public Sub Swap(ByRef A As Point3D, ByRef B As Point3D)
    Dim C As Point3D
    C = A
    A = B
    B = C
  End Sub

  Public Sub Swap(ByRef A As Double, ByRef B As Double)
    Dim C As Double
    C = A
    A = B
    B = C
  End Sub
  Public Sub Swap(ByRef A As Point3DDouble, ByRef B As Point3DDouble)
    Dim C As Point3DDouble
    C = A
    A = B
    B = C
  End Sub
  ''' <summary>
  ''' Trasferisce il segno di B su A (LibRaws.dll)
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function copysign(ByVal A As Double, ByVal B As Double) As Double
    A = Math.Abs(A)
    If B < 0 Then
      A = -A
    End If
    Return A
  End Function

  ''' <summary>
  ''' Calcola l'inversa della funzione errore 
  ''' </summary>
  ''' <param name="X"></param>
  ''' <returns></returns>
  ''' <remarks>La funzione errore è trattata dalle statistiche </remarks>
  Public Function ErfInv(ByVal X As Double) As Double
    ' Arguments outside [-1, 1] give NaN, and the endpoints give the matching infinity.
    If X < -1 Or X > 1 Then Return [Double].NaN
    If X = 1 Then Return [Double].PositiveInfinity
    If X = -1 Then Return [Double].NegativeInfinity

    Dim Abs_Val As Double = Math.Abs(X)

    ' Central branch: a rational function in q = 0.180625 - X²/4. Multiplying by X keeps the
    ' result odd, so X = 0 gives 0.
    If Abs_Val <= 0.85 Then
      Dim q As Double = 0.180625 - 0.25 * X * X
      Dim Val1 As Double = (((((((887.0940696254552 * q +
        11819.493347062295) * q +
        23782.041382114385) * q +
        16235.862515167575) * q +
        4854.886889384388) * q +
        697.062665343896) * q +
        47.07268811238398) * q +
        1.1975323115670913)

      Dim Val2 As Double = (((((((5226.495278852854 * q +
        28729.085735721943) * q +
        39307.89580009271) * q +
        21213.794301586597) * q +
        5394.196021424751) * q +
        687.1870074920579) * q +
        42.31333070160091) * q +
        1.0)

      Return X * Val1 / Val2

    Else

      ' Tail branch: this argument grows as |X| approaches 1, and separate fits are used below and
      ' above 5.
      Dim Val1 As Double = Math.Sqrt(0.6931471805599453 - Math.Log(1 - Abs_Val))
      Dim Val2 As Double
      Dim Val3 As Double

      If Val1 <= 5.0 Then

        Val1 = Val1 - 1.6
        Val2 = (((((((0.0007745450142783414 * Val1 +
          0.022723844989269184) * Val1 +
          0.2417807251774506) * Val1 +
          1.2704582524523684) * Val1 +
          3.6478483247632045) * Val1 +
          5.769497221460691) * Val1 +
          4.630337846156546) * Val1 +
          1.4234371107496835)

        Val3 = (((((((1.4859850019840355E-09 * Val1 +
          0.0007744145906515771) * Val1 +
          0.021494160384252878) * Val1 +
          0.2094506521051275) * Val1 +
          0.9754783200178743) * Val1 +
          2.3707661626024534) * Val1 +
          2.9036514445419948) * Val1 +
          Sqrt2)

      Else

        Val1 = Val1 - 5.0
        Val2 = (((((((2.0103343992922881E-07 * Val1 +
          0.000027115555687434876) * Val1 +
          0.0012426609473880784) * Val1 +
          0.026532189526576124) * Val1 +
          0.29656057182850487) * Val1 +
          1.7848265399172913) * Val1 +
          5.463784911164114) * Val1 +
          6.657904643501103)

        Val3 = (((((((2.8910246058729655E-15 * Val1 +
          0.0000002010321207683943) * Val1 +
          0.000026110884050805935) * Val1 +
          0.0011128009970788597) * Val1 +
          0.02103693768272069) * Val1 +
          0.19364809469506591) * Val1 +
          0.8482908416595164) * Val1 +
          Sqrt2)

      End If

      ' The fit works on |X|, and the sign of X is put back here.
      Return copysign(Val2 / Val3, X)

    End If
  End Function

  ''' <summary>
  ''' Restituisce un numero casuale per gli argomenti
  ''' </summary>
  ''' <param name="args">argomenti</param>
  ''' <returns>un numero compreso in [0,1[</returns>
  ''' <remarks></remarks>
  Public Function HashFloat(ByVal ParamArray args() As Object) As Single
    Return RandUnit()
  End Function

  Public Function Hash(ByVal ParamArray args() As Object) As ULong
    Return 0UL
  End Function

  Public Sub hashRecursiveCopy(ByRef buf As ULong(), ByVal ParamArray args() As Object)
  End Sub

  Public Function MurmurHash64A(ByRef key As Char(), ByVal len As Integer, ByVal seed As ULong) As ULong
    Return 0UL
  End Function

  Public Delegate Function FetchLookupFun(ByVal idx As Integer) As Single
  Public Delegate Function FindIntervalFun(ByVal idx As Integer) As Boolean

  ''' <summary>
  ''' Ritorna il nominale inferiore dell'intervallo in cui va inserito il valore che verifica l'eguagliamento (ricerca binaria)
  ''' </summary>
  ''' <param name="sz"></param>
  ''' <param name="pred"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function FindInterval(ByVal sz As Integer, ByVal pred As FindIntervalFun) As Integer
    ' This is a binary search over indices 1..sz-2. pred must be true for a leading run of indices
    ' and then false. The result is the last index where pred holds, clamped to [0, sz-2]. For
    ' example sz = 5 with pred(i) = i <= 2 returns 2.
    Dim sz2 As Integer = sz - 2
    Dim first As Integer = 1
    While sz2 > 0
      Dim half As Integer = sz2 >> 1
      Dim middle As Integer = first + half
      Dim pred_ris As Boolean = pred(middle)
      first = If(pred_ris, middle + 1, first)
      sz2 = If(pred_ris, sz2 - (half + 1), half)
    End While
    ' If pred is false everywhere the result is 0, and if it is true everywhere the result is
    ' sz-2. When sz < 2 the clamp returns sz-2, which is negative.
    Return Clamp(first - 1, 0, sz - 2)
  End Function

  Public Function FMA(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Single
    ' The multiply and the add are separate operations, not a fused multiply-add.
    Return x * y + z
  End Function

  ''' <summary>
  ''' Verifica che A e B siano simili con un errore di 0.00001 permesso
  ''' </summary>
  ''' <param name="A"></param>
  ''' <param name="B"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function SingleisEqual(ByVal A As Single, ByVal B As Single) As Boolean
    ' The tolerance is absolute. For |A| >= 128 adjacent Single values already differ by about
    ' 1.5E-05, so only identical values compare equal there.
    Return Math.Abs(A - B) < 0.00001
  End Function

  ''' <summary>
  ''' Controlla se due tabelle sono uguali senza considerare l'errore causato dai valori in float
  ''' </summary>
  ''' <param name="a"></param>
  ''' <param name="b"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function AreArraysEqualSingle(ByVal a As Single(), ByVal b As Single()) As Boolean
    ' Two Nothing arrays are equal, and exactly one Nothing is unequal. Otherwise the lengths must
    ' match and every element must pass SingleisEqual.
    If a Is Nothing AndAlso b Is Nothing Then
      Return True
    ElseIf a Is Nothing Or b Is Nothing Then
      Return False
    ElseIf a.Length <> b.Length Then
      Return False
    Else
      Dim top As Integer = a.GetUpperBound(0)
      For i As Integer = 0 To top
        If Not SingleisEqual(a(i), b(i)) Then Return False
      Next
    End If
    Return True
  End Function

  Public Function AreArraysEqual(Of T)(ByVal a As T(), ByVal b As T()) As Boolean
    ' The same rules as AreArraysEqualSingle, with the type's default equality per element.
    If a Is Nothing AndAlso b Is Nothing Then
      Return True
    ElseIf a Is Nothing Or b Is Nothing Then
      Return False
    ElseIf a.Length <> b.Length Then
      Return False
    Else
      For i As Integer = 0 To a.GetUpperBound(0)
        If Not EqualityComparer(Of T).Default.Equals(a(i), b(i)) Then Return False
      Next
    End If
    Return True
  End Function
End Module
