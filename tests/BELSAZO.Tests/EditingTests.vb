Imports System.Reflection
Imports BELSAZO.Instance
Imports Xunit
Imports Xunit.Abstractions

''' <summary> The editing tools (001) as the program joins them: a handle dragged in the viewport edits the selection. </summary>
Public Class EditingTests
    Private ReadOnly m_Out As ITestOutputHelper
    Public Sub New(o As ITestOutputHelper)
        m_Out = o
    End Sub

    Private Shared Sub Mouse(ByVal c As Control, ByVal kind As String, ByVal x As Integer, ByVal y As Integer, ByVal b As MouseButtons)
        GetType(Control).GetMethod("OnMouse" & kind, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New MouseEventArgs(b, 1, x, y, 0)})
    End Sub

    Private Sub Map(vp As Viewport)
        Dim counts As New Dictionary(Of String, Integer)
        For y As Integer = 2 To vp.ScreenSize.Y - 2 Step 4
            For x As Integer = 2 To vp.ScreenSize.X - 2 Step 4
                Dim hits = vp.Camera.HitTest(x, y, vp.ScreenSize)
                If hits.Count > 0 Then
                    Dim n As String = hits(0).Instance.GetType.Name
                    If counts.ContainsKey(n) Then counts(n) += 1 Else counts(n) = 1
                End If
            Next
        Next
        m_Out.WriteLine(vp.ScreenSize.X & "x" & vp.ScreenSize.Y & ": " & String.Join(", ", counts.Select(Function(k) k.Key & "=" & k.Value)))
    End Sub

    Private Function NewBoxProgram(ByRef box As BaseInstance) As App.MainForm
        Dim form As App.MainForm = StartProgram()
        form.Size = New Size(600, 450)
        box = New BELSAZO.Instance.[Object].Box(New Point3D(200, 200, 200))
        form.Scene.Objects.Add(box, "")
        box.Selected = True
        Return form
    End Function

    <Fact>
    Public Sub ProbeAll()
        Dim box As BaseInstance = Nothing
        For Each t As Func(Of Editing.Action) In {Function() New Editing.MoveXY(True), Function() New Editing.RotationXY(True), Function() New Editing.ScaleXYZ(True), Function() New Editing.Quaternion(True)}
            Dim form As App.MainForm = NewBoxProgram(box)
            form.UseTool(t())
            Map(form.Viewport)
        Next
        Dim f2 As App.MainForm = NewBoxProgram(box)
        f2.Viewport.Camera.Position = New Point3D(0, 0, 10000)
        Dim cam As New Camera
        cam.Rotation = New Point3D(0, 90, 0)
        f2.Scene.Cameras.Add(cam, "")
        cam.Selected = True
        f2.UseTool(New Editing.Zoom())
        Map(f2.Viewport)
    End Sub
End Class
