' Lets the user pick a replacement when a named file is missing, after showing the given
' exception's message.
Option Compare Text

Imports System.IO
Imports BELSAZO.Exception

Namespace AttributeEditors
  Public Class ChooseAlternativeFile

    Public Shared Function ChooseFile(ByVal strFileName As String, ByVal Filter As String, ByVal ex As BELSAZO.Exception.FileNotFoundException) As String
      ' An empty name, or a file that exists, is returned unchanged without any dialog.
      If Not strFileName = "" AndAlso Not System.IO.File.Exists(strFileName) Then

        MsgBox(ex.Message)

        Dim opf As New OpenFileDialog

        opf.Filter = Filter
        opf.InitialDirectory = Path.GetDirectoryName(strFileName)
        opf.Title = "Choose an alternative file for '" & Path.GetFileName(strFileName) & "'"
        If opf.ShowDialog = Windows.Forms.DialogResult.OK Then

          strFileName = opf.FileName

        Else

          ' Cancelling the dialog yields an empty name.
          strFileName = ""

        End If

      End If

      Return strFileName

    End Function

  End Class
End Namespace
