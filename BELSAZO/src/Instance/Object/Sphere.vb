' Defines a UV-tessellated sphere object whose radius lives on a Shape.Primitive.Sphere created at
' construction. The constructors all chain into one that passes the tessellation to the base and
' then runs Initialize. Initialize builds the shape and sets the default name and colour while
' undo recording is locked, so object creation is not itself an undo step. Radius changes are
' bracketed by PushActionStart and PushActionEnd. PushUndo captures the old radius as text and
' PopUndo restores it, and every other action is passed to the base class. Serialization adds a
' "radius" attribute and registers four schema versions.
Namespace Instance.Object

  ''' <summary>
  ''' Class for UV Tessellation Sphere
  ''' </summary>
  Public Class Sphere
    Inherits BaseUVTessellation
    Implements Undo.IUndo(Of Sphere.UndoAction)

#Region "Constructors"
    ''' <summary>
    ''' Defaults are a 32 by 32 UV tessellation with radius 2000.
    ''' </summary>
    Public Sub New()
      Me.New(New Shape.UVTessellation(32,32), 2000)
    End Sub
    ''' <summary>
    ''' One detail count is used for both tessellation directions: passing 16 gives a 16 by 16
    ''' tessellation at the default radius of 2000.
    ''' </summary>
    Public Sub New(v_Details As Integer)
      Me.New(New Shape.UVTessellation(v_Details,v_Details), 2000)
    End Sub
    Public Sub New(v_Details As Integer, v_Radius As Single)
      Me.New(New Shape.UVTessellation(v_Details,v_Details), v_Radius)
    End Sub
    ''' <summary>
    ''' Reuses the caller's tessellation object as is and applies the default radius of 2000.
    ''' </summary>
    Public Sub New(v_Details As Shape.UVTessellation)
      Me.New(v_Details, 2000)
    End Sub
    Public Sub New(v_Details As Shape.UVTessellation, v_Radius As Single)
      ' The base receives the tessellation first; Initialize then builds the sphere shape from
      ' that same tessellation and the radius.
      MyBase.New(v_Details)
      Initialize(v_Details, v_Radius)
    End Sub
#End Region

#Region "Initialize"
    Private Sub Initialize(v_UVDetails As Shape.UVTessellation, v_Radius As Single)
      ' LockPush returns a token that must be handed back to UnLockPush; holding it keeps the
      ' shape creation and default values below out of the undo history.
      Dim t_Action As Integer = Undo.UndoModule.g_UndoManager.LockPush

      Try
        ' Shape
        CreateTessellationShape(New Shape.Primitive.Sphere(v_UVDetails, v_Radius))

        ' Default values
        Name = "Sphere"

        ' The default colour is green with RGB values 0, 170, 0.
        Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(0, 170, 0))


      Catch e As System.Exception
        ' Any failure is rethrown wrapped in the project's Exception.Exception, and the Finally
        ' block still releases the undo lock.
        Throw New Exception.Exception(e)
      Finally
        ' Runs on success and on failure, so an exception during setup cannot leave undo pushes
        ' locked.
        Undo.UndoModule.g_UndoManager.UnLockPush(t_Action)
      End Try
    End Sub
#End Region

#Region "Properties"
    <ComponentModel.Category("Shape")> _
    Public Property Radius() As Single
      Get
        ' Reads the radius from the shape, so this property raises an InvalidCastException if
        ' Shape is not a Shape.Primitive.Sphere.
        Return CType(Shape, Shape.Primitive.Sphere).Radius
      End Get
      Set(v_Radius As Single)
        ' Opening the action makes PushUndo store the current radius before it changes, for
        ' example "2000" when the radius is still at its default.
        Dim t_Action As Integer = PushActionStart(UndoAction.radius)
        ' Undo pushes are locked while the shape changes so that only the single radius action
        ' opened above is recorded.
        Dim tUndo As Integer = Undo.UndoModule.g_UndoManager.LockPush
        Try
          CType(Shape, Shape.Primitive.Sphere).Radius = v_Radius
        Catch e As System.Exception
          Throw New Exception.Exception(e)
        Finally
          ' The lock is released even when setting the shape radius fails, before the action is
          ' closed.
          Undo.UndoModule.g_UndoManager.UnLockPush(tUndo)
        End Try
        PushActionEnd(t_Action)
      End Set
    End Property
#End Region

#Region "Undo"
    ''' <summary>
    ''' Only radius is handled in this class; every other value reaches the base PopUndo and
    ''' PushUndo unchanged, so those numbers are the ones the base code receives.
    ''' </summary>
    Public Enum UndoAction As Integer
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
      uvdetails = 31
      radius = 40
    End Enum

    ''' <summary>
    ''' Typed entry point for IUndo that converts the Sphere action to System.Enum and forwards it
    ''' to the untyped PushActionStart.
    ''' </summary>
    Public Overloads Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
      Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function

    ''' <summary>
    ''' Reads the data saved in PushUndo
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
      ' ActionEnum is cast to this class's enum, so a stored value of 40 selects the radius case
      ' here.
      Select Case CType(r_UndoValue.ActionEnum, UndoAction)
        Case UndoAction.radius
          ' The saved text is parsed with the same culture used in PushUndo, and the value is
          ' restored through the Radius property, which goes through its undo bracketing again.
          Radius = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
        Case Else
          ' Any action other than radius is restored by the base class.
          MyBase.PopUndo(r_UndoValue)
      End Select
    End Sub

    ''' <summary>
    ''' Make the UndoValue.
    ''' </summary>
    Protected Overrides Function PushUndo(v_UndoAction As [Enum]) As Undo.UndoValue
      ' The UndoValue is tagged with this enum type and the action, which is what lets PopUndo
      ' cast ActionEnum back to UndoAction.
      Dim t_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

      Select Case CType(v_UndoAction, UndoAction)
        Case UndoAction.radius
          ' The radius is stored as text with File.FileManager.EngCultureInfo; a radius of 2.5 is
          ' saved as "2.5" and parsed back to 2.5 in PopUndo.
          t_UndoValue.Value = Radius.ToString(File.FileManager.EngCultureInfo)
          ' The description names the sphere through m_Name, giving text such as "Sphere Radius
          ' 'Sphere'" for an object with the default name.
          t_UndoValue.Description = "Sphere Radius '" & m_Name & "'"
        Case Else
          ' For actions other than radius the base builds the value, and the t_UndoValue created
          ' above is discarded.
          Return MyBase.PushUndo(v_UndoAction)
      End Select

      Return t_UndoValue
    End Function
#End Region

#Region "Serialize"
    ''' <summary>
    ''' Appends one schema set per file version, newest first: 1.3, 1.2, 1.1, 1.0. Each set nests
    ''' the schemas of the base layers at the versions matching that file version. Only 1.3 and 1.2
    ''' include the Maps schema and the "obj" prefix on the Object schema. Version 1.0 passes
    ''' Nothing instead of the resource manager.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

      ' ** v 1.3
      Dim t_SchemaType As New XML.SchemaType("BELSAZO.Instance.Object.Sphere", "Schemas/BELSAZO.Instance.Object.Sphere.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      ' Version 1.3 differs from 1.2 by using BaseInstance v3.1 and Object v2.3 with the Primitive
      ' and BaseUVTessellation schemas at v1.3.
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3, "obj"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0#))
      Schemas.Add(t_SchemaType)

      ' ** v 1.2
      t_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Sphere", "Schemas/BELSAZO.Instance.Object.Sphere.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0#, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2, "obj"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0#))
      Schemas.Add(t_SchemaType)

      ' ** v 1.1
      t_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Sphere", "Schemas/BELSAZO.Instance.Object.Sphere.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0#, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      ' The Object schema in 1.1 is registered without a prefix, and this set has no Maps schema.
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1))
      Schemas.Add(t_SchemaType)

      ' ** v 1.0
      t_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Sphere", "Schemas/BELSAZO.Instance.Object.Sphere.v1.0.xsd", Nothing, 1.0) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0#))
      ' The oldest set uses BaseInstance v2.0 and Object v2.0, with all resources passed as
      ' Nothing.
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0#, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd", Nothing, 1.0#))
      Schemas.Add(t_SchemaType)
    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      MyBase.WriteAttributes(Attributes)
      ' The radius is read straight from the shape, not through the Radius property, and written
      ' with the fixed EngCultureInfo culture.
      Attributes.Add(New XML.Attribute("radius", CType(Shape, Shape.Primitive.Sphere).Radius.ToString(File.FileManager.EngCultureInfo)))
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      ' The base attributes are read first; the radius below is then applied on top of whatever
      ' the base has set on the shape.
      MyBase.ReadAttributes(Attributes)
      ' Passing False means the attribute may be absent; the code treats Nothing as absent, and
      ' the shape then keeps its current radius.
      Dim t_Value As String = Attributes.Read("radius", False)
      If (Not t_Value Is Nothing) Then
        ' The shape is written directly, which bypasses the Radius property, so loading a radius
        ' records no undo action.
        CType(Shape, Shape.Primitive.Sphere).Radius = Single.Parse(t_Value, File.FileManager.EngCultureInfo)
      End If
    End Sub
#End Region
  End Class
End Namespace
