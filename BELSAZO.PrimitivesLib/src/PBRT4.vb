' Exposes a scene plug-in whose only action is a modal settings dialog; init_PBRT4 loads the
' registry value "instances" into the shared flag g_pbrt4_instances, and ExecutePlugIn shows the
' dialog and reports no scene change.
Imports Microsoft.Win32

Public Class PBRT4
    Implements iPlugInScene

    Private m_frmPBRT4 As frmPBRT4

    Public Sub New()
        init_PBRT4()
    End Sub

    Friend Sub init_PBRT4()
        ' Opens the key path read-only when it exists.
        Using keyPlugins As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Now3D2\Plugins\PBRT4")
            ' Stays "false" when the key or value is missing.
            Dim value As Object = "false"
            If keyPlugins IsNot Nothing Then value = keyPlugins.GetValue("instances", "false")
            ' Boolean.Parse throws on any stored text other than true or false.
            g_pbrt4_instances = Boolean.Parse(CStr(value))
        End Using
    End Sub

    Public Function ExecutePlugIn(ByRef v_objScene As BELSAZO.Scene) As BELSAZO.iPlugInScene.PlugInActionResult Implements BELSAZO.iPlugInScene.ExecutePlugIn
        m_frmPBRT4 = New frmPBRT4(Me)
        m_frmPBRT4.ShowDialog()
        m_frmPBRT4.Dispose()
        Return iPlugInScene.PlugInActionResult.None
    End Function

    ReadOnly Property Name As String Implements BELSAZO.iPlugInScene.Name
        Get
            Return "PBRT4 Settings"
        End Get
    End Property

End Class
