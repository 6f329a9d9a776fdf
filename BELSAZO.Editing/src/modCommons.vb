''' <summary>
''' Shared numeric helpers for the editing code: degree and radian conversion, clamping, angle
''' lookup from coordinates, truncating remainders, byte conversion and small min, max, power and
''' random helpers. Every function is independent and keeps no state, except RandFrom, which reseeds
''' the VB random generator on each call. The rotation handlers rely on cstMaxAngle and ModSingle2
''' to wrap drag offsets into a full turn.
''' </summary>
Module modCommons
    'angolo di mezzo giro
    Public Const Pi As Double = 3.14159265358979
    ''' <summary>
    ''' About 57.2958, the number of degrees in one radian; Degree multiplies by it.
    ''' </summary>
    Private Const PiRadians As Double = 57.29577952
    ''' <summary>
    ''' About 0.0174533, the radians in one degree; used by Radians, SinD and CosD.
    ''' </summary>
    Private Const PiDegree As Double = 0.017453292
    Public Const cstAtn1 As Single = 1.570796
    'costante di divisione per 2
    Public Const cstDivideHalf As Single = 1 / 2

    ''' <summary>
    ''' A full turn in degrees; callers use it as the modulus when wrapping angles.
    ''' </summary>
    Public Const cstMaxAngle As Integer = 360
    'numero limite per considerarlo uguale allo zero
    Public Const comLimitToZero As Single = 0.000000001

    Public Function Degree(ByVal Radians As Single) As Single
        Degree = Radians * PiRadians
    End Function
    Public Function Degree(ByVal Radians As Double) As Double
        Degree = Radians * PiRadians
    End Function
    Public Function Radians(ByVal Degree As Single) As Single
        Radians = Degree * PiDegree
    End Function
    Public Function Radians(ByVal Degree As Double) As Double
        Radians = Degree * PiDegree
    End Function


    ''' <summary>
    ''' Limits the magnitude but keeps the sign: Value -7 with Range 5 gives -5.
    ''' </summary>
    Public Function NumberInRange(ByVal Value As Double, ByVal Range As Double) As Double
        If Math.Abs(Value) > Range Then
            NumberInRange = Math.Sign(Value) * Range
        Else
            NumberInRange = Value
        End If
    End Function
    Public Function NumberInRange(ByVal Value As Single, ByVal Range As Single) As Single
        If Math.Abs(Value) > Range Then
            NumberInRange = Math.Sign(Value) * Range
        Else
            NumberInRange = Value
        End If
    End Function
    Public Function NumberInRange(ByVal Value As Integer, ByVal Range As Integer) As Integer
        If Math.Abs(Value) > Range Then
            NumberInRange = Math.Sign(Value) * Range
        Else
            NumberInRange = Value
        End If
    End Function
    ''' <summary>
    ''' sMax is tested first, so if sMin exceeds sMax, any value above sMax returns sMax.
    ''' </summary>
    Public Function Clamp(ByVal A As Single, ByVal sMin As Single, ByVal sMax As Single) As Single
        If A > sMax Then
            Clamp = sMax
        ElseIf A < sMin Then
            Clamp = sMin
        Else
            Clamp = A
        End If
    End Function
    Public Function Clamp(ByVal A As Integer, ByVal sMin As Integer, ByVal sMax As Integer) As Integer
        If A > sMax Then
            Clamp = sMax
        ElseIf A < sMin Then
            Clamp = sMin
        Else
            Clamp = A
        End If
    End Function
    ''' <summary>
    ''' Clamps rather than wraps: 370 gives 360, and -10 gives 0.
    ''' </summary>
    Public Function AngleInRange(ByVal Value As Double) As Double
        If Value > 360 Then
            AngleInRange = 360
        ElseIf Value < 0 Then
            AngleInRange = 0
        Else
            AngleInRange = Value
        End If
    End Function
    Public Function AngleInRange(ByVal Value As Single) As Single
        If Value > 360 Then
            AngleInRange = 360
        ElseIf Value < 0 Then
            AngleInRange = 0
        Else
            AngleInRange = Value
        End If
    End Function

    Public Function Sinc(ByVal X As Single) As Single
        'funzione sinc (seno diviso radianti) per l'antialias di Filtro della funzione
        If Math.Abs(X) < comLimitToZero Then
            Sinc = 1
        Else
            Sinc = Math.Sin(X) / X
        End If
    End Function

    Public Function Floor(ByVal X As Single) As Single
        ' Fix truncates toward zero, so -1.5 gives -1, not -2.
        Floor = Fix(X)
    End Function

    ''' <summary>
    ''' Returns the angle of point (X, Y) in degrees within 0..360. For example, X -1 and Y 1 gives
    ''' Atan -45, plus 180, which is 135; X 0 and Y -1 gives -90, plus 360, which is 270; the origin
    ''' gives 0.
    ''' </summary>
    Public Function CercaAngolo(ByVal X As Single, ByVal Y As Single) As Single
        If X <> 0 Then
            CercaAngolo = Math.Atan(Y / X) * PiRadians
        Else
            CercaAngolo = Math.Sign(Y) * 90
        End If
        If X < 0 Then
            CercaAngolo = CercaAngolo + 180
        ElseIf Y < 0 Then
            CercaAngolo = CercaAngolo + 360
        End If
    End Function
    ''' <summary>
    ''' The argument is a cosine value, not an angle; the result is in radians from
    ''' atan(-x/sqrt(1-x²)) + π/2, and inputs with |x| &gt;= 1 return 0 or Pi.
    ''' </summary>
    Public Function ArcCos(ByVal Degree As Double) As Double
        Dim k As Double
        k = -Degree * Degree + 1
        If k <= 0 Then
            If Degree > 0 Then
                ArcCos = 0
            Else
                ArcCos = Pi
            End If
        Else
            ArcCos = Math.Atan(-Degree / Math.Sqrt(k)) + 1.570796012878418
        End If
    End Function
    ''' <summary>
    ''' Negative results are moved into 0..2π, so -1 returns 3π/2 rather than -π/2.
    ''' </summary>
    Public Function ArcSin(ByVal Degree As Double) As Double

        Dim k As Double
        k = -Degree * Degree + 1
        If k <= 0 Then
            If Degree > 0 Then
                ArcSin = Pi / 2
            Else
                ArcSin = 2 * Pi - Pi / 2
            End If
        Else
            ArcSin = Math.Atan(Degree / Math.Sqrt(k))
            If ArcSin < 0 Then ArcSin = ArcSin + 2 * Pi
        End If

    End Function
    ''' <summary>
    ''' X comes first, and the result goes through CercaAngolo, so it lies in 0..2π radians.
    ''' </summary>
    Public Function Atan2(ByVal X As Single, ByVal Y As Single) As Single
        Atan2 = Radians(CercaAngolo(X, Y))
    End Function


    ''' <summary>
    ''' Truncating remainder whose result keeps the sign of A: ModSingle(-30, 360) is -30, which is
    ''' why callers add 360 to negative results.
    ''' </summary>
    Public Function ModSingle(ByVal A As Single, ByVal B As Integer) As Single
        ModSingle = A - B * Fix(A / B)
    End Function
    Public Function ModSingle2(ByVal A As Single, ByVal B As Integer) As Single
        ModSingle2 = A - B * Fix(A / B)
    End Function
    ''' <summary>
    ''' The Single result is converted implicitly to Integer, which rounds to the nearest even
    ''' value, so ModSingleInt(10.5, 360) gives 10.
    ''' </summary>
    Public Function ModSingleInt(ByVal A As Single, ByVal B As Integer) As Integer
        ModSingleInt = A - B * Fix(A / B)
    End Function
    Public Function QuickMin(ByVal A As Single, ByVal B As Single) As Single
        If A < B Then
            QuickMin = A
        Else
            QuickMin = B
        End If
    End Function
    Public Function QuickMax(ByVal A As Single, ByVal B As Single) As Single
        If A > B Then
            QuickMax = A
        Else
            QuickMax = B
        End If
    End Function
    ''' <summary>
    ''' Maps 0..1 onto 0..255 with rounding, for example 0.5 gives 127.5, which rounds to 128;
    ''' values of 1 or more give 255 and negatives give 0.
    ''' </summary>
    Public Function ByteInRangeOneUnit(ByVal Value As Single) As Byte
        Select Case Value
            Case Is >= 1
                ByteInRangeOneUnit = 255
            Case Is < 0
                ByteInRangeOneUnit = 0
            Case Else
                ByteInRangeOneUnit = Value * 255
        End Select
    End Function

    Public Function ByteInRange(ByVal Value As Single) As Byte
        Select Case Value
            Case Is >= 255
                ByteInRange = 255
            Case Is < 0
                ByteInRange = 0
            Case Else
                ByteInRange = Value
        End Select
    End Function

    Public Function SinD(ByVal dDegree As Single) As Single
        SinD = Math.Sin(PiDegree * dDegree)
    End Function
    Public Function CosD(ByVal dDegree As Single) As Single
        CosD = Math.Cos(PiDegree * dDegree)
    End Function

    Public Function MAX3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        'restituisce il valore più grande tra 3 valori mandati
        If A > B Then
            If A > C Then
                MAX3 = A
            Else
                MAX3 = C
            End If
        ElseIf B > C Then
            MAX3 = B
        Else
            MAX3 = C
        End If
    End Function
    Public Function MIN3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        'restituisce il valore più piccolo tra 3 valori mandati
        If A < B Then
            If A < C Then
                MIN3 = A
            Else
                MIN3 = C
            End If
        ElseIf B < C Then
            MIN3 = B
        Else
            MIN3 = C
        End If
    End Function

    Public Function SQ(ByVal X As Single) As Single
        'restituisce il quadrato
        SQ = X * X
    End Function
    Public Function SQ(ByVal X As Double) As Double
        'restituisce il quadrato
        SQ = X * X
    End Function
    Public Function Cubed(ByVal X As Single) As Single
        'restituisce il cubo
        Cubed = X * X * X
    End Function
    Public Function Cubed(ByVal X As Double) As Double
        'restituisce il cubo
        Cubed = X * X * X
    End Function
    ''' <summary>
    ''' Rnd with a negative argument reseeds the generator, so each call reseeds from Timer times a
    ''' random value before drawing; the result is A + (B - A) × r with r in 0..1 excluding 1.
    ''' </summary>
    Public Function RandFrom(ByVal A As Single, ByVal B As Single) As Single
        Rnd(-Rnd() * CSng(DateAndTime.Timer))
        RandFrom = A + (B - A) * Rnd()
    End Function


    Public Sub Swap(ByRef A As Single, ByRef B As Single)
        Dim Temp As Single
        Temp = A
        A = B
        B = Temp
    End Sub
End Module
