Imports System.IO
Imports Xunit

''' <summary> BELSAZO.CompatibilityLib: the legacy .NO2 mesh, added as an object from the add-element dialog. </summary>
Public Class CompatibilityTests
    ' The program is started before a test's body, which names the part's types, is compiled.
    Private ReadOnly form As App.MainForm = StartProgram()

    Private Shared Function WriteNO2(ByVal folder As String, ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim fileName As String = Path.Combine(folder, name)
        System.IO.File.WriteAllText(fileName, String.Join(vbCrLf, lines) & vbCrLf)
        Return fileName
    End Function

    <Fact>
    Public Sub NO2MeshAddedFromTheDialogIsDrawnRenderedSavedAndLoaded()
        Dim folder As String = PlugInProgram.TempFolder()
        Dim fileName As String = WriteNO2(folder, "tri.NO2", "<OBJECTS>", "<OBJECT>", "<VERTEX>", "V 0 0 0", "V 100 0 0", "V 0 100 0", "V 100 100 0", "</VERTEX>",
                                          "<POLIGON>", "P3 0 1 2", "P3 1 3 2", "</POLIGON>", "</OBJECT>", "</OBJECTS>")
        Dim before As Bitmap = PlugInProgram.Snapshot(form.Viewport.Image)

        Dim element As Element.BaseElement = PlugInProgram.PickElement(New ElementDialog("Object", GetType(Instance.BaseObject), GetType(Instance.BaseObject), form.Scene.AllInstances, False, ElementDialog.DialogType.Full, Nothing),
                                                                      "BELSAZO.CompatibilityLib.ImportNO2")
        Dim imported As CompatibilityLib.ImportNO2 = Assert.IsType(Of CompatibilityLib.ImportNO2)(element)
        imported.FileName = fileName
        form.Scene.AllInstances.Add(CType(imported, Instance.BaseInstance), "")
        form.Redraw()

        ' A diagonal of 100√2 scaled to 4000.
        Assert.Equal(4000.0F / CSng(100 * Math.Sqrt(2)), imported.Scale.X, 3)
        Assert.True(PlugInProgram.ChangedPixels(before, form.Viewport.Image) > 100)
        ' The camera closer, so that the 2828 units of the mesh fill the tiny render.
        form.Viewport.Camera.Position = New Point3D(1414, 1414, 4000)
        Assert.True(PlugInProgram.RenderedPixels(form) > 20)

        Dim back As CompatibilityLib.ImportNO2 = PlugInProgram.SaveAndLoad(form.Scene, folder).AllInstances.OfType(Of CompatibilityLib.ImportNO2).Single
        Assert.Equal(fileName, back.FileName)
        Assert.Equal(4, CType(back.Shape, Shape.Mesh).VerticesCount)
        Assert.Equal(imported.Scale.X, back.Scale.X, 3)
    End Sub

    <Fact>
    Public Sub FileWithoutVerticesLeavesAnEmptyMeshAtScaleOne()
        Dim folder As String = PlugInProgram.TempFolder()
        Dim imported As New CompatibilityLib.ImportNO2(WriteNO2(folder, "tri.NO2", "<OBJECTS>", "<OBJECT>", "<VERTEX>", "V 0 0 0", "V 10 0 0", "V 0 10 0", "</VERTEX>",
                                                                "<POLIGON>", "P3 0 1 2", "</POLIGON>", "</OBJECT>", "</OBJECTS>"))
        Assert.NotEqual(1.0F, imported.Scale.X)
        ' No vertices leave the default bounds, which the code takes for "no geometry": no 4000/0 scale.
        imported.FileName = WriteNO2(folder, "empty.NO2", "<OBJECTS>", "<OBJECT>", "<VERTEX>", "</VERTEX>", "</OBJECT>", "</OBJECTS>")
        Assert.Equal(0, CType(imported.Shape, Shape.Mesh).VerticesCount)
        Assert.Equal(New Point3D(1, 1, 1), imported.Scale)
    End Sub

End Class

''' <summary> What the plug-in tests share: a temp folder, the dialogs that pick a part's type, the drawn and rendered image. </summary>
Friend Module PlugInProgram

    Friend Function TempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belsazo-plugins-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary> Shows the dialog as the program does, waits for its list of types, picks the one named and presses OK. </summary>
    Friend Function PickElement(ByVal dlg As ElementDialog, ByVal typeName As String) As Element.BaseElement
        Using dlg
            dlg.Show()
            Dim libraries As ListView = CType(dlg.Controls.Find("lvwLibraries", True)(0), ListView)
            Dim found As ListViewItem = Nothing
            Dim until As Date = Date.Now.AddSeconds(30)
            Do While found Is Nothing AndAlso Date.Now < until
                Application.DoEvents()
                found = libraries.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) CStr(i.Tag).EndsWith("|" & typeName))
            Loop
            Assert.NotNull(found)
            found.Selected = True
            CType(dlg.Controls.Find("cmdOk", True)(0), Button).PerformClick()
            Return dlg.ReturnElement
        End Using
    End Function

    ''' <summary> Saves the scene into the folder and loads it back into a new scene, as File Save and Open do. </summary>
    Friend Function SaveAndLoad(ByVal s As Scene, ByVal folder As String) As Scene
        Dim fileName As String = Path.Combine(folder, "scene.nxs")
        s.Save(fileName)
        Return New Scene().Load(fileName)
    End Function

    Friend Function Snapshot(ByVal image As Image) As Bitmap
        Return New Bitmap(image)
    End Function

    Friend Function ChangedPixels(ByVal before As Bitmap, ByVal after As Image) As Integer
        Dim now As New Bitmap(after)
        Dim count As Integer
        For y As Integer = 0 To now.Height - 1
            For x As Integer = 0 To now.Width - 1
                If now.GetPixel(x, y) <> before.GetPixel(x, y) Then count += 1
            Next
        Next
        Return count
    End Function

    ''' <summary> Renders with the program's Render and counts the pixels that differ from the top left one, the background. </summary>
    Friend Function RenderedPixels(ByVal form As App.MainForm) As Integer
        Dim image As Bitmap = Render(form)
        Dim count As Integer
        For y As Integer = 0 To image.Height - 1
            For x As Integer = 0 To image.Width - 1
                If image.GetPixel(x, y) <> image.GetPixel(0, 0) Then count += 1
            Next
        Next
        Return count
    End Function

    Friend Function Render(ByVal form As App.MainForm) As Bitmap
        form.Scene.RTParameters.RenderSize = New Point2D(16, 16)
        form.Render()
        Return New Bitmap(PictureOf(form).Image)
    End Function

    Private Function PictureOf(ByVal parent As Control) As PictureBox
        For Each child As Control In parent.Controls
            If TypeOf child Is PictureBox Then Return CType(child, PictureBox)
            Dim found As PictureBox = PictureOf(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Module
