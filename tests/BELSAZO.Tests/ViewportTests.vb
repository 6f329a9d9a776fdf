Imports System.Reflection
Imports BELSAZO.Instance
Imports Xunit

''' <summary>
''' The viewport as the program joins it: MainForm draws the scene into Viewport.Image (Phong, or wireframe from
''' the Render menu), and a press on the picture box, the viewport's EventControl, picks the instance under it.
''' </summary>
Public Class ViewportTests

    Private Shared Function Draw(ByVal form As App.MainForm, ByVal mode As String) As Integer(,)
        Select Case mode
            Case "Gouraud"
                form.Viewport.RenderScanLine(form.Scene, Viewport.RenderScanLineType.Gouraud, False, False, False, False, False, False, True)
            Case Else
                form.Redraw()
        End Select
        Dim image As Bitmap = CType(form.Viewport.Image, Bitmap)
        Dim pixels(image.Width - 1, image.Height - 1) As Integer
        For y As Integer = 0 To image.Height - 1
            For x As Integer = 0 To image.Width - 1
                pixels(x, y) = image.GetPixel(x, y).ToArgb
            Next
        Next
        Return pixels
    End Function

    <Theory>
    <InlineData("Wireframe")>
    <InlineData("Gouraud")>
    <InlineData("Phong")>
    Public Sub AnInstanceIsDrawnWhereItStandsAndNowhereElse(ByVal mode As String)
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(500, 400)
        If mode = "Wireframe" Then MenuItem(form, "Render", "Wireframe").PerformClick()
        Dim before(,) As Integer = Draw(form, mode)
        ' A box of side 4000 at the origin: from the camera 10000 away its front face, 8000 away, covers a square
        ' of half side f / 4 around the centre, where f is half the shorter side of the view (90 degrees lens).
        Dim box As BaseInstance = New [Object].Box()
        form.Scene.Objects.Add(box, "")
        Dim after(,) As Integer = Draw(form, mode)

        Dim vp As Viewport = form.Viewport
        Dim cx As Integer = vp.Width \ 2, cy As Integer = vp.Height \ 2
        Dim half As Integer = Math.Min(vp.Width, vp.Height) \ 8
        Dim changed = Function(x As Integer, y As Integer) before(x, y) <> after(x, y)
        For y As Integer = 0 To vp.Height - 1
            For x As Integer = 0 To vp.Width - 1
                If Math.Abs(x - cx) > half + 2 OrElse Math.Abs(y - cy) > half + 2 Then
                    Assert.False(changed(x, y), $"pixel ({x}, {y}) outside the box changed")
                End If
            Next
        Next
        If mode = "Wireframe" Then
            ' The outline: each side of the square has drawn pixels where it should be.
            For Each side As Point In {New Point(half, 0), New Point(-half, 0), New Point(0, half), New Point(0, -half)}
                Dim found As Boolean = False
                For d As Integer = -2 To 2
                    If side.Y = 0 Then found = found OrElse changed(cx + side.X + d, cy + half \ 2)
                    If side.X = 0 Then found = found OrElse changed(cx + half \ 2, cy + side.Y + d)
                Next
                Assert.True(found, $"no edge drawn near {side}")
            Next
        Else
            For Each inside As Point In {New Point(0, 0), New Point(half - 3, half - 3), New Point(3 - half, 3 - half)}
                Assert.True(changed(cx + inside.X, cy + inside.Y), $"the box face is not drawn at {inside}")
            Next
        End If
    End Sub

    ''' <summary>
    ''' With shadows on, a small box between the light and a bigger box shades the middle of the bigger box's face,
    ''' also with ABufferAA, where the picture is drawn in passes of a helper viewport.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ABoxBetweenTheLightAndAnotherShadesIt(ByVal aBufferAA As Boolean)
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(500, 400)
        ' Shadows fall on a material: the big box is painted.
        Dim paint As New Material.Phong
        form.Scene.Materials.Add((paint), "")
        form.Scene.Objects.Add(New [Object].Box With {.Material = paint}, "")
        ' From the light at (0, 3000, 10000) the small box hides the middle of the big one's face, at z = 2000.
        Dim blocker As BaseInstance = New [Object].Box(New Point3D(1000, 1000, 1000))
        blocker.Position = New Point3D(0, 1500, 6000)
        form.Scene.Objects.Add(blocker, "")
        Dim light As Light = CType(form.Scene.Lights(1), Light)
        light.Position = New Point3D(0, 3000, 10000)
        light.Value = 0.2F
        ' The light's shadow map then takes in 90 degrees, both boxes.
        light.SpotConeAngle = 45
        light.CastShadow = True
        Dim vp As Viewport = form.Viewport
        vp.ABufferAA = aBufferAA
        Dim centre = Function(shadow As Boolean) As Single
                         vp.Shadow = shadow
                         form.Redraw()
                         Return CType(vp.Image, Bitmap).GetPixel(vp.Width \ 2, vp.Height \ 2).GetBrightness
                     End Function
        Dim lit As Single = centre(False), shaded As Single = centre(True)
        Assert.True(shaded < lit / 2, $"the middle of the face: brightness {lit} lit, {shaded} with shadows")
    End Sub

    <Fact>
    Public Sub APressOnTheViewportSelectsTheInstanceUnderThePointer()
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(800, 600)
        ' A ball of radius 1000 left of the centre and a box right of it, both 10000 from the camera.
        Dim ball As BaseInstance = New [Object].Sphere(16, 1000)
        ball.Position = New Point3D(-2500, 0, 0)
        Dim box As BaseInstance = New [Object].Box(New Point3D(2000, 2000, 2000))
        box.Position = New Point3D(2500, 0, 0)
        form.Scene.Objects.Add(ball, "")
        form.Scene.Objects.Add(box, "")
        form.Redraw()

        Dim vp As Viewport = form.Viewport
        Dim selected As New List(Of BaseInstance)
        Dim nothingSelected As Integer
        AddHandler vp.InstanceSelected, Sub(instance As BaseInstance, hits As List(Of InstanceHitted), e As MouseEventArgs) selected.Add(instance)
        AddHandler vp.NoInstanceSelected, Sub(e As MouseEventArgs) nothingSelected += 1
        Dim press = Sub(x As Double, y As Double)
                        Dim args As New MouseEventArgs(MouseButtons.Left, 1, CInt(x), CInt(y), 0)
                        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(vp.EventControl, {args})
                        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(vp.EventControl, {args})
                    End Sub
        ' One unit of world X at the objects' depth is f / 10000 pixels; the ball's outline has radius f / 10.
        Dim f As Double = Math.Min(vp.Width, vp.Height) / 2
        Dim cx As Double = vp.Width / 2, cy As Double = vp.Height / 2

        press(cx - f / 4, cy)
        Assert.Same(ball, form.Scene.SelectedItem)
        press(cx + f / 4, cy)
        Assert.Same(box, form.Scene.SelectedItem)
        Assert.Equal({ball, box}, selected)
        ' Inside the ball's bounding square but outside its outline: nothing is hit, the selection is dropped.
        press(cx - f / 4 + f * 0.085, cy - f * 0.085)
        Assert.Null(form.Scene.SelectedItem)
        Assert.Equal(1, nothingSelected)
        Assert.Equal(2, selected.Count)
    End Sub

    <Fact>
    Public Sub ASphereReachesAsFarBelowItsEquatorAsAbove()
        ' With ten rows the step is 36 degrees: the rings above the equator lie at 54 and 18 degrees, so those
        ' below it must lie at -18 and -54.
        Dim sphere As New Shape.Primitive.Sphere(New Shape.UVTessellation(16, 10), 1000)
        sphere.FinishCompute()
        Dim heights As List(Of Single) = sphere.GetArrayVerticesNative.Select(Function(p) p.Y).Distinct.ToList
        For Each y As Single In heights
            Assert.True(heights.Exists(Function(h) Math.Abs(h + y) < 1), $"no ring at height {-y} to match {y}")
        Next
    End Sub

End Class
