' Wraps a PrimitivesLib NURBS import shape in a tessellated scene object whose only setting of its
' own is the source file name, which it exposes, persists to XML and records for undo.
' Construction builds the shape from a detail level and a file name while undo pushes are locked,
' and the FileName property reads and writes straight through to that shape. XML output stores the
' file name relative to the document's folder. XML input turns it back into an absolute path and
' passes it through ChooseAlternativeFile before assigning it. Undo handling covers only the
' filename action and forwards every other action to the base tessellation class.
Imports System.ComponentModel
Imports BELSAZO.Exception
Imports BELSAZO.Element
Imports BELSAZO.Node
Imports BELSAZO.Map
Imports BELSAZO.Instance.Object
Imports BELSAZO.Shape
Imports BELSAZO.Undo

''' <summary>
''' Scene instance for an imported NURBS file: the geometry lives in MyBase.Shape, which every
''' member here casts to the PrimitivesLib Shape.ImportNurbs type, so the shape created in
''' Initialize must stay of that type.
''' </summary>
Public Class ImportNurbs
    Inherits Instance.Object.BaseTessellation
    Implements Undo.IUndo(Of ImportNurbs.UndoAction)

#Region "Constructors"

    ''' <summary>
    ''' Default instance: detail level 16 and an empty file name, both passed on to the
    ''' three-argument constructor.
    ''' </summary>
    Public Sub New()
        Me.New(16, "")
    End Sub

    ''' <summary>
    ''' Sets only the detail level; the file name stays empty, as in the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal iDettaglio As Integer)
        Me.New(iDettaglio, "")
    End Sub

    ''' <summary>
    ''' All constructors end here, so Initialize runs exactly once per instance, and m_FileInfo is
    ''' filled from the resources only after the shape, name and color exist.
    ''' </summary>
    Public Sub New(ByVal v_Details As Integer, ByVal v_strFileName As String)
        Initialize(v_Details, v_strFileName)

        m_FileInfo = My.Resources.Messages.FileInfo
    End Sub

#End Region

    ''' <summary>
    ''' Shown in the property grid under "Shape" with the FileNameEditorPTS editor; the value itself
    ''' is never stored in this class, only in the shape.
    ''' </summary>
    <Editor(GetType(AttributeEditors.FileNameEditorPTS), GetType(System.Drawing.Design.UITypeEditor)), Category("Shape")>
    Public Overloads Property FileName() As String
        Get
            ' DirectCast throws InvalidCastException if the base shape is not a PrimitivesLib
            ' Shape.ImportNurbs, so the getter depends on the shape that Initialize created.
            Return DirectCast(MyBase.Shape, Global.BELSAZO.PrimitivesLib.Shape.ImportNurbs).FileName
        End Get
        Set(ByVal value As String)
            ' The filename undo action is opened before the shape changes and outside the push
            ' lock, so the action brackets the whole assignment.
            Dim UndoStart As Integer = PushActionStart(UndoAction.filename)

            ' The shape assignment runs while pushes are locked; the token returned by LockPush
            ' must be handed back to UnLockPush, which the Finally block does even when the
            ' assignment throws.
            Dim iLock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
            Try
                DirectCast(MyBase.Shape, Global.BELSAZO.PrimitivesLib.Shape.ImportNurbs).FileName = value

            Catch ex As System.Exception
                ' Any failure, such as a bad file, is rethrown wrapped in the BELSAZO exception
                ' type; the Finally block still releases the lock and closes the undo action
                ' first.
                Throw New BELSAZO.Exception.Exception(ex)
            Finally
                ' Unlock before PushActionEnd, so the lock is already released when the action
                ' opened with UndoStart is closed.
                Undo.UndoModule.g_UndoManager.UnLockPush(iLock)
                MyBase.PushActionEnd(UndoStart)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds the shape and sets the defaults shared by all constructors, with undo pushes locked
    ''' throughout so that none of these assignments is handled as a user edit.
    ''' </summary>
    Private Sub Initialize(ByVal v_Details As Integer, ByVal v_FileName As String)
        Dim iLock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
        Try
            ' The shape receives the detail level and the file name exactly as given; an empty
            ' name from the shorter constructors is passed on unchanged.
            Dim NurbsShape As New Global.BELSAZO.PrimitivesLib.Shape.ImportNurbs(v_Details, v_FileName)
            ' The instance scale is reset to (1, 1, 1) only when the shape's native bounds equal
            ' BoundingBox.Default; otherwise the scale keeps its current value. This happens
            ' before the shape is attached.
            If NurbsShape.BoundNative = BoundingBox.Default Then Me.Scale = New Point3D(1.0F, 1.0F, 1.0F)
            ' Attaches the new shape to the base tessellation object; from here on MyBase.Shape is
            ' what FileName reads and writes.
            MyBase.CreateTessellationShape(NurbsShape)
            ' Default display name and color; m_Name is also reused later in undo descriptions.
            Me.Name = "ImportNurbs"
            Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.DarkKhaki)

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        Finally
            Undo.UndoModule.g_UndoManager.UnLockPush(iLock)
        End Try
    End Sub

#Region "Metodi di interscambio XML"
    'Descrizioni degli schemas di utilizzo della classe.
    Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        ' Newest layout, version 1.3: BaseInstance 3.1 and Object 2.3 with the "obj" prefix, plus
        ' Primitive and Nurbs 1.3. The four versions are added in the order 1.3, 1.2, 1.1, 1.0.
        Dim stSchemaBase As New XML.SchemaType("BELSAZO.PrimitivesLib.ImportNurbs",
                                               "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportNurbs.v1.3.xsd",
                                               Global.BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.3, "")
        ' Each version carries its own list of inner schemas, one for every base-class layer whose
        ' attributes the element contains.
        stSchemaBase.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                         "Schemas/BELSAZO.Element.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                         "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins"))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                         "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                         "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                         "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                         "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                         "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        ' Object 2.3 and Object 2.2 carry the "obj" prefix; the 1.1 and 1.0 layouts declare Object
        ' without one.
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                         "Schemas/BELSAZO.Instance.Object.v2.3.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 2.3, "obj"))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                         "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Nurbs",
                                                         "Schemas/BELSAZO.Instance.Object.Nurbs.v1.3.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
        ' Maps 2.0 is loaded from the PrimitivesLib resource manager, unlike the other inner
        ' schemas, and only versions 1.3 and 1.2 include it.
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                         "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                         Global.BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 2.0, ""))
        Schemas.Add(stSchemaBase)

        ' Version 1.2 differs from 1.3 only in its inner versions: BaseInstance 3.0, Object 2.2,
        ' Primitive 1.2 and Nurbs 1.2.
        stSchemaBase = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportNurbs",
                                          "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportNurbs.v1.2.xsd",
                                          Global.BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.2, "")
        stSchemaBase.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                         "Schemas/BELSAZO.Element.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                         "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 3.0, "ins"))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                         "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                         "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                         "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                         "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                         "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                         "Schemas/BELSAZO.Instance.Object.v2.2.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 2.2, "obj"))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                         "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Nurbs",
                                                         "Schemas/BELSAZO.Instance.Object.Nurbs.v1.2.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                         "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                         Global.BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 2.0, ""))
        Schemas.Add(stSchemaBase)

        ' Version 1.1 has no Maps inner schema and declares Object 2.1 without a prefix.
        stSchemaBase = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportNurbs",
                                          "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportNurbs.v1.1.xsd",
                                          Global.BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.1, "")
        stSchemaBase.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                         "Schemas/BELSAZO.Element.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                         "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 3.0, "ins"))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                         "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                         "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                         "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                         "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                         "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                         "Schemas/BELSAZO.Instance.Object.v2.1.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 2.1, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                         "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Nurbs",
                                                         "Schemas/BELSAZO.Instance.Object.Nurbs.v1.1.xsd",
                                                         Global.BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
        Schemas.Add(stSchemaBase)

        ' Version 1.0 passes Nothing as the resource manager for itself and for every inner
        ' schema, and uses BaseInstance 2.0.
        stSchemaBase = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportNurbs",
                                          "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportNurbs.v1.0.xsd",
                                          Nothing, 1.0, "")
        stSchemaBase.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                         "Schemas/BELSAZO.Element.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                         "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd",
                                                         Nothing, 2.0, "ins"))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                         "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                         "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                         "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                         "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                         "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                         "Schemas/BELSAZO.Instance.Object.v2.0.xsd",
                                                         Nothing, 2.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                         "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        stSchemaBase.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Nurbs",
                                                         "Schemas/BELSAZO.Instance.Object.Nurbs.v1.0.xsd",
                                                         Nothing, 1.0, ""))
        Schemas.Add(stSchemaBase)
    End Sub

    'Scrittura degli attributi della classe su xml.
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' Base attributes are written before the file name; ReadAttributes uses the reverse order.
        MyBase.WriteAttributes(Attributes)

        ' The path is stored relative to the folder of XML.FilePath, and ReadAttributes resolves
        ' it against that same folder, so both directions share one base directory.
        Attributes.Add(New XML.Attribute("filename", File.FileManager.GetRelativePath(Me.FileName, System.IO.Path.GetDirectoryName(XML.FilePath))))
    End Sub

    'Lettura degli attributi della classe da xml.
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' The stored "filename" attribute is turned back into an absolute path against the folder
        ' of the XML file being read, the same base WriteAttributes used.
        Dim strFileToLoad As String = File.FileManager.GetAbsolutePath(Attributes.Read("filename", True), _
                                                                       System.IO.Path.GetDirectoryName(XML.FilePath))
        ' ChooseFile receives the resolved path, the FileNameEditorPTS filter and a
        ' FileNotFoundException built for that path, and its result is assigned through the
        ' FileName setter, so loading also opens and closes a filename undo action.
        Me.FileName = AttributeEditors.ChooseAlternativeFile.ChooseFile(strFileToLoad,
                                                                        AttributeEditors.FileNameEditorPTS.Filter,
                                                                        New BELSAZO.Exception.FileNotFoundException(strFileToLoad, Nothing))
        ' The file name is assigned before the base attributes are read, so the shape already has
        ' its file when MyBase.ReadAttributes runs.
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region


#Region "Metodi per la gestione della funzionalita' di UNDO/REDO dei dati"

    ''' <summary>
    ''' Action codes for this class's undo entries, grouped by the layer that owns each one; only
    ''' filename (40) is handled here, and all other members reach the base PopUndo and PushUndo
    ''' unchanged, so renumbering them changes what the base receives.
    ''' </summary>
    Public Enum UndoAction
        name = 0

        'Node
        rotation = 1
        traslation = 2
        quaternion = 3
        scale = 4
        visible = 5

        'Object
        color = 6

        material = 7

        'Shape
        shape = 8
        removeshape = 9
        ''' <summary>
        ''' The numbering has gaps (9 to 20, 21 to 30, 30 to 40), so values stay grouped by layer.
        ''' </summary>
        addchild = 20
        removechild = 21

        'Tessellation
        details = 30

        'Nurbs
        filename = 40
    End Enum

    ''' <summary>
    ''' Typed entry point for the IUndo interface; it only forwards the UndoAction value to the base
    ''' PushActionStart, as the FileName setter does with UndoAction.filename.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
        Return MyBase.PushActionStart(v_UndoAction)
    End Function

    ''' <summary>
    ''' Restores one recorded entry: filename is handled here, and every other action code is passed
    ''' on unchanged to the base.
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
        Dim eAction As UndoAction = r_UndoValue.ActionEnum
        Select Case eAction
            ' Assigning through the FileName property, not the shape directly, sends the restore
            ' through the same lock and undo action path as a user edit.
            Case UndoAction.filename
                Me.FileName = r_UndoValue.Value
            Case Else
                MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub

    ''' <summary>
    ''' Captures the current state for an action. Only filename builds its own UndoValue; every
    ''' other code returns the base result, and the ValUndo created here is then dropped.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As UndoValue
        ' The entry is tagged with the UndoAction type, so the ActionEnum read back in PopUndo
        ' converts to this enum.
        Dim ValUndo As New UndoValue(GetType(UndoAction), v_UndoAction)
        Dim eActions As ImportNurbs.UndoAction = v_UndoAction

        Select Case eActions
            Case UndoAction.filename
                ' Holds the file name the shape has at this moment, the value that PopUndo later
                ' writes back.
                ValUndo.Value = Me.FileName
                ' The description is built from the instance name; for a freshly built instance
                ' named "ImportNurbs" it reads Filename 'ImportNurbs'.
                ValUndo.Description = "Filename " + "'" + Me.m_Name + "'"
            Case Else
                Return MyBase.PushUndo(v_UndoAction)
        End Select

        ' Only reached for the filename action, since every other case returns early above.
        Return ValUndo

    End Function

#End Region

End Class
