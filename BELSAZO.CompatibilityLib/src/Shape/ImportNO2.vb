' Imports a mesh from a tagged text file and keeps the file name as an undoable, XML-persisted
' property. ImportCompatibility opens the file, scans to a recognised section tag and hands each
' <OBJECTS> block to ImportObjects and Import. Import dispatches the <VARIOUS>, <VERTEX>,
' <POLIGON> and <NORMALSMOOTH> sections to their readers. Those readers share the read position
' and m_NormalInverted, so the flag read in <VARIOUS> changes winding and normal order for the
' sections after it. The undo overrides snapshot m_strFileName, and WriteAttributes/ReadAttributes
' store it relative to the XML file's folder.
Imports System.IO
Imports BELSAZO.Shape
Imports BELSAZO.Tools
Imports BELSAZO.XML
Imports BELSAZO.CompatibilityLib.Resources
Imports BELSAZO.Exception

Namespace Shape

  Public Class ImportNO2
    Inherits Mesh
    Implements Undo.IUndo(Of UndoAction)

    ''' <summary>
    ''' Makes Import return -2 instead of 0; Import clears it at the start of each object.
    ''' </summary>
    Private m_Compatibily_SaveAgain As Boolean
    ''' <summary>Versioni di file Lib2</summary>
    Private m_FileNow3DExtendVersion As Integer
    ''' <summary>
    ''' Import resets this and m_FileNow3DExtendVersion at the start of each object.
    ''' </summary>
    Private m_FileNow3DVersion As Integer

    ''' <summary>Nome del file da importare</summary>
    Private m_strFileName As String

    ''' <summary> File memorizzato </summary>
    Private m_strFileLoaded As String

    ''' <summary>Costruttore</summary>
    Public Sub New()
      Me.New("")
    End Sub

    ''' <summary>Costruttore</summary>
    ''' <param name="sFileName">Filename to import</param>
    Public Sub New(ByVal sFileName As String)
      ' The name is stored before Initialize and Refresh so that the first build can read it; with
      ' an empty name, ImportCompatibility only clears m_strFileLoaded.
      m_strFileName = sFileName
      Initialize()
      Refresh(True)
    End Sub

    ''' <summary>Inizializzazione delle variabili locali</summary>
    Private Sub Initialize()
      ' Initialize is shared by the constructor and Clear, so everything reset here goes back to
      ' these defaults after Clear too.
      m_FileInfo = My.Resources.messages.FileInfo
      m_bRefreshProgress = True
      m_NormalInverted = False
    End Sub

    ''' <summary>
    ''' Set only by the "NI" entry of a &lt;VARIOUS&gt; section and reset only by Initialize, so it
    ''' carries over to later objects of the same file.
    ''' </summary>
    Private m_NormalInverted As Boolean

    ''' <summary>Cancella tutto</summary>
    Public Overrides Sub Clear()
      ' Any failure, including from the base Clear, reaches callers wrapped in the library's own
      ' exception type.
      Try
        MyBase.Clear()
        Initialize()
        GC.Collect()
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub

    ''' <summary>Nome</summary>
    <System.ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorNO2), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property FileName() As String
      Get
        Return m_strFileName
      End Get
      Set(strFileName As String)
        ' The new name is compared with both m_strFileName and the last file actually loaded.
        ' Choosing again a name that failed to load therefore still records an undo step and
        ' refreshes.
        If (strFileName <> m_strFileName Or strFileName <> m_strFileLoaded) Then
          ' The start is pushed before the field changes, so PushUndo records the old name as the
          ' value to restore.
          Dim index As Integer = PushActionStart(UndoAction.filename)

          m_strFileName = strFileName
          PushActionEnd(index)

          ' With auto refresh off, the new name only takes effect at the next explicit Refresh.
          If (m_bAutoRefresh) Then Refresh(True)
        End If
      End Set
    End Property

    ''' <summary>Costruzione della forma</summary>
    Public Overrides Sub BuildShape()
      ' Reads from m_strFileName, so the file name must be set before the shape is built.
      ImportCompatibility(m_strFileName)
    End Sub

    ''' <summary>Importa da un file</summary>
    ''' <param name="strFileName">Nome file da importare</param>
    Private Sub ImportCompatibility(ByVal strFileName As String)
      Dim rowElements As String = ""

      Try
        ' An empty name is not an error: the shape is left without imported geometry and nothing
        ' is recorded as loaded.
        If (strFileName = "") Then
          m_strFileLoaded = ""
          Exit Sub
        End If

        Dim valueReturned As Integer
        Dim errorReturned As Integer = 0

        'File Load
        LoadFile(strFileName)
        ' Reads rows until the current row matches one of the section tags; a True result from
        ' GetRowFile stops the scan early.
        Do
          If (GetRowFile(rowElements)) Then Exit Do
        Loop Until (Not Tag_CheckOpen("CAMERA", rowElements) _
         Or Not Tag_CheckOpen("LIGHT", rowElements) _
         Or Not Tag_CheckOpen("MATERIAL", rowElements) _
         Or Not Tag_CheckOpen("OBJECT", rowElements) _
         Or Not Tag_CheckOpen("CAMERAS", rowElements) _
         Or Not Tag_CheckOpen("LIGHTS", rowElements) _
         Or Not Tag_CheckOpen("MATERIALS", rowElements) _
         Or Not Tag_CheckOpen("OBJECTS", rowElements))

        ' The file is rejected when the row left by the scan matches none of the section tags.
        If (Tag_CheckOpen("CAMERA", rowElements) And Tag_CheckOpen("LIGHT", rowElements) _
         And Tag_CheckOpen("MATERIAL", rowElements) _
         And Tag_CheckOpen("OBJECT", rowElements) _
         And Tag_CheckOpen("CAMERAS", rowElements) And Tag_CheckOpen("LIGHTS", rowElements) _
         And Tag_CheckOpen("MATERIALS", rowElements) _
         And Tag_CheckOpen("OBJECTS", rowElements)) Then
          CloseFile()
          Throw New System.Exception("File format error!")
        End If

        ' Only rows equal to "<OBJECTS>" start an import; every other top-level row is skipped.
        Do Until (EofFile())
          'File read, Objects checking and importing
          If (rowElements = "<OBJECTS>") Then
            valueReturned = ImportObjects()
            ' Only the first non-zero result from ImportObjects is kept in errorReturned.
            If (valueReturned <> 0 And errorReturned = 0) Then
              errorReturned = valueReturned
            End If
          End If

          If (GetRowFile(rowElements)) Then Exit Do
        Loop

        ' Both names are updated only after a full read, so on any exception m_strFileLoaded keeps
        ' the previous successful name.
        m_strFileName = strFileName
        m_strFileLoaded = strFileName
      Catch ex As System.IO.FileNotFoundException
        ' Carries the original message and inner exception so the missing path stays visible to
        ' the caller.
        Throw New System.Exception("File not Found Exception! (" & ex.Message & ")", ex)
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      Finally
        ' Runs on success, on the early exit for an empty name and after the explicit CloseFile on
        ' a format error.
        CloseFile()
      End Try
    End Sub

    ''' <summary>Importa gli oggetti nella API di Lib2</summary>
    Private Function ImportObjects() As Integer
      Dim rowElements As String = ""
      Dim varType As String
      Dim valueReturned As Integer

      ' The row after <OBJECTS> is read here, so the loop starts inside the block.
      GetRowFile(rowElements)
      ' The loop runs as long as Tag_CheckClose returns True for the current row; rows whose
      ' header isn't "<OBJECT>" are skipped.
      Do While (Tag_CheckClose("OBJECTS", rowElements))
        varType = CStr(GetImportValue(rowElements, modFile.N3DImportValue.N3DHeader))

        Select Case varType

          Case "<OBJECT>"
            valueReturned = ImportObject()
            ' A zero result ends the scan right after the first object and the function returns
            ' its default 0; any other result, such as -2, is returned at once.
            If (valueReturned = 0) Then Exit Do
            Return valueReturned

        End Select

        If (GetRowFile(rowElements)) Then Exit Do
      Loop
    End Function

    ''' <summary>Importa un oggetto nella API di Lib2</summary>
    Private Function ImportObject() As Integer
      Return Import()
    End Function

    ''' <summary>Importa un oggetto nella API di Lib2</summary>
    ''' <remarks> ritorno 0 = tutto bene, -2 = rifare il file </remarks>
    Friend Function Import() As Integer
      Dim rowElements As String = ""
      Dim varType As String

      ' Cleared per object so a -2 reflects only the object just read.
      m_Compatibily_SaveAgain = False

      m_FileNow3DExtendVersion = 1000000
      m_FileNow3DVersion = 0


      GetRowFile(rowElements)
      ' Each section reader consumes rows up to its own closing tag, so the next row read here
      ' follows that section.
      Do While (Tag_CheckClose("OBJECT", rowElements))
        Select Case rowElements

          Case "<VARIOUS>"
            ImportVarious()

          Case "<VERTEX>"
            ' Progress moves to a third, two thirds and full as vertices, polygons and smooth
            ' normals are reached.
            RefreshStatus(33.333332F)
            Import_Vertex()

          Case "<POLIGON>"
            RefreshStatus(66.666664F)
            Import_Poligon()
            ' Runs right after the polygons and before any <NORMALSMOOTH> section that follows in
            ' the file.
            FinishCompute()

          Case "<NORMALSMOOTH>"
            RefreshStatus(100)
            Import_NormalSmooth()

        End Select

        ' Leaving early here skips the -2 check, so the function returns its default 0.
        If (GetRowFile(rowElements)) Then Exit Function
      Loop

      ' Reaching the end of the object returns -2 if the flag is set, otherwise the default 0.
      If m_Compatibily_SaveAgain = True Then Return -2

    End Function

    ''' <summary>Importa varie proprietà</summary>
    Private Function ImportVarious() As Integer
      Dim rowElements As String = ""
      Dim varType As String

      GetRowFile(rowElements)
      ' Only the "NI" entry is read; the section must come before <POLIGON> and <NORMALSMOOTH> for
      ' the flag to affect them.
      Do While (Tag_CheckClose("VARIOUS", rowElements))
        varType = CStr(GetImportValue(rowElements, modFile.N3DImportValue.N3DHeader))

        Select Case varType

          Case "NI"
            m_NormalInverted = CBool(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericBoolean))

        End Select

        If (GetRowFile(rowElements)) Then Exit Do

      Loop

    End Function

    Private Sub Import_Vertex()
      Dim rowElements As String = ""
      Dim varType As String

      GetRowFile(rowElements)
      ' Each "V" row gives three singles read in sequence as the three arguments of Add_Vertex;
      ' other headers are ignored.
      Do While (Tag_CheckClose("VERTEX", rowElements))
        varType = CStr(GetImportValue(rowElements, modFile.N3DImportValue.N3DHeader))

        Select Case varType
          Case "V"
            Add_Vertex(CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)),
             CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)),
             CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)))
        End Select

        If (GetRowFile(rowElements)) Then Exit Do

      Loop
    End Sub

    ''' <summary>verifica la presenza di più vertici in un elemento</summary>
    Private Sub Import_Poligon()
      Dim rowElements As String = ""
      Dim varType As String

      GetRowFile(rowElements)
      Do While (Tag_CheckClose("POLIGON", rowElements))

        varType = CStr(GetImportValue(rowElements, modFile.N3DImportValue.N3DHeader))

        Select Case varType

          ' Vertex indices are passed on as read from the file; the inverted flag reverses the
          ' order so the face normal flips.
          Case "P3"
            Dim Ver1 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))
            Dim Ver2 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))
            Dim Ver3 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))

            If (m_NormalInverted) Then
              Add_Poligon(Ver3, Ver2, Ver1)
            Else
              Add_Poligon(Ver1, Ver2, Ver3)
            End If

          ' Four-corner faces are reversed the same way, Ver4 to Ver1, when the flag is set.
          Case "P4"
            Dim Ver1 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))
            Dim Ver2 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))
            Dim Ver3 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))
            Dim Ver4 As Integer = CInt(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericLong))

            If (m_NormalInverted) Then
              Add_Poligon4Edge(Ver4, Ver3, Ver2, Ver1)
            Else
              Add_Poligon4Edge(Ver1, Ver2, Ver3, Ver4)
            End If

        End Select

        If (GetRowFile(rowElements)) Then Exit Do

      Loop

    End Sub

    ''' <summary>Import Vertex e Normal</summary>
    Private Sub Import_NormalSmooth()
      Dim rowElements As String = ""
      Dim varType As String
      Dim i As Integer
      ' PoligonsCount is read once before the loop, so polygons must already be imported; 1 + n
      ' equals the polygon count.
      Dim n As Integer = PoligonsCount - 1
      Dim SmoothInvert As Single = 1.0F

      ' Inversion both negates every component and swaps the first and third corner, matching the
      ' reversed order used in Import_Poligon.
      If (m_NormalInverted) Then SmoothInvert = -1.0F

      i = -1

      GetRowFile(rowElements)
      Do While (Tag_CheckClose("NORMALSMOOTH", rowElements))
        varType = CStr(GetImportValue(rowElements, modFile.N3DImportValue.N3DHeader))

        Select Case varType
          Case "NS"
            i += 1
            Dim iFirst As Integer = i
            ' The normal array holds three blocks of PoligonsCount entries, one block per corner.
            ' With 4 polygons, the second "NS" row (i = 1) fills 1, 5 and 9, or 9, 5 and 1 when
            ' inverted.
            Dim iThird As Integer = 2 * (1 + n) + i
            If (m_NormalInverted) Then
              iFirst = iThird
              iThird = i
            End If
            With m_N3DNormalsSmoothNative(iFirst)
              .X = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
              .Y = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
              .Z = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
            End With
            ' The middle corner stays in place under inversion, as Ver2 does in Import_Poligon.
            With m_N3DNormalsSmoothNative(1 + n + i)
              .X = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
              .Y = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
              .Z = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
            End With
            With m_N3DNormalsSmoothNative(iThird)
              .X = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
              .Y = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
              .Z = CSng(GetImportValue(rowElements, modFile.N3DImportValue.N3DNumericSingle)) * SmoothInvert
            End With
        End Select
        If (GetRowFile(rowElements)) Then Exit Do
      Loop

    End Sub

#Region "Undo/Redo"
    ''' <summary>Possibili modifiche nel cambiamento di proprietà</summary>
    Public Enum UndoAction
      name = 0
      ''' <summary>
      ''' The values are what PushUndo and PopUndo switch on; any other value goes to the base
      ''' class.
      ''' </summary>
      filename = 10
    End Enum

    Public Shadows Function PushActionStart(v_UndoAction As UndoAction) As Integer _
     Implements Undo.IUndo(Of UndoAction).PushActionStart
      ' Exposes the base PushActionStart through the typed interface member; the result is the
      ' index passed to PushActionEnd.
      Return MyBase.PushActionStart(v_UndoAction)
    End Function

    Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
      Select Case CType(r_UndoValue.ActionEnum, UndoAction)
        Case UndoAction.filename
          ' Restores through the property, so the comparison, a further undo step and an auto
          ' refresh all apply as for a user change.
          FileName = r_UndoValue.Value

        Case Else
          MyBase.PopUndo(r_UndoValue)
      End Select
    End Sub

    Protected Overrides Function PushUndo(v_UndoAction As [Enum]) As Undo.UndoValue
      ' The entry is tagged with the UndoAction type so PopUndo can cast ActionEnum back to it.
      Dim a_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
      Select Case CType(v_UndoAction, UndoAction)
        Case UndoAction.filename
          a_UndoValue.Value = m_strFileName
          ' The description uses the shape name, not the file name.
          a_UndoValue.Description = "filename '" & m_Name & "'"


        Case Else
          Return MyBase.PushUndo(v_UndoAction)
      End Select

      Return a_UndoValue
    End Function

#End Region

#Region "XML Management"
    ''' <summary>
    ''' Set the xsd file
    ''' </summary>
    ''' <param name="Schemas">xsd file</param>
    ''' <version>1.1.0.1</version>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
      ' The current 1.1 schema is registered first and the older 1.0 schema after it.
      Dim Schema_actual As New XML.SchemaType("BELSAZO.CompatibilityLib.Shape.ImportNO2",
                                            "PlugIns/Schemas/BELSAZO.CompatibilityLib.Shape.ImportNO2.v1.1.xsd",
                                            BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 1.1F, "")

      Schema_actual.InnerSchemas = New List(Of XML.SchemaType)
      Schema_actual.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                              "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_actual.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                              "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_actual.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                              "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_actual.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                              "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_actual.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape",
                              "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "sh"))
      ' Only the 1.1 schema adds the maps schema and uses the 1.1 base-shape schema with the "sh"
      ' prefix.
      Schema_actual.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                              "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 2.0F, ""))
      Schemas.Add(Schema_actual)

      Dim Schema_old As New XML.SchemaType("BELSAZO.CompatibilityLib.Shape.ImportNO2",
                                           "PlugIns/Schemas/BELSAZO.CompatibilityLib.Shape.ImportNO2.v1.0.xsd",
                                           BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 1.0F, "")

      Schema_old.InnerSchemas = New List(Of XML.SchemaType)
      Schema_old.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                              "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_old.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                              "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_old.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                              "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_old.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                              "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schema_old.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape",
                              "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schemas.Add(Schema_old)
    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      MyBase.WriteAttributes(Attributes)
      ' The path is stored relative to the folder of the XML file being written, so the project
      ' can be moved together with the imported file.
      Attributes.Add(New XML.Attribute("filename", File.FileManager.GetRelativePath(m_strFileName, IO.Path.GetDirectoryName(XML.FilePath))))
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      ' Reverses WriteAttributes, rebuilding an absolute path against the XML file's folder.
      m_strFileName = File.FileManager.GetAbsolutePath(Attributes.Read("filename", True), IO.Path.GetDirectoryName(XML.FilePath))
      ' ChooseAlternativeFile receives the file filter and a not-found exception for the resolved
      ' path, and its result replaces m_strFileName.
      m_strFileName = AttributeEditors.ChooseAlternativeFile.ChooseFile(m_strFileName, AttributeEditors.FileNameEditorNO2.Filter,
                                            New BELSAZO.Exception.FileNotFoundException(m_strFileName, Nothing))

      ' The base attributes are read only after the file name has been resolved.
      MyBase.ReadAttributes(Attributes)
    End Sub

#End Region

  End Class ' class_ImportNO2
End Namespace
