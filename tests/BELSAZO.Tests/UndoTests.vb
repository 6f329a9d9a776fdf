Imports Xunit
Imports BELSAZO.Instance
Imports BELSAZO.Undo

''' <summary> Undo and redo through the program's single undo manager. </summary>
Public Class UndoTests

    <Fact>
    Public Sub UndoAndRedoAnEdit()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add((box), "")
        box.Position = New Point3D(1, 2, 3)
        box.Position = New Point3D(4, 5, 6)
        g_UndoManager.Undo()
        Assert.Equal(New Point3D(1, 2, 3), box.Position)
        g_UndoManager.Redo()
        Assert.Equal(New Point3D(4, 5, 6), box.Position)
    End Sub

    <Fact>
    Public Sub UndoAndRedoAnAdd()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        Dim key As String = ""
        form.Scene.AllInstances.Add((box), key)
        Dim count As Integer = form.Scene.Objects.Count
        g_UndoManager.Undo()
        Assert.Equal(count - 1, form.Scene.Objects.Count)
        g_UndoManager.Redo()
        Assert.Equal(count, form.Scene.Objects.Count)
    End Sub

    <Fact>
    Public Sub UndoAndRedoARemove()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add((box), "")
        box.Position = New Point3D(7, 8, 9)
        form.Scene.SelectedItem = box
        form.Scene.Remove(form.Scene.SelectedItem)
        Assert.Equal(0, form.Scene.Objects.Count)
        g_UndoManager.Undo()
        Assert.Equal(1, form.Scene.Objects.Count)
        Assert.Equal(New Point3D(7, 8, 9), CType(form.Scene.Objects(1), BaseInstance).Position)
        g_UndoManager.Redo()
        Assert.Equal(0, form.Scene.Objects.Count)
    End Sub

End Class
