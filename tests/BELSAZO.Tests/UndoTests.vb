Imports Xunit
Imports BELSAZO.Instance
Imports BELSAZO.Undo

''' <summary> Undo and redo through the program's Edit menu and its single undo manager. </summary>
Public Class UndoTests

    ''' <summary>
    ''' Single throws if "Edit" or the command is missing or appears twice. PerformClick runs the
    ''' menu's own handler, so each undo or redo goes through the window, as a user's click would.
    ''' </summary>
    Private Shared Sub ClickEdit(ByVal form As App.MainForm, ByVal command As String)
        Dim edit As ToolStripMenuItem = CType(form.MainMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "Edit"), ToolStripMenuItem)
        edit.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = command).PerformClick()
    End Sub

    ''' <summary>
    ''' The add itself becomes an undo step. That is why UndoAndRedoAnAdd needs two Undo clicks, one
    ''' for the position and one for the add, to empty Scene.Objects.
    ''' </summary>
    Private Shared Function AddBox(ByVal form As App.MainForm) As BaseInstance
        Dim box As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add(box, "")
        Return box
    End Function

    <Fact>
    Public Sub UndoAndRedoAnEdit()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = AddBox(form)
        ' Each position set is its own step, so the single Undo below returns to (1, 2, 3), not to
        ' the box's starting position.
        box.Position = New Point3D(1, 2, 3)
        box.Position = New Point3D(4, 5, 6)
        ClickEdit(form, "Undo")
        Assert.Equal(New Point3D(1, 2, 3), box.Position)
        ClickEdit(form, "Redo")
        Assert.Equal(New Point3D(4, 5, 6), box.Position)
    End Sub

    <Fact>
    Public Sub UndoAndRedoAnAdd()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = AddBox(form)
        box.Position = New Point3D(7, 8, 9)
        ClickEdit(form, "Undo")
        ClickEdit(form, "Undo")
        Assert.Equal(0, form.Scene.Objects.Count)
        ClickEdit(form, "Redo")
        Assert.Equal(1, form.Scene.Objects.Count)
        ' Objects is read from index 1. Redo brings back an object with the same Key as the one
        ' that was added.
        Assert.Equal(box.Key, form.Scene.Objects(1).Key)
        ClickEdit(form, "Redo")
        Assert.Equal(New Point3D(7, 8, 9), form.Scene.Objects(1).Position)
    End Sub

    <Fact>
    Public Sub UndoAndRedoARemove()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = AddBox(form)
        box.Position = New Point3D(7, 8, 9)
        ' Delete acts on the scene's selected item, so the box is selected first.
        form.Scene.SelectedItem = box
        ClickEdit(form, "Delete")
        Assert.Equal(0, form.Scene.Objects.Count)
        ClickEdit(form, "Undo")
        Assert.Equal(1, form.Scene.Objects.Count)
        Assert.Equal(New Point3D(7, 8, 9), form.Scene.Objects(1).Position)
        ClickEdit(form, "Redo")
        Assert.Equal(0, form.Scene.Objects.Count)
    End Sub

    <Fact>
    Public Sub UndoAndRedoAMeshGroupsMaterial()
        Dim form As App.MainForm = StartProgram()
        Dim group As New Shape.MeshGroup
        group.set_PoligonIndices({0})
        CType(AddBox(form).Shape, Shape.Mesh).MeshGroups.Add(group)
        Dim first As New Material.Diffuse, second As New Material.Diffuse
        form.Scene.Materials.Add((first), "")
        form.Scene.Materials.Add((second), "")
        group.Material = first
        group.Material = second
        ClickEdit(form, "Undo")
        Assert.Same(first, group.Material)
        ' Setting the material to Nothing is recorded too. Undo gives back the first material, and
        ' Redo gives back Nothing.
        group.Material = Nothing
        ClickEdit(form, "Undo")
        Assert.Same(first, group.Material)
        ClickEdit(form, "Redo")
        Assert.Null(group.Material)
    End Sub

    <Fact>
    Public Sub UndoStopsAtTheStartAndANewEditDropsTheStepsToRedo()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = AddBox(form)
        box.Position = New Point3D(1, 0, 0)
        box.Position = New Point3D(2, 0, 0)
        ' There are two more clicks than recorded steps, so Undo is clicked past the start of the
        ' history.
        For i As Integer = 1 To g_UndoManager.Count + 2
            ClickEdit(form, "Undo")
        Next
        ' Index stops at 1, not 0. At that point the box is gone and the scene's one camera
        ' remains.
        Assert.Equal(1, g_UndoManager.Index)
        Assert.Equal(0, form.Scene.Objects.Count)
        Assert.Equal(1, form.Scene.Cameras.Count)
        ClickEdit(form, "Redo")
        ClickEdit(form, "Redo")
        Assert.Equal(New Point3D(1, 0, 0), form.Scene.Objects(1).Position)
        ' A new edit after undoing makes Index equal Count: the steps that were left to redo are
        ' dropped. The Redo below therefore leaves (5, 0, 0) in place.
        form.Scene.Objects(1).Position = New Point3D(5, 0, 0)
        Assert.Equal(g_UndoManager.Count, g_UndoManager.Index)
        ClickEdit(form, "Redo")
        Assert.Equal(New Point3D(5, 0, 0), form.Scene.Objects(1).Position)
    End Sub

End Class
