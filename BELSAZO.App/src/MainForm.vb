Imports System.IO
Imports System.Reflection
Imports BELSAZO.Instance

''' <summary>
''' The program's main window: a scene with a camera and a light, the viewport that draws it, the
''' property grid on the selection, the material list, the shader tree, the timeline and the menus
''' that call what the parts offer.
''' </summary>
Public Class MainForm
    Inherits Form

    Private WithEvents m_Scene As Scene
    Private WithEvents m_Viewport As Viewport
    Private WithEvents m_RenderViewport As Viewport
    Private m_Tool As Editing.Action
    Private WithEvents m_MaterialList As New Controls.List.MaterialList With {.Dock = DockStyle.Fill}
    Private WithEvents m_ShaderTree As New Controls.Tree.ShaderTree With {.Dock = DockStyle.Fill}
    Private WithEvents m_TimeLine As New Controls.AniTrackBar With {.Dock = DockStyle.Bottom}
    Private WithEvents m_AniManager As Animation.AniManager = Animation.AniModule.g_AniManager
    Private WithEvents m_Picture As New PictureBox With {.Dock = DockStyle.Fill, .AllowDrop = True}
    Private ReadOnly m_Grid As New PropertyGrid With {.Dock = DockStyle.Fill}
    Private ReadOnly m_Status As New ToolStripStatusLabel("Ready")
    Private ReadOnly m_Wireframe As New ToolStripMenuItem("Wireframe") With {.CheckOnClick = True}
    Private ReadOnly m_Actions As New ToolStripMenuItem("Actions")
    Private ReadOnly m_PlugIns As New ToolStripMenuItem("Plug-ins")
    Private ReadOnly m_PlugInsRender As New List(Of iPlugInRender)

    <STAThread>
    Public Shared Sub Main()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolvePlugIn
        Application.EnableVisualStyles()
        Application.Run(New MainForm)
    End Sub

    ''' <summary> Plug-ins are loaded from PlugIns with LoadFile; what they reference is looked for there too. </summary>
    Public Shared Function ResolvePlugIn(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        Dim fileName As String = Path.Combine(Application.StartupPath, "PlugIns", New AssemblyName(e.Name).Name & ".dll")
        If System.IO.File.Exists(fileName) Then Return Assembly.LoadFile(fileName)
        Return Nothing
    End Function

    Public Sub New()
        Text = "BELSAZO"
        Size = New Size(1100, 750)
        Dim menu As New MenuStrip
        menu.Items.Add(MenuOf("File", Item("New", AddressOf NewScene), Item("Open...", AddressOf OpenScene),
                              Item("Save...", AddressOf SaveScene), Item("Save element...", AddressOf SaveElement), Item("Save render...", AddressOf SaveRender)))
        menu.Items.Add(MenuOf("Edit", Item("Undo", Sub() UndoStep(False)),
                              Item("Redo", Sub() UndoStep(True)),
                              Item("Delete", Sub() If m_Scene.SelectedItem IsNot Nothing Then m_Scene.Remove(m_Scene.SelectedItem))))
        menu.Items.Add(MenuOf("Add", Item("Object...", Sub() AddElement("Object", GetType(BaseObject))),
                              Item("Camera...", Sub() AddElement("Camera", GetType(BaseCamera), GetType(Camera))),
                              Item("Light...", Sub() AddElement("Light", GetType(BaseLight), GetType(Light))),
                              Item("Material...", Sub() AddElement("Material", GetType(Material.NewMaterial)))))
        Dim tools As ToolStripMenuItem = MenuOf("Tools", Item("Move", Sub() UseTool(New Editing.MoveXY(True))),
                              Item("Rotate", Sub() UseTool(New Editing.RotationXY(True))),
                              Item("Scale", Sub() UseTool(New Editing.ScaleXYZ(True))),
                              Item("Quaternion", Sub() UseTool(New Editing.Quaternion(True))),
                              Item("Zoom", Sub() UseTool(New Editing.Zoom())), m_Actions)
        AddHandler tools.DropDownOpening, AddressOf BuildActions
        menu.Items.Add(tools)
        menu.Items.Add(MenuOf("Render", Item("Render", AddressOf Render), Item("Stop", Sub() m_Scene.StopRendering()),
                              Item("Render animation", AddressOf RenderAnimation), m_Wireframe,
                              Item("Settings...", Sub() m_Grid.SelectedObject = m_Scene.RTParameters),
                              Item("Animation settings...", Sub() m_Grid.SelectedObject = m_Scene.AniRTParameters)))
        Dim autoKey As New ToolStripMenuItem("AutoKey") With {.CheckOnClick = True}
        AddHandler autoKey.Click, Sub() m_AniManager.AutoKey = autoKey.Checked
        ' Play starts once its menu has closed: under Mono no menu opens (for Stop) while a menu's click runs.
        menu.Items.Add(MenuOf("Animation", Item("Play", Sub() BeginInvoke(New MethodInvoker(Sub() m_AniManager.Animate()))), Item("Stop", Sub() m_AniManager.StopAnimation()), autoKey))
        menu.Items.Add(m_PlugIns)
        AddHandler m_Wireframe.Click, Sub() Redraw()
        AddHandler m_Grid.PropertyValueChanged, Sub() Redraw()

        Dim side As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        Dim lists As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        lists.Panel1.Controls.Add(m_MaterialList)
        lists.Panel2.Controls.Add(m_ShaderTree)
        side.Panel1.Controls.Add(lists)
        side.Panel2.Controls.Add(m_Grid)
        Dim main As New SplitContainer With {.Dock = DockStyle.Fill, .SplitterDistance = 750}
        main.Panel1.Controls.Add(m_Picture)
        main.Panel1.Controls.Add(m_TimeLine)
        main.Panel2.Controls.Add(side)
        Dim status As New StatusStrip
        status.Items.Add(m_Status)
        Controls.Add(main)
        Controls.Add(menu)
        Controls.Add(status)
        MainMenuStrip = menu

        LoadPlugIns()
        NewScene()
    End Sub

    ''' <summary> The animation manager outlives the window: let it go. </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_AniManager = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Public ReadOnly Property Scene As Scene
        Get
            Return m_Scene
        End Get
    End Property

    Public ReadOnly Property Viewport As Viewport
        Get
            Return m_Viewport
        End Get
    End Property

    ''' <summary> A menu entry; a mistake its action reports is shown, and the program goes on with its scene. </summary>
    Private Shared Function Item(ByVal text As String, ByVal action As EventHandler) As ToolStripMenuItem
        Return New ToolStripMenuItem(text, Nothing, Sub(sender As Object, e As EventArgs)
                                                        Try
                                                            action(sender, e)
                                                        Catch ex As System.Exception
                                                            ' An action run through reflection reports its own mistake inside.
                                                            MsgBox(If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex).Message)
                                                        End Try
                                                    End Sub)
    End Function

    Private Shared Function MenuOf(ByVal text As String, ByVal ParamArray items() As ToolStripItem) As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem(text)
        menu.DropDownItems.AddRange(items)
        Return menu
    End Function

#Region "Scene"
    Public Sub NewScene()
        Dim s As New Scene
        Dim cam As New Camera
        cam.Position = New Point3D(0, 0, 10000)
        s.Cameras.Add((cam), "")
        Dim light As New Light
        light.Position = New Point3D(5000, 5000, 10000)
        s.Lights.Add((light), "")
        ' The history starts with the new scene: its camera and light are not steps to undo.
        Undo.UndoModule.g_UndoManager.Clear()
        m_AniManager.Clear()
        SetScene(s)
    End Sub

    ''' <summary> Takes up a scene: a new one, one loaded, or one a plug-in put in place of the old. </summary>
    Public Sub SetScene(ByVal s As Scene)
        m_Scene = s
        m_Tool = Nothing
        ' A scene that comes without a camera, as a PBRT file may, is seen through a default one.
        If s.Cameras.Count = 0 Then s.Cameras.Add((New Camera), "")
        ' The old scene's viewport lets the picture go: its scene may be disposed.
        If m_Viewport IsNot Nothing Then m_Viewport.EventControl = Nothing
        m_Viewport = New Viewport(CType(s.Cameras(1), BaseCamera))
        m_Viewport.EventControl = m_Picture
        SizeViewport()
        m_MaterialList.BuildByMaterials(s.Materials)
        m_ShaderTree.BuildByMap(Nothing)
        m_Grid.SelectedObject = s
        Redraw()
    End Sub

    Private Sub SizeViewport()
        Using g As Graphics = m_Picture.CreateGraphics
            m_Viewport.SetScreen(g, 0, 0, False)
        End Using
    End Sub

    Public Sub Redraw()
        If m_Viewport Is Nothing OrElse m_Viewport.Image Is Nothing Then Return
        If m_Wireframe.Checked Then
            m_Viewport.RenderWireframe(m_Scene, System.Drawing.Color.White, False)
        Else
            m_Viewport.RenderScanLine(m_Scene, Viewport.RenderScanLineType.Phong, False, False, False, False, False, False, True)
        End If
    End Sub

    Private Sub OpenScene()
        Using dlg As New OpenFileDialog With {.Filter = "Scene (*.nxs;*.xml)|*.nxs;*.xml"}
            If dlg.ShowDialog = DialogResult.OK Then
                ' Loading registers the file's keys; a file that can't be read gives the scene back its own.
                Dim frame As Single = m_AniManager.Frame
                Dim keys As New Dictionary(Of Single, List(Of Node.Connection.BaseConnection))(m_AniManager.FramedValues)
                m_AniManager.Clear()
                Dim s As Scene
                Try
                    s = New Scene().Load(dlg.FileName)
                Catch
                    m_AniManager.Clear()
                    m_AniManager.Frame = frame
                    For Each key As Single In keys.Keys
                        keys(key).ForEach(Sub(c) m_AniManager.addFrameConnection(c, key))
                    Next
                    Throw
                End Try
                Undo.UndoModule.g_UndoManager.Clear()
                SetScene(s)
            End If
        End Using
    End Sub

    Private Sub SaveScene()
        Using dlg As New SaveFileDialog With {.Filter = "Scene (*.nxs)|*.nxs"}
            If dlg.ShowDialog = DialogResult.OK Then m_Scene.Save(dlg.FileName)
        End Using
    End Sub

    ''' <summary> Saves what the grid shows with its own Save, to the extension ElementDialog lists for its type. </summary>
    Private Sub SaveElement()
        Dim element As Element.BaseElement = TryCast(m_Grid.SelectedObject, Element.BaseElement)
        If element Is Nothing Then Return
        Dim extension As String = If(TypeOf element Is Scene, "nxs", If(TypeOf element Is BaseCamera, "nxc", If(TypeOf element Is BaseLight, "nxl",
                                  If(TypeOf element Is BaseInstance, "nxo", If(TypeOf element Is Material.BaseMaterial, "nxm", "nxh")))))
        Using dlg As New SaveFileDialog With {.Filter = element.GetType.Name & " (*." & extension & ")|*." & extension}
            If dlg.ShowDialog = DialogResult.OK Then element.Save(dlg.FileName)
        End Using
    End Sub

    ''' <summary> Edit > Undo and Redo: the picture and the grid show the model the step leaves. </summary>
    Private Sub UndoStep(ByVal redo As Boolean)
        If redo Then Undo.UndoModule.g_UndoManager.Redo() Else Undo.UndoModule.g_UndoManager.Undo()
        ShowEdit()
    End Sub

    ''' <summary> Adds an element picked in the core's ElementDialog: a type of the core or of PlugIns, or a file. </summary>
    Private Sub AddElement(ByVal label As String, ByVal baseType As Type, Optional ByVal fileType As Type = Nothing)
        Dim elements As Element.BaseElements = If(baseType Is GetType(Material.NewMaterial), CType(m_Scene.Materials, Element.BaseElements), m_Scene.AllInstances)
        ' A file is read by an element of fileType, which the abstract camera and light bases cannot make.
        Using dlg As New ElementDialog(label, baseType, If(fileType, baseType), elements, False, ElementDialog.DialogType.Full, Nothing)
            dlg.ShowDialog()
            If dlg.ReturnElement Is Nothing Then Return
            If TypeOf dlg.ReturnElement Is Material.BaseMaterial Then
                m_Scene.Materials.Add(CType(dlg.ReturnElement, Material.BaseMaterial), "")
            Else
                Dim instance As BaseInstance = CType(dlg.ReturnElement, BaseInstance)
                m_Scene.AllInstances.Add(instance, "")
                ' As Scene.Load does: the scene lists the object's material, renamed only where its name is taken.
                If instance.Material IsNot Nothing AndAlso Not m_Scene.Materials.Contains(instance.Material) Then
                    Dim key As String = instance.Material.Name
                    m_Scene.Materials.Add((instance.Material), key)
                    If key <> instance.Material.Name Then instance.Material.Name = key
                End If
            End If
        End Using
        Redraw()
    End Sub

    Private Sub Scene_onSelection(ByVal item As BaseInstance) Handles m_Scene.onSelection
        m_Grid.SelectedObject = If(item, CObj(m_Scene))
        If m_Tool IsNot Nothing AndAlso item IsNot m_Tool Then m_Tool.InstanceLinked = item
        Redraw()
    End Sub

    Private Sub Scene_onMaterials(ByVal item As Material.BaseMaterial) Handles m_Scene.onAddMaterial, m_Scene.onRemoveMaterial
        ' A scene disposed by a plug-in that puts a new one in its place has no materials left to list.
        If m_Scene.Materials IsNot Nothing Then m_MaterialList.BuildByMaterials(m_Scene.Materials)
    End Sub
#End Region

#Region "Viewport"
    Private Sub Viewport_onRender() Handles m_Viewport.onRender
        m_Picture.Image = m_Viewport.Image
        m_Picture.Refresh()
    End Sub

    Private Sub RenderViewport_onRefreshRTChannel() Handles m_RenderViewport.onRefreshRTChannel
        m_Picture.Image = m_RenderViewport.Image
        m_Picture.Refresh()
    End Sub

    Private Sub Viewport_RefreshViewport() Handles m_Viewport.RefreshViewport, m_ShaderTree.Changed
        Redraw()
    End Sub

    ''' <summary> Playback runs on the window's thread: each step redraws, then handles the clicks that came (Animation > Stop). </summary>
    Private Sub AniManager_onAnimate(ByVal frame As Single) Handles m_AniManager.onAnimate
        Redraw()
        Application.DoEvents()
    End Sub

    Private Sub Viewport_InstanceSelected(ByVal instance As BaseInstance, ByVal instances As List(Of InstanceHitted), ByVal e As MouseEventArgs) Handles m_Viewport.InstanceSelected
        ' A pressed handle of an editing tool leaves the grid on the selection.
        If instance.CanSelect Then m_Grid.SelectedObject = instance
    End Sub

    Private Sub Viewport_NoInstanceSelected(ByVal e As MouseEventArgs) Handles m_Viewport.NoInstanceSelected
        m_Grid.SelectedObject = m_Scene
    End Sub

    Private Sub Picture_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles m_Picture.Resize
        If m_Viewport IsNot Nothing AndAlso m_Picture.Width > 0 AndAlso m_Picture.Height > 0 Then
            SizeViewport()
            Redraw()
        End If
    End Sub

    Private Sub Picture_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles m_Picture.DragEnter, m_Picture.DragOver
        e.Effect = If(e.Data.GetDataPresent(GetType(ListViewItem)), DragDropEffects.Link, DragDropEffects.None)
    End Sub

    ''' <summary> A material dropped from the material list goes on the object under the pointer. </summary>
    Private Sub Picture_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles m_Picture.DragDrop
        Dim point As Point = m_Picture.PointToClient(New Point(e.X, e.Y))
        Dim material As Material.BaseMaterial = m_Scene.Materials(CStr(CType(e.Data.GetData(GetType(ListViewItem)), ListViewItem).Tag))
        Dim hits As List(Of InstanceHitted) = m_Viewport.Camera.HitTest(point.X, point.Y, New Point2D(m_Picture.Width, m_Picture.Height))
        For Each hit As InstanceHitted In hits
            If TypeOf hit.Instance Is Material.IHasMaterial Then
                CType(hit.Instance, Material.IHasMaterial).Material = material
                Exit For
            End If
        Next
        ShowEdit()
    End Sub
#End Region

#Region "Controls"
    Private Sub MaterialList_SelectChanged(ByVal sender As Object, ByVal e As Controls.List.MaterialList.MaterialListMouseClickEventArgs) Handles m_MaterialList.SelectChanged
        ' The tree's build selects its last map; the material picked here is what the grid shows.
        If TypeOf e.SelectionObject Is Material.BaseMaterial Then m_ShaderTree.BuildByMaterial(CType(e.SelectionObject, Material.BaseMaterial))
        m_Grid.SelectedObject = e.SelectionObject
    End Sub

    Private Sub ShaderTree_SelectChanged(ByVal sender As Object, ByVal e As Controls.Tree.ShaderTree.ShaderTreeMouseClickEventArgs) Handles m_ShaderTree.SelectChanged
        m_Grid.SelectedObject = e.SelectionObject
    End Sub
#End Region

#Region "Tools"
    ''' <summary> Puts an editing tool on the selected instance; its handles are editors of the scene. </summary>
    Public Sub UseTool(ByVal tool As Editing.Action)
        ' Taking up a tool is no step to undo: a removed tool can't be made again.
        Dim lock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
        If m_Tool IsNot Nothing Then m_Scene.Remove(m_Tool)
        m_Tool = tool
        ' Each tool declares its own onAction, which also carries its handles' drags.
        Dim onAction As EventInfo = tool.GetType.GetEvent("onAction")
        onAction.AddEventHandler(tool, [Delegate].CreateDelegate(onAction.EventHandlerType, Me, "ShowEdit"))
        tool.InstanceLinked = m_Scene.SelectedItem
        m_Scene.Editors.Add((tool), "")
        Undo.UndoModule.g_UndoManager.UnLockPush(lock)
        Redraw()
    End Sub

    ''' <summary> The picture and the grid show an edit made outside the grid: a tool's drag, an undo step, a dropped material. </summary>
    Private Sub ShowEdit()
        m_Grid.Refresh()
        Redraw()
    End Sub

    ''' <summary> Lists the methods marked CanExecAction of the scene and of the selection's shape. </summary>
    Private Sub BuildActions(ByVal sender As Object, ByVal e As EventArgs)
        m_Actions.DropDownItems.Clear()
        Dim targets As New List(Of Object) From {m_Scene}
        If m_Scene.SelectedItem IsNot Nothing AndAlso m_Scene.SelectedItem.Shape IsNot Nothing Then targets.Add(m_Scene.SelectedItem.Shape)
        For Each target As Object In targets
            For Each method As MethodInfo In target.GetType.GetMethods
                Dim sceneAction As Scene.CanExecAction = CType(Attribute.GetCustomAttribute(method, GetType(Scene.CanExecAction)), Scene.CanExecAction)
                Dim shapeAction As Shape.CanExecAction = CType(Attribute.GetCustomAttribute(method, GetType(Shape.CanExecAction)), Shape.CanExecAction)
                Dim t As Object = target, m As MethodInfo = method
                If sceneAction IsNot Nothing Then
                    m_Actions.DropDownItems.Add(Item(sceneAction.Name, Sub() ExecAction(t, m, sceneAction.Request, sceneAction.Arguments)))
                ElseIf shapeAction IsNot Nothing AndAlso shapeAction.IsEnabled(CType(target, Shape.BaseShape)) Then
                    m_Actions.DropDownItems.Add(Item(shapeAction.Name, Sub() ExecAction(t, m, shapeAction.Request, shapeAction.Arguments)))
                End If
            Next
        Next
    End Sub

    ''' <summary> Asks for the confirmation and the arguments the attribute names, then runs the action. </summary>
    Public Sub ExecAction(ByVal target As Object, ByVal method As MethodInfo, ByVal request As String, ByVal arguments() As String)
        If request <> "" AndAlso MessageBox.Show(request, method.Name, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        Dim values As New List(Of Object)
        Dim parameters() As ParameterInfo = method.GetParameters
        ' Actions that rebuild the selected instance (Transform to mesh) take the scene and the instance first.
        If parameters.Length > 0 AndAlso parameters(0).ParameterType Is GetType(Scene) Then values.AddRange({m_Scene, m_Scene.SelectedItem})
        For Each argument As String In If(arguments, New String() {})
            Dim arg As New Scene.ActionArgument(argument)
            Dim answer As String = InputBox(arg.Name, method.Name, arg.DefaultValue)
            values.Add(Convert.ChangeType(answer, parameters(values.Count).ParameterType, BELSAZO.File.FileManager.EngCultureInfo))
        Next
        ' Optional parameters that the attribute does not name keep their defaults.
        For i As Integer = values.Count To parameters.Length - 1
            values.Add(parameters(i).DefaultValue)
        Next
        method.Invoke(target, values.ToArray)
        Redraw()
    End Sub
#End Region

#Region "Render"
    ''' <summary> Renders with the scene's engine into a viewport sized from RTParameters.RenderSize. </summary>
    Public Sub Render()
        Dim size As Point2D = m_Scene.RTParameters.RenderSize
        m_RenderViewport = New Viewport(m_Viewport.Camera)
        m_RenderViewport.Image = New Bitmap(size.X, size.Y, Imaging.PixelFormat.Format24bppRgb)
        m_RenderViewport.SetScreen(Nothing, size.X, size.Y, False)
        m_Scene.Rendering(m_RenderViewport)
        m_Picture.Image = m_RenderViewport.Image
    End Sub

    ''' <summary> Renders the frames that AniRTParameters describes into its folder and file format. </summary>
    Public Sub RenderAnimation()
        Dim p As Scene.AniRT_Parameters = m_Scene.AniRTParameters
        For frame As Integer = p.FrameStart To p.TotalFrames + 1
            m_AniManager.Animate(CSng((frame - 1) / p.FramesPerSecond.FramesPerSecond))
            Render()
            If m_Scene.RTParameters.RenderEngine Is Nothing Then Exit For
            m_RenderViewport.Save(Path.Combine(p.Folder, "frame" & frame.ToString("0000") & "." & p.FormatFile.ToString.ToLower))
        Next
    End Sub

    Private Sub SaveRender()
        If m_RenderViewport Is Nothing Then Return
        Using dlg As New SaveFileDialog With {.Filter = "Radiance HDR (*.hdr)|*.hdr|Bitmap (*.bmp)|*.bmp"}
            If dlg.ShowDialog = DialogResult.OK Then m_RenderViewport.Save(dlg.FileName)
        End Using
    End Sub

    Private Sub RenderViewport_onSaveRender(ByVal fileName As String) Handles m_RenderViewport.onSaveRender
        For Each plugIn As iPlugInRender In m_PlugInsRender
            plugIn.onSaveRender(fileName)
        Next
    End Sub

    Private Sub Scene_onPrecalcRaytracing(ByVal percentage As Single, ByVal stepDescription As String, ByVal octreeNodes As Integer, ByRef cancel As Boolean) Handles m_Scene.onPrecalcRaytracing
        m_Status.Text = stepDescription & " " & percentage.ToString("0") & "%"
    End Sub

    Private Sub Scene_onRaytracing(ByVal parameters As Scene.RT_Parameters, ByVal percentage As Single, ByRef cancel As Boolean) Handles m_Scene.onRaytracing
        m_Status.Text = "Rendering " & percentage.ToString("0") & "%"
    End Sub

    Private Sub Scene_onEndRaytracing() Handles m_Scene.onEndRaytracing
        m_Status.Text = "Ready"
    End Sub
#End Region

#Region "Plug-ins"
    ''' <summary> Every iPlugInScene in PlugIns gets a menu entry that runs a new one; every iPlugInRender is told of saved renders. </summary>
    Private Sub LoadPlugIns()
        Dim folder As String = Path.Combine(Application.StartupPath, "PlugIns")
        If Not Directory.Exists(folder) Then Return
        For Each fileName As String In Directory.GetFiles(folder, "*.dll")
            For Each t As Type In Assembly.LoadFile(fileName).GetTypes
                If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(iPlugInScene).IsAssignableFrom(t) Then
                    Dim plugIn As iPlugInScene = CType(Activator.CreateInstance(t), iPlugInScene)
                    m_PlugIns.DropDownItems.Add(Item(plugIn.Name, Sub() RunPlugIn(CType(Activator.CreateInstance(t), iPlugInScene))))
                ElseIf t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(iPlugInRender).IsAssignableFrom(t) Then
                    m_PlugInsRender.Add(CType(Activator.CreateInstance(t), iPlugInRender))
                End If
            Next
        Next
    End Sub

    ''' <summary> Runs a plug-in on the scene and acts on its result; a scene it put in place of the old is taken up. </summary>
    Public Sub RunPlugIn(ByVal plugIn As iPlugInScene)
        Dim s As Scene = m_Scene
        Dim result As iPlugInScene.PlugInActionResult = plugIn.ExecutePlugIn(s)
        If s IsNot m_Scene Then
            SetScene(s)
        ElseIf result = iPlugInScene.PlugInActionResult.RefreshScene Then
            m_MaterialList.BuildByMaterials(m_Scene.Materials)
            m_Grid.SelectedObject = m_Scene
            Redraw()
        ElseIf result = iPlugInScene.PlugInActionResult.RefreshInterface Then
            m_Grid.Refresh()
            Redraw()
        End If
    End Sub
#End Region

End Class
