' Reads and writes a tagged text format through fixed VB file numbers. LoadFile opens file 1 for
' input, GetRowFile and GetLine pull lines from it, and GetImportValue splits space-separated
' tokens out of a row; CloseFile closes every open file. For writing, ExportNumber, ExportBoolean
' and ExportString build single tokens, and Tag_Open and Tag_Close print nested tags to file 1
' indented by g_Indent tabs. g_WFFileType chooses how GetLine splits lines, g_ByteNum accumulates
' the characters consumed, and Option Compare Text makes the tag checks and the True test ignore
' case.
Option Compare Text



Public Module modFile

    Public Enum impFileType
        Normal
        OnlyReturn
    End Enum

    Public g_Indent As Integer
    Public g_WFFileType As impFileType
    Public g_ByteNum As Integer

    Public Enum N3DImportValue
        N3DString
        N3DNumericLong
        N3DNumericSingle
        N3DGradient
        N3DNumericBoolean
        N3DHeader
    End Enum

    ''' <summary>
    ''' FileOpen raises an error if file number 1 is already open, so CloseFile must run between
    ''' loads.
    ''' </summary>
    Public Sub LoadFile(ByVal strFileName As String)
        FileOpen(1, strFileName, OpenMode.Input)
    End Sub


    ''' <summary>
    ''' Returns the end-of-file state from before the read, so the last line still comes back with
    ''' False; at end of file strRow is left untouched, and tabs are removed anywhere in the row.
    ''' </summary>
    Public Function GetRowFile(ByRef strRow As String) As Boolean
        Dim eof_file As Boolean

        eof_file = EOF(1)

        If Not eof_file Then
            strRow = LineInput(1)
            strRow = Trim(strRow)
            strRow = Replace(strRow, vbTab, "", , , CompareMethod.Text)
        End If

        Return eof_file

    End Function


    Public Function EofFile() As Boolean

        Dim GetEof As Boolean

        GetEof = EOF(1)

        Return GetEof

    End Function

    ''' <summary>
    ''' FileClose with no arguments closes all files opened with FileOpen, not only number 1.
    ''' </summary>
    Public Sub CloseFile()
        FileClose()
    End Sub


    ''' <summary>
    ''' Str writes a period, plus a leading space for positives, which Trim removes. Without an
    ''' exponent, at most six fractional digits are kept by truncation, so 3.14159265 becomes
    ''' 3.141592. The zero Str drops is restored, so -0.25 comes out as -0.25 instead of -.25.
    ''' </summary>
    Public Function ExportNumber(ByVal Number As Object) As String

        Dim strNumber As String
        Dim nPoint As Integer

        strNumber = Trim(Replace(Str(Number), ",", ".", , , CompareMethod.Text))
        If InStr(1, strNumber, "E", CompareMethod.Text) = 0 Then
            nPoint = InStr(1, strNumber, ".", CompareMethod.Text)
            If nPoint > 0 Then
                strNumber = Left(strNumber, nPoint) & Mid(strNumber, nPoint + 1, 6)
            End If
        End If

        If Left(strNumber, 1) = "." Then
            strNumber = "0" & strNumber
        End If

        If Left(strNumber, 1) = "-" Then
            If Mid(strNumber, 2, 1) = "." Then
                strNumber = "-0" & Mid(strNumber, 2, Len(strNumber))
            End If
        End If

        Return strNumber

    End Function


    Public Function ExportBoolean(ByVal Value As Boolean) As String
        Return CStr(IIf(Value, -1, 0))
    End Function


    ''' <summary>
    ''' Encodes spaces, line breaks and tabs so the value becomes one space-free token that
    ''' GetImportValue can split off and GetImportString can decode; leading and trailing blanks are
    ''' lost to Trim.
    ''' </summary>
    Public Function ExportString(ByVal Value As String) As String

        Dim CString As String

        CString = Replace(Trim(Value), " ", "%20", , , CompareMethod.Text)
        CString = Replace(CString, vbNewLine, "%CRLF%", , , CompareMethod.Text)
        CString = Replace(CString, vbTab, "%TAB%", , , CompareMethod.Text)

        Return CString

    End Function

    ''' <summary>
    ''' Removes the first space-delimited token from strValue and returns it converted by
    ''' ImportType: numeric kinds as a Double from Val, the rest as text. With "12 abc" and
    ''' N3DNumericLong the result is 12 and strValue becomes "abc"; two adjacent spaces yield an
    ''' empty token, which takes the defaults below.
    ''' </summary>
    Public Function GetImportValue(ByRef strValue As String, ByVal ImportType As N3DImportValue) As Object

        Dim nPos As Integer
        Dim cValue As String

        nPos = InStr(1, strValue, " ", CompareMethod.Text)
        If nPos = 0 Then
            cValue = Mid(strValue, 1, Len(strValue))
            strValue = ""
        Else
            cValue = Trim(Mid(strValue, 1, nPos))
            strValue = Mid(strValue, nPos + 1, Len(strValue) - nPos)
        End If

        If Trim(cValue) = "" Then
            Select Case ImportType
                Case N3DImportValue.N3DString
                    cValue = ""
                Case N3DImportValue.N3DNumericBoolean, _
                     N3DImportValue.N3DNumericLong, _
                     N3DImportValue.N3DNumericSingle
                    cValue = "0"
                Case N3DImportValue.N3DGradient
                    cValue = "0-0;0-16777215"
            End Select
        Else
            Select Case ImportType
                Case N3DImportValue.N3DNumericLong
                    If Not IsNumeric(cValue) Then
                        cValue = "0"
                    End If
                ' Non-numeric boolean text counts as -1 only for the word True, in any letter
                ' case.
                Case N3DImportValue.N3DNumericBoolean
                    If Not IsNumeric(cValue) Then
                        If cValue = "True" Then
                            cValue = "-1"
                        Else
                            cValue = "0"
                        End If
                    End If
            End Select
        End If

        ' Val reads the leading numeric part with a period separator, so "2.5abc" gives 2.5;
        ' N3DNumericSingle text is not checked before this.
        Select Case ImportType
            Case N3DImportValue.N3DNumericSingle, N3DImportValue.N3DNumericLong
                Return Val(cValue)
        End Select


            Return cValue

    End Function

    ''' <summary>
    ''' Loop condition for reading a block: True while the row is not the closing tag and file 1 has
    ''' more data; both sides of And are always evaluated.
    ''' </summary>
    Public Function Tag_CheckClose(ByVal strChunk As String, ByVal strString As String) As Boolean
        Return CBool(strString <> "</" & strChunk & ">" And Not EofFile())
    End Function

    Public Function Tag_CheckOpen(ByVal strChunk As String, ByVal strString As String) As Boolean
        Return CBool(strString <> "<" & strChunk & ">" And Not EofFile())
    End Function


    ''' <summary>
    ''' Each Tag_Open needs one matching Tag_Close, which decrements g_Indent before printing so the
    ''' closing tag lines up with its opener.
    ''' </summary>
    Public Sub Tag_Open(ByVal strChunk As String)

        Print(1, New String(vbTab, g_Indent) & "<" & strChunk & ">")
        g_Indent = g_Indent + 1

    End Sub

    Public Sub Tag_Close(ByVal strChunk As String)
        g_Indent = g_Indent - 1
        Print(1, New String(vbTab, g_Indent) & "</" & strChunk & ">")
    End Sub

    Public Function GetImportString(ByVal strValue As String) As String
        Dim CString As String

        CString = Replace(strValue, "%20", " ", , , CompareMethod.Text)
        CString = Replace(CString, "%CRLF%", vbNewLine, , , CompareMethod.Text)
        CString = Replace(CString, "%TAB%", vbTab, , , CompareMethod.Text)

        Return CString
    End Function


    ''' <summary>
    ''' Reads one byte at position Index from file number 2 and advances the caller's Index, so
    ''' consecutive calls walk the file.
    ''' </summary>
    Private Function GetChar(ByRef Index As Integer) As Byte
        Dim TmpChar As Byte

        FileGet(2, TmpChar, Index)
        Index = Index + 1

        Return TmpChar
    End Function

    ''' <summary>
    ''' Zero, the value an empty numeric token imports as, is replaced by the default.
    ''' </summary>
    Public Function IsNumericNull(ByVal Value As Single, ByVal Default_Renamed As Single) As Single

        If Value = 0 Then
            Return Default_Renamed
        Else
            Return Value
        End If

    End Function

    Public Function GetLine() As String
        Dim CLine As String
        Dim InputChar As String

        GetLine = ""
        ' Read errors are not raised; execution continues with the next statement.
        On Error Resume Next

        ' Normal mode reads a whole line and adds its length, without the line break, to
        ' g_ByteNum.
        If g_WFFileType = impFileType.Normal Then
            If Not EOF(1) Then GetLine = LineInput(1)
            g_ByteNum = g_ByteNum + Len(GetLine)
        Else
            ' OnlyReturn mode reads one character at a time and ends a line at a lone CR or LF,
            ' counting every character read, terminators included, in g_ByteNum.
            If g_WFFileType = impFileType.OnlyReturn Then
                InputChar = ""
                CLine = ""
                Do
                    Do
                        CLine = CLine & InputChar
                        InputChar = InputString(1, 1)
                        g_ByteNum = g_ByteNum + 1
                    Loop While InputChar <> vbLf And InputChar <> vbCr And Not EOF(1)
                    ' When the loop stopped at end of file, the last character read is data and
                    ' still has to be appended.
                    If InputChar <> vbLf And InputChar <> vbCr Then CLine = CLine & InputChar
                    GetLine = CLine
                    ' Empty results, such as the gap between CR and LF or a blank line, are
                    ' skipped by reading again, so for ab CR LF CR LF cd the calls return ab and
                    ' then cd.
                    If CLine <> "" Or EOF(1) Then
                        Exit Function
                    Else
                        InputChar = ""
                    End If
                Loop
            End If
        End If
    End Function


End Module
