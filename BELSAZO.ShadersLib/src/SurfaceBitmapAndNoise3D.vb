' Defines two shader nodes, each wrapping a private chain of library nodes and returning that
' chain's color through a private connection in GetElaboration. SurfaceBitmap takes either the
' inverted ray normal or the ray point, converts it to object or texture-object space, maps it to
' 2D with XYZ2UV and samples a bitmap there; MappingVector and MappingType together decide which
' 3D value feeds XYZ2UV. SurfaceNoise3D feeds the object-space ray point into a 3D noise node and
' turns its single value into a color, exposing the noise pattern input as its own. Both forward
' their inner nodes' change events and write those nodes' settings as part of their own XML
' attributes.
#Region " BELSAZO.ShadersLib "
''' <summary>
''' Most of its properties simply delegate to NodeXYZ2UV or NodeBitmap, so the values live in the
''' inner nodes and this class keeps only the mapping-vector choice.
''' </summary>
Public Class SurfaceBitmap
	Inherits Global.BELSAZO.Node.NColorF
	Implements Global.BELSAZO.Node.iBitmap

	#Region " DECLARATIONS "
	Public ReadOnly Out_Color As Global.BELSAZO.Node.Connection.Color
	''' <summary>
	''' Public ReadOnly fields: callers can reach and configure the inner nodes directly, but cannot
	''' replace them.
	''' </summary>
	Public ReadOnly NodeBitmap As Global.BELSAZO.Node.Bitmap
	Public ReadOnly NodeXYZ2UV As Global.BELSAZO.Node.XYZ2UV
	Public ReadOnly NodeP3DToTextureObjSpace As Global.BELSAZO.Node.P3DToTextureObjSpace
	Public ReadOnly NodeP3DToObjSpace As Global.BELSAZO.Node.P3DToObjSpace
	Public ReadOnly NodeRayPoint As Global.BELSAZO.Node.RayPoint
	Public ReadOnly NodeNormalToObjSpace As Global.BELSAZO.Node.NormalToObjSpace
	Public ReadOnly NodeRayNormal As Global.BELSAZO.Node.RayNormal

	''' <summary>
	''' Written only through the MappingVector property, whose setter keeps the XYZ2UV input link in
	''' step with this value.
	''' </summary>
	Private m_MappingVector As MappingVectorEnum
	Private m_AppoColor As Global.BELSAZO.Node.Connection.Color

	''' <summary>
	''' Persisted by name through ToString and Enum.Parse, so renaming a member changes the saved
	''' attribute text.
	''' </summary>
	Public Enum MappingVectorEnum As Integer
		Normal = 0
		Point = 1
	End Enum
	#End Region

	#Region " CONSTRUCTOR "
	Public Sub New()
		MyBase.New()

		m_FileInfo = My.Resources.Messages.FileInfo   ' Set the version

		NodeRayNormal = New Global.BELSAZO.Node.RayNormal()
		NodeRayNormal.CanSave = False
		' The normal is inverted at its source, before any object-space conversion.
		NodeRayNormal.Invert = True

		NodeNormalToObjSpace = New Global.BELSAZO.Node.NormalToObjSpace()
		NodeNormalToObjSpace.CanSave = False
		NodeNormalToObjSpace.In_N.LinkedConnection = NodeRayNormal.Out_N

		NodeRayPoint = New Global.BELSAZO.Node.RayPoint()
		NodeRayPoint.CanSave = False
		NodeP3DToObjSpace = New Global.BELSAZO.Node.P3DToObjSpace()
		NodeP3DToObjSpace.CanSave = False
		' Both object-space and texture-object-space conversions read the same ray point; at most
		' one of them is linked to XYZ2UV at a time.
		NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P
		NodeP3DToTextureObjSpace = New Global.BELSAZO.Node.P3DToTextureObjSpace()
		NodeP3DToTextureObjSpace.CanSave = False
		NodeP3DToTextureObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P

		NodeXYZ2UV = New Global.BELSAZO.Node.XYZ2UV()
		NodeXYZ2UV.CanSave = False
		' Changes on XYZ2UV or the bitmap are relayed as this node's own onChanged event through
		' Delegate_OnChanged.
		AddHandler NodeXYZ2UV.onChanged, AddressOf Delegate_OnChanged

		NodeBitmap = New Global.BELSAZO.Node.Bitmap()
		NodeBitmap.CanSave = False
		' The bitmap is sampled at the 2D point XYZ2UV computes; XYZ2UV's own 3D input is left
		' unlinked until Initialize sets MappingVector.
		NodeBitmap.In_Point.LinkedConnection = NodeXYZ2UV.Out_PointF2D
		AddHandler NodeBitmap.onChanged, AddressOf Delegate_OnChanged

		m_AppoColor = New Global.BELSAZO.Node.Connection.Color(Me)
		m_AppoColor.LinkedConnection = NodeBitmap.Out_Color
		Out_Color = New Global.BELSAZO.Node.Connection.Color(Me)
		m_colOutConnection.Add(Out_Color, "Color", False)

		' Initialize performs the first wiring of NodeXYZ2UV.In_Point3D, so it must run after
		' every inner node exists.
		Initialize()
	End Sub
	#End Region

	#Region " INITIALIZE "
	Private Sub Initialize()
		Try
			m_Name = "SurfaceBitmap"
			' Goes through the property setter, not the field, so the input link is rebuilt; on
			' Clear this resets the source to the ray point.
			Me.MappingVector = MappingVectorEnum.Point
		Catch err As System.Exception
			Throw (New Exception.Exception(err))
		End Try
	End Sub
	#End Region

	#Region " CLEAR "
	Public Overridable Shadows Sub Clear()
		Try
			MyBase.Clear()
			Initialize()
		Catch err As System.Exception
			Throw (New Exception.Exception(err))
		End Try
	End Sub
	#End Region

	#Region " DISPOSE "
	''' <summary>
	''' Rilascia le risorse occupate da un oggetto
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Check to see if Dispose has already been called.
		If Not (m_Disposed) Then
			If (disposing) Then
				NodeBitmap.Dispose()
				NodeXYZ2UV.Dispose()
				NodeP3DToTextureObjSpace.Dispose()
				NodeNormalToObjSpace.Dispose()
				NodeP3DToObjSpace.Dispose()
				NodeRayPoint.Dispose()
				NodeRayNormal.Dispose()
				Me.Out_Color.Dispose()
				m_AppoColor.Dispose()
			End If
		End If

		' Now call dispose of the base class.
		MyBase.Dispose(disposing)

		m_Disposed = True
	End Sub
	#End Region

	#Region " PROPERTIES "
	Public Overridable Property MappingVector() As MappingVectorEnum
		Get
			Return m_MappingVector
		End Get
		Set(ByVal Value As MappingVectorEnum)
			' Store first, then rewire. Example: Point with mapping type 2 links the
			' texture-object-space point; Point with mapping type 0 links the object-space point;
			' Normal links the object-space normal whatever the mapping type.
			m_MappingVector = Value
			Select Case m_MappingVector
				Case MappingVectorEnum.Normal
					NodeXYZ2UV.In_Point3D.LinkedConnection = NodeNormalToObjSpace.Out_N
				Case MappingVectorEnum.Point
					' Mapping types 1, 2 and 4 take the texture-object-space point; every other
					' type takes the object-space point. The same test appears in the MappingType
					' setter, so both must change together.
					If NodeXYZ2UV.MappingType = CType(1, Global.BELSAZO.Node.XYZ2UV.MappingEnum) Or NodeXYZ2UV.MappingType = CType(2, Global.BELSAZO.Node.XYZ2UV.MappingEnum) Or NodeXYZ2UV.MappingType = CType(4, Global.BELSAZO.Node.XYZ2UV.MappingEnum) Then
						NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
					Else
						NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
					End If
			End Select
		End Set
	End Property

	Public Overridable Property MappingType() As Global.BELSAZO.Node.XYZ2UV.MappingEnum
		Get
			Return NodeXYZ2UV.MappingType
		End Get
		Set(ByVal Value As Global.BELSAZO.Node.XYZ2UV.MappingEnum)
			' The new type is stored on XYZ2UV before the test below reads it back.
			NodeXYZ2UV.MappingType = Value
			' In Normal mode the normal link stays as it is, since the mapping type does not
			' affect that choice.
			If m_MappingVector = MappingVectorEnum.Point Then
				If NodeXYZ2UV.MappingType = CType(1, Global.BELSAZO.Node.XYZ2UV.MappingEnum) Or NodeXYZ2UV.MappingType = CType(2, Global.BELSAZO.Node.XYZ2UV.MappingEnum) Or NodeXYZ2UV.MappingType = CType(4, Global.BELSAZO.Node.XYZ2UV.MappingEnum) Then
					NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
				Else
					NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Flip, Pattern and Rotation forward to NodeXYZ2UV with no copy kept here.
	''' </summary>
	Public Overridable Property Flip() As Flag3D
		Get
			Return NodeXYZ2UV.Flip
		End Get
		Set(ByVal Value As Flag3D)
			NodeXYZ2UV.Flip = Value
		End Set
	End Property

	Public Overridable Property Pattern() As PointF2D
		Get
			Return NodeXYZ2UV.Pattern
		End Get
		Set(ByVal Value As PointF2D)
			NodeXYZ2UV.Pattern = Value
		End Set
	End Property

	''' <summary>
	''' The iBitmap members forward to NodeBitmap, so this node can be used wherever an iBitmap is
	''' expected.
	''' </summary>
	Public Property Bifilter() As Boolean Implements Global.BELSAZO.Node.iBitmap.Bifilter
		Get
			Return NodeBitmap.Bifilter
		End Get
		Set(ByVal Value As Boolean)
			NodeBitmap.Bifilter = Value
		End Set
	End Property

	Public Property Exposure() As Single Implements Global.BELSAZO.Node.iBitmap.Exposure
		Get
			Return NodeBitmap.Exposure
		End Get
		Set(ByVal Value As Single)
			NodeBitmap.Exposure = Value
		End Set
	End Property

	Public Property Gamma() As Single Implements Global.BELSAZO.Node.iBitmap.Gamma
		Get
			Return NodeBitmap.Gamma
		End Get
		Set(ByVal Value As Single)
			NodeBitmap.Gamma = Value
		End Set
	End Property

	''' <summary>
	''' Gives the property grid a file-picker editor for this property.
	''' </summary>
	<ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorBMP), GetType(System.Drawing.Design.UITypeEditor))> _
	Public Property FileName() As String Implements Global.BELSAZO.Node.iBitmap.FileName
		Get
			Return NodeBitmap.FileName
		End Get
		Set(ByVal Value As String)
			NodeBitmap.FileName = Value
		End Set
	End Property

	Public Overridable Property Rotation() As Point3D
		Get
			Return NodeXYZ2UV.Rotation
		End Get
		Set(ByVal Value As Point3D)
			NodeXYZ2UV.Rotation = Value
		End Set
	End Property

	''' <summary>
	''' Image and Size are read-only views of whatever NodeBitmap currently holds.
	''' </summary>
	Public ReadOnly Property Image() As Global.BELSAZO.Drawing.ImageBase Implements Global.BELSAZO.Node.iBitmap.Image
		Get
			Return NodeBitmap.Image
		End Get
	End Property

	Public ReadOnly Property Size() As System.Drawing.Size Implements Global.BELSAZO.Node.iBitmap.Size
		Get
			Return NodeBitmap.Size
		End Get
	End Property
	#End Region

	#Region " PUBLIC METHODS "
	Public Overrides Function GetElaboration(ByVal parameter As Global.BELSAZO.Node.Connection.ConnectionParameter) As Color.ColorF
		Return (m_AppoColor.getValue(parameter))
	End Function
	#End Region

	#Region " METHODS: XML "
	Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
		Dim aType As XML.SchemaType

		' Registers three versions of the same type, 1.3, 1.2 and 1.1; only 1.3 loads its file
		' through the ShadersLib resource manager, the older two through the shared BELSAZO one.
		' The base-node inner schema carries the "bn" prefix in each.
		aType = New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.3.xsd", ShadersLib.Resources.Schemas.ResourceManager, 1.3, "")
		aType.InnerSchemas = New List(Of XML.SchemaType)
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		Schemas.Add(aType)

		aType = New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.2.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.2, "")
		aType.InnerSchemas = New List(Of XML.SchemaType)
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		Schemas.Add(aType)

		aType = New XML.SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.1.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.1, "")
		aType.InnerSchemas = New List(Of XML.SchemaType)
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		Schemas.Add(aType)
	End Sub

	Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
		' Ignores the arguments it receives and always passes the same main tag, prefix, namespace
		' and xsi type to the base.
		MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:surfacebmp", "nt", True)
	End Sub


	''' <summary>
	''' Bitmap and mapping settings go into the same attribute collection as this node's own, so the
	''' saved node is flat rather than nested.
	''' </summary>
	Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
		NodeBitmap.WriteAttributes(Attributes)
		NodeXYZ2UV.WriteAttributes(Attributes)

		Try
			' Written by enum name, for example "Point"; NotSupportedException from adding it is
			' swallowed and the write continues.
			If Not IsNothing(Me.MappingVector) Then Attributes.Add(New XML.Attribute("mappingvector", m_MappingVector.ToString))
		Catch ex As NotSupportedException
		End Try

		MyBase.WriteAttributes(Attributes)
	End Sub

	''' <summary>
	''' Inner nodes are read first, so XYZ2UV's mapping type is already loaded when the
	''' MappingVector setter below picks the 3D source from it.
	''' </summary>
	Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
		NodeBitmap.ReadAttributes(Attributes)
		NodeXYZ2UV.ReadAttributes(Attributes)

		Dim myVal As String = Attributes.Read("mappingvector", False)
		' With no "mappingvector" attribute the current value is kept; a name that is not a member
		' makes Enum.Parse throw, and that is not caught here.
		If myVal IsNot Nothing Then Me.MappingVector = System.Enum.Parse(GetType(SurfaceBitmap.MappingVectorEnum), myVal)


		MyBase.ReadAttributes(Attributes)
	End Sub
	#End Region

	#Region " PRIVATE METHODS "
	''' <summary>
	''' Handler for both inner onChanged events; raises this node's own change notification.
	''' </summary>
	Private Sub Delegate_OnChanged()
		RaiseEvent_onChanged()
	End Sub
	#End Region

End Class

''' <summary>
''' The noise's single value is turned into a color by SingleToColor, and that color is what
''' GetElaboration returns.
''' </summary>
Public Class SurfaceNoise3D
	Inherits Global.BELSAZO.Node.NColorF

	#Region " DECLARATIONS "
	Public ReadOnly Out_Color As Global.BELSAZO.Node.Connection.Color
	Public ReadOnly NodeSingleToColor As Global.BELSAZO.Node.SingleToColor
	Public ReadOnly NodeNoise3D As Node.Noise3D
	Public ReadOnly NodeP3DToObjSpace As Global.BELSAZO.Node.P3DToObjSpace
	Public ReadOnly NodeRayPoint As Global.BELSAZO.Node.RayPoint

	Private m_AppoColor As Global.BELSAZO.Node.Connection.Color
	#End Region

	#Region " CONSTRUCTOR "
	Public Sub New()
		MyBase.New()

		m_FileInfo = My.Resources.Messages.FileInfo   ' Set the version

		NodeRayPoint = New Global.BELSAZO.Node.RayPoint()
		NodeRayPoint.CanSave = False
		NodeP3DToObjSpace = New Global.BELSAZO.Node.P3DToObjSpace()
		NodeP3DToObjSpace.CanSave = False
		' Chain from the source: ray point, then object space, then noise, then conversion to
		' color.
		NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P

		NodeNoise3D = New Node.Noise3D()
		NodeNoise3D.CanSave = False
		NodeNoise3D.In_P.LinkedConnection = NodeP3DToObjSpace.Out_P
		' Only the noise node's change event is forwarded; SingleToColor has no handler attached.
		AddHandler NodeNoise3D.onChanged, AddressOf Delegate_OnChanged

		NodeSingleToColor = New Global.BELSAZO.Node.SingleToColor()
		NodeSingleToColor.CanSave = False
		NodeSingleToColor.In_Single.LinkedConnection = NodeNoise3D.Out_Single
		' The inner noise node's pattern input is registered as this node's "Pattern" input, so
		' external links go straight into NodeNoise3D.
		m_colInConnection.Add(NodeNoise3D.In_Pattern, "Pattern", False)

		m_AppoColor = New Global.BELSAZO.Node.Connection.Color(Me)
		m_AppoColor.LinkedConnection = NodeSingleToColor.Out_Color
		Out_Color = New Global.BELSAZO.Node.Connection.Color(Me)
		m_colOutConnection.Add(Out_Color, "Color", False)

		' Runs after wiring; here it only sets the name, which Clear restores too.
		Initialize()
	End Sub
	#End Region

	#Region " INITIALIZE "
	Private Sub Initialize()
		Try
			m_Name = "SurfaceNoise3DShader"

		Catch err As System.Exception
			Throw (New Exception.Exception(err))
		End Try
	End Sub
	#End Region

	#Region " CLEAR "
	Public Overridable Shadows Sub Clear()
		Try
			MyBase.Clear()
			Initialize()
		Catch err As System.Exception
			Throw (New Exception.Exception(err))
		End Try
	End Sub
	#End Region

	#Region " DISPOSE "
	''' <summary>
	''' Rilascia le risorse occupate da un oggetto
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Check to see if Dispose has already been called.
		If Not (m_Disposed) Then
			If (disposing) Then
				Out_Color.Dispose()
				NodeP3DToObjSpace.Dispose()
				NodeSingleToColor.Dispose()
				NodeNoise3D.Dispose()
				NodeRayPoint.Dispose()
				m_AppoColor.Dispose()

			End If
		End If

		' Now call dispose of the base class.
		MyBase.Dispose(disposing)

		m_Disposed = True
	End Sub
	#End Region

	#Region " PROPERTIES "

	''' <summary>
	''' Hidden from the property grid by Browsable(False) but still settable from code.
	''' </summary>
	<ComponentModel.Browsable(False)> _
	Public Property Resolution() As Integer
		Get
			Return NodeNoise3D.Resolution
		End Get
		Set(ByVal Value As Integer)
			NodeNoise3D.Resolution = Value
		End Set
	End Property

	''' <summary>
	''' Seed, Type and the fractal and fBm settings all forward to NodeNoise3D and keep no copy
	''' here.
	''' </summary>
	Public Property Seed() As Integer
		Get
			Return NodeNoise3D.Seed
		End Get
		Set(ByVal Value As Integer)
			NodeNoise3D.Seed = Value
		End Set
	End Property

	Public Property Type() As Node.Noise3D.NoiseType
		Get
			Return NodeNoise3D.Type
		End Get
		Set(ByVal Value As Node.Noise3D.NoiseType)
			NodeNoise3D.Type = Value
		End Set
	End Property

	Public Property FractalValue() As Single
		Get
			Return NodeNoise3D.FractalValue
		End Get
		Set(ByVal Value As Single)
			NodeNoise3D.FractalValue = Value
		End Set
	End Property

	Public Property PowParam1() As Single
		Get
			Return NodeNoise3D.PowParam1
		End Get
		Set(ByVal Value As Single)
			NodeNoise3D.PowParam1 = Value
		End Set
	End Property

	Public Property PowParam2() As Single
		Get
			Return NodeNoise3D.PowParam2
		End Get
		Set(ByVal Value As Single)
			NodeNoise3D.PowParam2 = Value
		End Set
	End Property

	Public Property fBmOctaves() As Single
		Get
			Return NodeNoise3D.fBmOctaves
		End Get
		Set(ByVal Value As Single)
			NodeNoise3D.fBmOctaves = Value
		End Set
	End Property

	Public Property fBmLacunarity() As Single
		Get
			Return NodeNoise3D.fBmLacunarity
		End Get
		Set(ByVal Value As Single)
			NodeNoise3D.fBmLacunarity = Value
		End Set
	End Property

	Public Property fBmFractalIncrement() As Single
		Get
			Return NodeNoise3D.fBmFractalIncrement
		End Get
		Set(ByVal Value As Single)
			NodeNoise3D.fBmFractalIncrement = Value
		End Set
	End Property

	''' <summary>
	''' Listed under "Filters" in the property grid.
	''' </summary>
	<ComponentModel.Category("Filters")> _
	   Public Property Invert() As Boolean
		Get
			Return NodeNoise3D.Invert
		End Get
		Set(ByVal Value As Boolean)
			NodeNoise3D.Invert = Value
		End Set
	End Property
	#End Region

	#Region " PUBLIC METHODS "
	Public Overrides Function GetElaboration(ByVal parameter As Global.BELSAZO.Node.Connection.ConnectionParameter) As Color.ColorF
		Return (m_AppoColor.getValue(parameter))
	End Function
	#End Region

	#Region " METHODS: XML "
	Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
		Dim aType As XML.SchemaType

		' Registers a single schema, version 1.1, which adds the SingleUnit inner schema to the
		' three the other nodes use.
		aType = New XML.SchemaType("BELSAZO.ShadersLib.Noise3D", "PlugIns/Schemas/BELSAZO.ShadersLib.Noise3D.v1.1.xsd", ShadersLib.Resources.Schemas.ResourceManager, 1.1, "")
		aType.InnerSchemas = New List(Of XML.SchemaType)
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
		Schemas.Add(aType)

	End Sub

	Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
		' Writes base attributes before the noise settings, while ReadAttributes reads in the
		' opposite order, noise first.
		MyBase.WriteAttributes(Attributes)
		NodeNoise3D.WriteAttributes(Attributes)
	End Sub

	Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
		NodeNoise3D.ReadAttributes(Attributes)
		MyBase.ReadAttributes(Attributes)
	End Sub
	#End Region

	#Region " PRIVATE METHODS "
	''' <summary>
	''' Relays NodeNoise3D's onChanged as this node's own change notification.
	''' </summary>
	Private Sub Delegate_OnChanged()
		RaiseEvent_onChanged()
	End Sub
	#End Region

End Class
#End Region
