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

    Private Shared Sub DeleteKeys()
        For Each frame As Single In g_AniManager.FramedValues.Keys.ToList
            g_AniManager.DeleteFrame(frame)
        Next
    End Sub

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

End Class
