' Option Compare Text makes every string comparison in this file case-insensitive. BaseNode keeps
' in and out connection collections. A value change on an input is pushed to all outputs and then
' raised as onChanged, and a flowing link on an input is forwarded to outputs of the same type.
' Saving walks input links recursively, writing connections under one element and the gathered
' linked nodes under another. Reading maps those element names back and creates each saved node
' from its class attribute.
Option Compare Text

Imports BELSAZO.VectorsND.Core

Namespace Node
''' <summary>
''' A graph node whose in and out connections carry values. It saves and loads itself, with its
''' linked nodes, under the BELSAZO.XML.Shader schema.
''' </summary>
<XML.FileSchema("BELSAZO.XML.Shader")> _
Public Class BaseNode
    Inherits Element.BaseElement


#Region "Declarations"
    ''' <summary>
    ''' Pairs the namespace prefix and the schema name used for the in and out elements; an empty
    ''' Prefix makes SetWriterConnectionsTag use its defaults.
    ''' </summary>
    Public Structure ConnectionsTagType
        Dim Prefix As String
        Dim SchemaName As String

        Public Sub New(ByVal v_Prefix As String, ByVal v_SchemaName As String)
            Prefix = v_Prefix : SchemaName = v_SchemaName
        End Sub

    End Structure
#End Region

#Region "Events"
    Public Event onChanged()
    Public Event onLinked(ByVal Source As Connection.BaseConnection)
#End Region

#Region "Attributes"
    Protected m_colOutConnection As Connection.BaseConnections = New Connection.BaseConnections(Me)
    ''' <summary>
    ''' Declared WithEvents so the handlers below receive onLinked and onValueChanged from the input
    ''' collection.
    ''' </summary>
    Protected WithEvents m_colInConnection As Connection.BaseConnections = New Connection.BaseConnections(Me)
    ''' <summary>
    ''' Holds the elements registered through AddClient and RemoveClient, which ignore Nothing;
    ''' Initialize recreates it empty, so Clear drops every client.
    ''' </summary>
    Private m_Clients As Element.BaseCollection
    Protected m_ConnectionsTag As ConnectionsTagType
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New(True)
        Call Initialize()
    End Sub
    Public Sub New(ByVal v_GlobalEnumerator As Boolean)
        MyBase.New(v_GlobalEnumerator)
        Call Initialize()
    End Sub
    ''' <summary>
    ''' Shared by both constructors and Clear; because it is Private, a derived class's own
    ''' Initialize never replaces it.
    ''' </summary>
    Private Sub Initialize()
        Try
            'inizializzo il collettore dei container figli
            If m_Clients IsNot Nothing Then m_Clients.Clear()
            m_Clients = New Element.BaseCollection

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Call Initialize()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Releases both connection collections only when disposing is True, but always drops the
    ''' references; because m_Disposed is set after the base call, a second Dispose skips the
    ''' release.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If m_colOutConnection IsNot Nothing Then m_colOutConnection.Dispose()
                If m_colInConnection IsNot Nothing Then m_colInConnection.Dispose()
            End If

            m_colOutConnection = Nothing
            m_colInConnection = Nothing
        End If
        MyBase.Dispose(disposing)

        m_Disposed = True
    End Sub
#End Region

#Region "Properties"
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property InConnections() As Connection.BaseConnections
        Get
            Return m_colInConnection
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property OutConnections() As Connection.BaseConnections
        Get
            Return m_colOutConnection
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ConnectionsTag() As ConnectionsTagType
        Get
            Return m_ConnectionsTag
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ClientCount() As Integer
        Get
            Return m_Clients.Count
        End Get
    End Property
    Friend Sub AddClient(ByVal objElement As Element.BaseElement)
        If objElement IsNot Nothing Then m_Clients.Add(objElement)
    End Sub
    Friend Sub RemoveClient(ByVal objElement As Element.BaseElement)
        If objElement IsNot Nothing Then m_Clients.Remove(objElement)
    End Sub

    <System.ComponentModel.Browsable(True)> _
    Public Overrides Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property
#End Region

#Region "Protected Functions"
    ''' <summary>
    ''' Outputs fire onValueChanged before onChanged is raised, so onChanged listeners run after
    ''' every output has been notified.
    ''' </summary>
    Protected Sub RaiseEvent_onChanged()
        For Each objConnection As Connection.BaseConnection In m_colOutConnection
            objConnection.Fire_onValueChanged()
        Next
        RaiseEvent onChanged()
    End Sub
#End Region

#Region "Events Manager"
    ''' <summary>
    ''' Forwards a link only to outputs whose runtime type exactly equals the source's, so
    ''' subclasses do not match; in SumTwoColor, a flowing Connection.Color linked to In_Color1
    ''' fires Out_Color. A link that cannot flow raises nothing.
    ''' </summary>
    Private Sub m_colInConnection_onLinked(ByVal Source As Connection.BaseConnection) Handles m_colInConnection.onLinked
        If Source.CanFlow Then

            'carico tutti gli outConnection uguali
            For Each objConnection As Connection.BaseConnection In m_colOutConnection
                If objConnection.GetType.Equals(Source.GetType) Then
                    objConnection.Fire_onLinked(Source)
                End If
            Next

            RaiseEvent onLinked(Source)
        End If
    End Sub
#End Region

#Region "XML"
    ''' <summary>
    ''' Describes the whole file: the embedded BELSAZO.XML.Shader schema with BELSAZO.XML nested
    ''' inside it, and BELSAZO.Node.BaseNode as the root type.
    ''' </summary>
    Public Overrides Function SetFileTypeSchema() As XML.FileType
        Dim objType As XML.SchemaType = New XML.SchemaType("BELSAZO.XML.Shader", "Schemas/BELSAZO.XML.Shader.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
        objType.InnerSchemas = New List(Of XML.SchemaType)()
        objType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

        Return New XML.FileType(objType, "BELSAZO.Node.BaseNode")
    End Function
    ''' <summary>
    ''' Appends this class's schema entry, with Element nested inside it, to the caller's list;
    ''' SumTwoColor replaces this entry rather than extending it.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        Dim objType As XML.SchemaType = New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
        objType.InnerSchemas = New List(Of XML.SchemaType)()
        objType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(objType)
    End Sub
    ''' <summary>
    ''' Whether this node and its links are visited at all depends on the hash-code key test and
    ''' m_CanSave at entry.
    ''' </summary>
    Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
        If Not v_colClass.Contains(CType(Me.GetHashCode, String)) AndAlso m_CanSave Then
            Call MyBase.GetClasses(v_colClass)

            'carico il codice di tutti i nodi connessi se non è ancora stat caricata la classe da salvare oppure se il nodo in input è di tipo flow
            For Each objConnection As Connection.BaseConnection In m_colInConnection
                ' While Saving, only flowing connections are followed, otherwise every savable one
                ' is; Or and And evaluate both sides, so CanFlow and CanSave are always read.
                If (objConnection.CanFlow Or Not (Saving)) And objConnection.CanSave Then

                    If objConnection.LinkedConnection IsNot Nothing Then
                        If objConnection.LinkedConnection.Node IsNot Nothing Then objConnection.LinkedConnection.Node.GetClasses(v_colClass)
                    Else
                        For Each objSubConnection As Connection.BaseConnection In objConnection.SubConnections
                            If objSubConnection.LinkedConnection IsNot Nothing AndAlso objSubConnection.LinkedConnection.Node IsNot Nothing Then objSubConnection.LinkedConnection.Node.GetClasses(v_colClass)
                        Next
                    End If

                End If

                ' Visits the connection's owning node whether or not the test above passed.
                If objConnection.Node IsNot Nothing Then objConnection.Node.GetClasses(v_colClass)
            Next

        End If
    End Sub

#Region "Writer"
    ''' <summary>
    ''' An empty tag selects the defaults: element node, prefix bn, namespace BELSAZO.Node.BaseNode,
    ''' xsi type nt:node, class written.
    ''' </summary>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        If v_MainElementTag <> "" Then
            MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
        Else
            MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:node", "nt", True)
        End If
    End Sub

    ''' <summary>
    ''' With an empty prefix, the prefix comes from the file schema's XSITypePrefix, and the schema
    ''' name comes from GetN3DSchemaByVersion for GetMaxVersion().
    ''' </summary>
    Protected Overridable Sub SetWriterConnectionsTag(ByVal v_ConnectionsTag As ConnectionsTagType)
        If v_ConnectionsTag.Prefix <> "" Then
            m_ConnectionsTag = v_ConnectionsTag
        Else
            m_ConnectionsTag = New ConnectionsTagType(m_FileTypeSchema.XSITypePrefix, GetN3DSchemaByVersion(GetMaxVersion()).SchemaName)
        End If
    End Sub

    ''' <summary>
    ''' Writes the base attributes and then name; ReadAttributes reads name first and the base
    ''' attributes after.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)

        Attributes.Add(New XML.Attribute("name", m_Name))
    End Sub
    ''' <summary>
    ''' After the base siblings, writes one connections element with optional in and out children
    ''' and, only while Saving, a nodes element holding what GetNodes gathers. The empty
    ''' ConnectionsTagType passed below always selects the default tag.
    ''' </summary>
    Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
        MyBase.WriteXml_NextSibling(writer)

        'SET IN AND OUT CONNECTIONS TAG
        Call SetWriterConnectionsTag(New BaseNode.ConnectionsTagType("", ""))

        'CONNECTIONS
        writer.WriteStartElement("connections", "BELSAZO.Node.BaseNode")
        ' The namespace is the XML Schema instance URI, so this writes xsi:type; with prefix nt
        ' the value is nt:connections.
        writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", m_ConnectionsTag.Prefix & ":connections")

        'in connection
        If m_colInConnection.Count > 0 AndAlso m_colInConnection.CanSave Then
            ' The in element is skipped when there are no inputs or the collection cannot save;
            ' out is written whenever it has entries.
            writer.WriteStartElement("in", m_ConnectionsTag.SchemaName)
            Call m_colInConnection.WriteXml(writer)
            writer.WriteEndElement()
        End If

        'out connection
        If m_colOutConnection.Count > 0 Then
            writer.WriteStartElement("out", m_ConnectionsTag.SchemaName)
            Call m_colOutConnection.WriteXml(writer)
            writer.WriteEndElement()
        End If

        writer.WriteEndElement()

        'NODES
        If Saving Then
            writer.WriteStartElement("nodes", "BELSAZO.Node.BaseNode")

            ' The collection is new on each write and keyed by hash-code strings, so GetNodes adds
            ' each node once at most.
            Dim v_colNodes As Collection = New Collection

            Call GetNodes(v_colNodes)

            For Each objNode As BaseNode In v_colNodes
                objNode.WriteXml(writer)
            Next

            writer.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Gathers linked nodes into NodeList under their hash code as a string. A node adds itself
    ''' only when its own Saving flag is off and bJumpItSelf is False. Recursive calls leave
    ''' bJumpItSelf False, so it excludes only the starting node. A direct link is followed first,
    ''' and sub-connections only when there is none.
    ''' </summary>
    Public Overridable Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
        If Not NodeList.Contains(CType(Me.GetHashCode, String)) AndAlso Me.CanSave Then
            'inserisco il nodo corrente nella lista

            If Not (Saving) AndAlso Not (bJumpItSelf) Then NodeList.Add(Me, CType(Me.GetHashCode, String))

            'carico il codice di tutti i nodi connessi (ricorsione) se non è ancora stato caricata la classe da salvare oppure 
            ' se il nodo in input è di tipo flow
            For Each objConnection As Connection.BaseConnection In Me.InConnections
                If (objConnection.CanFlow Or Not (Me.Saving)) And objConnection.CanSave Then
                    If Not objConnection.LinkedConnection Is Nothing Then
                        If Not (objConnection.LinkedConnection.Node Is Nothing) Then objConnection.LinkedConnection.Node.GetNodes(NodeList)
                    Else
                        For Each objSubConnection As Connection.BaseConnection In objConnection.SubConnections
                            If Not objSubConnection.LinkedConnection Is Nothing Then
                                If Not (objSubConnection.LinkedConnection.Node Is Nothing) Then objSubConnection.LinkedConnection.Node.GetNodes(NodeList)
                            End If
                        Next

                    End If
                End If
            Next
        End If
    End Sub


#End Region

#Region "Reader"
    ''' <summary>
    ''' Passes True as the base loader's second argument and returns the loaded result as a
    ''' BaseNode.
    ''' </summary>
    Public Overloads Function Load(ByVal v_FileName As String) As BaseNode
        Return MyBase.Load(v_FileName, True)
    End Function
    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        If v_MainElementTag <> "" Then
            MyBase.SetReaderMainTag(v_MainElementTag)
        Else
            MyBase.SetReaderMainTag("node")
        End If
    End Sub
    ''' <summary>
    ''' Each known child gets its own subtree reader, so the collections and ReadNodes cannot read
    ''' past their element; other names are ignored.
    ''' </summary>
    Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
        Select Case LocalName
            Case "in"
                m_colInConnection.ReadXml(reader.ReadSubtree)

            Case "out"
                m_colOutConnection.ReadXml(reader.ReadSubtree)

            Case "nodes"
                Call ReadNodes(reader.ReadSubtree)

        End Select
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Dim objValue As String = Attributes.Read("name", True)
        If objValue IsNot Nothing Then m_Name = objValue

        MyBase.ReadAttributes(Attributes)
    End Sub

    ''' <summary>
    ''' Each node element names a type, optionally followed by a space and an assembly file name.
    ''' The type must derive from BaseNode and have a public parameterless constructor, and the new
    ''' node then reads its own subtree.
    ''' </summary>
    Private Sub ReadNodes(ByVal reader As System.Xml.XmlReader)
        Try
            Dim v_TypeName As String

            Do While reader.Read

                ' Under Option Compare Text, an element named Node or NODE also matches.
                If reader.NodeType = System.Xml.XmlNodeType.Element AndAlso reader.LocalName = "node" Then

                    'Read Class Attribute
                    v_TypeName = reader.GetAttribute("class")


                    'nuova versione in cui posso caricare le classi da un altro assembly comunque derivate da elements
                    Dim v_AssemblyName As String = ""
                    ' A space at index zero is not treated as a separator. For Ns.MyNode Extra.dll
                    ' the type is Ns.MyNode and the assembly is Extra.dll; any third word is
                    ' dropped.
                    If v_TypeName.IndexOf(" ") > 0 Then
                        v_AssemblyName = Split(v_TypeName, " ")(1)
                        v_TypeName = Split(v_TypeName, " ")(0)
                    End If

                    Dim v_LoadAssamblyCode As Reflection.Assembly
                    If v_AssemblyName <> "" Then
                        ' The folder path is made to end with exactly one separator, so the prefix
                        ' test below cannot match a sibling folder such as PlugInsOld.
                        Dim v_PluginsDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "PlugIns")).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                        Dim v_AssemblyPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(v_PluginsDir, v_AssemblyName))
                        ' The path is fully resolved before this test, so a name using .. or an
                        ' absolute path that leads outside PlugIns is rejected.
                        If Not v_AssemblyPath.StartsWith(v_PluginsDir, System.StringComparison.OrdinalIgnoreCase) Then Throw New System.Exception("Node assembly attribute is not a valid plugin.")
                        v_LoadAssamblyCode = Reflection.Assembly.LoadFile(v_AssemblyPath)
                    Else
                        v_LoadAssamblyCode = Reflection.Assembly.GetExecutingAssembly
                    End If

                    Dim v_NodeType As System.Type = v_LoadAssamblyCode.GetType(v_TypeName)
                    ' GetType returns Nothing for an unknown name, so both an unknown type and a
                    ' type not derived from BaseNode give this error.
                    If v_NodeType Is Nothing OrElse Not GetType(BaseNode).IsAssignableFrom(v_NodeType) Then Throw New System.Exception("Node type attribute is not a valid namespace.")

                    Dim objNode As BaseNode = CType(System.Activator.CreateInstance(v_NodeType), BaseNode)

                    If objNode Is Nothing Then Throw New System.Exception("Node type attribute is not a valid namespace.")

                    objNode.ReadXml(reader.ReadSubtree)

                End If
            Loop
            reader.Close()

        Catch ex As System.Exception
            Throw ex
        End Try

    End Sub

#End Region

#End Region

#Region "Event Manager"
    ''' <summary>
    ''' Any value change on an input counts as a change of this node and is passed on to the
    ''' outputs.
    ''' </summary>
    Private Sub m_colInConnection_onValueChanged() Handles m_colInConnection.onValueChanged
        RaiseEvent_onChanged()
    End Sub
#End Region

End Class

''' <summary>
''' Adds a typed result to a node; the base GetElaboration returns the default of T, such as Nothing
''' or an all-zero structure, so derived nodes override it.
''' </summary>
Public Class BaseNode(Of T)
    Inherits BaseNode

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Get the elaboration for this node
    ''' </summary>
    ''' <param name="parameter">Parameters to elaborate</param>
    ''' <returns>Elaborated value</returns>
    ''' <remarks></remarks>
    Public Overridable Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As T

        Dim v_Result As T
        Return v_Result
    End Function
End Class

''' <summary>
''' Outputs the sum of two color inputs; its constructor registers Out_Color as Color and registers
''' In_Color1 and In_Color2 as Color1 and Color2.
''' </summary>
Public NotInheritable Class SumTwoColor
    Inherits BaseNode(Of Color.ColorF)

#Region "Connections"
    Public ReadOnly Out_Color As Connection.Color
    Public ReadOnly In_Color1 As Connection.Color
    Public ReadOnly In_Color2 As Connection.Color
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        Out_Color = New Connection.Color(Me)
        m_colOutConnection.Add(Out_Color, "Color")
        In_Color1 = New Connection.Color(Me)
        In_Color2 = New Connection.Color(Me)
        m_colInConnection.Add(In_Color1, "Color1")
        m_colInConnection.Add(In_Color2, "Color2")

        ' Runs only after the connections exist, because it sets their values; BaseNode's
        ' Initialize has already run inside MyBase.New.
        Call Initialize()
    End Sub
    Private Sub Initialize()
        Try
            In_Color1.SetValue(Color.ColorF.Zero)
            In_Color2.SetValue(Color.ColorF.Zero)

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Call Initialize()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Disposes its own three connections before BaseNode releases the collections; m_Disposed
    ''' stays False until after the base call, so the base still does its release.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                Out_Color.Dispose()
                In_Color1.Dispose()
                In_Color2.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

        m_Disposed = True
    End Sub
#End Region

#Region "Public Overrides Functions"

    ''' <summary>
    ''' Get the elaboration for this node
    ''' </summary>
    ''' <param name="parameter">Parameters to elaborate</param>
    ''' <returns>Elaborated value</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Color.ColorF
        ' Both inputs are read with the same parameter, and ColorF's + operator forms the sum.
        Dim v_Color1 As Color.ColorF = In_Color1.GetValue(parameter)
        Dim v_Color2 As Color.ColorF = In_Color2.GetValue(parameter)

        Return v_Color1 + v_Color2
    End Function
#End Region

#Region "XML"
    ''' <summary>
    ''' Does not call MyBase.SetSchemas; the BaseNode schema is nested here instead, alongside
    ''' Element and Connections.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        Dim objType As XML.SchemaType = New XML.SchemaType("BELSAZO.Node.SumTwoColor", "Schemas/BELSAZO.Node.SumTwoColor.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
        objType.InnerSchemas = New List(Of XML.SchemaType)()
        objType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        objType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        objType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        Schemas.Add(objType)
    End Sub
#End Region

End Class


''' <summary>
''' Abstract base for nodes whose elaboration yields a Color.ColorF; its Protected constructor lets
''' only subclasses create it.
''' </summary>
Public MustInherit Class NColorF
    Inherits BaseNode(Of Color.ColorF)

#Region "Constructors"
    Protected Sub New()
        MyBase.New()
    End Sub
#End Region

End Class


End Namespace
