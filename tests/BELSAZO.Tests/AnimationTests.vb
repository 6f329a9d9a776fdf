Imports Xunit
Imports BELSAZO.Animation
Imports BELSAZO.Undo

''' <summary> Keys set with AutoKey and played back by the program's single animation manager. </summary>
Public Class AnimationTests
    Implements IDisposable

    ''' <summary>
    ''' Every main window the tests started still redraws its scene on onAnimate; these tests look at the
    ''' values Animate sets, so the event is off while they run.
    ''' </summary>
    Public Sub New()
        g_AniManager.AnimationEvents = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        g_AniManager.AnimationEvents = True
        g_AniManager.AutoKey = False
        g_AniManager.Frame = 0
        DeleteKeys()
    End Sub

    ''' <summary> A box on the program's scene, moved with AutoKey on at the given second: keys at 0 and there. </summary>
    Private Shared Function KeyedBox(ByVal form As App.MainForm, ByVal second As Single) As Instance.BaseInstance
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add((box), "")
        g_AniManager.AutoKey = True
        g_AniManager.Frame = second
        box.Position = New Point3D(1000, 0, 0)
        g_AniManager.AutoKey = False
        g_AniManager.Frame = 0
        Return box
    End Function

    Private Shared Sub AssertNear(ByVal expected As Point3D, ByVal actual As Point3D)
        Assert.True((expected - actual).Length < 0.001F, $"Expected {expected}, got {actual}")
    End Sub

    <Fact>
    Public Sub AutoKeyedPropertyIsInterpolatedBetweenItsKeys()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add((box), "")
        g_AniManager.AutoKey = True
        g_AniManager.Frame = 1
        box.Position = New Point3D(10, 20, 0)
        g_AniManager.Frame = 3
        box.Position = New Point3D(30, 40, -30)
        g_AniManager.AutoKey = False
        Assert.Equal(New Single() {0, 1, 3}, g_AniManager.FramesByNode(box).ToArray)

        g_AniManager.Animate(2)
        ' Each component is keyed when it changes: Z was first changed at 3, so it runs from its key at 0.
        AssertNear(New Point3D(20, 30, -20), box.Position)
        g_AniManager.Animate(0.5)
        AssertNear(New Point3D(5, 10, -5), box.Position)
        g_AniManager.Animate(10)
        AssertNear(New Point3D(30, 40, -30), box.Position)
    End Sub

    <Fact>
    Public Sub OnlyEditsWithAutoKeyOutsideUndoAndPlaybackAreKeyed()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add((box), "")
        g_AniManager.Frame = 1
        box.Position = New Point3D(10, 0, 0)
        Assert.Empty(g_AniManager.FramesByNode(box))

        g_AniManager.AutoKey = True
        g_AniManager.Frame = 2
        box.Position = New Point3D(20, 0, 0)
        g_UndoManager.Undo()
        Assert.Equal(New Point3D(10, 0, 0), box.Position)
        g_AniManager.Animate(2)
        Assert.Equal(New Point3D(20, 0, 0), box.Position)
        Assert.Equal(New Single() {0, 2}, g_AniManager.FramesByNode(box).ToArray)
    End Sub

    <Fact>
    Public Sub KeysAreSavedAndLoadedWithTheScene()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(100, 100, 100))
        form.Scene.AllInstances.Add((box), "")
        g_AniManager.AutoKey = True
        g_AniManager.Frame = 1
        box.Position = New Point3D(10, 20, 0)
        g_AniManager.Frame = 3
        box.Position = New Point3D(30, 40, -30)
        g_AniManager.AutoKey = False
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "belsazo-keys-" & Guid.NewGuid.ToString("N") & ".nxs")
        form.Scene.Save(file)
        DeleteKeys()

        Dim loaded As Scene = New Scene().Load(file)
        form.SetScene(loaded)
        Dim loadedBox As Instance.BaseInstance = loaded.AllInstances(box.Key)
        Assert.Equal(New Single() {0, 1, 3}, g_AniManager.FramesByNode(loadedBox).ToArray)
        g_AniManager.Animate(2)
        AssertNear(New Point3D(20, 30, -20), loadedBox.Position)
    End Sub

    <Fact>
    Public Sub StopEndsPlaybackAtOnce()
        Dim form As App.MainForm = StartProgram()
        form.Show()
        Dim box As Instance.BaseInstance = KeyedBox(form, 5)
        ' Play starts from the window's messages; the window's onAnimate lets the Stop click that comes next through.
        g_AniManager.AnimationEvents = True
        MenuItem(form, "Animation", "Play").PerformClick()
        form.BeginInvoke(Sub() MenuItem(form, "Animation", "Stop").PerformClick())
        Dim watch As Stopwatch = Stopwatch.StartNew
        Application.DoEvents()
        Assert.True(watch.ElapsedMilliseconds < 1000, $"Play ran {watch.ElapsedMilliseconds} ms after Stop")
        ' Played from its key at 0 (X 0) and stopped there, not at the key at 5 (X 1000).
        Assert.Equal(0.0F, box.Position.X)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub FileNewStartsWithoutTheOldScenesKeys()
        Dim form As App.MainForm = StartProgram()
        KeyedBox(form, 2)
        g_AniManager.Frame = 2
        MenuItem(form, "File", "New").PerformClick()
        Assert.Empty(g_AniManager.FramedValues)
        Assert.Equal(0.0F, g_AniManager.Frame)
    End Sub

    <Fact>
    Public Sub RenderAnimationWritesEveryFrameUpToTheLastKeyInItsFormat()
        Dim form As App.MainForm = StartProgram()
        KeyedBox(form, 2)
        form.Scene.RTParameters.RenderSize = New Point2D(8, 8)
        form.Scene.RenderEngine = New Engine.Render.RayTracing
        Dim p As Scene.AniRT_Parameters = form.Scene.AniRTParameters
        p.FramesPerSecond = New Scene.AniRT_Parameters.FramesPerSecondPresetsType(Scene.AniRT_Parameters.FramesPerSecondPresets.Custom, 1)
        p.FormatFile = Scene.AniRT_Parameters.FormatFileType.PNG
        ' The folder is kept in the registry: the program's own is put back.
        Dim programFolder As String = p.Folder
        p.Folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "belsazo-frames-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            MenuItem(form, "Render", "Render animation").PerformClick()
            ' Seconds 0, 1 and 2 at one frame a second.
            Assert.Equal({"frame0001.png", "frame0002.png", "frame0003.png"}, IO.Directory.GetFiles(p.Folder).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
            Assert.Equal("PNG", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(IO.Path.Combine(p.Folder, "frame0003.png")), 1, 3))
        Finally
            p.Folder = programFolder
        End Try
    End Sub

    <Fact>
    Public Sub PlayEndsAtTheLastKeyLeftAfterADelete()
        Dim form As App.MainForm = StartProgram()
        KeyedBox(form, 4)
        g_AniManager.DeleteFrame(4)
        Dim watch As Stopwatch = Stopwatch.StartNew
        g_AniManager.Animate()
        ' Only the key at 0 is left, so play ends at once instead of running to the deleted key at 4.
        Assert.True(watch.ElapsedMilliseconds < 2000, $"Play ran {watch.ElapsedMilliseconds} ms")
    End Sub

End Class
