Imports System.Globalization
Imports Xunit

''' <summary> The maths of the value types that rendering rests on. </summary>
Public Class GeometryTests

    <Fact>
    Public Sub CrossProductFollowsTheRightHand()
        ' The * operator on Point3D is the cross product, the same as Multiply: x × y gives +z.
        Dim z As Point3D = New Point3D(1, 0, 0) * New Point3D(0, 1, 0)
        Assert.Equal(New Point3D(0, 0, 1), z)
        Assert.Equal(z, Point3D.Multiply(New Point3D(1, 0, 0), New Point3D(0, 1, 0)))
    End Sub

    <Fact>
    Public Sub NormalizeGivesUnitLengthAndKeepsDirection()
        ' (3, 0, 4) has length 5, so it normalizes to (0.6, 0, 0.8).
        Dim v As New Point3D(3, 0, 4)
        v.Normalize()
        Assert.Equal(1.0F, v.Length, 5)
        Assert.Equal(0.6F, v.X, 5)
        Assert.Equal(0.8F, v.Z, 5)
    End Sub

    <Fact>
    Public Sub LocalWorldFrameRoundTrips()
        Dim n As New Point3D(1, 2, 3)
        n.Normalize()
        Dim t1, t2 As Point3D
        ' coordinateSystem fills t1 and t2 through ByRef arguments, completing a frame around n.
        ' The round trip must give w back to 4 decimals.
        Point3D.coordinateSystem(n, t1, t2)
        Dim w As New Point3D(0.3F, -0.5F, 0.8F)
        Dim local As Point3D = Point3D.WorldToLocal(w, t1, t2, n)
        Dim back As Point3D = Point3D.LocalToWorld(local, t1, t2, n)
        Assert.Equal(w.X, back.X, 4)
        Assert.Equal(w.Y, back.Y, 4)
        Assert.Equal(w.Z, back.Z, 4)
        ' CosTheta of the local vector equals n·w, the component of w along n.
        Assert.Equal(n.DOT(w), Point3D.CosTheta(local), 4)
    End Sub

    <Fact>
    Public Sub ParseReadsWhatToStringWritesWhateverTheCurrentCulture()
        Dim previous As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The Italian culture writes a comma as the decimal separator, so the test fails if either
        ' side falls back to the current culture.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Try
            Dim p As New Point3D(1.5F, -2.25F, 1000.125F)
            Dim culture As CultureInfo = BELSAZO.File.FileManager.EngCultureInfo
            ' Parse is called on a default instance and returns the parsed value.
            Assert.Equal(p, CType(Nothing, Point3D).Parse(p.ToString(culture), culture))
            Dim q As New PointF2D(0.5F, -7.75F)
            Assert.Equal(q, CType(Nothing, PointF2D).Parse(q.ToString(culture), culture))
            Dim m As Matrix4 = Matrix4.GetIdentity
            m.M4_01 = 0.25F
            ' Matrix4 is written and parsed with no culture argument and compared as text.
            Assert.Equal(m.ToString, CType(Nothing, Matrix4).Parse(m.ToString).ToString)
        Finally
            ' The culture is restored even if an assert throws, so later tests on this thread keep
            ' their own culture.
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub QuaternionTurnsAsTheAxisRotationMatrices()
        ' BuildByZRotation maps (1, 0, 0) to (cos, -sin, 0): a quarter turn about Z gives (0, -1, 0).
        Dim q As New Quaternion With {.W = CSng(Math.Cos(Math.PI / 4)), .Z = CSng(Math.Sin(Math.PI / 4))}
        ' W = cos 45° and Z = sin 45° form a quaternion for a quarter turn about Z.
        Dim p As Point3D = q.ConvertTo_Matrix.VertexMultiply(New Point3D(1, 0, 0))
        Assert.Equal(0.0F, p.X, 5)
        Assert.Equal(-1.0F, p.Y, 5)
        Assert.Equal(0.0F, p.Z, 5)
    End Sub
End Class
