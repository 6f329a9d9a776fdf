Imports Microsoft.Win32

Public Class PBRT4
    Implements iPlugInScene

    Private m_frmPBRT4 As frmPBRT4

    Public Sub New()
        init_PBRT4()
    End Sub

    Friend Sub init_PBRT4()
        ' Creates the key path on first use.
        Dim keyPlugins As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE").CreateSubKey("Now3D2").CreateSubKey("Plugins").CreateSubKey("PBRT4")
        ' A missing value defaults to "false". Any text other than "true" or "false" (ignoring
        ' case and surrounding spaces) makes Boolean.Parse throw.
        g_pbrt4_instances = Boolean.Parse(CStr(keyPlugins.GetValue("instances", "false")))
    End Sub

    Public Function ExecutePlugIn(ByRef v_objScene As BELSAZO.Scene) As BELSAZO.iPlugInScene.PlugInActionResult Implements BELSAZO.iPlugInScene.ExecutePlugIn
        m_frmPBRT4 = New frmPBRT4(Me)
        m_frmPBRT4.ShowDialog()
        Return iPlugInScene.PlugInActionResult.None
    End Function

    ReadOnly Property Name As String Implements BELSAZO.iPlugInScene.Name
        Get
            Return "PBRT4 Settings"
        End Get
    End Property

End Class
