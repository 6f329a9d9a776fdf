' Wraps a mesh loaded from a PLY file as a scene primitive whose file name, auto-centering and
' normal inversion can be edited, undone and saved as XML. Each editable property forwards to the
' Shape.ImportPLY held in Shape. Every setter brackets its change between PushActionStart and
' PushActionEnd while the undo manager's push lock is held. PushUndo turns the current value into
' a string entry, and PopUndo writes such an entry back through the same setter. Loading a file
' rescales the object so that the model's native bounding-box diagonal maps to 4000 units.
' SetSchemas lists the XML layouts the class accepts, WriteAttributes and ReadAttributes map the
' three properties to XML attributes, and AfterReadXml adjusts the scale of files saved in older
' layouts.
Imports BELSAZO.Undo
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Inherits the instance and object behaviour of BasePrimitive and implements IUndo over its own
''' UndoAction enum, so the undo codes this class handles come from that enum, while inherited codes
''' are passed down to the base.
''' </summary>
Public Class ImportPLY
    Inherits Instance.Object.BasePrimitive
    Implements IUndo(Of UndoAction)

    ''' <summary>
    ''' Undo actions details codes
    ''' </summary>
    ''' <remarks>
    ''' each details enum value has 20 points
    ''' 1 - PrimitivePLY
    ''' </remarks>
    Public Enum UndoAction
        ''' <remarks>BaseElement</remarks>
        name = 0
        ''' <remarks>Transformations</remarks>
        rotation = 1
        ''' <summary>
        ''' Values without an initializer count on from the previous one, so traslation is 2,
        ''' quaternion 3 and scale 4, which leaves 5 for visible.
        ''' </summary>
        traslation
        quaternion
        scale
        ''' <remarks>BaseInstance</remarks>
        visible = 5
        ''' <remarks>Object</remarks>
        color = 6
        ''' <summary>
        ''' material becomes 7, shape 8 and removeshape 9, so the Object block stays between 6 and
        ''' the BaseNode block that starts at 20.
        ''' </summary>
        material
        shape
        removeshape
        ''' <remarks>BaseNode</remarks>
        addchild = 20
        ''' <summary>
        ''' removechild becomes 21.
        ''' </summary>
        removechild
        ''' <remarks>ImportPLY</remarks>
        filename = 40
        ''' <summary>
        ''' auto_center becomes 41 and invert_normal 42. Together with filename, these are the only
        ''' codes that PushUndo and PopUndo handle in this class; every other code goes to the base
        ''' implementation.
        ''' </summary>
        auto_center
        invert_normal
    End Enum

    'Constructor
    Sub New()
        ' The parameterless form loads with an empty file name. Initialize falls back to a scale
        ' of 1 whenever the shape's native bounding box equals BoundingBox.Default.
        Me.New("")
    End Sub
    Sub New(ByVal v_strFileName As String)
        ' Initialize runs before m_FileInfo is assigned, so the shape, scale, name and colour are
        ' already in place when the resource text is stored.
        Initialize(v_strFileName)
        Me.m_FileInfo = My.Resources.Messages.FileInfo
    End Sub

    'Properties
    ''' <summary>
    ''' Gets or sets model file name
    ''' </summary>
    <Editor(GetType(BELSAZO.AttributeEditors.FileNameEditorPLY), GetType(System.Drawing.Design.UITypeEditor))> _
    <Category("Shape")> _
    Public Property FileName() As String
        Get
            ' DirectCast throws if Shape holds any other shape type, and a Nothing Shape makes the
            ' member access throw; all three getters and setters depend on this cast.
            Return DirectCast(Me.Shape, Shape.ImportPLY).FileName
        End Get
        Set(ByVal Value As String)
            ' The integer returned here must reach PushActionEnd, and the outer Finally block
            ' guarantees that even when loading the new file throws.
            Dim l_Undo As Integer = PushActionStart(UndoAction.filename)

            ' The push lock is taken after PushActionStart, so the filename action itself is
            ' opened first, while the Scale assignment below runs with pushing locked. UnLockPush
            ' is given the status that LockPush returned, so the lock state from before this call
            ' is what gets handed back.
            Dim curStatus As Integer = Undo.UndoModule.g_UndoManager.LockPush
            Try
                Try
                    DirectCast(Me.Shape, Shape.ImportPLY).FileName = Value
                    ' update scale
                    Dim l_scale As Single = 4000 / Me.Shape.BoundNative.Diagonal
                    ' Scale is uniform and inversely proportional to the native diagonal. A model
                    ' whose bounding box diagonal is 2 gets scale 2000, and one with a diagonal of
                    ' 8000 gets 0.5, so any loaded model spans 4000 units diagonally at its scaled
                    ' size.
                    Me.Scale = New Point3D(l_scale, l_scale, l_scale)
                Catch ex As System.Exception
                    ' Any failure from the cast, the shape or the scale update is wrapped in the
                    ' project's Exception.Exception; the Finally blocks below still run before it
                    ' propagates.
                    Throw New Exception.Exception(ex)
                End Try
            Finally
                ' Unlocking happens before PushActionEnd, so the undo action is closed with the
                ' push lock state the caller had.
                Undo.UndoModule.g_UndoManager.UnLockPush(curStatus)
                PushActionEnd(l_Undo)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the shape's AutoCenter flag using the same undo bracketing as FileName. It does
    ''' not touch Scale, so toggling it leaves the object's scale unchanged.
    ''' </summary>
    Public Property AutoCenter() As Boolean
        Get
            Return DirectCast(Me.Shape, Shape.ImportPLY).AutoCenter
        End Get
        Set(ByVal Value As Boolean)
            Dim l_Undo As Integer = PushActionStart(UndoAction.auto_center)

            Dim curStatus As Integer = Undo.UndoModule.g_UndoManager.LockPush
            Try
                Try
                    DirectCast(Me.Shape, Shape.ImportPLY).AutoCenter = Value
                Catch ex As System.Exception
                    Throw New Exception.Exception(ex)
                End Try
            Finally
                Undo.UndoModule.g_UndoManager.UnLockPush(curStatus)
                PushActionEnd(l_Undo)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the shape's InvertNormal flag with the same undo bracketing and exception
    ''' wrapping as AutoCenter, and also leaves Scale unchanged.
    ''' </summary>
    Public Property InvertNormal() As Boolean
        Get
            Return DirectCast(Me.Shape, Shape.ImportPLY).InvertNormal
        End Get
        Set(ByVal Value As Boolean)
            Dim l_Undo As Integer = PushActionStart(UndoAction.invert_normal)

            Dim curStatus As Integer = Undo.UndoModule.g_UndoManager.LockPush
            Try
                Try
                    DirectCast(Me.Shape, Shape.ImportPLY).InvertNormal = Value
                Catch ex As System.Exception
                    Throw New Exception.Exception(ex)
                End Try
            Finally
                Undo.UndoModule.g_UndoManager.UnLockPush(curStatus)
                PushActionEnd(l_Undo)
            End Try
        End Set
    End Property

    'Methods
    Private Sub Initialize(ByVal v_FileName As String)
        ' The whole setup runs under the push lock, and the lock status is restored in Finally
        ' even if creating the shape throws. Unlike the property setters, no PushActionStart or
        ' PushActionEnd surrounds these assignments.
        Dim curStatus As Integer = Undo.UndoModule.g_UndoManager.LockPush
        Try
            Try
                ' create the Shape
                Dim l_ShapePLY As Shape.ImportPLY = New Shape.ImportPLY(v_FileName)
                ' update scale
                Dim l_scale As Single
                ' Only a bounding box that differs from BoundingBox.Default is used for the 4000 /
                ' diagonal scale; any other shape gets the identity scale (1, 1, 1).
                If l_ShapePLY.BoundNative <> BoundingBox.Default Then
                    l_scale = 4000 / l_ShapePLY.BoundNative.Diagonal
                    Me.Scale = New Point3D(l_scale, l_scale, l_scale)
                Else
                    Me.Scale = New Point3D(1, 1, 1)
                End If
                ' set parent
                SetShapeNoConnection(l_ShapePLY)
                'Attributes
                Me.Name = "ImportPLY"
                ' Name and Color are set after the shape has been attached through
                ' SetShapeNoConnection; the default colour is RGB 255, 128, 64, converted into the
                ' engine's ColorF type.
                Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 128, 64))
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        Finally
            Undo.UndoModule.g_UndoManager.UnLockPush(curStatus)
        End Try
    End Sub

    ''' <summary>
    ''' Implements IUndo with the typed enum and hands the value to the base PushActionStart. The
    ''' Integer it returns is what the setters pass to PushActionEnd once the change is done.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
        Return MyBase.PushActionStart(v_UndoAction)
    End Function
    ''' <summary>
    ''' Restores a recorded value through the public setters, so undoing a file name runs the
    ''' FileName setter again and recomputes Scale from the restored model, just as a user edit
    ''' would. The two boolean cases parse the "true" or "false" text that PushUndo stored. Any code
    ''' outside the three ImportPLY codes is handled by the base class.
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
        Select Case CType(r_UndoValue.ActionEnum, UndoAction)
            Case UndoAction.filename : Me.FileName = r_UndoValue.Value
            Case UndoAction.auto_center : Me.AutoCenter = Boolean.Parse(r_UndoValue.Value)
            Case UndoAction.invert_normal : Me.InvertNormal = Boolean.Parse(r_UndoValue.Value)
            Case Else : MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub
    ''' <summary>
    ''' Records the current value as text together with a readable description. For example, with
    ''' InvertNormal set to True, the entry holds "true" and "Invert Normals On". The UndoValue is
    ''' built before the Select, but for inherited codes the base result is returned instead and
    ''' this object goes unused.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
        Dim l_UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)
        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.filename
                l_UndoValue.Value = Me.FileName
                ' The description names the element through m_Name, not the path of the file being
                ' replaced.
                l_UndoValue.Description = "Filename '" & Me.m_Name & "'"
            Case UndoAction.auto_center
                l_UndoValue.Value = If(Me.AutoCenter, "true", "false")
                l_UndoValue.Description = "Auto Center " & If(Me.AutoCenter, "On", "Off")
            Case UndoAction.invert_normal
                l_UndoValue.Value = If(Me.InvertNormal, "true", "false")
                l_UndoValue.Description = "Invert Normals " & If(Me.InvertNormal, "On", "Off")
            Case Else : Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return l_UndoValue
    End Function

    ''' <summary>
    ''' Gets the xml schemas and he's versions for actual class
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As Generic.List(Of BELSAZO.XML.SchemaType))
        ' Appends one SchemaType for each layout of this class, newest first: v1.4, 1.3, 1.2, 1.1
        ' and 1.0. Each version carries the inner schemas it references, each with its own
        ' version. The last argument holds "ins" for BaseInstance in every version and "obj" for
        ' Object from v1.2 upward.
        Dim Schema As XML.SchemaType
        ' BELSAZO.PrimitivesLib.ImportPLY v1.4
        Schema = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportPLY",
                                    "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportPLY.v1.4.xsd",
                                    BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                    1.4,
                                    "")
        ' v1.4 differs from v1.3 only in three inner versions: BaseInstance 3.1, Object 2.3 and
        ' Primitive 1.3.
        Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)()
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                   "Schemas/BELSAZO.Element.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                   "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   3.1,
                                                   "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                   "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                   "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                   "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                   "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                   "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                   "Schemas/BELSAZO.Instance.Object.v2.3.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   2.3,
                                                   "obj"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                   "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1.3,
                                                   ""))
        ' Maps is loaded through the PrimitivesLib resource manager, unlike the other inner
        ' schemas, which use BELSAZO.Resources.
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                   "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                   BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                                   2,
                                                   ""))
        ' Schema is then reassigned to a new object for the next version, so every entry added to
        ' the list is a separate instance with its own InnerSchemas list.
        Schemas.Add(Schema)

        ' BELSAZO.PrimitivesLib.ImportPLY v1.3
        Schema = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportPLY",
                                    "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportPLY.v1.3.xsd",
                                    BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                    1.3,
                                    "")
        ' v1.3 lists the same inner schemas, with the same versions, as v1.2; only the outer xsd
        ' path and the version number differ.
        Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)()
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                   "Schemas/BELSAZO.Element.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                   "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   3,
                                                   "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                   "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                   "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                   "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                   "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                   "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                   "Schemas/BELSAZO.Instance.Object.v2.2.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   2.2,
                                                   "obj"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                   "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1.2,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                   "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                   BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                                   2,
                                                   ""))
        Schemas.Add(Schema)

        ' BELSAZO.PrimitivesLib.ImportPLY v1.2
        Schema = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportPLY",
                                    "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportPLY.v1.2.xsd",
                                    BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                    1.2,
                                    "")
        Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)()
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                   "Schemas/BELSAZO.Element.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                   "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   3,
                                                   "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                   "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                   "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                   "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                   "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                   "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                   "Schemas/BELSAZO.Instance.Object.v2.2.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   2.2,
                                                   "obj"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                   "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1.2,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                   "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                   BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                                   2,
                                                   ""))
        Schemas.Add(Schema)

        ' BELSAZO.PrimitivesLib.ImportPLY v1.1
        Schema = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportPLY",
                                    "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportPLY.v1.1.xsd",
                                    BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager,
                                    1.1,
                                    "")
        ' v1.1 has no Maps inner schema, and its Object entry, at version 2.1, carries an empty
        ' string where the newer versions carry "obj".
        Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)()
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                   "Schemas/BELSAZO.Element.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                   "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   3,
                                                   "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                   "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                   "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                   "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                   "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                   "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                   "Schemas/BELSAZO.Instance.Object.v2.1.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   2.1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                   "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager,
                                                   1.1,
                                                   ""))
        Schemas.Add(Schema)

        ' BELSAZO.PrimitivesLib.ImportPLY v1.0
        Schema = New XML.SchemaType("BELSAZO.PrimitivesLib.ImportPLY",
                                    "PlugIns/Schemas/BELSAZO.PrimitivesLib.ImportPLY.v1.0.xsd",
                                    Nothing,
                                    1,
                                    "")
        ' v1.0 passes Nothing in place of a resource manager, both for itself and for every inner
        ' schema. It references BaseInstance 2.0, Object 2.0 and Primitive 1.0.
        Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)()
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                   "Schemas/BELSAZO.Element.xsd",
                                                   Nothing,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                   "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd",
                                                   Nothing,
                                                   2,
                                                   "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                   "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                   Nothing,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                   "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                   Nothing,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                   "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                   Nothing,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                   "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                   Nothing,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                   "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                   Nothing,
                                                   1,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                   "Schemas/BELSAZO.Instance.Object.v2.0.xsd",
                                                   Nothing,
                                                   2,
                                                   ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                   "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd",
                                                   Nothing,
                                                   2,
                                                   ""))
        Schemas.Add(Schema)
    End Sub

    ''' <summary>
    ''' Base attributes are written first, then the three ImportPLY attributes, each as text.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)
        ' The file name is stored relative to the directory of XML.FilePath, so the model path is
        ' kept relative to the XML file. ReadAttributes resolves it back against the same
        ' directory.
        Attributes.Add(New XML.Attribute("filename", BELSAZO.File.FileManager.GetRelativePath(Me.FileName, System.IO.Path.GetDirectoryName(XML.FilePath))))
        ' Booleans are formatted with the English culture and lowercased, giving "true" or
        ' "false", which Boolean.Parse reads back in ReadAttributes and PopUndo.
        Attributes.Add(New XML.Attribute("auto_center", Me.AutoCenter.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))
        Attributes.Add(New XML.Attribute("invert_normal", Me.InvertNormal.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))
    End Sub
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Dim Att As String
        If Not Attributes.Contains("auto_center") Then
            Att = Attributes.Read("auto_center", False)
            If Not Att Is Nothing Then Me.AutoCenter = Boolean.Parse(Att)
        End If
        If Not Attributes.Contains("invert_normal") Then
            Att = Attributes.Read("invert_normal", False)
            If Not Att Is Nothing Then Me.InvertNormal = Boolean.Parse(Att)
        End If
        ' The filename attribute is read with True as its second argument, unlike the two flags.
        ' It is then turned into an absolute path against the directory of XML.FilePath, which
        ' reverses the relative path that WriteAttributes stored.
        Dim l_FileName As Object = BELSAZO.File.FileManager.GetAbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(XML.FilePath))
        ' ChooseFile receives the resolved path, the PLY editor's file filter and a
        ' FileNotFoundException for that path. Its result is assigned through the FileName setter,
        ' which loads the model into the shape and recomputes Scale.
        Me.FileName = BELSAZO.AttributeEditors.ChooseAlternativeFile.ChooseFile(l_FileName, BELSAZO.AttributeEditors.FileNameEditorPLY.Filter, New BELSAZO.Exception.FileNotFoundException(l_FileName, Nothing))
        ' The base attributes are read after FileName is assigned. Anything the base applies,
        ' including Scale if it is stored there, therefore lands after the automatic rescale done
        ' by the FileName setter.
        MyBase.ReadAttributes(Attributes)
    End Sub

    ''' <summary>
    ''' Runs the base step first, then multiplies the scale by 10 on each axis for files whose
    ''' stored version is 1.2 or lower. A scale of (0.4, 0.4, 0.4) read from such a file becomes (4,
    ''' 4, 4), while files at 1.3 or 1.4 keep the scale they were read with.
    ''' </summary>
    Protected Overrides Sub AfterReadXml()
        MyBase.AfterReadXml()
        ' convert from earlier version
        If Me.m_FileVersion <= 1.2F Then Me.Scale *= 10
    End Sub

End Class
