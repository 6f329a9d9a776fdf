' A file-name editor limited to .bsdf files that remembers its last folder under its own registry
' value.
Imports System.Drawing.Design

Namespace AttributeEditors
  Public Class FileNameEditorBSDF : Inherits UIFileNameEditor
    Public Shared Filter As String = "BSDF (*.bsdf)|*.bsdf"

    Protected Overrides Sub InitializeRegistry(ByRef SubPath As String)
      ' The registry value name that keeps this editor's last folder apart from the other editors.
      SubPath = "FileNameEditorBSDF"
    End Sub

    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog)
      openFileDialog.Title = "Select a BSDF File"
      openFileDialog.Filter = Filter
    End Sub

  End Class
End Namespace
