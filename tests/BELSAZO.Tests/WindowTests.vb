Imports System.IO
Imports System.Reflection
Imports BELSAZO.Animation
Imports BELSAZO.Instance
Imports BELSAZO.Undo
Imports Xunit

''' <summary>
''' The main window carrying jobs through its own menus: the picture and the grid following edits, mistakes shown
''' without ending the program, plug-ins run anew, render settings, single elements saved, the shader tree on a new scene.
''' </summary>
Public Class WindowTests
    Implements IDisposable

    Private ReadOnly folder As String = PlugInProgram.TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        g_AniManager.AutoKey = False
        g_AniManager.Frame = 0
        DeleteKeys()
    End Sub

    ''' <summary>
    ''' Answers the program's modal prompts as a user does, in turn: a file dialog takes the next answer as its file
    ''' name, an input box as its text, the element dialog picks the listed file it names; a message box is noted and
    ''' closed.
    ''' </summary>
    Private NotInheritable Class Prompts
        Implements IDisposable
        Public ReadOnly Messages As New List(Of String)
        Private ReadOnly m_Answers As Queue(Of String)
        Private ReadOnly m_Timer As New Timer With {.Interval = 50}
        Private m_Busy As Boolean
        Private m_Listing As Stopwatch

        Public Sub New(ByVal ParamArray answers() As String)
            m_Answers = New Queue(Of String)(answers)
            AddHandler m_Timer.Tick, AddressOf Answer
            m_Timer.Start()
        End Sub

        Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
            ' The element dialog's OK runs DoEvents, which ticks again.
            If m_Busy Then Return
            m_Busy = True
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                ' A prompt already answered may still be open at the next tick.
                If Not f.Modal OrElse Not f.Visible OrElse f.DialogResult <> DialogResult.None Then Continue For
                If TypeOf f Is ElementDialog Then
                    ' Its lists are built on a timer after it shows; a file not listed by then is not there: Cancel.
                    Dim listed As ListViewItem = CType(f.Controls.Find("lvwFiles", True)(0), ListView).Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text = m_Answers.Peek)
                    If m_Listing Is Nothing Then m_Listing = Stopwatch.StartNew
                    If listed Is Nothing AndAlso m_Listing.Elapsed.TotalSeconds < 30 Then Continue For
                    m_Answers.Dequeue()
                    m_Listing = Nothing
                    If listed IsNot Nothing Then listed.Selected = True
                    CType(f.Controls.Find(If(listed Is Nothing, "cmdKO", "cmdOk"), True)(0), Button).PerformClick()
                ElseIf f.Controls.OfType(Of ComboBox).Any Then
                    f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = m_Answers.Dequeue
                    CType(f.AcceptButton, Button).PerformClick()
                ElseIf f.Controls.OfType(Of TextBox).Any Then
                    f.Controls.OfType(Of TextBox).First.Text = m_Answers.Dequeue
                    f.DialogResult = DialogResult.OK
                Else
                    Messages.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                    f.DialogResult = DialogResult.OK
                End If
            Next
            m_Busy = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Timer.Dispose()
        End Sub
    End Class

    Private Shared Sub Click(ByVal form As App.MainForm, ByVal menu As String, ByVal item As String)
        If menu = "Tools" Then
            ' The actions are listed as the menu opens.
            form.GetType.GetMethod("BuildActions", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, EventArgs.Empty})
            MenuItem(form, menu, "Actions").DropDownItems.OfType(Of ToolStripMenuItem).First(Function(m) m.Text = item).PerformClick()
        Else
            MenuItem(form, menu, item).PerformClick()
        End If
    End Sub

    ''' <summary> Types the text into the grid's row for the property and commits it, as the grid does on Enter. </summary>
    Private Shared Sub EditInGrid(ByVal form As App.MainForm, ByVal label As String, ByVal text As String)
        Dim item As GridItem = GridRow(Find(Of PropertyGrid)(form), label)
        Dim args() As Object = {text, Nothing}
        Assert.True(CBool(item.GetType.GetMethod("SetValue").Invoke(item, args)), CStr(args(1)))
    End Sub

    <Fact>
    Public Sub EditsInTheGridAndUndoRedoShowInThePicture()
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(500, 400)
        form.Show()
        Dim box As BaseInstance = New [Object].Box()
        form.Scene.Objects.Add(box, "")
        form.Scene.SelectedItem = box
        Dim shown As Bitmap = PlugInProgram.Snapshot(form.Viewport.Image)

        EditInGrid(form, "Visible", "False")
        Assert.False(box.Visible)
        Dim hidden As Bitmap = PlugInProgram.Snapshot(form.Viewport.Image)
        Assert.True(PlugInProgram.ChangedPixels(shown, hidden) > 1000, "the hidden box is gone from the picture")
        Click(form, "Edit", "Undo")
        Assert.Equal(0, PlugInProgram.ChangedPixels(shown, form.Viewport.Image))
        Click(form, "Edit", "Redo")
        Assert.Equal(0, PlugInProgram.ChangedPixels(hidden, form.Viewport.Image))
        form.Dispose()
    End Sub

    Private Function WriteText(ByVal name As String, ByVal text As String) As String
        Dim fileName As String = Path.Combine(folder, name)
        System.IO.File.WriteAllText(fileName, text)
        Return fileName
    End Function

    <Fact>
    Public Sub MistakesTheCodeReportsAreShownAndTheSceneIsKept()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim s As Scene = form.Scene
        Dim box As BaseInstance = New [Object].Box()
        s.Objects.Add(box, "")
        ' A key at the first frame gives the animation a frame to render.
        g_AniManager.AutoKey = True
        g_AniManager.Frame = 0.04F
        box.Position = New Point3D(100, 0, 0)
        g_AniManager.AutoKey = False
        s.RTParameters.RenderSize = New Point2D(8, 8)
        Dim steps As Integer = g_UndoManager.Count
        Dim animationFolder As String = s.AniRTParameters.Folder
        Try
            Using answers As New Prompts(WriteText("text.nxs", "not a scene"), "abc", WriteText("bad.obj", "v 0 0 0" & vbLf & "f 5 6 x 8" & vbLf))
                Click(form, "File", "Open...")
                Assert.StartsWith("XML file type mismatch!", answers.Messages.Last)
                Assert.Equal(New Single() {0, 0.04F}, g_AniManager.FramesByNode(box).ToArray)
                Assert.Equal(0.04F, g_AniManager.Frame)
                Assert.Equal(steps, g_UndoManager.Count)
                Click(form, "Tools", "Enable massive")
                Assert.Equal("Input string was not in a correct format.", answers.Messages.Last)
                Click(form, "Plug-ins", "Import OBJ")
                Click(form, "Render", "Animation settings...")
                EditInGrid(form, "Folder", Path.Combine(folder, "missing"))
                Click(form, "Render", "Render animation")
                Assert.Equal(4, answers.Messages.Count)
            End Using
        Finally
            s.AniRTParameters.Folder = animationFolder
        End Try
        Assert.Same(s, form.Scene)
        Assert.Equal({box}, s.Objects.Cast(Of BaseInstance))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub EachRunOfAPlugInIsANewOne()
        Dim form As App.MainForm = StartProgram()
        Dim size As Point2D = form.Scene.RTParameters.RenderSize
        Dim camera As String = "Camera ""perspective"" ""float fov"" [45]" & vbCrLf
        Dim world As String = "WorldBegin" & vbCrLf & "Shape ""sphere"" ""float radius"" [0.5]" & vbCrLf
        Using prompts As New Prompts(WriteText("film.pbrt", camera & "Film ""rgb"" ""integer xresolution"" [40] ""integer yresolution"" [30]" & vbCrLf & world),
                          WriteText("plain.pbrt", world))
            Click(form, "Plug-ins", "Import PBRT4")
            Assert.Equal(New Point2D(40, 30), form.Scene.RTParameters.RenderSize)
            Click(form, "Plug-ins", "Import PBRT4")
            Assert.Empty(prompts.Messages)
        End Using
        ' The second file sets no film size and no camera, and its importer has none from the first file.
        Assert.Equal(size, form.Scene.RTParameters.RenderSize)
        Assert.Same(form.Scene, form.Viewport.Camera.Scene)
        ' Only the new scene's viewport answers the pointer: the old one went with its scene.
        GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.Viewport.EventControl, {New MouseEventArgs(MouseButtons.None, 0, 10, 10, 0)})
    End Sub

    <Fact>
    Public Sub RenderSettingsFromTheMenuSizeTheSavedRender()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        form.Scene.Objects.Add(New [Object].Box(), "")
        Click(form, "Render", "Settings...")
        EditInGrid(form, "RenderSize", "24 16")
        Click(form, "Render", "Render")
        Dim fileName As String = Path.Combine(folder, "render.bmp")
        Using New Prompts(fileName)
            Click(form, "File", "Save render...")
        End Using
        Using image As New Bitmap(fileName)
            Assert.Equal(New Size(24, 16), image.Size)
        End Using
        form.Dispose()
    End Sub

    ''' <summary> The element dialog only reads the folder the program keeps: with none kept it lists the program's folder and makes no key. </summary>
    <Fact>
    Public Sub TheElementDialogReadsItsFolderWithoutMakingItsKey()
        StartProgram()
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Now3D2\ElementDialog", False)
        Using dlg As New ElementDialog("Node", GetType(Node.BaseNode), GetType(Node.BaseNode), Nothing, False, ElementDialog.DialogType.OnlyFiles, Nothing)
            GetType(ElementDialog).GetMethod("TimerLoad_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dlg, {Nothing, EventArgs.Empty})
            Assert.Equal(Application.StartupPath, dlg.Controls.Find("txtDir", True)(0).Text)
        End Using
        Assert.Null(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Now3D2\ElementDialog"))
    End Sub

    <Fact>
    Public Sub ASavedMaterialLightAndObjectAreAddedBackThroughTheAddMenu()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim material As New Material.Diffuse With {.Name = "Painted"}
        form.Scene.Materials.Add((material), "")
        Dim light As Light = CType(form.Scene.Lights(1), Light)
        light.Value = 7
        Dim box As New [Object].Box With {.Material = New Material.Diffuse With {.Name = "Own"}}
        box.Save(Path.Combine(folder, "own.nxo"))
        ' The element dialog lists the files of the folder the program keeps for each type.
        Dim settings As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE").CreateSubKey("Now3D2").CreateSubKey("ElementDialog")
        settings.SetValue("NewMaterial_Path", folder)
        settings.SetValue("BaseLight_Path", folder)
        settings.SetValue("BaseObject_Path", folder)
        Try
            Using New Prompts(Path.Combine(folder, "painted"), Path.Combine(folder, "bright"), "own.nxo", "painted.nxm", "bright.nxl")
                PickMaterial(form, material)
                Click(form, "File", "Save element...")
                form.Scene.SelectedItem = light
                Click(form, "File", "Save element...")
                Dim steps As Integer = g_UndoManager.Count
                Click(form, "Add", "Object...")
                ' Reading the file is no edit: the history holds the add and the object's material alone.
                Assert.Equal(steps + 2, g_UndoManager.Count)
                Click(form, "Add", "Material...")
                Click(form, "Add", "Light...")
            End Using
        Finally
            settings.DeleteValue("NewMaterial_Path")
            settings.DeleteValue("BaseLight_Path")
            settings.DeleteValue("BaseObject_Path")
        End Try
        ' The object's own material is listed, as when the scene is read from a file.
        Assert.Contains(form.Scene.Objects.Cast(Of BaseInstance).Single.Material, form.Scene.Materials.Cast(Of Material.BaseMaterial))
        Dim added As Material.BaseMaterial = form.Scene.Materials.Cast(Of Material.BaseMaterial).Last
        Assert.NotSame(material, added)
        Assert.Equal("Painted", Assert.IsType(Of Material.Diffuse)(added).Name)
        Assert.Equal(2, form.Scene.Lights.Count)
        Assert.Equal(7.0F, CType(form.Scene.Lights(2), Light).Value)
        ' Undo takes off the three adds and the object's material, and Redo brings them back.
        For i As Integer = 1 To 4 : Click(form, "Edit", "Undo") : Next
        Assert.Equal({0, 1, 1}, {form.Scene.Objects.Count, form.Scene.Materials.Count, form.Scene.Lights.Count})
        For i As Integer = 1 To 4 : Click(form, "Edit", "Redo") : Next
        Assert.Equal({1, 3, 2}, {form.Scene.Objects.Count, form.Scene.Materials.Count, form.Scene.Lights.Count})
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ANewSceneLeavesNoMapsOfTheOldInTheShaderTree()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim material As New Material.Diffuse
        form.Scene.Materials.Add((material), "")
        PickMaterial(form, material)
        Dim tree As TreeView = Find(Of TreeView)(Find(Of BELSAZO.Controls.Tree.ShaderTree)(form))
        Assert.Equal(material.Maps.Count, tree.Nodes.Count)
        Click(form, "File", "New")
        Assert.Empty(tree.Nodes)
        form.Dispose()
    End Sub

End Class
