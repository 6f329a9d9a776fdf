' Dialog that binds one checkbox to g_pbrt4_instances and writes each user change back to the
' registry; m_lockRegistry mutes the change handler while code itself sets the checkbox.
Imports Microsoft.Win32

Friend Module modPBRT4
    Public g_pbrt4_instances As Boolean = False
End Module

Public Class frmPBRT4
    Dim m_pbrt4 As PBRT4
    Dim m_lockRegistry As Boolean = False

    Public Sub New(_denoiser As PBRT4)

        ' This call is required by the designer.
        m_lockRegistry = True
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_pbrt4 = _denoiser
        m_pbrt4.init_PBRT4()
        m_lockRegistry = False
    End Sub

    Private Sub chkInstances_CheckedChanged(sender As Object, e As EventArgs) Handles chkInstances.CheckedChanged
        ' Skips writes caused by code setting the checkbox rather than the user.
        If m_lockRegistry Then
            Exit Sub
        End If
        g_pbrt4_instances = chkInstances.Checked

        Using keyPlugins As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2\Plugins\PBRT4")
            ' Saved as text so init_PBRT4 can parse it back.
            keyPlugins.SetValue("instances", If(g_pbrt4_instances, "true", "false"))
        End Using
    End Sub

    Private Sub frmDenoiser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        m_pbrt4.init_PBRT4()
        m_lockRegistry = True
        ' The lock stops the value just read from being written back.
        chkInstances.Checked = g_pbrt4_instances
        m_lockRegistry = False
    End Sub
End Class
