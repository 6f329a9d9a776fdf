' A file-name editor for plain and gzip-compressed PLY files that remembers its last folder under
' its own registry value.
Imports System.Drawing.Design

Namespace AttributeEditors
  Public Class FileNameEditorPLY : Inherits UIFileNameEditor
    Public Shared Filter As String = "PLY (*.ply)|*.ply|" & _
    "Compressed PLY (*.ply.gz)|*.ply.gz"

    Protected Overrides Sub InitializeRegistry(ByRef SubPath As String)
      ' The registry value name that keeps this editor's last folder apart from the other editors.
      SubPath = "FileNameEditorPLY"
    End Sub

    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog)
      openFileDialog.Title = "Select a PLY File"
      openFileDialog.Filter = Filter
    End Sub

  End Class
End Namespace
