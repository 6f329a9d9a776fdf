' A double-precision 3D vector used for geometry that needs more precision than Point3D. Point3D
' widens into it implicitly, and toPoint3D converts it back. The binary * between two vectors is
' the cross product, and DOT gives the scalar product. Normalize and NormalizeFun share one rule:
' a vector that is zero or already unit length within tolerance is left as it is.
Imports System.Math

Public Structure Point3DDouble
    Dim X As Double
    Dim Y As Double
    Dim Z As Double

    ''' <summary>
    ''' PiRadians is 180/π, about 57.2958, so multiplying radians by it gives degrees. PiDegree is
    ''' π/180, which converts degrees to radians.
    ''' </summary>
    Private Const PiRadians As Double = 180 / PI
    Private Const PiDegree As Double = PI / 180

    ''' <summary>
    ''' These bounds are finite, ±2e9 on every axis, rather than the limits of Double.
    ''' </summary>
    Public Shared ReadOnly MinValue As Point3DDouble = New Point3DDouble(-2000000000, -2000000000, -2000000000)
    Public Shared ReadOnly MaxValue As Point3DDouble = New Point3DDouble(2000000000, 2000000000, 2000000000)

    Public Shared ReadOnly Zero As Point3DDouble = New Point3DDouble(0, 0, 0)

    Public Shared ReadOnly One As Point3DDouble = New Point3DDouble(1, 1, 1)

    Sub New(ByVal v_X As Double, ByVal v_Y As Double, ByVal v_Z As Double)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    ''' <summary>
    ''' Gives the Euclidean distance. For example, (0,0,0) and (3,4,0) give Sqrt(25) = 5.
    ''' </summary>
    Public Shared Function Distance(ByRef A As Point3DDouble, ByRef B As Point3DDouble) As Double
        Dim C As Point3DDouble

        C.X = A.X - B.X
        C.Y = A.Y - B.Y
        C.Z = A.Z - B.Z

        Return Math.Sqrt(C.X * C.X + C.Y * C.Y + C.Z * C.Z)
    End Function

    Function Length() As Double
        Return Math.Sqrt(X * X + Y * Y + Z * Z)
    End Function

    Public Shared Operator +(ByVal A As Point3DDouble, ByVal B As Point3DDouble) As Point3DDouble
        Return New Point3DDouble(A.X + B.X, A.Y + B.Y, A.Z + B.Z)
    End Operator

    ''' <summary>
    ''' A scalar is added to every component: (1,2,3) + 1 gives (2,3,4).
    ''' </summary>
    Public Shared Operator +(ByVal A As Point3DDouble, ByVal k As Double) As Point3DDouble
        Return New Point3DDouble(A.X + k, A.Y + k, A.Z + k)
    End Operator

    Public Shared Operator +(ByVal k As Double, ByVal A As Point3DDouble) As Point3DDouble
        Return New Point3DDouble(A.X + k, A.Y + k, A.Z + k)
    End Operator

    Public Shared Operator -(ByVal A As Point3DDouble, ByVal B As Point3DDouble) As Point3DDouble
        Return New Point3DDouble(A.X - B.X, A.Y - B.Y, A.Z - B.Z)
    End Operator

    Public Shared Operator -(ByVal A As Point3DDouble) As Point3DDouble
        Return New Point3DDouble(-A.X, -A.Y, -A.Z)
    End Operator

    ''' <summary>
    ''' Components are compared exactly, with no tolerance, so values that differ only by rounding
    ''' are unequal.
    ''' </summary>
    Public Shared Operator =(ByVal A As Point3DDouble, ByVal B As Point3DDouble) As Boolean
        If A.X <> B.X Then Return False
        If A.Y <> B.Y Then Return False
        If A.Z <> B.Z Then Return False

        Return True
    End Operator

    Public Shared Operator <>(ByVal A As Point3DDouble, ByVal B As Point3DDouble) As Boolean
        If A.X <> B.X Then Return True
        If A.Y <> B.Y Then Return True
        If A.Z <> B.Z Then Return True

        Return False
    End Operator

    Public Shared Widening Operator CType(ByVal p1 As Point3D) As Point3DDouble
        Return New Point3DDouble(p1.X, p1.Y, p1.Z)
    End Operator

    Function toPoint3D() As Point3D
        Return New Point3D(X, Y, Z)
    End Function

    Sub ScalarMultiply(ByVal k As Double)
        X *= k
        Y *= k
        Z *= k
    End Sub


    ''' <summary>
    ''' This is the cross product, not a component-wise product. (1,0,0) * (0,1,0) gives (0,0,1),
    ''' and swapping the operands negates the result. The Point3D overload below computes the same
    ''' formula.
    ''' </summary>
    Public Shared Operator *(ByVal v1 As Point3DDouble, ByVal v2 As Point3DDouble) As Point3DDouble

        Return Multiply(v1, v2)

    End Operator

    Public Shared Function Multiply(ByRef v1 As Point3DDouble, ByRef v2 As Point3D) As Point3DDouble

        Dim v As Point3DDouble
        v.X = v1.Y * v2.Z - v1.Z * v2.Y
        v.Y = v1.Z * v2.X - v1.X * v2.Z
        v.Z = v1.X * v2.Y - v1.Y * v2.X

        Return v

    End Function

    Public Shared Function Multiply(ByRef v1 As Point3DDouble, ByRef v2 As Point3DDouble) As Point3DDouble

        Dim v As Point3DDouble
        v.X = v1.Y * v2.Z - v1.Z * v2.Y
        v.Y = v1.Z * v2.X - v1.X * v2.Z
        v.Z = v1.X * v2.Y - v1.Y * v2.X

        Return v

    End Function

    ''' <summary>
    ''' v is a value copy of the structure, so ScalarMultiply changes only the copy and the caller's
    ''' operand stays as it was.
    ''' </summary>
    Public Shared Operator *(ByVal v1 As Point3DDouble, ByVal k As Double) As Point3DDouble

        Dim v As Point3DDouble = v1
        v.ScalarMultiply(k)
        Return v

    End Operator

    Public Shared Operator *(ByVal k As Double, ByVal v1 As Point3DDouble) As Point3DDouble

        Dim v As Point3DDouble = v1
        v.ScalarMultiply(k)
        Return v

    End Operator

    Function DOT(ByRef v As Point3DDouble) As Double

        Return v.X * X + v.Y * Y + v.Z * Z

    End Function

    Sub Invert()
        X = -X
        Y = -Y
        Z = -Z
    End Sub

    ''' <summary>
    ''' squaredNorm is reused to hold the length after Sqrt. For (3,4,0): 25 becomes 5, inv is 0.2,
    ''' and the result is (0.6,0.8,0). A zero vector is returned unchanged, which avoids division by
    ''' zero. Squared norms between 0.9999999999998 and 1.0000000000012 are also returned unchanged,
    ''' since they count as already normalized.
    ''' </summary>
    Function NormalizeFun() As Point3DDouble

        Dim squaredNorm As Double = X * X + Y * Y + Z * Z
        Dim res As Point3DDouble
        Dim inv As Double


        If Not (squaredNorm = 0) And (squaredNorm < 0.9999999999998 Or squaredNorm > 1.0000000000012) Then

            squaredNorm = CType(Sqrt(squaredNorm), Double)

            inv = 1 / squaredNorm

            res = New Point3DDouble(X * inv, Y * inv, Z * inv)

        Else

            res = Me

        End If

        Return res

    End Function

    ''' <summary>
    ''' This is the in-place form of NormalizeFun, with the same zero and tolerance rule.
    ''' </summary>
    Sub Normalize()

        Dim squaredNorm As Double = X * X + Y * Y + Z * Z
        Dim inv As Double

        If Not (squaredNorm = 0) And (squaredNorm < 0.9999999999998 Or squaredNorm > 1.0000000000012) Then

            squaredNorm = CType(Sqrt(squaredNorm), Double)

            inv = 1 / squaredNorm

            X *= inv
            Y *= inv
            Z *= inv

        End If

    End Sub
End Structure
