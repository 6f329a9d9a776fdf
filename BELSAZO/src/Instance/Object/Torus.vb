' Describes a torus scene object whose geometry is a Shape.Primitive.Torus held in the base
' class's Shape, with the inner and section radii read and written straight through to that shape.
' Each radius change by a setter is wrapped in PushActionStart/PushActionEnd, and PushUndo
' captures the value at that moment as English-culture text. PopUndo later parses that text back
' and reassigns it through the same setter. Construction and the radius writes run between
' LockPush and UnLockPush, and the count from LockPush is handed back in a Finally block.
' SetSchemas lists four schema versions for XML files, and ReadAttributes/WriteAttributes store
' the two radii as attributes next to the base class's own.
Namespace Instance.Object
Public Class Torus
    Inherits BaseUVTessellation
    Implements BELSAZO.Undo.IUndo(Of UndoAction)

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Torus"/> class.
    ''' </summary>
    Public Sub New()
        ' Defaults to a 32 by 32 tessellation with both radii at 2000; every constructor ends in
        ' the four-argument one, so Initialize runs exactly once per instance.
        Me.New(New Shape.UVTessellation(32, 32), 2000.0F, 2000.0F)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Torus"/> class.
    ''' </summary>
    ''' <param name="v_Details">The tessellation.</param>
    Public Sub New(ByVal v_Details As Integer)
        ' The single count is used for both tessellation directions, so 16 gives a 16 by 16 grid.
        Me.New(New Shape.UVTessellation(v_Details, v_Details), 2000.0F, 2000.0F)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Torus"/> class.
    ''' </summary>
    ''' <param name="v_Details">The details.</param>
    Public Sub New(ByVal v_Details As Shape.UVTessellation)
        Me.New(v_Details, 2000.0F, 2000.0F)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Torus"/> class.
    ''' </summary>
    ''' <param name="v_Details">The torus tessellation.</param>
    ''' <param name="v_RadiusInner">The radius of the inner hole.</param>
    ''' <param name="v_RadiusSection">The radius of the torus.</param>
    Public Sub New(ByVal v_Details As Shape.UVTessellation, ByVal v_RadiusInner As Single, ByVal v_RadiusSection As Single)
        ' All setup lives in Initialize so that the shape, name and colour are set under one push
        ' lock.
        Me.Initialize(v_Details, v_RadiusInner, v_RadiusSection)
    End Sub

    ''' <summary>
    ''' Builds the torus primitive and hands it to the base class, then sets the default name and
    ''' colour; the InnerRadius and SectionRadius accessors later cast MyBase.Shape to
    ''' Shape.Primitive.Torus, so they depend on the shape created here.
    ''' </summary>
    Private Sub Initialize(ByVal v_UVDetails As Shape.UVTessellation, ByVal v_RadiusInner As Single, ByVal v_RadiusSection As Single)
        ' The value returned by LockPush is kept so that the matching UnLockPush in the Finally
        ' block gets it back.
        Dim l_UndoLen As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        Try
            ' The radii go straight into the primitive's constructor, not through the properties,
            ' so no PushActionStart/PushActionEnd pair is opened during construction.
            Me.CreateTessellationShape(New Shape.Primitive.Torus(v_UVDetails, v_RadiusInner, v_RadiusSection))

            Me.Name = "Torus"
            ' FromArgb with three arguments gives an opaque colour with red 170, green 85 and blue
            ' 43, converted to the engine's ColorF type.
            Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(170, 85, 43))
        Catch ex As System.Exception
            ' Any failure is rewrapped in the project's own exception type; the Finally block
            ' still releases the push lock before the exception leaves.
            Throw New Exception.Exception(ex)
        Finally
            BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(l_UndoLen)
        End Try

        'End used variables
    End Sub

#End Region

#Region "Member"

    ''' <summary>
    ''' The radius of the inner torus hole.
    ''' </summary>
    <System.ComponentModel.Category("Shape")>
    Public Property InnerRadius As Single
        Get
            ' Reads the value from the current shape rather than from a field of this class, so it
            ' always reflects what the geometry holds.
            Return DirectCast(MyBase.Shape, Shape.Primitive.Torus).InnerRadius
        End Get
        Set(ByVal value As Single)
            ' The action is opened before the shape changes, so PushUndo reads the old radius:
            ' setting 1500 over 2000 stores "2000" for the undo entry.
            Dim l_UndoIndex As Integer = Me.PushActionStart(UndoAction.innerradius)
            ' The assignment to the shape runs under the push lock, and the count is returned in
            ' the Finally block as in Initialize.
            Dim l_UndoLen As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
            Try
                DirectCast(MyBase.Shape, Shape.Primitive.Torus).InnerRadius = value
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            Finally
                BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(l_UndoLen)
            End Try
            ' Closes the action with the index that PushActionStart returned above.
            Me.PushActionEnd(l_UndoIndex)

            'End used variables
        End Set
    End Property

    ''' <summary>
    ''' The radius of the torus.
    ''' </summary>
    <System.ComponentModel.Category("Shape")>
    Public Property SectionRadius As Single
        Get
            Return DirectCast(MyBase.Shape, Shape.Primitive.Torus).SectionRadius
        End Get
        Set(ByVal value As Single)
            ' Same pattern as InnerRadius: PushUndo captures the previous section radius before
            ' the new value is written.
            Dim l_UndoIndex As Integer = Me.PushActionStart(UndoAction.sectionradius)
            Dim l_UndoLen As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
            Try
                ' The new value is written to the primitive, whose own setter handles the
                ' geometry; this class keeps no copy.
                DirectCast(MyBase.Shape, Shape.Primitive.Torus).SectionRadius = value
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            Finally
                BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(l_UndoLen)
            End Try
            Me.PushActionEnd(l_UndoIndex)

            'End used variables
        End Set
    End Property

#End Region

#Region "Undo"

    ''' <summary>
    ''' Values 0 to 31 are handed to the base class's PushUndo and PopUndo; only innerradius (40)
    ''' and sectionradius (41) are handled in this class.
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
        innerradius = 40
        sectionradius = 41
    End Enum

    ''' <summary>
    ''' Turns the typed action into System.Enum for the base implementation; the radius setters call
    ''' this overload with UndoAction values.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements BELSAZO.Undo.IUndo(Of UndoAction).PushActionStart
        Return MyBase.PushActionStart(DirectCast(v_UndoAction, System.Enum))
    End Function

    ''' <summary>
    ''' Pops the undo.
    ''' </summary>
    ''' <param name="r_UndoValue">The undo value.</param>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
        ' ActionEnum is cast to this class's enum so that the two radius actions can be matched;
        ' anything else falls through to the base.
        Select Case CType(r_UndoValue.ActionEnum, UndoAction)
            Case UndoAction.innerradius
                ' Parsed with the same English culture that PushUndo used to format, so "1500.5"
                ' reads back the same way on any user locale; the assignment goes through the
                ' property setter, which opens its own undo action.
                Me.InnerRadius = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
            Case UndoAction.sectionradius
                Me.SectionRadius = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
            Case Else
                ' Actions defined by the base classes, such as name or colour, are restored there.
                MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub

    ''' <summary>
    ''' Builds the undo entry for an action and tags it with this class's enum type so that PopUndo
    ''' can cast ActionEnum back.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue
        Dim l_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.innerradius
                ' Stored as text in English culture so that PopUndo can parse it back; m_Name, a
                ' base-class field, labels the entry, as in "Inner Radius 'Torus'".
                l_UndoValue.Value = Me.InnerRadius.ToString(File.FileManager.EngCultureInfo)
                l_UndoValue.Description = "Inner Radius '" & m_Name & "'"
            Case UndoAction.sectionradius
                l_UndoValue.Value = Me.SectionRadius.ToString(File.FileManager.EngCultureInfo)
                l_UndoValue.Description = "Section Radius '" & m_Name & "'"
            Case Else
                ' For base actions the entry built above is dropped and the base class's own entry
                ' is returned instead.
                Return MyBase.PushUndo(v_UndoAction)
        End Select

        'End used variables
        Return l_UndoValue
    End Function

#End Region

#Region "XML Schemas"

    ''' <summary>
    ''' Sets the XML schema documentation location.
    ''' </summary>
    ''' <param name="Schemas">The schemas.</param>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        ' Adds the torus schema versions newest first, 1.3 down to 1.0; each one carries the
        ' matching versions of the inherited schemas as InnerSchemas, with "ins" and "obj" as
        ' prefixes where given.
        Dim l_SchemaType As XML.SchemaType

        ' 1.3.0
        l_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Torus", "Schemas/BELSAZO.Instance.Object.Torus.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "")

        ' A new inner list is made for each version, so the versions never share entries even
        ' though they reuse one local variable.
        l_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", Resources.Schemas.ResourceManager, 2.3F, "obj"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))

        ' The 1.3 entry differs from 1.2 only in BaseInstance 3.1, Object 2.3, and Primitive and
        ' BaseUVTessellation 1.3.
        Schemas.Add(l_SchemaType)

        ' 1.2.0
        l_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Torus", "Schemas/BELSAZO.Instance.Object.Torus.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "")

        ' Version 1.2 still uses BaseInstance 3.0 but already includes the Maps 2.0 schema.
        l_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "obj"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))

        Schemas.Add(l_SchemaType)

        ' 1.1.0
        l_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Torus", "Schemas/BELSAZO.Instance.Object.Torus.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")

        ' Version 1.1 has no Maps schema, and its Object schema 2.1 has an empty prefix instead of
        ' "obj".
        l_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0F, "ins"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))

        Schemas.Add(l_SchemaType)

        ' 1.0.0
        l_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object.Torus", "Schemas/BELSAZO.Instance.Object.Torus.v1.0.xsd", Nothing, 1.0F, "")

        ' Version 1.0 passes Nothing instead of Resources.Schemas.ResourceManager for the torus
        ' schema and all of its inner schemas, and uses BaseInstance 2.0.
        l_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0F, "ins"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1.0F, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd", Nothing, 1.0F, ""))

        Schemas.Add(l_SchemaType)
        'End used variables
    End Sub

#End Region

#Region "XML Read/Write"

    ''' <summary>
    ''' Writes the attributes.
    ''' </summary>
    ''' <param name="Attributes">The attributes.</param>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' Base attributes are written first, and the two radii follow under the names that
        ' ReadAttributes looks for.
        MyBase.WriteAttributes(Attributes)

        ' 1.0.0
        Attributes.Add(New XML.Attribute("innerradius", DirectCast(MyBase.Shape, Shape.Primitive.Torus).InnerRadius.ToString(File.FileManager.EngCultureInfo)))
        ' Both radii are formatted with English culture, so a value like 1500.5 keeps its dot as
        ' the decimal separator on every locale.
        Attributes.Add(New XML.Attribute("sectionradius", DirectCast(MyBase.Shape, Shape.Primitive.Torus).SectionRadius.ToString(File.FileManager.EngCultureInfo)))
        'End used variables
    End Sub

    ''' <summary>
    ''' Reads the attributes.
    ''' </summary>
    ''' <param name="Attributes">The attributes.</param>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' Base attributes are read first; the radii are then set on the primitive directly, not
        ' through the properties, so loading opens no undo actions.
        MyBase.ReadAttributes(Attributes)

        Dim l_str As String

        ' 1.0.0
        l_str = Attributes.Read("innerradius", False)
        ' When Read returns Nothing, the radius keeps whatever the shape already holds, for
        ' example 2000 from the default constructor.
        If Not l_str Is Nothing Then DirectCast(MyBase.Shape, Shape.Primitive.Torus).InnerRadius = Single.Parse(l_str, File.FileManager.EngCultureInfo)

        l_str = Attributes.Read("sectionradius", False)
        ' Parsed with the same English culture used by WriteAttributes, so a file written on one
        ' locale reads the same on another.
        If Not l_str Is Nothing Then DirectCast(MyBase.Shape, Shape.Primitive.Torus).SectionRadius = Single.Parse(l_str, File.FileManager.EngCultureInfo)
        'End used variables
    End Sub

#End Region

End Class
End Namespace
