''' <summary>
''' Axis-aligned 3D and 2D boxes stored as per-axis Min and Max fields. A box starts empty, with
''' every Max at -MaxSize and every Min at +MaxSize, and AddPoint grows it. A box usually comes from
''' Default or New(True), takes points through AddPoint, and is then padded with Increment or
''' IncrementPercentage or merged with +. The two RT_CheckAlignBox functions run a slab test per
''' axis. Each axis narrows one shared [tnear, tfar] interval, and the test rejects as soon as that
''' interval empties or lies wholly behind the ray origin. BoundingBox2D repeats the growth logic in
''' the plane and adds an overlap test.
''' </summary>
Public Structure BoundingBox

    ''' <summary>
    ''' Each Max field holds the largest coordinate seen on its axis and each Min the smallest. In
    ''' the empty state every Max is below its Min, so Size returns -2 * MaxSize on each axis.
    ''' </summary>
    Public XMax As Single
    Public YMax As Single
    Public ZMax As Single

    Public XMin As Single
    Public YMin As Single
    Public ZMin As Single

    ''' <summary>
    ''' Sentinel magnitude used by Initialize. The first AddPoint whose coordinates lie inside
    ''' ±MaxSize replaces both sentinels on every axis.
    ''' </summary>
    Public Shared ReadOnly MaxSize As Single = 10000000

    Public Shared IncrementTollerance As Single = 0.005
    ''' <summary>
    ''' Built once in the empty state. BoundingBox is a structure, so assigning Default to a
    ''' variable copies it and gives the caller its own box to grow.
    ''' </summary>
    Public Shared ReadOnly [Default] As New BoundingBox(True)


    ''' <summary>
    ''' True gives the empty state. False leaves all six fields at zero, a degenerate box at the
    ''' origin, so later points are stretched to include the origin.
    ''' </summary>
    Public Sub New(bGetDefault As Boolean)
        If bGetDefault Then Initialize()
    End Sub

    ''' <summary>
    ''' Arguments run maxima first, then minima, which is the reverse of the BoundingBox2D
    ''' constructor.
    ''' </summary>
    Public Sub New(v_XMax As Single, v_YMax As Single, v_ZMax As Single, v_XMin As Single, v_YMin As Single, v_ZMin As Single)
        XMax = v_XMax
        YMax = v_YMax
        ZMax = v_ZMax
        XMin = v_XMin
        YMin = v_YMin
        ZMin = v_ZMin
    End Sub

    Public Sub Initialize()
        XMax = -1 * MaxSize
        YMax = -1 * MaxSize
        ZMax = -1 * MaxSize

        XMin = MaxSize
        YMin = MaxSize
        ZMin = MaxSize

    End Sub

    ''' <summary>
    ''' Widens each axis on its own to cover the point. From the empty state, adding (1, 2, 3) and
    ''' then (-1, 5, 0) gives X -1..1, Y 2..5 and Z 0..3.
    ''' </summary>
    Public Sub AddPoint(X As Single, Y As Single, Z As Single)

        If X > XMax Then XMax = X
        If X < XMin Then Xmin = X

        If Y > YMax Then YMax = Y
        If Y < YMin Then YMin = Y

        If Z > ZMax Then ZMax = Z
        If Z < ZMin Then ZMin = Z
    End Sub


    Public Sub AddPoint(P As Point3D)

        If P.X > XMax Then XMax = P.X
        If P.X < XMin Then Xmin = P.X

        If P.Y > YMax Then YMax = P.Y
        If P.Y < YMin Then YMin = P.Y

        If P.Z > ZMax Then ZMax = P.Z
        If P.Z < ZMin Then ZMin = P.Z
    End Sub


    ''' <summary>
    ''' Moves every face outward by Scalar, so each extent grows by twice Scalar: X 0..10 with
    ''' Scalar 1 becomes -1..11. A negative Scalar shrinks the box.
    ''' </summary>
    Public Sub Increment(Scalar As Single)
        XMax += Scalar
        Xmin -= Scalar

        YMax += Scalar
        YMin -= Scalar

        ZMax += Scalar
        ZMin -= Scalar
    End Sub

    ''' <summary>
    ''' Exact field-by-field comparison with no tolerance. The Integer returns convert to Boolean, 0
    ''' to False and 1 to True.
    ''' </summary>
    Public Shared Operator =(A As BoundingBox, B As BoundingBox) As Boolean
        If A.XMax <> B.XMax Then Return 0
        If A.XMin <> B.XMin Then Return 0
        If A.YMax <> B.YMax Then Return 0
        If A.YMin <> B.YMin Then Return 0
        If A.ZMax <> B.ZMax Then Return 0
        If A.ZMin <> B.ZMin Then Return 0
        Return 1
    End Operator

    ''' <summary>
    ''' Mirror of =: returns True as soon as any of the six bounds differs.
    ''' </summary>
    Public Shared Operator <>(A As BoundingBox, B As BoundingBox) As Boolean
        If A.XMax <> B.XMax Then Return 1
        If A.XMin <> B.XMin Then Return 1
        If A.YMax <> B.YMax Then Return 1
        If A.YMin <> B.YMin Then Return 1
        If A.ZMax <> B.ZMax Then Return 1
        If A.ZMin <> B.ZMin Then Return 1
        Return 0
    End Operator

    ''' <summary>
    ''' Union: takes the larger Max and the smaller Min on each axis. Adding the empty Default to a
    ''' box whose bounds lie inside ±MaxSize returns that box unchanged.
    ''' </summary>
    Public Shared Operator +(A As BoundingBox, B As BoundingBox) As BoundingBox
        Return New BoundingBox(QuickMax(A.XMax, B.XMax), QuickMax(A.YMax, B.YMax), QuickMax(A.ZMax, B.ZMax), QuickMin(A.XMin, B.XMin), QuickMin(A.YMin, B.YMin), QuickMin(A.ZMin, B.ZMin))
    End Operator


    ''' <summary>
    ''' Padding in proportion to the box size: with a diagonal of 5 and Percentage 0.1, every face
    ''' moves out by 0.5.
    ''' </summary>
    Public Sub IncrementPercentage(Percentage As Single)
        Increment(Diagonal() * Percentage)
    End Sub

    Public Sub Translate(Offset As Point3D)
        XMax += Offset.X
        Xmin += Offset.X
        YMax += Offset.Y
        YMin += Offset.Y
        ZMax += Offset.Z
        ZMin += Offset.Z
    End Sub

    ''' <summary>
    ''' Scales the bounds about the origin, not about the box centre: X 2..4 with Scale.X 2 becomes
    ''' 4..8.
    ''' </summary>
    Public Sub Scale(Scale As Point3D)
        XMax *= Scale.X
        Xmin *= Scale.X
        YMax *= Scale.Y
        YMin *= Scale.Y
        ZMax *= Scale.Z
        ZMin *= Scale.Z
    End Sub

    Public Function Diagonal() As Single
        Return New Point3D(XMax - XMin, YMax - YMin, ZMax - ZMin).Length()
    End Function

    Public Function Size() As Point3D
        Return New Point3D(XMax - XMin, YMax - YMin, ZMax - ZMin)
    End Function

    ''' <summary>
    ''' Screen Space - Heckbert &amp; Kirk RT_CheckAlignBox
    ''' </summary>
    Public Function RT_CheckAlignBox_Screen(ByVal InvDirX As Single, ByVal InvDirY As Single, ByVal InvDirZ As Single) As Boolean
        ' Slab test for a ray that starts at the origin; it is the same arithmetic as
        ' RT_CheckAlignBox with OX, OY and OZ at zero. Single.MinValue is the most negative finite
        ' Single, so tnear starts unbounded below and each axis can only narrow [tnear, tfar].
        Dim tempMin, tempMax, tnear, tfar As Single
        tnear = Single.MinValue
        tfar = Single.MaxValue

        'X
        If InvDirX = 0 Then
            ' A zero inverse component adds no interval on this axis. The ray can pass only if the
            ' origin coordinate, here 0, lies between XMin and XMax.
            If (0 < Xmin) Or (0 > XMax) Then Return False
        Else

            tempMin = Xmin * InvDirX
            tempMax = XMax * InvDirX

            ' A negative inverse component makes the Max plane the entry point, so the two values
            ' swap roles before they tighten the interval.
            If (tempMin > tempMax) Then
                If (tempMax > tnear) Then tnear = tempMax
                If (tempMin < tfar) Then tfar = tempMin
            Else
                If (tempMin > tnear) Then tnear = tempMin
                If (tempMax < tfar) Then tfar = tempMax
            End If
            ' An empty interval means the slabs do not overlap, and tfar below zero means the box
            ' lies wholly behind the origin. Checking after each axis lets a miss return early.
            If (tnear > tfar) Then Return False
            If (tfar < 0) Then Return False
        End If

        'Y
        If InvDirY = 0 Then
            If (0 < YMin) Or (0 > YMax) Then Return False
        Else

            tempMin = YMin * InvDirY
            tempMax = YMax * InvDirY

            If (tempMin > tempMax) Then
                If (tempMax > tnear) Then tnear = tempMax
                If (tempMin < tfar) Then tfar = tempMin
            Else
                If (tempMin > tnear) Then tnear = tempMin
                If (tempMax < tfar) Then tfar = tempMax
            End If
            If (tnear > tfar) Then Return False
            If (tfar < 0) Then Return False
        End If

        'Z
        If InvDirZ = 0 Then
            If (0 < ZMin) Or (0 > ZMax) Then Return False
        Else

            tempMin = ZMin * InvDirZ
            tempMax = ZMax * InvDirZ

            If (tempMin > tempMax) Then
                If (tempMax > tnear) Then tnear = tempMax
                If (tempMin < tfar) Then tfar = tempMin
            Else
                If (tempMin > tnear) Then tnear = tempMin
                If (tempMax < tfar) Then tfar = tempMax
            End If
            If (tnear > tfar) Then Return False
            If (tfar < 0) Then Return False
        End If

        ' Reached only when the interval is non-empty and not wholly behind the origin. tnear may
        ' still be negative when the origin is inside the box.
        Return True
    End Function


    ''' <summary>
    ''' General slab test with origin (OX, OY, OZ) and a precomputed inverse direction. For a box
    ''' spanning 1..3 on each axis, origin 0 and inverse direction (1, 1, 1), every axis gives [1,
    ''' 3], which is a hit. With InvDirX -1 the X slab gives [-3, -1], and tfar -1 rejects it at
    ''' once.
    ''' </summary>
    Public Function RT_CheckAlignBox(ByVal OX As Single, ByVal OY As Single, ByVal OZ As Single, _
                                     ByVal InvDirX As Single, ByVal InvDirY As Single, ByVal InvDirZ As Single) As Boolean

        Dim tempMin, tempMax, tnear, tfar As Single
        tnear = Single.MinValue
        tfar = Single.MaxValue

        'X
        If InvDirX = 0 Then
            If (OX < Xmin) Or (OX > XMax) Then Return False
        Else

            ' Distances along the ray to the two X planes, found by multiplying by the inverse
            ' direction rather than dividing.
            tempMin = (Xmin - OX) * InvDirX
            tempMax = (XMax - OX) * InvDirX

            If (tempMin > tempMax) Then
                If (tempMax > tnear) Then tnear = tempMax
                If (tempMin < tfar) Then tfar = tempMin
            Else
                If (tempMin > tnear) Then tnear = tempMin
                If (tempMax < tfar) Then tfar = tempMax
            End If
            If (tnear > tfar) Then Return False
            If (tfar < 0) Then Return False
        End If

        'Y
        If InvDirY = 0 Then
            If (OY < YMin) Or (OY > YMax) Then Return False
        Else

            tempMin = (YMin - OY) * InvDirY
            tempMax = (YMax - OY) * InvDirY

            If (tempMin > tempMax) Then
                If (tempMax > tnear) Then tnear = tempMax
                If (tempMin < tfar) Then tfar = tempMin
            Else
                If (tempMin > tnear) Then tnear = tempMin
                If (tempMax < tfar) Then tfar = tempMax
            End If
            If (tnear > tfar) Then Return False
            If (tfar < 0) Then Return False
        End If

        'Z
        If InvDirZ = 0 Then
            If (OZ < ZMin) Or (OZ > ZMax) Then Return False
        Else

            tempMin = (ZMin - OZ) * InvDirZ
            tempMax = (ZMax - OZ) * InvDirZ

            If (tempMin > tempMax) Then
                If (tempMax > tnear) Then tnear = tempMax
                If (tempMin < tfar) Then tfar = tempMin
            Else
                If (tempMin > tnear) Then tnear = tempMin
                If (tempMax < tfar) Then tfar = tempMax
            End If
            If (tnear > tfar) Then Return False
            If (tfar < 0) Then Return False
        End If

        Return True
    End Function

End Structure


''' <summary>
''' Planar counterpart of BoundingBox, with the same empty-state convention and cstBBoxMaxDim as the
''' sentinel.
''' </summary>
Public Structure BoundingBox2D

    Public XMax As Single
    Public YMax As Single

    Public XMin As Single
    Public YMin As Single

    Public Const cstBBoxMaxDim As Single = 10000000
    Public Shared ReadOnly [Default] As New BoundingBox2D(True)


    Public Sub New(bGetDefault As Boolean)
        If bGetDefault Then Initialize()
    End Sub

    ''' <summary>
    ''' Arguments run minima first, then maxima, unlike the 3D constructor.
    ''' </summary>
    Public Sub New(v_XMin As Single, v_YMin As Single, v_XMax As Single, v_YMax As Single)
        XMin = v_XMin
        YMin = v_YMin
        XMax = v_XMax
        YMax = v_YMax
    End Sub

    Public Sub Initialize()
        XMax = -cstBBoxMaxDim
        YMax = -cstBBoxMaxDim

        XMin = cstBBoxMaxDim
        YMin = cstBBoxMaxDim
    End Sub

    Public Sub AddPoint(X As Single, Y As Single)

        If X > XMax Then XMax = X
        If X < XMin Then XMin = X

        If Y > YMax Then YMax = Y
        If Y < YMin Then YMin = Y
    End Sub

    ''' <summary>
    ''' P is passed ByRef but is only read.
    ''' </summary>
    Public Sub AddPoint(ByRef P As Point2D)

        If P.X > XMax Then XMax = P.X
        If P.X < XMin Then XMin = P.X

        If P.Y > YMax Then YMax = P.Y
        If P.Y < YMin Then YMin = P.Y
    End Sub

    Public Sub Increment(Scalar As Single)
        XMax += Scalar
        XMin -= Scalar

        YMax += Scalar
        YMin -= Scalar
    End Sub

    ''' <summary>
    ''' Two boxes are disjoint only if, on some axis, one lies wholly to one side of the other. The
    ''' comparisons are strict, so boxes that merely touch, such as X 0..1 and 1..2, count as
    ''' intersecting.
    ''' </summary>
    Public Function CheckBoxIntersection(v_BBox As BoundingBox2D) As Boolean
        If XMin > v_BBox.XMax Then Return False
        If XMax < v_BBox.XMin Then Return False
        If YMin > v_BBox.YMax Then Return False
        If YMax < v_BBox.YMin Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Overwrites the maxima directly, without comparing them with the current values or with the
    ''' minima.
    ''' </summary>
    Public Sub SetMax(X As Single, Y As Single)
        XMax = X
        YMax = Y
    End Sub

    Public Sub SetMin(X As Single, Y As Single)
        XMin = X
        YMin = Y
    End Sub

End Structure
