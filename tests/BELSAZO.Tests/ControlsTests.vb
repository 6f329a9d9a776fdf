Imports System.Reflection
Imports BELSAZO.Animation
Imports BELSAZO.Controls
Imports Xunit

''' <summary>
''' The controls (BELSAZO.Controls) as the main window joins them: the material list on the scene's materials, the shader tree on
''' the material picked there, the property grid on what is picked, material drops on the viewport, and the timeline.
''' </summary>
Public Class ControlsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test and disposes it afterwards, so this
    ''' runs after every test. It puts the shared animation manager back to auto-key off and frame
    ''' 0, so that no test starts with keys or a frame left by another.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        g_AniManager.AutoKey = False
        g_AniManager.Frame = 0
        DeleteKeys()
    End Sub

    ''' <summary>
    ''' Gives the text of each list item in display order; the callers either sort the result or
    ''' only search it, so the list's own order is never checked.
    ''' </summary>
    Private Shared Function Names(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
    End Function

    <Fact>
    Public Sub MaterialListFollowsTheSceneAndShowsThePickedMaterial()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim list As List.MaterialList = Find(Of List.MaterialList)(form)
        ' Both sides are sorted by name, so the check holds whatever order the list uses. A name
        ' that appears twice must appear twice on both sides.
        Assert.Equal(form.Scene.Materials.Cast(Of Material.BaseMaterial).Select(Function(m) m.Name).OrderBy(Function(n) n).ToArray, Names(list).OrderBy(Function(n) n).ToArray)
        Dim red As New Material.Diffuse With {.Name = "Red"}
        ' The material is added after the list was built. The next assert shows that the list
        ' follows changes to the collection, with no refresh called by the test.
        form.Scene.Materials.Add((red), "")
        Assert.Contains("Red", Names(list))
        Dim item As ListViewItem = list.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "Red")
        item.Selected = True
        ' The item is selected first, and then a left-button mouse-up at (5, 5) is raised on the
        ' list. The picked material reaches the property grid and the shader tree through this
        ' event.
        Raise(list, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.Same(red, Find(Of PropertyGrid)(form).SelectedObject)
        Dim tree As TreeView = Find(Of TreeView)(Find(Of Tree.ShaderTree)(form))
        ' The top level of the tree has one node for each map of the picked material.
        Assert.Equal(red.Maps.Count, tree.Nodes.Count)
        form.Scene.Materials.Remove(red.Key)
        Assert.DoesNotContain("Red", Names(list))
    End Sub

    <Fact>
    Public Sub ShaderTreeShowsTheNodesLinkedToTheMapsAndAPickedNodeGoesToTheGrid()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim red As New Material.Diffuse With {.Name = "Red"}
        Dim blend As New Node.BlendTwoColors
        ' Linking the colour map's input to the blend node's output is what puts the node into the
        ' shader tree.
        red.ColorMap.InConnection.LinkedConnection = blend.Out_Color
        form.Scene.Materials.Add((red), "")
        PickMaterial(form, red)
        Dim tree As TreeView = Find(Of TreeView)(Find(Of Tree.ShaderTree)(form))
        Dim all As New List(Of TreeNode)
        ' walk is declared before its lambda is assigned so that the lambda can call itself. It
        ' collects every tree node depth first into all.
        Dim walk As Action(Of TreeNodeCollection) = Sub(nodes)
                                                        For Each n As TreeNode In nodes
                                                            all.Add(n)
                                                            walk(n.Nodes)
                                                        Next
                                                    End Sub
        walk(tree.Nodes)
        ' The node hangs under the colour map's input, with its own inputs beneath it.
        Dim nodeItem As TreeNode = all.Single(Function(n) CStr(n.Tag).StartsWith("Node"))
        ' nodeItem.Parent is the map's input, and its parent in turn is the map named after the
        ' colour map.
        Assert.Equal(red.ColorMap.Name, nodeItem.Parent.Parent.Text)
        ' The blend node shows three input nodes beneath it.
        Assert.Equal(3, nodeItem.Nodes.Count)
        Raise(tree, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(nodeItem, MouseButtons.Left, 1, 0, 0))
        Assert.Same(blend, Find(Of PropertyGrid)(form).SelectedObject)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub MaterialDroppedOnAnObjectInTheViewportBecomesItsMaterial()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim box As New Instance.Object.Box(New Point3D(2000, 2000, 2000))
        form.Scene.Objects.Add((box), "")
        Dim red As New Material.Diffuse With {.Name = "Red"}
        form.Scene.Materials.Add((red), "")
        Dim item As ListViewItem = PickMaterial(form, red)
        ' The list drags its item; the drop comes at the centre of the viewport, in screen coordinates.
        Dim picture As Control = form.Viewport.EventControl
        ' DragEventArgs carries screen coordinates, so the centre of the control is converted with
        ' PointToScreen. The box must lie under that point for the drop to reach it.
        Dim at As Point = picture.PointToScreen(New Point(picture.Width \ 2, picture.Height \ 2))
        ' The dragged data is the list item itself, with Link both allowed and chosen as the
        ' effect.
        Raise(picture, "OnDragDrop", New DragEventArgs(New DataObject(item), 0, at.X, at.Y, DragDropEffects.Link, DragDropEffects.Link))
        Assert.Same(red, box.Material)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub TimelineShowsTheFramesAndMovingItAnimatesTheScene()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(2000, 2000, 2000))
        form.Scene.Objects.Add((box), "")
        g_AniManager.AutoKey = True
        g_AniManager.Frame = 2
        ' With auto-key on at frame 2, setting the position records a key there.
        box.Position = New Point3D(1000, 0, 0)
        g_AniManager.AutoKey = False
        Dim timeline As AniTrackBar = Find(Of AniTrackBar)(form)
        ' Keys at 0 and 2 seconds and ten seconds past them: 300 frames at 25 a second.
        Assert.Equal(300, timeline.Maximum)
        Dim renders As Integer
        AddHandler form.Viewport.onRender, Sub() renders += 1
        ' Slider value 25 at 25 frames a second is 1 second. Halfway between the keys, the
        ' position is 0 + (1000 − 0) / 2 = 500 on X.
        timeline.Value = 25
        Raise(timeline, "OnScroll", EventArgs.Empty)
        Assert.Equal(1.0F, g_AniManager.Frame)
        Assert.Equal(New Point3D(500, 0, 0), box.Position)
        Assert.True(renders > 0, "the viewport redraws the animated scene")
        form.Dispose()
    End Sub

    <Fact>
    Public Sub OnANewSceneTheTimelineGoesToLaterFramesToKeyThere()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim box As New Instance.Object.Box(New Point3D(2000, 2000, 2000))
        form.Scene.Objects.Add((box), "")
        g_AniManager.AutoKey = True
        Dim timeline As AniTrackBar = Find(Of AniTrackBar)(form)
        ' For x = 1 and 2, the slider goes to 25x, which is x seconds, and the move keys the box
        ' at 1000x. The assert expects frames 0, 1 and 2, so a key at 0 is recorded as well.
        For Each x As Integer In {1, 2}
            timeline.Value = 25 * x
            Raise(timeline, "OnScroll", EventArgs.Empty)
            box.Position = New Point3D(1000 * x, 0, 0)
        Next
        g_AniManager.AutoKey = False
        Assert.Equal(New Single() {0, 1, 2}, g_AniManager.FramesByNode(box).ToArray)
        ' Back to the first key, Play runs between the two.
        timeline.Value = 25
        Raise(timeline, "OnScroll", EventArgs.Empty)
        Dim xs As New List(Of Single)
        ' Records the box's X at each animated frame while Play runs.
        Dim onAnimate As AniManager.onAnimateEventHandler = Sub(frame As Single) xs.Add(box.Position.X)
        AddHandler g_AniManager.onAnimate, onAnimate
        MenuItem(form, "Animation", "Play").PerformClick()
        ' DoEvents lets the playback run. The asserts need at least one X strictly between the
        ' keys at 1000 and 2000, and the box ending on the last key.
        Application.DoEvents()
        RemoveHandler g_AniManager.onAnimate, onAnimate
        Assert.Contains(xs, Function(x) x > 1000 AndAlso x < 2000)
        Assert.Equal(2000.0F, box.Position.X)
        form.Dispose()
    End Sub
End Class
