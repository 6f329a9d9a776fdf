' Defines the abstract base for scattering nodes: a node holding a map collection, one outgoing
' "BRDF" connection that carries the node itself, and four evaluation members that derived classes
' supply. Both constructors and Clear run Initialize, which re-keys the node by its name, replaces
' the connection and creates or empties the map collection, so derived Initialize methods can
' count on the collection existing. Serialization appends a maps element after the base node's
' content and reads it back through a subtree reader. A property-grid converter makes the node
' expandable.
Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off

Imports BELSAZO.Element, BELSAZO.Ray
Imports System.Xml, System.Xml.Serialization
Imports BELSAZO.Color, System.ComponentModel, System.ComponentModel.TypeConverter

Namespace BRDF


    <TypeConverterAttribute(GetType(BRDFConverter)), _
    XML.FileSchema("BELSAZO.XML.BRDF")> _
       Public MustInherit Class BaseBRDF
        Inherits Node.BaseNode

#Region " Constant"

        ''' <summary>
        ''' Bit flags, so values combine with Or and are tested with And: reflection 1, transmission
        ''' 2, diffuse 4, glossy 8, specular 16. ALL_TYPES is 4+8+16 = 28, ALL_REFLECTION 29,
        ''' ALL_TRANSMISSION 30 and ALL 31, with every bit set.
        ''' </summary>
        Public Enum BxDFType As Integer
            BSDF_REFLECTION = 1 << 0
            BSDF_TRANSMISSION = 1 << 1

            BSDF_DIFFUSE = 1 << 2
            BSDF_GLOSSY = 1 << 3
            BSDF_SPECULAR = 1 << 4

            BSDF_ALL_TYPES = (BSDF_DIFFUSE Or _
               BSDF_GLOSSY Or BSDF_SPECULAR)

            BSDF_ALL_REFLECTION = (BSDF_REFLECTION Or _
               BSDF_ALL_TYPES)
            BSDF_ALL_TRANSMISSION = (BSDF_TRANSMISSION Or _
               BSDF_ALL_TYPES)

            BSDF_ALL = (BSDF_ALL_REFLECTION Or _
               BSDF_ALL_TRANSMISSION)
        End Enum
#End Region
#Region " Member"
        ''' <summary>
        ''' Maps owned by this node. The first Initialize creates the collection and later calls
        ''' only empty it, so references to it survive Clear. It is disposed with the node and
        ''' written under the maps element.
        ''' </summary>
        Protected m_colMap As Map.Maps
        ''' <summary>
        ''' Held as given to the second constructor or the property; the first constructor leaves it
        ''' Nothing.
        ''' </summary>
        Protected m_ParentNameSpace As XML.NameSpace
#End Region '/ Member
#Region " Abstract Method"
        'Abstract만 정의, Overides는 하위에서 해야 되기 때문
        MustOverride Function BRDF(ByRef r_RenderSession As RenderSession) As ColorF
        ''' <summary>
        ''' The sample call takes a 2D UV point and returns a SampleType. The BaseBRDFS, BaseBRDFD
        ''' and BaseBTDF classes route BRDF and BRDFSample to their iBRDFS members.
        ''' </summary>
        MustOverride Function BRDFSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
        MustOverride Function F(ByRef r_RenderSession As RenderSession) As ColorF
        MustOverride Function PDF(ByRef r_RenderSession As RenderSession) As Single
#End Region
#Region " Constructor"
        Public Sub New()
            MyBase.new(False)
            Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As XML.NameSpace)
            MyBase.new(False)
            m_ParentNameSpace = v_ParentNameSpace
            Initialize()
        End Sub
        ''' <summary>
        ''' Runs from both constructors and from Clear, so every step must be repeatable. The old
        ''' "BRDF" out-connection is removed before a fresh one wrapping this node is added, and the
        ''' map collection is reused rather than replaced. Any failure is rethrown wrapped in the
        ''' project's Exception.Exception.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_strKey = m_Name

                m_colOutConnection.Remove("BRDF")
                Dim v_new As New Node.Connection.BaseBRDF(Me)
                v_new.SetValue(Me)
                m_colOutConnection.Add(CType(v_new, Node.Connection.BaseConnection), "BRDF", False)

                If m_colMap Is Nothing Then
                    m_colMap = New Map.Maps
                Else
                    m_colMap.Clear()
                End If

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Base Clear runs first, then Initialize restores the BRDF connection and empties the
        ''' maps.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Maps are disposed only on explicit disposal. The base Dispose runs on every call, and
        ''' m_Disposed is set afterwards so a second call skips the map step.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If Not m_colMap Is Nothing Then m_colMap.Dispose() : m_colMap = Nothing
                End If

            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region
#Region " Property"
        <Browsable(False)> Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal v_Name As String)
                MyBase.Name = v_Name
            End Set
        End Property
        <Browsable(False)> Public ReadOnly Property Maps() As Map.Maps
            Get
                Return m_colMap
            End Get
        End Property

        <Browsable(False)> Public Property ParentNameSpace() As XML.NameSpace
            Get
                Return m_ParentNameSpace
            End Get
            Set(ByVal value As XML.NameSpace)
                m_ParentNameSpace = value
            End Set
        End Property
#End Region
#Region " Method"
#Region " Import/Export"

        ''' <summary>
        ''' Describes the file format: the BELSAZO.XML.BRDF schema at 1.0, nesting BELSAZO.XML, with
        ''' BELSAZO.BRDF.BaseBRDF as the root type, matching the FileSchema attribute on the class.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As XML.FileType
            Dim SchemaType As New XML.SchemaType("BELSAZO.XML.BRDF", "Schemas/BELSAZO.XML.BRDF.xsd", Resources.Schemas.ResourceManager, 1.0, "")
            SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Return New XML.FileType(SchemaType, "BELSAZO.BRDF.BaseBRDF")
        End Function

        ''' <summary>
        ''' Adds three versions of the BaseBRDF schema, newest first. Version 2.0 nests Maps,
        ''' Element, the BRDF connection and BaseNode. Version 1.1 drops the connection, and 1.0
        ''' drops Maps as well. Only the 2.0 entries get the embedded resource manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim nSchemaType As New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            Schemas.Add(nSchemaType)

            nSchemaType = New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, "")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Schemas.Add(nSchemaType)

            nSchemaType = New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0, "")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Schemas.Add(nSchemaType)
        End Sub

        ''' <summary>
        ''' The hash code serves as the collection key, so a node reached twice is added once and
        ''' its maps are only walked on the first visit.
        ''' </summary>
        Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
            'Base Class 
            If Not v_colClass.Contains(CStr(Me.GetHashCode)) Then
                'Me
                v_colClass.Add(GetClass, CStr(Me.GetHashCode))
                m_colMap.GetClasses(v_colClass)
            End If
        End Sub


        ''' <summary>
        ''' After the base content, wraps the map collection in a maps element of the BaseBRDF
        ''' namespace whose xsi:type is nt:maps; ReadXml_NextSibling looks for the same local name.
        ''' </summary>
        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As XmlWriter)
            MyBase.WriteXml_NextSibling(writer)

            writer.WriteStartElement("maps", "BELSAZO.BRDF.BaseBRDF")
            writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", _
                "nt:maps")

            'Serialize Elements
            m_colMap.WriteXml(writer)
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Key and name written by the base are removed, so BRDF nodes are stored without them.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Remove("key")
            Attributes.Remove("name")
        End Sub
        ''' <summary>
        ''' Uses the same hash-code guard as GetClasses. The node itself is added with False
        ''' regardless of bJumpItSelf, and each map with True.
        ''' </summary>
        Public Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)

            If Not NodeList.Contains(CStr(Me.GetHashCode)) Then
                MyBase.GetNodes(NodeList, False)

                For Each v_Element As Map.BaseMap In m_colMap
                    v_Element.GetNodes(NodeList, True)
                Next
            End If


        End Sub
        ''' <summary>
        ''' Hides the base Load and always passes False as its second argument.
        ''' </summary>
        Public Shadows Sub Load(ByVal v_FileName As String)
            MyBase.Load(v_FileName, False)
        End Sub

        ''' <summary>
        ''' Option Compare Text makes the "maps" test case-insensitive. ReadSubtree confines the map
        ''' reader to that element, so it cannot consume the siblings that follow.
        ''' </summary>
        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As XmlReader)
            MyBase.ReadXml_NextSibling(LocalName, reader)

            If LocalName = "maps" Then
                m_colMap.ReadXml(reader.ReadSubtree)
            End If

        End Sub

#End Region '/ Import/Export
#End Region '/ Method
    End Class

#Region " TypeConverter"
    ''' <summary>
    ''' Expandable, so the property grid shows the node's properties as children. It reports strings
    ''' as convertible, but every conversion is left to the base converter.
    ''' </summary>
    Friend Class BRDFConverter
        Inherits ExpandableObjectConverter

        Public Sub New()
            MyBase.New()
        End Sub


        Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function


        Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return MyBase.CanConvertTo(context, destinationType)
        End Function
    End Class
#End Region
End Namespace
