' A file-name editor for .NO2 and .NS2 files that remembers its last folder under its own registry
' value.
Imports System.Drawing.Design

Namespace AttributeEditors
  Public Class FileNameEditorNO2 : Inherits UIFileNameEditor
    Public Shared Filter As String = "Now3D (*.NO2;*.NS2)|*.NO2;*.NS2"

    Protected Overrides Sub InitializeRegistry(ByRef SubPath As String)
      ' The registry value name that keeps this editor's last folder apart from the other editors.
      SubPath = "FileNameEditorNO2"
    End Sub

    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog)
      openFileDialog.Title = "Select a Now3D v1 File"
      openFileDialog.Filter = Filter
    End Sub

  End Class
End Namespace
