Option Compare Text

Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Resources
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Base for objects that store themselves as a root "xml" element holding a "classes" header and an
''' "element" payload. Derived types list their XSD versions in SetSchemas and their file type in
''' SetFileTypeSchema, and fill the content through the WriteAttributes/WriteXml_NextSibling and
''' ReadAttributes/ReadXml_NextSibling hooks. Load reads the header, builds a schema set from the
''' classes it names, rewinds the stream and reads the payload again with validation. Because of
''' Option Compare Text, every string = and &lt;&gt; in this class ignores case.
''' </summary>
Public MustInherit Class XML
    Inherits BELSAZO.Undo.BaseUndo
    Implements IXmlSerializable


#Region "Declaration"

    ''' <summary>
    ''' A deferred callback: Load invokes fun with element once the whole payload subtree has been
    ''' read, then clears the list. The Boolean that fun returns is ignored.
    ''' </summary>
    Protected Structure CloseFunction
        Public element As XML
        Public fun As Func(Of XML, Boolean)
        Public Sub New(ByVal _element As XML, _
                        ByVal _fun As Func(Of XML, Boolean))
            element = _element
            fun = _fun
        End Sub
    End Structure

    ''' <summary>
    ''' Pairs a prefix with a namespace string, which the constructor stores in hm.
    ''' </summary>
    Public Structure [NameSpace]

#Region "Declaration"

        Public Prefix As String
        Public hm As String
        Public Sub New(ByVal v_Prefix As String, _
                        ByVal v_NameSpace As String)
            Me.Prefix = v_Prefix
            Me.hm = v_NameSpace
        End Sub

#End Region

    End Structure


    ''' <summary>
    ''' Describes the file type. SchemaType.SchemaName is the namespace that the root's xsi:type
    ''' must resolve to. TagSchemaBase is a namespace that must appear in the type chain of the
    ''' first payload element. The main-element settings drive StandardWriterXML and
    ''' StandardReadXML.
    ''' </summary>
    Public Structure FileType
#Region "Declaration"

        Public SchemaType As SchemaType
        ''' <summary>
        ''' Save throws when this is empty. Load passes it to SearchSchemaNameSpace to accept the
        ''' payload element.
        ''' </summary>
        Public TagSchemaBase As String
        ''' <summary>
        ''' The m_ fields are public and also back the properties below, so writing either one
        ''' changes the same value.
        ''' </summary>
        Public m_MainElementTag As String
        Public m_MainElementPrefix As String
        Public m_MainElementNS As String
        Public m_XSITypeValue As String
        Public m_XSITypePrefix As String
        Public m_MainElementWriteClass As Boolean

#End Region

#Region "Property accessor"

        Public Property MainElementTag() As String
            Get
                Return m_MainElementTag
            End Get
            Set(ByVal value As String)
                m_MainElementTag = value
            End Set
        End Property

        Public Property MainElementPrefix() As String
            Get
                Return m_MainElementPrefix
            End Get
            Set(ByVal value As String)
                m_MainElementPrefix = value
            End Set
        End Property

        Public Property MainElementNS() As String
            Get
                Return m_MainElementNS
            End Get
            Set(ByVal value As String)
                m_MainElementNS = value
            End Set
        End Property

        Public Property XSITypeValue() As String
            Get
                Return m_XSITypeValue
            End Get
            Set(ByVal value As String)
                m_XSITypeValue = value
            End Set
        End Property

        Public Property XSITypePrefix() As String
            Get
                Return m_XSITypePrefix
            End Get
            Set(ByVal value As String)
                m_XSITypePrefix = value
            End Set
        End Property

        Public Property MainElementWriteClass() As Boolean
            Get
                Return m_MainElementWriteClass
            End Get
            Set(ByVal value As Boolean)
                m_MainElementWriteClass = value
            End Set
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' A FileType made with the implicit parameterless constructor skips these defaults, and
        ''' all its strings stay Nothing.
        ''' </summary>
        Public Sub New(ByVal v_SchemaType As SchemaType, _
                        ByVal v_TagSchemaBase As String)

            Me.SchemaType = v_SchemaType
            Me.TagSchemaBase = v_TagSchemaBase
            'default value
            m_MainElementTag = "element"
            m_MainElementPrefix = "ele"
            m_MainElementNS = "BELSAZO.Element"
            m_XSITypeValue = "et:element"
            m_XSITypePrefix = "et"
            m_MainElementWriteClass = False

        End Sub

#End Region

#Region "Public functions"

        ''' <summary>
        ''' use this function for the default main element functions (like <n3d>..</n3d> or <element>..<element>), the xsi type in the main element will be set by the SchemaType.Name and the SchemaType.Name.Prefix if defined.
        ''' </summary>
        ''' <param name="v_MainElementTag">set the name of the opening/closing tag</param>
        ''' <remarks></remarks>
        Public Sub setMainElement(ByVal v_MainElementTag As String)
            ' Changes only the tag. Prefix, namespace, xsi:type and class-attribute settings keep
            ' their current values.
            Me.m_MainElementTag = v_MainElementTag
        End Sub

        ''' <summary>
        ''' use this function to specific set the behavoir of the opening tag for the main element (like <n3d> or <element>)
        ''' </summary>
        ''' <param name="v_MainElementTag">set the name of the opening/closing tag</param>
        ''' <param name="v_MainElementPrefix">set the prefix for the tag name (like n3d for n3d:xml), set to "" if you don't want to use a prefix</param>
        ''' <param name="v_MainElementNS">set the namespace for the taget name (should not be "")</param>
        ''' <param name="v_XSITypeValue">value of the xsi type in the main tag (e.x. "tp3d:xml" to set type=<MainElementPrefix>:<Namespace> in the head of the xml output.",
        ''' set to "" if you don't want to write the xsi type in the main tag</param>
        ''' <param name="v_XSITypePrefix">prefix of the xsi type in the main tag (e.x. "tp3d" to set type=<XSITypePrefix>:..),
        ''' set to "" if you don't want to write the xsi type in the main tag</param>
        ''' <param name="v_MainElementWriteClass">if true the main element has a class attribute with the name of the Object that produce the output</param>
        ''' <remarks></remarks>
        Public Sub setMainElement(ByVal v_MainElementTag As String, _
                                    ByVal v_MainElementPrefix As String, _
                                    ByVal v_MainElementNS As String, _
                                    ByVal v_XSITypeValue As String, _
                                    ByVal v_XSITypePrefix As String, _
                                    ByVal v_MainElementWriteClass As Boolean)

            ' Overwrites all six settings at once. An empty prefix makes StandardWriterXML use the
            ' two-argument WriteStartElement, and an empty XSITypeValue suppresses the xsi:type
            ' attribute.
            Me.m_MainElementTag = v_MainElementTag
            Me.m_MainElementPrefix = v_MainElementPrefix
            Me.m_MainElementNS = v_MainElementNS
            Me.m_XSITypeValue = v_XSITypeValue
            Me.m_XSITypePrefix = v_XSITypePrefix
            Me.m_MainElementWriteClass = v_MainElementWriteClass

        End Sub

#End Region

    End Structure


    ''' <summary>
    ''' A name/value pair. Attributes stores it under Name, so the name acts as its key.
    ''' </summary>
    Public Structure Attribute

#Region "Declaration"

        Public Name As String
        Public Value As String

#End Region

#Region "Constructor"
        Public Sub New(ByVal v_Name As String, _
                        ByVal v_Value As String)

            Me.Name = v_Name
            Me.Value = v_Value

        End Sub
#End Region

    End Structure

    ''' <summary>
    ''' A keyed bag of Attribute values. For writing, WriteAttributes fills it and StandardWriterXML
    ''' emits it in enumeration order. For reading, it wraps an XmlReader positioned on the main
    ''' element, and Read pulls values from that element on demand.
    ''' </summary>
    Public Class Attributes
        Inherits DisposableBase
        Implements IEnumerable

#Region "Memebers"
        ''' <summary>
        ''' A Visual Basic Collection keyed by attribute name. Its string keys compare
        ''' case-insensitively, so "Id" and "id" share one slot.
        ''' </summary>
        Private m_colElement As New Collection
        Private m_Reader As XmlReader
#End Region

#Region "Dispose"

        ''' <summary>
        ''' Clears and drops the collection and the reader reference on the first call only, then
        ''' lets the base class run. The inherited m_Disposed flag is set last.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not Me.m_Disposed Then
                If disposing Then
                    ' Dispose other contained objects.
                    If Not m_colElement Is Nothing Then
                        m_colElement.Clear()
                    End If
                End If

                ' Release the nonmanaged resources.

                ' Set large fields to 'null.'
                m_colElement = Nothing
                m_Reader = Nothing
            End If
            MyBase.Dispose(disposing)

            Me.m_Disposed = True
        End Sub

#End Region

#Region "Constructor"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The reader is not advanced here. Read queries attributes on whatever node the reader
        ''' currently sits on.
        ''' </summary>
        Public Sub New(ByVal v_Reader As XmlReader)
            Me.m_Reader = v_Reader
        End Sub
#End Region

#Region "Public functions"

        ''' <summary>
        ''' Last write wins. An existing entry with the same name is removed first, so the replaced
        ''' attribute moves to the end of the order: adding "a", then "b", then "a" enumerates b, a.
        ''' </summary>
        Public Sub Add(ByRef Attribute As Attribute)

            If m_colElement.Contains(Attribute.Name) = True Then
                m_colElement.Remove(Attribute.Name)
            End If
            m_colElement.Add(Attribute, Attribute.Name)

        End Sub

        ''' <summary>
        ''' Removing a name that isn't present does nothing.
        ''' </summary>
        Public Sub Remove(ByRef AttributeName As String)

            If m_colElement.Contains(AttributeName) = True Then
                m_colElement.Remove(AttributeName)
            End If

        End Sub

        ''' <summary>
        ''' Behaves exactly like Add: replace-by-name, with the replaced entry moved to the end.
        ''' </summary>
        Public Sub ReadeAttribute(ByRef Attribute As Attribute)

            If m_colElement.Contains(Attribute.Name) = True Then
                m_colElement.Remove(Attribute.Name)
            End If
            m_colElement.Add(Attribute, Attribute.Name)

        End Sub

        ''' <summary>
        ''' Enumerates the stored Attribute values, not their keys, in collection order.
        ''' StandardWriterXML unboxes each item back to Attribute.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator _
                Implements System.Collections.IEnumerable.GetEnumerator
            Dim Enumerator As IEnumerator _
                        = Me.m_colElement.GetEnumerator()
            Return Enumerator
        End Function

        ''' <summary>
        ''' Matches the name case-insensitively, like every key lookup in the Collection.
        ''' </summary>
        Public Function Contains(ByVal v_Name As String) As Boolean
            Return m_colElement.Contains(v_Name)
        End Function

        ''' <summary>
        ''' Needs the reader constructor, because m_Reader is dereferenced here. An optional
        ''' attribute that is absent returns Nothing and is not recorded. Otherwise the reader's
        ''' value is returned, and only the first value seen for a name is cached. Example:
        ''' Read("id", True) on an element without id returns Nothing and stores Attribute("id",
        ''' Nothing).
        ''' </summary>
        Public Function Read(ByVal v_Name As String, _
                                Optional ByVal v_Required As Boolean = False) As String

            If v_Required = False AndAlso m_Reader.GetAttribute(v_Name) Is Nothing Then
                Return Nothing
            Else
                Dim m_value As String

                m_value = m_Reader.GetAttribute(v_Name)

                If m_colElement.Contains(v_Name) = False Then
                    m_colElement.Add(New Attribute(v_Name, m_value), v_Name)
                End If
                Return m_value
            End If

        End Function


#End Region

    End Class

    ''' <summary>
    ''' Describes one XSD: the namespace name used to match targetNamespace, where to find the file,
    ''' the version it belongs to, the prefix declared when writing, and nested schemas. Parsed
    ''' schemas are cached across all instances by FilePath.
    ''' </summary>
    Public Structure SchemaType

#Region "Declaration"

        Public SchemaName As String
        Public FilePath As String
        Public Version As Single
        Public PrefixForWriter As String
        Public ResourceManager As ResourceManager
        Public InnerSchemas As List(Of SchemaType)

        ''' <summary>
        ''' Nothing in this structure assigns it, so GetString receives Nothing and ResourceManager
        ''' falls back to the current UI culture.
        ''' </summary>
        Private Shared resourceCulture As System.Globalization.CultureInfo
        ''' <summary>
        ''' Shared by every SchemaType and keyed by the absolute FilePath. A key can map to Nothing
        ''' when no source produced a schema. Such lookups fall through to the loaders again on each
        ''' call, but the Nothing entry is not replaced.
        ''' </summary>
        Private Shared XMLSchemas As New Dictionary(Of String, XmlSchema)

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Defaults give version 1.0, no resource manager and no writer prefix. FilePath doubles as
        ''' the cache key and, through its file name, as the resource key.
        ''' </summary>
        Public Sub New(ByVal v_SchemaName As String, _
                        ByVal v_FilePath As String, _
                        Optional ByVal v_ResourceManager As ResourceManager = Nothing, _
                        Optional ByVal v_Version As Single = 1.0!, _
                        Optional ByVal v_PrefixForWriter As String = "")

            'set the Schemaname use in the xml for validate
            Me.SchemaName = v_SchemaName

            'set the namen of the Schemafile (with relative path to the application directory use to store)
            Me.FilePath = v_FilePath

            'resource manager point to the assembly with resource where the schema file can be found.
            Me.ResourceManager = v_ResourceManager

            'set the version of the schema
            Me.Version = v_Version

            'set the prefix the Schema should use if writing (most only the XSI type for modules
            Me.PrefixForWriter = v_PrefixForWriter

            ' An empty path stays empty, so only the resource source can supply such a schema. A
            ' non-empty path is resolved against Application.StartupPath through
            ' FileManager.GetAbsolutePath.
            If Me.FilePath <> "" Then
                'set a absolute path (relative to the application start path) this is important if the application start in a different directory
                Me.FilePath = BELSAZO.File.FileManager.GetAbsolutePath(Me.FilePath, Application.StartupPath)
            End If
        End Sub

        ''' <summary>
        ''' Convention overload: name "Foo" gives path "Schemas/Foo.xsd" (made absolute by the main
        ''' constructor), the Schemas resource manager, version 1.0 and no writer prefix.
        ''' </summary>
        Public Sub New(ByVal v_SchemaName As String)
            Me.New(v_SchemaName, "Schemas/" & v_SchemaName & ".xsd", BELSAZO.Resources.Schemas.ResourceManager)
        End Sub

#End Region

#Region "public Functions"
        ''' <summary>
        ''' Creates the list lazily. SchemaType is a structure, so call this on the variable that is
        ''' actually stored. A copy taken before the list existed keeps Nothing, while copies taken
        ''' after share the same list.
        ''' </summary>
        Public Sub AddInnerSchemas(ByVal v_Schema As SchemaType)
            If Me.InnerSchemas Is Nothing Then
                Me.InnerSchemas = New List(Of SchemaType)
            End If
            Me.InnerSchemas.Add(v_Schema)
        End Sub

        ''' <summary>
        ''' Lookup order is cache, then embedded resource, then file on disk. The resource key is
        ''' just the file name with its extension: "C:\App\Schemas\Foo.xsd" looks up "Foo.xsd".
        ''' Whatever results, including Nothing, is cached under FilePath if the key is new.
        ''' </summary>
        Public Function GetXmlSchema() As XmlSchema
            Dim schema As XmlSchema = Nothing

            If XMLSchemas.Keys.Contains(Me.FilePath) = True Then
                schema = XMLSchemas(Me.FilePath)
            End If

            If schema Is Nothing And Me.ResourceManager IsNot Nothing Then
                Dim reader As System.IO.TextReader = Nothing

                Try
                    Dim FileName As String = System.IO.Path.GetFileName(Me.FilePath)
                    Dim resString As String = Me.ResourceManager.GetString(FileName, resourceCulture)
                    If resString Is Nothing = False Then
                        reader = New StringReader(resString)
                        schema = XmlSchema.Read(reader, AddressOf Me.ValidationEventHandler)
                    End If
                Catch ex As System.Exception
                    ' Rewraps with the same message. A SchemaException from the parse handler
                    ' therefore surfaces as its inner exception.
                    Throw New System.Exception(ex.Message, ex)
                Finally
                    If reader IsNot Nothing Then reader.Close()
                End Try
            End If

            If schema Is Nothing And Me.FilePath <> "" Then
                Dim Stream As System.IO.Stream = Nothing
                Try
                    ' The StreamReader is opened only to reach its BaseStream. Closing that stream
                    ' in Finally releases the file. Only FileNotFoundException is rewrapped; other
                    ' IO errors propagate unchanged.
                    Stream = New System.IO.StreamReader(Me.FilePath).BaseStream
                    schema = XmlSchema.Read(Stream, New ValidationEventHandler(AddressOf Me.ValidationEventHandler))
                Catch Ex As FileNotFoundException
                    Throw New System.Exception(Ex.Message, Ex)
                Finally
                    If Stream IsNot Nothing Then Stream.Close()
                End Try
            End If

            If XMLSchemas.Keys.Contains(Me.FilePath) = False Then
                XMLSchemas.Add(Me.FilePath, schema)
            End If

            Return schema
        End Function

#End Region

#Region "private functions"

        ''' <summary>
        ''' Any warning or error raised while parsing an XSD aborts XmlSchema.Read with a
        ''' SchemaException.
        ''' </summary>
        Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
            Throw New SchemaException(e.Message, e.Exception)
        End Sub

#End Region

    End Structure

    ''' <summary>
    ''' One entry of the file's "classes" header: a type name, a plug-in file name (empty for the
    ''' executing assembly), a version and optional info text.
    ''' </summary>
    Public Structure [Class]

#Region "Declaration"

        Public Name As String
        Public PlugIn As String
        Public Version As Single
        Public Info As String

#End Region

#Region "Constructor"

        Public Sub New(ByVal v_Name As String, _
                        ByVal v_PlugIn As String, _
                        ByVal v_Info As String, _
                        ByVal v_Version As Single)

            Me.Name = v_Name
            ' Normalises Nothing to "". Visual Basic treats Nothing <> "" as False, so a Nothing
            ' plug-in takes the Else branch.
            If v_PlugIn <> "" Then
                Me.PlugIn = v_PlugIn
            Else
                Me.PlugIn = ""
            End If
            Me.Info = v_Info
            Me.Version = v_Version

        End Sub

#End Region

    End Structure

    ''' <summary>
    ''' Raised by SchemaType.ValidationEventHandler while an XSD is being parsed.
    ''' </summary>
    Public Class SchemaException
        Inherits System.Exception

#Region "Constructor"

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Message As String, ByVal innerException As System.Exception)
            MyBase.New(Message, innerException)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Class Attribute for File Types for Applications.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FileSchema
        Inherits System.Attribute

        Public TypeFullName As String
        ''' <summary>
        ''' FileSchema is used for declaration of application schema for file type archives.
        ''' </summary>
        ''' <param name="v_TypeFullName">The Full Name of the Schema for the Application.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_TypeFullName As String)
            Me.TypeFullName = v_TypeFullName
        End Sub
    End Class

#End Region

#Region "Declaration"

    ''' <summary>
    ''' Set once in Initialize from SetFileTypeSchema. Because it is a structure field, the
    ''' setMainElement calls in SetWriterMainTag and SetReaderMainTag modify it in place.
    ''' </summary>
    Protected m_FileTypeSchema As FileType

    ''' <summary>
    ''' Filled by SetSchemas during construction, one SchemaType per supported version. Lookups by
    ''' version or name return the first match.
    ''' </summary>
    Private m_Schemas As List(Of SchemaType)
    ''' <summary>
    ''' Cleared by the private Load(Stream) and set by XmlReaderSettings_ValidationEventHandler just
    ''' before it throws.
    ''' </summary>
    Private m_ValidateErrorMessage As String

    ''' <summary>
    ''' Shared by all instances. Each Load(Stream) or Save(Stream) sets it to the FileStream's name,
    ''' or to the executable path for other streams, so the last call wins.
    ''' </summary>
    Public Shared FilePath As String

    ''' <summary>
    ''' Written by Load(Stream, Boolean) from the header and read by GetVersion during
    ''' StandardReadXML. A ReadXml that runs outside Load sees the classes of the last Load, so some
    ''' Load must have run first.
    ''' </summary>
    Private Shared m_Classes As List(Of [Class])
    ''' <summary>
    ''' Shared list reset at the start of each Load(Stream, Boolean). Objects at any depth can
    ''' append to it during the read, and it is drained once after the whole payload is read.
    ''' </summary>
    Protected Shared m_CloseFuctions As List(Of CloseFunction)

    ' Schema files are named m_XSDPath & name & m_FileExt, as the literal "Schemas/...xsd" paths elsewhere.
    Protected Const m_XSDPath As String = "Schemas/"
    Protected Const m_FileExt As String = ".xsd"
    ''' <summary>
    ''' Version of this class as recorded in the file's header, or 0 if it is not listed.
    ''' StandardReadXML and ReadAttributes(Attributes, Single) set it.
    ''' </summary>
    Protected m_FileVersion As Single
    ''' <summary>
    ''' Written as the "info" attribute of this class's header entry through GetClass, and omitted
    ''' when empty.
    ''' </summary>
    Protected m_FileInfo As String

    ''' <summary>
    ''' True only while Save(Stream) runs. Finally resets it even when writing fails.
    ''' </summary>
    Private m_Saving As Boolean
    ''' <summary>
    ''' Set CanSave to prevent saving.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_CanSave As Boolean

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Initialize runs inside the base constructor, so the SetSchemas and SetFileTypeSchema
    ''' overrides execute before derived field initializers and derived constructor bodies. They
    ''' must not depend on state those would set.
    ''' </summary>
    Public Sub New()
        'Initialize Core Functions
        modNow3D.Initialize()
        'Initalize this Class
        Initialize()
    End Sub

    ''' <summary>
    ''' Any failure while building the schema list or file type is wrapped in the project's own
    ''' Exception type.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Saving = False
            m_CanSave = True

            ' The list exists before SetSchemas is called, and the override receives the same
            ' reference, so it only needs to add entries.
            m_Schemas = New List(Of SchemaType)
            Me.SetSchemas(m_Schemas)

            ' The base version returns a FileType with an empty TagSchemaBase, for which Save
            ' refuses to write.
            m_FileTypeSchema = SetFileTypeSchema()

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Dispose"
    ''' <summary>
    ''' Clears the schema list on the first call only. Base disposal runs even on repeated calls.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not m_Disposed Then
            If disposing Then
                ' Dispose other contained objects.

                If m_Schemas IsNot Nothing Then
                    Me.m_Schemas.Clear()
                End If
            End If
            ' Release the nonmanaged resources.

            ' Set large fields to 'null.'
            m_Schemas = Nothing
        End If
        MyBase.Dispose(disposing)

        m_Disposed = True
    End Sub

#End Region

#Region "Public properties"
    Protected ReadOnly Property Saving() As Boolean
        Get
            Return m_Saving
        End Get
    End Property

    ''' <summary>
    ''' Browsable(False) hides it from property grids. It defaults to True in Initialize.
    ''' </summary>
    <Browsable(False)> _
    Public Property CanSave() As Boolean
        Get
            Return m_CanSave
        End Get
        Set(ByVal value As Boolean)
            m_CanSave = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last validation message with its line number. It is empty after every Load.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property ValidateErrorMessage() As String
        Get
            Return Me.m_ValidateErrorMessage
        End Get
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Hook called once from the constructor. Add one SchemaType per version the type can read;
    ''' GetMaxVersion picks the one used for writing.
    ''' </summary>
    Public Overridable Sub SetSchemas(ByVal Schemas As List(Of SchemaType))

    End Sub

    ''' <summary>
    ''' Override this to describe the file type. The empty default leaves TagSchemaBase "", which
    ''' makes Save throw.
    ''' </summary>
    Public Overridable Function SetFileTypeSchema() As FileType
        Return New FileType(New SchemaType("", "", Nothing, 0, ""), "")
    End Function

#Region "GetSchema"

    ''' <summary>
    ''' Returns the XSD of the highest version in m_Schemas, as loaded by SchemaType.GetXmlSchema.
    ''' </summary>
    Public Overridable Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Me.GetN3DSchemaByVersion(Me.GetMaxVersion).GetXmlSchema()
    End Function

    ''' <summary>
    ''' Uses the highest version in m_Schemas.
    ''' </summary>
    Public Function GetSchemaSet() As XmlSchemaSet

        Return Me.GetSchemaSet(Me.GetMaxVersion())

    End Function

    Public Function GetSchemaSet(ByVal Version As Single) As XmlSchemaSet

        Return GetSchemaSet(Version, Nothing)

    End Function

    ''' <summary>
    ''' Merges into mySchemaSet, or a new set, every schema registered for exactly this version,
    ''' each with its inner schemas. If anything matched, it also adds the file-type schema and its
    ''' inners. A schema is skipped when the set already holds one whose targetNamespace equals its
    ''' SchemaName, which lets several classes accumulate into one set. Example: versions 1.0 and
    ''' 2.0 registered and Version 1.5 requested means nothing matches, and the method throws.
    ''' </summary>
    Public Function GetSchemaSet(ByVal Version As Single, _
                                    ByVal mySchemaSet As XmlSchemaSet) As XmlSchemaSet
        If mySchemaSet Is Nothing Then mySchemaSet = New XmlSchemaSet

        Dim d_Exist As Boolean = False
        Dim n_xsd As XmlSchema
        Dim d_Added As Boolean = False

        Try
            For Each xsdMap As SchemaType In m_Schemas
                If xsdMap.Version = Version Then
                    d_Exist = False
                    For Each Schema As XmlSchema In mySchemaSet.Schemas
                        ' Only SchemaName is compared with targetNamespace. A schema whose
                        ' targetNamespace differs from its SchemaName is not recognised as already
                        ' present.
                        If Schema.TargetNamespace = xsdMap.SchemaName Then
                            d_Exist = True
                            Exit For
                        End If
                    Next

                    If d_Exist = False Then
                        'Add the Inner Schema to the Set
                        n_xsd = xsdMap.GetXmlSchema()
                        If n_xsd IsNot Nothing Then
                            mySchemaSet.Add(n_xsd)
                            If xsdMap.InnerSchemas IsNot Nothing Then
                                For Each item As SchemaType In xsdMap.InnerSchemas
                                    d_Exist = False
                                    For Each Schema As XmlSchema In mySchemaSet.Schemas
                                        If Schema.TargetNamespace = item.SchemaName Then
                                            d_Exist = True
                                            Exit For
                                        End If
                                    Next

                                    If d_Exist = False Then
                                        n_xsd = item.GetXmlSchema()
                                        If n_xsd IsNot Nothing Then
                                            'Add the Schema to the Set
                                            mySchemaSet.Add(n_xsd)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Set whenever the version matches, even if the schema was already in the set
                    ' or could not be loaded.
                    d_Added = True
                End If
            Next

            If d_Added = True Then
                d_Exist = False
                For Each Schema As XmlSchema In mySchemaSet.Schemas
                    If Schema.TargetNamespace = Me.m_FileTypeSchema.SchemaType.SchemaName Then
                        d_Exist = True
                        Exit For
                    End If
                Next

                If d_Exist = False Then
                    'Add the Inner Schema to the Set
                    n_xsd = Me.m_FileTypeSchema.SchemaType.GetXmlSchema()
                    If n_xsd IsNot Nothing Then
                        mySchemaSet.Add(n_xsd)
                        If Me.m_FileTypeSchema.SchemaType.InnerSchemas IsNot Nothing Then
                            For Each item As SchemaType In Me.m_FileTypeSchema.SchemaType.InnerSchemas
                                d_Exist = False
                                For Each Schema As XmlSchema In mySchemaSet.Schemas
                                    If Schema.TargetNamespace = item.SchemaName Then
                                        d_Exist = True
                                        Exit For
                                    End If
                                Next

                                If d_Exist = False Then
                                    n_xsd = item.GetXmlSchema()
                                    If n_xsd IsNot Nothing Then
                                        'Add the Schema to the Set
                                        mySchemaSet.Add(n_xsd)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                Return mySchemaSet
            Else
                ' The message names the highest-version schema, not the requested one.
                Throw New System.Exception("The Schema [" & Me.GetN3DSchemaByVersion(Me.GetMaxVersion).SchemaName & "] Version [" & Version.ToString & "] of the Class [" & Me.GetType.ToString & "] not found!")
            End If
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "GetSchemaSetByClasses"
    ''' <summary>
    ''' For each header entry, loads the executing assembly or the plug-in under the PlugIns folder
    ''' and creates the class by name through its parameterless constructor. It merges that
    ''' instance's schema set for the recorded version into one XmlSchemaSet, then disposes the
    ''' instance. ErrorMsg tracks the current stage so any wrapped exception says which step and
    ''' class failed. The list itself is not modified.
    ''' </summary>
    Public Function GetSchemaSetByClasses(ByRef arClasses As List(Of [Class])) As XmlSchemaSet
        Dim mySchemaSet As New XmlSchemaSet
        Dim ErrorMsg As String = ""
        Try
            For Each tmpClassInfo As [Class] In arClasses
                Dim currAssembly As System.Reflection.Assembly
                Try
                    If tmpClassInfo.PlugIn = "" Then
                        ErrorMsg = "Error loading Assembly for Class " & tmpClassInfo.Name
                        currAssembly = System.Reflection.Assembly.GetExecutingAssembly
                    Else
                        ErrorMsg = "Error loading Assembly " & tmpClassInfo.PlugIn
                        currAssembly = System.Reflection.Assembly.LoadFile(GetPlugInPath(tmpClassInfo.PlugIn))
                    End If
                Catch ex As System.Exception
                    Throw New System.Exception(ErrorMsg & vbNewLine & ex.Message, ex)
                End Try

                Dim tmpBaseElement As Element.BaseElement = Nothing
                Try
                    If tmpClassInfo.PlugIn = "" Then
                        ErrorMsg = "Error instancing Class " & tmpClassInfo.Name
                    Else
                        ErrorMsg = "Error instancing Class " & tmpClassInfo.Name & " of Assembly " & tmpClassInfo.PlugIn
                    End If

                    ' Assembly.CreateInstance returns Nothing for an unknown type name. The Key
                    ' access on the next line then fails inside this Try and is reported with the
                    ' instancing message.
                    tmpBaseElement = currAssembly.CreateInstance(tmpClassInfo.Name)

                    Enumerator.RemoveKey(tmpBaseElement.Key, tmpBaseElement)
                Catch ex As System.Exception
                    Throw New System.Exception(ErrorMsg & vbNewLine & ex.Message, ex)
                End Try

                If tmpBaseElement Is Nothing Then
                    Throw New System.Exception(ErrorMsg)
                End If

                Try
                    If tmpClassInfo.PlugIn = "" Then
                        ErrorMsg = "Error retrieving the Schema for Class " & tmpClassInfo.Name
                    Else
                        ErrorMsg = "Error retrieving the Schema for Class " & tmpClassInfo.Name & " of Assembly " & tmpClassInfo.PlugIn & vbNewLine & tmpClassInfo.Info
                    End If
                    ' Schemas shared by several classes are added once, because GetSchemaSet skips
                    ' namespaces already in the set.
                    mySchemaSet = tmpBaseElement.GetSchemaSet(tmpClassInfo.Version, mySchemaSet)
                Catch ex As System.Exception
                    Throw New System.Exception(ErrorMsg & vbNewLine & ex.Message, ex)
                End Try

                If tmpBaseElement IsNot Nothing Then
                    tmpBaseElement.Dispose()
                    tmpBaseElement = Nothing
                End If
            Next

            Return mySchemaSet
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message, ex)
        End Try
    End Function
#End Region

#Region "Validate and inspect xml files"
    ''' <summary>
    ''' The file is opened read-only with ReadWrite sharing, so a file held open elsewhere can still
    ''' be inspected. Only the header is checked; no XSD validation takes place.
    ''' </summary>
    Public Function ValidateXml(ByVal v_FilePath As String, ByRef rootType As System.Type) As Boolean
        Dim Stream As FileStream = Nothing

        Try
            Stream = New FileStream(v_FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return ValidateXml(Load(Stream), rootType)
        Catch ex As System.Exception
            Throw ex
        Finally
            If Stream IsNot Nothing Then Stream.Close()
            Stream = Nothing
        End Try
    End Function

    Public Function ValidateXml(ByVal v_Stream As System.IO.Stream, ByRef rootType As System.Type) As Boolean
        Return ValidateXml(Load(v_Stream), rootType)
    End Function

    ''' <summary>
    ''' Walks the header: first element must be "xml" in the root namespace. Its xsi:type prefix is
    ''' resolved through the matching xmlns attribute and compared with the file-type SchemaName.
    ''' The method then moves into "element" and its first child and reads that child's class
    ''' attribute. Returns True and sets rootType only when the class attribute is present.
    ''' </summary>
    Public Function ValidateXml(ByVal reader As XmlReader, ByRef rootType As System.Type) As Boolean
        Try
            ' Stops on the first element or at end of input. And evaluates both sides, but Read is
            ' the only side with an effect.
            Do While reader.Read And Not reader.NodeType = XmlNodeType.Element
            Loop

            If reader.LocalName = "xml" And reader.NamespaceURI = "BELSAZO.XML" Then
                Dim fileSchemaName As String = reader.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                ' With xsi:type="tp:xml" and xmlns:tp="My.Files", the result is "My.Files". A
                ' value without a colon is used unchanged as the namespace.
                Dim tmp As String() = Split(fileSchemaName, ":")
                If tmp.Length = 2 Then
                    fileSchemaName = tmp(0)
                    fileSchemaName = reader.GetAttribute("xmlns:" & fileSchemaName)
                End If

                If fileSchemaName = m_FileTypeSchema.SchemaType.SchemaName AndAlso reader.ReadToFollowing("element", "BELSAZO.XML") Then
                    Do While reader.Read And Not reader.NodeType = XmlNodeType.Element
                    Loop

                    Dim className As String = reader.GetAttribute("class")
                    If className IsNot Nothing And className <> "" Then
                        Dim currAssembly As System.Reflection.Assembly
                        Dim PlugIn As String = ""
                        ' The class attribute has the form "TypeName PlugIn": "My.Ns.Box
                        ' Shapes.dll" gives class "My.Ns.Box" and plug-in "Shapes.dll". Text after
                        ' a second space is dropped.
                        If className.IndexOf(" ") > 0 Then
                            PlugIn = Split(className, " ")(1)
                            className = Split(className, " ")(0)
                        End If

                        Dim ErrorMsg As String = ""
                        Try
                            If PlugIn = "" Then
                                ErrorMsg = "Error loading Assembly for Class " & className
                                currAssembly = System.Reflection.Assembly.GetExecutingAssembly
                            Else
                                ErrorMsg = "Error loading Assembly " & PlugIn
                                currAssembly = System.Reflection.Assembly.LoadFile(GetPlugInPath(PlugIn))
                            End If
                        Catch ex As System.Exception
                            Throw New System.Exception(ErrorMsg & vbNewLine & ex.Message, ex)
                        End Try

                        ' Assembly.GetType returns Nothing for an unknown name, and the method
                        ' still returns True.
                        rootType = currAssembly.GetType(className)
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Unlike the reader overload, this one rethrows errors from opening the file. Parsing errors
    ''' become "".
    ''' </summary>
    Public Function GetXmlMainSchemaName(ByVal v_FilePath As String) As String
        Dim Stream As FileStream = Nothing

        Try
            Stream = New FileStream(v_FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return GetXmlMainSchemaName(Load(Stream))
        Catch ex As System.Exception
            Throw ex
        Finally
            If Stream IsNot Nothing Then Stream.Close()
            Stream = Nothing
        End Try
    End Function

    Public Function GetXmlMainSchemaName(ByVal v_FileStream As System.IO.Stream) As String
        Try
            Return GetXmlMainSchemaName(Load(v_FileStream))
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the namespace bound to the root's xsi:type prefix without comparing it with this
    ''' object's file type. It returns "" for any other root or on any exception.
    ''' </summary>
    Public Function GetXmlMainSchemaName(ByVal reader As XmlReader) As String
        Try
            Do While reader.Read And Not reader.NodeType = XmlNodeType.Element
            Loop

            If reader.LocalName = "xml" And reader.NamespaceURI = "BELSAZO.XML" Then
                Dim fileSchemaName As String = reader.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                Dim tmp As String() = Split(fileSchemaName, ":")
                If tmp.Length = 2 Then
                    fileSchemaName = tmp(0)
                    fileSchemaName = reader.GetAttribute("xmlns:" & fileSchemaName)
                End If
                Return fileSchemaName
            End If
            Return ""
        Catch ex As System.Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw class attribute, including any " PlugIn" suffix.
    ''' </summary>
    Public Function GetXmlMainClass(ByVal v_FilePath As String) As String
        Dim Stream As FileStream = Nothing

        Try
            Stream = New FileStream(v_FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return GetXmlMainClass(Load(Stream))
        Catch ex As System.Exception
            Throw ex
        Finally
            If Stream IsNot Nothing Then Stream.Close()
            Stream = Nothing
        End Try
    End Function

    Public Function GetXmlMainClass(ByVal v_FileStream As System.IO.Stream) As String
        Try
            Return GetXmlMainClass(Load(v_FileStream))
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same header walk as ValidateXml(XmlReader). Any mismatch or exception yields "".
    ''' </summary>
    Public Function GetXmlMainClass(ByVal reader As XmlReader) As String
        Try
            Do While reader.Read And Not reader.NodeType = XmlNodeType.Element
            Loop

            If reader.LocalName = "xml" And reader.NamespaceURI = "BELSAZO.XML" Then
                Dim fileSchemaName As String = reader.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                Dim tmp As String() = Split(fileSchemaName, ":")
                If tmp.Length = 2 Then
                    fileSchemaName = tmp(0)
                    fileSchemaName = reader.GetAttribute("xmlns:" & fileSchemaName)
                End If

                If fileSchemaName = m_FileTypeSchema.SchemaType.SchemaName AndAlso reader.ReadToFollowing("element", "BELSAZO.XML") Then
                    Do While reader.Read And Not reader.NodeType = XmlNodeType.Element
                    Loop

                    ' Returns Nothing when the first payload element has no class attribute.
                    Return reader.GetAttribute("class")
                End If
            End If
            Return ""
        Catch ex As System.Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Records the message, then throws. ReportValidationWarnings is set, so even a warning stops
    ''' the read at the first problem.
    ''' </summary>
    Private Sub XmlReaderSettings_ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        m_ValidateErrorMessage = e.Message & " (line " & e.Exception.LineNumber & ")"
        Throw New System.Exception(m_ValidateErrorMessage)
    End Sub

    ''' <summary>
    ''' Validates against this object's own highest-version schema set. Inline schemas in the
    ''' document are processed too.
    ''' </summary>
    Public Function GetReaderWithValidation(ByVal reader As XmlReader) As XmlReader
        Dim mySchemaSet As XmlSchemaSet = GetSchemaSet()
        Dim settings As New XmlReaderSettings
        settings.Schemas = mySchemaSet
        settings.ValidationType = ValidationType.Schema
        settings.ValidationFlags = XmlSchemaValidationFlags.ProcessInlineSchema Or XmlSchemaValidationFlags.ReportValidationWarnings
        AddHandler settings.ValidationEventHandler, AddressOf XmlReaderSettings_ValidationEventHandler
        Return XmlReader.Create(reader, settings)
    End Function

    ''' <summary>
    ''' Used by Load with the set built from the file's class header. That set can span several
    ''' classes and plug-ins.
    ''' </summary>
    Public Function GetReaderWithValidation(ByVal reader As XmlReader, ByVal v_SchemaSet As XmlSchemaSet) As XmlReader
        Dim settings As New XmlReaderSettings
        settings.Schemas = v_SchemaSet
        settings.ValidationType = ValidationType.Schema
        settings.ValidationFlags = XmlSchemaValidationFlags.ProcessInlineSchema Or XmlSchemaValidationFlags.ReportValidationWarnings
        AddHandler settings.ValidationEventHandler, AddressOf XmlReaderSettings_ValidationEventHandler
        Return XmlReader.Create(reader, settings)
    End Function

    ''' <summary>
    ''' Returns -1 when no schema is registered. Versions 1.0 and 1.2 give 1.2.
    ''' </summary>
    Public Function GetMaxVersion() As Single
        Dim MaxVersion As Single = -1
        For Each xsdMap As SchemaType In m_Schemas
            If xsdMap.Version > MaxVersion Then
                MaxVersion = xsdMap.Version
            End If
        Next
        Return MaxVersion
    End Function
#End Region

#Region "Get n3d schema"
    ''' <summary>
    ''' Matches by exact Single equality and returns a copy. With no match, Return Nothing yields a
    ''' default SchemaType whose strings are Nothing and whose Version is 0.
    ''' </summary>
    Public Function GetN3DSchemaByVersion(ByVal v_Version As Single) As SchemaType
        For Each xsdMap As SchemaType In m_Schemas
            If xsdMap.Version = v_Version Then
                Return xsdMap
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Follows BaseXmlSchemaType recursively until a type's namespace equals the search value or
    ''' the chain ends. Example: tp:Box derived from a type in namespace X returns True when
    ''' searching X.
    ''' </summary>
    Public Shared Function SearchSchemaNameSpace(ByVal v_BaseXmlSchemaType As XmlSchemaType, ByVal v_SearchNameSpace As String) As Boolean
        If v_BaseXmlSchemaType IsNot Nothing Then
            If v_BaseXmlSchemaType.QualifiedName.Namespace = v_SearchNameSpace Then
                Return True
            Else
                Return SearchSchemaNameSpace(v_BaseXmlSchemaType.BaseXmlSchemaType, v_SearchNameSpace)
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' First entry whose SchemaName matches, ignoring case. Otherwise a default SchemaType.
    ''' </summary>
    Public Function GetN3DSchemaByName(ByVal v_SchemaName As String) As SchemaType
        For Each xsdMap As SchemaType In m_Schemas
            If v_SchemaName = xsdMap.SchemaName Then
                Return xsdMap
            End If
        Next

        Return Nothing

    End Function
#End Region

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Sets the shared FilePath and clears the last validation message. XmlReader.Create leaves
    ''' CloseInput at False, so closing the returned reader keeps the stream open, which
    ''' Load(Stream, Boolean) relies on when it seeks back.
    ''' </summary>
    Private Function Load(ByVal v_Stream As System.IO.Stream) As XmlReader

        'Check if standalide file or in a archieve
        If TypeOf v_Stream Is FileStream Then
            FilePath = CType(v_Stream, FileStream).Name
        Else
            FilePath = Application.ExecutablePath
        End If

        Me.m_ValidateErrorMessage = ""
        Dim myReader As XmlReader = XmlReader.Create(v_Stream)

        Return myReader
    End Function

    ''' <summary>
    ''' Resolves the name under StartupPath\PlugIns and throws if the full path lands outside that
    ''' folder. "Shapes.dll" gives "&lt;startup&gt;\PlugIns\Shapes.dll", while "..\x.dll" or an
    ''' absolute path elsewhere is rejected.
    ''' </summary>
    Private Shared Function GetPlugInPath(ByVal v_PlugIn As String) As String
        Dim baseDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(Application.StartupPath, "PlugIns"))
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, v_PlugIn))
        If Not fullPath.StartsWith(baseDir & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.Exception("Invalid plug-in path " & v_PlugIn)
        End If
        Return fullPath
    End Function

#End Region

#Region "Public Methods for Export"

#Region "Save Functions"

    ''' <summary>
    ''' Writes the envelope: root xml with xmlns:xsi, xmlns:tp bound to the file-type SchemaName and
    ''' xsi:type "tp:xml", then the classes header, then "element" around WriteXml's output.
    ''' XmlWriter.Create leaves CloseOutput False, so closing the writer leaves the stream open for
    ''' the caller.
    ''' </summary>
    Public Sub Save(ByVal v_Stream As Stream)

        m_Saving = True

        Try
            If m_FileTypeSchema.TagSchemaBase = "" Then
                Throw New System.Exception("File type schema is not defined!")
            End If

            'Check if standalide file or in a archieve
            If TypeOf v_Stream Is FileStream Then
                FilePath = CType(v_Stream, FileStream).Name
            Else
                FilePath = Application.ExecutablePath
            End If

            'create a xml writer
            Dim writer As XmlWriter = XmlWriter.Create(v_Stream)

            'start the document
            writer.WriteStartDocument()
            'start the main element
            writer.WriteStartElement("n3d", "xml", "BELSAZO.XML")

            writer.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            writer.WriteAttributeString("xmlns", "tp", Nothing, m_FileTypeSchema.SchemaType.SchemaName)
            ' The reading methods resolve the prefix "tp" back to SchemaName through this xmlns:tp
            ' declaration.
            writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "tp:xml")

            writer.WriteStartElement("classes", "BELSAZO.XML")
            ' The header precedes the payload. Load reads it first to know which schemas to
            ' validate the payload with.
            WriteClasses(writer)
            writer.WriteEndElement()

            writer.WriteStartElement("element", "BELSAZO.XML")
            WriteXml(writer)
            writer.WriteEndElement()

            writer.WriteEndElement()

            'end the document
            writer.WriteEndDocument()
            'close the xml writer
            writer.Close()
        Catch ex As System.Exception
            Throw ex
        Finally
            m_Saving = False
        End Try
    End Sub

    ''' <summary>
    ''' FileMode.Create truncates an existing file, so a failure part-way leaves it incomplete.
    ''' </summary>
    Public Sub Save(ByVal v_FilePath As String)
        Dim Stream As System.IO.Stream = Nothing

        Try
            Stream = New FileStream(v_FilePath, FileMode.Create)
            Me.Save(Stream)
        Catch ex As System.Exception
            Throw ex
        Finally
            If Stream IsNot Nothing Then Stream.Close()
            Stream = Nothing
        End Try
    End Sub

#End Region

#End Region

#Region "Public Methods for Read/write from/to xml"

#Region "WRITER"

    ''' <summary>
    ''' The base version stores the arguments unchanged. Derived types override it to choose their
    ''' own tag, prefix and namespace.
    ''' </summary>
    Protected Overridable Sub SetWriterMainTag(ByVal v_MainElementTag As String, _
                                                ByVal v_MainElementPrefix As String, _
                                                ByVal v_MainElementNS As String, _
                                                ByVal v_XSITypeValue As String, _
                                                ByVal v_XSITypePrefix As String, _
                                                ByVal v_MainElementWriteClass As Boolean)

        m_FileTypeSchema.setMainElement(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)

    End Sub

    ''' <summary>
    ''' Order matters: configure the main tag, open the element, write namespace declarations,
    ''' xsi:type, the class attribute and custom attributes, then child content. XmlWriter accepts
    ''' attributes only before content, so WriteXml_NextSibling comes last.
    ''' </summary>
    Public Overridable Sub StandardWriterXML(ByVal writer As XmlWriter)

        '<item xsi:type="element"> si mettono in un sotto elemento del tag <element>
        Me.SetWriterMainTag("", "", "", "", "", False)


        If m_FileTypeSchema.MainElementPrefix <> "" Then
            writer.WriteStartElement(m_FileTypeSchema.MainElementPrefix, m_FileTypeSchema.MainElementTag, m_FileTypeSchema.MainElementNS)
        Else
            writer.WriteStartElement(m_FileTypeSchema.MainElementTag, m_FileTypeSchema.MainElementNS)
        End If

        WriteSchemasForWriter(writer)

        ' Binds XSITypePrefix to the highest-version schema's namespace, so an XSITypeValue such
        ' as "et:element" resolves.
        If Me.GetN3DSchemaByVersion(Me.GetMaxVersion).SchemaName <> "" Then
            writer.WriteAttributeString("xmlns", m_FileTypeSchema.XSITypePrefix, Nothing, Me.GetN3DSchemaByVersion(Me.GetMaxVersion).SchemaName)
        End If

        If m_FileTypeSchema.XSITypeValue <> "" Then
            writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", m_FileTypeSchema.XSITypeValue)
        End If

        If m_FileTypeSchema.MainElementWriteClass = True Then
            ' Produces "Full.Type.Name PlugIn.dll", the form that ReadClassesTag, ValidateXml and
            ' Load split on the space.
            Dim Name As String = Me.GetType.ToString
            Dim PlugIn As String = Me.GetPlugIn
            If PlugIn <> "" Then Name &= " " & PlugIn
            writer.WriteAttributeString("class", Name)
        End If

        ' Collected through the keyed bag, so an attribute added twice is written once, with its
        ' last value.
        Dim myAttributes As New Attributes
        'Set the Attributes
        Me.WriteAttributes(myAttributes)

        For Each Attribute As Attribute In myAttributes
            writer.WriteStartAttribute(Attribute.Name)
            writer.WriteValue(Attribute.Value)
            writer.WriteEndAttribute()
        Next
        myAttributes.Dispose()

        'write the xml data 
        WriteXml_NextSibling(writer)

        writer.WriteEndElement()

    End Sub

    ''' <summary>
    ''' IXmlSerializable entry point. Save calls it inside the payload "element" wrapper.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        StandardWriterXML(writer)
    End Sub

    ''' <summary>
    ''' Hook: add each attribute of the main element with Attributes.Add.
    ''' </summary>
    Public Overridable Sub WriteAttributes(ByRef Attributes As Attributes)

    End Sub

    ''' <summary>
    ''' Hook: write child elements. It runs after all attributes are written.
    ''' </summary>
    Protected Overridable Sub WriteXml_NextSibling(ByVal writer As XmlWriter)

    End Sub


#End Region

#Region "READER"
    ''' <summary>
    ''' The FileStream is seekable, which Load(Stream, Boolean) needs. Errors are rethrown with
    ''' their message only.
    ''' </summary>
    Public Overridable Function Load(ByVal v_FileName As String, ByVal v_CreateClass As Boolean) As Object
        Dim Stream As System.IO.Stream = Nothing

        Try
            Stream = New FileStream(v_FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return Me.Load(Stream, v_CreateClass)
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If Stream IsNot Nothing Then Stream.Close()
            Stream = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the stream twice. The first pass checks the root, resolves its file type and reads the
    ''' classes header into m_Classes, from which a schema set is built. The stream is then rewound,
    ''' reread through a validating reader, and the first payload element must derive from
    ''' TagSchemaBase. With v_CreateClass it builds the class named in that element and returns it;
    ''' otherwise it reads into Me and returns Nothing. Every failure is rethrown as "XML file type
    ''' mismatch!" plus the message.
    ''' </summary>
    Public Overridable Function Load(ByVal v_Stream As System.IO.Stream, ByVal v_CreateClass As Boolean) As Object
        Dim reader As XmlReader = Nothing
        Dim readerValid As XmlReader = Nothing

        Try
            ' A fresh list for this load. Objects created during ReadXml append their callbacks to
            ' it.
            m_CloseFuctions = New List(Of CloseFunction)
            'Load the Stream
            reader = Load(v_Stream)

            '''''''''Read the file type
            Do Until reader.Read = False OrElse reader.NodeType = XmlNodeType.Element
            Loop

            If reader.LocalName = "xml" And reader.NamespaceURI = "BELSAZO.XML" Then
                Dim fileSchemaName As String = reader.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                Dim tmp As String() = Split(fileSchemaName, ":")
                If tmp.Length = 2 Then
                    fileSchemaName = tmp(0)
                    fileSchemaName = reader.GetAttribute("xmlns:" & fileSchemaName)
                End If

                If fileSchemaName = m_FileTypeSchema.SchemaType.SchemaName Then
                    If reader.ReadToFollowing("classes", "BELSAZO.XML") Then
                        m_Classes = ReadClassesTag(reader)

                        ' Each listed class is instantiated once here only to obtain its schemas.
                        Dim schemaSet As XmlSchemaSet = Me.GetSchemaSetByClasses(m_Classes)

                        ' Closing the reader leaves the stream open (CloseInput is False). The
                        ' stream must support Seek for the second pass.
                        reader.Close()
                        v_Stream.Seek(0, SeekOrigin.Begin)

                        reader = Load(v_Stream)
                        ' readerValid wraps the new reader, so validation happens as readerValid
                        ' advances and the validation handler throws on the first problem.
                        readerValid = GetReaderWithValidation(reader, schemaSet)

                        If readerValid.ReadToFollowing("element", "BELSAZO.XML") Then
                            Do Until readerValid.Read = False OrElse readerValid.NodeType = XmlNodeType.Element
                            Loop

                            ' SchemaInfo.SchemaType is the type the validator assigned to this
                            ' element. Nothing makes the search return False and the file is
                            ' rejected.
                            If Me.SearchSchemaNameSpace(readerValid.SchemaInfo.SchemaType, Me.m_FileTypeSchema.TagSchemaBase) Then
                                If v_CreateClass = True Then
                                    ' The wrapped reader sits on the same node as readerValid, so
                                    ' this reads the class attribute of the current payload
                                    ' element.
                                    Dim className As String = reader.GetAttribute("class")

                                    ' A missing attribute gives Nothing, which Visual Basic also
                                    ' treats as equal to "".
                                    If className = "" Then
                                        Return Nothing
                                    Else
                                        Dim PlugIn As String = ""
                                        If className.IndexOf(" ") > 0 Then
                                            PlugIn = Split(className, " ")(1)
                                            className = Split(className, " ")(0)
                                        End If
                                        Dim currAssembly As System.Reflection.Assembly
                                        If PlugIn <> "" Then
                                            currAssembly = System.Reflection.Assembly.LoadFile(GetPlugInPath(PlugIn))
                                        Else
                                            currAssembly = System.Reflection.Assembly.GetExecutingAssembly
                                        End If


                                        ' CreateInstance returns Nothing for an unknown name, and
                                        ' the next line then throws, which is reported as a type
                                        ' mismatch.
                                        Dim [myBase] As BELSAZO.Element.BaseElement = currAssembly.CreateInstance(className)
                                        ' ReadSubtree limits the reader to this element and its
                                        ' descendants. StandardReadXML closes it, which moves
                                        ' readerValid past the subtree.
                                        [myBase].ReadXml(readerValid.ReadSubtree)
                                        ' Runs every callback registered during the read, in
                                        ' registration order, after the whole tree exists.
                                        For Each item As CloseFunction In m_CloseFuctions
                                            item.fun.Invoke(item.element)
                                        Next
                                        m_CloseFuctions.Clear()

                                        Return [myBase]
                                    End If
                                Else
                                    Me.ReadXml(readerValid.ReadSubtree)
                                    For Each item As CloseFunction In m_CloseFuctions
                                        item.fun.Invoke(item.element)
                                    Next
                                    m_CloseFuctions.Clear()
                                End If
                            Else
                                Throw New System.Exception("File not valid.")
                            End If
                        Else
                            Throw New System.Exception("File not valid.")
                        End If
                    Else
                        Throw New System.Exception("File not valid.")
                    End If
                Else
                    Throw New System.Exception("File not valid.")
                End If
            Else
                Throw New System.Exception("File not valid.")
            End If
            ' Reached only when the payload was read into Me.
            Return Nothing

        Catch ex As System.Exception
            ' The inner exception is not kept, so nested failures show as a chain of messages.
            Throw New System.Exception("XML file type mismatch!" & vbNewLine & ex.Message)
        Finally
            ' The validating wrapper is closed before the reader it wraps.
            If readerValid IsNot Nothing Then readerValid.Close()
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function

#Region "Standard Reader functions"
    ''' <summary>
    ''' The base version stores the argument unchanged. With StandardReadXML's "", no element name
    ''' matches until an override sets a real tag.
    ''' </summary>
    Protected Overridable Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        m_FileTypeSchema.setMainElement(v_MainElementTag)
    End Sub

    ''' <summary>
    ''' Calls BeforeReadXml, then takes this class's version from the header and sets the main tag.
    ''' Then it loops: the main element's attributes go to ReadAttributes, every other element goes
    ''' to ReadXml_NextSibling, and the main element's end tag stops the loop. Finally it closes the
    ''' reader and calls AfterReadXml. An exception skips AfterReadXml and the close.
    ''' </summary>
    Public Overridable Sub StandardReadXML(ByVal reader As XmlReader)
        Try
            'Inizializzaize the object
            Me.BeforeReadXml()

            'Get the version of the class
            Me.m_FileVersion = Me.GetVersion()

            'Set the MainTag
            SetReaderMainTag("")

            'Leggi il file
            While reader.Read
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.LocalName = m_FileTypeSchema.MainElementTag Then
                        ' Wraps the reader while it is positioned on the main element, so
                        ' ReadAttributes overrides can call Read("name") on it.
                        Dim myAttributes As New Attributes(reader)
                        ReadAttributes(myAttributes, Me.m_FileVersion)

                        myAttributes.Dispose()
                    Else
                        ' The handler receives the reader on the child's start tag. Whatever it
                        ' consumes is not seen by this loop, and the next Read continues from
                        ' where the handler leaves the reader.
                        ReadXml_NextSibling(reader.LocalName, reader)
                    End If
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.LocalName = m_FileTypeSchema.MainElementTag Then
                        Exit While
                    End If
                End If
            End While
            ' When the reader is a subtree reader from Load, closing it advances the parent reader
            ' past the subtree.
            reader.Close()

            Me.AfterReadXml()

        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' IXmlSerializable entry point, also used by Load for both the created object and Me.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        StandardReadXML(reader)
    End Sub

    ''' <summary>
    ''' Hook that runs before any node is read, e.g. to reset the object's content.
    ''' </summary>
    Protected Overridable Sub BeforeReadXml()

    End Sub

    ''' <summary>
    ''' Hook that runs after the main element's end tag, before Load invokes the close callbacks.
    ''' </summary>
    Protected Overridable Sub AfterReadXml()

    End Sub


    ''' <summary>
    ''' Hook for each element other than the main tag. LocalName is the element's name.
    ''' </summary>
    Protected Overridable Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As XmlReader)

    End Sub

    ''' <summary>
    ''' Hook for the main element's attributes. The file's version for this class is already in
    ''' m_FileVersion.
    ''' </summary>
    Public Overridable Sub ReadAttributes(ByRef Attributes As Attributes)

    End Sub

    ''' <summary>
    ''' Stores the version before dispatching, so ReadAttributes overrides can branch on
    ''' m_FileVersion.
    ''' </summary>
    Public Sub ReadAttributes(ByRef Attributes As Attributes, ByVal Version As Single)
        m_FileVersion = Version
        ReadAttributes(Attributes)
    End Sub


    ''' <summary>
    ''' Collects every "class" element until the "classes" end tag and splits each class attribute
    ''' into name and plug-in. Versions are parsed with FileManager.EngCultureInfo, the culture
    ''' WriteClasses formats with, so "1.5" reads the same under any locale. A "class" element
    ''' lacking class or version makes it throw.
    ''' </summary>
    Private Function ReadClassesTag(ByVal reader As XmlReader) As List(Of [Class])
        ' The local list shadows the shared field. Load stores the returned list into the shared
        ' one.
        Dim m_Classes As New Collections.Generic.List(Of [Class])
        Try
            Dim tmpClass As String
            Dim PlugIn As String
            Dim Info As String
            Dim Version As Single
            Do While reader.Read
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.LocalName = "class" Then
                        tmpClass = reader.GetAttribute("class")
                        PlugIn = ""
                        If tmpClass.IndexOf(" ") > 0 Then
                            PlugIn = Split(tmpClass, " ")(1)
                            tmpClass = Split(tmpClass, " ")(0)
                        End If
                        Info = reader.GetAttribute("info")
                        Version = Single.Parse(reader.GetAttribute("version"), BELSAZO.File.FileManager.EngCultureInfo)
                        m_Classes.Add(New [Class](tmpClass, PlugIn, Info, Version))
                    End If
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.LocalName = "classes" Then
                        Exit Do
                    End If
                End If
            Loop
            Return m_Classes
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Get the version number of the class base to the saved Classes
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetVersion() As Single

        ' The first header entry with this type's full name supplies the version, and 0 means this
        ' type is not listed. Depends on m_Classes having been filled by a Load.
        Dim FullName As String = Me.GetType.FullName

        If FullName IsNot Nothing Then
            For Each m_Class As [Class] In m_Classes
                If m_Class.Name = FullName Then
                    Return m_Class.Version
                End If
            Next
        End If

        Return 0

    End Function
#End Region

#Region "Standard Writer functions"

    ''' <summary>
    ''' Declares the writer prefix of the highest-version schema and of each inner schema. Entries
    ''' with an empty or Nothing prefix are skipped.
    ''' </summary>
    Private Sub WriteSchemasForWriter(ByVal writer As XmlWriter)
        Dim XmlSchema As SchemaType = Me.GetN3DSchemaByVersion(Me.GetMaxVersion)
        If XmlSchema.PrefixForWriter <> "" Then
            writer.WriteAttributeString("xmlns", XmlSchema.PrefixForWriter, Nothing, XmlSchema.SchemaName)
        End If
        If XmlSchema.InnerSchemas IsNot Nothing Then
            For Each item As SchemaType In XmlSchema.InnerSchemas
                If item.PrefixForWriter <> "" Then
                    writer.WriteAttributeString("xmlns", item.PrefixForWriter, Nothing, item.SchemaName)
                End If
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' GetClasses gathers entries for this object and anything an override adds. Duplicates with
    ''' the same name, version and plug-in are then dropped, keeping first-seen order, so two Box
    ''' objects at version 1.0 produce one header line.
    ''' </summary>
    Private Sub WriteClasses(ByVal writer As XmlWriter)

        Dim colClass As New Collection
        Dim listClass As New List(Of [Class])
        Dim PlugIn As String
        Dim Name As String

        GetClasses(colClass)
        For Each item As [Class] In colClass
            Dim bFound As Boolean = False
            For Each check As [Class] In listClass
                If item.Name = check.Name And _
                    item.Version = check.Version And _
                    item.PlugIn = check.PlugIn Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound = False Then listClass.Add(item)
        Next

        For Each [myClass] As [Class] In listClass

            writer.WriteStartElement("class", "BELSAZO.XML")
            Name = [myClass].Name
            PlugIn = [myClass].PlugIn
            If PlugIn <> "" Then Name &= " " & PlugIn

            writer.WriteAttributeString("class", Name)
            ' Formatted with FileManager.EngCultureInfo so ReadClassesTag can parse it back on any
            ' locale.
            writer.WriteAttributeString("version", [myClass].Version.ToString(BELSAZO.File.FileManager.EngCultureInfo))
            If [myClass].Info <> "" Then
                writer.WriteAttributeString("info", [myClass].Info)
            End If
            writer.WriteEndElement()
        Next
        colClass.Clear()
        listClass.Clear()
    End Sub

    ''' <summary>
    ''' The base version adds only this object, keyed by its hash code as text. Overrides add
    ''' contained objects so their types appear in the header. Collection.Add throws if that key is
    ''' already present.
    ''' </summary>
    Public Overridable Sub GetClasses(ByVal v_colClass As Collection)
        v_colClass.Add(Me.GetClass(), CStr(GetHashCode()))
    End Sub

    ''' <summary>
    ''' Uses the highest registered version, so files always record the version that
    ''' StandardWriterXML writes.
    ''' </summary>
    Public Function GetClass() As [Class]
        Return New [Class](Me.GetType().ToString(), Me.GetPlugIn, m_FileInfo, Me.GetMaxVersion())
    End Function

    Private Function GetPlugIn() As String
        Dim tmpa() As String = Split(System.Reflection.Assembly.GetAssembly(Me.GetType).FullName, ",")
        If tmpa.Length > 1 Then
            If tmpa(0) = "BELSAZO" Then
                Return ""
            Else
                Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetAssembly(Me.GetType).CodeBase)
            End If
        Else
            Return ""
        End If
    End Function
#End Region

End Class
