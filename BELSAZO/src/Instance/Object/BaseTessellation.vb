' Wraps a tessellated shape inside an instance object and exposes its level of detail as the
' Details property, which holds no value of its own and reads and writes the shape's
' ITessellation.Details. Each change to Details is bracketed for undo: PushActionStart runs before
' the change so PushUndo can capture the old value as text, the shape assignment runs with undo
' pushes locked, and PushActionEnd closes the action. PopUndo later parses that text back into
' Details. The XML members register four schema versions, choose the default root tag and write
' and read the "details" attribute.
Option Compare Text

Imports BELSAZO.Undo
Imports BELSAZO.Exception

Imports System.ComponentModel
Imports BELSAZO.Shape

Namespace Instance.Object

''' <summary>
''' Base instance object primitive
''' </summary>
Public MustInherit Class BaseTessellation
    Inherits BELSAZO.Instance.Object.BasePrimitive
    Implements BELSAZO.Shape.ITessellation
    Implements BELSAZO.Undo.IUndo(Of BaseTessellation.UndoAction)

#Region " CONSTRUCTOR "
    ''' <summary>
    ''' Builds an instance object Tessellation
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds an instance object Tessellation
    ''' </summary>
    Public Sub New(ByVal v_Details As Integer)

    End Sub
#End Region

#Region " FUNCTIONS, SUBROUTINES  "

    ''' <summary>
    ''' Creates a Tessellation shape
    ''' </summary>
    Public Overridable Shadows Sub CreateTessellationShape(ByVal v_objTessellationShape As BELSAZO.Shape.ITessellation)
        ' The type check runs before LockPush, so throwing here leaves the undo lock untouched;
        ' passing the check also guarantees that the cast to BaseShape below succeeds.
        If (TypeOf v_objTessellationShape Is BELSAZO.Shape.BaseShape) = False Then Throw New System.Exception("The object must be of Shape type")
        '** disattiva l'undo
        Dim l_Index As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        ' LockPush returns an index that must be handed back to UnLockPush; the Finally block does
        ' this on success and on failure, so the lock never stays held.
        Try
            ' The shape is attached while undo pushes are locked, so installing it records no undo
            ' entries of its own.
            SetShapeNoConnection(CType(v_objTessellationShape, BELSAZO.Shape.BaseShape), False)
        Catch ex As System.Exception
            ' Any failure is rethrown wrapped in BELSAZO.Exception.Exception, so callers catch that
            ' type rather than the original one.
            Throw New BELSAZO.Exception.Exception(ex)
        Finally
            '** riattiva l'undo
            BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(l_Index)
        End Try
    End Sub

#Region " BaseTessellation "
    ''' <summary>
    ''' Level detail
    ''' </summary>
    <Category("Shape")> _
    Public Overridable Shadows Property Details() As Integer Implements BELSAZO.Shape.ITessellation.Details
        Get
            ' No copy of the value is kept in this class; if Shape is not an ITessellation the
            ' cast throws InvalidCastException.
            Return CType(MyBase.Shape, BELSAZO.Shape.ITessellation).Details
        End Get
        Set(ByVal Value As Integer)
            '** registra l'undo
            Dim l_Index As Integer = PushActionStart(BaseTessellation.UndoAction.details)
            '** disattiva l'undo
            Dim l_IndexUndo As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
            ' Steps run in this order: PushActionStart has already stored the old Details, the
            ' lock keeps the shape's own setter from recording separate entries, the Finally
            ' unlocks, and PushActionEnd then closes the action.
            Try
                CType(MyBase.Shape, BELSAZO.Shape.ITessellation).Details = Value
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            Finally
                '** riattiva l'undo
                BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(l_IndexUndo)
            End Try
            '** registra l'undo
            PushActionEnd(l_Index)
        End Set
    End Property

    ''' <summary>
    ''' Action undo Tessellation
    ''' </summary>
    Enum UndoAction
        ''' <summary>
        ''' name through removeshape take the values 0 to 9, addchild 20, removechild 21 and details
        ''' 30. PopUndo and PushUndo cast a System.Enum to this type by number, so a subclass enum
        ''' must give details the same number (30) for this class to handle it.
        ''' </summary>
        name
        rotation
        traslation
        quaternion
        scale
        visible
        color
        material
        shape
        removeshape
        addchild = 20
        removechild
        details = 30
    End Enum

    ''' <summary>
    ''' Starts a new action
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As BaseTessellation.UndoAction) As Integer Implements BELSAZO.Undo.IUndo(Of BaseTessellation.UndoAction).PushActionStart
        ' The typed overload only satisfies the IUndo interface; converting to System.Enum routes
        ' the call to the general overload.
        Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function
    ''' <summary>
    ''' Executes the undo
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
        ' The stored enum is cast by its number, so a subclass value with the number 30 is handled
        ' here as details; any other number goes to the base class.
        Select Case CType(r_UndoValue.ActionEnum, BaseTessellation.UndoAction)
            Case BaseTessellation.UndoAction.details
                ' PushUndo stored the value with ToString() in the current culture, and
                ' Integer.Parse reads it back with that same culture.
                Me.Details = Integer.Parse(r_UndoValue.Value)
            Case Else
                MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub

    ''' <summary>
    ''' Puts a new undo
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
        ' Value keeps the Details value from before the change; for any action other than details
        ' this object is discarded and the base class builds the entry instead.
        Dim l_UndoValue As UndoValue = New UndoValue(GetType(BaseTessellation.UndoAction), v_UndoAction)
        Select Case CType(v_UndoAction, BaseTessellation.UndoAction)
            Case BaseTessellation.UndoAction.details
                l_UndoValue.Value = Me.Details.ToString()
                ' The description shown for the undo entry embeds the instance's current name.
                l_UndoValue.Description = "Details '" & MyBase.m_Name & "'"
            Case Else
                Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return l_UndoValue
    End Function

    ''' <summary>
    ''' Defines schemas
    ''' </summary>
    ''' <param name="Schemas">The list of schemas</param>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        ' Four versions of the schema are registered, newest first, and each lists the inner
        ' schemas it depends on together with their version numbers and prefixes.
        Dim schema As XML.SchemaType

        ' Version 1.3 pairs with BaseInstance 3.1, Object 2.3 (prefix "obj"), Primitive 1.3 and
        ' Maps 2.0.
        schema = New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "")
        schema.InnerSchemas = New List(Of XML.SchemaType)
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", Resources.Schemas.ResourceManager, 2.3F, "obj"))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        Schemas.Add(schema)

        ' Version 1.2 differs from 1.3 only in using BaseInstance 3.0, Object 2.2 and Primitive
        ' 1.2.
        schema = New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "")
        schema.InnerSchemas = New List(Of XML.SchemaType)
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "obj"))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        Schemas.Add(schema)

        ' Version 1.1 has no Maps entry and gives Object 2.1 no prefix.
        schema = New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")
        schema.InnerSchemas = New List(Of XML.SchemaType)
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        Schemas.Add(schema)

        ' Version 1.0 passes Nothing as the resource manager for itself and all of its inner
        ' schemas, uses BaseInstance 2.0 and adds Node.Connection.Shape.
        schema = New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.0.xsd", Nothing, 1.0F, "")
        schema.InnerSchemas = New List(Of XML.SchemaType)
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0F, "ins"))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0F, ""))
        schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(schema)
    End Sub

    ''' <summary>
    ''' When a caller supplies a namespace, its tag values are passed through unchanged, so a
    ''' subclass can set its own root tag.
    ''' </summary>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        If v_MainElementNS <> "" Then
            MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
            Return
        End If
        ' With no namespace given, the root is written as "node" under prefix "bn" with xsi type
        ' "nt:tessellation", and the class is written.
        MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:tessellation", "nt", True)
    End Sub

    ''' <summary>
    ''' Writes the main attributes
    ''' </summary>
    ''' <param name="Attributes">The list of attributes</param>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' The base attributes go first, then "details" is formatted with EngCultureInfo so the
        ' text does not depend on the machine's culture.
        MyBase.WriteAttributes(Attributes)
        Attributes.Add(New XML.Attribute("details", Me.Details.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
    End Sub

    ''' <summary>
    ''' Reads the main attributes
    ''' </summary>
    ''' <param name="Attributes">The list of attributes</param>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' A missing attribute leaves Details unchanged. For example, "12" sets Details to 12. "1
        ' 2" is skipped because it contains a space. "abc" makes Parse throw, the exception is
        ' swallowed and Details keeps its value.
        Dim Value As String = Attributes.Read("details", False)
        If Value IsNot Nothing AndAlso Value.IndexOf(" ") = -1 Then
            Try
                If Value IsNot Nothing Then
                    ' Writing through the Details property rather than the shape records an undo
                    ' action for the loaded value.
                    Me.Details = Integer.Parse(Value, BELSAZO.File.FileManager.EngCultureInfo)
                End If
            Catch ex As System.Exception
            End Try
        End If
        ' Here the base attributes are read after details; Plane reads its base first.
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

#End Region

End Class

End Namespace
