Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Shader nodes as the program joins them: a node's output connection linked into a material's map
''' (Map.InConnectionLinked) or into Scene.EnvironmentMap, evaluated by the map for each shaded point and
''' rendered with the main window's Render; the connection editor's NodeDialog; the graph in scene files.
''' </summary>
Public Class NodeTests

    Private Shared Function TempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belsazo-nodes-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary> RayPoint > P3DToTextureObjSpace > XYZ2UV (planar) > Bitmap paints a left-red, right-blue image on the ball. </summary>
    <Fact>
    Public Sub BitmapThroughXYZ2UVPaintsTheTextureOnTheObject()
        Dim folder As String = TempFolder()
        Try
            Dim file As String = Path.Combine(folder, "halves.png")
            Using image As New Bitmap(8, 8)
                For y As Integer = 0 To 7
                    For x As Integer = 0 To 7
                        image.SetPixel(x, y, If(x < 4, System.Drawing.Color.Red, System.Drawing.Color.Blue))
                    Next
                Next
                image.Save(file, Imaging.ImageFormat.Png)
            End Using
            Dim point As New Node.RayPoint
            Dim textureSpace As New Node.P3DToTextureObjSpace
            textureSpace.In_P.LinkedConnection = point.Out_P
            Dim uv As New Node.XYZ2UV With {.MappingType = Node.XYZ2UV.MappingEnum.Planar}
            uv.In_Point3D.LinkedConnection = textureSpace.Out_P
            Dim texture As New Node.Bitmap With {.FileName = file}
            texture.In_Point.LinkedConnection = uv.Out_PointF2D
            Dim m As New Material.Diffuse
            m.ColorMap.InConnectionLinked = texture.OutConnections("Color")

            Dim rendered As Bitmap = RenderBall(m)
            Dim left As Double() = Mean(rendered, 5, 6, 2, 4), right As Double() = Mean(rendered, 9, 6, 2, 4)
            Assert.True(left(0) > 10 AndAlso left(0) > 5 * left(2), String.Join(",", left))
            Assert.True(right(2) > 10 AndAlso right(2) > 5 * right(0), String.Join(",", right))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary> BlendTwoColors linked into the environment: the background is its mix, a quarter red and three quarters blue. </summary>
    <Fact>
    Public Sub BlendTwoColorsMixesItsInputsInTheEnvironment()
        Dim form As App.MainForm = StartProgram()
        Dim blend As New Node.BlendTwoColors
        blend.In_Color1.SetValue(New Color.ColorF(1, 0, 0))
        blend.In_Color2.SetValue(New Color.ColorF(0, 0, 1))
        blend.In_Blender.SetValue(0.25F)
        form.Scene.EnvironmentMap.InConnectionLinked = blend.Out_Color
        Dim sky As Double() = Background(RenderBall(Diffuse(Color.ColorF.One), form:=form))
        Assert.InRange(sky(0), 60, 68)
        Assert.InRange(sky(1), 0, 2)
        Assert.InRange(sky(2), 187, 195)
    End Sub

    ''' <summary> The number and colour nodes: (0.5, 1, 0.2) times the grey of BlendTwoSingles(0.2, 1, 0.5) = 0.6. </summary>
    <Fact>
    Public Sub ArithmeticNodesComputeTheirValues()
        Dim singles As New Node.BlendTwoSingles
        singles.In_Single1.SetValue(0.2F)
        singles.In_Single2.SetValue(1.0F)
        singles.In_Blender.SetValue(0.5F)
        Dim grey As New Node.SingleToColor
        grey.In_Single.LinkedConnection = singles.Out_Single
        Dim product As New Node.MulTwoColors
        product.In_Color1.SetValue(New Color.ColorF(0.5F, 1, 0.2F))
        product.In_Color2.LinkedConnection = grey.Out_Color
        Dim m As New Material.Diffuse
        m.ColorMap.InConnectionLinked = product.Out_Color
        Dim c As Color.ColorF = m.ColorMap.Get_Value(New RenderSession)
        Assert.Equal(0.3F, c.R, 5)
        Assert.Equal(0.6F, c.G, 5)
        Assert.Equal(0.12F, c.B, 5)

        ' ColorToSingle takes the mean of a colour; SingleToSingleUnit clamps to 0..1 and may invert.
        Dim mean As New Node.ColorToSingle With {.ConvertType = Node.ColorToSingle.ConvertEnum.Saturation}
        mean.In_Color.LinkedConnection = product.Out_Color
        Dim unit As New Node.SingleToSingleUnit With {.Invert = True}
        unit.In_Single.LinkedConnection = mean.Out_Single
        Dim amount As New Map.Single
        amount.InConnectionLinked = unit.Out_Single
        Assert.Equal(1 - 0.34F, amount.Get_Value(New RenderSession), 5)
    End Sub

    ''' <summary> The ray nodes: the view direction reflected about the normal, added to the hit point. </summary>
    <Fact>
    Public Sub RayNodesComputeTheReflectedRay()
        Dim reflect As New Node.ReflectRay
        reflect.In_N.LinkedConnection = New Node.RayNormal().Out_N
        reflect.In_V.LinkedConnection = New Node.RayDirection().Out_P
        Dim sum As New Node.SumTwoPoint3D
        sum.In_Point3D1.LinkedConnection = New Node.RayPoint().Out_P
        sum.In_Point3D2.LinkedConnection = reflect.Out_R
        Dim map As New Map.Point3D
        map.InConnectionLinked = sum.Out_Point3D
        Dim rs As New RenderSession With {.P = New Point3D(10, 20, 30), .N = New Point3D(0, 0, 2), .V = New Point3D(3, 0, -3)}
        Dim r As Point3D = map.Get_Value(rs)
        Assert.Equal(10 + 0.70711F, r.X, 4)
        Assert.Equal(20.0F, r.Y, 4)
        Assert.Equal(30 + 0.70711F, r.Z, 4)
    End Sub

    ''' <summary>
    ''' Blackbody and Spectrum give a colour map the colour of their spectrum: a low temperature and a
    ''' spectrum that rises to the long waves are red, a high temperature is blue.
    ''' </summary>
    <Fact>
    Public Sub SpectralNodesGiveTheColourOfTheirSpectrum()
        Dim warm As New Node.Blackbody With {.iy = New BlackbodySpectrum(1800)}
        Dim c As Double() = Ball(RenderBall(Diffuse(warm.Out_Color), physical:=True))
        Assert.True(c(0) > 2 * c(2), "1800 K " & String.Join(",", c))
        Dim hot As New Node.Blackbody With {.iy = New BlackbodySpectrum(20000)}
        c = Ball(RenderBall(Diffuse(hot.Out_Color), physical:=True))
        Assert.True(c(2) > 1.3 * c(0), "20000 K " & String.Join(",", c))
        Dim spectrum As New Node.Spectrum With {.iz = PiecewiseLinearSpectrum.FromInterleaved({400, 0.05F, 570, 0.05F, 610, 0.9F, 700, 0.9F}, False)}
        c = Ball(RenderBall(Diffuse(spectrum.Out_Color), physical:=True))
        Assert.True(c(0) > 2 * c(2) AndAlso c(0) > 2 * c(1), "spectrum " & String.Join(",", c))
    End Sub

    Private Shared Function Diffuse(ByVal colour As Node.Connection.Color) As Material.Diffuse
        Dim m As New Material.Diffuse
        m.ColorMap.InConnectionLinked = colour
        Return m
    End Function

    Private Shared Function Diffuse(ByVal colour As Color.ColorF) As Material.Diffuse
        Dim m As New Material.Diffuse
        m.ColorMap.InConnection.SetValue(colour)
        Return m
    End Function

    ''' <summary>
    ''' The connection editor's dialog for a colour map lists the node types with a colour output: the core's
    ''' and those of the shader plug-in in PlugIns; a node with only a number output is not offered.
    ''' </summary>
    <Fact>
    Public Sub NodeDialogListsTheNodesWhoseOutputFits()
                Dim items As New List(Of String)
        Using dlg As New Node.NodeDialog("Shader", GetType(Node.BaseNode), Nothing, New Map.Color().InConnection.GetType)
            dlg.Show()
            Dim libraries As ListView = CType(dlg.Controls.Find("lvwLibraries", True)(0), ListView)
            Dim until As Date = Date.Now.AddSeconds(30)
            Do While Date.Now < until AndAlso Not libraries.Items.Cast(Of ListViewItem).Any(Function(i) CStr(i.Tag).StartsWith("PLUGIN|"))
                Application.DoEvents()
            Loop
            Application.DoEvents()
            items.AddRange(libraries.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        End Using
        Assert.Contains(GetType(Node.BlendTwoColors).FullName, items)
        Assert.Contains(GetType(Node.Blackbody).FullName, items)
        Assert.Contains(GetType(Node.Bitmap).FullName, items)
        Assert.Contains("BELSAZO.ShadersLib.SurfaceBitmap", items)
        Assert.DoesNotContain(GetType(Node.ColorToSingle).FullName, items)
        Assert.DoesNotContain(GetType(Node.RayPoint).FullName, items)
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal parent As Control) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso c.Visible Then Return CType(c, T)
            Dim inner As T = Find(Of T)(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The scene's environment and the colour map picked in the shader tree show a Node row in the grid; its "..." opens
    ''' the NodeDialog, where Blackbody is picked, and the row expanded sets the node's temperature to 1500 K: the ball
    ''' renders red-orange.
    ''' </summary>
    <Fact>
    Public Sub NodePickedFromTheGridPaintsTheMaterial()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        ' The scene, shown first, has a Node row in its environment's.
        Dim grid As PropertyGrid = Find(Of PropertyGrid)(form)
        Dim environment As GridItem = GridRow(grid, "EnvironmentMap")
        environment.Expanded = True
        Assert.NotNull(GridRow(environment, "Node"))

        Dim m As New Material.Diffuse With {.Name = "Glow"}
        ' 1500 K gives under 1% of its peak in the visible: the map's intensity brings it up to be seen.
        m.ColorMap.Intensity = 100
        form.Scene.Materials.Add((m), "")
        Dim list As Controls.List.MaterialList = Find(Of Controls.List.MaterialList)(form)
        list.Items.Cast(Of ListViewItem).First(Function(i) CStr(i.Tag) = m.Key).Selected = True
        Raise(list, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Dim tree As TreeView = Find(Of TreeView)(Find(Of Controls.Tree.ShaderTree)(form))
        Dim mapItem As TreeNode = tree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = m.ColorMap.Name)
        Raise(tree, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(mapItem, MouseButtons.Left, 1, 0, 0))
        Assert.Same(m.ColorMap, grid.SelectedObject)

        Dim nodeRow As GridItem = GridRow(grid, "Node")
        nodeRow.Select()
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick, Sub()
                                    Dim dlg As Form = Application.OpenForms.OfType(Of Node.NodeDialog).FirstOrDefault
                                    If dlg Is Nothing Then Return
                                    Dim found As ListViewItem = CType(dlg.Controls.Find("lvwLibraries", True)(0), ListView).Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text = GetType(Node.Blackbody).FullName)
                                    If found Is Nothing Then Return
                                    answer.Stop()
                                    found.Selected = True
                                    CType(dlg.Controls.Find("cmdOk", True)(0), Button).PerformClick()
                                End Sub
        answer.Start()
        Find(Of Button)(grid).PerformClick()
        answer.Dispose()
        Assert.IsType(Of Node.Blackbody)(m.ColorMap.InConnectionLinked.Node)

        nodeRow.Expanded = True
        GridRow(nodeRow, "iy").Select()
        Dim text As TextBox = Find(Of TextBox)(grid)
        text.Text = "1500"
        ' The Enter key goes up from the box to the grid, which sets the value.
        GetType(TextBox).GetMethod("ProcessDialogKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(text, {Keys.Enter})
        ' Picked again, the row shows the temperature the node now has.
        GridRow(nodeRow, "Name").Select()
        GridRow(nodeRow, "iy").Select()
        Assert.Equal("1500", Find(Of TextBox)(grid).Text)

        Dim sphere As New Instance.Object.Sphere(16, 5000)
        form.Scene.Objects.Add((sphere), "")
        sphere.Material = m
        Dim c As Double() = Ball(PlugInProgram.Render(form))
        Assert.True(c(0) > 10 AndAlso c(0) > 4 * c(1) AndAlso c(1) >= c(2), String.Join(",", c))
    End Sub

    ''' <summary> A graph linked into a material's map is saved with the scene and loaded back linked, with its settings. </summary>
    <Fact>
    Public Sub GraphSurvivesSaveAndLoad()
                Dim form As App.MainForm = StartProgram()
        Dim blend As New Node.BlendTwoColors
        blend.In_Color1.SetValue(New Color.ColorF(1, 0, 0))
        blend.In_Blender.SetValue(0.25F)
        Dim body As New Node.Blackbody With {.iy = New BlackbodySpectrum(2500)}
        blend.In_Color2.LinkedConnection = body.Out_Color
        Dim m As New Material.Diffuse
        m.Name = "Painted"
        m.ColorMap.InConnectionLinked = blend.Out_Color
        Dim ball As New Instance.Object.Sphere(16, 5000)
        form.Scene.Objects.Add((ball), "")
        form.Scene.Materials.Add((m), "")
        ball.Material = m

        Dim folder As String = TempFolder()
        Try
            Dim file As String = Path.Combine(folder, "graph.nxs")
            form.Scene.Save(file)
            Dim loaded As Scene = CType(New Scene().Load(file), Scene)
            Dim painted As Material.Diffuse = loaded.Materials.OfType(Of Material.Diffuse).Single(Function(x) x.Name = "Painted")
            Dim loadedBlend As Node.BlendTwoColors = Assert.IsType(Of Node.BlendTwoColors)(painted.ColorMap.InConnectionLinked.Node)
            Assert.Equal(0.25F, loadedBlend.In_Blender.Value)
            Assert.Equal("1 0 0", loadedBlend.In_Color1.Value.ToString)
            Dim loadedBody As Node.Blackbody = Assert.IsType(Of Node.Blackbody)(loadedBlend.In_Color2.LinkedConnection.Node)
            Assert.Equal("2500", loadedBody.iy.ToString)
            Assert.Equal(m.ColorMap.Get_Value(New RenderSession), painted.ColorMap.Get_Value(New RenderSession))
            Assert.Same(painted, CType(loaded.Objects(1), Instance.BaseInstance).Material)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
