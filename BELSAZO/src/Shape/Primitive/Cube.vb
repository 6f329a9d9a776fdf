Imports BELSAZO.Undo

Namespace Shape.Primitive
	''' <summary>
	'''     Represent a generic cube with dimensions.
	''' </summary>
	Public Class Cube
		Inherits Shape.Mesh
		Implements IUndo(Of UndoAction)

		''' <summary>
		''' Full edge lengths on X, Y and Z. The box is built centred on the origin, so each
		''' coordinate spans plus and minus half of this.
		''' </summary>
		Private m_Size As Point3D

#Region " Costruttori "
		''' <summary>
		''' Falls back to Box.DefaultSize when no size is given.
		''' </summary>
		Public Sub New()
			Me.New(Box.DefaultSize)
		End Sub

		Public Sub New(v_Size As Point3D)
			' Stored before Refresh(True) so the rebuild works from this size.
			m_Size = v_Size
			Refresh(True)
		End Sub
#End Region

#Region " Properties "
		''' <summary>
		'''     Get or set cube dimensions.
		''' </summary>
		Public Property Size As Point3D
			Get
				Return m_Size
			End Get
			Set(Value As Point3D)
				' The undo point is opened before m_Size is overwritten. PushUndo reads m_Size, so
				' the value captured here is still the old size.
				Dim lPos As Integer = PushActionStart(UndoAction.size)
				m_Size = Value
				PushActionEnd(lPos)
				' With auto refresh off, the mesh keeps its old geometry until Refresh is called.
				If m_bAutoRefresh Then
					Refresh(True)
				End If
			End Set
		End Property
#End Region

		''' <summary>
		'''     Create a cube with user define dimension.
		'''     First 4 polygons on the base, second 4 on the top.
		''' </summary>
		Public Overrides Sub BuildShape()
			Call BuildCube(m_Size)
		End Sub

#Region " Private conversion functions "
		''' <summary>
		'''     Real cube shape building function
		''' </summary>
		''' <param name="v_Size">Dimension for the cube to draw</param>
		Private Sub BuildCube(v_Size As Point3D)
			' Half sizes. For example, Size (2, 4, 6) puts the corners at X ±1, Y ±2 and Z ±3.
			Dim lfMx = v_Size.X / 2 : Dim lfMy = v_Size.Y / 2 : Dim lfMz = v_Size.Z / 2

			' Vertices 0 to 3 are the +Z face and 4 to 7 the -Z face, each in the order (-X,-Y),
			' (+X,-Y), (+X,+Y), (-X,+Y). The face indices below depend on this order. -(-lfMx) is
			' simply +lfMx.
			Add_Vertex(-lfMx, -lfMy, +lfMz)
			Add_Vertex(-(-lfMx), -lfMy, +lfMz)
			Add_Vertex(-(-lfMx), +lfMy, +lfMz)
			Add_Vertex(-lfMx, +lfMy, +lfMz)

			Add_Vertex(-lfMx, -lfMy, -lfMz)
			Add_Vertex(-(-lfMx), -lfMy, -lfMz)
			Add_Vertex(-(-lfMx), +lfMy, -lfMz)
			Add_Vertex(-lfMx, +lfMy, -lfMz)

			' Faces come in pairs: +Z and -Z, then -Y and +Y, then +X and -X. Each lists its
			' corners so that the right-hand normal points out of the box.
			Add_Poligon4Edge(0, 1, 2, 3)
			Add_Poligon4Edge(5, 4, 7, 6)

			Add_Poligon4Edge(1, 0, 4, 5)
			Add_Poligon4Edge(7, 3, 2, 6)

			Add_Poligon4Edge(1, 5, 6, 2)
			Add_Poligon4Edge(4, 0, 3, 7)

			Call FinishCompute()
		End Sub

#End Region

#Region " Undo / Redo "
		''' <summary>
		'''     Enumeration containing a values for all undo actions made by this shape class.
		''' </summary>
		Public Enum UndoAction
			''' <summary>
			''' Values 0 to 2 are passed to the base class through Case Else. Size starts at 10,
			''' clear of those.
			''' </summary>
			[name]
			[details]
			[uvdetails]
			[size] = 10
		End Enum

		''' <summary>
		'''     Used to update a undoaction group for this object. (obsolete)
		''' </summary>
		Public Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
			Return MyBase.PushActionStart(v_UndoAction)
		End Function

		''' <summary>
		'''     Apply a redo/undo action to the object.
		''' </summary>
		''' <param name="r_UndoValue">Action type and information to use.</param>
		Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
			Select Case CType(r_UndoValue.ActionEnum, UndoAction)
				Case UndoAction.size
					Dim lValue As New Point3D
					' Assigning through the Size setter rather than m_Size records a new undo
					' point for redo and applies the auto refresh.
					Size = lValue.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
				Case Else
					MyBase.PopUndo(r_UndoValue)
			End Select
		End Sub

		''' <summary>
		'''     Used to generate a undoaction information for a specified action, 
		'''     and put it on the action.
		''' </summary>
		''' <param name="v_UndoAction">Undo action type</param>
		Protected Overrides Function PushUndo(v_UndoAction As System.Enum) As UndoValue
			Dim lUndoValue = New UndoValue(GetType(UndoAction), v_UndoAction)

			Select Case CType(v_UndoAction, UndoAction)
				Case UndoAction.size
					' EngCultureInfo fixes the number format, so the string parses back the same
					' way whatever the user's locale.
					lUndoValue.Value = m_Size.ToString(File.FileManager.EngCultureInfo)
					lUndoValue.Description = "Size Cube '" & m_Name & "'"
				Case Else
					Return MyBase.PushUndo(v_UndoAction)
			End Select

			Return lUndoValue
		End Function
#End Region

#Region " Schema "
		''' <summary>
		'''     Function that reports the xml schema used, or a list of inner schemas.
		''' </summary>
		Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of XML.SchemaType))
			' The current v1.1 schema is listed first, then v1.0 so that older files still match.
			' The v1.0 entry has no Map.Maps inner schema and uses BaseShape v1.0 without the "sh"
			' prefix.
			Dim lSchema As New XML.SchemaType(GetType(Cube).ToString, "Schemas/BELSAZO.Shape.Primitive.Cube.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1)
			lSchema.InnerSchemas = New List(Of XML.SchemaType)
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Node.BaseNode).ToString, "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Shape.BaseShape).ToString, "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "sh"))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Map.Maps).ToString, "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0))
			Schemas.Add(lSchema)

			' Passo alla versione precedente.
			lSchema = New XML.SchemaType(GetType(Cube).ToString, "Schemas/BELSAZO.Shape.Primitive.Cube.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0)
			lSchema.InnerSchemas = New List(Of XML.SchemaType)
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Node.BaseNode).ToString, "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Shape.BaseShape).ToString, "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			Schemas.Add(lSchema)
		End Sub

		''' <summary>
		'''     Used by serialization functions.
		'''     Writes attributes on the Xml tag.
		''' </summary>
		''' <param name="Attributes">Attribute collections.</param>
		''' <remarks>Base value, overridden by inherited classes.</remarks>
		Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
			MyBase.WriteAttributes(Attributes)

			' Uses the same culture as the undo string, so saved files parse back on any locale.
			Attributes.Add(New XML.Attribute("size", m_Size.ToString(File.FileManager.EngCultureInfo)))
		End Sub

		''' <summary>
		'''     Used by serialization functions.
		'''     Reads attributes from the Xml tag.
		''' </summary>
		''' <param name="Attributes">Attribute collections</param>
		''' <remarks>Base value, overridden by inherited classes.</remarks>
		Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
			MyBase.ReadAttributes(Attributes)

			Dim lValue As String

			lValue = Attributes.Read("size")
			' A missing attribute keeps the current size. Nothing is rebuilt here.
			If lValue IsNot Nothing Then
				m_Size = New Point3D().Parse(lValue, File.FileManager.EngCultureInfo)
			End If
		End Sub
#End Region
	End Class
End Namespace
