' A file-name editor limited to .PTS files that remembers its last folder under its own registry
' value.
Imports System.Drawing.Design

Namespace AttributeEditors
  Public Class FileNameEditorPTS : Inherits UIFileNameEditor
    Public Shared Filter As String = "Nurbs (*.PTS)|*.PTS"

    Protected Overrides Sub InitializeRegistry(ByRef SubPath As String)
      ' The registry value name that keeps this editor's last folder apart from the other editors.
      SubPath = "FileNameEditorPTS"
    End Sub

    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog)
      openFileDialog.Title = "Select a Nurbs File"
      openFileDialog.Filter = Filter
    End Sub

  End Class
End Namespace
