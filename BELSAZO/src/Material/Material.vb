' Defines the base material node: it keeps the objects that use it, a map collection that starts
' with a colour map and an opacity map, and a backface culling flag. It reads and writes XML by
' overriding the base node's reader and writer hooks. While no object uses the material, a Dummy
' instance holding this material sits in ce.Parent.AllInstances; AddInstance and RemoveInstance
' swap it out and in, each inside an undo LockPush/UnLockPush pair. The rendering entry points are
' overridable and throw NotImplementedException here. A type converter shows a material by name,
' and a modal editor picks one through an ElementDialog, adding it to the scene's materials when
' it is missing there.
Option Compare Text

Imports BELSAZO.XML
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Imports BELSAZO.Map
Imports BELSAZO.Shape
Imports BELSAZO.Instance
Imports BELSAZO.Element
Imports BELSAZO.Exception


Namespace Material

	<TypeConverter(GetType(MaterialConverter))> _
	<Editor(GetType(MaterialEditor), GetType(System.Drawing.Design.UITypeEditor))> _
	<FileSchema("BELSAZO.XML.Material")> _
	Public Class BaseMaterial
		Inherits Node.BaseNode

		''' <summary>
		''' Only RaiseEvent_onChangeMap raises this event, and that method is Friend, so only code
		''' in the same assembly can fire it.
		''' </summary>
		Public Delegate Sub onChangeMapEventHandler(ByVal map As BaseMap)
		Public Event onChangeMap As onChangeMapEventHandler

		''' <summary>
		''' Holds the objects using this material. AddInstance keeps each one at most once, and
		''' while the list is empty m_Dummy stands in for them.
		''' </summary>
		Protected m_Instances As List(Of IHasMaterial)
		Protected m_colMap As Maps
		''' <summary>
		''' m_ColorMap and m_OpacityMap are the maps Initialize adds to m_colMap, kept here so the
		''' properties need no lookup by name.
		''' </summary>
		Protected m_ColorMap As Map.Color
		Protected m_OpacityMap As Opacity

		''' <summary>
		''' Holds the placeholder instance added to ce.Parent.AllInstances while no real object uses
		''' the material, and Nothing otherwise.
		''' </summary>
		Private m_Dummy As BaseInstance
		Private m_BackfaceCulling As Boolean

		Sub New()
			MyBase.New(False)

			Initialize()

		End Sub

		''' <summary>
		''' Runs from both the constructor and Clear, so every field is tested for Nothing before it
		''' is reused or created again.
		''' </summary>
		Private Sub Initialize()
			Dim v_ConnectionMaterial As Node.Connection.BaseMaterial

			Try

				' Removing the key first means a second run, after Clear, does not add a second
				' "Material" output connection.
				m_colOutConnection.Remove("Material")
				v_ConnectionMaterial = New Node.Connection.BaseMaterial(Me)
				' The connection's value is the material itself.
				v_ConnectionMaterial.SetValue(Me)
				m_colOutConnection.Add(v_ConnectionMaterial, "Material", False)

				If Not m_Instances Is Nothing Then
					m_Instances.RemoveRange(0, m_Instances.Count)
				Else
					m_Instances = New List(Of IHasMaterial)
				End If

				If m_colMap Is Nothing Then
					m_colMap = New Maps
				Else
					DirectCast(m_colMap, BaseElements).Clear()
				End If

				' Both maps are registered under the "mat" prefix and the BaseMaterial namespace,
				' as "Color" and "Opacity".
				m_ColorMap = m_colMap.Add(New Map.Color, New XML.NameSpace("mat", "BELSAZO.Material.BaseMaterial"), _
																		 "Color", Nothing)
				m_OpacityMap = m_colMap.Add(New Opacity, New XML.NameSpace("mat", "BELSAZO.Material.BaseMaterial"), _
																		"Opacity", Nothing)
				' Intensity 1 counts as opaque, because Trasparent is True only below 1.
				m_OpacityMap.Intensity = 1

				m_BackfaceCulling = True

			Catch ex As System.Exception
				' Every failure is rethrown wrapped in the project's Exception.Exception, with the
				' original as its inner cause.
				Throw New Exception.Exception(ex)
			End Try

		End Sub

		Public Overrides Sub Clear()

			Try
				' The base is cleared first, then Initialize rebuilds the connection, the two maps
				' and the culling default.
				MyBase.Clear()

				Initialize()

			Catch ex As System.Exception
				Throw New Exception.Exception(ex)
			End Try

		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)

			If Not m_Disposed Then

				If disposing Then

					' Emptying the list makes the count zero, so the dummy is always removed next
					' when disposing.
					m_Instances.RemoveRange(0, m_Instances.Count)

					If m_Instances.Count = 0 Then
						RemoveDummyInstance()
					End If

					If m_colMap IsNot Nothing Then
						m_colMap.Dispose()
						m_colMap = Nothing
					End If

				End If

				' m_Dummy is dropped even when disposing is False, but only the disposing branch
				' takes it out of the instance collection.
				m_Dummy = Nothing

			End If

			MyBase.Dispose(disposing)

			' Set after the base call, so later calls skip the cleanup above.
			m_Disposed = True

		End Sub

		Public Overridable Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.ColorF
			Throw New System.NotImplementedException
		End Function

		Public Overridable Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As Color.ColorF, ByRef arLights() As Instance.Light) As Color.ColorF
			Throw New System.NotImplementedException
		End Function

		Public Overridable Function Get_SurfaceRender(ByVal PreviousRay As Ray, _
												   ByVal v_RTParameters As Scene.RT_Parameters, _
												   ByRef r_RenderSession As RenderSession, _
												   ByRef arLights() As Instance.Light) As Color.RTColor
			Throw New System.NotImplementedException
		End Function

		Public Overridable Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, _
												 ByRef arLights() As Instance.Light, _
												 ByRef DColor As Color.ColorF, _
												 ByRef SColor As Color.ColorF)
			Throw New System.NotImplementedException
		End Sub

		<Browsable(False)> _
		Public Overridable ReadOnly Property isAreaLight() As Boolean
			Get
				Return False
			End Get
		End Property

		<Browsable(False)> _
		Public ReadOnly Property Maps() As Maps
			Get
				Return m_colMap
			End Get
		End Property

		<Category("Maps")> _
		Public Overridable ReadOnly Property ColorMap() As Map.Color
			Get
				Return m_ColorMap
			End Get
		End Property

		<Category("Maps")> _
		Public Overridable ReadOnly Property OpacityMap() As Opacity
			Get
				Return m_OpacityMap
			End Get
		End Property

		<Browsable(False)> _
		Public Overridable ReadOnly Property Trasparent() As Boolean
			Get
				' With no opacity map the material is opaque. An intensity of 0.5 gives True and
				' an intensity of 1 gives False.
				If Not m_OpacityMap Is Nothing Then
					Return m_OpacityMap.Intensity < 1
				Else
					Return False
				End If
			End Get
		End Property

		<Browsable(False)> _
		Public ReadOnly Property Instances() As List(Of IHasMaterial)
			Get
				Return m_Instances
			End Get
		End Property

		'Diese Eigenschaft (flach oder 2 Seitig)
		Public Property BackfaceCulling() As Boolean
			Get
				Return m_BackfaceCulling
			End Get
			Set(ByVal value As Boolean)
				m_BackfaceCulling = value
			End Set
		End Property

		Friend Sub RaiseEvent_onChangeMap(ByVal map As BaseMap)

			RaiseEvent onChangeMap(map)

		End Sub

		''' <summary>
		''' When the list is still empty, a real user is arriving, so the dummy is removed before
		''' the first entry is added. The number from LockPush is handed back to UnLockPush.
		''' </summary>
		Friend Sub AddInstance(ByVal v_Instance As IHasMaterial)
			Dim v_LockPush As Integer

			v_LockPush = Undo.UndoModule.g_UndoManager.LockPush()

			If m_Instances.Count = 0 Then
				RemoveDummyInstance()
			End If

			If Not m_Instances.Contains(v_Instance) Then
				m_Instances.Add(v_Instance)
			End If

			Undo.UndoModule.g_UndoManager.UnLockPush(v_LockPush)

		End Sub

		Friend Sub RemoveDummyInstance()
			Dim v_LockPush As Integer

			v_LockPush = Undo.UndoModule.g_UndoManager.LockPush()

			' The dummy is removed and disposed only when the whole path to AllInstances exists;
			' otherwise m_Dummy is kept unchanged.
			If m_Dummy IsNot Nothing AndAlso ce IsNot Nothing AndAlso ce.Parent IsNot Nothing AndAlso _
				ce.Parent.AllInstances IsNot Nothing Then

				ce.Parent.AllInstances.Remove(m_Dummy)

				If Not m_Dummy Is Nothing Then
					m_Dummy.Dispose()
				End If
				m_Dummy = Nothing
			End If

			Undo.UndoModule.g_UndoManager.UnLockPush(v_LockPush)

		End Sub

		Friend Sub RemoveInstance(ByVal v_Instance As IHasMaterial)
			Dim v_LockPush As Integer

			v_LockPush = Undo.UndoModule.g_UndoManager.LockPush()

			If m_Instances.Contains(v_Instance) Then
				m_Instances.Remove(v_Instance)
			End If

			' When the last user leaves, a new dummy takes its place so the material still has an
			' entry in the instance collection.
			If m_Instances.Count = 0 Then
				AddDummyInstance()
			End If

			Undo.UndoModule.g_UndoManager.UnLockPush(v_LockPush)

		End Sub

		''' <summary>
		''' Takes the given dummy only if none is held. m_Dummy is assigned even when the collection
		''' path is missing, but it is added and given this material only if the path exists and the
		''' collection lacks it.
		''' </summary>
		Friend Sub AddDummyInstance(ByVal v_Dummy As Instance.Dummy)
			Dim v_LockPush As Integer

			v_LockPush = Undo.UndoModule.g_UndoManager.LockPush()
			If m_Dummy Is Nothing Then

				m_Dummy = v_Dummy

				If Not ce Is Nothing AndAlso Not ce.Parent Is Nothing AndAlso _
					Not ce.Parent.AllInstances Is Nothing Then

					If Not ce.Parent.AllInstances.Contains(m_Dummy) Then
						ce.Parent.AllInstances.Add(m_Dummy, "").Material = Me
					End If

				End If

			End If

			Undo.UndoModule.g_UndoManager.UnLockPush(v_LockPush)

		End Sub

		Friend Sub AddDummyInstance()
			Dim v_LockPush As Integer

			v_LockPush = Undo.UndoModule.g_UndoManager.LockPush()

			' Creates a dummy only when none is held and the collection path exists, then links it
			' to this material as it is added.
			If m_Dummy Is Nothing AndAlso Not ce Is Nothing AndAlso Not ce.Parent Is Nothing AndAlso _
				Not ce.Parent.AllInstances Is Nothing Then

				m_Dummy = New Instance.Dummy
				ce.Parent.AllInstances.Add(m_Dummy, "").Material = Me

			End If

			Undo.UndoModule.g_UndoManager.UnLockPush(v_LockPush)

		End Sub

		''' <summary>
		''' The file type uses version 1 of the material file schema, with the shared BELSAZO.XML
		''' schema inside it.
		''' </summary>
		Public Overrides Function SetFileTypeSchema() As XML.FileType
			Dim v_Schema As XML.SchemaType
			v_Schema = New XML.SchemaType("BELSAZO.XML.Material", _
																		"Schemas/BELSAZO.XML.Material.xsd", Resources.Schemas.ResourceManager, 1, "")
			v_Schema.InnerSchemas = New List(Of XML.SchemaType)
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", _
																									"Schemas/BELSAZO.XML.xsd", Resources.Schemas.ResourceManager, 1, ""))
			Return New XML.FileType(v_Schema, "BELSAZO.Material.BaseMaterial")
		End Function

		''' <summary>
		''' Registers every readable version of the material schema, newest first. Versions 2.1 and
		''' 2.0 come from the embedded resources and add the Node.Connection.Material and
		''' Node.Connections inner schemas. Versions 1.1 and 1.0 pass no resource manager, and 1.0
		''' uses Maps v1.0 instead of v2.0.
		''' </summary>
		Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
			Dim v_Schema As XML.SchemaType

			v_Schema = New XML.SchemaType("BELSAZO.Material.BaseMaterial", _
																		"Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, _
																		2.1, "mat")
			v_Schema.InnerSchemas = New List(Of XML.SchemaType)
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
			Schemas.Add(v_Schema)

			v_Schema = New XML.SchemaType("BELSAZO.Material.BaseMaterial", _
																		"Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, _
																		2.0, "mat")
			v_Schema.InnerSchemas = New List(Of XML.SchemaType)
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
			Schemas.Add(v_Schema)

			v_Schema = New XML.SchemaType("BELSAZO.Material.BaseMaterial", _
					"Schemas/BELSAZO.Material.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat")
			v_Schema.InnerSchemas = New List(Of XML.SchemaType)
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
			Schemas.Add(v_Schema)

			v_Schema = New XML.SchemaType("BELSAZO.Material.BaseMaterial", _
					"Schemas/BELSAZO.Material.BaseMaterial.v1.0.xsd", Nothing, 1.0, "mat")
			v_Schema.InnerSchemas = New List(Of XML.SchemaType)
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
			v_Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0, ""))
			Schemas.Add(v_Schema)

		End Sub

		Public Overrides Sub GetClasses(ByVal v_colClass As Microsoft.VisualBasic.Collection)

			' The hash code key stops one material from being collected twice; its maps are
			' visited after the base classes.
			If Not v_colClass.Contains(CStr(GetHashCode)) Then

				MyBase.GetClasses(v_colClass)

				For Each v_Map As BaseMap In m_colMap
					v_Map.GetClasses(v_colClass)
				Next

			End If

		End Sub

		Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, _
												 ByVal v_MainElementPrefix As String, _
												 ByVal v_MainElementNS As String, _
												 ByVal v_XSITypeValue As String, _
												 ByVal v_XSITypePrefix As String, _
												 ByVal v_MainElementWriteClass As Boolean)

			'Wird oft Für die Zuordnung zur XML-Datei geändert
			If v_MainElementNS <> "" Then
				' A caller-supplied namespace is used as given. Otherwise the material is written
				' as a "node" element with prefix "bn" and xsi type "mt:material".
				MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, _
										v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)

			Else
				MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "mt:material", "mt", True)

			End If

		End Sub

		Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)

			MyBase.WriteAttributes(Attributes)

			Attributes.Add(New XML.Attribute("name", Me.m_Name))
			' Formatting with the English culture and lower-casing gives "true" or "false" for the
			' attribute.
			Attributes.Add(New XML.Attribute("backface_culling", _
											 Me.m_BackfaceCulling.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))

		End Sub

		Protected Overrides Sub SetWriterConnectionsTag(ByVal v_ConnectionsTag As Node.BaseNode.ConnectionsTagType)

			' A connections tag with an empty prefix is replaced by the default tag in the "mat"
			' BaseMaterial namespace.
			If v_ConnectionsTag.Prefix <> "" Then
				m_ConnectionsTag = v_ConnectionsTag
			Else
				MyBase.SetWriterConnectionsTag(New Node.BaseNode.ConnectionsTagType("mat", "BELSAZO.Material.BaseMaterial"))
			End If

		End Sub

		'The maps are written after the inherited elements.
		Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)

			MyBase.WriteXml_NextSibling(writer)

			' The maps element is written after the inherited elements and carries the xsi type
			' "mt:maps".
			writer.WriteStartElement("maps", "BELSAZO.Material.BaseMaterial")
			writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "mt:maps")

			m_colMap.WriteXml(writer)

			writer.WriteEndElement()

		End Sub

		Public Overloads Overrides Sub GetNodes(ByVal NodeList As Microsoft.VisualBasic.Collection, Optional ByVal bJumpItSelf As Boolean = False)

			' The caller's bJumpItSelf is not used: the base always gets False and each map gets
			' True.
			MyBase.GetNodes(NodeList, False)

			For Each v_Map As BaseMap In m_colMap
				v_Map.GetNodes(NodeList, True)
			Next

		End Sub

		Public Shadows Function Load(ByVal v_FileName As String) As BaseMaterial
			' Hides the base Load so callers get a BaseMaterial back.
			Return MyBase.Load(v_FileName, True)
		End Function

		Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
			MyBase.SetReaderMainTag(v_MainElementTag)
		End Sub

		Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)

			MyBase.ReadXml_NextSibling(LocalName, reader)

			If LocalName = "maps" Then
				' A subtree reader limits m_colMap to the "maps" element, so it cannot read past
				' it into sibling elements.
				m_colMap.ReadXml(reader.ReadSubtree)
			End If

		End Sub

		Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
			Dim v_Attribute As String

			MyBase.ReadAttributes(Attributes)

			If Not Attributes.Contains("backface_culling") Then
				v_Attribute = Attributes.Read("backface_culling", False)
				If Not v_Attribute Is Nothing Then
					' Boolean.Parse accepts "true" and "false" in any letter case and throws
					' FormatException on other text.
					Me.m_BackfaceCulling = System.Boolean.Parse(v_Attribute)
				End If
			End If

		End Sub

	End Class

	''' <summary>
	''' Converting to String gives the material's Name, or "(none)" for any other value, including
	''' Nothing, since TypeOf Nothing is False. Other destination types go to the base converter,
	''' although CanConvertTo answers True for every type.
	''' </summary>
	Friend Class MaterialConverter
		Inherits TypeConverter

		Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
											ByVal culture As System.Globalization.CultureInfo, _
											ByVal value As Object, _
											ByVal destinationType As System.Type) As Object
			Dim v_Material As BaseMaterial

			If destinationType Is GetType(System.String) Then

				If TypeOf (value) Is BaseMaterial Then

					v_Material = CType(value, BaseMaterial)
					If (Not v_Material Is Nothing) Then

						Return v_Material.Name
					Else
						Return "(none)"
					End If
				Else
					Return "(none)"
				End If

			End If

			Return MyBase.ConvertTo(context, culture, value, destinationType)

		End Function

		Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
			Return True
		End Function 'CanConvertTo

	End Class 'MaterialConverter


	''' <summary>
	''' Lets a property grid pick a material through a modal ElementDialog.
	''' </summary>
	Public Class MaterialEditor
		Inherits System.Drawing.Design.UITypeEditor

		Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
			Return System.Drawing.Design.UITypeEditorEditStyle.Modal
		End Function

		Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
			' The dialog lists BaseMaterial by default; a NewMaterial context switches it to
			' NewMaterial.
			Dim v_Type As System.Type = GetType(BaseMaterial)
			Dim v_Scene As Scene = Nothing
			Dim v_Dialog As ElementDialog
			Dim v_Material As BaseMaterial
			Dim v_Added As Boolean
			Dim v_Elements As BaseElements

			Dim v_edSvc As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), IWindowsFormsEditorService)
			If Not v_edSvc Is Nothing Then
				' Display a form.

				If TypeOf (context.Instance) Is BELSAZO.Shape.MeshGroup Then
					' The scene comes from the MeshGroup directly; for a BaseInstance or a
					' NewMaterial it comes from the parent collection's parent, when there is one.
					' Any other context type throws.
					v_Scene = DirectCast(context.Instance, BELSAZO.Shape.MeshGroup).GetScene()

				ElseIf TypeOf (context.Instance) Is BaseInstance Then

					v_Elements = DirectCast(context.Instance, BaseInstance).Parent
					If Not v_Elements Is Nothing Then
						v_Scene = v_Elements.Parent
					End If

				ElseIf TypeOf (context.Instance) Is NewMaterial Then
					v_Type = GetType(NewMaterial)
					v_Elements = DirectCast(context.Instance, NewMaterial).Parent
					If Not v_Elements Is Nothing Then
						v_Scene = v_Elements.Parent
					End If

				Else
					Throw New System.Exception("Instance of wrong type!")
				End If

				' Without a scene the dialog lists only the libraries and files.
				v_Dialog = New ElementDialog("Material", v_Type, v_Type, If(v_Scene Is Nothing, Nothing, v_Scene.Materials), False, ElementDialog.DialogType.Full, Nothing)
				v_Dialog.ShowDialog()

				' ReturnElement is read before Dispose, and it is Nothing when nothing was chosen.
				v_Material = v_Dialog.ReturnElement
				v_Dialog.Dispose()

				If Not v_Material Is Nothing Then

					If Not v_Scene Is Nothing Then

						v_Added = False
						' The chosen material is added to the scene's materials only when the =
						' comparison matches none of them, so a picked library material joins the
						' scene once.
						For Each v_Material2 As BaseMaterial In v_Scene.Materials
							If v_Material2 = v_Material Then
								v_Added = True
								Exit For
							End If
						Next

						If Not v_Added Then
							v_Scene.Materials.Add(v_Material, "")
						End If

					End If

					Return v_Material

				End If

			End If

			' With no editor service, or with nothing chosen, the property keeps its old value.
			Return value

		End Function

	End Class

End Namespace
