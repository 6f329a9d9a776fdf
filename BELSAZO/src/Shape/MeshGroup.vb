' Defines polygon groups taken from a mesh by index, each with its own material, along with the
' per-mesh collection that owns them, property-grid converters, and a mesh view over one group. A
' MeshGroup holds polygon indices and copies them into its parent mesh's GroupPolyIndices slot at
' its Index. MeshGroups.Add sets that index, the parent and the XML namespace that
' SetWriterMainTag later reads. Material changes go through the material in-connection, whose
' onLinked handler starts a material undo action and registers the group with the new material.
' Groups are saved as a MeshGroup element with a space-separated poligons attribute and read back
' by MeshGroups.StandardReadXML. MeshGroup2Mesh copies one group's polygons out of the parent mesh
' and passes drawing and ray queries on to the parent mesh.
Option Compare Text

Imports BELSAZO.XML
Imports BELSAZO.Exception
Imports BELSAZO.Element
Imports BELSAZO.Material
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection

Namespace Shape
    ''' <summary>
    ''' This class represents a set of poligons from a precedent Mesh. Triangulated group are not allowed.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(MeshGroupConverter))> _
    <XML.FileSchema("BELSAZO.XML.MeshGroup")> _
  Public Class MeshGroup : Inherits Node.BaseNode _
        : Implements Undo.IUndo(Of MeshGroup.UndoAction) _
    , Material.IHasMaterial
        'Private fields

        Protected m_PoligonIndices() As Integer

        ''' <summary>
        ''' Raised after the node in-connection reports a link, passing the connection that changed.
        ''' </summary>
        Event onConnectionLinkUpdated(ByVal Source As Node.Connection.BaseConnection)

        ''' <summary>
        ''' The material now applied; only SetMaterialNoConnection assigns it, so it follows the
        ''' link on m_ConnMaterial rather than being set directly.
        ''' </summary>
        Protected WithEvents m_Material As Material.BaseMaterial
        ''' <summary>
        ''' In-connection stored under the key "Material"; linking it to a material's "Material"
        ''' out-connection is how the group's material is chosen.
        ''' </summary>
        Private WithEvents m_ConnMaterial As Node.Connection.BaseMaterial
        ''' <summary>
        ''' Node in-connection whose onLinked event is handled below; in this class it is only ever
        ''' cleared, on dispose.
        ''' </summary>
        Protected WithEvents m_InConnection As Node.Connection.BaseConnection

        ''' <summary>
        ''' Owning collection, set by MeshGroups.Add; while it is set, polygon index changes are
        ''' copied into its parent mesh.
        ''' </summary>
        Protected m_ParentMeshGroups As MeshGroups
        ''' <summary>
        ''' Supplies the Prefix and hm used for the main XML tag when writing.
        ''' </summary>
        Protected m_ParentNameSpace As XML.NameSpace

        ''' <summary>
        ''' Emptied at the start of each StandardWriterXML call.
        ''' </summary>
        Private m_arNodesSaved As Collection
        ''' <summary>
        ''' Alias names given to MeshGroups.Add; a Nothing value is stored as an empty array.
        ''' </summary>
        Private m_arAlias() As String
        ''' <summary>
        ''' Slot in the parent mesh's GroupPolyIndices; MeshGroups.Add sets it to the collection
        ''' count plus one.
        ''' </summary>
        Private m_Index As Short

        Public Sub New()
            MyBase.New(False)
            Initialize()
        End Sub

        ''' <summary>
        ''' Shared by the constructor and Clear: the key starts as the current name, the saved-node
        ''' and alias lists start empty, and the inherited Material in-connection is replaced by a
        ''' BaseMaterial connection owned by this group.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_strKey = Me.m_Name
                Me.m_arNodesSaved = New Collection
                Me.m_arAlias = New String() {}
                ' The old entry is removed first so the replacement can be added under the same
                ' "Material" key.
                Me.m_colInConnection.Remove("Material")
                Me.m_ConnMaterial = New Node.Connection.BaseMaterial(Me)
                Me.m_colInConnection.Add(Me.m_ConnMaterial, "Material", False)
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Resets the base state and then reruns Initialize, so the group gets fresh lists and a
        ''' new material connection object instead of reusing the earlier one.
        ''' </summary>
        Public Overridable Overloads Sub Clear()
            Try
                MyBase.Clear()
                Me.Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Avoid recursive calls
            If Not Me.m_Disposed Then
                If disposing Then
                    ' Dispose of the properties on the object
                    If Me.m_Material IsNot Nothing Then
                        Dim Mat As BELSAZO.Material.BaseMaterial
                        Mat = Me.m_Material

                        ' The material connection is unlinked before the checks below, so
                        ' ClientCount is read after the group has released its link.
                        Me.m_ConnMaterial.LinkedConnection = Nothing

                        If Not Mat Is Nothing Then
                            ' The material is disposed only when it has no clients left and
                            ' belongs to no parent; a material still used elsewhere or held in a
                            ' parent list survives.
                            If Mat.ClientCount = 0 And Mat.Parent Is Nothing Then
                                Mat.Dispose()
                            End If
                            Mat = Nothing
                        End If
                    End If
                    If Me.m_arNodesSaved IsNot Nothing Then
                        Me.m_arNodesSaved.Clear()
                    End If
                    Me.m_arAlias = New String() {}
                End If
                ' These run on the first Dispose whether or not managed state is being disposed,
                ' so the lists are Nothing afterwards.
                Me.m_InConnection = Nothing
                Me.m_arNodesSaved = Nothing
                Me.m_arAlias = Nothing
            End If
            ' Release objects to the garbage collector
            MyBase.Dispose(disposing)

            ' Perform one-time disposal tasks
            Me.m_Disposed = True
        End Sub

        ''' <summary>
        ''' Group name
        ''' </summary>
        <System.ComponentModel.Browsable(True)> _
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal Value As String)
                MyBase.Name = Value
            End Set
        End Property
        ''' <summary>
        ''' Keeps the array reference itself, not a copy. When the group already belongs to a
        ''' MeshGroups, the same reference is written into the parent mesh's GroupPolyIndices at
        ''' m_Index, so later element changes are seen on both sides.
        ''' </summary>
        Public Sub set_PoligonIndices(ByRef Value() As Integer)
            Me.m_PoligonIndices = Value
            If Not Me.m_ParentMeshGroups Is Nothing Then
                Me.m_ParentMeshGroups.ParentMesh.GroupPolyIndices(Me.m_Index) = Me.m_PoligonIndices
            End If
        End Sub
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property PoligonIndices() As Integer()
            Get
                Return Me.m_PoligonIndices
            End Get
        End Property
#Region "Material"
        ''' <summary>
        ''' Color or Texture on the entire group.
        ''' </summary>
        <ComponentModel.Category("Instance"), _
          ComponentModel.DefaultValue(CObj(Nothing)) _
        > _
          Public Overridable Property Material() As Material.BaseMaterial Implements IHasMaterial.Material
            Get
                Return Me.m_Material
            End Get
            Set(ByVal Value As Material.BaseMaterial)
                ' Only the link changes here; m_Material itself is assigned only by
                ' SetMaterialNoConnection, which the onLinked handler of m_ConnMaterial calls. A
                ' non-null material is linked through its out-connection keyed "Material".
                If Value Is Nothing Then
                    Me.m_ConnMaterial.LinkedConnection = Nothing
                Else
                    Me.m_ConnMaterial.LinkedConnection = Value.OutConnections.Item("Material")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Node
        ''' </summary>
        ''' <returns>Material inconnection</returns>
        ''' <remarks>No undo</remarks>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property MaterialLink() As Node.Connection.BaseMaterial
            Get
                Return Me.m_ConnMaterial
            End Get
        End Property
        ''' <summary>
        ''' With no linked connection, Mat stays Nothing and the material is cleared. With a linked
        ''' node that is not a BaseMaterial, the handler returns and keeps the current material.
        ''' Otherwise the material undo action is started while m_Material still holds the old
        ''' material, and it is ended after the switch.
        ''' </summary>
        Private Sub m_ConnMaterial_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnMaterial.onLinked
            Dim Mat As Material.BaseMaterial = Nothing

            If Not Source.LinkedConnection Is Nothing Then
                If TypeOf Source.LinkedConnection.Node Is Material.BaseMaterial Then
                    Mat = Source.LinkedConnection.Node
                Else
                    Exit Sub
                End If
            End If
            Dim UndoIndex As Integer
            UndoIndex = Me.PushActionStart(UndoAction.material)
            Me.SetMaterialNoConnection(Mat)
            Me.PushActionEnd(UndoIndex)

        End Sub
        ''' <summary>
        ''' Material without undo
        ''' </summary>
        Public Overridable Sub SetMaterialNoConnection(ByVal value As Material.BaseMaterial)
            If Me.m_Material IsNot Nothing Then
                If Not Me.m_Material.Equals(value) Then
                    Me.m_Material.RemoveInstance(Me)
                    Me.m_Material = Nothing
                End If
            End If

            If value IsNot Nothing Then
                Me.m_Material = value
                Me.m_Material.AddInstance(Me)
            Else
                Me.m_Material = Nothing
            End If
        End Sub
#End Region
        ''' <summary>
        ''' When a group is put in MeshGroups, the latter is the Parent property
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property ParentMeshGroups() As MeshGroups
            Get
                Return Me.m_ParentMeshGroups
            End Get
            Set(ByVal Value As MeshGroups)
                Me.m_ParentMeshGroups = Value
                ' Setting the parent writes m_PoligonIndices into the parent mesh's slot at
                ' m_Index right away, so Index must already be set, which MeshGroups.Add does
                ' first.
                If Not Me.m_ParentMeshGroups Is Nothing Then
                    Me.m_ParentMeshGroups.ParentMesh.GroupPolyIndices(Me.m_Index) = Me.m_PoligonIndices
                End If
            End Set
        End Property
        <System.ComponentModel.Browsable(False)> _
  Public Property ParentNameSpace() As XML.NameSpace
            Get
                Return Me.m_ParentNameSpace
            End Get
            Set(ByVal Value As XML.NameSpace)
                Me.m_ParentNameSpace = Value
            End Set
        End Property
        ''' <summary>
        ''' Ref. in connection
        ''' </summary>
        ''' <remarks>No undo</remarks>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property InConnection() As Node.Connection.BaseConnection
            Get
                Return Me.m_InConnection
            End Get
        End Property
        ''' <summary>
        ''' Node
        ''' </summary>
        ''' <returns>Node inconnection</returns>
        ''' <remarks>No undo</remarks>
        <System.ComponentModel.TypeConverter(GetType(Node.Connection.ConnectionConverter)) _
            , System.ComponentModel.Browsable(False) _
            , System.ComponentModel.DisplayName("Node")> _
        <System.ComponentModel.Editor(GetType(Node.Connection.ConnectionEditor), GetType(System.Drawing.Design.UITypeEditor)) _
        , System.ComponentModel.DefaultValue(CObj(Nothing)) _
        , System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.Repaint) _
        > _
  Public Property InConnectionLinked() As Node.Connection.BaseConnection
            Get
                ' Both the getter and the setter go through m_InConnection, so they need it to be
                ' non-null.
                Return Me.m_InConnection.LinkedConnection
            End Get
            Set(ByVal Value As Node.Connection.BaseConnection)
                Me.m_InConnection.LinkedConnection = Value
            End Set
        End Property

        ''' <summary>
        ''' The connection finishes its own link handling before listeners of
        ''' onConnectionLinkUpdated are told.
        ''' </summary>
        Private Sub m_InConnection_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_InConnection.onLinked
            Me.m_InConnection.ConnectionIsLinked()
            RaiseEvent onConnectionLinkUpdated(Source)
        End Sub

        Friend Property [Alias]() As String()
            Set(ByVal Value As String())
                ' Nothing is stored as an empty array, so after a set the getter returns an array.
                If Value IsNot Nothing Then
                    Me.m_arAlias = Value
                Else
                    Me.m_arAlias = New String() {}
                End If

            End Set
            Get
                Return Me.m_arAlias
            End Get
        End Property

        Friend Property Index() As Short
            Get
                Return Me.m_Index
            End Get
            Set(ByVal Value As Short)
                Me.m_Index = Value
            End Set
        End Property

        ''' <summary>
        ''' The argument is not compared with the current material; the group's material is cleared
        ''' through the Material property, which also unlinks the connection.
        ''' </summary>
        Friend Sub RemoveMaterial(ByVal MaterialToRemove As Material.BaseMaterial) Implements IHasMaterial.RemoveMaterial
            Me.Material = Nothing
        End Sub

        'Undo process
#Region "Region Undo"
        ''' <summary>
        ''' PushUndo and PopUndo here handle only material; name goes to the base class through
        ''' their Case Else branches.
        ''' </summary>
        Public Enum UndoAction
            name
            material
        End Enum
        Public Overloads Function PushActionStart(ByVal v_UndoAction As MeshGroup.UndoAction) As Integer _
          Implements Undo.IUndo(Of MeshGroup.UndoAction).PushActionStart
            ' Casting to [Enum] picks the base overload, which takes the action from there as a
            ' plain [Enum] value.
            Return Me.PushActionStart(CType(v_UndoAction, [Enum]))
        End Function
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Dim v_UndoAction As MeshGroup.UndoAction = r_UndoValue.ActionEnum
            Select Case v_UndoAction
                Case UndoAction.material
                    ' The empty string is the marker PushUndo stores when the group had no
                    ' material. Any other value is a material key, looked up in the scene of the
                    ' first instance of the mesh that is in one; a key not found there leaves the
                    ' current material in place.
                    If r_UndoValue.Value = "" Then
                        Me.Material = Nothing
                    Else
                        Dim v_Scene As Scene = Me.GetScene()
                        If v_Scene IsNot Nothing AndAlso v_Scene.Materials.Contains(r_UndoValue.Value) Then Me.Material = v_Scene.Materials(r_UndoValue.Value)
                    End If
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub
        ''' <summary>
        ''' The scene of the first instance of the mesh whose parent list has a parent, or Nothing.
        ''' </summary>
        Friend Function GetScene() As Scene
            ' Needs the group to belong to a MeshGroups. Instances that are not BaseInstance, or
            ' whose Instances list has no parent, are skipped; the first parent found is returned.
            For Each v_Instance As Instance.IHasShape In Me.m_ParentMeshGroups.ParentMesh.Instances
                Dim v_Elements As Instance.Instances = If(TypeOf v_Instance Is Instance.BaseInstance, CType(v_Instance, Instance.BaseInstance).Parent, Nothing)
                If v_Elements IsNot Nothing AndAlso v_Elements.Parent IsNot Nothing Then Return v_Elements.Parent
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Walks the instance tree depth-first and fills consecutive slots of UndoInstances,
        ''' raising the shared ByRef index before each write. Starting from -1 with a root object
        ''' that has a shape and one child without one, the root goes to 0, its shape to 1 and the
        ''' child to 2.
        ''' </summary>
        Private Overloads Sub ApplyInstanceUndoByIndex(ByVal v_UndoValue As Undo.UndoValue, ByVal objInstance As Instance.BaseInstance, ByRef v_Index As Integer)
            Dim objChildren As Instance.BaseInstance

            Try
                v_Index = v_Index + 1

                v_UndoValue.UndoInstances.Values(v_Index).Instance = objInstance

                ' Only non-primitive objects add their shape as an extra slot, placed right after
                ' the object and before its children.
                If TypeOf (objInstance) Is Instance.BaseObject And Not TypeOf (objInstance) Is Instance.Object.BasePrimitive Then
                    If Not objInstance.Shape Is Nothing Then
                        v_Index = v_Index + 1
                        v_UndoValue.UndoInstances.Values(v_Index).Instance = objInstance.Shape
                    End If
                End If

                ' Each child recurses with the same ByRef index, so later siblings continue after
                ' the earlier sibling's whole subtree.
                For Each objChildren In objInstance.Children
                    ApplyInstanceUndoByIndex(v_UndoValue, objChildren, v_Index)
                Next objChildren
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' For a material action, Value holds the material's key, or the empty string when there is
        ''' none, which is the marker PopUndo checks. For example, a group using a material keyed
        ''' "Red" stores "Red" and the description Set material of '&lt;group name&gt;'.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As Undo.UndoValue
            PushUndo = New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.material
                    If Not Me.m_Material Is Nothing Then
                        PushUndo.Value = Me.m_Material.Key
                    Else
                        PushUndo.Value = ""
                    End If
                    PushUndo.Description = "Set material of '" & Me.m_Name & "'"
                Case Else
                    ' For any other action, the base result replaces the UndoValue built above.
                    PushUndo = MyBase.PushUndo(v_UndoAction)
            End Select
        End Function
        ''' <summary>
        ''' Builds a bare entry that carries only the action and the key; it sets no Value or
        ''' Description and does not check v_UndoAction against UndoAction.
        ''' </summary>
        Protected Overloads Overrides Function PushUndo(ByVal v_UndoAction As [Enum], ByVal v_Key As String) As Undo.UndoValue
            PushUndo = New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            PushUndo.Key = v_Key
        End Function
#End Region

        'Schema section.
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            ' Registers the group schema with three inner schemas it depends on: base node (prefix
            ' bn), connections, and the material connection. All are version 1.0 and come from the
            ' Schemas resource manager.
            Dim Schema As New XML.SchemaType("BELSAZO.Shape.MeshGroup", "Schemas/BELSAZO.Shape.MeshGroup.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(Schema)
        End Sub

        'Saving section
        Public Overrides Sub StandardWriterXML(ByVal writer As System.Xml.XmlWriter)
            ' Each save starts with an empty saved-node list before the base writer runs.
            Me.m_arNodesSaved.Clear()
            MyBase.StandardWriterXML(writer)
        End Sub
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String _
            , ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String _
            , ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean _
            )
            ' The passed tag values are ignored: the element is named MeshGroup in the group's own
            ' namespace. ParentNameSpace must therefore be set, as MeshGroups.Add does; otherwise
            ' this line fails on Nothing.
            MyBase.SetWriterMainTag("MeshGroup", Me.m_ParentNameSpace.Prefix, Me.m_ParentNameSpace.hm, Me.GetXsiTypeAttribute, "nt", True)
        End Sub
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' Writes the indices as one attribute separated by single spaces, so {4, 7, 12}
            ' becomes "4 7 12" and an empty array gives an empty string. Array.ConvertAll throws
            ' ArgumentNullException if the indices were never set.
            Attributes.Add(New XML.Attribute("poligons", String.Join(" ", Array.ConvertAll(Of Integer, String)(Me.m_PoligonIndices, Function(x) x.ToString))))
        End Sub
        ''' <summary>
        ''' Returns an empty xsi:type by default; an override can supply one for the main tag.
        ''' </summary>
        Public Overridable Function GetXsiTypeAttribute() As String
            Return ""
        End Function
        Public Overloads Sub Load(ByVal v_FileName As String)
            MyBase.Load(v_FileName, False)
        End Sub
        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            MyBase.SetReaderMainTag("MeshGroup")
        End Sub
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Splits on single spaces, the format WriteAttributes produces: "4 7 12" gives three
            ' entries and an upper bound of 2. Empty entries are dropped, so an empty attribute
            ' gives an empty array.
            Dim strArrayPoligons() As String = Attributes.Read("poligons", False).Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim index As Integer = strArrayPoligons.Count - 1
            Me.m_PoligonIndices = New Integer(index) {}
            For i As Integer = 0 To index
                ' Int32.Parse uses the current culture and throws on a token that is not an
                ' integer, leaving m_PoligonIndices partly filled.
                Me.m_PoligonIndices(i) = Int32.Parse(strArrayPoligons(i))
            Next
            ' Base attributes are read only after all indices have parsed.
            MyBase.ReadAttributes(Attributes)
        End Sub
    End Class

    ''' <summary>
    ''' Shows a group in a property grid as its name followed by its material name in parentheses,
    ''' for example "Wall (Brick)", or "Wall (none)" when no material is set.
    ''' </summary>
    Friend Class MeshGroupConverter
        Inherits System.ComponentModel.TypeConverter

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim ValueConcat As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is MeshGroup Then
                Dim InstMesh As MeshGroup = CType(value, MeshGroup)
                ValueConcat = InstMesh.Name & " (" & CStr(If(InstMesh.Material IsNot Nothing, InstMesh.Material.Name, "none")) & ")"
            Else
                ValueConcat = MyBase.ConvertTo(context, culture, value, destinationType)
            End If

            Return ValueConcat
        End Function
        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                                               ByVal destinationType As System.Type) As Boolean

            ' Reports every destination as supported; any conversion other than MeshGroup to
            ' String goes to the base TypeConverter.
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Keyed list of one mesh's groups; ParentMesh is how each group reaches the mesh whose
    ''' GroupPolyIndices it updates.
    ''' </summary>
    Public NotInheritable Class MeshGroups : Inherits Element.BaseElements

        Protected m_ParentMesh As Mesh

        Public Sub New(ByVal _ParentMesh As Mesh)
            m_ParentMesh = _ParentMesh
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Avoid recursive calls
            If Not m_Disposed Then
                ' Drops only the back reference to the mesh before the base disposal runs.
                m_ParentMesh = Nothing
            End If
            ' Release objects to the garbage collector
            MyBase.Dispose(disposing)

            ' Perform one-time disposal tasks
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Add a group ti sef
        ''' </summary>
    Public Overloads Function Add(ByRef objGroup As MeshGroup, Optional ByRef sKey As String = "", Optional ByVal v_Alias() As String = Nothing) As MeshGroup
            Try
                ' sKey is ByRef, so an empty key also becomes "MeshGroup" in the caller's
                ' variable.
                If sKey = "" Then
                    sKey = "MeshGroup"
                End If
                ' Index is set before ParentMeshGroups because that setter copies the indices into
                ' the mesh slot at Index. With two groups already present, the new group gets 3.
                objGroup.Index = Me.Count + 1
                objGroup.ParentMeshGroups = Me
                ' Each added group gets the msgp prefix that SetWriterMainTag uses when the group
                ' is written.
                objGroup.ParentNameSpace = New XML.NameSpace("msgp", "BELSAZO.Shape.MeshGroup")
                objGroup.Alias = v_Alias
                MyBase.Add(objGroup, sKey)
                Return objGroup
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Function

        Public ReadOnly Property ParentMesh() As Mesh
            Get
                Return Me.m_ParentMesh
            End Get
        End Property

        'Save section
        Public Overrides Sub StandardWriterXML(ByVal writer As System.Xml.XmlWriter)
            ' Groups are written one after another in collection order, each through its own
            ' WriteXml.
            For Each ObjGroup As MeshGroup In Me.m_colElement    ' Get reference.
                ObjGroup.WriteXml(writer)
            Next
        End Sub

        Public Overrides Sub GetClasses(ByVal v_colClass As Microsoft.VisualBasic.Collection)
            ' Each group adds its own classes to the shared collection.
            For Each ObjGroup As MeshGroup In Me.m_colElement    ' Get reference.
                ObjGroup.GetClasses(v_colClass)
            Next
        End Sub

        Public Overrides Sub StandardReadXML(ByVal reader As System.Xml.XmlReader)
            Dim Group As MeshGroup

            Try
                ' The first Read moves off the starting node before the loop. Each element start
                ' the loop meets becomes a new group, read from its subtree and added with the
                ' default key and no alias, so Index follows document order.
                reader.Read()
                'Read the object tags
                Do While reader.Read()
                    ' Check to see that the next element is the required tag.
                    If reader.NodeType = System.Xml.XmlNodeType.Element Then
                        Group = New MeshGroup
                        Group.ReadXml(reader.ReadSubtree)
                        Me.Add(Group)
                    End If
                Loop
                ' The reader is closed once the loop has run out of nodes.
                reader.Close()
            Catch ex As System.Exception
                Throw ex
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Lets a MeshGroups expand in a property grid, with one child entry per group named after that
    ''' group.
    ''' </summary>
    Public Class MeshGroupsConverter
        Inherits ComponentModel.ExpandableObjectConverter

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim strResult As Object
            If destinationType IsNot GetType(String) Then
                strResult = MyBase.ConvertTo(context, culture, value, destinationType)
            Else
                ' A Nothing value falls back to the base converter; otherwise string output joins
                ' each group's own string form.
                Dim enumerable As IEnumerable = CType(value, IEnumerable)
                If enumerable Is Nothing Then
                    strResult = MyBase.ConvertTo(context, culture, value, destinationType)
                Else
                    Dim strBuilder As New Text.StringBuilder
                    ' String destinations get the items' own string forms joined by commas,
                    ' e.g. "A,B,C" for three items.
                    For Each item As Object In enumerable
                        If strBuilder.Length > 0 Then
                            strBuilder.Append(",")
                        End If
                        strBuilder.AppendFormat("{0}", item)
                    Next item
                    strResult = strBuilder.ToString
                End If
            End If

            Return strResult
        End Function

        Public Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                ByVal value As Object, ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
            ' CType throws InvalidCastException for a value that is not a MeshGroups; Nothing
            ' falls back to the base properties.
            Dim objGroups As MeshGroups = CType(value, MeshGroups)
            If objGroups Is Nothing Then
                Return MyBase.GetProperties(context, value, attributes)
            Else
                Dim intCount As Integer = 0
                Dim objList As New List(Of ComponentModel.PropertyDescriptor)

                For Each objGroup As MeshGroup In objGroups
                    ' Each descriptor carries the group itself as its value and uses the group's
                    ' Name as the entry name.
                    objList.Add(New MeshGroupPropertyDescriptor(objGroup.Name, objGroup))
                    intCount = intCount + 1
                Next

                Return New ComponentModel.PropertyDescriptorCollection(objList.ToArray())
            End If
        End Function

        ''' <summary>
        ''' Descriptor that returns the group it was built with, whatever component is passed, and
        ''' marks it as expandable through ExpandableObjectConverter.
        ''' </summary>
        Public Class MeshGroupPropertyDescriptor
            Inherits ComponentModel.PropertyDescriptor

            Private _value As Object

            Public Sub New(ByVal name As String, ByVal value As Object)
                MyBase.New(name, New System.Attribute() {New ComponentModel.TypeConverterAttribute(GetType(ComponentModel.ExpandableObjectConverter))})
                _value = value
            End Sub

            Public Overrides ReadOnly Property IsReadOnly() As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides Function GetValue(ByVal component As Object) As Object
                Return _value
            End Function

            Public Overrides ReadOnly Property PropertyType() As System.Type
                Get
                    ' Uses the runtime type so the grid treats the entry as the group's actual
                    ' class.
                    Return _value.GetType
                End Get
            End Property

            ''' <summary>
            ''' ShouldSerializeValue and CanResetValue both return False, so the grid shows the
            ''' entry as neither changed nor resettable.
            ''' </summary>
            Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
                Return False
            End Function

            Public Overrides ReadOnly Property ComponentType() As System.Type
                Get
                    Return GetType(Object)
                End Get
            End Property

            Public Overrides Function CanResetValue(ByVal Component As Object) As Boolean
                Return False
            End Function

            Public Overrides Sub ResetValue(ByVal component As Object)

            End Sub

            Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Mesh built from one group's polygons that reuses the parent mesh's vertex and normal arrays.
    ''' </summary>
    Friend Class MeshGroup2Mesh
        Inherits Mesh
        Private m_parentGroup As MeshGroup

        Public Sub New(ByVal parentGroup As MeshGroup)
            m_parentGroup = parentGroup
            ' Needs the group to belong to a MeshGroups with a ParentMesh and to have indices.
            ' Each index picks a polygon from the parent's Poly3Edge array in PoligonIndices
            ' order, so indices {4, 7} give the parent's polygons at positions 4 and 7.
            Dim MeshPoly3Edge() As Poly3Edge = m_parentGroup.ParentMeshGroups.ParentMesh.GetArrayPoly3Edge
            ReDim m_N3DPoligons(m_parentGroup.PoligonIndices.Count - 1)
            For i As Integer = 0 To m_parentGroup.PoligonIndices.Count - 1
                m_N3DPoligons(i) = MeshPoly3Edge(m_parentGroup.PoligonIndices(i))
            Next
            ' Stores the upper bound rather than the count: two polygons give 1, and an empty
            ' group gives -1.
            Me.m_PoligonCount = m_N3DPoligons.Count - 1
            'Call methods that control sharing of the Vertices between polygons
            m_N3DVerticesNative = m_parentGroup.ParentMeshGroups.ParentMesh.GetArrayVerticesNative
            ' Vertex and normal arrays are taken whole from the parent mesh, not narrowed to this
            ' group's polygons.
            m_N3DNormalsSmoothNative = m_parentGroup.ParentMeshGroups.ParentMesh.GetArrayNormalsSmoothNative
            m_N3DNormalsNative = m_parentGroup.ParentMeshGroups.ParentMesh.GetArrayNormalsNative
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Avoid recursive calls
            If Not m_Disposed Then
                ' When disposing managed state, the arrays are first replaced with empty ones; the
                ' first Dispose then sets them to Nothing in either case.
                If disposing Then
                    ' Dispose of the state on the object
                    If m_N3DPoligons IsNot Nothing Then
                        m_N3DPoligons = New Mesh.Poly3Edge() {}
                    End If
                    If m_PlaneEquations IsNot Nothing Then
                        m_PlaneEquations = New PlaneEquation() {}
                    End If
                    If m_BoundingPoligons IsNot Nothing Then
                        m_BoundingPoligons = New BoundingBox() {}
                    End If
                End If
                m_N3DPoligons = Nothing
                m_PlaneEquations = Nothing
                m_BoundingPoligons = Nothing
            End If
            ' Release objects to the garbage collector
            MyBase.Dispose(disposing)

            ' Perform one-time disposal tasks
            m_Disposed = True
        End Sub
        Public ReadOnly Property ParentGroup() As MeshGroup
            Get
                Return m_parentGroup
            End Get
        End Property

        Public Overrides Sub WireFrame(ByRef objInstance As Instance.BaseInstance, _
        ByRef objCamera As Instance.BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
            ' Drawing is handed to the parent mesh's own method with the same arguments; it does
            ' not use the polygons gathered in the constructor.
            m_parentGroup.ParentMeshGroups.ParentMesh.WireFrame(objInstance, objCamera, objViewPort, GP)
        End Sub
        Public Overrides Sub Gouraud(ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera _
        , ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)
            m_parentGroup.ParentMeshGroups.ParentMesh.Gouraud(objInstance, objCamera _
                                                                                                                     , objViewPort, colLights)
        End Sub
        Public Overrides Sub Phong(ByRef objInstance As Instance.BaseInstance _
        , ByRef objCamera As Instance.BaseCamera _
        , ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)

            m_parentGroup.ParentMeshGroups.ParentMesh.Phong(objInstance, objCamera, objViewPort, colLights)
        End Sub

        Public Overrides Sub FinishCompute()
            ' FinishCompute and Translate go to the parent mesh, so a shift applied here reaches
            ' the parent mesh's Translate.
            m_parentGroup.ParentMeshGroups.ParentMesh.FinishCompute()
        End Sub
        Public Overrides Sub Translate(ByVal ShiftValue As Point3D)
            m_parentGroup.ParentMeshGroups.ParentMesh.Translate(ShiftValue)
        End Sub

        Public Overrides Function Get_IntersectRay(ByVal objInstance As Instance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
            ' Ray intersection and precalculation are likewise answered by the parent mesh for the
            ' given instance.
            Return m_parentGroup.ParentMeshGroups.ParentMesh.Get_IntersectRay(objInstance, v_RTRay, RTParameters)
        End Function
        Public Overrides Function GetPrecalcInstance(ByVal v_Instance As Instance.BaseInstance _
            , ByVal v_Shape As BaseShape) As Precalc.BasePrecalc
            Return m_parentGroup.ParentMeshGroups.ParentMesh.GetPrecalcInstance(v_Instance, v_Shape)
        End Function
    End Class
End Namespace
