Imports System.Math
Imports BELSAZO.File

''' <summary>
''' Single-precision vector that is copied by value. Point3DDouble is its Double twin. The text
''' form is "X Y Z" separated by single spaces.
''' </summary>
<ComponentModel.TypeConverter(GetType(Point3DConverter))>
Public Structure Point3D
    Implements IFormattable, IParseable(Of Point3D)

    Dim X As Single
    Dim Y As Single
    Dim Z As Single

    Private Const PiRadians As Single = 180 / PI
    Private Const PiDegree As Single = PI / 180

    ''' <summary>
    ''' Fixed bounds of ±2,000,000,000 on each axis, not the Single limits.
    ''' </summary>
    Public Shared ReadOnly MinValue As Point3D = New Point3D(-2000000000, -2000000000, -2000000000)
    Public Shared ReadOnly MaxValue As Point3D = New Point3D(2000000000, 2000000000, 2000000000)

    Public Shared ReadOnly Zero As Point3D = New Point3D(0, 0, 0)

    Public Shared ReadOnly One As Point3D = New Point3D(1, 1, 1)

    Sub New(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    Sub set_Values(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    Public Shared Function Distance(ByRef A As Point3D, ByRef B As Point3D) As Single
        Return CSng(Math.Sqrt(DistanceSquared(A, B)))
    End Function

    Public Shared Function DistanceSquared(ByRef A As Point3D, ByRef B As Point3D) As Single
        Dim C As Point3D = A - B
        Return C.X * C.X + C.Y * C.Y + C.Z * C.Z
    End Function

    Function Length() As Single
        Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
    End Function

    Function LengthSquared() As Single
        Return X * X + Y * Y + Z * Z
    End Function

    ''' <summary>
    ''' Smallest of the three components.
    ''' </summary>
    Function Min() As Single
        Return Math.Min(X, Math.Min(Y, Z))
    End Function

    Public Shared Operator +(ByVal A As Point3D, ByVal B As Point3D) As Point3D
        Return New Point3D(A.X + B.X, A.Y + B.Y, A.Z + B.Z)
    End Operator

    Public Shared Operator -(ByVal A As Point3D, ByVal B As Point3D) As Point3D
        Return New Point3D(A.X - B.X, A.Y - B.Y, A.Z - B.Z)
    End Operator

    Public Shared Operator -(ByVal A As Point3D) As Point3D
        Return New Point3D(-A.X, -A.Y, -A.Z)
    End Operator

    ''' <summary>
    ''' Exact comparison with no tolerance, as in Point3DDouble.
    ''' </summary>
    Public Shared Operator =(ByVal A As Point3D, ByVal B As Point3D) As Boolean
        If A.X <> B.X Then Return False
        If A.Y <> B.Y Then Return False
        If A.Z <> B.Z Then Return False

        Return True
    End Operator

    Public Shared Operator <>(ByVal A As Point3D, ByVal B As Point3D) As Boolean
        If A.X <> B.X Then Return True
        If A.Y <> B.Y Then Return True
        If A.Z <> B.Z Then Return True

        Return False
    End Operator

    Sub ScalarMultiply(ByVal k As Single)
        X *= k
        Y *= k
        Z *= k
    End Sub

    ''' <summary>
    ''' Per-component scale in place, used to resize vertices by a Point3D of factors.
    ''' </summary>
    Sub SimpleMultiply(ByVal k As Point3D)
        X *= k.X
        Y *= k.Y
        Z *= k.Z
    End Sub

    ''' <summary>
    ''' Vector times vector is the cross product, as in Point3DDouble.
    ''' </summary>
    Public Shared Operator *(ByVal v1 As Point3D, ByVal v2 As Point3D) As Point3D

        Return Multiply(v1, v2)

    End Operator

    Public Shared Function Multiply(ByRef v1 As Point3D, ByRef v2 As Point3D) As Point3D

        Dim v As Point3D
        v.X = v1.Y * v2.Z - v1.Z * v2.Y
        v.Y = v1.Z * v2.X - v1.X * v2.Z
        v.Z = v1.X * v2.Y - v1.Y * v2.X

        Return v

    End Function

    Public Shared Operator *(ByVal v1 As Point3D, ByVal k As Single) As Point3D

        Dim v As Point3D = v1
        v.ScalarMultiply(k)
        Return v

    End Operator

    Public Shared Operator *(ByVal k As Single, ByVal v1 As Point3D) As Point3D

        Dim v As Point3D = v1
        v.ScalarMultiply(k)
        Return v

    End Operator

    Public Shared Operator /(ByVal v1 As Point3D, ByVal k As Single) As Point3D
        Return New Point3D(v1.X / k, v1.Y / k, v1.Z / k)
    End Operator

    ''' <summary>
    ''' Mirrors the axes whose flag is set: (1,2,3) * (True,False,True) gives (-1,2,-3).
    ''' </summary>
    Public Shared Operator *(ByVal v1 As Point3D, ByVal f As Flag3D) As Point3D
        Return New Point3D(If(f.X, -v1.X, v1.X), If(f.Y, -v1.Y, v1.Y), If(f.Z, -v1.Z, v1.Z))
    End Operator

    Function DOT(ByRef v As Point3D) As Single

        Return v.X * X + v.Y * Y + v.Z * Z

    End Function

    Sub Invert()
        X = -X
        Y = -Y
        Z = -Z
    End Sub

    ''' <summary>
    ''' Returns a unit-length copy and leaves this vector unchanged. A zero vector comes back as
    ''' zero rather than NaN.
    ''' </summary>
    Function NormalizeFun() As Point3D

        Dim res As Point3D = Me
        res.Normalize()
        Return res

    End Function

    ''' <summary>
    ''' In-place version of NormalizeFun. A squared norm within about 1e-6 of 1 counts as unit
    ''' length and is left as is.
    ''' </summary>
    Sub Normalize()

        Dim squaredNorm As Single = X * X + Y * Y + Z * Z
        Dim inv As Single

        If Not (squaredNorm = 0) And (squaredNorm < 0.999999 Or squaredNorm > 1.000001) Then

            inv = CSng(1 / Sqrt(squaredNorm))

            X *= inv
            Y *= inv
            Z *= inv

        End If

    End Sub

#Region "Spherical"

    ''' <summary>
    ''' Polar angle from +Y, the scene's up axis, in 0..π.
    ''' </summary>
    Function SphericalTheta() As Single
        Return CSng(Acos(Clamp(Y, -1, 1)))
    End Function

    ''' <summary>
    ''' Azimuth about +Y in 0..2π, measured from +X towards -Z. This matches the lat-long image
    ''' the environment builds with BuildBySphericalDirection and a Y/Z swap.
    ''' </summary>
    Function SphericalPhi() As Single
        Dim p As Single = CSng(Atan2(-Z, X))
        If p < 0 Then p += CSng(2 * PI)
        Return p
    End Function

    ''' <summary>
    ''' Polar angle from +Z in 0..π (z-up convention).
    ''' </summary>
    Function SphericalThetaPBRT() As Single
        Return CSng(Acos(Clamp(Z, -1, 1)))
    End Function

    ''' <summary>
    ''' Azimuth about +Z in 0..2π, measured from +X towards +Y (z-up convention).
    ''' </summary>
    Function SphericalPhiPBRT() As Single
        Dim p As Single = CSng(Atan2(Y, X))
        If p < 0 Then p += CSng(2 * PI)
        Return p
    End Function

    ''' <summary>
    ''' Heading in the XZ plane, in -π..π: 0 along +Z, π/2 along +X.
    ''' </summary>
    Function yaw2() As Single
        Return CSng(Atan2(X, Z))
    End Function

    ''' <summary>
    ''' Unit direction (sinθ·cosφ, sinθ·sinφ, cosθ) with z up.
    ''' </summary>
    Public Shared Function SphericalDirection(ByVal sinTheta As Single, ByVal cosTheta As Single, ByVal phi As Single) As Point3D
        Return New Point3D(CSng(Clamp(sinTheta, -1, 1) * Cos(phi)), CSng(Clamp(sinTheta, -1, 1) * Sin(phi)), Clamp(cosTheta, -1, 1))
    End Function

    Public Shared Function BuildBySphericalDirection(ByVal sinTheta As Single, ByVal cosTheta As Single, ByVal phi As Single) As Point3D
        Return SphericalDirection(sinTheta, cosTheta, phi)
    End Function

    ''' <summary>
    ''' Same direction from the angles themselves.
    ''' </summary>
    Public Shared Function BuildBySphericalDirection(ByVal theta As Single, ByVal phi As Single) As Point3D
        Return SphericalDirection(CSng(Sin(theta)), CSng(Cos(theta)), phi)
    End Function

#End Region

#Region "Shading frame"

    ' In the local shading frame the normal is +Z, so cos θ of a direction is its Z.

    Public Shared Function CosTheta(ByVal w As Point3D) As Single
        Return w.Z
    End Function

    Public Shared Function Cos2Theta(ByVal w As Point3D) As Single
        Return w.Z * w.Z
    End Function

    Public Shared Function AbsCosTheta(ByVal w As Point3D) As Single
        Return Math.Abs(w.Z)
    End Function

    Public Shared Function Tan2Theta(ByVal w As Point3D) As Single
        Return Math.Max(0, 1 - Cos2Theta(w)) / Cos2Theta(w)
    End Function

    Public Shared Function CosPhi(ByVal w As Point3D) As Single
        Dim sinTheta As Single = SafeSqrt(1 - Cos2Theta(w))
        If sinTheta = 0 Then Return 1
        Return Clamp(w.X / sinTheta, -1, 1)
    End Function

    Public Shared Function SinPhi(ByVal w As Point3D) As Single
        Dim sinTheta As Single = SafeSqrt(1 - Cos2Theta(w))
        If sinTheta = 0 Then Return 0
        Return Clamp(w.Y / sinTheta, -1, 1)
    End Function

    Public Shared Function SameHemisphere(ByVal w As Point3D, ByVal wp As Point3D) As Boolean
        Return w.Z * wp.Z > 0
    End Function

    Public Shared Function LocalToWorld(ByVal v As Point3D, ByVal T1 As Point3D, ByVal T2 As Point3D, ByVal N As Point3D) As Point3D
        Return T1 * v.X + T2 * v.Y + N * v.Z
    End Function

    Public Shared Function WorldToLocal(ByVal v As Point3D, ByVal T1 As Point3D, ByVal T2 As Point3D, ByVal N As Point3D) As Point3D
        Return New Point3D(v.DOT(T1), v.DOT(T2), v.DOT(N))
    End Function

    ''' <summary>
    ''' Returns n turned to the side of v.
    ''' </summary>
    Public Shared Function FaceForward(ByVal n As Point3D, ByVal v As Point3D) As Point3D
        If n.DOT(v) < 0 Then Return -n
        Return n
    End Function

    ''' <summary>
    ''' Mirrors d about the unit normal n: d - 2(d·n)n.
    ''' </summary>
    Public Shared Function GetVectorReflected(ByVal d As Point3D, ByVal n As Point3D) As Point3D
        Return d - n * (2 * d.DOT(n))
    End Function

    ''' <summary>
    ''' Builds u and v so that (u, v, w) is an orthonormal frame around the unit vector w.
    ''' </summary>
    Public Shared Sub coordinateSystem(ByVal w As Point3D, ByRef u As Point3D, ByRef v As Point3D)
        Frame.CoordinateSystem(w, u, v)
    End Sub

    ''' <summary>
    ''' Unit tangent of n (the direction of growing azimuth about Y), turned by v_Rotation degrees
    ''' about n. Along ±Y, where the azimuth is undefined, +X is used.
    ''' </summary>
    Public Shared Function Get_UVector(ByVal n As Point3D, ByVal v_Rotation As Single) As Point3D
        n.Normalize()
        Dim u As Point3D = New Point3D(0, 1, 0) * n
        If u.LengthSquared = 0 Then u = New Point3D(1, 0, 0)
        u.Normalize()
        If v_Rotation = 0 Then Return u
        Dim a As Single = v_Rotation * PiDegree
        Return u * CSng(Cos(a)) + (n * u) * CSng(Sin(a))
    End Function

#End Region

#Region "Sampling"

    Public Shared Function CosineHemispherePdf(ByVal cosTheta As Single) As Single
        Return CSng(cosTheta / PI)
    End Function

    ''' <summary>
    ''' Cosine-weighted direction about +Z from a sample in [0,1]².
    ''' </summary>
    Public Shared Function SampleCosineHemisphere(ByVal u As PointF2D) As Point3D
        Dim d As PointF2D = PointF2D.SampleUniformDiskConcentric(u)
        Return New Point3D(d.X, d.Y, SafeSqrt(1 - d.X * d.X - d.Y * d.Y))
    End Function

    ''' <summary>
    ''' Maps x, y in -1..1 onto the unit disk (concentric mapping). With v_Hemisphere the point is
    ''' lifted onto the unit hemisphere about +Z, giving a cosine-weighted direction. The result
    ''' is scaled by v_Scale.
    ''' </summary>
    Public Shared Function GetSampleDisk(ByVal x As Single, ByVal y As Single, ByVal v_Hemisphere As Boolean, ByVal v_Scale As Single) As Point3D
        Dim d As PointF2D = PointF2D.SampleUniformDiskConcentric(New PointF2D((x + 1) * 0.5F, (y + 1) * 0.5F))
        Dim p As New Point3D(d.X, d.Y, 0)
        If v_Hemisphere Then p.Z = SafeSqrt(1 - d.X * d.X - d.Y * d.Y)
        Return p * v_Scale
    End Function

    ''' <summary>
    ''' Uniform direction in the cone about +Z whose half angle has cosine cosCutoff. Its pdf is
    ''' modNow3D.squareToUniformConePdf.
    ''' </summary>
    Public Shared Function squareToUniformCone(ByVal cosCutoff As Single, ByVal uv As PointF2D) As Point3D
        Dim cosTheta As Single = (1 - uv.X) + uv.X * cosCutoff
        Return SphericalDirection(SafeSqrt(1 - cosTheta * cosTheta), cosTheta, CSng(2 * PI * uv.Y))
    End Function

#End Region

    ''' <summary>
    ''' The format argument is not used. Output is "X Y Z", which Parse reads back.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements System.IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider) & " " & Z.ToString(formatProvider)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString("", FileManager.EngCultureInfo)
    End Function
    Public Overloads Overrides Function ToString() As String
        Return ToString("")
    End Function
    Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

    ''' <summary>
    ''' Instance method whose current values are not read. Any failure surfaces as "Point3D type
    ''' mismatch" with the cause as InnerException.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As Point3D Implements IParseable(Of Point3D).Parse
        Try
            Dim sVal() As String = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If sVal.Length = 3 Then
                Return New Point3D(Single.Parse(sVal(0), formatProvider), Single.Parse(sVal(1), formatProvider), Single.Parse(sVal(2), formatProvider))
            Else
                Throw New System.Exception("Wrong Point3D format")
            End If
        Catch ex As System.Exception
            Throw New System.Exception("Point3D type mismatch", ex)
        End Try
    End Function
    Public Overloads Function Parse(ByVal Value As String) As Point3D
        Return Parse(Value, FileManager.EngCultureInfo)
    End Function

End Structure
