Imports System.IO
Imports Xunit

''' <summary> BELSAZO.PrimitivesLib: the PLY, PBRT, OBJ and PTS importers, PlaneNurbs and MeshInstance, in the running program. </summary>
Public Class PrimitivesTests
    ' The program is started before a test's body, which names the part's types, is compiled.
    Private ReadOnly form As App.MainForm = StartProgram()
    ''' <summary>
    ''' The folder comes from PlugInProgram.TempFolder for each instance of the class, and xUnit
    ''' builds the class once per test, so files with the same name in different tests land in
    ''' different folders.
    ''' </summary>
    Private ReadOnly folder As String = PlugInProgram.TempFolder()

    ''' <summary>
    ''' This is the header after the format line. Both the ASCII and binary writers share it, so
    ''' they describe one layout: four vertices of float x, y and z, then two faces whose index list
    ''' has a uchar count and int indices. The binary writer must emit bytes that match these
    ''' property types.
    ''' </summary>
    Private Const PlyHeader As String = "element vertex 4" & vbLf & "property float x" & vbLf & "property float y" & vbLf & "property float z" & vbLf &
                                        "element face 2" & vbLf & "property list uchar int vertex_indices" & vbLf & "end_header" & vbLf
    ''' <summary>
    ''' These are flat x, y, z triples for the four vertices. The values 1.5, 2.25 and -0.5 are
    ''' exact in binary floating point, so the ASCII text and the binary bytes read back to
    ''' identical vertices and can be compared with exact equality.
    ''' </summary>
    Private Shared ReadOnly PlyVertices As Single() = {0, 0, 0, 1.5F, 0, 0, 1.5F, 2.25F, 0, 0, 2.25F, -0.5F}

    ''' <summary>
    ''' Writes the text into this test's folder and returns the full path, which the importers take
    ''' as their file name.
    ''' </summary>
    Private Function WriteText(ByVal name As String, ByVal text As String) As String
        Dim fileName As String = Path.Combine(folder, name)
        System.IO.File.WriteAllText(fileName, text)
        Return fileName
    End Function

    ''' <summary> A triangle and a quad over four vertices, each vertex row ending in a space. </summary>
    Private Function WritePlyAscii(ByVal name As String) As String
        ' The "ply" magic and the format line come first, then the shared header.
        Dim rows As New Text.StringBuilder("ply" & vbLf & "format ascii 1.0" & vbLf & PlyHeader)
        For i As Integer = 0 To 3
            ' InvariantCulture keeps a decimal point under any thread culture. The third vertex,
            ' for example, becomes "1.5 2.25 0 " with its trailing space.
            rows.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} ", PlyVertices(i * 3), PlyVertices(i * 3 + 1), PlyVertices(i * 3 + 2)) & vbLf)
        Next
        ' Each face row is a count and then that many indices: one triangle, then one quad over
        ' all four vertices.
        Return WriteText(name, rows.ToString & "3 0 1 2" & vbLf & "4 0 1 2 3" & vbLf)
    End Function

    ''' <summary>
    ''' Writes the same mesh as WritePlyAscii in binary, so the binary test can compare the two
    ''' readings vertex for vertex.
    ''' </summary>
    Private Function WritePlyBinary(ByVal name As String, ByVal bigEndian As Boolean) As String
        Dim fileName As String = Path.Combine(folder, name)
        Using stream As New FileStream(fileName, FileMode.Create)
            ' The header stays ASCII text even in binary files; only the body after end_header is
            ' binary.
            Dim header As Byte() = Text.Encoding.ASCII.GetBytes("ply" & vbLf & "format " & If(bigEndian, "binary_big_endian", "binary_little_endian") & " 1.0" & vbLf & PlyHeader)
            stream.Write(header, 0, header.Length)
            ' BitConverter returns bytes in the machine's order. Reversing them gives big-endian
            ' order where BitConverter.IsLittleEndian is true.
            Dim write = Sub(bytes As Byte())
                            If bigEndian Then Array.Reverse(bytes)
                            stream.Write(bytes, 0, bytes.Length)
                        End Sub
            ' Twelve floats of four bytes each make the 48-byte vertex block.
            For Each value As Single In PlyVertices
                write(BitConverter.GetBytes(value))
            Next
            ' The triangle takes 1 + 3×4 = 13 bytes and the quad 1 + 4×4 = 17.
            For Each face As Integer() In {New Integer() {0, 1, 2}, New Integer() {0, 1, 2, 3}}
                ' The count is a single byte, as "list uchar" requires, so it needs no byte swap.
                stream.WriteByte(CByte(face.Length))
                For Each index As Integer In face
                    write(BitConverter.GetBytes(index))
                Next
            Next
        End Using
        Return fileName
    End Function

    <Fact>
    Public Sub PlyMeshAddedFromTheDialogIsDrawnSavedAndLoaded()
        ' Taken before the mesh is added, so that changed pixels can be counted after the redraw.
        Dim before As Bitmap = PlugInProgram.Snapshot(form.Viewport.Image)
        ' The dialog lists object types, and PickElement picks the one with this full name. IsType
        ' fails the test if anything else comes back.
        Dim ply As PrimitivesLib.ImportPLY = Assert.IsType(Of PrimitivesLib.ImportPLY)(PlugInProgram.PickElement(
            New ElementDialog("Object", GetType(Instance.BaseObject), GetType(Instance.BaseObject), form.Scene.AllInstances, False, ElementDialog.DialogType.Full, Nothing), "BELSAZO.PrimitivesLib.ImportPLY"))
        ' Sets the picked element's file to the quad written above.
        ply.FileName = WritePlyAscii("quad.ply")
        form.Scene.AllInstances.Add(CType(ply, Instance.BaseInstance), "")
        ' The redraw puts the new object into the viewport image before the pixels are compared.
        form.Redraw()

        Dim mesh As Shape.Mesh = CType(ply.Shape, Shape.Mesh)
        Assert.Equal(4, mesh.VerticesCount)
        ' The file's triangle plus its quad, taken as two triangles, gives three polygons.
        Assert.Equal(3, mesh.PoligonsCount)
        ' The vertices' box spans 1.5 by 2.25 by 0.5, which has a diagonal of 2.75, so the
        ' expected scale is 4000 / 2.75, about 1454.5.
        Assert.Equal(4000.0F / mesh.BoundNative.Diagonal, ply.Scale.X, 3)
        ' More than 100 changed pixels shows the mesh was actually drawn.
        Assert.True(PlugInProgram.ChangedPixels(before, form.Viewport.Image) > 100)

        ' Single also checks that the round trip neither dropped nor duplicated the importer.
        Dim back As PrimitivesLib.ImportPLY = PlugInProgram.SaveAndLoad(form.Scene, folder).AllInstances.OfType(Of PrimitivesLib.ImportPLY).Single
        Assert.Equal(ply.FileName, back.FileName)
        ' Equal native vertex arrays show that the loaded element rebuilt the same mesh.
        Assert.Equal(mesh.GetArrayVerticesNative, CType(back.Shape, Shape.Mesh).GetArrayVerticesNative)
        Assert.Equal(ply.Scale.X, back.Scale.X, 3)
    End Sub

    <Fact>
    Public Sub BinaryPlyLittleAndBigEndianReadAsTheAsciiFile()
        ' The ASCII reading is the reference that both byte orders must match.
        Dim ascii As Shape.Mesh = CType(New PrimitivesLib.ImportPLY(WritePlyAscii("a.ply")).Shape, Shape.Mesh)
        For Each bigEndian As Boolean In {False, True}
            ' The names "bFalse.ply" and "bTrue.ply" keep the two byte orders in separate files.
            Dim binary As Shape.Mesh = CType(New PrimitivesLib.ImportPLY(WritePlyBinary("b" & bigEndian.ToString & ".ply", bigEndian)).Shape, Shape.Mesh)
            ' Exact equality holds because every vertex value is exact in both text and float
            ' form.
            Assert.Equal(ascii.GetArrayVerticesNative, binary.GetArrayVerticesNative)
            Assert.Equal(ascii.PoligonsCount, binary.PoligonsCount)
        Next
    End Sub

    <Fact>
    Public Sub PlyReaderRefusesWhatItsHeaderChecksFind()
        ' This body has four vertex rows and two triangles. It makes every case fail only on its
        ' header, except the last case, which damages one row.
        Dim vertexRows As String = "0 0 0 " & vbLf & "1 0 0 " & vbLf & "1 1 0 " & vbLf & "0 1 0 " & vbLf & "3 0 1 2" & vbLf & "3 0 2 3" & vbLf
        ' Each key is a file's text and each value is a piece of the message expected. The cases
        ' are a wrong magic word, a header cut off before end_header, an unknown format, a
        ' range_grid element, and a vertex row with two values for three properties.
        Dim cases As New Dictionary(Of String, String) From {
            {"plx" & vbLf & "format ascii 1.0" & vbLf & PlyHeader & vertexRows, "File format error!"},
            {"ply" & vbLf & "format ascii 1.0" & vbLf & "element vertex 4" & vbLf & "property float x" & vbLf, "File format error!"},
            {"ply" & vbLf & "format ebcdic 1.0" & vbLf & PlyHeader & vertexRows, "File format not supported!"},
            {"ply" & vbLf & "format ascii 1.0" & vbLf & "element range_grid 4" & vbLf & "end_header" & vbLf, "Range Grid not supported!"},
            {"ply" & vbLf & "format ascii 1.0" & vbLf & PlyHeader & vertexRows.Replace("1 1 0 ", "1 1 "), "Properties mismatch"}}
        ' The counter gives each case its own file name.
        Dim n As Integer
        For Each pair As KeyValuePair(Of String, String) In cases
            n += 1
            Dim fileName As String = WriteText("bad" & n & ".ply", pair.Key)
            ' ThrowsAny accepts any exception type, so only the message is checked.
            Dim ex As System.Exception = Assert.ThrowsAny(Of System.Exception)(Function() New PrimitivesLib.ImportPLY(fileName))
            Assert.Contains(pair.Value, ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub PlyRowsWithoutATrailingSpaceReadAsThoseWithOne()
        Dim ascii As Shape.Mesh = CType(New PrimitivesLib.ImportPLY(WritePlyAscii("a.ply")).Shape, Shape.Mesh)
        ' Removes the space before each line feed. The face rows have no such space, so only the
        ' vertex rows change.
        Dim plain As String = WriteText("plain.ply", System.IO.File.ReadAllText(Path.Combine(folder, "a.ply")).Replace(" " & vbLf, vbLf))
        Dim mesh As Shape.Mesh = CType(New PrimitivesLib.ImportPLY(plain).Shape, Shape.Mesh)
        Assert.Equal(ascii.GetArrayVerticesNative, mesh.GetArrayVerticesNative)
        Assert.Equal(ascii.PoligonsCount, mesh.PoligonsCount)
    End Sub

    ''' <summary>
    ''' Lines are joined with CR LF. The wrap test's included file uses bare LF instead, so both
    ''' line endings get read.
    ''' </summary>
    Private Function WritePbrt(ByVal name As String, ByVal ParamArray lines() As String) As String
        Return WriteText(name, String.Join(vbCrLf, lines) & vbCrLf)
    End Function

    <Fact>
    Public Sub PbrtSceneTakesThePlaceOfTheProgramsSceneRendersAndIsSavedAndLoaded()
        ' The scene has a camera, a 40 by 30 film, a grey infinite light, a red diffuse triangle
        ' and a gold conductor sphere inside their own attribute blocks.
        Dim fileName As String = WritePbrt("s.pbrt", "LookAt 0 0 5  0 0 0  0 1 0", "Camera ""perspective"" ""float fov"" [45]",
            "Film ""rgb"" ""integer xresolution"" [40] ""integer yresolution"" [30] ""string filename"" ""out.exr""",
            "Integrator ""volpath"" ""integer maxdepth"" [3]", "WorldBegin", "LightSource ""infinite"" ""rgb L"" [0.5 0.5 0.5]",
            "AttributeBegin", "Material ""diffuse"" ""rgb reflectance"" [0.8 0.2 0.2]",
            "Shape ""trianglemesh"" ""point3 P"" [-1 -1 0 1 -1 0 0 1 0] ""integer indices"" [0 1 2]", "AttributeEnd",
            "AttributeBegin", "Translate 1 0 0", "Material ""conductor"" ""spectrum eta"" ""metal-Au-eta"" ""spectrum k"" ""metal-Au-k""",
            "Shape ""sphere"" ""float radius"" [0.5]", "AttributeEnd")
        ' What ExecutePlugIn does once its file dialog is answered, and what RunPlugIn does with the scene it gets back.
        Dim old As Scene = form.Scene
        ' Load takes the scene by reference. The NotSame check below shows it puts a new scene in
        ' s.
        Dim s As Scene = old
        Call New PrimitivesLib.ImportPBRT4().Load(fileName, s)
        Assert.NotSame(old, s)
        ' SetScene makes the form show the imported scene and its camera.
        form.SetScene(s)

        Assert.Same(s, form.Scene)
        ' The render size comes from the Film's xresolution and yresolution.
        Assert.Equal(New Point2D(40, 30), s.RTParameters.RenderSize)
        ' Only the triangle and the sphere count as objects; the light source is not among them.
        Assert.Equal(2, s.Objects.Count)
        Assert.Equal({GetType(Material.Diffuse), GetType(Material.Conductor)}, s.Objects.Cast(Of Instance.BaseObject).Select(Function(o) o.Material.GetType))
        Assert.Same(s.Cameras(1), form.Viewport.Camera)
        ' The cast requires the imported render engine to be MultiplexedMLT, and the Low preset
        ' keeps the render short.
        CType(s.RenderEngine, Engine.Render.MultiplexedMLT).Quality = New Engine.Render.MultiplexedMLT.QualityPresetsType(Engine.Render.MultiplexedMLT.QualityPresets.Low)
        ' The red diffuse triangle fills the middle of the image, under a grey sky.
        Dim image As Bitmap = PlugInProgram.Render(form)
        ' Red and green are summed over the 6 by 6 block from pixel 5 to 10 on each axis.
        Dim red, green As Integer
        For x As Integer = 5 To 10
            For y As Integer = 5 To 10
                red += image.GetPixel(x, y).R
                green += image.GetPixel(x, y).G
            Next
        Next
        ' A grey sky gives roughly equal red and green, so a red sum more than 1.2 times the green
        ' shows the 0.8/0.2 diffuse colour.
        Assert.True(red > 1.2 * green)

        ' The round trip must keep both objects and their material types in the same order.
        Dim back As Scene = PlugInProgram.SaveAndLoad(s, folder)
        Assert.Equal(2, back.Objects.Count)
        Assert.Equal({GetType(Material.Diffuse), GetType(Material.Conductor)}, back.Objects.Cast(Of Instance.BaseObject).Select(Function(o) o.Material.GetType))
    End Sub

    <Fact>
    Public Sub PbrtSphereAndDiskKeepTheirScaleThroughSaveAndLoad()
        ' A translated sphere in its own block and a disk at world level, both of radius 0.5.
        Dim fileName As String = WritePbrt("scale.pbrt", "LookAt 0 0 5  0 0 0  0 1 0", "Camera ""perspective"" ""float fov"" [45]", "WorldBegin",
            "AttributeBegin", "Translate 1 0 0", "Shape ""sphere"" ""float radius"" [0.5]", "AttributeEnd", "Shape ""disk"" ""float radius"" [0.5]")
        ' Load replaces s, and SetScene then shows the result.
        Dim s As Scene = form.Scene
        Call New PrimitivesLib.ImportPBRT4().Load(fileName, s)
        form.SetScene(s)
        ' The importer scales the file's units up to the program's, past the 500 that the size limit allows a shape of the default radius 2000.
        Dim scales = Function(sc As Scene) sc.Objects.Cast(Of Instance.BaseObject).Select(Function(o) Math.Round(o.Scale.X, 1)).ToArray
        ' Both objects exceed 500, so the check covers scales past that limit.
        Assert.Equal(2, scales(s).Count(Function(x) x > 500))

        ' Equal arrays show that loading keeps these scales as they were saved.
        Assert.Equal(scales(s), scales(PlugInProgram.SaveAndLoad(s, folder)))
    End Sub

    ''' <summary>
    ''' Passing Nothing lets Load build the scene itself, so this helper leaves the form's scene
    ''' alone.
    ''' </summary>
    Private Function ImportPbrt(ByVal name As String, ByVal ParamArray lines() As String) As Instance.BaseObject()
        Dim s As Scene = Nothing
        Call New PrimitivesLib.ImportPBRT4().Load(WritePbrt(name, lines), s)
        Return s.Objects.Cast(Of Instance.BaseObject).ToArray
    End Function

    <Fact>
    Public Sub PbrtMaterialAndReverseOrientationHoldUntilTheEndOfTheirBlock()
        ' Diffuse is set at world level. The first block adds an area light, the second switches
        ' to conductor and reverses orientation for two spheres, and the last sphere comes after
        ' both blocks have ended.
        Dim objects As Instance.BaseObject() = ImportPbrt("block.pbrt", "WorldBegin", "LightSource ""point"" ""rgb I"" [1 1 1]", "Material ""diffuse""",
            "AttributeBegin", "AreaLightSource ""diffuse"" ""rgb L"" [1 1 1]", "Shape ""sphere""", "AttributeEnd",
            "AttributeBegin", "Material ""conductor""", "ReverseOrientation", "Shape ""sphere""", "Shape ""sphere""", "AttributeEnd", "Shape ""sphere""")
        ' The area-lit sphere gets BlinnOrenNayar, both spheres in the second block get Conductor,
        ' and the sphere after the blocks is Diffuse again.
        Assert.Equal({GetType(Material.BlinnOrenNayar), GetType(Material.Conductor), GetType(Material.Conductor), GetType(Material.Diffuse)}, objects.Select(Function(o) o.Material.GetType))
        ' Only the two spheres inside the ReverseOrientation block have inverted normals.
        Assert.Equal({False, True, True, False}, objects.Select(Function(o) CType(o.Shape, Shape.Primitive.SpherePerfect).InvertNormal))
    End Sub

    <Fact>
    Public Sub PbrtNumberListsWrappedAcrossLinesKeepTheirNumbers()
        ' The included file has bare line feeds; the list lines have no spaces at their ends.
        WriteText("wrap.pbrt", "Shape ""trianglemesh"" ""point3 P"" [0 0 2" & vbLf & "2 0 2" & vbLf & "0 2 2]" & vbLf & """integer indices"" [0 1 2]" & vbLf)
        ' The first list wraps over CR LF lines. The second comes from the LF file, named by its
        ' bare file name in the same folder.
        Dim objects As Instance.BaseObject() = ImportPbrt("wrapped.pbrt", "WorldBegin", "Shape ""trianglemesh"" ""point3 P"" [0 0 0", "1 0 0", "0 1 0]", """integer indices"" [0 1 2]",
            "Include ""wrap.pbrt""")
        ' Each mesh's first three vertices must be the numbers of its own wrapped list.
        Assert.Equal({New Point3D(0, 0, 0), New Point3D(1, 0, 0), New Point3D(0, 1, 0)}, CType(objects(0).Shape, Shape.Mesh).GetArrayVerticesNative.Take(3))
        Assert.Equal({New Point3D(0, 0, 2), New Point3D(2, 0, 2), New Point3D(0, 2, 2)}, CType(objects(1).Shape, Shape.Mesh).GetArrayVerticesNative.Take(3))
    End Sub

    <Fact>
    Public Sub PbrtRotateWithADecimalAngleReadsAlikeUnderACommaCulture()
        ' Each call imports the file again and returns the rotation matrix as text.
        Dim rotated = Function() ImportPbrt("rotate.pbrt", "WorldBegin", "Rotate 30.5 0 0 1", "Shape ""sphere""").Single.ExtraMatrix.ToString
        ' The reference reading is taken under the thread's current culture.
        Dim expected As String = rotated()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as its decimal separator, so reading "30.5" by the current culture
        ' would give a different angle.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(expected, rotated())
        Finally
            ' Restores the thread's culture even if the assert fails, so later tests run under the
            ' culture they started with.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub PbrtBilinearPatchesCoverTheirQuadsAndFollowTheFilesIndices()
        ' Corners in the order p00, p10, p01, p11; the second mesh has two patches sharing an edge.
        Dim objects As Instance.BaseObject() = ImportPbrt("bilinear.pbrt", "WorldBegin", "Shape ""bilinearmesh"" ""point3 P"" [0 0 0 1 0 0 0 1 0 1 1 0]",
            "Shape ""bilinearmesh"" ""point3 P"" [0 0 0 1 0 0 2 0 0 0 1 0 1 1 0 2 1 0] ""integer indices"" [0 1 3 4 1 2 4 5]")
        ' Take keeps only the PoligonsCount polygons of the mesh and renders each one as its index
        ' text.
        Dim triangles = Function(o As Instance.BaseObject) CType(o.Shape, Shape.Mesh).GetPoligons.Take(CType(o.Shape, Shape.Mesh).PoligonsCount).Select(Function(p) p.ToString)
        ' Without indices the corners are p00 = 0, p10 = 1, p01 = 2 and p11 = 3. The quad splits
        ' along the diagonal from 0 to 3 into 0 1 3 and 0 3 2.
        Assert.Equal({"0 1 3", "0 3 2"}, triangles(objects(0)))
        ' A patch a b c d becomes a b d and a d c. So indices 0 1 3 4 give 0 1 4 and 0 4 3, and 1
        ' 2 4 5 give 1 2 5 and 1 5 4.
        Assert.Equal({"0 1 4", "0 4 3", "1 2 5", "1 5 4"}, triangles(objects(1)))
    End Sub

    <Fact>
    Public Sub Pbrt4SettingsFormTurnsOnTheInstancesTheImporterPlaces()
        ' Every shape sits inside an ObjectBegin definition. "tri" is placed twice inside blocks,
        ' and "two", holding a sphere and a triangle, is placed once at world level.
        Dim fileName As String = WritePbrt("i.pbrt", "Camera ""perspective"" ""float fov"" [45]", "WorldBegin",
            "ObjectBegin ""tri""", "Material ""diffuse"" ""rgb reflectance"" [0.8 0.2 0.2]",
            "Shape ""trianglemesh"" ""point3 P"" [0 0 0 1 0 0 0 1 0] ""integer indices"" [0 1 2]", "ObjectEnd",
            "AttributeBegin", "Translate 2 0 0", "ObjectInstance ""tri""", "AttributeEnd",
            "AttributeBegin", "Translate -2 0 0", "ObjectInstance ""tri""", "AttributeEnd",
            "ObjectBegin ""two""", "Shape ""sphere""", "Shape ""trianglemesh"" ""point3 P"" [0 0 0 1 0 0 0 1 0] ""integer indices"" [0 1 2]", "ObjectEnd",
            "ObjectInstance ""two""")
        ' This is the "PBRT4 Settings" entry under the main menu's "Plug-ins" entry.
        Dim settings As ToolStripItem = form.MainMenuStrip.Items.Cast(Of ToolStripItem).OfType(Of ToolStripMenuItem).Single(Function(m) m.Text = "Plug-ins").DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = "PBRT4 Settings")
        Try
            ' The same file is imported with the Instances box cleared and then set.
            For Each instances As Boolean In {False, True}
                AnswerPbrt4Settings(settings, instances)
                Dim s As Scene = form.Scene
                ' Each pass starts from the form's scene, which Load replaces.
                Call New PrimitivesLib.ImportPBRT4().Load(fileName, s)
                ' Both shapes of the definition without blocks of their own are placed.
                Assert.Equal(If(instances, 4, 0), s.Objects.Count)
            Next
        Finally
            ' Clears the box again even after a failure, so later imports run without instances.
            AnswerPbrt4Settings(settings, False)
        End Try
    End Sub

    ''' <summary> Picks the menu entry; when its modal settings form shows, sets the Instances box and closes it. </summary>
    Private Shared Sub AnswerPbrt4Settings(ByVal menuItem As ToolStripItem, ByVal instances As Boolean)
        ' Set inside the Tick handler; the assert below uses it to prove the settings form was
        ' found.
        Dim answered As Boolean
        ' Tick runs on the UI thread while the modal form's message loop is running, so the
        ' handler can reach the form opened by the click.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each open As Form In Application.OpenForms
                                           If TypeOf open Is PrimitivesLib.frmPBRT4 Then
                                               CType(open.Controls.Find("chkInstances", True)(0), CheckBox).Checked = instances
                                               answered = True
                                               open.Close()
                                               Exit For
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            ' The settings form is modal, so PerformClick returns only after the timer's handler
            ' has closed it.
            menuItem.PerformClick()
        End Using
        ' Fails the test if the settings form never appeared.
        Assert.True(answered)
    End Sub

    <Fact>
    Public Sub ObjWithMtlAddsItsObjectsAndMaterialsToTheScene()
        ' Defines red and blue; blue also has a dissolve of 0.5.
        WriteText("t.mtl", "newmtl red" & vbLf & "Kd 1 0 0" & vbLf & "newmtl blue" & vbLf & "Kd 0 0 1" & vbLf & "d 0.5" & vbLf)
        ' Quad has four vertices, texture and normal indices, and one red face. Tri adds vertices
        ' 5 to 7: its blue face reaches them with relative indices -3 -2 -1, and its red face uses
        ' 5 7 6.
        Dim fileName As String = WriteText("t.obj", "mtllib t.mtl" & vbLf & "o Quad" & vbLf &
            "v 0 0 0" & vbLf & "v 1 0 0" & vbLf & "v 1 1 0" & vbLf & "v 0 1 0" & vbLf & "vt 0 0" & vbLf & "vt 1 0" & vbLf & "vt 1 1" & vbLf & "vt 0 1" & vbLf & "vn 0 0 1" & vbLf &
            "usemtl red" & vbLf & "f 1/1/1 2/2/1 3/3/1 4/4/1" & vbLf &
            "o Tri" & vbLf & "v 0 0 1" & vbLf & "v 1 0 1" & vbLf & "v 0 1 1" & vbLf &
            "usemtl blue" & vbLf & "f -3 -2 -1" & vbLf & "usemtl red" & vbLf & "f 5 7 6" & vbLf)
        ' The count is taken first because the scene already holds materials.
        Dim materials As Integer = form.Scene.Materials.Count
        Call New PrimitivesLib.ImportOBJ().Load(fileName, form.Scene.Objects, form.Scene.Materials)

        ' Red and blue are the only two additions.
        Assert.Equal(2, form.Scene.Materials.Count - materials)
        Dim quad As Instance.BaseObject = form.Scene.Objects.Cast(Of Instance.BaseObject).Single(Function(o) o.Name = "Quad")
        Dim tri As Instance.BaseObject = form.Scene.Objects.Cast(Of Instance.BaseObject).Single(Function(o) o.Name = "Tri")
        Dim quadMesh As Shape.Mesh = CType(quad.Shape, Shape.Mesh)
        Assert.Equal(4, quadMesh.VerticesCount)
        ' The single quad face becomes two polygons.
        Assert.Equal(2, quadMesh.PoligonsCount)
        ' The Tri object holds only the vertices its faces use, and one group per material.
        Assert.Equal(3, CType(tri.Shape, Shape.Mesh).VerticesCount)
        Dim groups As Dictionary(Of String, Shape.MeshGroup) = CType(tri.Shape, Shape.Mesh).MeshGroups.Cast(Of Shape.MeshGroup).ToDictionary(Function(g) g.Name)
        ' Polygon 0 is the blue face, which comes first in the file, and polygon 1 is the red
        ' face.
        Assert.Equal({0}, groups("blue").PoligonIndices)
        Assert.Equal({1}, groups("red").PoligonIndices)
        Assert.Equal(New Color.ColorF(0, 0, 1), CType(groups("blue").Material, Material.BlinnOrenNayar).ColorMap.NodeValue)
        ' The dissolve of 0.5 becomes the opacity map's intensity.
        Assert.Equal(0.5F, CType(groups("blue").Material, Material.BlinnOrenNayar).OpacityMap.Intensity)

        Dim back As Scene = PlugInProgram.SaveAndLoad(form.Scene, folder)
        Dim backTri As Shape.Mesh = CType(back.Objects.Cast(Of Instance.BaseObject).Single(Function(o) o.Name = "Tri").Shape, Shape.Mesh)
        ' Both material groups of Tri come back after loading.
        Assert.Equal(2, backTri.MeshGroups.Count)
        Assert.Equal(New Color.ColorF(0, 0, 1), CType(backTri.MeshGroups.Cast(Of Shape.MeshGroup).Single(Function(g) g.Name = "blue").Material, Material.BlinnOrenNayar).ColorMap.NodeValue)
    End Sub

    <Fact>
    Public Sub NurbsFromPtsAndPlaneNurbsAreSavedAndLoaded()
        ' Sixteen points make one bicubic patch, scaled by 500 and centred.
        Dim points As New Text.StringBuilder
        ' A 4 by 4 grid with i and j from 0 to 3 and z = (i·j) mod 2, which is 1 only where both i
        ' and j are odd.
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                points.Append(i & " " & j & " " & ((i * j) Mod 2) & vbCrLf)
            Next
        Next
        Dim nurbs As New PrimitivesLib.ImportNurbs(4, WriteText("n.pts", points.ToString))
        ' The points span 3 by 3 by 1, and 500 times that is 1500 by 1500 by 500. XMin is -750,
        ' half of 1500, because the patch is centred.
        Assert.Equal(New Point3D(1500, 1500, 500), nurbs.Shape.BoundNative.Size)
        Assert.Equal(-750.0F, nurbs.Shape.BoundNative.XMin)
        Dim plane As New PrimitivesLib.PlaneNurbs(4)
        Dim firstSize As Point3D = plane.Shape.BoundNative.Size
        plane.Seed = 42
        ' A new Seed builds a different plane, so its bounds change.
        Assert.NotEqual(firstSize, plane.Shape.BoundNative.Size)
        form.Scene.AllInstances.Add(CType(nurbs, Instance.BaseInstance), "")
        form.Scene.AllInstances.Add(CType(plane, Instance.BaseInstance), "")

        Dim back As Scene = PlugInProgram.SaveAndLoad(form.Scene, folder)
        Dim backNurbs As PrimitivesLib.ImportNurbs = back.AllInstances.OfType(Of PrimitivesLib.ImportNurbs).Single
        Assert.Equal(nurbs.FileName, backNurbs.FileName)
        Assert.Equal(nurbs.Shape.BoundNative.Size, backNurbs.Shape.BoundNative.Size)
        Dim backPlane As PrimitivesLib.PlaneNurbs = back.AllInstances.OfType(Of PrimitivesLib.PlaneNurbs).Single
        ' The seed is saved and loaded, and the rebuilt plane matches the saved one in size.
        Assert.Equal(42, backPlane.Seed)
        Assert.Equal(plane.Shape.BoundNative.Size, backPlane.Shape.BoundNative.Size)
    End Sub

    <Fact>
    Public Sub MeshInstancePutsACopyOfOneShapeOnEachVertexOfAnother()
        ' The PLY quad from the helper supplies four vertices for the copies.
        Dim ply As New PrimitivesLib.ImportPLY(WritePlyAscii("quad.ply"))
        Dim ball As New Instance.Object.Sphere
        form.Scene.AllInstances.Add(CType(ply, Instance.BaseInstance), "")
        form.Scene.AllInstances.Add(CType(ball, Instance.BaseInstance), "")
        Dim copies As New PrimitivesLib.MeshInstance
        ' ShapeMesh gives the vertices; ShapeInstance is the shape copied onto each one.
        copies.ShapeMesh = ply.Shape
        copies.ShapeInstance = ball.Shape
        form.Scene.AllInstances.Add(CType(copies, Instance.BaseInstance), "")

        ' Four vertices times the ball's polygons is the polygon count of the copies.
        Assert.Equal(4 * CType(ball.Shape, Shape.Mesh).PoligonsCount, CType(copies.Shape, Shape.Mesh).PoligonsCount)
        ' A perfect sphere is not a mesh, so assigning it as ShapeMesh throws ShapeNotMesh.
        Assert.Throws(Of PrimitivesLib.MeshInstance.ShapeNotMesh)(Sub() copies.ShapeMesh = New Shape.Primitive.SpherePerfect)

        Dim back As PrimitivesLib.MeshInstance = PlugInProgram.SaveAndLoad(form.Scene, folder).AllInstances.OfType(Of PrimitivesLib.MeshInstance).Single
        ' The loaded link points at the PLY importer's shape type, not at a plain mesh.
        Assert.IsType(Of PrimitivesLib.Shape.ImportPLY)(back.ShapeMesh)
        Assert.Equal(CType(copies.Shape, Shape.Mesh).PoligonsCount, CType(back.Shape, Shape.Mesh).PoligonsCount)
    End Sub

    <Fact>
    Public Sub MeshInstanceKeepsItsScaleThroughSaveAndLoad()
        ' Wraps the rows in the NO2 object, vertex and polygon tags; each "|" becomes a CR LF line
        ' break.
        Dim no2 = Function(name As String, rows As String) WriteText(name, ("<OBJECTS>|<OBJECT>|<VERTEX>|" & rows & "|</POLIGON>|</OBJECT>|</OBJECTS>|").Replace("|", vbCrLf))
        ' A box of eight corners from 0 to 100 with two quads, its bottom and its top.
        Dim box As New CompatibilityLib.ImportNO2(no2("box.NS2", "V 0 0 0|V 100 0 0|V 100 100 0|V 0 100 0|V 0 0 100|V 100 0 100|V 100 100 100|V 0 100 100|</VERTEX>|<POLIGON>|P4 0 1 2 3|P4 4 5 6 7"))
        ' A tetrahedron of edge 10 with four triangles.
        Dim tetra As New CompatibilityLib.ImportNO2(no2("tetra.NO2", "V 0 0 0|V 10 0 0|V 0 10 0|V 0 0 10|</VERTEX>|<POLIGON>|P3 0 1 2|P3 0 1 3|P3 0 2 3|P3 1 2 3"))
        Dim copies As New PrimitivesLib.MeshInstance With {.ShapeMesh = box.Shape, .ShapeInstance = tetra.Shape, .Scale = New Point3D(1, 1, 1)}
        ' All three are added so the instance's links to both shapes are saved with the scene.
        For Each o As Instance.BaseInstance In {box, tetra, copies}
            form.Scene.AllInstances.Add(o, "")
        Next

        ' The box mesh is linked as the scene loads, before it is built: the copies came back at a tenth of their size.
        Dim back As PrimitivesLib.MeshInstance = PlugInProgram.SaveAndLoad(form.Scene, folder).AllInstances.OfType(Of PrimitivesLib.MeshInstance).Single
        ' Scale and Size are compared together, so a change in either one fails the test.
        Assert.Equal({copies.Scale, copies.Size}, {back.Scale, back.Size})
    End Sub
End Class
