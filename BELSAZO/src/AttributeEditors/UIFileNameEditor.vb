' Base property-grid editor that picks a file name through an open-file dialog. The start folder
' comes from the current value, else from a folder stored in the registry, else from the
' application folder. Subclasses supply the registry value name and their own dialog title and
' filter through two overridable hooks.
Option Compare Text

Imports System.Windows.Forms.Design
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports BELSAZO.Node
Imports BELSAZO.Drawing
Imports System.IO

Namespace AttributeEditors
  Public Class UIFileNameEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      ' Without an edited instance the grid shows no edit button.
      If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
        Return UITypeEditorEditStyle.Modal
      Else
        Return UITypeEditorEditStyle.None
      End If
    End Function

    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      If context Is Nothing OrElse provider Is Nothing OrElse context.Instance Is Nothing Then
        Return MyBase.EditValue(provider, value)
      End If
      Dim SubPath As String = ""
      ' Subclasses fill SubPath; the base leaves it empty, so no folder is read or saved.
      Me.InitializeRegistry(SubPath)
      ' CreateSubKey opens the key, or creates it when absent, under LocalMachine.
      Dim Start As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2\FileNameEditor")
      Dim StartingPath As String = ""
      If SubPath <> "" Then
        StartingPath = CStr(Start.GetValue(SubPath, Application.StartupPath))
      Else
        StartingPath = Application.StartupPath
      End If

      Dim openFileDialog As OpenFileDialog = New OpenFileDialog
      openFileDialog.FileName = CStr(value)
      ' A current value takes priority over the stored folder; the name is then cleared so the
      ' dialog opens on that folder alone.
      If Not openFileDialog.FileName = "" Then
        StartingPath = Path.GetDirectoryName(openFileDialog.FileName)
        openFileDialog.FileName = ""
      End If
      openFileDialog.Title = "Select " & context.PropertyDescriptor.DisplayName
      openFileDialog.Filter = "All Files (*.*)|*.*"
      openFileDialog.InitialDirectory = StartingPath
      ' Runs after the defaults, so a subclass's title and filter replace them.
      Me.InitializeDialog(openFileDialog)
      If openFileDialog.ShowDialog = DialogResult.OK Then
        value = openFileDialog.FileName
        If SubPath <> "" Then
          ' Only the folder of a chosen file is saved, ready for the next edit of this kind.
          Start.SetValue(SubPath, Path.GetDirectoryName(openFileDialog.FileName))
        End If
      End If
      openFileDialog.Dispose()
      Start.Dispose()
      ' On cancel the original value comes back unchanged.
      Return value
    End Function


    Protected Overridable Sub InitializeDialog(ByVal openFileDialog As OpenFileDialog)

    End Sub

    Protected Overridable Sub InitializeRegistry(ByRef ValueName As String)

    End Sub
  End Class
End Namespace
