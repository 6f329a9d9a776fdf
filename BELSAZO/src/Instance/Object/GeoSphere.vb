' Wraps a geodesic sphere primitive held in Me.Shape and exposes its base solid type, radius and
' detail level as editable, undoable and XML-persisted properties. The GeoType and Radius setters
' open an undo entry while the shape still holds the old value. They change the shape while
' holding the global undo manager's push lock, then close the entry. PushUndo turns the current
' radius or type into text, and PopUndo parses that text back and assigns it through the same
' setters. Every other undo action, and the base XML attributes, are handled by BaseTessellation.
' SetSchemas registers the GeoSphere schema versions, newest first, and
' ReadAttributes/WriteAttributes add geotype and radius after the base attributes.
Imports BELSAZO.Shape.Primitive.GeoSphere
Imports BELSAZO.Undo

Namespace Instance.Object
''' <summary>
''' A geodesic sphere instance whose geometry is a BELSAZO.Shape.Primitive.GeoSphere. This class adds
''' undo for radius and base solid type and defers all other undo actions to BaseTessellation.
''' </summary>
Public Class GeoSphere
    Inherits BaseTessellation
    Implements IUndo(Of GeoSphere.UndoAction)

#Region " Costructors "
    ''' <summary>
    ''' Defaults are 4 details, radius 2000 and the Icosa base type; every overload below chains to
    ''' the three-argument constructor, filling in whichever of these values it does not take.
    ''' </summary>
    Public Sub New()
        Me.New(4, 2000, GeoEnum.Icosa)
    End Sub

    Public Sub New(ByVal v_Details As Integer)
        Me.New(v_Details, 2000, GeoEnum.Icosa)
    End Sub

    Public Sub New(ByVal v_Details As Integer, _
                   ByVal v_Radius As Single)
        Me.New(v_Details, v_Radius, GeoEnum.Icosa)
    End Sub

    Public Sub New(ByVal v_Details As Integer, _
                   ByVal v_GeoType As GeoEnum)
        Me.New(v_Details, 2000, v_GeoType)
    End Sub

    Public Sub New(ByVal v_Details As Integer, _
                   ByVal v_Radius As Single, _
                   ByVal v_GeoType As GeoEnum)
        ' The base receives the detail count before any shape exists; Initialize then builds the
        ' primitive with the same v_Details, so both start from one value.
        MyBase.New(v_Details)
        Initialize(v_Details, v_Radius, v_GeoType)
    End Sub
#End Region

#Region " Properties "
    <ComponentModel.Category("Shape")> _
    Public Overrides Property Details() As Integer
        Get
            Return MyBase.Details
        End Get
        Set(ByVal value As Integer)
            ' The value goes through Clamp with bounds 1 and 16 before the base stores it, so a
            ' caller asking for 0 or 40 does not reach the base as given.
            MyBase.Details = Clamp(value, 1, 16)
        End Set
    End Property

    ''' <summary>Type</summary>
    <ComponentModel.Category("Shape")> _
    Public Property GeoType() As GeoEnum
        Get
            ' Reads straight from the primitive. CType throws InvalidCastException if Shape is not
            ' a BELSAZO.Shape.Primitive.GeoSphere, so this relies on Initialize having installed
            ' one.
            Return CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).GeoType
        End Get
        Set(ByVal Value As GeoEnum)

            Dim l_Index As Integer
            ' The entry is opened while the shape still holds the previous type; PushUndo builds
            ' its value from the current GeoType, so what it reads here is the value before this
            ' assignment.
            l_Index = PushActionStart(UndoAction.geotype)
            ' The token returned by LockPush must be handed back to UnLockPush; the lock spans
            ' only the shape assignment, not PushActionStart or PushActionEnd.
            Dim l_LockPush As Integer = UndoModule.g_UndoManager.LockPush
            Try
                CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).GeoType = Value
            Catch ex As System.Exception
                ' Any failure from the shape setter is rethrown wrapped in
                ' BELSAZO.Exception.Exception.
                Throw New BELSAZO.Exception.Exception(ex)
            Finally
                ' Runs whether the assignment succeeds or throws, so the global undo manager's
                ' push lock is released on both paths.
                UndoModule.g_UndoManager.UnLockPush(l_LockPush)
            End Try

            ' Closes the entry opened with l_Index after the shape has taken the new type.
            PushActionEnd(l_Index)

        End Set
    End Property

    ''' <summary>Radius</summary>
    <ComponentModel.Category("Shape")> _
    Public Property Radius() As Single
        Get
            Return CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).Radius
        End Get
        Set(ByVal Value As Single)

            Dim l_Index As Integer
            ' Same bracket as GeoType: the entry is opened while Shape still has the old radius,
            ' and PushUndo reads it from the Radius getter.
            l_Index = PushActionStart(UndoAction.radius)

            Dim l_LockPush As Integer = UndoModule.g_UndoManager.LockPush
            Try
                CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).Radius = Value
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            Finally
                ' Released on every path, including when the shape's Radius setter throws and the
                ' exception is rewrapped above.
                UndoModule.g_UndoManager.UnLockPush(l_LockPush)
            End Try

            PushActionEnd(l_Index)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Construction-time setup: builds the primitive from the three constructor arguments, hands it
    ''' to CreateTessellationShape, then sets the name and color, all while the push lock is held.
    ''' </summary>
    Private Sub Initialize(ByVal v_Details As Integer, _
                           ByVal v_Radius As Single, _
                           ByVal v_GeoType As GeoEnum)

        Dim l_LockPush As Integer = UndoModule.g_UndoManager.LockPush
        Try
            ' The shape must exist before Name and Color are set and before any property getter
            ' that casts Me.Shape is used.
            CreateTessellationShape(New BELSAZO.Shape.Primitive.GeoSphere(v_Details, v_Radius, v_GeoType))
            Name = "GeoSphere"
            Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(85, 170, 85))
        Catch ex As System.Exception
            ' Any failure in shape creation or in the name/color assignments surfaces as
            ' BELSAZO.Exception.Exception, with the lock still released by Finally.
            Throw New BELSAZO.Exception.Exception(ex)
        Finally
            UndoModule.g_UndoManager.UnLockPush(l_LockPush)
        End Try

    End Sub

#Region " Undo / Redo "
    ''' <summary>
    ''' Only radius (40) and geotype (41) are handled by this class's PushUndo/PopUndo; every other
    ''' value falls to Case Else and is passed to the base. The gaps between groups (0-9, 20-21, 30,
    ''' 40-41) keep these two values apart from the others.
    ''' </summary>
    Public Enum UndoAction
        name = 0
        rotation = 1
        traslation = 2
        quaternion = 3
        scale = 4
        visible = 5
        color = 6
        material = 7
        shape = 8
        removeshape = 9
        addchild = 20
        removechild = 21
        details = 30
        radius = 40
        geotype = 41
    End Enum 'UndoAction

    ''' <summary>
    ''' Create the index parent undo.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of GeoSphere.UndoAction).PushActionStart
        ' Boxes the typed value as System.Enum and calls the base overload; the boxed value keeps
        ' its GeoSphere.UndoAction type, so UndoAction.radius still reaches PushUndo as 40.
        Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function

    ''' <summary>Read UndoValue and apply it</summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)

        With r_UndoValue
            ' ActionEnum is reinterpreted by number, e.g. 40 selects radius and 8 falls to Case
            ' Else under the name shape.
            Select Case CType(.ActionEnum, UndoAction)
                Case UndoAction.radius
                    ' Parsed with the same culture object PushUndo used for ToString, so the
                    ' stored text reads back as written whatever the current thread culture is.
                    Radius = Single.Parse(.Value, BELSAZO.File.FileManager.EngCultureInfo)
                Case UndoAction.geotype
                    ' The stored text is the enum name, e.g. "Icosa". Assigning through the
                    ' GeoType property (not the shape directly) runs the setter's
                    ' PushActionStart/PushActionEnd bracket again.
                    GeoType = CType([Enum].Parse(GetType(GeoEnum), .Value), GeoEnum)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End With

    End Sub

    ''' <summary>Create UndoValue</summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
        ' Tagged with this class's enum type and the action; the object is built before the
        ' Select, and on Case Else it is dropped in favour of the base's own result.
        Dim l_UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)

        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.radius
                ' Records the radius as it is now, which for a call from the setter is the value
                ' about to be replaced.
                l_UndoValue.Value = Radius.ToString(BELSAZO.File.FileManager.EngCultureInfo)
                l_UndoValue.Description = "Radius Sphere '" & Me.m_Name & "'"
            Case UndoAction.geotype
                ' Stores the enum member name, which PopUndo turns back into a GeoEnum with
                ' Enum.Parse.
                l_UndoValue.Value = GeoType.ToString()
                l_UndoValue.Description = "GeoSphere Type '" & Me.m_Name & "'"
            Case Else
                ' The base builds and returns its own UndoValue for name, color, details and the
                ' other shared actions.
                Return MyBase.PushUndo(v_UndoAction)
        End Select

        Return l_UndoValue
    End Function
#End Region

#Region " XML Read / Write "

    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        ' Newest version first (1.4). Each inner schema pins the version of a part the GeoSphere
        ' schema builds on; BaseInstance carries prefix "ins" and Object carries "obj".
        Dim l_SubSchema As New XML.SchemaType("BELSAZO.Instance.Object.GeoSphere", "Schemas/BELSAZO.Instance.Object.GeoSphere.v1.4.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.4, "")
        l_SubSchema.InnerSchemas = New List(Of XML.SchemaType)
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3, "obj"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
        Schemas.Add(l_SubSchema)

        ' v1.3 differs from v1.4 only in older inner parts: BaseInstance 3.0, Object 2.2,
        ' Primitive 1.2 and BaseTessellation 1.2.
        l_SubSchema = New XML.SchemaType("BELSAZO.Instance.Object.GeoSphere", "Schemas/BELSAZO.Instance.Object.GeoSphere.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, "")
        l_SubSchema.InnerSchemas = New List(Of XML.SchemaType)
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3, "ins"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2, "obj"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
        Schemas.Add(l_SubSchema)

        ' v1.2 and v1.1 have the same inner schemas, and neither includes BELSAZO.Map.Maps. They
        ' differ only in the GeoSphere schema file.
        l_SubSchema = New XML.SchemaType("BELSAZO.Instance.Object.GeoSphere", "Schemas/BELSAZO.Instance.Object.GeoSphere.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "")
        l_SubSchema.InnerSchemas = New List(Of XML.SchemaType)
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3, "ins"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        ' From v1.2 down, the Object schema is registered with an empty prefix rather than "obj".
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
        Schemas.Add(l_SubSchema)

        l_SubSchema = New XML.SchemaType("BELSAZO.Instance.Object.GeoSphere", "Schemas/BELSAZO.Instance.Object.GeoSphere.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "")
        l_SubSchema.InnerSchemas = New List(Of XML.SchemaType)
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3, "ins"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
        Schemas.Add(l_SubSchema)

        ' v1.0 passes Nothing instead of the schemas resource manager for the outer schema and for
        ' every inner schema, uses BaseInstance v2.0 and omits Maps.
        l_SubSchema = New XML.SchemaType("BELSAZO.Instance.Object.GeoSphere", "Schemas/BELSAZO.Instance.Object.GeoSphere.v1.0.xsd", Nothing, 1, "")
        l_SubSchema.InnerSchemas = New List(Of XML.SchemaType)
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1, ""))
        l_SubSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.0.xsd", Nothing, 1, ""))
        Schemas.Add(l_SubSchema)

    End Sub 'SetSchemas

    ''' <summary>Write Attributes</summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' Base attributes are written first; geotype and radius are appended after them.
        MyBase.WriteAttributes(Attributes)

        ' Written as the enum member name, the form ReadAttributes passes to Enum.Parse.
        Attributes.Add(New XML.Attribute("geotype", CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).GeoType.ToString()))
        ' Formatted with the same culture ReadAttributes parses with, so the radius reads back as
        ' written.
        Attributes.Add(New XML.Attribute("radius", CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).Radius.ToString(BELSAZO.File.FileManager.EngCultureInfo)))

    End Sub 'WriteAttributes

    ''' <summary>Read Attributes</summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' The base reads its attributes first, so details and the other shared state are in place
        ' before geotype and radius are applied.
        MyBase.ReadAttributes(Attributes)
        Dim l_Value As String

        ' When Read returns Nothing the shape keeps its current type, e.g. Icosa from the default
        ' constructor.
        l_Value = Attributes.Read("geotype", False)
        ' Assigns the shape directly instead of the GeoType property, so loading opens no undo
        ' entry and takes no push lock.
        If Not l_Value Is Nothing Then CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).GeoType = CType([Enum].Parse(GetType(GeoEnum), l_Value), GeoEnum)

        l_Value = Attributes.Read("radius", False)
        ' Same as geotype: a missing radius leaves the current value (2000 by default), and no
        ' undo entry is recorded.
        If Not l_Value Is Nothing Then CType(Me.Shape, BELSAZO.Shape.Primitive.GeoSphere).Radius = Single.Parse(l_Value, BELSAZO.File.FileManager.EngCultureInfo)

    End Sub 'ReadAttributes

#End Region

End Class
End Namespace
