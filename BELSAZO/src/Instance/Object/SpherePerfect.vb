' Wraps a perfect-sphere primitive shape as a scene object whose radius and inverted normals are
' read from and written to that shape. Both constructors go through Initialize, which attaches a
' new sphere shape and sets the default name and color while undo pushes are blocked. The radius
' setter records an undo action. PushUndo stores the radius as culture-fixed text and PopUndo
' parses it back through the same setter. SetSchemas registers the XML schema versions this type
' can be stored with, and WriteAttributes/ReadAttributes add the radius and invert_normal
' attributes after the base attributes. Every member that touches the shape casts Shape to the
' sphere primitive, so Initialize must have run first.
Imports BELSAZO.Undo.UndoModule
Imports BELSAZO.Exception.ExceptionModule
Imports BELSAZO.Shape.Primitive
Imports BELSAZO.Color.ColorModule
Imports BELSAZO.Color
Imports BELSAZO.File.FileManager
Imports BELSAZO.File
Imports BELSAZO.Resources

Namespace Instance.Object
''' <summary>
''' Scene object backed by Shape.Primitive.SpherePerfect; it takes part in undo through the generic
''' IUndo interface typed on its own UndoAction enum.
''' </summary>
Public Class SpherePerfect
    Inherits BasePrimitive
    Implements Undo.IUndo(Of SpherePerfect.UndoAction)

#Region "Enum"

    ''' <summary>
    ''' Undo action codes for this object. Only radius (40) is handled in this class's PushUndo and
    ''' PopUndo; every other value falls through to the base class. The codes are stored in an
    ''' UndoValue as System.Enum together with this enum's type, and PopUndo casts them back, so
    ''' each member needs a distinct number.
    ''' </summary>
    Public Enum UndoAction

        'name
        name = 0 'Stringa
        'rotation
        rotation = 1 'Vector3D
        'traslazione
        traslation = 2 'Vector3D
        'quaternion
        quaternion = 3 'Quaternion
        'scale
        scale = 4 'Vector3D
        'visible
        visible = 5 'Boolean
        'color
        color = 6 'ColorF
        'material
        material = 7 'Guid
        'shape
        shape = 8 'Guid
        'removeshape
        removeshape = 9 'Guid

        'addchild
        addchild = 20 'Guid,Guid

        'removechild
        removechild = 21

        'radius
        radius = 40

    End Enum

#End Region  'Enum

#Region "Constructor"

    ''' <summary>
    ''' Default constructor; the sphere starts with a radius of 2000.
    ''' </summary>
    Public Sub New()
        ' Same path as the radius constructor, with 2000 as the value.
        Initialize(2000)
    End Sub

    ''' <summary>
    ''' Builds the sphere with the caller's radius; no range check is made here, so any limits
    ''' depend on the shape class.
    ''' </summary>
    Public Sub New(ByVal v_Radius As Single)
        ' The radius goes straight into the new shape's constructor inside Initialize.
        Initialize(v_Radius)

    End Sub

    'Initialize the sphere
    Private Sub Initialize(ByVal v_Radius As Single)

        'Block all push in undo manager
        Dim TmpLockPush% = g_UndoManager.LockPush()

        ' The lock token taken above is released in Finally, so pushes are unblocked even when
        ' creating the shape or setting Name or Color throws. The setup assignments below
        ' therefore run while pushes are blocked.
        Try
            'init shape
            SetShapeNoConnection(New Shape.Primitive.SpherePerfect(v_Radius), False)

            'setup initial value
            Name = "PerfectSphere"
            ' Default color built from the opaque RGB components 85, 85, 43.
            Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(85, 85, 43))

        Catch ex As System.Exception

            ' Any failure is rethrown wrapped in the project's Exception type, keeping the
            ' original as the inner cause.
            Throw New Exception.Exception(ex)

        Finally
            'Remove lock on push
            g_UndoManager.UnLockPush(TmpLockPush)

        End Try

    End Sub

#End Region  'constructor

#Region "property"

    ''' <summary>
    ''' Radius lives on the shape, not on this object. The getter casts Shape to the sphere
    ''' primitive, so it throws InvalidCastException if Shape was ever replaced by another shape
    ''' type.
    ''' </summary>
    <System.ComponentModel.Category("Shape")>
    Public Property Radius As Single
        Get
            ' Reads the current radius directly from the attached sphere shape.
            Return CType(Shape, Shape.Primitive.SpherePerfect).Radius
        End Get
        Set(ByVal value As Single)

            ' Opens the radius undo action before the assignment, while Radius still holds the old
            ' value. The returned token is the one handed to PushActionEnd below.
            Dim undoStart% = PushActionStart(UndoAction.radius)
            ' Pushes are blocked only around the shape assignment itself, between the start and
            ' end of this radius action.
            Dim TmpLockPush% = g_UndoManager.LockPush()
            Try

                ' The actual change happens on the shape; this object keeps no separate copy of
                ' the radius.
                CType(Shape, Shape.Primitive.SpherePerfect).Radius = value

            Catch ex As System.Exception

                ' Wraps the failure the same way as the constructor. The Finally below still
                ' releases the lock.
                Throw New Exception.Exception(ex)

            Finally
                ' Releases the lock with the token that LockPush returned for this call.
                g_UndoManager.UnLockPush(TmpLockPush)

            End Try

            ' Reached only when the assignment did not throw; it closes the action opened with
            ' undoStart.
            PushActionEnd(undoStart)

        End Set
    End Property

    ''' <summary>
    ''' Normal inversion is also stored on the sphere shape. Unlike Radius, its setter opens no undo
    ''' action, and UndoAction has no member for it.
    ''' </summary>
    <System.ComponentModel.Category("Shape")>
    Public Property InvertNormal As Boolean
        Get
            ' Same cast as the Radius getter, so the same InvalidCastException applies if Shape is
            ' not the sphere primitive.
            Return CType(Shape, Shape.Primitive.SpherePerfect).InvertNormal
        End Get
        Set(ByVal value As Boolean)

            ' Sets the shape flag directly, with no push lock and no undo action.
            CType(Shape, Shape.Primitive.SpherePerfect).InvertNormal = value

        End Set
    End Property

#End Region  'property

#Region "Method Public"

#Region "Undo"


    ''' <summary>
    ''' Typed entry point for the IUndo interface. It converts the enum to System.Enum and calls the
    ''' untyped PushActionStart, returning that call's token unchanged.
    ''' </summary>
    Public Overloads Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart

        ' CType to System.Enum selects the untyped overload rather than this one, so the call does
        ' not recurse.
        Return PushActionStart(CType(v_UndoAction, System.Enum))

    End Function

    ''' <summary>
    ''' Restores a recorded value. The action code in the UndoValue is cast back to this class's
    ''' enum to choose the case.
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)

        ' ActionEnum holds the value PushUndo stored. It is only meaningful as this enum if the
        ' entry was created for this type.
        Dim UndoSelect As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)

        With r_UndoValue
            Select Case UndoSelect

                    'radius
                Case UndoAction.radius
                    ' Parses with the same EngCultureInfo used in PushUndo, so the stored text
                    ' reads back the same whatever the user's locale. For example, "1500.5"
                    ' becomes 1500.5. Restoring goes through the Radius property, so it opens a
                    ' radius undo action of its own.
                    Radius = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)

                Case Else
                    ' Every non-radius action (name, transform, color, children and so on) is
                    ' restored by the base class.
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Takes a snapshot of the current state for one action. The UndoValue is tagged with this
    ''' enum's type so PopUndo can cast the code back.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue

        ' Created before the Select for the radius case. In the Case Else branch it is dropped and
        ' the base result is returned instead.
        Dim TmpUndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

        ' Cast back to this class's enum so the radius code can be matched.
        Dim UndoSelect As UndoAction = CType(v_UndoAction, UndoAction)

        With TmpUndoValue
            Select Case UndoSelect


                    'radius
                Case UndoAction.radius
                    ' Stores the current radius as culture-fixed text; a radius of 2000 is stored
                    ' as "2000".
                    .Value = Radius.ToString(FileManager.EngCultureInfo)
                    ' Label built from the field m_Name; with the default name it reads Radius
                    ' Sphere 'PerfectSphere'.
                    .Description = "Radius Sphere '" & m_Name & "'"

                ' Actions not defined here are handled by the base class.
                Case Else

                    ' Returns the base snapshot directly; TmpUndoValue is not used in this branch.
                    Return MyBase.PushUndo(v_UndoAction)

            End Select
        End With

        ' Reached only for the radius case.
        Return TmpUndoValue

    End Function

#End Region  'Undo

    ''' <summary>
    ''' Adds five schema entries for this type to the caller's list, newest first: 1.4, 1.3, 1.2,
    ''' 1.1 and 1.0. Each entry gets its own InnerSchemas list naming the schema versions of the
    ''' types it builds on. When a version changes, the inner versions must match what that file
    ''' version contains.
    ''' </summary>
    Public Overrides Sub SetSchemas(Schemas As List(Of XML.SchemaType))
        ' Version 1.4 entry, loaded from the Schemas resource manager. Its inner list uses
        ' BaseInstance 3.1, Object 2.3 and Primitive 1.3.
        Dim tmpSchema As New XML.SchemaType("BELSAZO.Instance.Object.SpherePerfect",
                                        "Schemas/BELSAZO.Instance.Object.SpherePerfect.v1.4.xsd",
                                         Resources.Schemas.ResourceManager, 1.4,
                                        "")
        ' A new list for each entry, so the version entries never share inner schema lists.
        tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                  "Schemas/BELSAZO.Element.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        ' BaseInstance and Object carry the extra arguments "ins" and "obj" in this entry, where
        ' the other inner schemas pass an empty string.
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                  "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd",
                                                  Resources.Schemas.ResourceManager, 3.1, "ins"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                  "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                  "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                  "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                  "Schemas/BELSAZO.Instance.Object.v2.3.xsd",
                                                  Resources.Schemas.ResourceManager, 2.3, "obj"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                  "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd",
                                                  Resources.Schemas.ResourceManager, 1.3, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                  "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                  Resources.Schemas.ResourceManager, 2.0, ""))
        ' The 1.4 entry is added first.
        Schemas.Add(tmpSchema)

        ' Version 1.3 has the same inner list as 1.4 except for BaseInstance 3.0, Object 2.2 and
        ' Primitive 1.2.
        tmpSchema = New XML.SchemaType("BELSAZO.Instance.Object.SpherePerfect",
                                        "Schemas/BELSAZO.Instance.Object.SpherePerfect.v1.3.xsd",
                                         Resources.Schemas.ResourceManager, 1.3,
                                        "")
        tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                  "Schemas/BELSAZO.Element.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                  "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                  Resources.Schemas.ResourceManager, 3.0, "ins"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                  "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                  "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                  "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                  "Schemas/BELSAZO.Instance.Object.v2.2.xsd",
                                                  Resources.Schemas.ResourceManager, 2.2, "obj"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                  "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd",
                                                  Resources.Schemas.ResourceManager, 1.2, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                  "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                  Resources.Schemas.ResourceManager, 2.0, ""))
        Schemas.Add(tmpSchema)

        ' Version 1.2 uses Object 2.1 and Primitive 1.1. It has no "obj" argument on Object and no
        ' Map.Maps inner schema.
        tmpSchema = New XML.SchemaType("BELSAZO.Instance.Object.SpherePerfect",
                                        "Schemas/BELSAZO.Instance.Object.SpherePerfect.v1.2.xsd",
                                         Resources.Schemas.ResourceManager, 1.2,
                                        "")
        tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                  "Schemas/BELSAZO.Element.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                  "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                  Resources.Schemas.ResourceManager, 3.0, "ins"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                  "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                  "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                  "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        ' Unlike 1.3 and 1.4, Object is registered here with an empty last argument.
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                  "Schemas/BELSAZO.Instance.Object.v2.1.xsd",
                                                  Resources.Schemas.ResourceManager, 2.1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                  "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd",
                                                  Resources.Schemas.ResourceManager, 1.1, ""))
        ' The 1.2 entry ends without the Maps schema that 1.3 and 1.4 include.
        Schemas.Add(tmpSchema)

        ' Version 1.1 lists the same inner schemas and versions as 1.2. Only the outer version and
        ' file differ.
        tmpSchema = New XML.SchemaType("BELSAZO.Instance.Object.SpherePerfect",
                                        "Schemas/BELSAZO.Instance.Object.SpherePerfect.v1.1.xsd",
                                        Resources.Schemas.ResourceManager, 1.1,
                                        "")
        tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                  "Schemas/BELSAZO.Element.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                  "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
                                                  Resources.Schemas.ResourceManager, 3.0, "ins"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                  "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                  "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                  "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                  Resources.Schemas.ResourceManager, 1.0, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                  "Schemas/BELSAZO.Instance.Object.v2.1.xsd",
                                                  Resources.Schemas.ResourceManager, 2.1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                  "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd",
                                                  Resources.Schemas.ResourceManager, 1.1, ""))
        Schemas.Add(tmpSchema)

        ' Version 1.0 passes Nothing instead of the resource manager, both for itself and for
        ' every inner schema. It uses whole-number versions, with BaseInstance at 2.
        tmpSchema = New XML.SchemaType("BELSAZO.Instance.Object.SpherePerfect",
                                        "Schemas/BELSAZO.Instance.Object.SpherePerfect.v1.0.xsd",
                                        Nothing, 1,
                                        "")
        tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                  "Schemas/BELSAZO.Element.xsd",
                                                  Nothing, 1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance",
                                                  "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd",
                                                  Nothing, 2, "ins"))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                  "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                  Nothing, 1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                  "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                  Nothing, 1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance",
                                                  "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
                                                  Nothing, 1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape",
                                                  "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
                                                  Nothing, 1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                  "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
                                                  Nothing, 1, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object",
                                                  "Schemas/BELSAZO.Instance.Object.v2.0.xsd",
                                                  Nothing, 2, ""))
        tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive",
                                                  "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd",
                                                  Nothing, 1, ""))
        ' The oldest entry is added last, keeping the list in descending version order.
        Schemas.Add(tmpSchema)
    End Sub
    ''' <summary>
    ''' Writes the base attributes first, then the two sphere values read straight from the shape.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)
        ' Uses EngCultureInfo, matching ReadAttributes, so a radius of 2000.5 is written as
        ' "2000.5" in any locale.
        Attributes.Add(New XML.Attribute("radius", CType(Shape, Shape.Primitive.SpherePerfect).Radius.ToString(FileManager.EngCultureInfo)))
        ' Boolean.ToString gives "True" or "False"; ToLower turns these into "true" or "false".
        Attributes.Add(New XML.Attribute("invert_normal", CType(Shape, Shape.Primitive.SpherePerfect).InvertNormal.ToString(FileManager.EngCultureInfo).ToLower))
    End Sub

    ''' <summary>
    ''' Reads the base attributes first, then the sphere values, writing them straight onto the
    ''' shape without opening undo actions.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        MyBase.ReadAttributes(Attributes)
        ' The False argument is passed to Attributes.Read, and the Nothing checks below handle an
        ' attribute that is absent.
        Dim tmpStr$ = Attributes.Read("radius", False)
        ' When the attribute is absent, the shape keeps its current radius, for example the 2000
        ' set by the default constructor.
        If tmpStr IsNot Nothing Then
            ' Parses with the writer's culture. Text that is not a number makes Single.Parse throw
            ' a FormatException.
            CType(Shape, Shape.Primitive.SpherePerfect).Radius = Single.Parse(tmpStr, FileManager.EngCultureInfo)
        End If
        tmpStr = Attributes.Read("invert_normal", False)
        ' Same rule as radius: an absent attribute leaves the current flag unchanged.
        If tmpStr IsNot Nothing Then
            ' Boolean.Parse ignores case, so the lower-case "true" written above and "True" both
            ' read as True.
            CType(Shape, Shape.Primitive.SpherePerfect).InvertNormal = Boolean.Parse(tmpStr)
        End If
    End Sub
#End Region  'Method Public

End Class
End Namespace
