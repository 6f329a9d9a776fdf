Imports Xunit

' The scene, the undo and animation managers and the registry are process-wide, as in the program.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary> The program as the tests start it: its main window, which builds the scene and joins the parts. </summary>
Friend Module TestProgram
    Private m_Started As Boolean

    Friend Function StartProgram() As App.MainForm
        If Not m_Started Then
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf App.MainForm.ResolvePlugIn
            m_Started = True
        End If
        Return New App.MainForm
    End Function
End Module
