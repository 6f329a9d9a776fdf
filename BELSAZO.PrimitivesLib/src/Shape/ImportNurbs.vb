' Builds a NURBS surface from a plain-text point file in which every 16 points of three
' space-separated coordinates form one 4×4 patch, scaled by 500. BuildShape loads the file named
' by m_strFileName and then lets the base Nurbs class build from the patches added. FileName
' changes go through undo and reload when auto-refresh is on. m_strFileLoaded remembers the last
' file that loaded fully. Saving stores the path relative to the XML file's folder, and loading
' resolves it back and may swap in an alternative file.
Imports System.ComponentModel
Imports System.IO

Imports BELSAZO.AttributeEditors
Imports BELSAZO.File
Imports BELSAZO.Shape
Imports BELSAZO.Undo

Namespace Shape
  Public Class ImportNurbs : Inherits BELSAZO.Shape.Nurbs : Implements IUndo(Of ImportNurbs.UndoAction)

#Region " Variables "
    ''' <summary>
    ''' m_strFileName is the file requested. m_strFileLoaded is set only after a complete load, or
    ''' cleared when the name is empty.
    ''' </summary>
    Private m_strFileName As String
    Private m_strFileLoaded As String
#End Region ' Variables


#Region " Constructor "
    Public Sub New()
      Me.New(16, "")
    End Sub

    Public Sub New(ByVal iDettaglio As Integer)
      Me.New(iDettaglio, "")
    End Sub

    ''' <summary>
    ''' The name is stored before Refresh(True), so the first build already reads the file. An empty
    ''' name builds with no patches from a file.
    ''' </summary>
    Public Sub New(ByVal iDettaglio As Integer, ByVal sFileName As String)
      MyBase.New(iDettaglio)
      m_strFileName = sFileName

      Initialize()
      Me.Refresh(True)
    End Sub


    Private Sub Initialize()
      m_FileInfo = My.Resources.Messages.FileInfo
      ' Turns on progress reporting, which LoadNurbs feeds through RefreshStatus.
      m_bRefreshProgress = True
    End Sub
#End Region ' Constructor


#Region " Method "
    Public Overrides Sub Clear()
      Try
        MyBase.Clear()
        ' Restores the FileInfo text and the progress flag after the base class clears its state.
        Initialize()
        System.GC.Collect()
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub
#End Region ' Method


#Region " Properties "
    <Editor(GetType(BELSAZO.AttributeEditors.FileNameEditorPTS), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property FileName() As String
      Get
        Return m_strFileName
      End Get
      Set(ByVal Value As String)
        ' se il file è cambiato rispetto all'ultimo caricato
        If Value <> m_strFileName OrElse Value <> m_strFileLoaded Then
          ' The new value is compared with the current field and with the last file that loaded.
          ' Setting the current name again when it is already loaded records no undo entry and
          ' does not reload.
          ' PushActionStart comes before the assignment so the entry can hold the old name.
          Dim nUndoAction As Integer = PushActionStart(UndoAction.filename)

          m_strFileName = Value
          PushActionEnd(nUndoAction)

          If m_bAutoRefresh Then
            Refresh(True)
          End If
        End If
      End Set
    End Property
#End Region ' Properties


#Region " Function "
    ''' <summary>
    ''' The file is read before the base build, so the patches added by LoadNurbs are part of the
    ''' shape built here.
    ''' </summary>
    Public Overrides Sub BuildShape()
      LoadNurbs(m_strFileName)
      MyBase.BuildShape()
    End Sub

    ''' <summary>
    ''' Each non-empty line or tab-separated field must hold exactly three numbers separated by
    ''' single spaces. A double space gives an empty part and a count other than three, so that
    ''' record is skipped.
    ''' </summary>
    Private Sub LoadNurbs(ByVal strFileName As String)
      Dim sr As StreamReader = Nothing

      Try
        If strFileName = "" Then
          m_strFileLoaded = ""
          Return
        End If

        sr = New StreamReader(strFileName)
        Dim strLoad As String

        strLoad = sr.ReadToEnd()
        ' Line feeds become tabs and carriage returns are removed. This makes Windows, Unix and
        ' tab-separated files split the same way.
        strLoad = Replace(strLoad, Chr(10), Chr(9))
        strLoad = Replace(strLoad, Chr(13), "")

        Dim words As String()
        words = Split(strLoad, Chr(9))

        Dim lines As String()
        ' Only indices 1 to 16 are used. i counts the points of the current patch and j counts
        ' every field, including blank ones, for progress.
        Dim p(16) As Point3D
        Dim i As Integer = 0
        Dim j As Integer = -1


        For Each word As String In words
          j += 1
          word = LTrim(RTrim(word))

          If (word <> "") Then
            lines = Split(word, Chr(32))
            If (lines.Length = 3) Then
              i += 1
              ' Val reads the leading number with a '.' decimal point regardless of locale, and
              ' gives 0 for text that is not a number. For example, "0.5" becomes 250 after the
              ' scale of 500.
              p(i).X = Val(lines(0)) * 500
              p(i).Y = Val(lines(1)) * 500
              p(i).Z = Val(lines(2)) * 500

              If (i = 16) Then
                ' Points are read four at a time down columns, so points 1 to 4 become the first
                ' column of the 4×4 grid. Points left over when the total is not a multiple of 16
                ' never reach AddShape.
                Me.AddShape(p(1), p(5), p(9), p(13), _
                            p(2), p(6), p(10), p(14), _
                            p(3), p(7), p(11), p(15), _
                            p(4), p(8), p(12), p(16))
                i = 0
              End If
            Else
              If System.Diagnostics.Debugger.IsAttached Then
                System.Diagnostics.Debugger.Break()
              End If
            End If
          End If

          ' Progress is the share of fields processed. For 32 fields, the 8th reports 25.
          RefreshStatus((j + 1) / words.Length * 100.0F)
        Next

        Me.Center()
        ' Both names are updated only after every patch is added and the shape is centred. A
        ' failure part-way leaves m_strFileLoaded at its previous value.
        m_strFileName = strFileName
        m_strFileLoaded = strFileName

      Catch ex As System.IO.FileNotFoundException
        ' A missing file is rethrown with its message in a new System.Exception. Other errors are
        ' rethrown with Throw ex, which restarts the stack trace here.
        Throw New System.Exception("File not Found Exception! (" & ex.Message & ")", ex)
      Catch ex As System.Exception
        Throw ex
      Finally
        If Not sr Is Nothing Then
          sr.Close()
          sr.Dispose()
        End If
      End Try
    End Sub
#End Region ' Function


#Region " Undo / Redo "
    Public Overloads Function PushActionStart( _
        ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
      Return MyBase.PushActionStart(v_UndoAction)
    End Function

    ''' <summary>
    ''' Restoring a file name goes through the FileName property, so the entry is compared with the
    ''' loaded file and reloaded when auto-refresh is on.
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
      Dim undoAction As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)
      Select Case undoAction
        Case UndoAction.filename
          FileName = r_UndoValue.Value

        Case Else
          MyBase.PopUndo(r_UndoValue)
      End Select
    End Sub

    Protected Overrides Function PushUndo( _
           ByVal v_UndoAction As System.Enum) As UndoValue
      Dim undoValue As UndoValue = New UndoValue(GetType(UndoAction), v_UndoAction)
      Dim undoAction As UndoAction = CType(v_UndoAction, UndoAction)
      Select Case undoAction
        Case UndoAction.filename
          ' This runs from PushActionStart before the setter assigns the new value, so the entry
          ' holds the previous file name.
          undoValue.Value = m_strFileName
          undoValue.Description = "Filename '" & m_Name & "'"

        Case Else
          Return MyBase.PushUndo(v_UndoAction)
      End Select

      Return undoValue
    End Function

    ''' <summary>
    ''' name and details take 0 and 1, and filename is fixed at 10. Stored entries are cast back by
    ''' these numbers in PopUndo.
    ''' </summary>
    Public Enum UndoAction
      name
      details

      filename = 10
    End Enum
#End Region ' Undo / Redo


#Region " Save & Load "
    ''' <summary>
    ''' Only one schema version, 1.0, is registered, built on the Element, Node and Shape schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
      Dim baseSchema As XML.SchemaType

      baseSchema = New XML.SchemaType(
             "BELSAZO.PrimitivesLib.Shape.ImportNurbs",
             "PlugIns/Schemas/BELSAZO.PrimitivesLib.Shape.ImportNurbs.v1.0.xsd",
             PrimitivesLib.Resources.Schemas.ResourceManager, 1.0, "")
      baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

      baseSchema.InnerSchemas.Add(
             New XML.SchemaType(
             "BELSAZO.Element",
             "Schemas/BELSAZO.Element.xsd",
             BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
      baseSchema.InnerSchemas.Add(
             New XML.SchemaType(
             "BELSAZO.Node.BaseNode",
             "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
             BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
      baseSchema.InnerSchemas.Add(
             New XML.SchemaType(
             "BELSAZO.Node.Connection.Shape",
             "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
             BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
      baseSchema.InnerSchemas.Add(
             New XML.SchemaType(
             "BELSAZO.Node.Connections",
             "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
             BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
      baseSchema.InnerSchemas.Add(
             New XML.SchemaType(
             "BELSAZO.Shape.BaseShape",
             "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd",
             BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
      baseSchema.InnerSchemas.Add(
             New XML.SchemaType(
             "BELSAZO.Shape.Nurbs",
             "Schemas/BELSAZO.Shape.Nurbs.v1.0.xsd",
             BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))

      Schemas.Add(baseSchema)
    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      MyBase.WriteAttributes(Attributes)

      ' The path is saved relative to the folder of XML.FilePath, so a project and its point file
      ' can be moved together.
      Attributes.Add(New XML.Attribute("filename", BELSAZO.File.FileManager.GetRelativePath(m_strFileName, System.IO.Path.GetDirectoryName(XML.FilePath))))
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      ' The field is set directly, not through FileName, so reading adds no undo entry and does
      ' not reload here. ChooseAlternativeFile receives the resolved path together with a
      ' FileNotFoundException for it, and its result becomes the file name.
      m_strFileName = FileManager.GetAbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(XML.FilePath))
      m_strFileName = BELSAZO.AttributeEditors.ChooseAlternativeFile.ChooseFile(m_strFileName, FileNameEditorPTS.Filter, New BELSAZO.Exception.FileNotFoundException(m_strFileName, Nothing))
      MyBase.ReadAttributes(Attributes)
    End Sub
#End Region ' Save & Load

  End Class
End Namespace
