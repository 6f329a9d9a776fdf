#Region "Imports directives"
Imports BELSAZO.Render
#End Region

Public Class MeshInstance
	Inherits BELSAZO.Instance.Object.BasePrimitive

	''' <summary>
	''' Carries a fixed message. The ShapeMesh setter throws it, so code that calls the setter
	''' outside Initialize sees it unwrapped.
	''' </summary>
	Public Class ShapeNotMesh
		Inherits System.ApplicationException

		Public Sub New()
			MyBase.New("The shape type is not a Mesh or can not return a Mesh.")
		End Sub
	End Class

#Region "Connections"
	''' <summary>
	''' These replace the base class's ShapeInstance and ShapeMesh input connections. WithEvents
	''' lets the onLinked handlers below react whenever either connection is linked or unlinked.
	''' </summary>
	Private WithEvents m_ConnShapeInstance As BELSAZO.Node.Connection.BaseShape
	Private WithEvents m_ConnShapeMesh As BELSAZO.Node.Connection.BaseShape
#End Region

#Region "Constructor - Destructor"
	''' <summary>
	''' Both shapes start as Nothing, which clears both connections.
	''' </summary>
	Public Sub New()
		Initialize(Nothing, Nothing)
	End Sub

	''' <summary>
	''' The mesh argument is typed as Mesh, so the type check in the ShapeMesh setter always passes
	''' for it.
	''' </summary>
	Public Sub New(ByVal v_ShapeMesh As BELSAZO.Shape.Mesh, ByVal v_ShapeInstance As BELSAZO.Shape.BaseShape)
		Initialize(v_ShapeMesh, v_ShapeInstance)
	End Sub
#End Region

	''' <summary>
	''' Browsable(False) hides this property from property grids. Because of Shadows, code holding a
	''' BasePrimitive reference reaches the base member of the same name, not this one.
	''' </summary>
	<System.ComponentModel.Browsable(False)> _
	Public Shadows Property OcTree() As Boolean
		Get
			Return DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).OcTree
		End Get
		Set(value As Boolean)
			DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).OcTree = value
		End Set
	End Property

	''' <summary>
	''' Reads and writes go straight to the inner shape without touching any connection.
	''' </summary>
	Public Shadows Property ScaleInstance() As Point3D
		Get
			Return DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ScaleInstance
		End Get
		Set(value As Point3D)
			DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ScaleInstance = value
		End Set
	End Property

	''' <summary>
	''' DefaultValue(Nothing) marks a null shape as the default value for designers.
	''' </summary>
	<System.ComponentModel.DefaultValue(DirectCast(Nothing, Object))> _
	Public Property ShapeInstance() As BELSAZO.Shape.BaseShape
		Get
			Return DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ShapeInstance
		End Get
		Set(ByVal Value As BELSAZO.Shape.BaseShape)
			' The setter only relinks the connection. The inner shape's ShapeInstance is written
			' by m_ConnShapeInstance_onLinked, so reading the property after setting it returns
			' whatever that handler stored.
			If Not (Value Is Nothing) Then
				m_ConnShapeInstance.LinkedConnection = Value.OutConnections("Shape")
			Else
				m_ConnShapeInstance.LinkedConnection = Nothing
			End If
		End Set
	End Property

	<System.ComponentModel.DefaultValue(DirectCast(Nothing, Object))> _
	Public Shadows Property ShapeMesh() As BELSAZO.Shape.BaseShape
		Get
			Return DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ShapeMesh
		End Get
		Set(ByVal Value As BELSAZO.Shape.BaseShape)
			' Only a Mesh or an ICanReturnMesh is accepted here. Any other shape raises ShapeNotMesh
			' before anything is stored.
			If Not (Value Is Nothing) AndAlso Not ((TypeOf Value Is BELSAZO.Shape.Mesh) Or (TypeOf Value Is BELSAZO.Shape.ICanReturnMesh)) Then
				Throw New ShapeNotMesh
			End If
			' Unlike ShapeInstance, the inner shape is written here directly. It is then written
			' again by m_ConnShapeMesh_onLinked once the link below is set.
			DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ShapeMesh = Value

			If Not (Value Is Nothing) Then
				m_ConnShapeMesh.LinkedConnection = Value.OutConnections("Shape")
			Else
				m_ConnShapeMesh.LinkedConnection = Nothing
			End If
		End Set
	End Property

	Private Sub Initialize(ByVal v_ShapeMesh As BELSAZO.Shape.Mesh, ByVal v_ShapeInstance As BELSAZO.Shape.BaseShape)
		' Holds the undo manager's push lock for the whole setup. The returned token is handed
		' back in Finally, so the lock is released even when a step throws.
		Dim i_Lock As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush
		Try
			' This must come first. Every property used below casts MyBase.Shape to the
			' PrimitivesLib MeshInstance shape, and would fail before this shape is set.
			MyBase.SetShapeNoConnection(New BELSAZO.PrimitivesLib.Shape.MeshInstance)

			Name = "MeshInstance"
			Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(64, 128, 255))

			' Removes whatever the base class registered under this key, so the new WithEvents
			' connection takes its place under the same name. The same is done for ShapeMesh
			' below.
			m_colInConnection.Remove("ShapeInstance")
			m_ConnShapeInstance = New BELSAZO.Node.Connection.BaseShape(Me)
			m_ConnShapeInstance.CanFlow = False
			m_colInConnection.Add(m_ConnShapeInstance, "ShapeInstance", False)

			m_colInConnection.Remove("ShapeMesh")
			m_ConnShapeMesh = New BELSAZO.Node.Connection.BaseShape(Me)
			m_ConnShapeMesh.CanFlow = False
			m_colInConnection.Add(m_ConnShapeMesh, "ShapeMesh", False)

			' These assignments run only after both connections exist, because both setters
			' dereference them. The mesh is applied first, so a wrongly typed mesh aborts
			' construction before ShapeInstance is touched.
			Me.ShapeMesh = v_ShapeMesh
			Me.ShapeInstance = v_ShapeInstance
		Catch ex As System.Exception
			' Any failure, including ShapeNotMesh from the ShapeMesh setter, reaches the caller
			' wrapped in BELSAZO.Exception.Exception.
			Throw New BELSAZO.Exception.Exception(ex)
		Finally
			BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(i_Lock)
		End Try
	End Sub

	''' <summary>
	''' Copies the linked node into the inner shape. If the connection is unlinked, i_Shape stays
	''' Nothing and the inner shape is cleared. If the link goes to a node that is not a BaseShape,
	''' the handler returns early and the previous value stays.
	''' </summary>
	Private Sub m_ConnShapeInstance_onLinked(ByVal Source As BELSAZO.Node.Connection.BaseConnection) Handles m_ConnShapeInstance.onLinked
		Dim i_Shape As BELSAZO.Shape.BaseShape = Nothing
		If Not Source.LinkedConnection Is Nothing Then
			If TypeOf Source.LinkedConnection.Node Is BELSAZO.Shape.BaseShape Then
				i_Shape = DirectCast(Source.LinkedConnection.Node, BELSAZO.Shape.BaseShape)
			Else
				Return
			End If
		End If
		DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ShapeInstance = i_Shape
	End Sub

	''' <summary>
	''' Follows the same pattern as the instance handler but accepts fewer nodes: only a Mesh or an
	''' ICanReturnMesh is stored, matching the ShapeMesh setter's check. A link to any other node is
	''' ignored rather than raising ShapeNotMesh, so the inner shape keeps its previous mesh.
	''' </summary>
	Private Sub m_ConnShapeMesh_onLinked(ByVal Source As BELSAZO.Node.Connection.BaseConnection) Handles m_ConnShapeMesh.onLinked
		Dim i_Shape As BELSAZO.Shape.BaseShape = Nothing
		If Not Source.LinkedConnection Is Nothing Then
			If TypeOf Source.LinkedConnection.Node Is BELSAZO.Shape.Mesh Then
				i_Shape = DirectCast(Source.LinkedConnection.Node, BELSAZO.Shape.BaseShape)
			ElseIf TypeOf Source.LinkedConnection.Node Is BELSAZO.Shape.ICanReturnMesh Then
				i_Shape = DirectCast(Source.LinkedConnection.Node, BELSAZO.Shape.BaseShape)
			Else
				Return
			End If
		End If
		DirectCast(MyBase.Shape, BELSAZO.PrimitivesLib.Shape.MeshInstance).ShapeMesh = i_Shape
	End Sub

	''' <summary>
	''' Appends one SchemaType per MeshInstance schema version, newest first from 1.4 down to 1.0,
	''' each with the inner schemas that version includes. For example, 1.4 pairs with BaseInstance
	''' 3.1, Object 2.3 and Primitive 1.3 and adds Maps 2.0. By contrast, 1.2 uses BaseInstance 3.0,
	''' Object 2.1 and Primitive 1.1 and has no Maps entry.
	''' </summary>
	Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
		Dim l_SchemaMeshInstance As XML.SchemaType

		l_SchemaMeshInstance = New XML.SchemaType("BELSAZO.PrimitivesLib.MeshInstance", "PlugIns/Schemas/BELSAZO.PrimitivesLib.MeshInstance.v1.4.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.4, "")
		l_SchemaMeshInstance.InnerSchemas = New List(Of XML.SchemaType)
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3, "obj"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 2, ""))
		Schemas.Add(l_SchemaMeshInstance)

		' Version 1.3 differs from 1.4 only in its inner versions: BaseInstance 3.0, Object 2.2
		' and Primitive 1.2.
		l_SchemaMeshInstance = New XML.SchemaType("BELSAZO.PrimitivesLib.MeshInstance", "PlugIns/Schemas/BELSAZO.PrimitivesLib.MeshInstance.v1.3.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.3, "")
		l_SchemaMeshInstance.InnerSchemas = New List(Of XML.SchemaType)
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3, "ins"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2, "obj"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 2, ""))
		Schemas.Add(l_SchemaMeshInstance)

		' From 1.2 down, the Object inner schema has an empty prefix, where 1.3 and 1.4 pass
		' "obj".
		l_SchemaMeshInstance = New XML.SchemaType("BELSAZO.PrimitivesLib.MeshInstance", "PlugIns/Schemas/BELSAZO.PrimitivesLib.MeshInstance.v1.2.xsd", BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, 1.2, "")
		l_SchemaMeshInstance.InnerSchemas = New List(Of XML.SchemaType)
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3, "ins"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
		Schemas.Add(l_SchemaMeshInstance)

		' Versions 1.1 and 1.0 list the same inner schemas as 1.2 but pass Nothing as the resource
		' manager. Version 1.0 also drops to BaseInstance 2.0, Object 2.0 and Primitive 1.0.
		l_SchemaMeshInstance = New XML.SchemaType("BELSAZO.PrimitivesLib.MeshInstance", "PlugIns/Schemas/BELSAZO.PrimitivesLib.MeshInstance.v1.1.xsd", Nothing, 1.1, "")
		l_SchemaMeshInstance.InnerSchemas = New List(Of XML.SchemaType)
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Nothing, 3, "ins"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Nothing, 2.1, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Nothing, 1.1, ""))
		Schemas.Add(l_SchemaMeshInstance)

		l_SchemaMeshInstance = New XML.SchemaType("BELSAZO.PrimitivesLib.MeshInstance", "PlugIns/Schemas/BELSAZO.PrimitivesLib.MeshInstance.v1.0.xsd", Nothing, 1.0, "")
		l_SchemaMeshInstance.InnerSchemas = New List(Of XML.SchemaType)
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins"))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0, ""))
		l_SchemaMeshInstance.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1.0, ""))
		Schemas.Add(l_SchemaMeshInstance)
	End Sub

#Region "I_XmlSerialize"
	''' <summary>
	''' Base attributes are written first, then scale_instance as ScaleInstance.ToString().
	''' ReadAttributes turns the text back with Parse, so the two must agree on the text format.
	''' </summary>
	Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
		MyBase.WriteAttributes(Attributes)
		Attributes.Add(New XML.Attribute("scale_instance", Me.ScaleInstance.ToString()))
	End Sub

	Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
		If Not Attributes.Contains("scale_instance") Then
			' If Read returns Nothing, ScaleInstance keeps its current value.
			Dim i_Value As String = Attributes.Read("scale_instance", False)
			If Not i_Value Is Nothing Then
				Me.ScaleInstance = Me.ScaleInstance.Parse(i_Value)
			End If
		End If
		' The scale is handled before MyBase.ReadAttributes runs, which is the reverse of the
		' order used in WriteAttributes.
		MyBase.ReadAttributes(Attributes)
	End Sub
#End Region

End Class
