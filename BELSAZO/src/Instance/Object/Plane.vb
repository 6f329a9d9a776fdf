' Defines a plane instance on top of BaseUVTessellation. Every constructor ends in the
' (UVTessellation, PointF2D) overload, which builds a Shape.Primitive.Plane and then sets a
' default name and colour, all with undo pushes locked. SizePlane proxies the plane shape's Size
' and brackets each change with PushActionStart and PushActionEnd, so PushUndo can store the old
' size as culture-invariant text for PopUndo to restore. PushUndo and PopUndo handle only the size
' action and pass every other action to the base class. The XML members add four schema versions
' and a "size" attribute.
Imports BELSAZO.Undo
Imports BELSAZO.Exception

Imports System.ComponentModel
Imports BELSAZO.Shape

Namespace Instance.Object

''' <summary>
''' Istanza di piano
''' </summary>
Public Class Plane
    Inherits BELSAZO.Instance.Object.BaseUVTessellation
    Implements BELSAZO.Undo.IUndo(Of Plane.UndoAction)

#Region " CONSTRUCTOR "
    ''' <summary>
    ''' Costruisce un piano
    ''' </summary>
    Public Sub New()
        ' The default grid is 16 by 16 with the plane's default size.
        Me.New(New BELSAZO.Shape.UVTessellation(16, 16), BELSAZO.Shape.Primitive.Plane.DefaultSize)
    End Sub

    ''' <summary>
    ''' Costruisce un piano
    ''' </summary>
    Public Sub New(ByVal v_Details As Integer)
        ' The same count is used in both directions; for example, 8 gives UVTessellation(8, 8).
        Me.New(New BELSAZO.Shape.UVTessellation(v_Details, v_Details), BELSAZO.Shape.Primitive.Plane.DefaultSize)
    End Sub

    ''' <summary>
    ''' Costruisce un piano
    ''' </summary>
    Public Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation)
        ' Only the size is filled in here, with Plane.DefaultSize.
        Me.New(v_Details, BELSAZO.Shape.Primitive.Plane.DefaultSize)
    End Sub

    ''' <summary>
    ''' Costruisce un piano
    ''' </summary>
    Public Sub New(ByVal v_Size As PointF2D)
        ' A custom size is paired with the default 16 by 16 grid.
        Me.New(New BELSAZO.Shape.UVTessellation(16, 16), v_Size)
    End Sub

    ''' <summary>
    ''' Costruisce un piano
    ''' </summary>
    Public Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation, ByVal v_Size As PointF2D)
        ' The base constructor receives the grid first; Initialize then builds the shape from that
        ' same grid and size.
        MyBase.New(v_Details)
        '** inizializza l'oggetto
        Call Initialize(v_Details, v_Size)
    End Sub

    ''' <summary>
    ''' Initialize
    ''' </summary>
    Private Sub Initialize(ByVal v_UVDetails As BELSAZO.Shape.UVTessellation, ByVal v_Size As PointF2D)
        '** disattiva l'undo
        Dim l_Index As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        ' Building the shape and setting Name and Color all happen while locked, so a new plane
        ' starts with no undo entries; the Finally releases the lock with its index even when
        ' construction fails.
        Try
            '** crea la shape
            MyBase.CreateTessellationShape(New BELSAZO.Shape.Primitive.Plane(v_UVDetails, v_Size))

            '** proprietà
            Me.Name = "Plane"
            ' The three-argument FromArgb gives an opaque colour with RGB 128, 85, 43.
            Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 85, 43))
        Catch ex As System.Exception
            ' Constructor failures surface as BELSAZO.Exception.Exception that wraps the original.
            Throw New BELSAZO.Exception.Exception(ex)
        Finally
            '** riattiva l'undo
            BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(l_Index)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' This repeats the base numbers, keeping details at 30 to match BaseTessellation, and adds
    ''' uvdetails 31 and size 40. PopUndo casts by number, so these numbers must line up with those
    ''' the base classes expect.
    ''' </summary>
    Enum UndoAction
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
        uvdetails
        size = 40
    End Enum

#Region " Plane "
    ''' <summary>
    ''' Size
    ''' </summary>
    <Category("Shape"), DisplayName("Size")> _
    Public Property SizePlane() As PointF2D
        Get
            ' Shape must be an BELSAZO.Shape.Primitive.Plane, as created in Initialize; the cast
            ' fails for any other shape.
            Return CType(MyBase.Shape, BELSAZO.Shape.Primitive.Plane).Size
        End Get
        Set(ByVal Value As PointF2D)
            '** registra l'undo
            Dim l_Index As Integer = PushActionStart(Plane.UndoAction.size)
            '** disattiva l'undo
            Dim l_IndexUndo As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
            ' The order matches Details: the old size is already stored, the shape is changed
            ' while locked, the Finally unlocks, and PushActionEnd then closes the action.
            Try
                ' The value goes straight to the plane shape; the cast fails if Shape was replaced
                ' by another shape type.
                CType(MyBase.Shape, BELSAZO.Shape.Primitive.Plane).Size = Value
            Catch ex As System.Exception
                ' Any failure while setting the size is rethrown wrapped, the same as in the
                ' constructor.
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
    ''' Starts a new action
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As Plane.UndoAction) As Integer Implements BELSAZO.Undo.IUndo(Of Plane.UndoAction).PushActionStart
        ' The typed overload satisfies IUndo(Of Plane.UndoAction) and forwards to the System.Enum
        ' overload.
        Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function

    ''' <summary>
    ''' Executes the undo
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
        ' Only size (40) is handled here; any other number, such as details (30), goes to the base
        ' class.
        Select Case CType(r_UndoValue.ActionEnum, Plane.UndoAction)
            Case Plane.UndoAction.size
                ' The text was written with EngCultureInfo in PushUndo and is parsed back with the
                ' same culture, so the round trip does not depend on the machine's culture.
                Me.SizePlane = New PointF2D().Parse(r_UndoValue.Value, BELSAZO.File.FileManager.EngCultureInfo)
            Case Else
                MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub

    ''' <summary>
    ''' Puts a new undo
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
        ' The entry is tagged with Plane.UndoAction so PopUndo can cast its number back to this
        ' enum.
        Dim l_UndoValue As UndoValue = New UndoValue(GetType(Plane.UndoAction), v_UndoAction)
        Select Case CType(v_UndoAction, Plane.UndoAction)
            Case Plane.UndoAction.size
                ' The entry stores the size from before the change, because PushActionStart runs
                ' before the setter assigns the new value.
                l_UndoValue.Value = Me.SizePlane.ToString(BELSAZO.File.FileManager.EngCultureInfo)
                ' The undo description embeds the plane's current name.
                l_UndoValue.Description = "Size Plane '" & MyBase.m_Name & "'"
            Case Else
                ' For actions other than size, the prepared entry is dropped and the base class
                ' builds its own.
                Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return l_UndoValue
    End Function
#End Region

#Region " XML "
    ''' <summary>
    ''' Defines schemas
    ''' </summary>
    ''' <param name="Schemas">The list of schemas</param>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        ' The four Plane schema versions are registered newest first. Each also lists
        ' BaseUVTessellation at the same version number as Plane, and every one includes
        ' Node.Connection.Shape.
        Dim Schema As XML.SchemaType

        ' Version 1.3 pairs with BaseInstance 3.1, Object 2.3 (prefix "obj"), Primitive 1.3 and
        ' Maps 2.0.
        Schema = New XML.SchemaType("BELSAZO.Instance.Object.Plane", "Schemas/BELSAZO.Instance.Object.Plane.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", Resources.Schemas.ResourceManager, 2.3F, "obj"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        Schemas.Add(Schema)

        ' Version 1.2 steps back to BaseInstance 3.0, Object 2.2, Primitive 1.2 and
        ' BaseUVTessellation 1.2, and keeps Maps 2.0.
        Schema = New XML.SchemaType("BELSAZO.Instance.Object.Plane", "Schemas/BELSAZO.Instance.Object.Plane.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "obj"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))
        Schemas.Add(Schema)

        ' Version 1.1 has no Maps entry and gives Object 2.1 no prefix.
        Schema = New XML.SchemaType("BELSAZO.Instance.Object.Plane", "Schemas/BELSAZO.Instance.Object.Plane.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        Schemas.Add(Schema)

        ' Version 1.0 passes Nothing as the resource manager throughout and uses BaseInstance 2.0.
        Schema = New XML.SchemaType("BELSAZO.Instance.Object.Plane", "Schemas/BELSAZO.Instance.Object.Plane.v1.0.xsd", Nothing, 1.0F, "")
        Schema.InnerSchemas = New List(Of XML.SchemaType)
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0F, "ins"))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(Schema)
    End Sub

    ''' <summary>
    ''' Writes the main attributes
    ''' </summary>
    ''' <param name="Attributes">The list of attributes</param>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' The base attributes are written first, then the size is taken from the shape and
        ' formatted with EngCultureInfo.
        MyBase.WriteAttributes(Attributes)
        Attributes.Add(New XML.Attribute("size", CType(MyBase.Shape, BELSAZO.Shape.Primitive.Plane).Size.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
    End Sub

    ''' <summary>
    ''' Reads the main attributes
    ''' </summary>
    ''' <param name="Attributes">The list of attributes</param>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' Base attributes, including any details value, are read before the size.
        MyBase.ReadAttributes(Attributes)
        Dim Value As String = Attributes.Read("size", False)
        ' A missing "size" attribute leaves the size set by the constructor in place.
        If Value IsNot Nothing Then
            ' This assigns to the shape directly, bypassing SizePlane, so loading records no size
            ' undo entry. Unlike "details", a malformed value is not caught here, so the Parse
            ' exception reaches the caller.
            CType(MyBase.Shape, BELSAZO.Shape.Primitive.Plane).Size = New PointF2D().Parse(Value, BELSAZO.File.FileManager.EngCultureInfo)
        End If
    End Sub
#End Region

End Class

End Namespace
