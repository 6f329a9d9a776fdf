' Shared numeric helpers for the shader library: degree and radian conversion, symmetric and
' ordinary clamps, a quadrant-aware angle finder and the arc functions built on it, truncating
' modulo, min and max, and byte conversion for colour channels, plus a random helper. With Option
' Strict On every narrowing step is written out, which is why results pass through CSng, CInt or
' CByte. Several helpers follow different rules from their System.Math namesakes, so check each
' one before swapping it for another. The random helper shares Visual Basic's single Rnd generator
' with the noise tables.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Module modCommons

    ''' <summary>
    ''' Degree multiplies by PiRadians, so Degree(Pi) is about 180, and Radians multiplies by
    ''' PiDegree, so Radians(180) is about 3.14159.
    ''' </summary>
    Public Const Pi As Double = 3.14159265358979#
    Const PiRadians As Double = 57.29577952#
    Const PiDegree As Double = 0.017453292#

    ''' <summary>
    ''' ArcCos adds this value to shift the arctangent into the range 0..Pi.
    ''' </summary>
    Public Const cstAtn1 As Single = 1.570796!
    Public Const cstDivideHalf As Single = 0.5!
    Public Const cstMaxAngle As Integer = 360
    ''' <summary>
    ''' Below this magnitude, Sinc treats its argument as zero.
    ''' </summary>
    Public Const comLimitToZero As Single = 1.0E-09!

    Public Function Degree(ByVal Radians As Single) As Single
        Return CSng(Radians * PiRadians)
    End Function
    Public Function Degree(ByVal Radians As Double) As Double
        Return Radians * PiRadians
    End Function
    Public Function Radians(ByVal Degree As Single) As Single
        Return CSng(Degree * PiDegree)
    End Function
    Public Function Radians(ByVal Degree As Double) As Double
        Return Degree * PiDegree
    End Function

    ''' <summary>
    ''' Clamps symmetrically to -Range..Range and keeps the sign: (-7, 5) gives -5, while (3, 5)
    ''' gives 3.
    ''' </summary>
    Public Function NumberInRange(ByVal Value As Double, ByVal Range As Double) As Double
        If Math.Abs(Value) > Range Then
            Return Math.Sign(Value) * Range
        End If
        Return Value
    End Function

    Public Function NumberInRange(ByVal Value As Single, ByVal Range As Single) As Single
        If Math.Abs(Value) > Range Then
            Return Math.Sign(Value) * Range
        End If
        Return Value
    End Function

    Public Function NumberInRange(ByVal Value As Integer, ByVal Range As Integer) As Integer
        If Math.Abs(Value) > Range Then
            Return Math.Sign(Value) * Range
        End If
        Return Value
    End Function

    ''' <summary>
    ''' The upper bound is tested first, so when sMin exceeds sMax, any value above sMax returns
    ''' sMax.
    ''' </summary>
    Public Function Clamp(ByVal A As Single, ByVal sMin As Single, ByVal sMax As Single) As Single

        If A > sMax Then
            Return sMax
        ElseIf A < sMin Then
            Return sMin
        End If
        Return A
    End Function
    Public Function Clamp(ByVal A As Integer, ByVal sMin As Integer, ByVal sMax As Integer) As Integer

        If A > sMax Then
            Return sMax
        ElseIf A < sMin Then
            Return sMin
        End If
        Return A

    End Function

    ''' <summary>
    ''' Clamps instead of wrapping: 370 becomes 360 and -10 becomes 0.
    ''' </summary>
    Public Function AngleInRange(ByVal Value As Double) As Double

        If Value > 360.0# Then
            Return 360.0#
        ElseIf Value < 0.0# Then
            Return 0.0#
        End If
        Return Value
    End Function

    Public Function AngleInRange(ByVal Value As Single) As Single

        If Value > 360.0! Then
            Return 360.0!
        ElseIf Value < 0.0! Then
            Return 0.0!
        End If
        Return Value
    End Function

    Public Function Sinc(ByVal X As Single) As Single
        ' Near zero it returns 1, the limit of sin(X)/X, instead of dividing zero by zero.
        If (Math.Abs(X) < comLimitToZero) Then
            Return 1.0!
        End If
        Return CSng((Math.Sin(X) / X))

    End Function
    ''' <summary>
    ''' Fix truncates toward zero, so Floor(-1.5) is -1 and Floor(1.5) is 1.
    ''' </summary>
    Public Function Floor(ByVal X As Single) As Single

        Return Fix(X)

    End Function
    ''' <summary>
    ''' Returns the angle of the vector (X, Y) in degrees, from 0 up to 360. Atan gives -90..90;
    ''' points with negative X get 180 added, and points on or right of the Y axis with negative Y
    ''' get 360 added. So (-1, -1) gives 45 + 180 = 225, (1, -1) gives -45 + 360 = 315, (0, -1)
    ''' gives 270 and (0, 0) gives 0.
    ''' </summary>
    Public Function CercaAngolo(ByVal X As Single, ByVal Y As Single) As Single

        Dim lAppoAngle As Single

        If X <> 0 Then
            lAppoAngle = CSng(Math.Atan(Y / X) * PiRadians)
        Else
            lAppoAngle = Math.Sign(Y) * 90
        End If

        If (X < 0) Then
            lAppoAngle = lAppoAngle + 180.0!
        Else
            If Y < 0 Then
                lAppoAngle = lAppoAngle + 360.0!
            End If
        End If
        Return lAppoAngle

    End Function

    ''' <summary>
    ''' Computes the arc cosine as Atan(-x/Sqrt(1-x²)) plus cstAtn1, so ArcCos(0) is 1.570796 and
    ''' ArcCos(0.5) is about 1.0472. Inputs of magnitude 1 or more give 0 when positive and Pi
    ''' otherwise.
    ''' </summary>
    Public Function ArcCos(ByVal Degree As Double) As Double
        Dim eAppo As Double

        eAppo = ((-Degree * Degree) + 1.0#)
        If eAppo <= 0 Then
            If Degree > 0 Then
                Return (0.0#)
            Else
                Return (Pi)
            End If
        Else
            Return (Math.Atan((-Degree / Math.Sqrt(eAppo))) + cstAtn1)
        End If

    End Function

    ''' <summary>
    ''' Computes the arc sine as Atan(x/Sqrt(1-x²)) and raises negative angles by 2*Pi, so the
    ''' result lies in 0..2*Pi and ArcSin(-0.5) is about 5.7596. Magnitudes of 1 or more give Pi/2
    ''' for positive input and 3*Pi/2 otherwise.
    ''' </summary>
    Public Function ArcSin(ByVal Degree As Double) As Double
        Dim eAppo As Double

        eAppo = ((-Degree * Degree) + 1.0#)
        If eAppo <= 0.0# Then
            If Degree > 0.0# Then
                Return (Pi / 2.0#)
            Else
                Return ((3.0# * Pi) / 2.0#)
            End If
        Else
            ArcSin = (Math.Atan((Degree / Math.Sqrt(eAppo))))
            If ArcSin < 0 Then ArcSin = ArcSin + (2 * Pi)
        End If

    End Function

    ''' <summary>
    ''' Takes X before Y and returns CercaAngolo's degrees in radians, so the result lies in
    ''' 0..2*Pi, unlike Math.Atan2, which takes y first and returns -Pi..Pi.
    ''' </summary>
    Public Function Atan2(ByVal X As Single, ByVal Y As Single) As Single
        Atan2 = modCommons.Radians(modCommons.CercaAngolo(X, Y))
    End Function

    ''' <summary>
    ''' Same remainder as ModSingle2, with its fraction; ModSingle(-7.5, 2) = -7.5 - 2 * (-3) =
    ''' -1.5, and the sign follows A. B must be non-zero.
    ''' </summary>
    Public Function ModSingle(ByVal A As Single, ByVal B As Integer) As Single
        ModSingle = A - (B * Fix(A / B))
    End Function

    Public Function ModSingle2(ByVal A As Single, ByVal B As Integer) As Single
        ModSingle2 = A - (B * Fix(A / B))
    End Function

    ''' <summary>
    ''' CInt rounds the remainder half to even: ModSingleInt(7.5, 2) turns 1.5 into 2, and
    ''' ModSingleInt(2.5, 4) gives 2.
    ''' </summary>
    Public Function ModSingleInt(ByVal A As Single, ByVal B As Integer) As Integer
        ModSingleInt = CInt(A - (B * Fix(A / B)))
    End Function

    ''' <summary>
    ''' On a tie, B is returned.
    ''' </summary>
    Public Function QuickMin(ByVal A As Single, ByVal B As Single) As Single
        If A < B Then
            Return A
        End If
        Return B
    End Function

    Public Function QuickMax(ByVal A As Single, ByVal B As Single) As Single
        If A > B Then
            Return A
        End If
        Return B
    End Function

    ''' <summary>
    ''' Clamps before scaling so that CByte cannot overflow, and CByte rounds half to even, so 0.5
    ''' becomes 127.5 and then 128.
    ''' </summary>
    Public Function ByteInRangeOneUnit(ByVal Value As Single) As Byte

        Select Case Value
            Case Is >= 1.0!
                Return 255
            Case Is < 0.0!
                Return 0
        End Select

        Return CByte((Value * 255))
    End Function


    ''' <summary>
    ''' Applies the same clamp on a 0..255 scale: 254.6 rounds to 255 and 300 gives 255.
    ''' </summary>
    Public Function ByteInRange(ByVal Value As Single) As Byte
        Select Case Value
            Case Is >= 255.0!
                Return 255
            Case Is < 0.0!
                Return 0
        End Select

        Return CByte(Value)
    End Function

    ''' <summary>
    ''' Converts degrees to radians through PiDegree before taking the sine, and CosD does the same
    ''' for the cosine.
    ''' </summary>
    Public Function SinD(ByVal dDegree As Single) As Single
        Return CSng(Math.Sin(PiDegree * dDegree))
    End Function
    Public Function CosD(ByVal dDegree As Single) As Single
        Return CSng(Math.Cos(PiDegree * dDegree))

    End Function
    ''' <summary>
    ''' When values tie, the later argument wins, and MIN3 follows the same rule.
    ''' </summary>
    Public Function MAX3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        If (A > B) Then
            If (A > C) Then
                Return A
            Else
                Return C
            End If
        End If
        If (B > C) Then
            Return B
        Else
            Return C
        End If

    End Function

    Public Function MIN3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single

        If (A < B) Then
            If (A < C) Then
                Return A
            Else
                Return C
            End If
        ElseIf (B < C) Then
            Return B
        End If
        Return C

    End Function

    Public Function SQ(ByVal X As Single) As Single
        Return X * X
    End Function

    Public Function SQ(ByVal X As Double) As Double
        Return X * X
    End Function

    Public Function Cubed(ByVal X As Single) As Single
        Return X * X * X
    End Function

    Public Function Cubed(ByVal X As Double) As Double
        Return X * X * X
    End Function

    ''' <summary>
    ''' Reseeds the shared generator with a negative value built from the previous Rnd result times
    ''' the seconds since midnight, then returns a value from A up to but not including B. This also
    ''' changes the sequence seen by every other Rnd caller.
    ''' </summary>
    Public Function RandFrom(ByVal A As Single, ByVal B As Single) As Single
        Rnd(-Rnd() * CSng(DateAndTime.Timer))
        Return A + (B - A) * Rnd()
    End Function

    Public Sub Swap(ByRef A As Single, ByRef B As Single)
        Dim Appo As Single

        Appo = A
        A = B
        B = Appo
    End Sub


End Module
