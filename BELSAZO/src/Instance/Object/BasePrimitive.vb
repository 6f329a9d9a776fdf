' Defines the abstract base for primitive objects, whose Shape can be read but never assigned
' through the property, and whose constructor drops the "Shape" input connection to match.
' SetSchemas registers the XML schema versions this type is described by, and SetWriterMainTag
' supplies a default node element whenever no namespace is given. BeforeReadXml and AfterReadXml
' bracket XML loading: the shape's auto refresh is switched off before reading and switched back
' on with a forced refresh afterwards, so the shape is brought up to date once with everything
' loaded. Option Compare Text makes = and <> string comparisons in this file ignore case.
Option Compare Text

Imports System
Imports System.Xml
Imports System.ComponentModel
Imports BELSAZO.Node
Imports BELSAZO.Shape
Imports BELSAZO.Map

Namespace Instance.Object

  ''' <summary>
  ''' Abstract; every derived primitive gets the refused Shape setter, the default "nt:primitive"
  ''' element type and the read bracketing below.
  ''' </summary>
  Public MustInherit Class BasePrimitive
    Inherits BaseObject

#Region " Construction "

    ' ***********************************************************************************
    ' Routine:  New
    ' Description: 
    '   Constructor
    ' ***********************************************************************************
    Public Sub New()
      ' The base constructor runs first, so any "Shape" entry it placed in m_colInConnection is
      ' already there when the check below runs.
      MyBase.New()

      ' Taking out the shape input connection matches the Shape setter below, which refuses
      ' assignment; the Contains test means Remove is only called for an entry that exists.
      If m_colInConnection.Contains("Shape") Then
        m_colInConnection.Remove("Shape")
      End If
    End Sub

#End Region

#Region " Instance Implementation "

    ''' <summary>
    ''' Hidden from property grids because it cannot be set; the getter still returns the shape held
    ''' by the base.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property Shape() As BaseShape
      Get
        Return MyBase.Shape
      End Get
      Set(ByVal v_Shape As BaseShape)
        ' Any assignment, including Nothing, throws NotSupportedException; code in this class
        ' reaches the shape only through MyBase.Shape.
        Throw New System.NotSupportedException()
      End Set
    End Property

    ''' <summary>
    ''' Shown in property grids under "Maps"; it returns the m_AlphaMap field directly and, being
    ''' ReadOnly, offers no setter.
    ''' </summary>
    <Browsable(True)> <Category("Maps")>
    Public Overrides ReadOnly Property AlphaMap() As Map.Single
      Get
        Return m_AlphaMap
      End Get
    End Property

#End Region

#Region " Serialization "

#Region " Schema control version "

    ''' <summary>
    ''' Appends four schema descriptions to Schemas, newest first: 1.3, 1.2, 1.1, then 1.0, keeping
    ''' whatever the list already held. Each pairs the Primitive schema with the inner schemas of
    ''' the types it builds on at matching versions; for example 1.3 uses BaseInstance 3.1 and
    ''' Object 2.3, while 1.2 uses BaseInstance 3.0 and Object 2.2.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
      Dim _Curschema As XML.SchemaType

      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3!, "obj"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
      ' Only the 1.3 and 1.2 sets include the Map.Maps schema and pass "obj" as the last argument
      ' of the Object schema; the 1.1 and 1.0 sets leave both out.
      Schemas.Add(_Curschema)

      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2!, "obj"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
      Schemas.Add(_Curschema)

      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1!, ""))
      Schemas.Add(_Curschema)

      ' The 1.0 set passes Nothing instead of the schemas resource manager for every entry, and
      ' uses BaseInstance 2.0 and Object 2.0.
      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd",Nothing , 1.0!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd",Nothing, 2.0!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd",Nothing, 2.0!, ""))
      Schemas.Add(_Curschema)

    End Sub

#End Region

#Region " XmlSerializable "

    ''' <summary>
    ''' A non-empty namespace passes all arguments through unchanged. An empty one, or Nothing,
    ''' which VB compares equal to an empty string, replaces them with the defaults below, so the
    ''' element is written as "node" in the BaseNode namespace with xsi type "nt:primitive".
    ''' </summary>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
      If v_MainElementNS <> "" Then
        MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
      Else
        ' On this path the caller's tag, prefix, xsi values and write-class flag are all dropped,
        ' not only the namespace.
        MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:primitive", "nt", True)
      End If
    End Sub

    ' ****************************************************************************++
    ' Procedure:    BeforeReadXml
    ' Description:  Deshabilitar el refresh automático del shape. Es necesario
    '               para evitar una excepcion al enlazar los mapas al cargar los archivos
    ' Parameters:   None
    ' Return:       None
    ' Creation:     11/04/2010
    ' ****************************************************************************++
    Protected Overrides Sub BeforeReadXml()
      ' Auto refresh stays off for the whole read; AfterReadXml is the only place in this class
      ' that turns it back on, so the two must stay paired.
      MyBase.Shape.AutoRefresh = False
    End Sub

    ' ****************************************************************************++
    ' Procedure:    AfterReadXml
    ' Description:  Habilitar refresco automatico del shape y forzar el evento de
    '               refrescado. Debido a que el refercado del shape se produce despues
    '               de la carga y enlazado de los mapas, estos no afectaran al shape.
    '               Se fuerza la carga de las propiedades de mapeads.
    ' Parameters:   None
    ' Return:       None
    ' Creation:     11/04/2010
    ' ****************************************************************************++
    Protected Overrides Sub AfterReadXml()
      ' Order matters: auto refresh is switched back on first, then Refresh(True) is called once,
      ' after all properties and maps of the read are in place.
      MyBase.Shape.AutoRefresh = True
      MyBase.Shape.Refresh(True)
    End Sub

#End Region

#End Region
  End Class

End Namespace
