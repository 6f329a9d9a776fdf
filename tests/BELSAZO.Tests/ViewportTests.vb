
Imports BELSAZO.Instance
Imports Xunit
Imports Xunit.Abstractions

Public Class ViewportTests
    Private ReadOnly m_Out As ITestOutputHelper
    Public Sub New(o As ITestOutputHelper)
        m_Out = o
    End Sub

    <Fact>
    Public Sub ProbeAllPrimitives()
        Dim form As App.MainForm = StartProgram()
        m_Out.WriteLine("viewport " & form.Viewport.Width & "x" & form.Viewport.Height)
        Dim prims As BaseObject() = {New [Object].Box(New Point3D(200, 200, 200)), New [Object].Cube(New Point3D(200, 200, 200)),
            New [Object].Sphere(16, 150), New [Object].SpherePerfect(150), New [Object].GeoSphere(2), New [Object].Cone(),
            New [Object].Cylinder(), New [Object].Disc(150.0F), New [Object].Plane(New PointF2D(300, 300)), New [Object].Torus()}
        For Each p As BaseObject In prims
            Try
                form.Scene.AllInstances.Add((p), "")
                For Each mode As Integer In {0, 1, 2}
                    Try
                        Dim vp As Viewport = form.Viewport
                        If mode = 0 Then
                            vp.RenderWireframe(form.Scene, System.Drawing.Color.White, False)
                        Else
                            vp.RenderScanLine(form.Scene, CType(mode, Viewport.RenderScanLineType), False, False, False, False, False, False, True)
                        End If
                        Dim bmp As System.Drawing.Bitmap = CType(vp.Image, System.Drawing.Bitmap)
                        Dim bg As System.Drawing.Color = bmp.GetPixel(0, 0)
                        Dim n As Integer = 0
                        For y As Integer = 0 To bmp.Height - 1
                            For x As Integer = 0 To bmp.Width - 1
                                If bmp.GetPixel(x, y) <> bg Then n += 1
                            Next
                        Next
                        m_Out.WriteLine(p.GetType.Name & " mode " & mode & ": " & n & " pixels differ, bg " & bg.ToString)
                        bmp.Save("/tmp/probe/" & p.GetType.Name & mode & ".png")
                    Catch ex As System.Exception
                        m_Out.WriteLine(p.GetType.Name & " mode " & mode & " FAIL " & ex.ToString)
                    End Try
                Next
                form.Scene.Remove(p)
            Catch ex As System.Exception
                m_Out.WriteLine(p.GetType.Name & " FAIL add " & ex.ToString)
            End Try
        Next
    End Sub
End Class
