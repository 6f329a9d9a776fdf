' Reads a PLY polygon file into the inherited Mesh arrays. LoadPLY parses the text header into a
' list of element descriptors, each with its typed properties, then hands off to Load_Ascii or
' Load_Binary. These reopen the file, skip the header and walk the elements in header order,
' filling flat vertex, polygon, normal and texture arrays that go to the base class. The counters
' and flags both loaders share are class fields, reset at the start of each load. Changing
' FileName, AutoCenter or InvertNormal records an undo entry and, with auto refresh on, rebuilds
' the shape; the same three values are saved to and read from XML.
Imports BELSAZO.Shape
Imports BELSAZO.File
Imports BELSAZO.Node
Imports BELSAZO.Element

Namespace Shape

    ''' <summary>
    ''' Takes its geometry storage from Mesh and its undo records from the IUndo contract, typed by
    ''' the nested UndoAction enum.
    ''' </summary>
    Public Class ImportPLY
        Inherits Mesh
        Implements Undo.IUndo(Of ImportPLY.UndoAction)

        ''' <summary>
        ''' Encoding named on the header's format line; it stays ply_Unknow if no format word
        ''' matches, and LoadPLY then refuses the file after end_header.
        ''' </summary>
        Private Enum enumPly
            ply_Unknow = -1
            ply_Ascii = 0
            ply_bin_big = 1
            ply_bin_little = 2
        End Enum
        ''' <summary>
        ''' Set from the element kinds seen in the header: face gives plyMesh_Faces, tristrips gives
        ''' plyMesh_Tristrips, and range_grid throws at once. A header with no face or tristrips
        ''' element leaves plyMesh_Unknow and the load is refused, so a file holding only vertices
        ''' is not accepted.
        ''' </summary>
        Private Enum enumPlyMeshType
            plyMesh_Unknow = -1
            plyMesh_Faces = 0
            plyMesh_Range_grid = 1
            plyMesh_Tristrips = 2
        End Enum

        ''' <summary>
        ''' Role of an element, which picks the reading branch in Load_Ascii and Load_Binary;
        ''' tristrips elements are stored as Prop_Face and told apart only by m_PlyMeshType.
        ''' </summary>
        Private Enum enumPropType
            Prop_Unknow = -1
            Prop_Vertex = 0
            Prop_Face = 1
            Prop_multi_texture_vertex = 2
        End Enum
        ''' <summary>
        ''' Storage kind of a property. Signed and unsigned names of one size share a member, so
        ''' uchar and int8 both become PropValue_char and the two are not told apart here.
        ''' </summary>
        Private Enum enumPropValueType
            PropValue_Unknow = -1
            PropValue_char = 0
            PropValue_short = 1
            PropValue_int = 2
            PropValue_float = 3
            PropValue_double = 4
            PropValue_list = 5
        End Enum
        ''' <summary>
        ''' Vertex component a scalar property feeds. Any other name, color channels included,
        ''' becomes PropVar_Unknow and is read past without being kept.
        ''' </summary>
        Private Enum enumPropVariable
            PropVar_Unknow = -1
            PropVar_x = 0
            PropVar_y = 1
            PropVar_z = 2
            PropVar_nx = 3
            PropVar_ny = 4
            PropVar_nz = 5
            PropVar_texture_u = 6
            PropVar_texture_v = 7
        End Enum


        ''' <summary>
        ''' One header property line. For a scalar, ValueType is its type and PropVar its role; for
        ''' a list, ValueType is PropValue_list, NumType is the type of the leading count and
        ''' ListType the type of each item.
        ''' </summary>
        Private Structure PLYProperty
            Public ValueType As enumPropValueType
            Public NumType As enumPropValueType
            Public ListType As enumPropValueType
            Public PropVar As enumPropVariable
            Sub New(ByVal v_ValueType As enumPropValueType, ByVal v_NumType As enumPropValueType, ByVal v_ListType As enumPropValueType, ByVal v_PropVar As enumPropVariable)
                ValueType = v_ValueType
                NumType = v_NumType
                ListType = v_ListType
                PropVar = v_PropVar
            End Sub
        End Structure
        ''' <summary>
        ''' One header element line with its properties in declared order, which is the order of the
        ''' values in each data row. Elements holds the declared count minus one, so readers start
        ''' their counter at -1 and loop while it is below Elements: for 'element vertex 8',
        ''' Elements is 7 and the counter runs from -1 to 6, eight rows.
        ''' </summary>
        Private Structure PLYElement
            Public Elements As Integer
            Public PropType As enumPropType
            Public Properties() As PLYProperty
            Sub New(ByVal v_Elements As Integer, ByVal v_PropType As enumPropType)
                Elements = v_Elements
                PropType = v_PropType
                Properties = New PLYProperty() {}
            End Sub
            ''' <summary>
            ''' Grows the array by one and writes the new property into the last slot, keeping
            ''' header order. Because PLYElement is a structure, the change only lasts if the caller
            ''' stores the updated element back.
            ''' </summary>
            Public Sub AddProperty(ByVal v_Property As PLYProperty)
                ReDim Preserve Properties(Properties.Length)
                Properties(Properties.Length - 1) = v_Property
            End Sub
        End Structure
        ''' <summary>
        ''' Name and value of an obj_info header line; the value keeps only the first word after the
        ''' name.
        ''' </summary>
        Private Structure PLYObjInfo
            Public InfoName As String
            Public InfoValue As Object
        End Structure

        ''' <summary>
        ''' Next write position in the texture coordinate array; it advances by two for every vertex
        ''' in both loaders.
        ''' </summary>
        Private m_lTxtCoordIndex As Integer
        ''' <summary>
        ''' Set by GetProperty when a vertex property named nx appears; it decides whether normals
        ''' are collected from the file and whether LoadPLY runs Get_Surface.
        ''' </summary>
        Private m_bNormals As Boolean = False
        ''' <summary>
        ''' Set when a property named texture_u, s or u appears; it only decides whether the texture
        ''' array is grown.
        ''' </summary>
        Private m_bTextureCoords As Boolean = False
        ''' <summary>
        ''' Element descriptors from the header in file order; the loaders walk this list in
        ''' sequence because the data blocks follow the same order.
        ''' </summary>
        Private m_arElements As List(Of PLYElement)
        ''' <summary>
        ''' Next write positions in the flat vertex and polygon arrays: three floats per vertex, and
        ''' for each polygon a corner count followed by its indices.
        ''' </summary>
        Private m_lVertIndex, m_lPolyIndex As Integer
        ''' <summary>
        ''' Vertex rows read so far minus one, compared with PLYElement.Elements; it is set to -1 at
        ''' the start of each load.
        ''' </summary>
        Private m_VertexCount As Integer
        ''' <summary>
        ''' Triangle-equivalent count starting at -1: each triangle adds one and each quad adds two.
        ''' </summary>
        Private m_PoligonCountEx As Integer
        Private m_FileType As enumPly
        Private m_PlyMeshType As enumPlyMeshType
        ''' <summary>
        ''' obj_info entries; slot 0 is created empty by the ReDim at load start, so entries begin
        ''' at index 1.
        ''' </summary>
        Private m_arObjInfo() As PLYObjInfo
        ''' <summary>
        ''' Checked by every While loop in the header and data readers; the Application.DoEvents
        ''' calls inside those loops let UI handlers run during a load, so setting this stops
        ''' reading.
        ''' </summary>
        Public g_bEnd As Boolean

        ''' <summary>
        ''' File size plus one, used as the progress denominator; the extra byte keeps it above zero
        ''' for an empty file.
        ''' </summary>
        Private m_ByteFile As Integer

        ''' <summary>
        ''' Builds an instance with no file; the empty name makes the load in the chained
        ''' constructor return at once.
        ''' </summary>
        Public Sub New()
            MyClass.New("")
        End Sub
        ''' <summary>
        ''' Sets the name and the progress defaults, then loads straight away through Refresh.
        ''' </summary>
        Public Sub New(ByVal sFileName As String)
            Call MyBase.New()
            m_strFileName = sFileName
            Initialize()
            'Se viene "" non apre niente
            Refresh(True)
        End Sub
        ''' <summary>
        ''' Skips Initialize and the first load, leaving the file name Nothing, which LoadPLY treats
        ''' like an empty name because VB compares Nothing equal to an empty string.
        ''' </summary>
        Public Sub New(ByVal RefreshProgress As Boolean)
            Call MyBase.New()
            m_bRefreshProgress = RefreshProgress
        End Sub

        ''' <summary>
        ''' Sets the text shown with progress and turns progress reporting on; Clear runs it again
        ''' after the base clear.
        ''' </summary>
        Private Sub Initialize()
            m_FileInfo = My.Resources.Messages.FileInfo
            m_bRefreshProgress = True
        End Sub
        ''' <summary>
        ''' Clears the base mesh, restores the progress defaults and forces a collection so the
        ''' freed arrays are released; any failure is rethrown wrapped in the program's own
        ''' exception type.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                Call MyBase.Clear()
                Initialize()
                System.GC.Collect()
            Catch E As System.Exception
                Throw New BELSAZO.Exception.Exception(E)
            End Try
        End Sub

        ''' <summary>
        ''' Name asked for by the caller, as opposed to m_strFileLoaded, the name of the last file
        ''' whose load finished; the FileName setter compares both.
        ''' </summary>
        Private m_strFileName As String
        Private m_strFileLoaded As String
        ''' <summary>
        ''' The property grid edits this value with the PLY file name editor.
        ''' </summary>
        <System.ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorPLY), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property FileName() As String
            Get
                Return m_strFileName
            End Get
            Set(ByVal Value As String)
                ' Assigning the name that is already set and loaded does nothing: no undo entry
                ' is pushed and no refresh happens.
                If Value = m_strFileName AndAlso Value = m_strFileLoaded Then
                    Return
                Else
                    ' The undo entry is opened while m_strFileName still holds the previous name,
                    ' which is the value PushUndo reads for this action.
                    Dim EventID As Integer = PushActionStart(UndoAction.filename)
                    m_strFileName = Value
                    PushActionEnd(EventID)
                    ' Rebuilds only when automatic refresh is on; otherwise the new name waits for
                    ' the next refresh.
                    If m_bAutoRefresh Then Call Refresh(True)
                End If
            End Set
        End Property

        Private m_AutoCenter As Boolean = True
        Public Property AutoCenter() As Boolean
            Get
                Return m_AutoCenter
            End Get
            Set(ByVal Value As Boolean)
                ' Unlike FileName there is no same-value check, so assigning the current value
                ' still records an undo entry and reloads the file when auto refresh is on.
                Dim EventID As Integer = PushActionStart(UndoAction.auto_center)
                m_AutoCenter = Value
                PushActionEnd(EventID)
                If m_bAutoRefresh Then Call Refresh(True)
            End Set
        End Property
        Private m_InvertNormal As Boolean = False
        Public Property InvertNormal() As Boolean
            Get
                Return m_InvertNormal
            End Get
            Set(ByVal Value As Boolean)
                ' Changing this reloads the whole file, because normals are inverted in LoadPLY as
                ' a step of the load itself.
                Dim EventID As Integer = PushActionStart(UndoAction.invert_normal)
                m_InvertNormal = Value
                PushActionEnd(EventID)
                If m_bAutoRefresh Then Call Refresh(True)
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the mesh from the current file name; an empty name loads nothing.
        ''' </summary>
        Public Overrides Sub BuildShape()
            LoadPLY(m_strFileName)
        End Sub
        ''' <summary>
        ''' Parses the header line by line, then dispatches to the reader for the declared encoding
        ''' and finishes the mesh. Order matters: per-load fields are reset before the header, the
        ''' header reader is disposed before the data reader opens the file again, normals are
        ''' produced or inverted before centering, and m_strFileLoaded is set only once all of that
        ''' succeeded.
        ''' </summary>
        Private Sub LoadPLY(ByVal strFileName As String)
            Dim strTemp As String = ""
            Dim strHeader As String = ""
            Dim strFormatType As String
            Dim iFileReader As FileTextReader
            Try
                iFileReader = Nothing


                ' An empty or Nothing name clears the loaded name, so setting a real name
                ' afterwards gets past the setter's same-name check.
                If strFileName = "" Then
                    m_strFileLoaded = ""
                    Return
                End If

                ' FileLen gives the size in bytes; a 1,000-byte file gives 1,001 here, so reading
                ' its last byte reports 99.9 percent.
                m_ByteFile = FileLen(strFileName) + 1

                m_FileType = enumPly.ply_Unknow
                m_PlyMeshType = enumPlyMeshType.plyMesh_Unknow
                Dim ReadNextRow As Boolean = False
                ' Starts with one empty slot; each obj_info line is appended after it.
                ReDim m_arObjInfo(0)
                m_lTxtCoordIndex = 0
                m_bNormals = False
                m_bTextureCoords = False
                m_lVertIndex = 0
                m_lPolyIndex = 0
                ' Starts at -1 so the first row read brings the counter to 0, matching the
                ' count-minus-one kept in each PLYElement.
                m_VertexCount = -1
                m_PoligonCountEx = -1
                m_arElements = New List(Of PLYElement)

                m_strFileName = strFileName
                ' This text reader serves only the header; its ByteNum after end_header tells the
                ' binary loader how many bytes to skip.
                iFileReader = FileManager.OpenTextFile(strFileName, FileTextReader.FileTextType.OnlyReturn)
                ' The first line must be exactly ply; an empty file skips this test and then fails
                ' below because end_header is never reached.
                If Not iFileReader.CheckEOF Then
                    strTemp = iFileReader.GetLine()
                    If strTemp <> "ply" Then Throw New System.Exception("File format error!")
                End If


                ' Runs until end_header, the end of the file or a cancel through g_bEnd. When
                ' GetProperty has already read the line that follows an element's properties,
                ' ReadNextRow makes this pass parse that saved line instead of reading a new one.
                While Not iFileReader.CheckEOF() And Not g_bEnd And strHeader <> "end_header"
                    If ReadNextRow = True Then
                        ReadNextRow = False
                    Else
                        strTemp = iFileReader.GetLine()
                    End If

                    ' The first word picks the header keyword; further calls on strTemp give the
                    ' following words, which the branches below take in order. Lines with other
                    ' keywords, such as comment, match no case and are ignored.
                    strHeader = FileManager.GetValueBySpaceDelimiter(strTemp)
                    Select Case strHeader
                        Case "format"
                            ' Only the three encodings named below are recognized; the version
                            ' word after the encoding is not read.
                            strFormatType = FileManager.GetValueBySpaceDelimiter(strTemp)
                            Select Case strFormatType
                                Case "ascii"
                                    m_FileType = enumPly.ply_Ascii
                                Case "binary_big_endian"
                                    m_FileType = enumPly.ply_bin_big
                                Case "binary_little_endian"
                                    m_FileType = enumPly.ply_bin_little
                            End Select
                        Case "obj_info"
                            ' Grows m_arObjInfo by one and stores the next two words as the
                            ' entry's name and value.
                            ReDim Preserve m_arObjInfo(m_arObjInfo.Length)
                            strFormatType = FileManager.GetValueBySpaceDelimiter(strTemp)
                            m_arObjInfo(m_arObjInfo.Length - 1).InfoName = strFormatType
                            strFormatType = FileManager.GetValueBySpaceDelimiter(strTemp)
                            m_arObjInfo(m_arObjInfo.Length - 1).InfoValue = strFormatType
                        Case "element"
                            strFormatType = FileManager.GetValueBySpaceDelimiter(strTemp)
                            Select Case strFormatType
                                Case "vertex"
                                    ' The count word is stored minus one, so 'element vertex 100'
                                    ' keeps 99. GetProperty then reads the property lines and
                                    ' returns the line that stopped it, which the next pass
                                    ' parses.
                                    m_arElements.Add(New PLYElement(CInt(FileManager.GetValueBySpaceDelimiter(strTemp)) - 1, enumPropType.Prop_Vertex))
                                    strTemp = GetProperty(iFileReader, enumPropType.Prop_Vertex, m_arElements(m_arElements.Count - 1))
                                    ReadNextRow = True
                                Case "face"
                                    ' A face element marks the mesh as plain faces, which sends
                                    ' Load_Binary down its per-row branch.
                                    m_PlyMeshType = enumPlyMeshType.plyMesh_Faces
                                    m_arElements.Add(New PLYElement(CInt(FileManager.GetValueBySpaceDelimiter(strTemp)) - 1, enumPropType.Prop_Face))
                                    strTemp = GetProperty(iFileReader, enumPropType.Prop_Face, m_arElements(m_arElements.Count - 1))
                                    ReadNextRow = True
                                Case "range_grid"
                                    m_PlyMeshType = enumPlyMeshType.plyMesh_Range_grid
                                    ' Range grids are refused outright, before any data is read.
                                    Throw New System.Exception("Range Grid not supported!")


                                ' A tristrip element is stored with the Prop_Face role;
                                ' m_PlyMeshType is what sends Load_Binary down its strip branch.
                                Case "tristrips"
                                    Dim iElements As Integer = CInt(FileManager.GetValueBySpaceDelimiter(strTemp)) - 1
                                    m_arElements.Add(New PLYElement(iElements, enumPropType.Prop_Face))
                                    m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips
                                    strTemp = GetProperty(iFileReader, enumPropType.Prop_Face, m_arElements(m_arElements.Count - 1))
                                    ReadNextRow = True

                                Case "multi_texture_vertex"
                                    ' Kept only so its rows can be read past in the data section;
                                    ' nothing from it reaches the mesh.
                                    m_arElements.Add(New PLYElement(CInt(FileManager.GetValueBySpaceDelimiter(strTemp)) - 1, enumPropType.Prop_multi_texture_vertex))
                                    strTemp = GetProperty(iFileReader, enumPropType.Prop_multi_texture_vertex, m_arElements(m_arElements.Count - 1))
                                    ReadNextRow = True
                                Case Else

                                    ' Any other element is kept with Prop_Unknow so the loaders
                                    ' can skip its rows and stay aligned with the elements that
                                    ' follow it.
                                    Dim iElements As Integer = CInt(FileManager.GetValueBySpaceDelimiter(strTemp)) - 1
                                    m_arElements.Add(New PLYElement(iElements, enumPropType.Prop_Unknow))
                                    strTemp = GetProperty(iFileReader, enumPropType.Prop_Unknow, m_arElements(m_arElements.Count - 1))
                                    ReadNextRow = True
                            End Select

                    End Select

                    ' Reports header progress as bytes read over m_ByteFile times 100, then yields
                    ' to the UI.
                    Call RefreshStatus(iFileReader.ByteNum / m_ByteFile * 100)
                    Application.DoEvents()

                End While

                ' Reaching end_header is the only way on; stopping early through end of file or
                ' g_bEnd ends in the format error below.
                If strHeader = "end_header" Then
                    'Pagina 47 (57)
                    If m_FileType = enumPly.ply_Unknow Or m_PlyMeshType = enumPlyMeshType.plyMesh_Unknow Then
                        ' Both an encoding and a face or tristrips element are needed; a missing
                        ' one is reported here rather than as a read failure later.
                        Throw New System.Exception("File format not supported!")
                    End If
                    ' ByteNum here counts the header bytes through end_header, and Load_Binary
                    ' skips exactly that many. The reader is released before the chosen loader
                    ' opens the file again.
                    Dim iByteReaded As Integer = iFileReader.ByteNum
                    iFileReader.Dispose()
                    iFileReader = Nothing

                    ' BinaryType passes the byte order on to FileManager.OpenBinaryFile; ASCII
                    ' files are rescanned by Load_Ascii with a reader of its own.
                    Select Case m_FileType
                        Case enumPly.ply_Ascii
                            Call Load_Ascii()
                            Exit Select
                        Case enumPly.ply_bin_big
                            Call Load_Binary(iByteReaded, BinaryType.bin_big)
                            Exit Select
                        Case enumPly.ply_bin_little
                            Call Load_Binary(iByteReaded, BinaryType.bin_little)
                            Exit Select
                    End Select
                Else
                    ' Reached when the header loop stopped before end_header.
                    Throw New System.Exception("File format error!")
                End If

                ' When the file gave no normals, meaning the header had no nx property, the base
                ' Get_Surface call runs; when it did, that call is skipped.
                If Not m_bNormals Then
                    Call MyBase.Get_Surface(0, -1)
                End If
                ' Inversion comes after the normals step, so it applies whether or not the normals
                ' came from the file.
                If m_InvertNormal Then
                    Call MyBase.InvertNormals()
                End If
                GC.Collect()
                ' Per-load counters and flags are cleared so the next load starts clean;
                ' m_VertexCount is reset at the start of each load instead.
                m_lTxtCoordIndex = 0
                m_bNormals = False
                m_bTextureCoords = False
                m_lVertIndex = 0
                m_lPolyIndex = 0
                m_PoligonCountEx = -1
                m_strFileName = strFileName
                ' Recorded only after every step above succeeded; the FileName setter uses it to
                ' skip reloading the same file.
                m_strFileLoaded = strFileName
                ' Centering comes last so it works on the final vertex positions.
                If m_AutoCenter Then
                    MyBase.Center()
                End If
            Catch ex As System.IO.FileNotFoundException
                ' A missing file is rethrown with its path in the message, keeping the original
                ' exception as the inner one.
                Throw New System.Exception("File not Found Exception! (" & strFileName & ")", ex)
            Catch ex As System.Exception
                Throw ex
            Finally
                ' On success the header reader was already disposed and set to Nothing; this
                ' covers the paths that throw before that point.
                If iFileReader IsNot Nothing Then
                    iFileReader.Dispose()
                End If
                iFileReader = Nothing
            End Try

        End Sub
        ''' <summary>
        ''' Reads the property lines that follow an element line and appends each one to objElement.
        ''' The loop stops once a line's first word is element or end_header, or at end of file or
        ''' cancel, and returns that last line whole, copied into sIline2 before its words were
        ''' taken off, so LoadPLY can parse it next. objElement comes ByRef from the list indexer,
        ''' and VB writes the updated copy back through the indexer after the call, which is what
        ''' keeps the added properties in m_arElements.
        ''' </summary>
        Private Function GetProperty(ByVal v_TextFile As FileTextReader, ByVal PropType As enumPropType, ByRef objElement As PLYElement) As String
            Dim strVal As String = ""
            Dim strProperty As String = ""
            Dim sIline2 As String = ""

            ' Lines whose first word is not property, such as comment, are read and dropped here.
            While Not v_TextFile.CheckEOF() And Not g_bEnd And strVal <> "end_header" And strVal <> "element"
                strProperty = v_TextFile.GetLine()
                sIline2 = strProperty
                strVal = FileManager.GetValueBySpaceDelimiter(strProperty)
                Select Case strVal
                    Case "property"
                        strVal = FileManager.GetValueBySpaceDelimiter(strProperty)
                        ' These locals are declared without initializers inside the loop, so VB
                        ' keeps their values from the previous pass: a scalar line leaves NumType
                        ' and ListType as the last list set them, and a type word that matches no
                        ' case keeps the previous type.
                        Dim PropValueType As enumPropValueType
                        Dim PropNumType As enumPropValueType
                        Dim PropListType As enumPropValueType
                        Dim PropVar As enumPropVariable
                        'property <type> <num points>

                        Select Case strVal
                            Case "char", "uchar", "int8", "uint8"
                                'Character, unsigned character; 1 byte 
                                PropValueType = enumPropValueType.PropValue_char
                            Case "short", "ushort", "int16", "uint16"
                                'Short integer, unsigned short integer; 2 bytes 
                                PropValueType = enumPropValueType.PropValue_short
                            Case "int", "uint", "int32", "uint32"
                                'Integer, unsigned integer; 4 bytes 
                                PropValueType = enumPropValueType.PropValue_int
                            Case "float", "float32"
                                'Single-precision float (IEEE 754 32-bit float); 4 bytes 
                                PropValueType = enumPropValueType.PropValue_float
                            Case "double", "float64"
                                'Double-precision float (IEEE 754 64-bit float); 8 bytes 
                                PropValueType = enumPropValueType.PropValue_double
                            Case "list"
                                'List (variable length list of any of the scalar property types in text files; 1 byte integer in binary files) 
                                PropValueType = enumPropValueType.PropValue_list
                        End Select

                        ' A list line reads two type words, first the count type and then the item
                        ' type, and gets no vertex role.
                        If PropValueType = enumPropValueType.PropValue_list Then
                            'list <num type> <list type> <name>
                            PropVar = enumPropVariable.PropVar_Unknow
                            strVal = FileManager.GetValueBySpaceDelimiter(strProperty)
                            Select Case strVal
                                Case "char", "uchar", "int8", "uint8"
                                    'Character, unsigned character; 1 byte 
                                    PropNumType = enumPropValueType.PropValue_char
                                Case "short", "ushort", "int16", "uint16"
                                    'Short integer, unsigned short integer; 2 bytes 
                                    PropNumType = enumPropValueType.PropValue_short
                                Case "int", "uint", "int32", "uint32"
                                    'Integer, unsigned integer; 4 bytes 
                                    PropNumType = enumPropValueType.PropValue_int
                            End Select

                            ' The item type may be any scalar width, unlike the count type, which
                            ' covers only the integer widths.
                            strVal = FileManager.GetValueBySpaceDelimiter(strProperty)
                            Select Case strVal
                                Case "char", "uchar", "int8", "uint8"
                                    'Character, unsigned character; 1 byte 
                                    PropListType = enumPropValueType.PropValue_char
                                Case "short", "ushort", "int16", "uint16"
                                    'Short integer, unsigned short integer; 2 bytes 
                                    PropListType = enumPropValueType.PropValue_short
                                Case "int", "uint", "int32", "uint32"
                                    'Integer, unsigned integer; 4 bytes 
                                    PropListType = enumPropValueType.PropValue_int
                                Case "float", "float32"
                                    'Single-precision float (IEEE 754 32-bit float); 4 bytes 
                                    PropListType = enumPropValueType.PropValue_float
                                Case "double", "float64"
                                    'Double-precision float (IEEE 754 64-bit float); 8 bytes 
                                    PropListType = enumPropValueType.PropValue_double
                            End Select


                        Else

                            ' The name word sets the role; only nx raises m_bNormals, and only
                            ' texture_u, s or u raises m_bTextureCoords.
                            PropVar = enumPropVariable.PropVar_Unknow
                            strVal = FileManager.GetValueBySpaceDelimiter(strProperty)
                            Select Case strVal
                                Case "x"
                                    PropVar = enumPropVariable.PropVar_x
                                Case "y"
                                    PropVar = enumPropVariable.PropVar_y
                                Case "z"
                                    PropVar = enumPropVariable.PropVar_z
                                Case "nx"
                                    m_bNormals = True
                                    PropVar = enumPropVariable.PropVar_nx
                                Case "ny"
                                    PropVar = enumPropVariable.PropVar_ny
                                Case "nz"
                                    PropVar = enumPropVariable.PropVar_nz
                                Case "texture_u", "s", "u"
                                    m_bTextureCoords = True
                                    PropVar = enumPropVariable.PropVar_texture_u
                                Case "texture_v", "t", "v"
                                    PropVar = enumPropVariable.PropVar_texture_v

                                Case Else
                                    PropVar = enumPropVariable.PropVar_Unknow


                            End Select
                        End If
                        ' Appended in header order, which is the order of the values in each data
                        ' row.
                        objElement.AddProperty(New PLYProperty(PropValueType, PropNumType, PropListType, PropVar))
                End Select
                ' Header progress is reported after each property line as well, since long headers
                ' are read here.
                Call RefreshStatus(v_TextFile.ByteNum / m_ByteFile * 100)
                Application.DoEvents()
            End While
            ' The whole stopping line is returned, not the partly consumed strProperty.
            Return sIline2
        End Function
        ''' <summary>
        ''' Reads the data section of a binary file. It opens its own binary reader with the given
        ''' byte order, skips ActualByteReads header bytes, then handles each element in header
        ''' order: vertex rows fill the position, normal and texture arrays, face rows or strips
        ''' become polygon records, and rows of any other element are read and dropped so later
        ''' elements stay aligned.
        ''' </summary>
        Private Sub Load_Binary(ByVal ActualByteReads As Integer, ByVal v_FileBinType As BinaryType)

            Dim x, y, z As Single
            Dim elem As Integer
            Dim prop As Integer
            Dim iBinaryChar As Integer
            Dim PropNumType, PropListType As enumPropValueType
            ' Face rows read minus one for the current face element, compared with that element's
            ' stored count-minus-one.
            Dim elPolyIndex As Integer = -1
            ' Last percentage reported, to one decimal place; progress is sent only when this
            ' value changes.
            Dim iOldPercEl As Single = 0.0F
            Dim arVert() As Single = New Single() {}
            Dim arPoly() As Integer = New Integer() {}
            Dim nf1, nf2, nf3 As Single
            Dim tu, tv As Single
            Dim arNormals() As Single = New Single() {}
            Dim arTextCoord() As Single = New Single() {}
            Dim v_File As FileBinaryReader = Nothing
            Try
                v_File = FileManager.OpenBinaryFile(m_strFileName, v_FileBinType)
                ' Moves the binary reader past the header so the next read is the first data
                ' value.
                v_File.ReadBytes(ActualByteReads)

                For Each objElement As PLYElement In m_arElements
                    Select Case objElement.PropType
                        Case enumPropType.Prop_Vertex
                            ' One pass per vertex row, also stopping at the end of the data or on
                            ' cancel; m_VertexCount was set to -1 by LoadPLY before this call.
                            While v_File.ByteIndex < v_File.Length And Not g_bEnd And m_VertexCount < objElement.Elements
                                ' Properties are read in declared order, each scalar consuming its
                                ' own width, so the reader follows the row layout. float32 values
                                ' go straight through getBinarySingle; other scalar types are read
                                ' by width and converted with CSng.
                                For prop = 0 To objElement.Properties.Length - 1
                                    Dim objProperty As PLYProperty = objElement.Properties(prop)

                                    Select Case objProperty.PropVar
                                        Case enumPropVariable.PropVar_x
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                x = v_File.getBinarySingle()
                                            Else
                                                x = CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If
                                        Case enumPropVariable.PropVar_y
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                y = v_File.getBinarySingle
                                            Else
                                                y = CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If
                                        Case enumPropVariable.PropVar_z
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                z = v_File.getBinarySingle()
                                            Else
                                                z = CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If

                                        Case enumPropVariable.PropVar_nx
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                ' Normal components are negated on read, the same as
                                                ' in Load_Ascii.
                                                nf1 = -v_File.getBinarySingle()
                                            Else
                                                nf1 = -CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If
                                        Case enumPropVariable.PropVar_ny
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                nf2 = -v_File.getBinarySingle()
                                            Else
                                                nf2 = -CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If
                                        Case enumPropVariable.PropVar_nz
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                nf3 = -v_File.getBinarySingle()
                                            Else
                                                nf3 = -CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If


                                        Case enumPropVariable.PropVar_texture_u
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                tu = v_File.getBinarySingle()
                                            Else
                                                tu = CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If
                                        Case enumPropVariable.PropVar_texture_v
                                            If objProperty.ValueType = enumPropValueType.PropValue_float Then
                                                tv = v_File.getBinarySingle()
                                            Else
                                                tv = CSng(getBinaryValue(v_File, objProperty.ValueType))
                                            End If

                                        Case Else
                                            ' Properties with no role, such as colors, are skipped
                                            ' by their byte width.
                                            getBinaryReadNext(v_File, objProperty.ValueType)

                                    End Select
                                Next

                                m_VertexCount = m_VertexCount + 1

                                ' When the last slot needed, index + 2, is past the end, the upper
                                ' bound becomes twice that. From empty at index 0 the bound goes
                                ' to 4, five slots; at index 3 it goes to 10; the unused tail is
                                ' cut off after the loop.
                                If m_lVertIndex + 2 > arVert.Length - 1 Then
                                    ReDim Preserve arVert((m_lVertIndex + 2) * 2)
                                End If
                                arVert(m_lVertIndex) = x
                                arVert(m_lVertIndex + 1) = y
                                arVert(m_lVertIndex + 2) = z
                                ' Normals share the vertex index, three per vertex, and their
                                ' array grows by the same rule.
                                If m_bNormals Then
                                    If m_lVertIndex + 2 > arNormals.Length - 1 Then
                                        ReDim Preserve arNormals((m_lVertIndex + 2) * 2)
                                    End If
                                    arNormals(m_lVertIndex) = nf1
                                    arNormals(m_lVertIndex + 1) = nf2
                                    arNormals(m_lVertIndex + 2) = nf3
                                End If
                                ' The texture array grows only when a u property was declared;
                                ' each vertex takes two slots, u then v.
                                If m_bTextureCoords Then
                                    If m_lTxtCoordIndex + 1 > arTextCoord.Length - 1 Then
                                        ReDim Preserve arTextCoord((m_lTxtCoordIndex + 1) * 2)
                                    End If
                                    arTextCoord(m_lTxtCoordIndex) = tu
                                    arTextCoord(m_lTxtCoordIndex + 1) = tv
                                End If
                                ' Both indexes advance for every vertex, whether or not the file
                                ' has texture coordinates.
                                m_lTxtCoordIndex += 2
                                m_lVertIndex += 3

                                ' CInt of ratio times 1000, divided by 10, rounds to tenths of a
                                ' percent: 12,345 bytes read of 100,001 gives 123.45, rounded to
                                ' 123, so 12.3 percent. RefreshStatus and DoEvents run only when
                                ' that value changes, which limits UI updates to one per tenth of
                                ' a percent.
                                If CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10 <> iOldPercEl Then
                                    iOldPercEl = CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10
                                    Call RefreshStatus(iOldPercEl)
                                    Application.DoEvents()
                                End If
                            End While
                            ' Trims to exactly three floats per vertex read and passes them to the
                            ' base mesh; the local is then dropped so its memory can be freed
                            ' before the faces are read.
                            If m_lVertIndex > 0 Then
                                ReDim Preserve arVert(m_lVertIndex - 1)
                                Call MyBase.Add_Vertices(arVert)
                                ReDim arVert(-1)
                                arVert = Nothing
                            End If


                        Case enumPropType.Prop_Face

                            ' The list count is read once and skipped; the loop below then takes
                            ' indices until the end of the data, with a negative index ending each
                            ' strip.
                            If m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips Then
                                For prop = 0 To objElement.Properties.Length - 1
                                    Dim objProperty As PLYProperty = objElement.Properties(prop)

                                    Select Case objProperty.ValueType
                                        Case enumPropValueType.PropValue_list
                                            getBinaryReadNext(v_File, objElement.Properties(prop).NumType)

                                    End Select
                                Next


                            End If


                            ' For faces this runs once per face row until the stored count is
                            ' reached; for strips the Or keeps it going until the data ends or
                            ' g_bEnd is set, each pass handling one strip.
                            While v_File.ByteIndex < v_File.Length And Not g_bEnd And (elPolyIndex < objElement.Elements Or m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips)
                                If m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips Then
                                    ' Each strip starts with a fresh window and forward winding.
                                    ' Slot 0 of lBinaryArray is left unused; slots 1 to 3 hold the
                                    ' last three indices.
                                    Dim lBinaryNum As Integer = 0
                                    Dim lBinaryArray(0) As Integer
                                    Dim bReverse As Boolean = False
                                    ' Reads indices until a negative one, which ends the strip;
                                    ' non-list properties of the element are read past on each
                                    ' pass.
                                    While v_File.ByteIndex < v_File.Length And Not g_bEnd And lBinaryNum > -1
                                        For prop = 0 To objElement.Properties.Length - 1
                                            Dim objProperty As PLYProperty = objElement.Properties(prop)
                                            Select Case objProperty.ValueType
                                                Case enumPropValueType.PropValue_list
                                                    If objProperty.ListType = enumPropValueType.PropValue_int Then
                                                        lBinaryNum = v_File.getBinaryInteger
                                                    Else
                                                        lBinaryNum = CInt(getBinaryValue(v_File, objProperty.ListType))
                                                    End If

                                                    ' Strip 0 1 2 3: indices 0 and 1 fill slots 1 and 2;
                                                    ' index 2 fills slot 3 and emits 0 1 2; index 3
                                                    ' shifts the window to 1 2 3 and emits 3 2 1, since
                                                    ' every second triangle of a strip is reversed to
                                                    ' keep the winding consistent.
                                                    If lBinaryNum > -1 Then
                                                        If lBinaryArray.Length - 1 >= 2 And lBinaryArray.Length - 1 <= 3 Then
                                                            If lBinaryArray.Length - 1 = 2 Then
                                                                ReDim Preserve lBinaryArray(lBinaryArray.Length)
                                                                lBinaryArray(lBinaryArray.Length - 1) = lBinaryNum
                                                            Else
                                                                lBinaryArray(1) = lBinaryArray(2)
                                                                lBinaryArray(2) = lBinaryArray(3)
                                                                lBinaryArray(3) = lBinaryNum
                                                            End If

                                                            ' Same growth rule as the vertex array, sized for a
                                                            ' four-integer triangle record.
                                                            If m_lPolyIndex + 3 > arPoly.Length - 1 Then
                                                                ReDim Preserve arPoly((m_lPolyIndex + 3) * 2)
                                                            End If

                                                            ' Each strip triangle is stored as a count of 3
                                                            ' followed by its three indices, the same record
                                                            ' shape the face branch writes.
                                                            arPoly(m_lPolyIndex) = 3
                                                            If Not bReverse Then
                                                                arPoly(m_lPolyIndex + 1) = lBinaryArray(1)
                                                                arPoly(m_lPolyIndex + 2) = lBinaryArray(2)
                                                                arPoly(m_lPolyIndex + 3) = lBinaryArray(3)
                                                            Else
                                                                arPoly(m_lPolyIndex + 1) = lBinaryArray(3)
                                                                arPoly(m_lPolyIndex + 2) = lBinaryArray(2)
                                                                arPoly(m_lPolyIndex + 3) = lBinaryArray(1)
                                                            End If
                                                            bReverse = Not bReverse


                                                            m_lPolyIndex += 4
                                                            m_PoligonCountEx += 1
                                                            elPolyIndex += 1


                                                        Else
                                                            ' Fewer than two indices seen in this strip so far:
                                                            ' just collect this one.
                                                            ReDim Preserve lBinaryArray(lBinaryArray.Length)
                                                            lBinaryArray(lBinaryArray.Length - 1) = lBinaryNum
                                                        End If
                                                    End If
                                                Case Else
                                                    getBinaryReadNext(v_File, objProperty.ValueType)
                                            End Select
                                        Next
                                        If CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10 <> iOldPercEl Then
                                            iOldPercEl = CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10
                                            Call RefreshStatus(iOldPercEl)
                                            Application.DoEvents()
                                        End If
                                    End While



                                Else
                                    ' Plain face rows: the list gives a corner count and then that
                                    ' many indices; other properties of the element are read past.
                                    For prop = 0 To objElement.Properties.Length - 1
                                        Dim objProperty As PLYProperty = objElement.Properties(prop)

                                        Select Case objProperty.ValueType
                                            Case enumPropValueType.PropValue_list
                                                If m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips Then
                                                    iBinaryChar = 3
                                                Else
                                                    ' The count is read with the declared count type,
                                                    ' char through the direct call and any other type
                                                    ' converted with CInt.
                                                    PropNumType = objElement.Properties(prop).NumType
                                                    If PropNumType = enumPropValueType.PropValue_char Then
                                                        iBinaryChar = v_File.getBinaryChar
                                                    Else
                                                        iBinaryChar = CInt(getBinaryValue(v_File, PropNumType))
                                                    End If
                                                End If
                                                PropListType = objElement.Properties(prop).ListType

                                                ' Only triangles and quads are stored, a triangle as
                                                ' 3,a,b,c and a quad as 4,a,b,c,d, the quad counting
                                                ' as two triangles in m_PoligonCountEx. Faces with
                                                ' any other corner count have their indices read and
                                                ' discarded.
                                                Select Case iBinaryChar
                                                    Case 3
                                                        If m_lPolyIndex + 3 > arPoly.Length - 1 Then
                                                            ReDim Preserve arPoly((m_lPolyIndex + 3) * 2)
                                                        End If
                                                        arPoly(m_lPolyIndex) = 3
                                                        If PropListType = enumPropValueType.PropValue_int Then
                                                            arPoly(m_lPolyIndex + 1) = v_File.getBinaryInteger
                                                            arPoly(m_lPolyIndex + 2) = v_File.getBinaryInteger
                                                            arPoly(m_lPolyIndex + 3) = v_File.getBinaryInteger
                                                        Else
                                                            arPoly(m_lPolyIndex + 1) = CInt(getBinaryValue(v_File, PropListType))
                                                            arPoly(m_lPolyIndex + 2) = CInt(getBinaryValue(v_File, PropListType))
                                                            arPoly(m_lPolyIndex + 3) = CInt(getBinaryValue(v_File, PropListType))
                                                        End If
                                                        m_lPolyIndex += 4
                                                        m_PoligonCountEx += 1
                                                        elPolyIndex += 1
                                                    Case 4
                                                        If m_lPolyIndex + 4 > arPoly.Length - 1 Then
                                                            ReDim Preserve arPoly((m_lPolyIndex + 4) * 2)
                                                        End If
                                                        arPoly(m_lPolyIndex) = 4
                                                        If PropListType = enumPropValueType.PropValue_int Then
                                                            arPoly(m_lPolyIndex + 1) = v_File.getBinaryInteger
                                                            arPoly(m_lPolyIndex + 2) = v_File.getBinaryInteger
                                                            arPoly(m_lPolyIndex + 3) = v_File.getBinaryInteger
                                                            arPoly(m_lPolyIndex + 4) = v_File.getBinaryInteger
                                                        Else
                                                            arPoly(m_lPolyIndex + 1) = CInt(getBinaryValue(v_File, PropListType))
                                                            arPoly(m_lPolyIndex + 2) = CInt(getBinaryValue(v_File, PropListType))
                                                            arPoly(m_lPolyIndex + 3) = CInt(getBinaryValue(v_File, PropListType))
                                                            arPoly(m_lPolyIndex + 4) = CInt(getBinaryValue(v_File, PropListType))
                                                        End If
                                                        m_lPolyIndex += 5
                                                        m_PoligonCountEx += 2
                                                        elPolyIndex += 1
                                                    Case Else
                                                        For elem = 1 To iBinaryChar
                                                            getBinaryReadNext(v_File, PropListType)
                                                        Next
                                                End Select

                                            Case Else
                                                getBinaryReadNext(v_File, objProperty.ValueType)
                                        End Select
                                    Next

                                    If CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10 <> iOldPercEl Then
                                        iOldPercEl = CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10
                                        Call RefreshStatus(iOldPercEl)
                                        Application.DoEvents()
                                    End If

                                End If

                            End While


                            ' Trims the polygon buffer to what was written and hands it to the
                            ' base mesh; two triangles and one quad make 4 + 4 + 5 = 13 integers.
                            If m_lPolyIndex > 0 Then
                                ReDim Preserve arPoly(m_lPolyIndex - 1)
                                Call MyBase.Add_Poligons(arPoly, 0)
                                ReDim arPoly(-1)
                                arPoly = Nothing
                            End If


                        ' Rows of these elements are read and dropped: a list property reads its
                        ' count and skips that many items, and a scalar is read into Readed and
                        ' not used further.
                        Case enumPropType.Prop_multi_texture_vertex, enumPropType.Prop_Unknow
                            Dim elCount As Integer = -1
                            While v_File.ByteIndex < v_File.Length And Not g_bEnd And elCount < objElement.Elements
                                Dim Readed As Object
                                For prop = 0 To objElement.Properties.Length - 1
                                    If objElement.Properties(prop).ValueType = enumPropValueType.PropValue_list Then
                                        For elem = 1 To CInt(getBinaryValue(v_File, objElement.Properties(prop).NumType))
                                            getBinaryReadNext(v_File, objElement.Properties(prop).ListType)
                                        Next
                                    Else
                                        Readed = getBinaryValue(v_File, objElement.Properties(prop).ValueType)
                                    End If
                                Next
                                elCount += 1

                                If CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10 <> iOldPercEl Then
                                    iOldPercEl = CInt(v_File.ByteIndex / m_ByteFile * 1000) / 10
                                    Call RefreshStatus(iOldPercEl)
                                    Application.DoEvents()
                                End If
                            End While

                    End Select

                Next

                ' Runs whenever vertices were read, since the index advances per vertex; without
                ' texture properties the array handed over is zero-filled, two values per vertex.
                If m_lTxtCoordIndex > 0 Then
                    ReDim Preserve arTextCoord(m_lTxtCoordIndex - 1)
                    Call MyBase.Add_TextureCoords(arTextCoord)
                    ReDim arTextCoord(-1)
                    arTextCoord = Nothing
                End If

                ' Normals are trimmed to the vertex index, giving as many normal components as
                ' position components.
                If m_bNormals Then
                    ReDim Preserve arNormals(m_lVertIndex - 1)
                    Call MyBase.Add_VertexNormals(arNormals)
                    ReDim arNormals(-1)
                    arNormals = Nothing
                End If
            Catch ex As System.Exception
                ' Exceptions go up to LoadPLY, while Finally still disposes the reader.
                Throw ex
            Finally
                If v_File IsNot Nothing Then
                    v_File.Dispose()
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Reads one value of the given scalar type and returns it boxed, for callers to convert
        ''' with CSng or CInt. For PropValue_list or an unknown type it reads nothing and returns
        ''' Nothing, which those conversions turn into 0.
        ''' </summary>
        Private Function getBinaryValue(ByRef v_File As FileBinaryReader, ByVal v_ValueType As enumPropValueType) As Object

            Select Case v_ValueType
                Case enumPropValueType.PropValue_char
                    Return v_File.getBinaryChar
                Case enumPropValueType.PropValue_short
                    Return v_File.getBinaryShort
                Case enumPropValueType.PropValue_int
                    Return v_File.getBinaryInteger
                Case enumPropValueType.PropValue_float
                    Return v_File.getBinarySingle
                Case enumPropValueType.PropValue_double
                    Return v_File.getBinaryDouble
            End Select
            Return Nothing
        End Function
        ''' <summary>
        ''' Moves the reader past one value of the given type without converting it; PropValue_list
        ''' and unknown types move nothing.
        ''' </summary>
        Private Sub getBinaryReadNext(ByRef v_File As FileBinaryReader, ByVal v_ValueType As enumPropValueType)
            Select Case v_ValueType
                Case enumPropValueType.PropValue_char
                    v_File.getBinaryReadNext(File.ValueType.[char])
                Case enumPropValueType.PropValue_short
                    v_File.getBinaryReadNext(File.ValueType.Short)
                Case enumPropValueType.PropValue_int
                    v_File.getBinaryReadNext(File.ValueType.Int)
                Case enumPropValueType.PropValue_float
                    v_File.getBinaryReadNext(File.ValueType.Float)
                Case enumPropValueType.PropValue_double
                    v_File.getBinaryReadNext(File.ValueType.Double)

            End Select
        End Sub
        ''' <summary>
        ''' Reads the data section of an ASCII file with its own StreamReader, skipping lines
        ''' through end_header, then handles the elements in header order, one line per row. Vertex
        ''' values are matched to properties by their position on the line, face lines start with
        ''' their corner count, and rows of other elements are skipped line by line.
        ''' </summary>
        Private Sub Load_Ascii()
            Dim strLine As String = ""
            ' Face lines read minus one, compared with the stored count-minus-one.
            Dim lPolyIndex As Integer = -1

            Dim iOldPercEl As Single = 0.0F
            Dim VerArr() As String = New String(2) {}
            Dim arVert() As Single = New Single() {}
            Dim arPoly() As Integer = New Integer() {}
            Dim arNormals() As Single = New Single() {}
            Dim arTextCoord() As Single = New Single() {}


            Dim sr As New IO.StreamReader(m_strFileName)
            Try

                strLine = ""
                ' Skips the header by reading whole lines until end_header.
                While Not sr.EndOfStream And Not g_bEnd And strLine <> "end_header"
                    strLine = sr.ReadLine()
                End While
                For Each objElement As PLYElement In m_arElements
                    Select Case objElement.PropType
                        Case enumPropType.Prop_Vertex
                            While Not sr.EndOfStream And Not g_bEnd And m_VertexCount < objElement.Elements
                                strLine = sr.ReadLine()
                                m_VertexCount = m_VertexCount + 1
                                ' Every dot becomes the current culture's decimal separator so
                                ' that CSng, which follows the current culture, reads 1.5 where
                                ' the separator is a comma; the split is on single spaces, so
                                ' values must be one space apart with none in front.
                                VerArr = Split(Replace(strLine.TrimEnd(" "c), ".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), " ")

                                ' Arrays grow before any value is written, by the same doubling
                                ' rule as the binary loader.
                                If m_lVertIndex + 2 > arVert.Length - 1 Then
                                    ReDim Preserve arVert((m_lVertIndex + 2) * 2)
                                End If
                                If m_bNormals Then
                                    If m_lVertIndex + 2 > arNormals.Length - 1 Then
                                        ReDim Preserve arNormals((m_lVertIndex + 2) * 2)
                                    End If
                                End If
                                If m_bTextureCoords Then
                                    If m_lTxtCoordIndex + 1 > arTextCoord.Length - 1 Then
                                        ReDim Preserve arTextCoord((m_lTxtCoordIndex + 1) * 2)
                                    End If
                                End If

                                ' Each vertex line must split into as many tokens as there are
                                ' properties. Trailing spaces are cut before the split, so a row
                                ' reads the same with or without a space after its last value.
                                If VerArr.Length <> objElement.Properties.Length Then
                                    Throw New System.Exception("Error File Format! Properties mismatch.")
                                End If
                                ' Token i feeds property i; roles with no case here, such as
                                ' colors, are ignored.
                                For i As Integer = 0 To objElement.Properties.Length - 1
                                    Dim objProperty As PLYProperty = objElement.Properties(i)
                                    Select Case objProperty.PropVar
                                        Case enumPropVariable.PropVar_x
                                            arVert(m_lVertIndex) = CSng(VerArr(i))
                                        Case enumPropVariable.PropVar_y
                                            arVert(m_lVertIndex + 1) = CSng(VerArr(i))
                                        Case enumPropVariable.PropVar_z
                                            arVert(m_lVertIndex + 2) = CSng(VerArr(i))

                                        Case enumPropVariable.PropVar_nx
                                            ' Normal components are negated on read, the same as
                                            ' in Load_Binary.
                                            arNormals(m_lVertIndex) = -CSng(VerArr(i))
                                        Case enumPropVariable.PropVar_ny
                                            arNormals(m_lVertIndex + 1) = -CSng(VerArr(i))
                                        Case enumPropVariable.PropVar_nz
                                            arNormals(m_lVertIndex + 2) = -CSng(VerArr(i))

                                        Case enumPropVariable.PropVar_texture_u
                                            'u, s
                                            arTextCoord(m_lTxtCoordIndex) = CSng(VerArr(i))

                                        Case enumPropVariable.PropVar_texture_v
                                            't, v
                                            arTextCoord(m_lTxtCoordIndex + 1) = CSng(VerArr(i))
                                    End Select
                                Next
                                ' Both indexes advance for every vertex line, as in the binary
                                ' loader.
                                m_lVertIndex += 3
                                m_lTxtCoordIndex += 2

                                ' The underlying stream's position runs ahead of the lines
                                ' actually read, since StreamReader fills a buffer, so this
                                ' percentage is approximate.
                                If CInt(sr.BaseStream.Position / m_ByteFile * 1000) / 10 <> iOldPercEl Then
                                    iOldPercEl = CInt(sr.BaseStream.Position / m_ByteFile * 1000) / 10
                                    Call RefreshStatus(iOldPercEl)
                                    Application.DoEvents()
                                End If
                            End While
                            ' Trims to three floats per vertex read and hands them to the base
                            ' mesh.
                            If m_lVertIndex > 0 Then
                                ReDim Preserve arVert(m_lVertIndex - 1)
                                Call MyBase.Add_Vertices(arVert)
                            End If

                        Case enumPropType.Prop_Face

                            ' One line per face row until the stored count is reached, the end of
                            ' the stream or a cancel.
                            While Not sr.EndOfStream And Not g_bEnd And lPolyIndex < objElement.Elements
                                strLine = sr.ReadLine()
                                lPolyIndex = lPolyIndex + 1
                                ' The first token is the corner count; only 3 and 4 are stored,
                                ' with the same records and triangle counting as Load_Binary, and
                                ' other counts leave nothing in the arrays.
                                Dim PolyArr() As String = Split(strLine, " ")
                                Select Case CInt(PolyArr(0))
                                    Case 3
                                        'il primo valore della riga è il numero di vertici
                                        If m_lPolyIndex + 3 > arPoly.Length - 1 Then
                                            ReDim Preserve arPoly((m_lPolyIndex + 3) * 2)
                                        End If
                                        arPoly(m_lPolyIndex) = 3
                                        arPoly(m_lPolyIndex + 1) = CInt(PolyArr(1))
                                        arPoly(m_lPolyIndex + 2) = CInt(PolyArr(2))
                                        arPoly(m_lPolyIndex + 3) = CInt(PolyArr(3))
                                        m_lPolyIndex += 4
                                        m_PoligonCountEx += 1
                                    Case 4
                                        If m_lPolyIndex + 4 > arPoly.Length - 1 Then
                                            ReDim Preserve arPoly((m_lPolyIndex + 4) * 2)
                                        End If
                                        arPoly(m_lPolyIndex) = 4
                                        arPoly(m_lPolyIndex + 1) = CInt(PolyArr(1))
                                        arPoly(m_lPolyIndex + 2) = CInt(PolyArr(2))
                                        arPoly(m_lPolyIndex + 3) = CInt(PolyArr(3))
                                        arPoly(m_lPolyIndex + 4) = CInt(PolyArr(4))
                                        m_lPolyIndex += 5
                                        m_PoligonCountEx += 2
                                End Select
                                If CInt(sr.BaseStream.Position / m_ByteFile * 1000) / 10 <> iOldPercEl Then
                                    iOldPercEl = CInt(sr.BaseStream.Position / m_ByteFile * 1000) / 10
                                    Call RefreshStatus(iOldPercEl)
                                    Application.DoEvents()
                                End If
                            End While

                        ' Each row of these elements is one line, read and dropped to reach the
                        ' next element's data.
                        Case enumPropType.Prop_multi_texture_vertex, enumPropType.Prop_Unknow
                            Dim elCount As Integer = -1
                            While Not sr.EndOfStream And Not g_bEnd And elCount < objElement.Elements
                                strLine = sr.ReadLine()
                                elCount += 1
                            End While

                    End Select

                Next
                ' Trims the polygon buffer to what was written and hands it to the base mesh.
                If m_lPolyIndex > 0 Then
                    ReDim Preserve arPoly(m_lPolyIndex - 1)
                    Call MyBase.Add_Poligons(arPoly, 0)
                End If

                ' As in Load_Binary, this runs whenever vertices were read, with zeros where the
                ' file gave no texture values.
                If m_lTxtCoordIndex > 0 Then
                    ReDim Preserve arTextCoord(m_lTxtCoordIndex - 1)
                    Call MyBase.Add_TextureCoords(arTextCoord)
                    ReDim arTextCoord(-1)
                    arTextCoord = Nothing
                End If

                If m_bNormals Then
                    ReDim Preserve arNormals(m_lVertIndex - 1)
                    Call MyBase.Add_VertexNormals(arNormals)
                    ReDim arNormals(-1)
                    arNormals = Nothing
                End If
            Catch E As System.Exception
                Throw E
            Finally
                ' The reader is closed on every path out, including a format error thrown midway
                ' through the file.
                If sr IsNot Nothing Then
                    sr.Close()
                    sr.Dispose()
                End If
            End Try
        End Sub

#Region " Undo/Redo "

        ''' <summary>
        ''' Forwards to the base implementation, exposing it through IUndo typed by this class's
        ''' UndoAction.
        ''' </summary>
        Public Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            Return MyBase.PushActionStart(v_UndoAction)
        End Function
        ''' <summary>
        ''' Actions this class records; name goes to the base class through the Case Else branches
        ''' below.
        ''' </summary>
        Public Enum UndoAction
            name = 0
            filename = 10
            auto_center = 11
            invert_normal = 12
        End Enum
        ''' <summary>
        ''' Restores a recorded value through the public setters, so a restore rebuilds the mesh
        ''' just as a user change would; booleans come back from the 'true' and 'false' strings
        ''' written by PushUndo.
        ''' </summary>
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.filename
                    ' If the restored name equals both the current and the loaded name, the setter
                    ' does nothing.
                    FileName = r_UndoValue.Value
                Case UndoAction.auto_center
                    AutoCenter = Boolean.Parse(r_UndoValue.Value)
                Case UndoAction.invert_normal
                    InvertNormal = Boolean.Parse(r_UndoValue.Value)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub
        ''' <summary>
        ''' Captures the current value of the property about to change, as a string plus a readable
        ''' description; other actions are left to the base class.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As Undo.UndoValue
            Dim UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.filename
                    UndoValue.Value = m_strFileName
                    UndoValue.Description = "filename '" & m_Name & "'"
                Case UndoAction.auto_center
                    UndoValue.Value = If(m_AutoCenter, "true", "false")
                    UndoValue.Description = "Auto Center " & If(m_AutoCenter, "On", "Off")
                Case UndoAction.invert_normal
                    UndoValue.Value = If(m_InvertNormal, "true", "false")
                    UndoValue.Description = "Invert Normals " & If(m_InvertNormal, "On", "Off")
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

            Return UndoValue
        End Function

#End Region

#Region " XML "

        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            ' Registers two schema entries for this type, version 1.1 first and then 1.0, each
            ' with the same five inner schemas for the element, node, connection and shape parts.
            Dim objSchema As New XML.SchemaType(GetType(ImportPLY).FullName, "PlugIns/Schemas/BELSAZO.PrimitivesLib.Shape.ImportPLY.v1.1.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.1, "")
            With objSchema
                .InnerSchemas = New List(Of XML.SchemaType)
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            End With
            Schemas.Add(objSchema)
            objSchema = New XML.SchemaType(GetType(ImportPLY).FullName, "PlugIns/Schemas/BELSAZO.PrimitivesLib.Shape.ImportPLY.v1.0.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1, "")
            With objSchema
                .InnerSchemas = New List(Of XML.SchemaType)
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
                .InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            End With
            Schemas.Add(objSchema)
        End Sub

        ''' <summary>
        ''' Writes the base attributes first, then the file name relative to the directory of
        ''' XML.FilePath and the two flags as lowercase true or false through the English culture.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New XML.Attribute("filename", BELSAZO.File.FileManager.GetRelativePath(m_strFileName, IO.Path.GetDirectoryName(XML.FilePath))))
            Attributes.Add(New XML.Attribute("auto_center", m_AutoCenter.ToString(File.FileManager.EngCultureInfo).ToLower()))
            Attributes.Add(New XML.Attribute("invert_normal", m_InvertNormal.ToString(File.FileManager.EngCultureInfo).ToLower()))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Turns the stored relative name back into an absolute path against the XML file's
            ' directory, then passes it through ChooseAlternativeFile with the PLY filter and a
            ' prepared FileNotFoundException. The field is written directly, so no undo entry is
            ' pushed and no reload happens here.
            m_strFileName = BELSAZO.File.FileManager.GetAbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(XML.FilePath))
            m_strFileName = BELSAZO.AttributeEditors.ChooseAlternativeFile.ChooseFile(m_strFileName, BELSAZO.AttributeEditors.FileNameEditorPLY.Filter, New BELSAZO.Exception.FileNotFoundException(m_strFileName, Nothing))


            If Not Attributes.Contains("auto_center") Then
                Dim sAutoCenter As String = Attributes.Read("auto_center", False)

                If sAutoCenter IsNot Nothing Then
                    Me.m_AutoCenter = Boolean.Parse(sAutoCenter)
                End If

            End If

            If Not Attributes.Contains("invert_normal") Then
                Dim sInvertNormals As String = Attributes.Read("invert_normal", False)

                If sInvertNormals IsNot Nothing Then
                    Me.m_InvertNormal = Boolean.Parse(sInvertNormals)
                End If

            End If

            MyBase.ReadAttributes(Attributes)
        End Sub


        ''' <summary>
        ''' For files read with m_FileVersion of 1 or less, adds a function to XML.m_CloseFuctions
        ''' that multiplies the Scale of every instance of this shape by 10. The ?. skips the
        ''' registration when that list is Nothing, and the lambda returns no value, so VB gives
        ''' back the default False.
        ''' </summary>
        Protected Overrides Sub AfterReadXml()
            Call MyBase.AfterReadXml()
            If m_FileVersion <= 1 Then
                XML.m_CloseFuctions?.Add(New XML.CloseFunction(Me,
                Function(element As XML) As Boolean
                    Dim objImportPLY As ImportPLY = DirectCast(element, ImportPLY)
                    For Each objInstance As Instance.BaseInstance In objImportPLY.Instances
                        objInstance.Scale *= 10
                    Next
                End Function))
            End If

        End Sub


#End Region
    End Class

End Namespace
