' Defines a scene object whose geometry is a primitive box shape, built from a UV tessellation and
' a three-axis size, and adds undoable size editing and XML persistence of that size on top of its
' base class. Every constructor funnels into the two-argument one, which builds the shape under an
' undo push lock so that setting up the shape, name and color records nothing. Editing SizeBox
' opens an undo point, changes the shape under the lock, and closes the point. PushUndo saves the
' size as English-culture text and PopUndo parses it back. The XML members register four versions
' of the Box schema and write or read one "size" attribute.
Option Explicit On
Option Infer On
Option Strict On

Imports System.ComponentModel
Imports BELSAZO.Camera
Imports BELSAZO.Exception
Imports BELSAZO.Shape

Namespace Instance.Object
    Public Class Box
        Inherits BaseUVTessellation
        Implements Undo.IUndo(Of UndoAction)

#Region " Box members "

        ''' <summary>
        ''' Only size is handled in this class; every other member is passed to the base PopUndo and
        ''' PushUndo. PopUndo turns the stored action back into this enum with CType, so members
        ''' must keep their numeric values. For example, addchild is 20, removechild 21, uvdetails
        ''' 31 and size 40.
        ''' </summary>
        Public Enum UndoAction As Integer
            name
            rotation
            traslation
            quaternion
            scale
            visible
            color
            material
            shape
            removeshape
            addchild = 20
            removechild
            details = 30
            uvdetails
            size = 40
        End Enum

#End Region

#Region " Box constructor "

        ''' <summary>
        ''' Uses a 16 by 16 tessellation and a size of 4000 on each axis.
        ''' </summary>
        Public Sub New()
            Me.New(New UVTessellation(16, 16), New Point3D(4000, 4000, 4000))
        End Sub

        ''' <summary>
        ''' A single detail count gives a square tessellation: New Box(8) builds UVTessellation(8,
        ''' 8) with the default 4000-per-axis size.
        ''' </summary>
        Public Sub New(ByVal v_Details As Integer)
            Me.New(New UVTessellation(v_Details, v_Details), New Point3D(4000, 4000, 4000))
        End Sub

        Public Sub New(ByVal v_Details As UVTessellation)
            Me.New(v_Details, New Point3D(4000, 4000, 4000))
        End Sub

        Public Sub New(ByVal v_SizeBox As Point3D)
            Me.New(New UVTessellation(16, 16), v_SizeBox)
        End Sub

        Public Sub New(ByVal v_Details As Integer, ByVal v_SizeBox As Point3D)
            Me.New(New UVTessellation(v_Details, v_Details), v_SizeBox)
        End Sub

        ''' <summary>
        ''' Every other constructor ends here, so Initialize runs exactly once for each new Box.
        ''' </summary>
        Public Sub New(ByVal v_Details As UVTessellation, ByVal v_SizeBox As Point3D)
            MyBase.New()
            Initialize(v_Details, v_SizeBox)
        End Sub

        ''' <summary>
        ''' The shape is created before Name and Color are assigned. All three assignments happen
        ''' under the push lock, so a new box starts with no undo entries of its own.
        ''' </summary>
        Private Sub Initialize(ByVal v_UVDetails As UVTessellation, ByVal v_SizeBox As Point3D)
            Dim LockPushID As Integer = Undo.g_UndoManager.LockPush()
            Try
                MyBase.CreateTessellationShape(New BELSAZO.Shape.Primitive.Box(v_UVDetails, v_SizeBox))
                Name = "Box"
                Color = BELSAZO.Color.ColorF.BuildByColor(Global.System.Drawing.Color.FromArgb(85, 43, 170))
            Catch ex As System.Exception
                ' Any failure is rethrown wrapped in the project's Exception type, and the Finally
                ' below still releases the lock.
                Throw New Exception.Exception(ex)
            Finally
                Undo.g_UndoManager.UnLockPush(LockPushID)
            End Try
        End Sub
#End Region

#Region " Box Properties "

        ''' <summary>
        ''' Reads and writes go straight to the Primitive.Box shape that Initialize installs. The
        ''' CType needs MyBase.Shape to still be that type, or it throws InvalidCastException.
        ''' </summary>
        <DisplayName("Size"), Category("Shape")>
        Public Property SizeBox As Point3D
            Get
                Return CType(MyBase.Shape, BELSAZO.Shape.Primitive.Box).Size
            End Get
            Set(ByVal Value As Point3D)
                ' The undo point is opened before the shape changes. The value pushed for it
                ' therefore reflects the size as it was before this assignment.
                Dim UndoPoint As Integer = PushActionStart(UndoAction.size)
                ' Locking pushes around the assignment keeps any changes it triggers inside the
                ' shape from adding undo entries of their own. The whole edit then stays one step,
                ' closed by PushActionEnd below.
                Dim LockPushID As Integer = Undo.g_UndoManager.LockPush()
                Try
                    CType(MyBase.Shape, BELSAZO.Shape.Primitive.Box).Size = Value
                Catch ex As System.Exception
                    Throw New Exception.Exception(ex)
                Finally
                    Undo.g_UndoManager.UnLockPush(LockPushID)
                End Try
                PushActionEnd(UndoPoint)
            End Set
        End Property
#End Region

#Region " Box Undo "

        ''' <summary>
        ''' Forwards the typed action to the base overload that takes System.Enum. This lets callers
        ''' pass UndoAction values directly through the IUndo interface.
        ''' </summary>
        Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            Return PushActionStart(CType(v_UndoAction, System.Enum))
        End Function

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As BELSAZO.Undo.UndoValue)
            Dim l_UndoAction As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)
            Select Case l_UndoAction
                ' The stored text is parsed with the same English culture PushUndo used to write
                ' it, so decimal separators round-trip. Assigning through SizeBox runs the setter,
                ' which itself opens and closes an undo point.
                Case UndoAction.size
                    Dim Result As New Point3D
                    Result = Result
                    Me.SizeBox = Result.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        ''' <summary>
        ''' Only a size action is filled in here. Any other action returns the base class result,
        ''' and the UndoValue built on the first line is dropped.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue
            Dim l_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            Dim l_UndoAction As UndoAction = CType(v_UndoAction, UndoAction)
            Select Case l_UndoAction
                Case UndoAction.size
                    l_UndoValue.Value = Me.SizeBox.ToString(File.FileManager.EngCultureInfo)
                    ' The description embeds the current object name, read from m_Name at the
                    ' moment the entry is pushed.
                    l_UndoValue.Description = "Size Box '" & m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select
            Return l_UndoValue
        End Function
#End Region

#Region " Box XML "

        ''' <summary>
        ''' Each block adds one Box schema version with the schemas of its base layers as inner
        ''' schemas. The blocks are added in descending order: 1.3, 1.2, 1.1, then 1.0.
        ''' </summary>
        Public Overrides Sub SetSchemas(Schemas As List(Of XML.SchemaType))
            Dim T As XML.SchemaType
            ' Version 1.3 pairs with BaseInstance 3.1, Object 2.3, Primitive 1.3,
            ' BaseUVTessellation 1.3 and Maps 2.0.
            T = New XML.SchemaType("BELSAZO.Instance.Object.Box", "Schemas/BELSAZO.Instance.Object.Box.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F)
            T.InnerSchemas = New List(Of XML.SchemaType)
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", Resources.Schemas.ResourceManager, 2.3F, "obj"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F))
            Schemas.Add(T)

            ' Version 1.2 differs from 1.3 only in its base layers: BaseInstance 3.0, Object 2.2,
            ' Primitive 1.2 and BaseUVTessellation 1.2.
            T = New XML.SchemaType("BELSAZO.Instance.Object.Box", "Schemas/BELSAZO.Instance.Object.Box.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F)
            T.InnerSchemas = New List(Of XML.SchemaType)
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "obj"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F))
            Schemas.Add(T)

            ' Version 1.1 has no Maps inner schema, and its Object 2.1 entry is registered without
            ' the "obj" prefix.
            T = New XML.SchemaType("BELSAZO.Instance.Object.Box", "Schemas/BELSAZO.Instance.Object.Box.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F)
            T.InnerSchemas = New List(Of XML.SchemaType)
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F))
            Schemas.Add(T)

            ' Version 1.0 passes no resource manager or version to the Box, Element, Primitive and
            ' BaseUVTessellation entries, so those arguments take the SchemaType defaults.
            T = New XML.SchemaType("BELSAZO.Instance.Object.Box", "Schemas/BELSAZO.Instance.Object.Box.v1.0.xsd")
            T.InnerSchemas = New List(Of XML.SchemaType)
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", , 2.0F, "ins"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", , 2.0F))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd"))
            T.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd"))
            Schemas.Add(T)
        End Sub

        ''' <summary>
        ''' Base attributes are written first, then "size" in English-culture text, the same format
        ''' PushUndo uses.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New XML.Attribute("size", CType(MyBase.Shape, BELSAZO.Shape.Primitive.Box).Size.ToString(File.FileManager.EngCultureInfo)))
        End Sub

        ''' <summary>
        ''' The size is assigned to the shape directly rather than through SizeBox, so loading opens
        ''' no undo point. If "size" is absent, the size set by the constructor stays in place.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            MyBase.ReadAttributes(Attributes)

            Dim Result As String = Attributes.Read("size", False)
            If Result IsNot Nothing Then CType(MyBase.Shape, BELSAZO.Shape.Primitive.Box).Size = New Point3D().Parse(Result, File.FileManager.EngCultureInfo)
        End Sub

#End Region

    End Class
End Namespace
