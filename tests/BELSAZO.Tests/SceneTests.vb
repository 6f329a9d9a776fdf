Imports System.IO
Imports System.Reflection
Imports Xunit
Imports BELSAZO.Instance

''' <summary> The scene model as the program joins it: its actions, its files and the element dialog. </summary>
Public Class SceneTests

#Region "Actions"
    ''' <summary> Clicks an entry of the program's Actions menu, as built for the current selection. </summary>
    Private Shared Sub ClickAction(ByVal form As App.MainForm, ByVal name As String)
        ' BuildActions is invoked first with a null sender so the menu is rebuilt for the current
        ' selection; the entries are read only afterwards. Single throws if no entry, or more than
        ' one, carries the name.
        form.GetType.GetMethod("BuildActions", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, EventArgs.Empty})
        Dim actions As ToolStripMenuItem = CType(form.GetType.GetField("m_Actions", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ToolStripMenuItem)
        actions.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = name).PerformClick()
    End Sub

    ''' <summary> Answers the program's modal prompts: input boxes with the given answers in turn, questions with Yes. </summary>
    Private Shared Function AnswerDialogs(ByVal ParamArray answers() As String) As Timer
        ' A Windows Forms timer ticks on the UI thread, and a modal dialog pumps messages while
        ' ShowDialog blocks, so ticks reach prompts the action opens. Disposing the timer in the
        ' caller's Using stops it. Dequeue throws once more text prompts appear than there are
        ' answers.
        Dim pending As New Queue(Of String)(answers)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   ' A prompt already answered may still be open at the next tick.
                                   If Not f.Modal OrElse f.DialogResult <> DialogResult.None Then Continue For
                                   Dim box As TextBox = f.Controls.OfType(Of TextBox).FirstOrDefault
                                   If box IsNot Nothing Then box.Text = pending.Dequeue
                                   ' Setting DialogResult on a modal form closes it. Forms with a
                                   ' text box get OK; all others get Yes.
                                   f.DialogResult = If(box IsNot Nothing, DialogResult.OK, DialogResult.Yes)
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Normalizing and rounding to 3 decimals lets two normals compare as directions, ignoring
    ''' length and small float noise.
    ''' </summary>
    Private Shared Function Direction(ByVal p As Point3D) As Point3D
        p.Normalize()
        Return New Point3D(CSng(Math.Round(p.X, 3)), CSng(Math.Round(p.Y, 3)), CSng(Math.Round(p.Z, 3)))
    End Function

    <Fact>
    Public Sub SceneActionsScaleTheWorldAndEnableDisableOrRemoveRangesOfObjects()
        Dim form As App.MainForm = StartProgram()
        Dim boxes As New List(Of BaseInstance)
        For i As Integer = 1 To 3
            Dim box As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100)) With {.Position = New Point3D(i, 2 * i, 0)}
            form.Scene.AllInstances.Add(box, "")
            boxes.Add(box)
        Next
        Dim light As BaseInstance = CType(form.Scene.Lights(1), BaseInstance)
        Dim lightPosition As Point3D = light.Position
        Dim camera As BaseCamera = CType(form.Scene.Cameras(1), BaseCamera)
        camera.LensRadius = 1.5F
        ' The answers go to the prompts in order: 2 is the scale factor; then 1 and 1, 1 and 99,
        ' and 2 and 2 are the ranges of Remove, Disable and Enable massive. The assertions match
        ' this: only the first box goes, both remaining boxes are hidden (99 runs past the count),
        ' and only the last is shown again.
        Using AnswerDialogs("2", "1", "1", "1", "99", "2", "2")
            ClickAction(form, "Scale world")
            ' The third box moves from (3, 6, 0) to (6, 12, 0), its scale goes from 1 to 2, and
            ' the lens radius goes from 1.5 to 3.
            Assert.Equal(New Point3D(6, 12, 0), boxes(2).Position)
            Assert.Equal(New Point3D(2, 2, 2), boxes(2).Scale)
            Assert.Equal(lightPosition * 2, light.Position)
            Assert.Equal(3.0F, camera.LensRadius)
            ClickAction(form, "Remove massive")
            Assert.Equal({boxes(1), boxes(2)}, form.Scene.Objects.Cast(Of BaseInstance).ToArray)
            ClickAction(form, "Disable massive")
            Assert.Equal({False, False}, {boxes(1).Visible, boxes(2).Visible})
            ClickAction(form, "Enable massive")
            Assert.Equal({False, True}, {boxes(1).Visible, boxes(2).Visible})
        End Using
        Assert.Same(camera, form.Scene.Cameras(1))
        ' Assert.Throws needs exactly System.Exception, not a subclass, for a zero factor.
        Assert.Throws(Of System.Exception)(Sub() form.Scene.ScaleWorld(0))
    End Sub

    <Fact>
    Public Sub MeshActionsConvertTheSelectionAndSmoothFacetOrInvertItsNormals()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100)) With {.Position = New Point3D(5, 6, 7)}
        form.Scene.AllInstances.Add((box), "")
        form.Scene.SelectedItem = box
        ' The count is taken before conversion and must survive it unchanged.
        Dim polygons As Integer = CType(box.Shape, Shape.Mesh).PoligonsCount
        Using AnswerDialogs("30")
            ClickAction(form, "Transform to mesh")
            ' The box is replaced by the converted object, so the scene holds one object at index
            ' 1.
            Dim converted As BaseInstance = CType(form.Scene.Objects(1), BaseInstance)
            Assert.Equal(1, form.Scene.Objects.Count)
            ' The type must be exactly BaseObject, not a subclass such as Box.
            Assert.Equal(GetType(BaseObject), converted.GetType)
            Assert.Equal(GetType(Shape.Mesh), converted.Shape.GetType)
            Assert.Equal(New Point3D(5, 6, 7), converted.Position)
            Dim mesh As Shape.Mesh = CType(converted.Shape, Shape.Mesh)
            Assert.Equal(polygons, mesh.PoligonsCount)
            ' The private smooth-normal array is fetched once. Because flat() later gives
            ' different answers over these same arrays, the actions must write into them in place.
            Dim smooth As Point3D() = CType(GetType(Shape.Mesh).GetMethod("GetArrayNormalsSmoothNative", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mesh, Nothing), Point3D())
            Dim faces As Point3D() = mesh.GetArrayNormalsNative
            ' True when every polygon's smooth normal points the same way as its face normal.
            Dim flat As Func(Of Boolean) = Function() Enumerable.Range(0, mesh.PoligonsCount).All(Function(p) Direction(smooth(p)) = Direction(faces(p)))

            form.Scene.SelectedItem = converted
            ClickAction(form, "Smooth Normals")
            Assert.False(flat())
            ClickAction(form, "Facet Normals")
            Assert.True(flat())
            Dim before As Point3D = faces(0)
            ClickAction(form, "Invert Normals")
            ' Inverting must negate the face normal and also set NormalsInverted.
            Assert.Equal(before * -1, faces(0))
            Assert.True(mesh.NormalsInverted)
            ClickAction(form, "Smooth Normals")
            ClickAction(form, "Smooth Normals Adaptive")
            ' After plain Smooth, the adaptive variant must leave this box's normals flat again.
            Assert.True(flat())
        End Using
    End Sub
#End Region

#Region "Files"
    Private Shared Function TempFile(ByVal name As String) As String
        ' Each call makes a new folder named with a Guid, so tests never share files; nothing here
        ' deletes it.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belsazo-scene-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

    <Fact>
    Public Sub EachElementKeepsAnIdentityOfItsOwnAcrossCollections()
        ' The hash is what saving, loading and undo know an element by; the collector moves and frees objects between.
        Dim boxes As New List(Of BaseInstance)
        ' The hash is taken right after each box is made, and a collection is forced every 10
        ' boxes. All 100 hashes must still be distinct.
        For i As Integer = 1 To 100
            boxes.Add(New BELSAZO.Instance.[Object].Box(New Point3D(1, 1, 1)))
            boxes(boxes.Count - 1).GetHashCode()
            If i Mod 10 = 0 Then GC.Collect()
        Next
        Assert.Equal(boxes.Count, boxes.Select(Function(b) b.GetHashCode).Distinct.Count)
    End Sub

    <Fact>
    Public Sub SavedSceneLoadsBackWithItsInstancesMaterialsMapsAndRenderSettings()
        Dim form As App.MainForm = StartProgram()
        Dim s As Scene = form.Scene
        Dim parent As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100)) With {.Position = New Point3D(1, 2, 3), .Rotation = New Point3D(10, 20, 30), .Scale = New Point3D(2, 2, 2)}
        s.AllInstances.Add(parent, "")
        Dim child As BaseInstance = New Instance.Object.Sphere With {.Position = New Point3D(0, 50, 0)}
        s.AllInstances.Add(child, "")
        ' Father is set only after both instances are in the scene.
        child.Father = parent
        Dim material As New Material.Diffuse With {.Name = "Painted"}
        s.Materials.Add((material), "")
        Dim node As New Node.SingleToColor
        node.In_Single.Value = 0.25F
        ' The material's colour input is linked to the node's "Color" output, so the 0.25 must
        ' come back through the link.
        material.ColorMap.InConnectionLinked = node.OutConnections("Color")
        parent.Material = material
        Dim camera As Camera = CType(s.Cameras(1), Camera)
        camera.FOV = 40 : camera.LensRadius = 2 : camera.FocalDistance = 900 : camera.Type = Camera.CameraType.Panorama
        Dim light As Light = CType(s.Lights(1), Light)
        light.Type = Light.LightType.SpotCone : light.Value = 3 : light.CastShadow = True
        light.Color = New BELSAZO.Color.ColorF(1, 0.5F, 0.25F)
        s.RTParameters.RenderSize = New Point2D(64, 48)
        s.RTParameters.RenderClipArea = New ClipArea(4, 5, 30, 40)
        s.RTParameters.BackGroundColor = New BELSAZO.Color.ColorF(0.1F, 0.2F, 0.3F)
        s.RenderEngine = New Engine.Render.MonteCarlo
        s.RenderEngine.AAEngine = New Engine.AA.Sampling
        s.EnvironmentMap.InConnection.SetValue(New BELSAZO.Color.ColorF(0.5F, 0.6F, 0.7F))
        Dim file As String = TempFile("scene.nxs")

        s.Save(file)
        ' Load is called on a fresh scene and returns the scene that is used.
        Dim loaded As Scene = New Scene().Load(file)
        form.SetScene(loaded)

        For Each original As BaseInstance In s.AllInstances
            ' Editors in AllInstances are skipped; every other instance is matched by its Key.
            If TypeOf original Is Editing.Editor Then Continue For
            Dim back As BaseInstance = loaded.AllInstances(original.Key)
            Assert.Equal(original.GetType, back.GetType)
            Assert.Equal(original.Position, back.Position)
            Assert.Equal(original.Rotation, back.Rotation)
            Assert.Equal(original.Scale, back.Scale)
            ' Father is compared by Key, so top-level instances, whose father is the scene, need
            ' the scene's key to come back too.
            Assert.Equal(original.Father.Key, back.Father.Key)
        Next
        Dim loadedMaterial As Material.Diffuse = CType(loaded.AllInstances(parent.Key).Material, Material.Diffuse)
        Assert.Equal("Painted", loadedMaterial.Name)
        Assert.True(loaded.Materials.Contains(loadedMaterial))
        Assert.Equal(0.25F, CType(loadedMaterial.ColorMap.InConnectionLinked.Node, Node.SingleToColor).In_Single.Value)
        Dim loadedCamera As Camera = CType(loaded.Cameras(1), Camera)
        Assert.Equal({40.0F, 2, 900}, {loadedCamera.FOV, loadedCamera.LensRadius, loadedCamera.FocalDistance})
        Assert.Equal(Camera.CameraType.Panorama, loadedCamera.Type)
        Assert.Same(loadedCamera, form.Viewport.Camera)
        Dim loadedLight As Light = CType(loaded.Lights(1), Light)
        Assert.Equal(Light.LightType.SpotCone, loadedLight.Type)
        Assert.Equal(3.0F, loadedLight.Value)
        Assert.Equal(light.Color, loadedLight.Color)
        Assert.True(loadedLight.CastShadow)
        Assert.Equal(s.EnvironmentMap.InConnection.GetValue, loaded.EnvironmentMap.InConnection.GetValue)
        Assert.Equal(New Point2D(64, 48), loaded.RTParameters.RenderSize)
        ' The clip area is compared through its text form.
        Assert.Equal(s.RTParameters.RenderClipArea.ToString, loaded.RTParameters.RenderClipArea.ToString)
        Assert.Equal(s.RTParameters.BackGroundColor, loaded.RTParameters.BackGroundColor)
        Assert.IsType(Of Engine.Render.MonteCarlo)(loaded.RenderEngine)
        Assert.IsType(Of Engine.AA.Sampling)(loaded.RenderEngine.AAEngine)
    End Sub

    <Fact>
    Public Sub AnInstanceCannotTakeItsOwnChildAsFather()
        Dim form As App.MainForm = StartProgram()
        Dim parent As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add(parent, "")
        Dim child As BaseInstance = New Instance.Object.Sphere With {.Position = New Point3D(0, 50, 0)}
        form.Scene.AllInstances.Add(child, "")
        child.Father = parent
        ' Making the child the parent's father must throw, and it must leave both links as they
        ' were.
        Assert.ThrowsAny(Of System.Exception)(Sub() parent.Father = child)
        Assert.Same(parent, child.Father)
        ' A top-level instance's father is the scene itself.
        Assert.Same(form.Scene, parent.Father)
        Assert.False(child.SearchInChildrenTree(parent))
    End Sub

    <Fact>
    Public Sub ToArrayHoldsNestedInstancesToo()
        Dim form As App.MainForm = StartProgram()
        Dim parent As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add(parent, "")
        Dim child As BaseInstance = New Instance.Object.Sphere With {.Visible = False}
        form.Scene.AllInstances.Add(child, "")
        child.Father = parent
        ' ToArray(False) must list the same instances, in the same order, as enumerating
        ' AllInstances. With True, the invisible child is left out.
        Assert.Equal(form.Scene.AllInstances.Cast(Of BaseInstance), form.Scene.AllInstances.ToArray(False).Cast(Of BaseInstance))
        Assert.DoesNotContain(child, form.Scene.AllInstances.ToArray(True).Cast(Of BaseInstance))
    End Sub

    <Fact>
    Public Sub AConstraintAddedToTheSceneReadsBackByKeyAndIndex()
        Dim form As App.MainForm = StartProgram()
        Dim ik As New Constraint.Instances.IK
        form.Scene.Constraints.Add((ik))
        ' The constraint is found both under the key "InstancesConstraint" and at index 1.
        Assert.Same(ik, form.Scene.Constraints("InstancesConstraint"))
        Assert.Same(ik, form.Scene.Constraints(1))
    End Sub

    <Fact>
    Public Sub LoadRefusesFilesOfAnotherTypeOrThatFailValidation()
        Dim form As App.MainForm = StartProgram()
        Dim materialFile As String = TempFile("material.nxm")
        Dim material As New Material.Diffuse
        material.Save(materialFile)
        ' Assert.Throws needs exactly System.Exception. A material file given to a scene load
        ' fails on its type.
        Dim other As System.Exception = Assert.Throws(Of System.Exception)(Function() New Scene().Load(materialFile))
        Assert.StartsWith("XML file type mismatch!", other.Message)

        Dim sceneFile As String = TempFile("scene.nxs")
        form.Scene.Save(sceneFile)
        ' Only the root's xsi:type is changed. The message must name the unknown type and still
        ' start like a type mismatch.
        IO.File.WriteAllText(sceneFile, IO.File.ReadAllText(sceneFile).Replace("xsi:type=""nt:scene""", "xsi:type=""nt:nosuchtype"""))
        Dim invalid As System.Exception = Assert.Throws(Of System.Exception)(Function() New Scene().Load(sceneFile))
        Assert.StartsWith("XML file type mismatch!", invalid.Message)
        Assert.Contains("nosuchtype", invalid.Message)
    End Sub

    ''' <summary> Builds the dialog's lists as its Load timer does, for the folder the program keeps for the base type. </summary>
    Private Shared Function OpenDialog(ByVal label As String, ByVal baseType As Type, ByVal fileType As Type, ByVal elements As Element.BaseElements, ByVal folder As String) As ElementDialog
        ' The folder is written under the dialog's settings key as "<type name>_Path". The private
        ' TimerLoad_Tick then fills the lists at once, and the value is removed afterwards.
        Dim settings As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE").CreateSubKey("Now3D2").CreateSubKey("ElementDialog")
        settings.SetValue(baseType.Name & "_Path", folder)
        Dim dlg As New ElementDialog(label, baseType, fileType, elements, False, ElementDialog.DialogType.Full, Nothing)
        ' The dialog is never shown, so its Load timer would not run on its own.
        GetType(ElementDialog).GetMethod("TimerLoad_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dlg, {Nothing, EventArgs.Empty})
        settings.DeleteValue(baseType.Name & "_Path")
        Return dlg
    End Function

    Private Shared Function List(ByVal dlg As ElementDialog, ByVal name As String) As ListView
        ' The lists are non-public properties read by name.
        Return CType(GetType(ElementDialog).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dlg), ListView)
    End Function

    ''' <summary> Selects the item and presses OK; the list keeps a selection only once it has a handle. </summary>
    Private Shared Function Pick(ByVal dlg As ElementDialog, ByVal list As ListView, ByVal text As String) As Element.BaseElement
        ' Reading Handle creates the list's window handle; the value itself is not used.
        Dim handle As IntPtr = list.Handle
        list.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = text).Selected = True
        GetType(ElementDialog).GetMethod("cmdOk_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dlg, {Nothing, EventArgs.Empty})
        Return dlg.ReturnElement
    End Function

    <Fact>
    Public Sub SavedElementsAreListedAndPickedThroughTheElementDialog()
        Dim form As App.MainForm = StartProgram()
        Dim folder As String = Path.GetDirectoryName(TempFile("x"))
        Dim material As New Material.Diffuse With {.Name = "Painted"}
        material.Save(Path.Combine(folder, "painted.nxm"))
        ' The material is also saved with an object extension. Only box.nxo is listed among object
        ' files, so files are sorted by what they hold, not by extension.
        material.Save(Path.Combine(folder, "material.nxo"))
        Dim camera As New Camera With {.FOV = 33}
        camera.Save(Path.Combine(folder, "wide.nxc"))
        Dim light As New Light With {.Value = 7}
        light.Save(Path.Combine(folder, "bright.nxl"))
        Dim box As BaseInstance = New Instance.Object.Box(New Point3D(10, 20, 30)) With {.Position = New Point3D(4, 5, 6)}
        box.Save(Path.Combine(folder, "box.nxo"))
        Dim node As New Node.SingleToColor
        node.In_Single.Value = 0.75F
        node.Save(Path.Combine(folder, "grey.nxh"))

        ' A message box (nothing selected, a file that does not load) is answered instead of waiting.
        Using AnswerDialogs()
            Dim openObjects As Func(Of ElementDialog) = Function() OpenDialog("Object", GetType(BaseObject), GetType(BaseObject), form.Scene.AllInstances, folder)
            Using dlg As ElementDialog = openObjects()
                ' The library list holds creatable types such as Sphere, and also "Camera".
                Dim libraries As String() = List(dlg, "lvwLibraries").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
                Assert.Contains("BELSAZO.Instance.Object.Sphere", libraries)
                Assert.Contains("BELSAZO.PrimitivesLib.ImportPLY", libraries)
                Assert.Contains("Camera", libraries)
                Assert.Equal({"box.nxo"}, List(dlg, "lvwFiles").Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                Dim loaded As BaseInstance = CType(Pick(dlg, List(dlg, "lvwFiles"), "box.nxo"), BaseInstance)
                Assert.IsType(Of Instance.Object.Box)(loaded)
                Assert.Equal(New Point3D(4, 5, 6), loaded.Position)
            End Using
            Using dlg As ElementDialog = openObjects()
                Assert.IsType(Of Instance.Object.Sphere)(Pick(dlg, List(dlg, "lvwLibraries"), "BELSAZO.Instance.Object.Sphere"))
            End Using
            Using dlg As ElementDialog = openObjects()
                ' Picking "Camera" returns the scene's existing camera rather than a new one.
                Assert.Same(form.Scene.Cameras(1), Pick(dlg, List(dlg, "lvwLibraries"), "Camera"))
            End Using
            Using dlg As ElementDialog = OpenDialog("Camera", GetType(BaseCamera), GetType(Camera), form.Scene.AllInstances, folder)
                Assert.Equal(33.0F, CType(Pick(dlg, List(dlg, "lvwFiles"), "wide.nxc"), Camera).FOV)
            End Using
            Using dlg As ElementDialog = OpenDialog("Light", GetType(BaseLight), GetType(Light), form.Scene.AllInstances, folder)
                Assert.Equal(7.0F, CType(Pick(dlg, List(dlg, "lvwFiles"), "bright.nxl"), Light).Value)
            End Using
            Using dlg As ElementDialog = OpenDialog("Material", GetType(Material.NewMaterial), GetType(Material.NewMaterial), form.Scene.Materials, folder)
                Assert.Equal("Painted", CType(Pick(dlg, List(dlg, "lvwFiles"), "painted.nxm"), Material.Diffuse).Name)
            End Using
            ' A node dialog works with no element collection.
            Using dlg As ElementDialog = OpenDialog("Node", GetType(Node.BaseNode), GetType(Node.BaseNode), Nothing, folder)
                Assert.Equal(0.75F, CType(Pick(dlg, List(dlg, "lvwFiles"), "grey.nxh"), Node.SingleToColor).In_Single.Value)
            End Using
        End Using
    End Sub

    ''' <summary> Once the shown element dialog lists an item that fits, selects it and presses the button. </summary>
    Private Shared Function PressWhenListed(ByVal fits As Func(Of ListViewItem, Boolean), ByVal button As String) As Timer
        ' The timer polls until an element dialog is open and lists a fitting item. It stops
        ' itself before clicking, so a later tick cannot press a second time.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim dlg As ElementDialog = Application.OpenForms.OfType(Of ElementDialog).FirstOrDefault
                               If dlg Is Nothing Then Return
                               Dim item As ListViewItem = List(dlg, "lvwLibraries").Items.Cast(Of ListViewItem).FirstOrDefault(fits)
                               If item Is Nothing Then Return
                               t.Stop()
                               item.Selected = True
                               CType(dlg.Controls.Find(button, True)(0), Button).PerformClick()
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub TheMainWindowTakesInputAgainAfterTheElementDialogEndsWithCancelOrOk()
        Dim form As App.MainForm = StartProgram()
        ' The main window is shown first so the modal dialog opens over it.
        form.Show()
        Dim addObject As ToolStripMenuItem = MenuItem(form, "Add", "Object...")
        ' cmdKO and cmdOk both run through the same Add > Object... path. Only the OK pass may add
        ' the Sphere, so exactly one object remains.
        For Each button As String In {"cmdKO", "cmdOk"}
            Using PressWhenListed(Function(i) i.Text = "BELSAZO.Instance.Object.Sphere", button)
                addObject.PerformClick()
            End Using
            Assert.True(form.Enabled, "the main window is enabled again after " & button)
        Next
        Assert.IsType(Of Instance.Object.Sphere)(form.Scene.Objects.Cast(Of BaseInstance).Single)
        form.Close()
    End Sub

    <Fact>
    Public Sub DeleteTakesTheSelectionOutOfTheSceneAndItsFileAndUndoBringsItBack()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100)) With {.Position = New Point3D(1, 2, 3)}
        form.Scene.AllInstances.Add(box, "")
        form.Scene.SelectedItem = box
        MenuItem(form, "Edit", "Delete").PerformClick()
        Assert.Empty(form.Scene.Objects.Cast(Of BaseInstance))
        Dim file As String = TempFile("scene.nxs")
        form.Scene.Save(file)
        Assert.Empty(New Scene().Load(file).Objects.Cast(Of BaseInstance))

        ' Undo must restore the box with its position, and saving again must write it back to the
        ' file.
        MenuItem(form, "Edit", "Undo").PerformClick()
        Dim back As BaseInstance = form.Scene.Objects.Cast(Of BaseInstance).Single
        Assert.Equal(New Point3D(1, 2, 3), back.Position)
        form.Scene.Save(file)
        Assert.Equal(New Point3D(1, 2, 3), New Scene().Load(file).Objects.Cast(Of BaseInstance).Single.Position)
    End Sub

    <Fact>
    Public Sub APositionTypedInThePropertyGridMovesTheSelection()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100)) With {.Position = New Point3D(1, 2, 3)}
        form.Scene.AllInstances.Add(box, "")
        form.Scene.SelectedItem = box
        ' The row is found by its label through the shared GridRow helper.
        Dim row As GridItem = GridRow(Find(Of PropertyGrid)(form), "Position")
        ' ValueText, IsReadOnly and SetValue are members of the row's runtime type, reached by
        ' reflection.
        Assert.Equal("1 2 3", row.GetType.GetProperty("ValueText").GetValue(row))
        Assert.False(CBool(row.GetType.GetProperty("IsReadOnly").GetValue(row)))
        ' The text goes through the grid's conversion, so "-4.5 0 12" must become the point (-4.5,
        ' 0, 12).
        row.GetType.GetMethod("SetValue").Invoke(row, {"-4.5 0 12", Nothing})
        Assert.Equal(New Point3D(-4.5F, 0, 12), box.Position)
    End Sub

    <Fact>
    Public Sub AShapeOfTheSceneChosenInTheGridGoesOnAMeshInstance()
        Dim form As App.MainForm = StartProgram()
        Dim box As BaseInstance = New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add(box, "")
        ' The part's MeshInstance, picked as Add > Object... does (the test names no type of the part).
        Dim copies As BaseInstance = CType(PlugInProgram.PickElement(New ElementDialog("Object", GetType(BaseObject), GetType(BaseObject), form.Scene.AllInstances, False, ElementDialog.DialogType.Full, Nothing), "BELSAZO.PrimitivesLib.MeshInstance"), BaseInstance)
        form.Scene.AllInstances.Add(copies, "")
        form.Scene.SelectedItem = copies
        Dim row As GridItem = GridRow(Find(Of PropertyGrid)(form), "ShapeInstance")
        ' The grid's view is the editor service that shows the dialog.
        Dim controls As Func(Of Control, IEnumerable(Of Control)) = Nothing
        ' The lambda is declared as Nothing first so it can call itself. It yields a control, then
        ' all its descendants, depth first.
        controls = Function(c) {c}.Concat(c.Controls.Cast(Of Control).SelectMany(controls))
        ' The first control under the grid that implements the editor service is passed to
        ' EditValue.
        Dim view As Object = controls(Find(Of PropertyGrid)(form)).OfType(Of Windows.Forms.Design.IWindowsFormsEditorService).First
        ' Scene elements in the library list are tagged "Elements:" plus their hash, so the item
        ' found is the box's own shape.
        Using PressWhenListed(Function(i) CStr(i.Tag) = "Elements:" & box.Shape.GetHashCode, "cmdOk")
            ' EditValue must report that the value changed.
            Assert.True(CBool(row.GetType.GetMethod("EditValue").Invoke(row, {view})))
        End Using
        ' The row must hold the box's shape object itself, not a copy.
        Assert.Same(box.Shape, row.Value)
    End Sub
#End Region

End Class
