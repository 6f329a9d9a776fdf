' Holds a picture as a flat byte array of 24-bit pixels, three bytes per pixel in blue, green, red
' order, with each row padded to a multiple of four bytes, and gives the per-pixel and bilinear
' colour access that ImageBase sampling relies on. LoadPicture decodes a file with System.Drawing
' or TargaImage, flips it vertically, converts it to 24bpp if needed and copies its locked bits
' into Buffer. SavePicture does the reverse copy into a new GDI+ bitmap. LoadPicture, CreateBuffer
' and SetBuffer each set m_PicSize and XBuffer together with Buffer, and every read or write
' indexes Buffer as TX*3 + XBuffer*TY, so the three must stay consistent. Colours are read as 0..1
' values but written as 0..255 byte values.
Option Compare Text
Option Explicit On 
Option Strict On 

Imports BELSAZO.Color
Imports System.IO
Imports BELSAZO.Exception
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Paloma

Namespace Drawing
Public Class Bitmap : Inherits ImageBase

    ''' <summary>
    ''' Pixel bytes, XBuffer bytes per row, with row TY starting at XBuffer*TY; the same array is
    ''' shared with callers of SetBuffer and GetBuffer.
    ''' </summary>
    Private Buffer() As Byte
    ''' <summary>
    ''' Row length in bytes, including the padding that brings it to a multiple of four.
    ''' </summary>
    Private XBuffer As Integer


    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Libère les ressources s'il y a moyen
    ''' </summary>
    ''' <param name="disposing">Indique si la mémoire managée et non-managée doivent être libérées (True) ou seulement la mémoire non-managée (False)</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The buffer reference is dropped only on the first call; the base Dispose still runs
        ' every time.
        If Not (m_Disposed) Then
            Buffer = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    '''  Charge une image d'un fichier. 
    ''' </summary>
    ''' <param name="strFileName">le nom du fichier</param>
    Public Overrides Sub LoadPicture(ByVal strFileName As String)
        Dim Bitmap As System.Drawing.Bitmap = Nothing

        Try
            ' An array from an earlier load is released and a collection forced, so it can be
            ' reclaimed before the new array is allocated.
            If Not (Buffer Is Nothing) Then
                Buffer = Nothing
                GC.Collect()
            End If

            m_strFileName = strFileName
            ' An empty name leaves the file name blank and returns with no buffer, and m_PicSize
            ' keeps its old value.
            If strFileName = "" Then Exit Sub

            Dim strFileExtension As String = Path.GetExtension(strFileName).ToUpper()
            ' Option Compare Text already makes these comparisons case-insensitive; an unlisted
            ' extension blanks the file name, and the exception thrown here is caught below and
            ' wrapped.
            If strFileExtension <> ".BMP" And _
               strFileExtension <> ".GIF" And _
               strFileExtension <> ".JPEG" And _
               strFileExtension <> ".JPG" And _
               strFileExtension <> ".PNG" And _
               strFileExtension <> ".TIFF" And _
               strFileExtension <> ".TIF" And _
               strFileExtension <> ".TGA" Then

                m_strFileName = ""
                Throw New System.Exception(strFileExtension & " file extension not supported!")
            End If

            If strFileExtension = ".TGA" Then
                Dim newTarga As New TargaImage(strFileName)
                Bitmap = newTarga.Image
            Else
                Bitmap = DirectCast(System.Drawing.Image.FromFile(strFileName), System.Drawing.Bitmap)
            End If

            'Bug : inversion verticale
            Bitmap.RotateFlip(RotateFlipType.RotateNoneFlipY)

            ' After the vertical flip above, row 0 of Buffer holds the bottom row of the image as
            ' stored in the file.
            m_PicSize = Bitmap.Size

            'Fix bitmap pitch bug (multiple of 4 bytes)
            XBuffer = (m_PicSize.Width * 3) + (m_PicSize.Width Mod 4)

            Dim bmdat As System.Drawing.Imaging.BitmapData

            ' Any other pixel format is redrawn pixel by pixel into a 24bpp bitmap, so LockBits
            ' returns three-byte pixels; the source is disposed and the copy takes its place, to
            ' be disposed in Finally.
            If Bitmap.PixelFormat <> PixelFormat.Format24bppRgb Then
                Dim Bmp As New System.Drawing.Bitmap(Bitmap.Width, Bitmap.Height, PixelFormat.Format24bppRgb)
                For X As Integer = 0 To Bitmap.Width - 1
                    For Y As Integer = 0 To Bitmap.Height - 1
                        Bmp.SetPixel(X, Y, Bitmap.GetPixel(X, Y))
                    Next Y
                Next X
                Bitmap.Dispose()
                Bitmap = Bmp
            End If

            ' XBuffer*Height is exactly the size of the locked 24bpp data, row padding included,
            ' so one Marshal.Copy moves the whole image.
            ReDim Buffer((XBuffer * m_PicSize.Height) - 1)
            bmdat = Bitmap.LockBits(New Rectangle(0, 0, Bitmap.Width, Bitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Marshal.Copy(bmdat.Scan0, Buffer, 0, Buffer.Length)
            Bitmap.UnlockBits(bmdat)

        Catch ex1 As System.IO.FileNotFoundException
            ' Image.FromFile reports a missing file with System.IO.FileNotFoundException, which is
            ' rethrown as the BELSAZO type carrying the file name.
            Throw New BELSAZO.Exception.FileNotFoundException(strFileName, ex1)

        Catch ex As System.Exception
            ' Every other failure, including the unsupported-extension exception above, is wrapped
            ' in BELSAZO.Exception.Exception.
            Throw New BELSAZO.Exception.Exception(ex)

        Finally
            ' Runs on success and on failure, so the GDI+ bitmap never outlives the call and the
            ' pixels remain only in Buffer.
            If Not (Bitmap Is Nothing) Then Bitmap.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Enregistre une image dans un fichier
    ''' </summary>
    ''' <param name="strFileName">le nom du ficher</param>
    Public Overrides Sub SavePicture(ByVal strFileName As String)
        ' Buffer is copied in one block into a new 24bpp bitmap of m_PicSize, so it must not be
        ' longer than XBuffer*Height; rows go out in buffer order, with no flip.
        Dim Bitmap As New System.Drawing.Bitmap(m_PicSize.Width, m_PicSize.Height, PixelFormat.Format24bppRgb)
        Dim bmdat As System.Drawing.Imaging.BitmapData

        bmdat = Bitmap.LockBits(New Rectangle(0, 0, Bitmap.Size.Width, Bitmap.Size.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
        Marshal.Copy(Buffer, 0, bmdat.Scan0, Buffer.Length)
        Bitmap.UnlockBits(bmdat)

        ' The extension picks the encoder: .PNG and .JPG or .JPEG get their own formats, and
        ' anything else, such as .GIF or .TIF, is written as BMP data under the given name.
        Select Case Path.GetExtension(strFileName).ToUpper()
            Case ".PNG" : Bitmap.Save(strFileName, System.Drawing.Imaging.ImageFormat.Png)
            Case ".JPG", ".JPEG" : Bitmap.Save(strFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
            Case Else : Bitmap.Save(strFileName, System.Drawing.Imaging.ImageFormat.Bmp)
        End Select
    End Sub

    'return color (R,G,B) component (0-1)
    Public Overrides Function GetValue(ByVal TX As Integer, ByVal TY As Integer) As ColorF
        ' The red byte is at Index+2 because bytes run blue, green, red. Multiplying by
        ' 0.003921568, about 1/255, maps 255 to about 1.0 and 128 to about 0.502.
        Dim Index As Integer = (TX * 3) + (XBuffer * TY)
        Return New ColorF(Buffer(Index + 2), Buffer(Index + 1), Buffer(Index)) * 0.003921568F
    End Function

    'set color (R,G,B) component
    Public Overrides Sub SetValue(ByVal TX As Integer, ByVal TY As Integer, ByVal v_Color As ColorF)
        ' Components must already be in 0..255: CByte rounds them and raises OverflowException
        ' outside that range, so a 0..1 colour from GetValue has to be scaled by 255 before it is
        ' written back.
        Dim Index As Integer = TX * 3 + (XBuffer * TY)
        Buffer(Index + 2) = CByte(v_Color.R)
        Buffer(Index + 1) = CByte(v_Color.G)
        Buffer(Index) = CByte(v_Color.B)
    End Sub

    ''' <summary>
    ''' Create new buffer
    ''' </summary>
    Public Overrides Sub CreateBuffer(ByVal v_PicSize As Size)
        m_PicSize = v_PicSize
        ' Same stride rule as LoadPicture: for width 5 a row takes 15 + 5 Mod 4 = 16 bytes, and
        ' for width 4 it takes 12 + 0 = 12.
        XBuffer = (m_PicSize.Width * 3) + (m_PicSize.Width Mod 4)
        If Not (Buffer Is Nothing) Then Buffer = Nothing
        ' The new array starts zero-filled, which reads back as black.
        ReDim Buffer((XBuffer * v_PicSize.Height) - 1)
    End Sub

    Public Overrides Sub ResetBuffer(ByVal v_PicSize As Size, ByVal v_BackColor As ColorF)
        ' One grey level, the colour's Average converted with CByte, goes into every byte, padding
        ' included; the buffer keeps its current size, so it must already exist.
        Dim v As Byte = CByte(v_BackColor.Average())

        For i As Integer = 0 To Buffer.Length - 1 : Buffer(i) = v : Next
    End Sub


    Protected Overrides Sub AttributesChanged()

    End Sub

    ''' <summary>
    ''' Copy a buffer to texture
    ''' </summary>
    Public Sub SetBuffer(ByVal v_PicSize As Size, ByRef v_Buffer As Byte())
        ' The array is kept by reference, not copied, and must hold XBuffer*Height bytes in the
        ' layout above for the given size.
        m_PicSize = v_PicSize
        XBuffer = (m_PicSize.Width * 3) + (m_PicSize.Width Mod 4)
        Buffer = v_Buffer
    End Sub

    ''' <summary>
    ''' Returns the live array, so changes made through it show up in GetValue and SavePicture.
    ''' </summary>
    Public Function GetBuffer() As Byte()
        Return Buffer
    End Function

    ''' <summary>
    ''' Uses the same bilinear weights as ImageBase.GetBifilterValue, but reads the bytes directly
    ''' and folds the 1/255 scale into the four weights instead of calling GetValue four times.
    ''' </summary>
    Protected Overrides Function GetBifilterValue(ByVal TX As Single, ByVal TY As Single) As ColorF
        TX = Clamp(TX, 0, m_PicSize.Width - 1)
        TY = Clamp(TY, 0, m_PicSize.Height - 1)

        Dim coef1 As Single
        Dim coef2 As Single
        Dim coef3 As Single
        Dim coef4 As Single

        Dim tx1 As Integer = CInt(TX)
        Dim tx2 As Integer
        Dim ty1 As Integer
        Dim ty2 As Integer

        Dim dx1 As Single = TX - tx1
        tx2 = tx1 + System.Math.Sign(dx1)
        dx1 = Math.Abs(dx1)
        Dim dx2 As Single = 1 - dx1

        ty1 = CInt(TY)
        Dim dy1 As Single = TY - ty1
        ty2 = ty1 + System.Math.Sign(dy1)
        dy1 = Math.Abs(dy1)
        Dim dy2 As Single = 1 - dy1

        If dx1 = 0 Or dy1 = 0 Then
            If dx1 = 0 And dy1 <> 0 Then
                coef4 = 0
                coef3 = dy1
                coef2 = 0
                coef1 = dy2
            ElseIf dx1 <> 0 And dy1 = 0 Then
                coef4 = 0
                coef3 = 0
                coef2 = dx1
                coef1 = dx2
            Else
                coef4 = 0
                coef3 = 0
                coef2 = 0
                coef1 = 1
            End If
        Else
            coef4 = dx1 * dy1
            coef3 = dx2 * dy1
            coef2 = dx1 * dy2
            coef1 = dx2 * dy2
        End If

        ' p1 to p4 are the byte offsets of pixels (tx1,ty1), (tx2,ty1), (tx1,ty2) and (tx2,ty2),
        ' matching coef1 to coef4.
        Dim p1 As Integer = (tx1 * 3) + (XBuffer * ty1)
        Dim p2 As Integer = (tx2 * 3) + (XBuffer * ty1)
        Dim p3 As Integer = (tx1 * 3) + (XBuffer * ty2)
        Dim p4 As Integer = (tx2 * 3) + (XBuffer * ty2)

        coef1 *= 0.003921568F
        coef2 *= 0.003921568F
        coef3 *= 0.003921568F
        coef4 *= 0.003921568F

        ' The scaled weights sum to 1/255, so byte values 0..255 give a component in 0..1.
        Dim R As Single = (coef1 * Buffer(p1 + 2)) + (coef2 * Buffer(p2 + 2)) + (coef3 * Buffer(p3 + 2)) + (coef4 * Buffer(p4 + 2))
        Dim G As Single = (coef1 * Buffer(p1 + 1)) + (coef2 * Buffer(p2 + 1)) + (coef3 * Buffer(p3 + 1)) + (coef4 * Buffer(p4 + 1))
        Dim B As Single = (coef1 * Buffer(p1)) + (coef2 * Buffer(p2)) + (coef3 * Buffer(p3)) + (coef4 * Buffer(p4))

        Return New ColorF(R, G, B)
    End Function

End Class
End Namespace
