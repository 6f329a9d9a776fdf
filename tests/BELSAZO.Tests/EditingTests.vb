Imports System.Reflection
Imports BELSAZO.Instance
Imports Xunit

''' <summary>
''' The editing tools (BELSAZO.Editing) as the program joins them: MainForm.UseTool puts a tool on the selection, a handle
''' dragged with the mouse in the viewport edits it, the viewport redraws on onAction, and one Undo takes the drag back.
''' </summary>
Public Class EditingTests

    Private Shared Sub Mouse(ByVal c As Control, ByVal kind As String, ByVal x As Integer, ByVal y As Integer, ByVal b As MouseButtons)
        GetType(Control).GetMethod("OnMouse" & kind, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New MouseEventArgs(b, 1, x, y, 0)})
    End Sub

    ''' <summary> The program with a box selected, in a small window. </summary>
    Private Shared Function StartWithBox(ByRef box As BaseInstance) As App.MainForm
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(600, 450)
        box = New BELSAZO.Instance.[Object].Box(New Point3D(200, 200, 200))
        form.Scene.Objects.Add(box, "")
        box.Selected = True
        Return form
    End Function

    ''' <summary>
    ''' Hovers and presses on the handle (where the selection is not hit, or with overSelection where it is), drags
    ''' it by (dx, dy) in two moves and releases. Each move redraws the viewport. Returns the handle.
    ''' </summary>
    Private Shared Function Drag(ByVal form As App.MainForm, ByVal handle As String, ByVal dx As Integer, ByVal dy As Integer, Optional ByVal overSelection As Boolean = False) As BaseInstance
        Dim vp As Viewport = form.Viewport
        For y As Integer = 2 To vp.ScreenSize.Y - 2 Step 3
            For x As Integer = 2 To vp.ScreenSize.X - 2 Step 3
                Dim hits As List(Of InstanceHitted) = vp.Camera.HitTest(x, y, vp.ScreenSize)
                If hits.Count > 0 AndAlso hits(0).Instance.GetType.Name = handle AndAlso hits.Any(Function(h) h.Instance Is form.Scene.SelectedItem) = overSelection Then
                    Dim renders As Integer
                    Dim onRender As Viewport.onRenderEventHandler = Sub() renders += 1
                    Mouse(vp.EventControl, "Move", x, y, MouseButtons.None)
                    Mouse(vp.EventControl, "Down", x, y, MouseButtons.Left)
                    AddHandler vp.onRender, onRender
                    Mouse(vp.EventControl, "Move", x + dx \ 2, y + dy \ 2, MouseButtons.Left)
                    Mouse(vp.EventControl, "Move", x + dx, y + dy, MouseButtons.Left)
                    RemoveHandler vp.onRender, onRender
                    Mouse(vp.EventControl, "Up", x + dx, y + dy, MouseButtons.Left)
                    Assert.True(renders >= 2, "the viewport redraws on each move of the drag")
                    Return hits(0).Instance
                End If
            Next
        Next
        Throw New Xunit.Sdk.XunitException(handle & " is not in the viewport")
    End Function

    <Fact>
    Public Sub MoveDragsAlongTheHandleAxisAndUndoTakesTheDragBack()
        Dim box As BaseInstance = Nothing
        Dim form As App.MainForm = StartWithBox(box)
        form.UseTool(New Editing.MoveXY(True))
        Drag(form, "MoveX", 20, 6)
        ' MoveX: the screen drag, negated, through the camera onto the X axis only.
        Dim delta As Point3D = form.Viewport.Camera.ScreenPointToObjectSpace(box, New Point2D(-20, -6), New Flag3D(True, False, False))
        Assert.True(delta.X > 10)
        Assert.Equal(delta.X, box.Position.X, 3)
        Assert.Equal(0.0F, box.Position.Y)
        Assert.Equal(0.0F, box.Position.Z)
        Undo.UndoModule.g_UndoManager.Undo()
        Assert.Equal(New Point3D(0, 0, 0), box.Position)
    End Sub

    <Fact>
    Public Sub RotateTurnsADegreePerPixelAndUndoTakesTheDragBack()
        Dim box As BaseInstance = Nothing
        Dim form As App.MainForm = StartWithBox(box)
        form.UseTool(New Editing.RotationXY(True))
        Drag(form, "RotationZ", 20, 0)
        ' RotationZ: 20 pixels right is -20 degrees about Z (340, which the rotation keeps in [-180, 180)).
        Assert.Equal(New Point3D(0, 0, -20), box.Rotation)
        Undo.UndoModule.g_UndoManager.Undo()
        Assert.Equal(New Point3D(0, 0, 0), box.Rotation)
    End Sub

    <Fact>
    Public Sub ScaleGrowsByAHundredthPerPixelAndUndoTakesTheDragBack()
        Dim box As BaseInstance = Nothing
        Dim form As App.MainForm = StartWithBox(box)
        form.UseTool(New Editing.ScaleXYZ(True))
        Drag(form, "ScaleX", -50, 0)
        ' ScaleX: 50 pixels left is a factor 1 + 50/100 on X alone.
        Assert.Equal(New Point3D(1.5F, 1, 1), box.Scale)
        Undo.UndoModule.g_UndoManager.Undo()
        Assert.Equal(New Point3D(1, 1, 1), box.Scale)
    End Sub

    <Fact>
    Public Sub QuaternionTurnsAboutTheAxisAcrossTheDragAndUndoTakesTheDragBack()
        Dim box As BaseInstance = Nothing
        Dim form As App.MainForm = StartWithBox(box)
        Dim start As BELSAZO.Quaternion = box.QuaternionTransform
        form.UseTool(New Editing.Quaternion(True))
        Drag(form, "QuaternionSelector", 30, 0)
        ' 30 pixels right: 30 degrees about -Y, that is (cos 15°, 0, -sin 15°, 0).
        Dim q As BELSAZO.Quaternion = box.QuaternionTransform
        Assert.Equal(CSng(Math.Cos(Math.PI / 12)), q.W, 4)
        Assert.Equal(0.0F, q.X, 4)
        Assert.Equal(CSng(-Math.Sin(Math.PI / 12)), q.Y, 4)
        Assert.Equal(0.0F, q.Z, 4)
        Undo.UndoModule.g_UndoManager.Undo()
        Assert.Equal(start.ToString, box.QuaternionTransform.ToString)
    End Sub

    <Fact>
    Public Sub ZoomSetsTheCameraFieldOfViewAndUndoTakesTheDragBack()
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(600, 450)
        ' A second camera seen from the side, so that its view axis lies across the screen; at a narrow field
        ' the selector stands out of the camera's own outline, which would take the press.
        Dim cam As New Camera
        cam.Rotation = New Point3D(0, 90, 0)
        cam.FOV = 30
        form.Scene.Cameras.Add((cam), "")
        cam.Selected = True
        Dim fov As Single = cam.FOV
        form.UseTool(New Editing.Zoom())
        Dim selector As BaseInstance = Drag(form, "ZoomSelector", -6, 0)
        ' The selector moves along the camera's Z by the drag through the viewport's camera; 20 units are a degree.
        Dim dz As Single = form.Viewport.Camera.ScreenPointToObjectSpace(selector, New Point2D(6, 0), Flag3D.True).Z
        Assert.True(Math.Abs(dz) > 20)
        Assert.Equal(fov + dz / 20, cam.FOV, 2)
        Undo.UndoModule.g_UndoManager.Undo()
        Assert.Equal(fov, cam.FOV)
    End Sub

    <Fact>
    Public Sub ZoomOnANonCameraDoesNothing()
        Dim box As BaseInstance = Nothing
        Dim form As App.MainForm = StartWithBox(box)
        form.UseTool(New Editing.Zoom())
        ' Zoom edits only a camera's field of view: the press and drag on a box pass without a fault.
        Drag(form, "ZoomSelector", -6, 0)
        Assert.Equal(New Point3D(0, 0, 0), box.Position)
    End Sub
    <Fact>
    Public Sub HandlesOverTheSelectionTakeThePress()
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(600, 450)
        ' A box of the default size, which the handles stand over.
        Dim box As BaseInstance = New BELSAZO.Instance.[Object].Box()
        form.Scene.Objects.Add(box, "")
        box.Selected = True
        form.UseTool(New Editing.RotationXY(True))
        Drag(form, "RotationX", 20, 0, True)
        Assert.Equal(New Point3D(0, -20, 0), box.Rotation)
        ' Each drag is taken back, so that the next tool's handles stand where they first did.
        Undo.UndoModule.g_UndoManager.Undo()
        form.UseTool(New Editing.ScaleXYZ(True))
        Drag(form, "ScaleX", -50, 0, True)
        Assert.Equal(New Point3D(1.5F, 1, 1), box.Scale)
        Undo.UndoModule.g_UndoManager.Undo()
        form.UseTool(New Editing.MoveXY(True))
        Drag(form, "MoveX", 20, 6, True)
        Assert.NotEqual(0.0F, box.Position.X)
    End Sub

    <Fact>
    Public Sub UndoAfterAnotherToolIsTakenUpTakesTheDragBack()
        Dim box As BaseInstance = Nothing
        Dim form As App.MainForm = StartWithBox(box)
        form.UseTool(New Editing.RotationXY(True))
        Drag(form, "RotationZ", 20, 0)
        form.UseTool(New Editing.MoveXY(True))
        Undo.UndoModule.g_UndoManager.Undo()
        Assert.Equal(New Point3D(0, 0, 0), box.Rotation)
    End Sub
End Class
