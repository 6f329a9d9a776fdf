Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' The script plug-in (BELSAZO.Script) as the program finds it in PlugIns: its window compiles the text typed in it as the body
''' of a function of the scene, runs it and logs the result, the compile errors or the exception thrown.
''' </summary>
Public Class ScriptTests

    ''' <summary> The script window on the program's scene, as Script.ExecutePlugIn makes it, shown without blocking. </summary>
    Private Shared Function OpenScript(ByVal form As App.MainForm) As Form
        Dim plugIns As ToolStripMenuItem = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).First(Function(m) m.Text = "Plug-ins")
        Assert.Contains("Script", plugIns.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Dim script As Assembly = AppDomain.CurrentDomain.GetAssemblies.First(Function(a) a.GetName.Name = "BELSAZOScript")
        Dim frm As Form = CType(Activator.CreateInstance(script.GetType("BELSAZO.Script.frmScript")), Form)
        frm.GetType.GetProperty("Scene").SetValue(frm, form.Scene)
        frm.Show()
        Return frm
    End Function

    Private Shared Function Member(Of T)(ByVal frm As Form, ByVal name As String) As T
        Return CType(frm.GetType.GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), T)
    End Function

    ''' <summary> Types the body and runs it with the Execute button; returns the log. </summary>
    Private Shared Function Run(ByVal frm As Form, ByVal body As String) As String
        Member(Of TextBox)(frm, "txtLog").Text = ""
        Member(Of RichTextBox)(frm, "rtbCode").Text = body
        Member(Of ToolStripButton)(frm, "tsbExecute").PerformClick()
        Return Member(Of TextBox)(frm, "txtLog").Text
    End Function

    <Fact>
    Public Sub ScriptReadsAndChangesTheSceneAndLogsWhatItReturns()
        Dim form As App.MainForm = StartProgram()
        Dim box As New Instance.Object.Box(New Point3D(2000, 2000, 2000))
        form.Scene.Objects.Add((box), "")
        Dim frm As Form = OpenScript(form)
        Dim log As String = Run(frm, "v_Scene.Objects(1).Position = New BELSAZO.Point3D(10, 20, 30)" & vbCrLf & "Return ""objects: "" & v_Scene.Objects.Count")
        Assert.StartsWith("objects: 1", log)
        Assert.Equal(New Point3D(10, 20, 30), box.Position)
        frm.Close()
    End Sub

    <Fact>
    Public Sub ScriptThatDoesNotCompileLogsTheCompileErrors()
        Dim form As App.MainForm = StartProgram()
        Dim frm As Form = OpenScript(form)
        Dim log As String = Run(frm, "Dim count As Integer = 1" & vbCrLf & "Return undefinedThing")
        Assert.StartsWith("Compilation Errors:", log)
        ' The error is on the script's own line 2.
        Assert.Contains("Line 2: BC30451: 'undefinedThing'", log)
        frm.Close()
    End Sub

    <Fact>
    Public Sub ScriptThatThrowsLogsItsException()
        Dim form As App.MainForm = StartProgram()
        Dim frm As Form = OpenScript(form)
        Dim log As String = Run(frm, "Throw New InvalidOperationException(""no such object"")")
        Assert.StartsWith("Method-Thrown Exception:", log)
        Assert.Contains("InvalidOperationException: no such object", log)
        frm.Close()
    End Sub
End Class
