Imports BELSAZO
Imports BELSAZO.Editing
Imports BELSAZO.Controls


Public Class Script : Implements iPlugInScene


    Function ExecutePlugIn(ByRef v_objScene As BELSAZO.Scene) As BELSAZO.iPlugInScene.PlugInActionResult Implements BELSAZO.iPlugInScene.ExecutePlugIn
        Dim frm As frmScript
        frm = New frmScript
        frm.Scene = v_objScene
        ' Blocks until the dialog closes.
        frm.ShowDialog()
        frm.Dispose()
        ' Always reports RefreshScene, whatever the dialog returned, so the host treats the scene as
        ' changed.
        Return BELSAZO.iPlugInScene.PlugInActionResult.RefreshScene

    End Function

    ReadOnly Property Name() As String Implements BELSAZO.iPlugInScene.Name
        Get
            Return "Script"
        End Get
    End Property

    
End Class
