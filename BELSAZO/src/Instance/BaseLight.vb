' Defines the abstract base for lights: a size-locked instance with a fixed light shape, no
' material, and its own intensity value and light colour. Initialize sets these defaults and is
' run both by the constructor and by Clear. Initialize also removes the Material and Shape
' connections and locks the shape to Shape.Light. The Shape and Material overrides back this up by
' rejecting any assignment. Each concrete light supplies its surface lighting through
' Get_SurfaceLight. Serialization writes the value and colour as attributes on top of the base
' attributes, and registers one schema set for each supported file version.
Namespace Instance
  ''' <summary>
  ''' Base class for lights
  ''' </summary>
  <XML.FileSchema("BELSAZO.XML.Light")> _
  Public MustInherit Class BaseLight
    Inherits SizeLocked

    ''' <summary>
    ''' Every concrete light must compute the colour it contributes for the given RenderSession;
    ''' this base class holds only the shared value and colour that such a calculation can read.
    ''' </summary>
    Friend MustOverride Function Get_SurfaceLight(ByRef r_RenderSession As RenderSession) As BELSAZO.Color.ColorF

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the Light class.
    ''' </summary>
    Public Sub New()
      ' The base instance is created with a locked size of 1.5 on each axis.
      MyBase.New(New Point3D(1.5F, 1.5F, 1.5F))
      ' Defaults live in Initialize rather than here so that Clear can restore exactly the same
      ' state.
      Initialize()
    End Sub
#End Region

#Region "Initialize"
    Private Sub Initialize()
      Try
        ' Material and Shape connections are dropped so a light cannot be wired to either; the
        ' Contains guards let Initialize run again from Clear when the entries are already gone.
        If (m_colInConnection.Contains("Material")) Then m_colInConnection.Remove("Material")
        If (m_colInConnection.Contains("Shape")) Then m_colInConnection.Remove("Shape")

        ' The light's shape is set here without a connection; the Shape property setter below
        ' throws, so within this class this is the only way a shape is assigned.
        SetShapeNoConnection(New Shape.Light, False)

        ' Sets the inherited Color reached through MyBase, which is a separate value from the
        ' light colour that Me.Color stores in m_ColorLight two statements later.
        MyBase.Color = New BELSAZO.Color.ColorF(200,200,0)

        ' By Default
        m_CanRenderScanline = False

        ' The light colour defaults to mid grey, 128 on each RGB channel, and is held in
        ' m_ColorLight.
        Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 128, 128))
        ' Default light value of 0.5, which WriteAttributes saves under "value".
        m_Value = 0.5
        ' The inherited locked scale is set to 0.75 per axis, independent of the 1.5 size given to
        ' the base constructor.
        m_sScaleLocked = New Point3D(0.75, 0.75, 0.75)

      Catch e As System.Exception
        ' Any failure during initialization surfaces as the project's Exception.Exception wrapping
        ' the original exception.
        Throw New Exception.Exception(e)
      End Try
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Clears this instance.
    ''' </summary>
    Public Overrides Sub Clear()
      Try
        ' The base is cleared first and Initialize runs after it, so the light defaults are
        ' applied last and are not overwritten by the base reset.
        MyBase.Clear()
        Initialize()
      Catch e As System.Exception
        Throw New Exception.Exception(e)
      End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If Not m_Disposed Then

      End If

      MyBase.Dispose(disposing)
      ' The flag is set only after the base has disposed, and on every call regardless of its
      ' previous value.
      m_Disposed = True
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the value of the light.
    ''' </summary>
    ''' <value>The value.</value>
    <ComponentModel.Category("Light")> _
    Public Overridable Property Value() As Single
      Get
        Return m_Value
      End Get
      Set(ByVal v_Value As Single)
        m_Value = v_Value
      End Set
    End Property
    ''' <summary>
    ''' Protected so derived lights can read the value directly without going through the
    ''' overridable property.
    ''' </summary>
    Protected m_Value As Single

    ''' <summary>
    ''' Gets or sets the color of the light.
    ''' </summary>
    ''' <value>The color of the light.</value>
    Public Property Color() As BELSAZO.Color.ColorF
      Get
        Return m_ColorLight
      End Get
      Set(ByVal v_Value As BELSAZO.Color.ColorF)
        m_ColorLight = v_Value
      End Set
    End Property
    ''' <summary>
    ''' The light's own colour, kept apart from the inherited instance colour and saved under the
    ''' "color" attribute.
    ''' </summary>
    Protected m_ColorLight As BELSAZO.Color.ColorF

#Region "Overrides"

    ''' <summary>
    ''' Hidden from the property grid; reading returns the light shape set in Initialize, and any
    ''' attempt to replace it throws NotSupportedException.
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public Overrides Property Shape() As Shape.BaseShape
      Get
        Return MyBase.Shape
      End Get
      Set(ByVal value As Shape.BaseShape)
        Throw New System.NotSupportedException
      End Set
    End Property

    ''' <summary>
    ''' A light never exposes a material: the getter always returns Nothing and the setter always
    ''' throws NotSupportedException.
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public Overrides Property Material() As Material.BaseMaterial
      Get
        Return Nothing
      End Get
      Set(ByVal value As Material.BaseMaterial)
        Throw New System.NotSupportedException
      End Set
    End Property

    ''' <summary>
    ''' Builds the file type for this class from the "BELSAZO.XML.Light" schema (the same name as
    ''' the class's FileSchema attribute), with the general BELSAZO.XML schema nested inside it.
    ''' </summary>
    Public Overrides Function SetFileTypeSchema() As XML.FileType
      Dim t_SchemaType As New XML.SchemaType("BELSAZO.XML.Light", "Schemas/BELSAZO.XML.Light.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#)
      t_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))

      Return New XML.FileType(t_SchemaType, "BELSAZO.Instance.BaseLight")
    End Function

    ''' <summary>
    ''' Appends one schema set per file version, newest first: 2.2, 2.1, 2.0, 1.0. Sets 2.2 and 2.1
    ''' differ only in the BaseInstance schema (v3.1 against v3.0). Sets 2.0 and 1.0 pass Nothing
    ''' instead of the resource manager. Set 1.0 nests only the Element and BaseInstance schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
      ' ** v 2.2
      Dim t_SchemaType As New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      Schemas.Add(t_SchemaType)

      ' ** v 2.1
      t_SchemaType = New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0#, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0#))
      Schemas.Add(t_SchemaType)

      ' ** v 2.0
      t_SchemaType = New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v2.0.xsd", Nothing, 2.0) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins"))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0#))
      Schemas.Add(t_SchemaType)

      ' ** v 1.0
      t_SchemaType = New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v1.0.xsd", Nothing, 1.0) With {.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)}
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0#))
      t_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v1.0.xsd", Nothing, 1.0, "ins"))
      Schemas.Add(t_SchemaType)
    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      MyBase.WriteAttributes(Attributes)
      ' Both numbers are written with File.FileManager.EngCultureInfo, so the text format does not
      ' depend on the machine's current culture.
      Attributes.Add(New XML.Attribute("value", m_Value.ToString(File.FileManager.EngCultureInfo)))
      Attributes.Add(New XML.Attribute("color", m_ColorLight.ToString(File.FileManager.EngCultureInfo)))
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      If Not (Attributes.Contains("value")) Then Value = Single.Parse(Attributes.Read("value", True), File.FileManager.EngCultureInfo)
      If Not (Attributes.Contains("color")) Then m_ColorLight = m_ColorLight.Parse(Attributes.Read("color", True))

      ' The base attributes are read after the light's own, which is the reverse of the order
      ' WriteAttributes uses.
      MyBase.ReadAttributes(Attributes)
    End Sub
#End Region
#End Region

  End Class
End Namespace
