' A file-name editor for image files that keeps its last folder under its own registry value. It
' also draws a small preview of the edited object's image in the grid.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports BELSAZO.Drawing
Imports BELSAZO.Node
Namespace AttributeEditors
  Public Class FileNameEditorBMP : Inherits UIFileNameEditor
    ''' <summary>
    ''' The first entry combines every listed extension, so the dialog opens showing all supported
    ''' images.
    ''' </summary>
    Public Shared Filter As String = "All Image Formats|*.BMP;*.JPG;*.JPEG;*.GIF;*.HDR;*.PNG;*.TGA|" & _
    "Bitmap (*.BMP)|*.BMP|" & _
    "CompuServe GIF (*.GIF)|*.GIF|" & _
    "JPEG (*.JPG;*.JPEG)|*.JPG;*.JPEG|" & _
    "High Dinamic Range (*.HDR)|*.HDR|" & _
    "PNG (*.PNG)|*.PNG|" & _
    "Targa (*.TGA)|*.TGA"

    Public Overrides Function GetPaintValueSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
      Return True
    End Function

    Protected Overrides Sub InitializeRegistry(ByRef SubPath As String)
      ' Registry value name under which the base editor stores this editor's last folder.
      SubPath = "FileNameEditorBMP"
    End Sub

    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog)
      openFileDialog.Title = "Select an Image File"
      openFileDialog.Filter = Filter
    End Sub

    Public Overrides Sub PaintValue(ByVal e As System.Drawing.Design.PaintValueEventArgs)
      ' The preview is drawn only when the edited object is an iBitmap.
      If TypeOf e.Context.Instance Is iBitmap Then
        Dim bmp As New System.Drawing.Bitmap(e.Bounds.Width, e.Bounds.Height)
        Dim bmpbase As Drawing.ImageBase = DirectCast(e.Context.Instance, iBitmap).Image
        If bmpbase IsNot Nothing Then
          For w As Integer = 0 To e.Bounds.Width - 1
            ' Pixel columns and rows map to u and v from 0 to 1, with v flipped so row 0 samples v
            ' = 1; e.g. width 20 makes column 19 sample u = 1.
            Dim u As Single = CSng(w / (e.Bounds.Width - 1))
            For h As Integer = 0 To e.Bounds.Height - 1
              Dim v As Single = 1.0F - CSng(h / (e.Bounds.Height - 1))
              bmp.SetPixel(w, h, bmpbase.GetPixel(New PointF2D(u, v)).ToColor(True))
            Next
          Next
          e.Graphics.DrawImage(bmp, e.Bounds.Location)
        End If
        bmp.Dispose()
      End If
      MyBase.PaintValue(e)
    End Sub
  End Class
End Namespace
