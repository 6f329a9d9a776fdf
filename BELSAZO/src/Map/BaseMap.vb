' Provides the shared base for map nodes: each map holds an intensity, a flip flag and an input
' connection whose linked connection supplies the map's source node. Intensity, Flip and
' FireMapValueChanged clear the m_bJustValued flag and raise onMapValueChanged. Setting the linked
' connection only clears the flag. A link event from the input connection clears the flag when the
' connection is linked and raises onConnectionLinkUpdated. Saving writes the element under the
' map's Key inside ParentNameSpace, with an xsi type from the subclass's GetXsiTypeAttribute, and
' stores intensity as an attribute that ReadAttributes parses back with the same culture.
Imports System.ComponentModel
Imports System.Xml
Imports System.Drawing.Design

Namespace Map

    ''' <summary>
    ''' Uses MapConverter in property grids. Files of this type are checked against the
    ''' "BELSAZO.XML.Map" root schema.
    ''' </summary>
    <TypeConverter(GetType(MapConverter))>
    <XML.FileSchema("BELSAZO.XML.Map")>
    Public MustInherit Class BaseMap : Inherits Node.BaseNode

        ''' <summary>
        ''' Raised from the input connection's onLinked handler, passing on the connection that
        ''' reported the link.
        ''' </summary>
        Public Event onConnectionLinkUpdated(ByVal Source As Node.Connection.BaseConnection)
        ''' <summary>
        ''' Raised on every assignment to Intensity or Flip, even of the same value, and by
        ''' FireMapValueChanged; it carries no arguments, so listeners must re-read the map's
        ''' properties.
        ''' </summary>
        Public Event onMapValueChanged()

        ''' <summary>
        ''' Set to 1 by Initialize and saved and loaded as the "intensity" attribute.
        ''' </summary>
        Protected m_Intensity As Single
        Protected m_Flip As Flag3D

        ''' <summary>
        ''' WithEvents so that m_InConnection_onLinked receives its onLinked event. Dispose,
        ''' InConnectionLinked and the link handler use it with no Nothing check, so it must be set
        ''' before any of them runs.
        ''' </summary>
        Protected WithEvents m_InConnection As Node.Connection.BaseConnection

        Protected m_ParentMaps As Maps
        ''' <summary>
        ''' Supplies the prefix and namespace that SetWriterMainTag writes, so it must be set before
        ''' the map is saved.
        ''' </summary>
        Protected m_ParentNameSpace As XML.NameSpace

        ''' <summary>
        ''' Emptied at the start of each save in StandardWriterXML and during Dispose; it is Nothing
        ''' after Dispose.
        ''' </summary>
        Private m_arNodesSaved As Collection
        ''' <summary>
        ''' Kept non-Nothing by Initialize and by the Alias setter; only Dispose leaves it Nothing.
        ''' </summary>
        Private m_arAlias As String()

        ''' <summary>
        ''' Cleared by Initialize and by every change to intensity, flip or the linked connection
        ''' made in this class.
        ''' </summary>
        Protected m_bJustValued As Boolean

        Public Sub New()
            ' False goes to the BaseNode constructor before any map state exists; Initialize then
            ' applies the map defaults.
            MyBase.New(False)

            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_bJustValued = False

                m_Intensity = 1.0F
                m_Flip = Flag3D.False
                ' Key starts as the node's name; SetWriterMainTag and SetReaderMainTag later use
                ' Key as the XML element tag.
                m_strKey = m_Name

                m_arNodesSaved = New Collection
                m_arAlias = New String() {}
            Catch ex As System.Exception
                ' Any failure is rethrown wrapped in the project's Exception type, so callers
                ' catch that type rather than the raw system exception.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Shadows, not Overrides: a call made through a BaseNode reference runs only the base
        ''' reset and skips Initialize, so the map defaults come back only when Clear is called
        ''' through a map type.
        ''' </summary>
        Public Overridable Shadows Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The source node is disposed only when it has no clients left (ClientCount 0); the link
        ''' is then dropped and the input connection disposed. Fields are set to Nothing even when
        ''' disposing is False, and the base Dispose runs on every call, before m_Disposed is set.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If Not m_InConnection.LinkedConnection Is Nothing Then
                        If Not m_InConnection.LinkedConnection.Node Is Nothing AndAlso
                           m_InConnection.LinkedConnection.Node.ClientCount = 0 Then
                            m_InConnection.LinkedConnection.Node.Dispose()
                        End If
                        ' Unlinking comes after the node check because that check reads the node
                        ' through the link.
                        m_InConnection.LinkedConnection = Nothing
                    End If
                    m_InConnection.Dispose()

                    If Not m_arNodesSaved Is Nothing Then
                        m_arNodesSaved.Clear()
                    End If
                    m_arAlias = New String() {}
                End If
                ' These assignments run for both values of disposing, so the finalizer path also
                ' drops the references.
                m_InConnection = Nothing
                m_arNodesSaved = Nothing
                m_arAlias = Nothing
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Overridden only to hide Name from the property grid; get and set pass straight through
        ''' to BaseNode.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal Value As String)
                MyBase.Name = Value
            End Set
        End Property

        ''' <summary>
        ''' There is no equality check, so assigning the current value still raises
        ''' onMapValueChanged. ReadAttributes assigns through this setter, so loading a map raises
        ''' the event as well.
        ''' </summary>
        Public Property Intensity() As Single
            Get
                Return m_Intensity
            End Get
            Set(ByVal Value As Single)
                m_Intensity = Value
                m_bJustValued = False
                RaiseEvent onMapValueChanged()
            End Set
        End Property

        ''' <summary>
        ''' Hidden from the grid and not written by WriteAttributes; as with Intensity, every
        ''' assignment raises onMapValueChanged.
        ''' </summary>
        <Browsable(False)>
        Public Property Flip() As Flag3D
            Get
                Return m_Flip
            End Get
            Set(ByVal Value As Flag3D)
                m_Flip = Value
                m_bJustValued = False
                RaiseEvent onMapValueChanged()
            End Set
        End Property

        <Browsable(False)>
        Public Property ParentMaps() As Maps
            Get
                Return m_ParentMaps
            End Get
            Set(ByVal Value As Maps)
                m_ParentMaps = Value
            End Set
        End Property

        <Browsable(False)>
        Public Property ParentNameSpace() As XML.NameSpace
            Get
                Return m_ParentNameSpace
            End Get
            Set(ByVal value As XML.NameSpace)
                m_ParentNameSpace = value
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property InConnection() As Node.Connection.BaseConnection
            Get
                Return m_InConnection
            End Get
        End Property

        ''' <summary>
        ''' Shown in the grid as "Node" and edited through the connection converter and editor. The
        ''' getter reads the link of m_InConnection, and the setter clears m_bJustValued before
        ''' relinking but raises no event itself.
        ''' </summary>
        <TypeConverter(GetType(Node.Connection.ConnectionConverter)),
        Editor(GetType(Node.Connection.ConnectionEditor), GetType(UITypeEditor)),
        DisplayName("Node"), DefaultValue(CStr(Nothing)), RefreshProperties(RefreshProperties.Repaint)>
        Public Property InConnectionLinked() As Node.Connection.BaseConnection
            Get
                Return m_InConnection.LinkedConnection
            End Get
            Set(ByVal Value As Node.Connection.BaseConnection)
                m_bJustValued = False
                m_InConnection.LinkedConnection = Value
            End Set
        End Property

        ''' <summary>
        ''' A Nothing value is stored as an empty array, so readers can loop over the array without
        ''' a Nothing check until Dispose runs.
        ''' </summary>
        Friend Property [Alias]() As String()
            Get
                Return m_arAlias
            End Get
            Set(ByVal Value As String())
                If Not Value Is Nothing Then
                    m_arAlias = Value
                Else
                    m_arAlias = New String() {}
                End If
            End Set
        End Property

        ''' <summary>
        ''' Lets derived maps raise onMapValueChanged after their own values change; VB allows
        ''' RaiseEvent only inside the class that declares the event.
        ''' </summary>
        Friend Sub FireMapValueChanged()
            m_bJustValued = False
            RaiseEvent onMapValueChanged()
        End Sub

        ''' <summary>
        ''' m_bJustValued is cleared only when the connection reports that it is linked, but
        ''' onConnectionLinkUpdated is forwarded whether the connection is linked or not.
        ''' </summary>
        Private Sub m_InConnection_onLinked(ByVal Source As Node.Connection.BaseConnection) _
            Handles m_InConnection.onLinked
            If m_InConnection.ConnectionIsLinked() Then
                m_bJustValued = False
            End If
            RaiseEvent onConnectionLinkUpdated(Source)
        End Sub

        ''' <summary>
        ''' Describes the map file format: a root schema "BELSAZO.XML.Map" at version 1.0, read
        ''' through the Schemas resource manager, with "BELSAZO.XML" nested inside it, bound to the
        ''' "BELSAZO.Map.Maps" type name.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As XML.FileType
            Dim x_RootSchema As New XML.SchemaType("BELSAZO.XML.Map", "Schemas/BELSAZO.XML.Map.xsd",
                                                   BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")
            x_RootSchema.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                        {
                                                                            New XML.SchemaType("BELSAZO.XML",
                                                                                               "Schemas/BELSAZO.XML.xsd",
                                                                                               BELSAZO.Resources.Schemas.ResourceManager,
                                                                                               1.0F, "")
                                                                        })
            ' Ties the file type's root schema to the "BELSAZO.Map.Maps" type name.
            Return New XML.FileType(x_RootSchema, "BELSAZO.Map.Maps")
        End Function

        ''' <summary>
        ''' Adds two Maps schema entries in this order: v2.0 read through the resource manager, then
        ''' v1.0 with no resource manager. Each entry nests BaseNode under prefix "bn" and the
        ''' Connections schema.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim NewSchemaType As New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                    BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)

            NewSchemaType = New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)
        End Sub

        Public Overrides Sub StandardWriterXML(ByVal writer As XmlWriter)
            ' A map with CanSave False writes nothing at all, not even an empty element.
            If CanSave = False Then
                Return
            End If

            ' The saved-node collection is emptied first so that entries from an earlier save do
            ' not carry into this one.
            m_arNodesSaved.Clear()
            MyBase.StandardWriterXML(writer)
        End Sub

        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String,
                                                 ByVal v_MainElementPrefix As String,
                                                 ByVal v_MainElementNS As String,
                                                 ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String,
                                                 ByVal v_MainElementWriteClass As Boolean)
            ' Every argument passed in is ignored. The tag is Key, the prefix and namespace come
            ' from ParentNameSpace, and the xsi type is GetXsiTypeAttribute with "map" as its
            ' prefix. For Displacement this gives the type "map:displacement".
            MyBase.SetWriterMainTag(Key, m_ParentNameSpace.Prefix, m_ParentNameSpace.hm,
                                    GetXsiTypeAttribute(), "map", True)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' "key" and "name" are removed because the element's tag already holds Key, which
            ' Initialize copies from the name.
            Attributes.Remove("key")
            Attributes.Remove("name")
            ' Formatted with EngCultureInfo, the same culture ReadAttributes parses with, so a
            ' value such as 0.5 reads back unchanged whatever the machine's locale.
            Attributes.Add(New XML.Attribute("intensity",
                                             m_Intensity.ToString(File.FileManager.EngCultureInfo)))
        End Sub

        ''' <summary>
        ''' Base maps have no xsi type of their own; each concrete map returns its own string, such
        ''' as "map:single".
        ''' </summary>
        Public Overridable Function GetXsiTypeAttribute() As String
            Return ""
        End Function

        Public Overloads Sub Load(ByVal v_FileName As String)
            ' Every map load passes False as the second argument to the base Load.
            MyBase.Load(v_FileName, False)
        End Sub

        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            ' Reading mirrors writing: the expected element tag is Key, whatever tag is passed in.
            MyBase.SetReaderMainTag(Key)
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Intensity is read first and assigned through the property, so onMapValueChanged
            ' fires during loading. A malformed value makes Single.Parse throw before the base
            ' attributes are read.
            Intensity = Single.Parse(Attributes.Read("intensity", True), File.FileManager.EngCultureInfo)
            MyBase.ReadAttributes(Attributes)
        End Sub
    End Class

End Namespace
