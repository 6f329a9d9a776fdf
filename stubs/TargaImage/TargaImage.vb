' A small stand-in for the outside library TargaImage (namespace Paloma), written from its callers (BELSAZO Drawing/Bitmap.vb):
' it reads a .tga file into a System.Drawing.Bitmap and leaves the decoding to the NuGet package Pfim.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Public Class TargaImage

    Private m_Image As System.Drawing.Bitmap
    ''' <summary>
    ''' The picture as read, top row first: 24-bit, 32-bit with alpha, or 8-bit with a grey palette.
    ''' </summary>
    Public ReadOnly Property Image() As System.Drawing.Bitmap
        Get
            Return m_Image
        End Get
    End Property

    Public Sub New(ByVal fileName As String)
        Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
            Using tga As Pfim.Targa = Pfim.Targa.Create(fs, New Pfim.PfimConfig())
                Dim c_Format As PixelFormat = PixelFormat.Format24bppRgb
                If tga.Format = Pfim.ImageFormat.Rgba32 Then c_Format = PixelFormat.Format32bppArgb
                If tga.Format = Pfim.ImageFormat.Rgb8 Then c_Format = PixelFormat.Format8bppIndexed
                m_Image = New System.Drawing.Bitmap(tga.Width, tga.Height, c_Format)
                If c_Format = PixelFormat.Format8bppIndexed Then
                    Dim c_Palette As ColorPalette = m_Image.Palette
                    For i As Integer = 0 To 255
                        c_Palette.Entries(i) = System.Drawing.Color.FromArgb(i, i, i)
                    Next
                    m_Image.Palette = c_Palette
                End If
                ' Pfim gives rows top first, Stride bytes apart, in the blue, green, red (alpha) order GDI+ keeps.
                Dim bmdat As BitmapData = m_Image.LockBits(New Rectangle(0, 0, tga.Width, tga.Height), ImageLockMode.WriteOnly, c_Format)
                For Y As Integer = 0 To tga.Height - 1
                    Marshal.Copy(tga.Data, Y * tga.Stride, IntPtr.Add(bmdat.Scan0, Y * bmdat.Stride), tga.Width * tga.BitsPerPixel \ 8)
                Next
                m_Image.UnlockBits(bmdat)
            End Using
        End Using
    End Sub

End Class
