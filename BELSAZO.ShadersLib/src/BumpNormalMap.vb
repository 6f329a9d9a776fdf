' Builds a bump shader node that turns a normal-map bitmap into a perturbed surface normal. The
' constructor wires a fixed chain of internal subnodes, each with CanSave off. Ray point and ray
' normal feed object-space converters, and one of those is linked into XYZ2UV, whose 2D
' coordinates drive the Bitmap node. GetElaboration pulls the sampled color through a private
' connection, decodes it into a vector and combines it with the render session's normal. The
' MappingVector and MappingType setters must relink XYZ2UV's input. Persistence writes the
' subnodes' attributes into the same collection as this node's own.
Imports BELSAZO.Element
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Color

Public Class BumpNormalMap
	Inherits NPoint3D

#Region "Declarations"

	''' <summary>
	''' Chooses which vector drives the UV projection: Normal links the object-space ray normal,
	''' while Point links the ray point in object or texture-object space.
	''' </summary>
	Public Enum MappingVectorEnum
		Normal = 0
		Point = 1
	End Enum

	''' <summary>
	''' When True, GetElaboration negates its result; Initialize and ReadAttributes assign it
	''' directly, so only the Invert setter raises onChanged.
	''' </summary>
	Protected m_bInvert As Boolean

#End Region

#Region "Node"

	''' <summary>
	''' Registered by the constructor as the "Point3D" output in place of the inherited "Color"
	''' output.
	''' </summary>
	Public ReadOnly Out_Point3D As BELSAZO.Node.Connection.Point3D
	Public ReadOnly NodeBitmap As BELSAZO.Node.Bitmap
	Public ReadOnly NodeXYZ2UV As XYZ2UV
	Public ReadOnly NodeP3DToTextureObjSpace As P3DToTextureObjSpace
	Public ReadOnly NodeP3DToObjSpace As P3DToObjSpace
	Public ReadOnly NodeRayPoint As RayPoint
	Public ReadOnly NodeNormalToObjSpace As NormalToObjSpace
	Public ReadOnly NodeRayNormal As RayNormal

	Private m_MappingVector As MappingVectorEnum
	''' <summary>
	''' Private color connection linked to NodeBitmap.Out_Color, so GetElaboration can pull the
	''' sampled texel without exposing it as an output.
	''' </summary>
	Private m_AppoColor As BELSAZO.Node.Connection.Color

#End Region

#Region "Properties"

	Public Overridable Property MappingVector As MappingVectorEnum
		Get
			Return m_MappingVector
		End Get
		Set(value As MappingVectorEnum)
			m_MappingVector = value
			' Normal mode ignores MappingType. Point mode uses texture-object space for Box,
			' Cylindrical and Spherical, and plain object space for any other mapping; for example
			' Point with Spherical links NodeP3DToTextureObjSpace.Out_P.
			Select Case m_MappingVector
				Case MappingVectorEnum.Normal
					NodeXYZ2UV.In_Point3D.LinkedConnection = NodeNormalToObjSpace.Out_N
				Case MappingVectorEnum.Point
					If NodeXYZ2UV.MappingType = XYZ2UV.MappingEnum.Box Or _
						NodeXYZ2UV.MappingType = XYZ2UV.MappingEnum.Cylindrical Or _
						NodeXYZ2UV.MappingType = XYZ2UV.MappingEnum.Spherical Then
						NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
					Else
						NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
					End If
			End Select
		End Set
	End Property

	Public Overridable Property MappingType As XYZ2UV.MappingEnum
		Get
			Return NodeXYZ2UV.MappingType
		End Get
		Set(value As XYZ2UV.MappingEnum)
			NodeXYZ2UV.MappingType = value

			' Repeats the Point-mode branching so the link follows a mapping change made after the
			' vector was chosen; in Normal mode the link stays on the object-space normal.
			If m_MappingVector = MappingVectorEnum.Point Then
				If NodeXYZ2UV.MappingType = XYZ2UV.MappingEnum.Box Or _
					NodeXYZ2UV.MappingType = XYZ2UV.MappingEnum.Cylindrical Or _
					NodeXYZ2UV.MappingType = XYZ2UV.MappingEnum.Spherical Then
					NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
				Else
					NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Flip, Pattern and the bitmap properties below only forward to subnodes; any onChanged those
	''' subnodes raise reaches listeners through Delegate_OnChanged.
	''' </summary>
	Public Overridable Property Flip As Flag3D
		Get
			Return NodeXYZ2UV.Flip
		End Get
		Set(value As Flag3D)
			NodeXYZ2UV.Flip = value
		End Set
	End Property

	Public Overridable Property Pattern As PointF2D
		Get
			Return NodeXYZ2UV.Pattern
		End Get
		Set(value As PointF2D)
			NodeXYZ2UV.Pattern = value
		End Set
	End Property

	Public Property Bifilter As Boolean
		Get
			Return NodeBitmap.Bifilter
		End Get
		Set(value As Boolean)
			NodeBitmap.Bifilter = value
		End Set
	End Property

	Public Property Exposure As Single
		Get
			Return NodeBitmap.Exposure
		End Get
		Set(value As Single)
			NodeBitmap.Exposure = value
		End Set
	End Property

	Public Property Gamma As Single
		Get
			Return NodeBitmap.Gamma
		End Get
		Set(value As Single)
			NodeBitmap.Gamma = value
		End Set
	End Property

	''' <summary>
	''' Makes property grids use FileNameEditorBMP to pick the bitmap file.
	''' </summary>
	<System.ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorBMP), GetType(System.Drawing.Design.UITypeEditor))>
	Public Property FileName As String
		Get
			Return NodeBitmap.FileName
		End Get
		Set(value As String)
			NodeBitmap.FileName = value
		End Set
	End Property

	Public Property Invert As Boolean
		Get
			Return m_bInvert
		End Get
		Set(value As Boolean)
			' Raises onChanged only on an actual change, so reassigning the same value is silent.
			If m_bInvert <> value Then
				m_bInvert = value
				RaiseEvent_onChanged()
			End If
		End Set
	End Property

#End Region

	''' <summary>
	''' Subnodes are created in dependency order, so each LinkedConnection target exists before it
	''' is linked.
	''' </summary>
	Public Sub New()
		Me.m_FileInfo = My.Resources.Messages.FileInfo

		NodeRayNormal = New RayNormal
		NodeRayNormal.CanSave = False
		NodeRayNormal.Invert = True

		NodeNormalToObjSpace = New NormalToObjSpace
		NodeNormalToObjSpace.CanSave = False
		NodeNormalToObjSpace.In_N.LinkedConnection = NodeRayNormal.Out_N

		NodeRayPoint = New RayPoint
		NodeRayPoint.CanSave = False

		NodeP3DToObjSpace = New P3DToObjSpace
		NodeP3DToObjSpace.CanSave = False
		' Both point converters read the same RayPoint output, so switching MappingVector only
		' needs to relink XYZ2UV.
		NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P

		NodeP3DToTextureObjSpace = New P3DToTextureObjSpace
		NodeP3DToTextureObjSpace.CanSave = False
		NodeP3DToTextureObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P

		NodeXYZ2UV = New XYZ2UV
		NodeXYZ2UV.CanSave = False
		' Only XYZ2UV and Bitmap get change handlers; the ray and converter nodes have no
		' user-facing settings here.
		AddHandler NodeXYZ2UV.onChanged, AddressOf Delegate_OnChanged

		NodeBitmap = New BELSAZO.Node.Bitmap
		NodeBitmap.CanSave = False
		NodeBitmap.In_Point.LinkedConnection = NodeXYZ2UV.Out_PointF2D
		AddHandler NodeBitmap.onChanged, AddressOf Delegate_OnChanged

		m_AppoColor = New BELSAZO.Node.Connection.Color(Me)
		m_AppoColor.LinkedConnection = NodeBitmap.Out_Color

		Out_Point3D = New BELSAZO.Node.Connection.Point3D(Me)
		' Adds the Point3D output, then removes the base class's "Color" output so the node
		' exposes a vector rather than a color.
		m_colOutConnection.Add(Out_Point3D, "Point3D", False)
		m_colOutConnection.Remove("Color")

		' Must run last because the MappingVector setter dereferences NodeXYZ2UV and the converter
		' nodes.
		Initialize()
	End Sub

#Region "Initialize-Clear-Dispose"

	''' <summary>
	''' Resets the name, sets Point mode (which relinks XYZ2UV for the current MappingType) and
	''' clears invert; failures are wrapped in the project's Exception type.
	''' </summary>
	Private Sub Initialize()
		Try
			m_Name = "BumpNormalMap"
			Me.MappingVector = MappingVectorEnum.Point

			m_bInvert = False
		Catch ex As System.Exception
			Throw New Exception.Exception(ex)
		End Try
	End Sub

	''' <summary>
	''' Base state is cleared first, then Initialize; Clear itself does not reset mapping type,
	''' flip, pattern or bitmap settings.
	''' </summary>
	Public Overridable Sub Clear()
		Try
			MyBase.Clear()
			Initialize()
		Catch ex As System.Exception
			Throw New Exception.Exception(ex)
		End Try
	End Sub

	''' <summary>
	''' Subnodes and connections are disposed only on the first call with disposing True; the base
	''' Dispose runs on every call.
	''' </summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If Not m_Disposed Then
			If disposing Then
				NodeBitmap.Dispose()
				NodeXYZ2UV.Dispose()
				NodeP3DToTextureObjSpace.Dispose()
				NodeNormalToObjSpace.Dispose()
				NodeP3DToObjSpace.Dispose()
				NodeRayPoint.Dispose()
				NodeRayNormal.Dispose()

				Out_Point3D.Dispose()

				m_AppoColor.Dispose()
			End If
		End If

		MyBase.Dispose(disposing)
		m_Disposed = True
	End Sub

#End Region

#Region "GetElaboration"

	Public Overrides Function GetElaboration(ByVal parameter As BELSAZO.Node.Connection.ConnectionParameter) As Point3D
		Dim v_Color As ColorF
		' Reading this connection evaluates the whole chain, so the bitmap is sampled before the
		' session checks below.
		v_Color = m_AppoColor.GetValue(parameter)

		' Maps each channel from 0..1 to -1..1; the neutral color (0.5, 0.5, 1) gives (0, 0, 1).
		Dim v_Normal As New Point3D((v_Color.R * 2) - 1, (v_Color.G * 2) - 1, (v_Color.B * 2) - 1)
		v_Normal.Normalize()

		' The parameter must be a RenderSession or Nothing; Nothing, or a session without an
		' Instance, yields Point3D.Zero.
		Dim v_RenderSession As RenderSession = CType(parameter, RenderSession)
		If v_RenderSession Is Nothing Then
			Return Point3D.Zero
		End If

		If v_RenderSession.Instance Is Nothing Then
			Return Point3D.Zero
		End If

		Dim v_Nold As Point3D = v_RenderSession.NOld
		v_Nold.Normalize()

		' The session normal is normalized before the instance maps it back to its origin normal.
		Dim norm As Point3D = v_RenderSession.Instance.Get_OriginNormal(v_Nold)

		' A u vector from the origin normal and the product with Point3D's * operator give
		' v_vector, which is then moved to object space.
		Dim u_vector As Point3D = Point3D.Get_UVector(norm, 0)
		Dim v_vector As Point3D
		v_vector = norm * u_vector

		'Translate normal in object space
		v_vector = v_RenderSession.Instance.Get_TransformNormal(v_vector)

		Dim m_Normal As Point3D
		' Only the decoded X and Y are used: X weights v_Nold * v_vector and Y subtracts v_vector.
		' The decoded Z does not enter the result.
		m_Normal = v_Nold * v_vector * v_Normal.X - v_vector * v_Normal.Y

		If m_bInvert Then
			m_Normal = -m_Normal
		End If

		Return m_Normal
	End Function

#End Region

#Region "WriteLoad"

	''' <summary>
	''' Registers four versions of this node's schema, newest first: 1.4, 1.3, 1.1 and 1.0. Each has
	''' the same Element, BaseNode and Connections inner schemas, plus a SurfaceBitmap schema at
	''' 1.3, 1.3, 1.2 and 1.1. Versions 1.1 and 1.0 load from the core BELSAZO resources rather than
	''' ShadersLib.
	''' </summary>
	Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
		Dim v_SchemaType As XML.SchemaType

		v_SchemaType = New XML.SchemaType("BELSAZO.ShadersLib.BumpNormalMap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.BumpNormalMap.v1.4.xsd", _
			Resources.Schemas.ResourceManager, _
			1.4, _
			"")
		v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", _
			"Schemas/BELSAZO.Element.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", _
			"Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			"bn"))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", _
			"Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.3.xsd", _
			Global.BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, _
			1.3, _
			"sb"))
		Schemas.Add(v_SchemaType)

		v_SchemaType = New XML.SchemaType("BELSAZO.ShadersLib.BumpNormalMap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.BumpNormalMap.v1.3.xsd", _
			Resources.Schemas.ResourceManager, _
			1.3, _
			"")
		v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", _
			"Schemas/BELSAZO.Element.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", _
			"Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			"bn"))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", _
			"Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.3.xsd", _
			Global.BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, _
			1.3, _
			"sb"))
		Schemas.Add(v_SchemaType)

		v_SchemaType = New XML.SchemaType("BELSAZO.ShadersLib.BumpNormalMap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.BumpNormalMap.v1.1.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1.1, _
			"")
		v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", _
			"Schemas/BELSAZO.Element.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", _
			"Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			"bn"))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", _
			"Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.2.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1.2, _
			"sb"))
		Schemas.Add(v_SchemaType)

		v_SchemaType = New XML.SchemaType("BELSAZO.ShadersLib.BumpNormalMap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.BumpNormalMap.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			"")
		v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", _
			"Schemas/BELSAZO.Element.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", _
			"Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			"bn"))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", _
			"Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1, _
			""))
		v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", _
			"PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.1.xsd", _
			Global.BELSAZO.Resources.Schemas.ResourceManager, _
			1.1, _
			"sb"))
		Schemas.Add(v_SchemaType)
	End Sub

	Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
		' Ignores the passed values and always writes the main element as "node" with prefix "bn"
		' and type value "nt:surfacebmp".
		MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:surfacebmp", "nt", True)
	End Sub

	''' <summary>
	''' Bitmap, XYZ2UV, this node and the base all write into one collection, so their attribute
	''' names must not collide.
	''' </summary>
	Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
		NodeBitmap.WriteAttributes(Attributes)

		NodeXYZ2UV.WriteAttributes(Attributes)

		Try
			If Not IsNothing(MappingVector) Then
				Attributes.Add(New XML.Attribute("mappingvector", m_MappingVector.ToString))
			End If
		Catch ex As NotSupportedException
		End Try

		'Invert
		Attributes.Add(New XML.Attribute("invert", m_bInvert.ToString(File.FileManager.EngCultureInfo).ToLower))

		MyBase.WriteAttributes(Attributes)
	End Sub

	''' <summary>
	''' Reads in the same order as WriteAttributes.
	''' </summary>
	Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
		NodeBitmap.ReadAttributes(Attributes)

		NodeXYZ2UV.ReadAttributes(Attributes)

		'Map Vector
		Dim v_value As String
		v_value = Attributes.Read("mappingvector", False)
		If Not v_value Is Nothing Then
			' Enum.Parse accepts the names ToString wrote ("Normal", "Point") and throws on any
			' other text. Going through the property relinks XYZ2UV using the MappingType already
			' read above.
			Me.MappingVector = [Enum].Parse(GetType(MappingVectorEnum), v_value)
		End If

		'Invert
		If Not Attributes.Contains("invert") Then
			v_value = Attributes.Read("invert", False)
			If Not v_value Is Nothing Then
				m_bInvert = Boolean.Parse(v_value)
			End If
		End If

		MyBase.ReadAttributes(Attributes)
	End Sub

#End Region

	''' <summary>
	''' Relays a subnode's onChanged as this node's own event.
	''' </summary>
	Private Sub Delegate_OnChanged()
		RaiseEvent_onChanged()
	End Sub

End Class
