' Defines an editor cube object whose own state is the size held inside its
' BELSAZO.Shape.Primitive.Cube shape, while name, color and the other actions come from
' BasePrimitive. Construction builds that shape and sets name and color inside an undo-manager
' push lock. Size edits go through SizeCube, which brackets the change with PushActionStart and
' PushActionEnd. PushUndo turns the current size into culture-fixed text, and PopUndo parses that
' text back and reassigns it through SizeCube. Saving and loading use the same text form in the
' "size" attribute, and SetSchemas registers the XSD set for each file version of this class.
Imports BELSAZO.Shape

Namespace Instance.Object
	''' <summary>
	''' Editor object that wraps a BELSAZO.Shape.Primitive.Cube. Its size can be undone and redone
	''' through the undo manager and is saved in the "size" XML attribute.
	''' </summary>
	Public Class Cube
      Inherits BasePrimitive
      Implements Undo.IUndo(Of UndoAction)

#Region "Constructor"
      ''' <summary>
      ''' The default cube is 4000 on each axis. It delegates to the sized constructor, so both
      ''' paths share Initialize.
      ''' </summary>
      Public Sub New()
        Me.New(New Point3D(4000, 4000, 4000))
      End Sub
		''' <summary>
		''' There is no explicit base call, so the parameterless BasePrimitive constructor runs
		''' before Initialize.
		''' </summary>
		Public Sub New(ByVal v_Size As Point3D)
        Initialize(v_Size)
		End Sub
		Private Sub Initialize(ByVal v_Size As Point3D)
        ' LockPush returns a token that must be handed back to UnLockPush. The Finally below
        ' returns it even when shape creation or the name or color assignment throws, so a failed
        ' construction does not keep the lock.
        Dim v_Lock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
        Try
          ' The shape is installed first, so it exists before Name and Color are assigned.
          Me.SetShapeNoConnection(New BELSAZO.Shape.Primitive.Cube(v_Size), False)
          Me.Name = "Cube"
          ' Color
          Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(170, 85, 128))
        Catch ex As System.Exception
          ' Any failure is rethrown as the project's Exception.Exception, with the original
          ' exception passed as its argument, so callers see that type.
          Throw New Exception.Exception(ex)
        Finally
          Undo.UndoModule.g_UndoManager.UnLockPush(v_Lock)
        End Try
      End Sub
#End Region


#Region "Properties - Shape Depency"

		<System.ComponentModel.Category("Shape")>
      Public Property SizeCube() As Point3D
        Get
          ' Shape must hold a BELSAZO.Shape.Primitive.Cube. CType throws InvalidCastException if
          ' Shape holds any other type. The setter, PushUndo and the XML methods share this rule.
          Return CType(Me.Shape, BELSAZO.Shape.Primitive.Cube).Size
        End Get
        Set(ByVal value As Point3D)
          ' The action is opened while the old size is still in place and before the lock is
          ' taken. The token returned here must reach PushActionEnd after the lock is released.
          Dim v_Action As Integer = PushActionStart(UndoAction.size)
          Dim v_Lock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
          Try
            ' If the cast or assignment throws, the Catch rethrows a wrapped exception after the
            ' Finally has released the lock. In that case PushActionEnd below is not reached for
            ' the failed change.
            CType(Me.Shape, BELSAZO.Shape.Primitive.Cube).Size = value
          Catch ex As System.Exception
            Throw New Exception.Exception(ex)
          Finally
            Undo.UndoModule.g_UndoManager.UnLockPush(v_Lock)
          End Try
          PushActionEnd(v_Action)
        End Set
      End Property

#End Region

#Region "Undo"
      ''' <summary>
      ''' Values are stored as ActionEnum in Undo.UndoValue and cast back in PopUndo, so existing
      ''' numbers must not change. Only size (40) is handled in this class, and every other value
      ''' falls through to the base class in both PushUndo and PopUndo. Disc uses the same numbers,
      ''' with radius at 40.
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
        uvdetails = 31
        size = 40
      End Enum
      ''' <summary>
      ''' This is the typed entry point for IUndo(Of UndoAction). Passing the value as [Enum] routes
      ''' the call to the inherited [Enum] overload, so the method does not call itself.
      ''' </summary>
      Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
        Return PushActionStart(CType(v_UndoAction, [Enum]))
      End Function
      ''' <summary>
      ''' Restores a recorded value. For size, the stored text is parsed with the same culture that
      ''' PushUndo used to write it. It is then assigned through SizeCube, so the restore itself
      ''' passes through PushActionStart and PushActionEnd, like a user edit.
      ''' </summary>
      Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
        Dim v_ActionEnum As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)
        Select Case v_ActionEnum
          Case UndoAction.size
            ' Parse is called on this fresh Point3D, and its return value is what gets assigned.
            Dim v_Value As New Point3D
            Me.SizeCube = v_Value.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
          Case Else
            MyBase.PopUndo(r_UndoValue)
        End Select
      End Sub
      ''' <summary>
      ''' Captures the current state for one action. v_Undo is built for every action but returned
      ''' only for size; other actions return the base class's own UndoValue instead.
      ''' </summary>
      Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As Undo.UndoValue
        Dim v_Undo As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
        Dim v_ActionEnum As UndoAction = CType(v_UndoAction, UndoAction)
        Select Case v_ActionEnum
          Case UndoAction.size
            ' The size is written with EngCultureInfo, as in PopUndo and the XML methods, so one
            ' string form round-trips through all of them independent of the machine's current
            ' culture.
            v_Undo.Value = Me.SizeCube.ToString(File.FileManager.EngCultureInfo)
            ' The description reads the m_Name field directly, so it shows the name at the moment
            ' the value is captured.
            v_Undo.Description = "Size Cube '" & m_Name & "'"
          Case Else
            Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return v_Undo
      End Function
#End Region

#Region "Xml"

      ''' <summary>
      ''' Appends one SchemaType per file version of this class, newest first: 1.3, 1.2, 1.1, then
      ''' 1.0. Each entry lists the inner schemas that version depends on, and its float argument
      ''' matches the version in its file path.
      ''' </summary>
      Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        ' v_1.3
        Dim v_XmlSchema As New XML.SchemaType("BELSAZO.Instance.Object.Cube", "Schemas/BELSAZO.Instance.Object.Cube.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
        ' Version 1.3 differs from 1.2 only in its inner versions: BaseInstance 3.1, Object 2.3
        ' and Primitive 1.3, against 3.0, 2.2 and 1.2.
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", Resources.Schemas.ResourceManager, 2.3F, "obj"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        ' Versions 1.3 and 1.2 include BELSAZO.Map.Maps; the older versions do not.
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
        Schemas.Add(v_XmlSchema)
        ' v_1.2
        v_XmlSchema = New XML.SchemaType("BELSAZO.Instance.Object.Cube", "Schemas/BELSAZO.Instance.Object.Cube.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "obj"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
        Schemas.Add(v_XmlSchema)
        ' v_1.1
        v_XmlSchema = New XML.SchemaType("BELSAZO.Instance.Object.Cube", "Schemas/BELSAZO.Instance.Object.Cube.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        ' From 1.1 down, the BELSAZO.Instance.Object entry passes an empty final argument where
        ' 1.2 and 1.3 pass "obj".
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        Schemas.Add(v_XmlSchema)
        ' v_1.0
        v_XmlSchema = New XML.SchemaType("BELSAZO.Instance.Object.Cube", "Schemas/BELSAZO.Instance.Object.Cube.v1.0.xsd", Nothing, 1.0F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1, ""))
        Schemas.Add(v_XmlSchema)
      End Sub

		''' <summary>
		''' Base attributes are written first, then "size" in the same culture-fixed text form that
		''' PushUndo stores.
		''' </summary>
		Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
			MyBase.WriteAttributes(Attributes)
			Attributes.Add(New XML.Attribute("size", CType(Me.Shape, BELSAZO.Shape.Primitive.Cube).Size.ToString(File.FileManager.EngCultureInfo)))
		End Sub
		''' <summary>
		''' Base attributes are read first, then "size". When Read gives Nothing, the cube keeps the
		''' size it was built with, which is 4000 on each axis for the default constructor.
		''' </summary>
		Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
			MyBase.ReadAttributes(Attributes)
			Dim v_Value As String = Attributes.Read("size", False)
			If v_Value IsNot Nothing Then
          Dim v_Value2 As New Point3D
          ' Writes the shape's Size directly rather than through SizeCube, so loading calls
          ' neither PushActionStart nor PushActionEnd.
          CType(Me.Shape, BELSAZO.Shape.Primitive.Cube).Size = v_Value2.Parse(v_Value, File.FileManager.EngCultureInfo)
			End If
		End Sub
#End Region

	End Class
End Namespace
