Imports Xunit
Public Class ZzProbe
    <Fact>
    Public Sub Probe()
        Dim f = StartProgram()
        Throw New System.Exception("SP=" & Application.StartupPath & " EP=" & Application.ExecutablePath & " base=" & AppDomain.CurrentDomain.BaseDirectory & " r=" & If(App.MainForm.ResolvePlugIn(Nothing, New ResolveEventArgs("BELSAZOCompatibilityLib, Version=0.0.0.0")), "none").ToString)
    End Sub
End Class
