' Provides shared path and token helpers plus three file classes: a text reader over a legacy VB
' file number, a binary reader that decodes little- or big-endian values from a stream, and a
' binary writer that buffers bytes in memory. FileManager's shared factories are how code outside
' the assembly obtains the two readers, because their constructors are Friend. Each reader keeps
' its own byte counter beside the underlying file position. Each class releases its file in
' Dispose. Under Option Compare Text, every string = and <> in this file ignores case.
Option Compare Text
Option Strict On
Option Explicit On

Namespace File
''' <summary>
''' Every member is Shared, so callers use the class without creating an instance.
''' </summary>
Public NotInheritable Class FileManager
    Inherits DisposableBase

    ''' <summary>
    ''' Public, writable shared cultures for US English and Italian; assigning a new object here
    ''' changes it for every caller.
    ''' </summary>
    Public Shared EngCultureInfo As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
    Public Shared ItCultureInfo As Globalization.CultureInfo = New Globalization.CultureInfo("it-IT")
    ''' <summary>
    ''' Opens a file by name for binary reading; ByteIndex starts at zero and byte order follows
    ''' FileBinaryType.
    ''' </summary>
    Public Shared Function OpenBinaryFile(ByVal strFileName As String, ByVal FileBinaryType As BinaryType) As FileBinaryReader
        Return New FileBinaryReader(strFileName, FileBinaryType)
    End Function
    ''' <summary>
    ''' Wraps an already open stream. Passing 0 for file_length makes the reader use the stream
    ''' length, and _ByteIndex seeds ByteIndex without moving the stream. Disposing the returned
    ''' reader also closes this stream.
    ''' </summary>
    Public Shared Function OpenBinaryFile(ByVal _StreamReader As IO.Stream, ByVal file_length As Integer, ByVal _ByteIndex As Integer, ByVal FileBinaryType As BinaryType) As FileBinaryReader
        Return New FileBinaryReader(_StreamReader, file_length, _ByteIndex, FileBinaryType)
    End Function
    Public Shared Function OpenTextFile(ByVal strFileName As String, ByVal v_WFFileType As FileTextReader.FileTextType) As FileTextReader
        Return New FileTextReader(strFileName, v_WFFileType)
    End Function
    ''' <summary>
    ''' Resolves strRelativeFile against the folder strFatherPath; drive-letter and network paths
    ''' pass through unchanged and empty input gives "". Example on Windows: "..\data\a.txt" with
    ''' "C:\models\sub\" trims the father to C:, models, sub, the ".." drops sub, and the result is
    ''' "C:\models\data\a.txt".
    ''' </summary>
    Public Shared Function GetAbsolutePath(ByVal strRelativeFile As String, ByVal strFatherPath As String) As String
        Dim ar_strSrcRelative() As String
        Dim ar_strFatherNew() As String
        Dim i As Integer, index As Integer
        Dim strFile As String = ""
        Try
            If strRelativeFile = "" Then
                Return ""
            End If
            ' A second character of ":" marks a drive-letter path such as "C:\x", which is already
            ' absolute.
            If Mid(strRelativeFile, 2, 1) = ":" Then
                Return strRelativeFile
            End If
            If CheckNetworkPath(strRelativeFile) Then
                Return strRelativeFile
            End If
            ReDim ar_strSrcRelative(0)
            ' A path mixing both separators is split only on backslashes; forward slashes are used
            ' only when no backslash exists.
            ar_strSrcRelative = Split(strRelativeFile, "\")
            If ar_strSrcRelative.Length - 1 = 0 Then
                ar_strSrcRelative = Split(strRelativeFile, "/")
            End If

            Dim bNetwork As Boolean = False

            ' The leading "\\" or "//" is removed before splitting so it does not produce empty
            ' segments, and it is put back on the first segment afterwards.
            If CheckNetworkPath(strFatherPath) Then
                strFatherPath = Mid(strFatherPath, 3)
                bNetwork = True
            End If

            ReDim ar_strFatherNew(0)
            ar_strFatherNew = Split(strFatherPath, "\")
            If ar_strFatherNew.Length - 1 = 0 Then
                ar_strFatherNew = Split(strFatherPath, "/")
            End If

            ' A father path with no separator at all, such as "models", is rejected as not found.
            If ar_strFatherNew.Length - 1 = 0 Then
                Throw New IO.FileNotFoundException
            End If

            ' A trailing separator leaves an empty last segment; dropping it stops a ".." from
            ' removing only that blank.
            If ar_strFatherNew(ar_strFatherNew.Length - 1) = "" Then
                ReDim Preserve ar_strFatherNew(ar_strFatherNew.Length - 1 - 1)
            End If

            If bNetwork Then
                ar_strFatherNew(0) = "\\" & ar_strFatherNew(0)
            End If

            index = 0
            ' Each leading ".." removes the father's last folder, but the first segment (drive or
            ' root) is never removed; index stops on the first real segment.
            For i = 0 To CInt(ar_strSrcRelative.Length - 1)
                If ar_strSrcRelative(i) = ".." Then
                    If ar_strFatherNew.Length - 1 > 0 Then
                        ReDim Preserve ar_strFatherNew(ar_strFatherNew.Length - 1 - 1)
                    End If
                Else
                    index = i
                    Exit For
                End If
            Next

            For i = 0 To CInt(ar_strFatherNew.Length - 1)
                ' An empty first segment is the root of a path such as "/home/models".
                If ar_strFatherNew(i) <> "" Or i = 0 Then
                    strFile &= ar_strFatherNew(i) & IO.Path.DirectorySeparatorChar
                End If
            Next
            ' Middle segments are joined with the platform separator, and empty ones from doubled
            ' separators are dropped; the file name is appended last with no separator after it.
            For i = index To CInt(ar_strSrcRelative.Length - 1 - 1)
                If ar_strSrcRelative(i) <> "" Then
                    strFile &= ar_strSrcRelative(i) & IO.Path.DirectorySeparatorChar
                End If
            Next
            strFile &= ar_strSrcRelative(ar_strSrcRelative.Length - 1)
            Return strFile
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Expresses strFile relative to the folder strFatherPath, always with "/" separators. Example:
    ''' "C:\models\data\a.txt" against "C:\models\sub" shares two segments, needs 3 - 2 = 1 step up,
    ''' and gives "../data/a.txt".
    ''' </summary>
    Public Shared Function GetRelativePath(ByVal strFile As String, ByVal strFatherPath As String) As String
        Dim ar_strSrcRelative() As String
        Dim ar_strFatherNew() As String
        Dim i As Integer
        Dim value As Integer = 0, num_passi As Integer
        Dim strFile_R As String = ""
        Try
            If strFile = "" Then
                Return ""
            End If
            Dim bNetwork As Boolean = False

            If CheckNetworkPath(strFile) Then
                strFile = Mid(strFile, 3)
                bNetwork = True
            End If

            ReDim ar_strSrcRelative(0)
            ar_strSrcRelative = Split(strFile, "\")
            If ar_strSrcRelative.Length - 1 = 0 Then
                ar_strSrcRelative = Split(strFile, "/")
            End If

            If ar_strSrcRelative(ar_strSrcRelative.Length - 1) = "" Then
                ReDim Preserve ar_strSrcRelative(ar_strSrcRelative.Length - 1 - 1)
            End If
            If bNetwork Then
                ar_strSrcRelative(0) = "\\" & ar_strSrcRelative(0)
            End If

            bNetwork = False
            If CheckNetworkPath(strFatherPath) Then
                strFatherPath = Mid(strFatherPath, 3)
                bNetwork = True
            End If

            ReDim ar_strFatherNew(0)
            ar_strFatherNew = Split(strFatherPath, "\")
            If ar_strFatherNew.Length - 1 = 0 Then
                ar_strFatherNew = Split(strFatherPath, "/")
            End If

            If ar_strFatherNew(ar_strFatherNew.Length - 1) = "" Then
                ReDim Preserve ar_strFatherNew(ar_strFatherNew.Length - 1 - 1)
            End If
            If bNetwork Then
                ar_strFatherNew(0) = "\\" & ar_strFatherNew(0)
            End If

            value = 0
            ' Counts matching leading segments case-insensitively. Once the file path runs out of
            ' segments, the remaining father segments are simply not counted.
            For i = 0 To CInt(ar_strFatherNew.Length - 1)
                If CInt(ar_strSrcRelative.Length - 1) >= i Then
                    If UCase(ar_strSrcRelative(i)) <> UCase(ar_strFatherNew(i)) Then
                        Exit For
                    Else
                        value += 1
                    End If
                End If
            Next
            ' With no common first segment, such as different drives, no "../" is emitted and the
            ' whole file path is returned joined with "/".
            If value = 0 Then
                num_passi = 0
            Else
                num_passi = ar_strFatherNew.Length - 1 + 1 - value
            End If
            For i = 1 To num_passi
                strFile_R &= "../"
            Next
            For i = value To CInt(ar_strSrcRelative.Length - 1 - 1)
                strFile_R &= ar_strSrcRelative(i) & "/"
            Next
            strFile_R &= ar_strSrcRelative(ar_strSrcRelative.Length - 1)
            Return strFile_R
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Shortens a path for display to its first two levels, then "...\" when deeper folders exist,
    ''' then the file name. "C:\models\sub\deep\a.txt" becomes "C:\models\...\a.txt", while
    ''' "C:\models\a.txt" is unchanged.
    ''' </summary>
    Public Shared Function GetShortPath(ByVal v_strPath As String) As String
        Try
            Dim intPos As Integer
            Dim m_strUnit As String
            intPos = 0

            ' The two searches leave intPos on the second backslash, or 0 when there are fewer
            ' than two; if the first search fails, the second starts again at 1.
            intPos = InStr(intPos + 1, v_strPath, "\", vbTextCompare)
            intPos = InStr(intPos + 1, v_strPath, "\", vbTextCompare)
            If intPos = 0 Then
                ' With fewer than two backslashes the first three characters are kept, which for
                ' "C:\a.txt" is the drive root "C:\".
                m_strUnit = Mid(v_strPath, 1, 3)
            Else
                If InStr(intPos + 1, v_strPath, "\", vbTextCompare) > 0 Then
                    m_strUnit = Mid(v_strPath, 1, intPos) & _
                    "..." & "\"
                Else
                    m_strUnit = Mid(v_strPath, 1, intPos)
                End If
            End If

            Dim m_StrStringa As String
            Dim i As Integer
            m_StrStringa = v_strPath
            i = 1
            ' Each pass cuts through the first remaining backslash. When none is left, InStr gives
            ' 0, Mid from 1 keeps the name, and the loop stops.
            While i > 0
                i = InStr(1, m_StrStringa, "\", vbTextCompare)
                m_StrStringa = Mid(m_StrStringa, i + 1)
            End While
            Return (m_strUnit & m_StrStringa)
        Catch ex As System.Exception
            ' Any failure returns the input untouched.
            Return v_strPath
        End Try
    End Function
    Public Shared Function CheckNetworkPath(ByVal strPath As String) As Boolean
        ' Either slash style counts as a network prefix, so both path methods accept
        ' "//server/share" as well as "\\server\share".
        Return Mid(strPath, 1, 2) = "\\" Or Mid(strPath, 1, 2) = "//"
    End Function

    Public Shared Function GetValueBySpaceDelimiter(ByRef strValue As String) As String
        Return GetValueByDelimiter(strValue, " ")
    End Function

    ''' <summary>
    ''' Consumes one token from the front of strValue, which is ByRef; calling it until strValue is
    ''' "" walks through every token. The delimiter search ignores case.
    ''' </summary>
    Public Shared Function GetValueByDelimiter(ByRef strValue As String, ByVal Delimiter As String) As String
        Dim value_rit As String
        Dim I As Integer
        ' Trimming here absorbs runs of spaces left after the previous token, so "12   34" still
        ' yields "12" and then "34".
        strValue = Trim(strValue)
        I = InStr(1, strValue, Delimiter, vbTextCompare)
        If I = 0 Then
            ' With no delimiter, the whole remainder is the last token and strValue is emptied.
            value_rit = strValue
            strValue = ""
        Else
            ' The returned token excludes the delimiter, which is also removed from strValue.
            ' Example: "12 34 56" returns "12" and leaves "34 56" in strValue.
            value_rit = Trim(Left(strValue, I - 1))
            strValue = Right(strValue, Len(strValue) - I - Len(Delimiter) + 1)
        End If
        Return value_rit
    End Function
End Class


''' <summary>
''' Reads text through a legacy VB file number opened in Binary mode, returning one line per GetLine
''' call, while ByteNum tracks the characters consumed.
''' </summary>
Public NotInheritable Class FileTextReader
    Inherits DisposableBase

    ''' <summary>
    ''' Normal reads lines with LineInput. OnlyReturn scans one character at a time, treats a lone
    ''' CR or LF as a line end and skips blank lines.
    ''' </summary>
    Public Enum FileTextType
        Normal
        OnlyReturn
    End Enum

    Private m_WFFileType As FileTextType
    Private m_ByteNum As Integer
    Private m_FileNumber As Integer

    Private Sub New()
        MyBase.New()
    End Sub
    Friend Sub New(ByVal strFileName As String, ByVal v_WFFileType As FileTextType)
        m_WFFileType = v_WFFileType
        m_ByteNum = 0

        ' FreeFile picks an unused file number, which Dispose later closes; the file opens
        ' read-only with a record length of 1.
        m_FileNumber = FreeFile()
        FileOpen(m_FileNumber, strFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, 1)
    End Sub
    ''' <summary>
    ''' The file number is closed only on an explicit Dispose, not on a finalizer pass.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                FileClose(m_FileNumber)
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
    Public ReadOnly Property ByteNum() As Integer
        Get
            Return m_ByteNum
        End Get
    End Property

    Public Function CheckEOF() As Boolean
        Return EOF(m_FileNumber)
    End Function

    Public Function GetLine() As String
        Dim ch As String
        Dim strLine As String
        Dim strValue As String = ""
        On Error Resume Next

        If m_WFFileType = FileTextType.Normal Then
            If Not EOF(m_FileNumber) Then
                strValue = LineInput(m_FileNumber)
            End If
            ' Only the returned text is counted, not the line terminator that LineInput consumed.
            m_ByteNum = m_ByteNum + Len(strValue)
        ElseIf m_WFFileType = FileTextType.OnlyReturn Then
            ch = ""
            strLine = ""
            ' Example: for "ab", CR, LF, "cd", the first call stops at CR and returns "ab". The
            ' next call reads the LF as an empty line, keeps reading, and returns "cd" once end of
            ' file is reached.
            While True
                strLine = strLine & ch
                ch = InputString(m_FileNumber, 1)
                ' Counts every character read, including terminators.
                m_ByteNum += 1
                If ch <> vbLf And ch <> vbCr And Not EOF(m_FileNumber) Then
                    Continue While
                Else
                    If ch <> vbLf And ch <> vbCr Then strLine = strLine & ch
                    strValue = strLine
                    ' An empty line before end of file, such as the LF after a CR, is skipped by
                    ' resetting ch and reading on.
                    If strLine = "" And Not EOF(m_FileNumber) Then
                        ch = ""
                    Else
                        Exit While
                    End If
                End If
            End While
        End If

        Return strValue
    End Function
End Class


''' <summary>
''' Reads numbers, bytes, strings and lines from a stream, reversing byte order for
''' non-little-endian files and advancing ByteIndex by each value's size.
''' </summary>
Public NotInheritable Class FileBinaryReader
    Inherits DisposableBase
    Private MyFile As IO.Stream
    Private m_FileReader As IO.BinaryReader
    Private m_ByteFile As Integer
    Private m_FileBinaryType As BinaryType
    ''' <summary>
    ''' Logical read counter advanced by every get and Read method. It is separate from the stream
    ''' position and starts at the offset given to the constructor.
    ''' </summary>
    Private m_ByteIndex As Integer

    ''' <summary>
    ''' Scratch buffers for big-endian reads; each read replaces them with the array that ReadBytes
    ''' returns.
    ''' </summary>
    Private ar2BinLE(1) As Byte
    Private ar4BinLE(3) As Byte
    Private ar8BinLE(7) As Byte

    Private Sub New()
        MyBase.New()
    End Sub
    Friend Sub New(ByVal strFileName As String, ByVal FileBinaryType As BinaryType)
        m_ByteFile = CInt(FileLen(strFileName) + 1)
        m_ByteIndex = 0
        m_FileBinaryType = FileBinaryType
        ' The StreamReader only opens the file; its BaseStream is read directly, so no text
        ' decoding takes place.
        Dim l_stream_r As New IO.StreamReader(strFileName)
        MyFile = l_stream_r.BaseStream
        m_FileReader = New IO.BinaryReader(MyFile)
    End Sub
    Friend Sub New(ByVal _FileReader As IO.Stream, ByVal file_length As Integer, ByVal _ByteIndex As Integer, ByVal FileBinaryType As BinaryType)
        m_ByteIndex = _ByteIndex
        m_FileBinaryType = FileBinaryType
        MyFile = _FileReader
        m_FileReader = New IO.BinaryReader(_FileReader)

        ' Length reads m_FileReader, so it must be assigned above; otherwise Length would return 0
        ' here.
        If file_length = 0 Then
            m_ByteFile = Me.Length + 1
        Else
            m_ByteFile = file_length
        End If
    End Sub
    ''' <summary>
    ''' Closes the reader and then the stream, including a stream the caller passed in.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If Not m_FileReader Is Nothing Then
                    m_FileReader.Close()
                End If
                If Not MyFile Is Nothing Then
                    MyFile.Close()
                    MyFile.Dispose()
                End If
            End If
            m_FileReader = Nothing
            MyFile = Nothing

        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
    Public ReadOnly Property Length() As Integer
        Get
            If Not m_FileReader Is Nothing Then
                Return CInt(m_FileReader.BaseStream.Length)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property ByteIndex() As Integer
        Get
            Return m_ByteIndex
        End Get
    End Property
    Public ReadOnly Property ByteNum() As Integer
        Get
            Return CInt(m_FileReader.BaseStream.Position)
        End Get
    End Property
    ''' <summary>
    ''' Moves the stream only; ByteIndex keeps its old value, so the two differ after a seek.
    ''' </summary>
    Public Function Seek(ByVal offset As Long, ByVal origin As IO.SeekOrigin) As Long
        Return m_FileReader.BaseStream.Seek(offset, origin)
    End Function
    Public ReadOnly Property Position() As Long
        Get
            Return m_FileReader.BaseStream.Position
        End Get
    End Property
    ''' <summary>
    ''' True once the stream position reaches its length, whatever ByteIndex holds.
    ''' </summary>
    Public Function CheckEOF() As Boolean
        Return Me.ByteNum >= Me.Length
    End Function
    Public ReadOnly Property File() As IO.Stream
        Get
            Return MyFile
        End Get
    End Property
    ''' <summary>
    ''' bin_little converts the bytes as read, in the host order of BitConverter; any other
    ''' BinaryType reverses them first. Example: bytes 01 02 give 513 for bin_little and 258
    ''' otherwise.
    ''' </summary>
    Public Function getBinaryShort() As Short
        Dim _value As Short
        If m_FileBinaryType = BinaryType.bin_little Then
            _value = BitConverter.ToInt16(m_FileReader.ReadBytes(2), 0)
        Else
            ar2BinLE = m_FileReader.ReadBytes(2)
            Array.Reverse(ar2BinLE)
            _value = BitConverter.ToInt16(ar2BinLE, 0)
        End If

        m_ByteIndex += 2
        Return _value
    End Function
    ''' <summary>
    ''' Same byte-order rule with eight bytes; BinaryReader.ReadDouble always reads little-endian.
    ''' </summary>
    Public Function getBinaryDouble() As Double
        Dim _value As Double
        If m_FileBinaryType = BinaryType.bin_little Then
            _value = m_FileReader.ReadDouble()
        Else
            ar8BinLE = m_FileReader.ReadBytes(8)
            Array.Reverse(ar8BinLE)
            _value = BitConverter.ToDouble(ar8BinLE, 0)
        End If

        m_ByteIndex += 8
        Return _value
    End Function

    Public Function getBinarySingle() As Single
        Dim _value As Single
        If m_FileBinaryType = BinaryType.bin_little Then
            _value = m_FileReader.ReadSingle()
        Else
            ar4BinLE = m_FileReader.ReadBytes(4)
            Array.Reverse(ar4BinLE)
            _value = BitConverter.ToSingle(ar4BinLE, 0)
        End If

        m_ByteIndex += 4
        Return _value
    End Function

    Public Function getBinaryInteger() As Integer
        Dim _value As Integer
        If m_FileBinaryType = BinaryType.bin_little Then
            _value = m_FileReader.ReadInt32
        Else
            ar4BinLE = m_FileReader.ReadBytes(4)
            Array.Reverse(ar4BinLE)
            _value = BitConverter.ToInt32(ar4BinLE, 0)
        End If

        m_ByteIndex += 4
        Return _value
    End Function

    Public Function getBinaryChar() As Byte
        Dim _value As Byte
        _value = m_FileReader.ReadByte()
        m_ByteIndex += 1
        Return _value
    End Function
    ''' <summary>
    ''' Decodes count bytes as UTF-8. ByteIndex advances by count even when fewer bytes were left in
    ''' the stream.
    ''' </summary>
    Public Function getBinaryString(ByVal count As Integer) As String
        Dim _value As Byte()
        _value = m_FileReader.ReadBytes(count)
        m_ByteIndex += count
        Return System.Text.Encoding.UTF8.GetString(_value)
    End Function
    ''' <summary>
    ''' Skips one value without decoding it. char, short, int or float, and double take 1, 2, 4 and
    ''' 8 bytes; any other ValueType moves nothing.
    ''' </summary>
    Public Sub getBinaryReadNext(ByVal v_ValueType As ValueType)
        Select Case v_ValueType
            Case ValueType.[char]
                m_FileReader.ReadBytes(1)
                m_ByteIndex += 1
            Case ValueType.[short]
                m_FileReader.ReadBytes(2)
                m_ByteIndex += 2
            Case ValueType.int, ValueType.float
                m_FileReader.ReadBytes(4)
                m_ByteIndex += 4
            Case ValueType.[double]
                m_FileReader.ReadBytes(8)
                m_ByteIndex += 8
        End Select
    End Sub
    Public Function ReadBytes(ByVal NumBytes As Integer) As Byte()
        ' ByteIndex is advanced by the requested count before the read takes place.
        m_ByteIndex += NumBytes
        Return m_FileReader.ReadBytes(NumBytes)
    End Function
    ''' <summary>
    ''' Follows the same line rules as FileTextReader in OnlyReturn mode, but each byte becomes the
    ''' character with that code, so multi-byte UTF-8 text is not decoded. End of file is judged by
    ''' CheckEOF on the stream position.
    ''' </summary>
    Public Function GetLine() As String
        Dim ch As String
        Dim strLine As String
        Dim strValue As String = ""
        On Error Resume Next

        ch = ""
        strLine = ""
        While True
            strLine = strLine & ch
            ch = Char.ConvertFromUtf32(CInt(m_FileReader.ReadByte()))
            m_ByteIndex += 1
            If ch <> vbLf And ch <> vbCr And Not CheckEOF() Then
                Continue While
            Else
                If ch <> vbLf And ch <> vbCr Then strLine = strLine & ch
                strValue = strLine
                If strLine = "" And Not CheckEOF() Then
                    ch = ""
                Else
                    Exit While
                End If
            End If
        End While
        Return strValue
    End Function
End Class

''' <summary>
''' Collects bytes in m_FullFile and writes them to the file in one call from CloseWrite;
''' constructing the writer creates or truncates the file.
''' </summary>
Public NotInheritable Class FileBinaryWriter
    Inherits DisposableBase
    Private MyFile As IO.StreamWriter
    Private m_FileWriter As IO.BinaryWriter
    Private m_strFileName As String
    Private m_ByteFile As Integer
    ''' <summary>
    ''' Index of the last byte stored, so -1 means empty and the byte count is m_ByteIndex + 1.
    ''' </summary>
    Private m_ByteIndex As Integer
    Private m_FullFile() As Byte

    Private Sub New()
        MyBase.New()
    End Sub
    Friend Sub New(ByVal strFileName As String)
        m_strFileName = strFileName
        m_ByteFile = 0
        ReDim m_FullFile(-1)
        m_ByteIndex = -1
        MyFile = New IO.StreamWriter(m_strFileName, False)
        m_FileWriter = New IO.BinaryWriter(MyFile.BaseStream)
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If Not m_FileWriter Is Nothing Then
                    m_FileWriter.Close()
                End If
                ReDim m_FullFile(-1)
            End If
            m_FileWriter = Nothing
            MyFile = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
    Public ReadOnly Property ByteIndex() As Integer
        Get
            Return m_ByteIndex
        End Get
    End Property
    ''' <summary>
    ''' Each character's Asc code is stored as one byte. When space runs out, the array grows to
    ''' twice the needed last index. From empty, writing "abc" gives -1 + 3 = 2 &gt; -1, so the
    ''' upper bound becomes 4, bytes land at indexes 0 to 2, and m_ByteIndex becomes 2.
    ''' </summary>
    Public Sub Write(ByVal value As String)
        Dim i As Integer
        If m_ByteIndex + Len(value) > UBound(m_FullFile) Then
            ReDim Preserve m_FullFile(((m_ByteIndex + Len(value)) * 2))
        End If
        For i = 1 To Len(value)
            m_FullFile(m_ByteIndex + i) = CByte(Asc(Mid(value, i, 1)))
        Next i
        m_ByteIndex += Len(value)
    End Sub

    Public Sub Write(ByVal value As Byte)
        ' Continuing the example, a single byte then goes to index 3 without growing the array,
        ' since 3 <= 4.
        If m_ByteIndex + 1 > UBound(m_FullFile) Then
            ReDim Preserve m_FullFile(((m_ByteIndex + 1) * 2))
        End If
        m_FullFile(m_ByteIndex + 1) = value
        m_ByteIndex += 1
    End Sub

    ''' <summary>
    ''' Trims the array to the bytes written and writes them. This must run before Dispose, which
    ''' discards the buffer without writing it.
    ''' </summary>
    Public Sub CloseWrite()
        ReDim Preserve m_FullFile(m_ByteIndex)
        m_FileWriter.Write(m_FullFile)
        ReDim m_FullFile(-1)
    End Sub
End Class
End Namespace
