' Holds a cylinder object whose top radius, bottom radius and height live in its Shape, reached by
' a DirectCast to the primitive cylinder on every read and write. Each constructor chains to the
' four-argument one, which builds the base object and then calls Initialize to create the shape,
' name and colour inside an undo push lock. The three property setters bracket each change with
' PushActionStart and PushActionEnd. PushUndo saves the current value as culture-fixed text, and
' PopUndo parses it back through the same property. The XML members write and read the same three
' attributes and register four schema versions.
Imports System.ComponentModel

Namespace Instance.Object
  ''' <summary>
  ''' A cylinder object whose top radius, bottom radius and height are kept in its Shape, which must
  ''' always be an BELSAZO.Shape.Primitive.Cylinder.
  ''' </summary>
  Public Class Cylinder
    Inherits BaseUVTessellation
    Implements BELSAZO.Undo.IUndo(Of Cylinder.UndoAction)

#Region "Constructors & Destructors"

    ''' <summary>
    ''' The default cylinder uses a 32 by 1 tessellation. The call chain is New() to
    ''' New(UVTessellation) to the four-argument constructor, so every dimension ends up as 2000.
    ''' </summary>
    Public Sub New()
      Me.New(New BELSAZO.Shape.UVTessellation(32, 1))
    End Sub

    ''' <summary>
    ''' A single detail count is used for both tessellation directions. For example, 8 gives a
    ''' UVTessellation(8, 8).
    ''' </summary>
    Public Sub New(ByVal v_Details As Integer)
      Me.New(New BELSAZO.Shape.UVTessellation(v_Details, v_Details))
    End Sub

    ''' <summary>
    ''' Top radius, bottom radius and height all default to 2000.
    ''' </summary>
    Public Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation)
      Me.New(v_Details, 2000, 2000, 2000)
    End Sub

    ''' <summary>
    ''' Only the height is defaulted here, to 2000. A call such as New(d, 500, 1000) produces a
    ''' cone-like shape with a height of 2000.
    ''' </summary>
    Public Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation, ByVal v_BaseUp As Single, ByVal v_BaseDown As Single)
      Me.New(v_Details, v_BaseUp, v_BaseDown, 2000)
    End Sub

    Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation, ByVal v_BaseUp As Single, ByVal v_BaseDown As Single, ByVal v_Height As Single)
      ' The base constructor must run first because Initialize calls CreateTessellationShape, Name
      ' and Color on the already constructed base object.
      MyBase.New(v_Details)
      Initialize(v_Details, v_BaseUp, v_BaseDown, v_Height)
    End Sub

#End Region

#Region "Initialize"

    ''' <summary>
    ''' The shape is created here rather than in MyBase.New, so Shape holds a primitive cylinder
    ''' before any property getter casts it.
    ''' </summary>
    Private Sub Initialize(ByVal v_UVDetails As BELSAZO.Shape.UVTessellation, ByVal v_BaseUp As Single, ByVal v_BaseDown As Single, ByVal v_Height As Single)
      ' The token returned by LockPush must be passed back to UnLockPush. It is released in
      ' Finally so the lock is undone even when shape creation or the colour lookup throws.
      Dim lv_Lock As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
      Try
        ' This is the only place the cylinder shape is created. Every later DirectCast in this
        ' class depends on Shape still being this type, and any other shape type would make those
        ' casts throw InvalidCastException.
        CreateTessellationShape(New BELSAZO.Shape.Primitive.Cylinder(v_UVDetails, v_BaseUp, v_BaseDown, v_Height))
        Name = "Cylinder"
        ' The three-argument FromArgb takes red, green and blue and makes the colour fully opaque.
        Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(0, 85, 128))
      Catch ex As System.Exception
        ' Any failure during setup surfaces as BELSAZO.Exception.Exception wrapping the original one.
        Throw New BELSAZO.Exception.Exception(ex)
      Finally
        ' This runs on both the success path and the failure path, so a rethrown wrapper exception
        ' never leaves the push lock held.
        BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(lv_Lock)
      End Try
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Reading the value has no side effects. Writing it records one undo action for the change
    ''' made to the shape.
    ''' </summary>
    <Category("Shape")> _
    Public Property BaseUp() As Single
      Get
        Return DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseUp
      End Get
      Set(ByVal v_BaseUp As Single)
        ' The action is opened before the push lock is taken and closed after the lock is
        ' released. The value change therefore sits inside the action bracket while the lock
        ' covers only the assignment to the shape.
        Dim lv_Action As Integer = PushActionStart(UndoAction.baseup)
        Dim lv_Lock As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        Try
          ' The new value goes straight to the shape object. No range check is made here, so zero
          ' or negative radii are passed on unchanged.
          DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseUp = v_BaseUp
        Catch ex As System.Exception
          Throw New BELSAZO.Exception.Exception(ex)
        Finally
          BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(lv_Lock)
        End Try
        ' This is not inside the Finally block. If the assignment throws, the lock is still
        ' released but PushActionEnd is skipped for the action already started.
        PushActionEnd(lv_Action)
      End Set
    End Property

    ''' <summary>
    ''' This follows the same pattern as BaseUp, but for the bottom radius and the basedown undo
    ''' action.
    ''' </summary>
    <Category("Shape")> _
    Public Property BaseDown() As Single
      Get
        Return DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseDown
      End Get
      Set(ByVal v_BaseDown As Single)
        ' The order is the same as in BaseUp: start the action, take the lock, assign, release the
        ' lock, end the action.
        Dim lv_Action As Integer = PushActionStart(UndoAction.basedown)
        Dim lv_Lock As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        Try
          DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseDown = v_BaseDown
        Catch ex As System.Exception
          Throw New BELSAZO.Exception.Exception(ex)
        Finally
          BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(lv_Lock)
        End Try
        PushActionEnd(lv_Action)
      End Set
    End Property

    ''' <summary>
    ''' This follows the same pattern as BaseUp and BaseDown, but for the height and the height undo
    ''' action.
    ''' </summary>
    <Category("Shape")> _
    Public Property Height() As Single
      Get
        Return DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).Height
      End Get
      Set(ByVal v_Height As Single)
        Dim lv_Action As Integer = PushActionStart(UndoAction.height)
        Dim lv_Lock As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        Try
          DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).Height = v_Height
        Catch ex As System.Exception
          Throw New BELSAZO.Exception.Exception(ex)
        Finally
          BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(lv_Lock)
        End Try
        PushActionEnd(lv_Action)
      End Set
    End Property

#End Region

#Region "Undo"

#Region "Undo Action"

    ''' <summary>
    ''' Shadows hides the base enum of the same name. Its numbers are the values PopUndo and
    ''' PushUndo switch on after CType. Unlisted members count up from the previous one: name is 0
    ''' through removeshape at 9, removechild is 21, uvdetails is 31, baseup is 41 and height is 42.
    ''' </summary>
    Public Shadows Enum UndoAction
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
      ''' <summary>
      ''' The cylinder-specific actions start at 40, clear of the lower ranges used by the other
      ''' members.
      ''' </summary>
      basedown = 40
      baseup
      height
    End Enum

    ''' <summary>
    ''' This implements the typed interface method by turning the value into System.Enum and passing
    ''' it to the base overload that takes System.Enum. The three setters reach the base through
    ''' this route.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements BELSAZO.Undo.IUndo(Of UndoAction).PushActionStart
      Return PushActionStart(DirectCast(v_UndoAction, System.Enum))
    End Function

#End Region

#Region "Push and Pop undo/redo"

    ''' <summary>
    ''' The saved text is parsed with the same culture PushUndo used to format it, and the result is
    ''' assigned through the public property. Restoring a value therefore runs the setter's own
    ''' action and lock bracketing. Any action this class does not handle is passed to the base
    ''' class.
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As BELSAZO.Undo.UndoValue)
      Select Case CType(r_UndoValue.ActionEnum, UndoAction)
        ' Single.Parse throws on text it cannot read, and that exception is not caught here.
        Case UndoAction.basedown : BaseDown = Single.Parse(r_UndoValue.Value, BELSAZO.File.FileManager.EngCultureInfo)
        Case UndoAction.baseup : BaseUp = Single.Parse(r_UndoValue.Value, BELSAZO.File.FileManager.EngCultureInfo)
        Case UndoAction.height : Height = Single.Parse(r_UndoValue.Value, BELSAZO.File.FileManager.EngCultureInfo)
        Case Else : MyBase.PopUndo(r_UndoValue)
      End Select
    End Sub

    ''' <summary>
    ''' The UndoValue is tagged with this class's enum type together with the action. Only basedown,
    ''' baseup and height are filled in here, and every other action is built entirely by the base
    ''' class.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As BELSAZO.Undo.UndoValue
      Dim lr_UndoValue As New BELSAZO.Undo.UndoValue(GetType(UndoAction), v_UndoAction)
      Select Case CType(v_UndoAction, UndoAction)
        Case UndoAction.basedown
          ' Formatting with a fixed culture keeps the decimal separator stable, so the value
          ' round-trips through Single.Parse in PopUndo.
          lr_UndoValue.Value = BaseDown.ToString(BELSAZO.File.FileManager.EngCultureInfo)
          ' m_Name is read directly, so the description shows the object's name at the moment the
          ' value is saved.
          lr_UndoValue.Description = "Base Down Radius '" & m_Name & "'"
        Case UndoAction.baseup
          lr_UndoValue.Value = BaseUp.ToString(BELSAZO.File.FileManager.EngCultureInfo)
          lr_UndoValue.Description = "Base Up Radius '" & m_Name & "'"
        Case UndoAction.height
          lr_UndoValue.Value = Height.ToString(BELSAZO.File.FileManager.EngCultureInfo)
          lr_UndoValue.Description = "Height '" & m_Name & "'"
        Case Else : Return MyBase.PushUndo(v_UndoAction)
      End Select
      Return lr_UndoValue
    End Function

#End Region

#End Region

#Region "Xml Serialization"

#Region "Schema"

    ''' <summary>
    ''' Four versions of the Cylinder schema are registered, newest first: 1.3, 1.2, 1.1 and 1.0.
    ''' Each one carries the list of inner schemas it relies on, each with its own version.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
      Dim lr_SchemaType As XML.SchemaType
      '**
      '** BELSAZO.Instance.Object.Cylinder.v1.3
      '**
      lr_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Cylinder", "Schemas/BELSAZO.Instance.Object.Cylinder.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3)
      ' Each version gets a new list, so inner schemas are never shared between entries.
      lr_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3, "obj"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3))
      ' Versions 1.3 and 1.2 include Maps v2.0, which version 1.1 does not list.
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
      Schemas.Add(lr_SchemaType)
      '**
      '** BELSAZO.Instance.Object.Cylinder.v1.2
      '**
      lr_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Cylinder", "Schemas/BELSAZO.Instance.Object.Cylinder.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2)
      lr_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0, "ins"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2, "obj"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
      Schemas.Add(lr_SchemaType)
      '**
      '** BELSAZO.Instance.Object.Cylinder.v1.1
      '**
      lr_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Cylinder", "Schemas/BELSAZO.Instance.Object.Cylinder.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1)
      lr_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0, "ins"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1))
      Schemas.Add(lr_SchemaType)
      '**
      '** BELSAZO.Instance.Object.Cylinder.v1.0
      '**
      lr_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Cylinder", "Schemas/BELSAZO.Instance.Object.Cylinder.v1.0.xsd")
      lr_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd"))
      ' The empty argument position leaves the resource manager at its default while still passing
      ' the version and the "ins" prefix.
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", , 2.0, "ins"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", , 2.0))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd"))
      lr_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd"))
      Schemas.Add(lr_SchemaType)
    End Sub
#End Region

#Region "Write Xml"

    ''' <summary>
    ''' The base attributes are written first, then baseup, basedown and height. These are the names
    ''' and the culture that ReadAttributes reads.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      MyBase.WriteAttributes(Attributes)
      '* v1.0
      Attributes.Add(New XML.Attribute("baseup", DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseUp.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
      Attributes.Add(New XML.Attribute("basedown", DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseDown.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
      Attributes.Add(New XML.Attribute("height", DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).Height.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
    End Sub

#End Region

#Region "Read Xml"

    ''' <summary>
    ''' The base attributes are read first. The three dimensions then go straight to the shape,
    ''' bypassing the property setters, so loading records no undo actions.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      MyBase.ReadAttributes(Attributes)
      '* v1.0
      Dim lv_Value As String = Attributes.Read("baseup", False)
      If lv_Value IsNot Nothing Then
        ' Text that is present but malformed makes Single.Parse throw, and nothing here catches
        ' that exception.
        DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseUp = Single.Parse(lv_Value, BELSAZO.File.FileManager.EngCultureInfo)
      End If
      lv_Value = Attributes.Read("basedown", False)
      If lv_Value IsNot Nothing Then
        DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).BaseDown = Single.Parse(lv_Value, BELSAZO.File.FileManager.EngCultureInfo)
      End If
      ' The height attribute is handled the same way as the two radii: it is skipped when absent
      ' and parsed with the fixed culture when present.
      lv_Value = Attributes.Read("height", False)
      If lv_Value IsNot Nothing Then
        DirectCast(Shape, BELSAZO.Shape.Primitive.Cylinder).Height = Single.Parse(lv_Value, BELSAZO.File.FileManager.EngCultureInfo)
      End If
    End Sub

#End Region

#End Region

  End Class
End Namespace
