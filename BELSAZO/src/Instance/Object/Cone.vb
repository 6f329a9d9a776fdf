' Represents a cone scene object that wraps a Shape.Primitive.Cone built on a UV tessellation. It
' exposes the cone's base radius and height as undoable properties and stores them as XML
' attributes. Construction builds the shape while undo pushes are locked, so creating a cone
' leaves no undo entries. Each setter wraps its change in PushActionStart and PushActionEnd;
' PushUndo stores the value as culture-fixed text and PopUndo parses it back. Actions not specific
' to the cone go to the base class, and SetSchemas lists the file schema versions the class
' declares.
Option Strict On

Imports BELSAZO.File
Imports BELSAZO.Shape

Namespace Instance.Object
    ''' <summary>
    ''' Class that manages the cone instance objects.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Cone
        Inherits BaseUVTessellation
        Implements Undo.IUndo(Of UndoAction)

#Region " Constructors "

        ''' <summary>
        ''' Creates the new instance of the type cone.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Default cone uses a 32 by 1 UV grid, base radius 2000 and height 4000; every shorter
            ' constructor ends in the four-argument one, so these defaults live in three places.
            Me.New(New Shape.UVTessellation(32, 1), 2000, 4000)
        End Sub

        ''' <summary>
        ''' Creates the new instance of the type cone.
        ''' </summary>
        ''' <param name="v_Details">Shape Details.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_Details As Integer)
            ' Uses the same integer for both tessellation arguments, so New Cone(16) builds
            ' UVTessellation(16, 16), unlike the 32 by 1 grid of the parameterless constructor.
            Me.New(New Shape.UVTessellation(v_Details, v_Details), 2000, 4000)
        End Sub

        ''' <summary>
        ''' Creates the new instance of the type cone.
        ''' </summary>
        ''' <param name="v_Details">Shape Details.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_Details As UVTessellation)
            Me.New(v_Details, 2000, 4000)
        End Sub

        ''' <summary>
        ''' Creates the new instance of the type cone.
        ''' </summary>
        ''' <param name="v_Details">Shape Details.</param>
        ''' <param name="v_BaseRadius">Base Radius.</param>
        ''' <param name="v_Height">Height.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_Details As UVTessellation, ByVal v_BaseRadius As Single, ByVal v_Height As Single)
            ' The base is built from the same tessellation that Initialize then passes into the
            ' primitive cone shape.
            MyBase.New(v_Details)

            Me.Initialize(v_Details, v_BaseRadius, v_Height)
        End Sub

        ''' <summary>
        ''' Builds the cone shape and sets the default name and colour; it runs only from the
        ''' constructor chain.
        ''' </summary>
        Private Sub Initialize(ByVal v_UVDetails As UVTessellation, _
                               ByVal v_BaseRadius As Single, _
                               ByVal v_Height As Single)

            'disabled the messages
            Dim PushID As Integer = Undo.g_UndoManager.LockPush()
1:
            ' The lock taken just above suppresses undo pushes, so the shape creation and the Name
            ' and Color assignments are not recorded as undoable edits.
            Try
                MyBase.CreateTessellationShape(New Shape.Primitive.Cone(v_UVDetails, _
                                                                        v_BaseRadius, _
                                                                        v_Height))

                Me.Name = "Cone"
                ' The default colour is the RGB triple (85, 85, 128), a muted blue-grey; FromArgb
                ' with three arguments gives full opacity.
                Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(85, 85, 128))
            Catch ex As System.Exception
                ' Any failure is rethrown wrapped in the project's own exception type, so callers
                ' see that type rather than the original one.
                Throw (New Exception.Exception(ex))
            Finally
                ' Unlocks with the ID returned by LockPush, in Finally so the lock is released
                ' even when shape creation throws.
                Undo.g_UndoManager.UnLockPush(PushID)
            End Try

        End Sub

#End Region

#Region " IUndo Implementation "

        ''' <summary>
        ''' PopUndo and PushUndo cast stored action values to this enum, so the numbers matter; only
        ''' baseradius (40) and height (41) are handled in this class and all other values go to the
        ''' base PopUndo and PushUndo.
        ''' </summary>
        Public Enum UndoAction As Integer
            name = 0
            rotation = 1
            traslation = 2
            quaternion = 3
            scale = 4
            visible = 5
            color = 6
            material = 7
            shape = 8
            removeshape = 9
            addchild = 20
            removechild = 21
            details = 30
            uvdetails = 31
            baseradius = 40
            height = 41
        End Enum

        ''' <summary>
        ''' Gets or sets Base Radius.
        ''' </summary>
        ''' <remarks></remarks>
        <System.ComponentModel.Category("Shape")> _
        Public Property BaseRadius() As Single
            Get
                ' Reads straight from the underlying shape, so it assumes MyBase.Shape is a
                ' Shape.Primitive.Cone; any other shape makes the CType throw
                ' InvalidCastException.
                Return CType(MyBase.Shape, Shape.Primitive.Cone).BaseRadius
            End Get
            Set(ByVal value As Single)

                ' Starts the undo action before the assignment, because PushUndo builds its entry
                ' from Me.BaseRadius, which only holds the old radius at this point.
                Dim PushID As Integer = Me.PushActionStart(UndoAction.baseradius)
                ' Locks further pushes while the shape is changed, so any undo activity the shape
                ' assignment might trigger is not recorded as a separate entry.
                Dim UndoID As Integer = Undo.g_UndoManager.LockPush()
1:
                Try
                    CType(MyBase.Shape, Shape.Primitive.Cone).BaseRadius = value
                Catch ex As System.Exception
                    Throw (New Exception.Exception(ex))
                Finally
                    ' Releases the lock in Finally, so a failed assignment does not leave undo
                    ' pushes disabled.
                    Undo.g_UndoManager.UnLockPush(UndoID)
                End Try
2:
                ' Closes the action opened by PushActionStart using its ID; this runs only when
                ' the assignment succeeded.
                Me.PushActionEnd(PushID)

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets Height.
        ''' </summary>
        ''' <remarks></remarks>
        <System.ComponentModel.Category("Shape")> _
        Public Property Height() As Single
            Get
                Return CType(MyBase.Shape, Shape.Primitive.Cone).Height
            End Get
            Set(ByVal value As Single)

                ' Follows the same start, lock, assign, unlock, end order as the BaseRadius
                ' setter, with the height action as the undo key.
                Dim PushID As Integer = Me.PushActionStart(UndoAction.height)
                Dim UndoID As Integer = Undo.g_UndoManager.LockPush()
1:
                Try
                    CType(MyBase.Shape, Shape.Primitive.Cone).Height = value
                Catch ex As System.Exception
                    Throw (New Exception.Exception(ex))
                Finally
                    Undo.g_UndoManager.UnLockPush(UndoID)
                End Try
2:
                Me.PushActionEnd(PushID)

            End Set
        End Property

        ''' <summary>
        ''' Typed entry point for the IUndo interface; callers pass a cone action and get back the
        ''' push ID that PushActionEnd expects.
        ''' </summary>
        Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            ' Casting to System.Enum makes the call resolve to the inherited PushActionStart
            ' overload; without the cast this call would resolve to this method and recurse
            ' without end.
            Return Me.PushActionStart(CType(v_UndoAction, System.Enum))
        End Function

        ''' <summary>
        ''' Called when an undo event occurred.
        ''' </summary>
        ''' <param name="r_UndoValue">Undo value.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)

            ' The stored action is cast back to this class's enum, so a value such as 40 selects
            ' baseradius while unknown values reach the base handler unchanged.
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.baseradius
                    ' Restores through the public setter rather than the shape, so the restore
                    ' follows the same PushActionStart, lock and PushActionEnd sequence as an
                    ' ordinary edit.
                    Me.BaseRadius = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case UndoAction.height
                    Me.Height = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case Else
                    ' Actions shared with the base class, such as name or color, are restored
                    ' there.
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        ''' <summary>
        ''' Called when an undo event occurred.
        ''' </summary>
        ''' <param name="v_UndoAction">Undo action.</param>
        ''' <remarks></remarks>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue

            ' The entry records the enum type together with the action, so PopUndo can later tell
            ' which enum the stored action value belongs to.
            Dim UndoResult As New Undo.UndoValue(GetType(UndoAction), _
                                                 v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.baseradius
                    ' Uses the same fixed culture that PopUndo parses with, so a radius of 12.5 is
                    ' stored as "12.5" and reads back as 12.5 whatever the user's regional
                    ' settings are.
                    UndoResult.Value = Me.BaseRadius.ToString(FileManager.EngCultureInfo)
                    ' The description embeds the object's current name, for example "Base Radius
                    ' 'Cone'" for a newly created cone.
                    UndoResult.Description = "Base Radius '" + Me.m_Name + "'"
                    Return UndoResult
                Case UndoAction.height
                    UndoResult.Value = Me.Height.ToString(FileManager.EngCultureInfo)
                    UndoResult.Description = "Height Radius '" + Me.m_Name + "'"
                    Return UndoResult
                Case Else
                    ' Any action other than the two cone dimensions is captured by the base class.
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

        End Function

#End Region

#Region " File Implementation "

        ''' <summary>
        ''' Type of 'cone' schemas.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            ' Reused for each version block below; each block builds a new SchemaType and adds it
            ' to Schemas before the variable is reassigned.
            Dim Root As XML.SchemaType

            ' Four Cone schema versions are added newest first: 1.3, 1.2, 1.1 and 1.0, each with
            ' its own list of inner schemas for the types it builds on.
            Root = New XML.SchemaType("BELSAZO.Instance.Object.Cone", "Schemas/BELSAZO.Instance.Object.Cone.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3F, "")

            ' Inner schemas for version 1.3: BaseInstance 3.1, Object 2.3, Primitive and
            ' BaseUVTessellation 1.3, and Map.Maps 2.0. The "ins" and "obj" arguments are the only
            ' non-empty values in the last parameter.
            Root.InnerSchemas = New List(Of XML.SchemaType)

            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1F, "ins"))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3F, "obj"))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))

            ' Adds the finished version 1.3 root to the caller's list; later blocks append behind
            ' it, so the list stays in descending version order.
            Schemas.Add(Root)

            '*************************************************
            Root = New XML.SchemaType("BELSAZO.Instance.Object.Cone", "Schemas/BELSAZO.Instance.Object.Cone.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2F, "")

            ' Version 1.2 differs from 1.3 only in its inner versions: BaseInstance 3.0, Object
            ' 2.2, and Primitive and BaseUVTessellation 1.2.
            Root.InnerSchemas = New List(Of XML.SchemaType)

            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0F, "ins"))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2F, "obj"))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))

            Schemas.Add(Root)

            '*************************************************
            Root = New XML.SchemaType("BELSAZO.Instance.Object.Cone", "Schemas/BELSAZO.Instance.Object.Cone.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "")

            ' Version 1.1 lists no Map.Maps inner schema, and its Object entry has an empty last
            ' argument instead of "obj".
            Root.InnerSchemas = New List(Of XML.SchemaType)

            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0F, "ins"))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, ""))

            Schemas.Add(Root)


            ' The version 1.0 block passes Nothing instead of the schema ResourceManager for the
            ' root and all its inner schemas, and also lists no Map.Maps entry.
            Root = New XML.SchemaType("BELSAZO.Instance.Object.Cone", "Schemas/BELSAZO.Instance.Object.Cone.v1.0.xsd", Nothing, 1.0F, "")

            Root.InnerSchemas = New List(Of XML.SchemaType)

            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0F, "ins"))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1.0F, ""))
            Root.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd", Nothing, 1.0F, ""))

            Schemas.Add(Root)

        End Sub

        ''' <summary>
        ''' Writes object attributes.
        ''' </summary>
        ''' <param name="Attributes">Attributes writer.</param>
        ''' <remarks></remarks>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            ' Base attributes are written first; the two cone dimensions are appended after them.
            MyBase.WriteAttributes(Attributes)

            ' Reads the shape directly instead of the properties, which return the same values,
            ' formatted with the same fixed culture the reader parses with.
            Attributes.Add(New XML.Attribute("baseradius", CType(MyBase.Shape, Shape.Primitive.Cone).BaseRadius.ToString(FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("height", CType(MyBase.Shape, Shape.Primitive.Cone).Height.ToString(FileManager.EngCultureInfo)))
        End Sub

        ''' <summary>
        ''' Reads object attributes.
        ''' </summary>
        ''' <param name="Attributes">Attributes reader.</param>
        ''' <remarks></remarks>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Base attributes are read first, so the shape is already in place before the
            ' cone-specific values are applied to it.
            MyBase.ReadAttributes(Attributes)

            Dim Attribute As String

            ' A missing attribute returns Nothing here, and the shape keeps its current value,
            ' which for a new cone is the constructor default such as a base radius of 2000.
            Attribute = Attributes.Read("baseradius", False)
            ' Assigns to the shape directly rather than through BaseRadius, so loading a file
            ' starts no undo action; a value that does not parse makes Single.Parse throw.
            If Attribute IsNot Nothing Then CType(MyBase.Shape, Shape.Primitive.Cone).BaseRadius = Single.Parse(Attribute, FileManager.EngCultureInfo)

            Attribute = Attributes.Read("height", False)
            ' Height is applied the same way, directly on the shape, without starting an undo
            ' action.
            If Attribute IsNot Nothing Then CType(MyBase.Shape, Shape.Primitive.Cone).Height = Single.Parse(Attribute, FileManager.EngCultureInfo)

        End Sub

#End Region

    End Class

End Namespace
