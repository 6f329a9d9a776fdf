' Holds a Radiance RGBE picture in memory and converts it to and from float colors, a
' three-bytes-per-pixel display buffer and .hdr files. Each pixel is four bytes in m_arHDR: red,
' green and blue mantissas and a shared exponent. A 256 by 256 table built by Precalcule maps an
' exponent and a mantissa to a displayed value, so GetValue and ToBitmapBuffer need that table,
' which is built by a load or by AttributesChanged. LoadPicture reads the text header for the size
' and axis flips, allocates the array, then decodes one run-length scanline per row; SavePicture
' writes a header and encodes each row one component at a time. Option Compare Text makes the
' header token and file name comparisons ignore case.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.IO

Imports BELSAZO.Drawing
Imports BELSAZO.Drawing.Point
Imports BELSAZO.Color
Imports BELSAZO.File
Imports BELSAZO.Exception

Namespace Drawing

    Public Class HDR
        Inherits ImageBase

#Region "Variables"
        ''' <summary>
        ''' Written into the saved header as a '#' comment line.
        ''' </summary>
        Private m_strNote As String

        ''' <summary>
        ''' Natural logarithm of 2; dividing Math.Log by it gives the base-2 logarithm that frexp
        ''' works from.
        ''' </summary>
        Private Const m_cstLog2 As Single = 0.693147180D
        ''' <summary>
        ''' The header scan in LoadPicturePriv stops once g_ByteNum passes this many bytes, and a
        ''' file with no resolution line by then is rejected.
        ''' </summary>
        Private Const m_cstMaxHeaderLenght As Integer = 10000

        ''' <summary>
        ''' Axis tokens of the resolution line, in an order LoadPicturePriv relies on: indexes 0 and
        ''' 1 are the Y axis, 2 and 3 are X, and the odd index, the minus sign, sets that axis's
        ''' flip.
        ''' </summary>
        Private m_arTest() As String

        ''' <summary>
        ''' Set from the resolution line; GetValue and SetValue mirror coordinates through it, while
        ''' ToBitmapBuffer and SavePicture work in stored order.
        ''' </summary>
        Private m_Flip As Flag3D

        ''' <summary>
        ''' Pixels indexed (X, Y, component), with components 0 to 2 the red, green and blue
        ''' mantissas and 3 the shared exponent byte; each dimension is allocated with the size as
        ''' its upper bound, so there is one spare column and one spare row.
        ''' </summary>
        Private m_arHDR(,,) As Byte

        ''' <summary>
        ''' Upper bounds of the first two dimensions of m_arHDR, used by GetValue for its range
        ''' check.
        ''' </summary>
        Private m_HighBoundWidth As Integer
        Private m_HighBoundHeight As Integer

        ''' <summary>
        ''' ScanLine_Reader tests g_bEnd and m_HDRReLoading every 50 packets and cuts the row short
        ''' when either is True; a True m_HDRReLoading after the read makes LoadPicturePriv load the
        ''' file again.
        ''' </summary>
        Private g_bEnd As Boolean
        Private m_HDRLoading As Boolean
        Private m_HDRReLoading As Boolean

        ''' <summary>
        ''' Indexed (exponent byte, mantissa byte); each entry is (g_HDRExp(E) * ExposurePrecalc *
        ''' mantissa) ^ GammaPrecalc, so decoding one component is a single lookup. It is Nothing
        ''' until Precalcule runs.
        ''' </summary>
        Private arPrecalcHDRSingle(,) As Single

        Private arTest As Object
        ''' <summary>
        ''' When True, the next ToBitmap or ToBitmapBuffer ignores its start point and pixel limit
        ''' and draws from (0, 0); both set it back to False.
        ''' </summary>
        Private m_ChangingAttributes As Boolean

        ''' <summary>
        ''' Display bytes, three per pixel in blue, green, red order, with each row padded to a
        ''' multiple of four bytes.
        ''' </summary>
        Private Buffer() As Byte
#End Region

        Public Sub New()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Copies the size, the flip and every RGBE byte of v_HDR; the lookup table is not copied
        ''' and is built only by a later load or AttributesChanged.
        ''' </summary>
        Public Sub New(ByVal v_HDR As HDR)
            Call Initialize()
            m_PicSize = v_HDR.Size
            ' The flip goes with the pixels, so GetValue reads the copy as it reads the source.
            m_Flip = v_HDR.m_Flip

            Call CreateBuffer(m_PicSize)
            ' Inclusive bounds match the arrays, which CreateBuffer sizes with the width and
            ' height as upper bounds.
            For Width As Integer = 0 To m_PicSize.Width
                For Height As Integer = 0 To m_PicSize.Height
                    m_arHDR(Width, Height, 0) = v_HDR.m_arHDR(Width, Height, 0)
                    m_arHDR(Width, Height, 1) = v_HDR.m_arHDR(Width, Height, 1)
                    m_arHDR(Width, Height, 2) = v_HDR.m_arHDR(Width, Height, 2)
                    m_arHDR(Width, Height, 3) = v_HDR.m_arHDR(Width, Height, 3)
                Next Height
            Next Width
        End Sub

#Region "Variables"


#End Region

        ''' <summary>
        ''' Leaves an empty picture with a 1 by 1 RGBE array and marks the attributes as changed, so
        ''' the first ToBitmap draws the whole picture; any failure is wrapped in
        ''' Exception.Exception.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_strNote = ""

                ' *** File Type
                g_WFFileType = impFileType.OnlyReturn

                m_arTest = New String() {"+Y", "-Y", "+X", "-X"}

                m_ChangingAttributes = True

                ' *** New Buffer Bitmap
                m_HighBoundWidth = 0
                m_HighBoundHeight = 0
                ReDim m_arHDR(m_HighBoundWidth, m_HighBoundHeight, 3)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The pixel array and lookup table are dropped on the first call only, but the base
        ''' Dispose runs on every call.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not (m_Disposed) Then
                m_arHDR = Nothing
                arPrecalcHDRSingle = Nothing
            End If
            MyBase.Dispose(disposing)

            m_Disposed = True
        End Sub

#Region "Property"
        Public Property Note() As String
            Get
                Return m_strNote
            End Get
            Set(ByVal Value As String)
                m_strNote = Value
            End Set
        End Property
#End Region

#Region "Method Public"
        ''' <summary>
        ''' An empty name leaves a 1 by 1 array and returns without opening a file. The project's
        ''' FileNotFoundException passes through unchanged, and every other error is wrapped in
        ''' Exception.Exception.
        ''' </summary>
        Public Overrides Sub LoadPicture(ByVal strFileName As String)
            Try
                m_strFileName = strFileName

                If strFileName = "" Then
                    m_HighBoundWidth = 0
                    m_HighBoundHeight = 0
                    ReDim m_arHDR(m_HighBoundWidth, m_HighBoundHeight, 3)
                    Exit Sub
                End If

                Call Init()
                Call LoadPicturePriv(strFileName)
            Catch ex As Exception.FileNotFoundException
                Throw ex
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' A blank or whitespace-only name returns without writing. A row that fails raises
        ''' FileWriteException, which the catch wraps like any other error, and the writer is
        ''' disposed on every path.
        ''' </summary>
        Public Overrides Sub SavePicture(ByVal strFileName As String)
            Dim strHeader As String
            Dim Y As Integer

            Dim tFile As FileBinaryWriter = Nothing

            If Trim(strFileName) = "" Then
                Return
            End If
            Try
                tFile = New FileBinaryWriter(strFileName)

                strHeader = ""
                strHeader = strHeader & "#?RADIANCE" & vbLf
                If m_strNote <> "" Then
                    ' Line feeds become spaces so the note stays on one header line; the field
                    ' keeps the flattened text, so Note returns it after the save.
                    m_strNote = m_strNote.Replace(vbLf, " ")
                    strHeader = strHeader & "#" & m_strNote & vbLf
                End If
                strHeader = strHeader & "SOFTWARE=" & "NOW3D2" & vbLf
                strHeader = strHeader & "FORMAT=32-bit_rle_rgbe" & vbLf
                strHeader = strHeader & "EXPOSURE=1.0000000000000" & vbLf
                ' The empty line ends the header variables, and the resolution line follows it.
                strHeader = strHeader & vbLf
                ' Height comes first with -Y and width second with +X, the order LoadPicturePriv
                ' parses as Y then X.
                strHeader = strHeader & "-Y " & CStr(m_PicSize.Height) & " +X " & CStr(m_PicSize.Width) & vbLf

                tFile.Write(strHeader)

                ' Locks on the array object for the whole write, so other code locking on the same
                ' array waits until every row is out.
                SyncLock m_arHDR
                    For Y = 0 To m_PicSize.Height - 1
                        If Not (ScanLine_Writer(tFile, Y)) Then
                            Throw New Exception.FileWriteException
                        End If
                    Next Y
                End SyncLock
                Call tFile.CloseWrite()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            Finally
                If Not tFile Is Nothing Then
                    tFile.Dispose()
                End If
            End Try
        End Sub

        ' Goal     : Return image buffer value
        ' Param    : TX TY
        ' Return   : Color.ColorF
        Public Overrides Function GetValue(ByVal TX As Integer, ByVal TY As Integer) As Color.ColorF
            Dim R As Integer
            Dim G As Integer
            Dim B As Integer
            Dim E As Integer
            Try
                If m_arHDR.Length > 0 Then
                    ' A flipped axis mirrors the coordinate: with width 640 and Flip.X set, TX 0
                    ' reads stored column 639. Coordinates still out of range then give
                    ' ColorF.Zero instead of an exception.
                    If m_Flip.X = True Then
                        TX = m_PicSize.Width - TX - 1
                    End If
                    If m_Flip.Y = True Then
                        TY = m_PicSize.Height - TY - 1
                    End If
                    If TX < 0 Or TY < 0 Or TX > m_HighBoundWidth Or TY > m_HighBoundHeight Then
                        Return Color.ColorF.Zero
                    End If
                    ' The exponent byte selects the row of the lookup table, and each mantissa
                    ' selects the column.
                    R = m_arHDR(TX, TY, 0)
                    G = m_arHDR(TX, TY, 1)
                    B = m_arHDR(TX, TY, 2)
                    E = m_arHDR(TX, TY, 3)

                    Return New Color.ColorF(arPrecalcHDRSingle(E, R), arPrecalcHDRSingle(E, G), arPrecalcHDRSingle(E, B))
                End If
                Return Color.ColorF.Zero
            Catch ex As Threading.ThreadAbortException
                Throw ex
            Catch ex As Threading.ThreadInterruptedException
                Throw ex
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function

        ' Goal     : Set value to image buffer
        ' Param    : TX TY v_color
        Public Overrides Sub SetValue(ByVal TX As Integer, ByVal TY As Integer, ByVal v_Color As Color.ColorF)
            Dim Exp As Integer
            Dim RGB(2) As Double
            Dim Multiplier As Double

            ' Flipped as in GetValue, so a value set at (TX, TY) is read back at (TX, TY).
            If m_Flip.X = True Then
                TX = m_PicSize.Width - TX - 1
            End If
            If m_Flip.Y = True Then
                TY = m_PicSize.Height - TY - 1
            End If

            ' Unlike GetValue, there is no range check here, so coordinates outside the array
            ' throw.
            RGB(0) = v_Color.R
            RGB(1) = v_Color.G
            RGB(2) = v_Color.B

            ' The largest component decides the shared exponent, so it gets the widest mantissa,
            ' and the other components are scaled by the same factor.
            Multiplier = RGB(0)
            If RGB(1) > Multiplier Then Multiplier = RGB(1)
            If RGB(2) > Multiplier Then Multiplier = RGB(2)

            ' A color whose brightest component is below 1e-32, which includes all-zero and
            ' all-negative colors, is stored as four zero bytes and decodes through entry (0, 0).
            If Multiplier < 1.0E-32 Then
                m_arHDR(TX, TY, 0) = 0
                m_arHDR(TX, TY, 1) = 0
                m_arHDR(TX, TY, 2) = 0
                m_arHDR(TX, TY, 3) = 0
                Exit Sub
            End If

            ' frexp returns Multiplier / 2^Exp, so the factor becomes 256 / 2^Exp. For (3, 1.5,
            ' 0), Exp is 2 and the factor is 64, giving bytes 192, 96 and 0 with exponent byte
            ' 130.
            Multiplier = frexp(Multiplier, Exp) * 256 / Multiplier
            ' Each scaled component is clamped to 0..255 before CByte, so negative components
            ' store 0, and CByte rounds to the nearest byte.
            m_arHDR(TX, TY, 0) = CByte(Math.Min(Math.Max(CSng(RGB(0) * Multiplier), CSng(0)), CSng(255)))
            m_arHDR(TX, TY, 1) = CByte(Math.Min(Math.Max(CSng(RGB(1) * Multiplier), CSng(0)), CSng(255)))
            m_arHDR(TX, TY, 2) = CByte(Math.Min(Math.Max(CSng(RGB(2) * Multiplier), CSng(0)), CSng(255)))
            ' Exp + 128 must fall in 0..255, or CByte throws OverflowException.
            m_arHDR(TX, TY, 3) = CByte(CInt(Exp + 128))
        End Sub

        ' Goal     : Create image buffer
        ' Param    : v_PicSize
        Public Overrides Sub CreateBuffer(ByVal v_PicSize As System.Drawing.Size)
            Dim intLenLine As Integer

            ' Sets the array bounds and the display Buffer, but not m_PicSize, which callers set.
            ' The row stride 3 * W + W Mod 4 is always a multiple of four: W = 5 gives 15 + 1 = 16
            ' bytes.
            m_HighBoundWidth = v_PicSize.Width
            m_HighBoundHeight = v_PicSize.Height
            ReDim m_arHDR(m_HighBoundWidth, m_HighBoundHeight, 3)
            intLenLine = v_PicSize.Width * 3 + v_PicSize.Width Mod 4
            ReDim Buffer(0 To (CInt(v_PicSize.Height) * intLenLine - 1))
        End Sub

        ' Goal     : Set value to image buffer and initialize buffer at value
        ' Param    : v_PicSize v_Backcolor
        Public Overrides Sub ResetBuffer(ByVal v_PicSize As System.Drawing.Size, ByVal v_BackColor As Color.ColorF)
            m_PicSize = v_PicSize
            ' The new picture is not the loaded file, so the file's flip is dropped and
            ' SetValue(0, 0) below writes stored pixel (0, 0).
            m_Flip = Flag3D.False

            CreateBuffer(v_PicSize)

            Call SetValue(0, 0, v_BackColor)
            For Width As Integer = 0 To m_PicSize.Width
                For Height As Integer = 0 To m_PicSize.Height
                    m_arHDR(Width, Height, 0) = m_arHDR(0, 0, 0)
                    m_arHDR(Width, Height, 1) = m_arHDR(0, 0, 1)
                    m_arHDR(Width, Height, 2) = m_arHDR(0, 0, 2)
                    m_arHDR(Width, Height, 3) = m_arHDR(0, 0, 3)
                Next Height
            Next Width
        End Sub

        ''' <summary>
        ''' Raises the redraw flag and rebuilds the lookup table, so the current ExposurePrecalc and
        ''' GammaPrecalc reach GetValue and the next ToBitmap.
        ''' </summary>
        Protected Overrides Sub AttributesChanged()
            m_ChangingAttributes = True
            Call Precalcule()
        End Sub


        ''' <summary>
        ''' Fills r_Buffer, which must hold Height rows at the padded stride, writing red at offset
        ''' +2, green at +1 and blue at +0 of each three-byte slot, without applying m_Flip. It
        ''' starts at StartPoint, runs to the end of that row and then through whole rows, and stops
        ''' after NumPixels pixels when NumPixels is positive.
        ''' </summary>
        Public Sub ToBitmapBuffer(ByVal StartPoint As Point2D, ByRef r_Buffer() As Byte, Optional ByVal NumPixels As Integer = 0)
            Dim efTempColor(2) As Single
            Dim RGB(2) As Single
            Dim dpH As Integer

            Dim X As Integer
            Dim Y As Integer
            Dim StartX As Integer
            Dim intLenLine As Integer
            Dim intTempIndex As Integer

            Dim TotalPixels As Integer
            Dim eR As Byte
            Dim eG As Byte
            Dim eB As Byte
            Dim eE As Byte

            intLenLine = m_PicSize.Width * 3 + m_PicSize.Width Mod 4
            ' After an attribute change, the whole picture is drawn whatever the caller asked for.
            If m_ChangingAttributes Then
                StartPoint = New Point2D(0, 0)
                NumPixels = 0
            End If

            ' *** Variables
            StartX = StartPoint.X
            TotalPixels = 0

            ' *** Traitement
            For Y = StartPoint.Y To m_PicSize.Height - 1
                intTempIndex = intLenLine * Y
                For X = StartX To m_PicSize.Width - 1
                    TotalPixels += 1
                    ' With width 6, start (3, 1) and NumPixels 5, this writes (3,1), (4,1), (5,1),
                    ' (0,2) and (1,2); the sixth count trips this test, and the same test after
                    ' the row leaves the outer loop.
                    If NumPixels < TotalPixels And NumPixels > 0 Then
                        Exit For
                    End If
                    dpH = CInt(X * 3 + intTempIndex)

                    eR = m_arHDR(X, Y, 0)
                    eG = m_arHDR(X, Y, 1)
                    eB = m_arHDR(X, Y, 2)
                    eE = m_arHDR(X, Y, 3)

                    ' Each component is looked up by exponent and mantissa, scaled by 255 and
                    ' passed through QuickMin with 255 before the byte conversion.
                    r_Buffer(dpH + 2) = CByte(QuickMin(arPrecalcHDRSingle(eE, eR) * CSng(255), CSng(255)))
                    r_Buffer(dpH + 1) = CByte(QuickMin(arPrecalcHDRSingle(eE, eG) * CSng(255), CSng(255)))
                    r_Buffer(dpH + 0) = CByte(QuickMin(arPrecalcHDRSingle(eE, eB) * CSng(255), CSng(255)))
                Next X
                StartX = 0
                If NumPixels < TotalPixels And NumPixels > 0 Then
                    Exit For
                End If
            Next Y

            ' *** Reset attributes changing variable
            m_ChangingAttributes = False
        End Sub

        ' Goal     : build bitmap buffer of image (only for display on screen)
        ' Param    : start_point NumPixels
        ' Return   : bitmap
        Public Function ToBitmap(ByVal StartPoint As Point2D, Optional ByVal NumPixels As Integer = 0) As Bitmap
            Dim intLenLine As Integer

            ' The class Buffer is kept between calls, so a partial draw keeps the pixels drawn
            ' earlier; only after an attribute change is it reallocated for the current size and
            ' filled whole.
            If m_ChangingAttributes Then
                StartPoint = New Point2D(0, 0)
                NumPixels = 0
                intLenLine = m_PicSize.Width * 3 + m_PicSize.Width Mod 4
                ReDim Buffer(0 To (CInt(m_PicSize.Height) * intLenLine))
            End If

            ToBitmapBuffer(StartPoint, Buffer, NumPixels)
            Dim b As New Bitmap
            b.SetBuffer(m_PicSize, Buffer)

            ' *** Reset attributes changing variable
            m_ChangingAttributes = False

            Return b
        End Function

        ''' <summary>
        ''' Exp is the truncated base-2 logarithm plus one, and the result is Number / 2^Exp,
        ''' computed as 2^log2(Number) / 2^Exp. For 3, log2 is about 1.585, so Exp is 2 and the
        ''' result is 0.75; for 0.3, log2 is about -1.737, which truncates to -1, so Exp is 0 and
        ''' the result is 0.3. Number must be positive for Math.Log.
        ''' </summary>
        Private Function frexp(ByVal Number As Single, ByRef Exp As Integer) As Single
            Exp = CInt(Fix(Math.Log(Number) / m_cstLog2)) + 1
            Return CSng(Math.Pow(2, (Math.Log(Number) / m_cstLog2)) / Math.Pow(2, Exp))
        End Function

        ''' <summary>
        ''' Double version of the same steps; SetValue calls it after its 1e-32 check, so Number is
        ''' positive.
        ''' </summary>
        Private Function frexp(ByVal Number As Double, ByRef Exp As Integer) As Double
            Exp = CInt(Fix(Math.Log(Number) / m_cstLog2)) + 1
            Return Math.Pow(2, (Math.Log(Number) / m_cstLog2)) / Math.Pow(2, Exp)
        End Function
#End Region

#Region "Method Private"
        Public Event OnHeaderLoaded(ByVal v_Size As System.Drawing.Size)

        ''' <summary>
        ''' Clears both load flags and sets g_bEnd True; LoadPicture calls it before each load.
        ''' </summary>
        Public Sub Init()
            m_HDRLoading = False
            m_HDRReLoading = False
            g_bEnd = True
        End Sub

        ''' <summary>
        ''' Fills all 65,536 entries; it runs at the start of each load and from AttributesChanged.
        ''' </summary>
        Private Sub Precalcule()
            Dim pByte As Integer
            Dim pByte1 As Integer
            Dim cTemp As Double

            ReDim arPrecalcHDRSingle(255, 255)
            For pByte = 0 To 255
                For pByte1 = 0 To 255
                    cTemp = g_HDRExp(pByte) * ExposurePrecalc
                    cTemp *= pByte1
                    cTemp = cTemp ^ GammaPrecalc
                    arPrecalcHDRSingle(pByte, pByte1) = CSng(cTemp)
                Next pByte1
            Next pByte
        End Sub


        ' Goal     : Load picture
        ' Param    : FileName
        Private Sub LoadPicturePriv(ByVal strFileName As String)
            Dim strHeader As String
            Dim strBuffer As String

            Dim tHDRFile As FileBinaryReader = Nothing

            ' Reads the file in two passes: the text header through file number 1 up to the
            ' resolution line, then the pixel data through a FileBinaryReader that skips g_ByteNum
            ' bytes and decodes one scanline per row.
            Try
                GC.Collect()

                If strFileName = "" Then
                    Return
                End If


                g_bEnd = False
                m_strFileName = strFileName


                Dim Y As Integer
                Dim Temp As Integer
                Dim UndefType As Boolean

                m_HDRLoading = True
                m_HDRReLoading = False

                UndefType = False
                m_PicSize = New System.Drawing.Size(0, 0)

                ' The table is built before any pixel is read, so GetValue works as soon as the
                ' load ends.
                Call Precalcule()
                ' After the header scan, g_ByteNum is the offset where pixel data starts, and it
                ' is also what the scan compares against m_cstMaxHeaderLenght.
                g_ByteNum = 0

                m_strFileName = strFileName

                If Not IO.File.Exists(strFileName) Then
                    Throw New System.IO.FileNotFoundException
                End If

                ' Legacy file number 1, opened binary and read-only; it is closed after the header
                ' scan and again in Finally.
                FileOpen(1, strFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, 1)

                While EOF(1) = False And g_bEnd = False And g_ByteNum <= m_cstMaxHeaderLenght And UndefType = False
                    strBuffer = GetLine()

                    ' The first token of the line is compared with m_arTest; a line that matches
                    ' no axis token is passed over.
                    strBuffer = " " & strBuffer
                    strHeader = FileManager.GetValueBySpaceDelimiter(strBuffer)
                    For Temp = 0 To 3
                        If strHeader = m_arTest(Temp) Then
                            UndefType = True
                            Exit For
                        End If
                    Next Temp

                    ' For "-Y 480 +X 640", index 1 matches, so Flip.Y is True and Height is 480;
                    ' the next token matches index 2, so Flip.X is False and Width is 640.
                    ' UndefType ends True only when both axes match, and otherwise the scan moves
                    ' to the next line.
                    If UndefType = True Then
                        UndefType = False
                        ' Temp 0 or 1 means the line starts with the Y axis; 2 or 3 means it
                        ' starts with X.
                        If Temp <= 1 Then
                            m_Flip.Y = CBool(Temp = 1)
                            ' *** Lecture Height

                            m_PicSize.Height = CInt(Val(FileManager.GetValueBySpaceDelimiter(strBuffer)))
                            strHeader = FileManager.GetValueBySpaceDelimiter(strBuffer)
                            For itemp As Integer = 2 To 3
                                If strHeader = m_arTest(itemp) Then
                                    m_Flip.X = CBool(itemp = 3)
                                    ' *** Lecture Width
                                    m_PicSize.Width = CInt(Val(FileManager.GetValueBySpaceDelimiter(strBuffer)))
                                    UndefType = True
                                    Exit For
                                End If
                            Next itemp
                        Else

                            m_Flip.X = CBool(Temp = 3)

                            ' *** Lecture Width
                            m_PicSize.Width = CInt(Val(FileManager.GetValueBySpaceDelimiter(strBuffer)))
                            strHeader = FileManager.GetValueBySpaceDelimiter(strBuffer)
                            For itemp As Integer = 0 To 1
                                If strHeader = m_arTest(itemp) Then
                                    m_Flip.Y = CBool(itemp = 1)
                                    ' *** Lecture Height
                                    m_PicSize.Height = CInt(Val(FileManager.GetValueBySpaceDelimiter(strBuffer)))
                                    UndefType = True
                                    Exit For
                                End If
                            Next itemp
                        End If
                    End If
                End While
                FileClose(1)

                ' *** Lecture Width Height
                If UndefType = True Then

                    ' Negative sizes are rejected; a size that is not a number reads as 0 through
                    ' Val.
                    If m_PicSize.Width < 0 OrElse m_PicSize.Height < 0 Then
                        Throw New Exception.FileTypeWrongException
                    End If

                    ' *** Each scanline needs at least its 4 byte header and, for each of the
                    ' *** 4 components, one 2 byte run for every 127 pixels
                    Dim lngDataLength As Long = New IO.FileInfo(strFileName).Length - CLng(g_ByteNum)
                    Dim lngMinLineLength As Long = 4 + 8 * ((CLng(m_PicSize.Width) + 126) \ 127)
                    ' With width 640, (640 + 126) \ 127 = 6 runs per component, so a row needs at
                    ' least 4 + 48 = 52 bytes, and height 480 needs 24,960 bytes after the header.
                    If CLng(m_PicSize.Height) * lngMinLineLength > lngDataLength Then
                        Throw New Exception.FileTypeWrongException
                    End If

                    ' Listeners get the size before any pixel data is read.
                    RaiseEvent OnHeaderLoaded(m_PicSize)

                    m_HighBoundWidth = m_PicSize.Width
                    m_HighBoundHeight = m_PicSize.Height
                    ReDim m_arHDR(m_HighBoundWidth, m_HighBoundHeight, 3)
                    ' The next ToBitmap sizes its buffer to this picture and draws it whole.
                    m_ChangingAttributes = True
                Else

                    Throw New Exception.FileTypeWrongException
                End If

                ' Opens the file again and skips the header bytes counted during the scan, so the
                ' next byte read is the first scanline header.
                tHDRFile = FileManager.OpenBinaryFile(m_strFileName, BinaryType.bin_little)
                tHDRFile.ReadBytes(g_ByteNum)

                For Y = 0 To m_PicSize.Height - 1
                    If Not (ScanLine_Reader(tHDRFile, Y)) Then
                        Throw New Exception.FileTypeWrongException
                    End If
                Next Y

                g_bEnd = True
                m_HDRLoading = False

                ' *** if wanted to load an other file
                If m_HDRReLoading Then

                    ' LoadPicture starts over with Init, so the new load begins with cleared
                    ' flags.
                    Call Me.LoadPicture(m_strFileName)
                End If
                GC.Collect()
            Catch ex As System.IO.FileNotFoundException
                g_bEnd = True
                m_HDRLoading = False
                ' The missing file becomes the project's FileNotFoundException, which LoadPicture
                ' rethrows unchanged.
                Throw New BELSAZO.Exception.FileNotFoundException(strFileName, ex)
            Catch ex As Exception.FileTypeWrongException
                ' A wrong file type becomes a System.Exception whose message carries the file
                ' name.
                Throw New System.Exception("File type wrong! (" & strFileName & ")", ex)
            Catch ex As System.Exception
                g_bEnd = True
                m_HDRLoading = False
                Throw ex
            Finally
                FileClose(1)
                If Not tHDRFile Is Nothing Then
                    tHDRFile.Dispose()
                    tHDRFile = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Decodes one row: a four-byte header whose first byte must be 2, then the four components
        ''' in turn, each as packets until Width values are filled. A count above 128 is a run of
        ''' count - 128 copies of the next byte; any other count is that many literal bytes. Any
        ''' exception returns False.
        ''' </summary>
        Private Function ScanLine_Reader(ByRef v_File As FileBinaryReader, ByVal Y As Integer) As Boolean
            Dim I As Integer
            Dim Count As Integer
            Dim J As Integer
            Dim K As Integer
            Dim W As Integer
            Dim ScanLineIndex As Integer

            Dim E As Byte
            Dim R As Byte
            Dim G As Byte
            Dim B As Byte

            Try
                If v_File.getBinaryChar() <> 2 Then
                    Return False
                End If

                ' The other three header bytes are skipped without being checked.
                v_File.getBinaryReadNext(ValueType.[char])
                v_File.getBinaryReadNext(ValueType.[char])
                v_File.getBinaryReadNext(ValueType.[char])

                ScanLineIndex = Y
                I = 0
                Count = 0

                For W = 0 To 3
                    J = -1
                    While J < m_PicSize.Width - 1
                        E = CByte(v_File.getBinaryChar())
                        If E > 128 Then
                            E = CByte(E - 128)
                            B = CByte(v_File.getBinaryChar())
                            ' Counts are clipped to what is left of the row: with width 10 and
                            ' eight values filled (J = 7), a run of 5 writes only 2.
                            For K = 1 To If(E + J + 1 > m_PicSize.Width, m_PicSize.Width - (J + 1), E)
                                m_arHDR(J + 1, ScanLineIndex, W) = B
                                J += 1
                            Next K
                        Else
                            Dim arByte() As Byte = v_File.ReadBytes(If(E + J + 1 > m_PicSize.Width, m_PicSize.Width - (J + 1), E))

                            For K = 1 To If(E + J + 1 > m_PicSize.Width, m_PicSize.Width - (J + 1), E)
                                m_arHDR(J + 1, ScanLineIndex, W) = arByte(K - 1)
                                J += 1
                            Next K
                        End If

                        Count = Count + 1
                        ' Every 50 packets, if loading is ending or a reload is pending, window
                        ' messages are pumped and True is returned with the row unfinished.
                        If Count = 50 Then
                            Count = 0
                            If g_bEnd = True Or m_HDRReLoading = True Then
                                System.Windows.Forms.Application.DoEvents()
                                Return True
                            End If
                        End If
                    End While
                Next W
                Return True
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the scanline header bytes 2, 2, width high byte and width low byte, then the four
        ''' component streams; any runtime error jumps to Puke and returns False.
        ''' </summary>
        Private Function ScanLine_Writer(ByVal myFile As FileBinaryWriter, ByVal Y As Integer) As Boolean
            On Error GoTo Puke

            Dim K As Integer

            Dim strTemp As String
            Dim strHex As String

            strTemp = Chr(&H2) ' header
            strTemp = strTemp & Chr(&H2)
            strHex = Hex(m_PicSize.Width)
            ' Keeps the last four hex digits, zero-padded: width 300 gives "12C", then "012C", so
            ' the bytes are 1 and 44 (1 * 256 + 44 = 300).
            strHex = ("0000" & strHex).Substring(Len(strHex))
            strTemp = strTemp & Chr(CInt("&H" & Left(strHex, 2)))
            strTemp = strTemp & Chr(CInt("&H" & Right(strHex, 2)))

            ' -- Write the scanline header
            myFile.Write(strTemp)

            For K = 0 To 3
                RGBE_WriteBytes_RLE(myFile, K, Y)
            Next K
            Return True

Puke:

            Return False
        End Function


        ''' <summary>
        ''' Encodes one component of row Y in the packet form ScanLine_Reader decodes: 128 + n then
        ''' a byte for a run of n, or n then n bytes for literals.
        ''' </summary>
        Private Sub RGBE_WriteBytes_RLE(ByVal myFile As FileBinaryWriter, ByVal Comp As Integer, ByVal Y As Integer)
            Dim I As Integer
            Dim J As Integer
            Dim K As Integer
            Dim W As Integer
            Dim BytesWritten As Integer
            Dim Buffer(1) As Byte

            I = 0

            While I < m_PicSize.Width
                J = I
                K = 0
                W = 0

                ' Steps J forward one run at a time until a run of at least four equal bytes
                ' starts at J, with its length in K, or the row ends; W keeps the length of the
                ' run just before J.
                While K < 4 And J < m_PicSize.Width
                    J += K
                    W = K
                    K = 1
                    ' And does not short-circuit, so the IIf keeps the index in range by comparing
                    ' J with itself when J + K reaches the width; K < 127 keeps 128 + K within a
                    ' byte.
                    While m_arHDR(J, Y, Comp) = m_arHDR(CInt(IIf(J + K >= m_PicSize.Width, J, J + K)), Y, Comp) And J + K < m_PicSize.Width And K < 127
                        K = K + 1
                    End While
                End While

                ' -- If we found a repeating sequence, encode it
                If W > 1 And W = J - I Then

                    Buffer(0) = CByte(128 + W)
                    Buffer(1) = m_arHDR(I, Y, Comp)

                    myFile.Write(Buffer(0))
                    myFile.Write(Buffer(1))

                    I = J

                Else

                    ' Any other stretch before J goes out as literal packets.
                    While I < J

                        ' -- Write out the raw data
                        BytesWritten = J - I
                        ' At most 128 literals per packet, since a count above 128 would be read
                        ' back as a run.
                        If BytesWritten > 128 Then BytesWritten = 128
                        myFile.Write(CByte(BytesWritten))
                        For L As Integer = 1 To BytesWritten
                            myFile.Write(m_arHDR(I + (L - 1), Y, Comp))
                        Next L
                        I += BytesWritten
                    End While
                End If

                ' -- Write out the repeating sequence
                If K >= 4 Then

                    Buffer(0) = CByte(128 + K)
                    Buffer(1) = m_arHDR(J, Y, Comp)

                    myFile.Write(Buffer(0))
                    myFile.Write(Buffer(1))
                    I += K
                End If
            End While

        End Sub

#End Region

    End Class

End Namespace
