' Provides a coral plane primitive whose geometry comes from a seeded Shape.PlaneNurbs, and keeps
' its seed under undo and in saved XML. Construction builds the shape and sets name and colour
' while undo recording is locked, so a new object starts with no history. Changing Seed records
' one undo entry holding the old value, then updates the shape while recording is locked. PushUndo
' and PopUndo turn the seed to and from English-culture text. SetSchemas registers four schema
' versions, and the attribute methods add the "seed" attribute on top of the base class's
' attributes.
Imports System.ComponentModel
Imports System.Drawing
Imports BELSAZO.Shape
Imports BELSAZO.Color
Imports BELSAZO.File
Imports BELSAZO.Element
Imports BELSAZO.Instance.Object
Imports BELSAZO.PrimitivesLib.Shape
Imports BELSAZO.Undo

''' <summary>
''' The IUndo(Of UndoAction) contract is met by the PushActionStart overload below, so callers can
''' start undo entries with this class's own action enum.
''' </summary>
Public Class PlaneNurbs : Inherits Instance.Object.BaseTessellation : Implements IUndo(Of PlaneNurbs.UndoAction)

#Region " Construct "
  ''' <summary>
  ''' The default constructor uses 16 for the detail level and the same fixed seed as the
  ''' one-argument constructor.
  ''' </summary>
  Public Sub New()
    Me.New(16, -1515149170)
  End Sub

  Public Sub New(ByVal v_Details As Integer)
    Me.New(v_Details, -1515149170)
  End Sub

  ''' <summary>
  ''' All constructors end here, and m_FileInfo is set only after the shape has been built.
  ''' </summary>
  Public Sub New(ByVal v_Details As Integer, ByVal v_Seed As Integer)
    Initialize(v_Details, v_Seed)

    m_FileInfo = My.Resources.Messages.FileInfo
  End Sub

  ''' <summary>
  ''' Builds the tessellation shape and sets the default name and colour. Changes made while
  ''' building a new object do not become undo steps.
  ''' </summary>
  Private Sub Initialize(ByVal v_Details As Integer, ByVal v_Seed As Integer)
    ' LockPush returns a status value that must be handed back to UnLockPush. The Finally block
    ' does this even when shape creation throws.
    Dim undoStatus As Integer = Undo.UndoModule.g_UndoManager.LockPush

    Try
      CreateTessellationShape(New Shape.PlaneNurbs(v_Details, v_Seed))
      Name = "PlaneNurbs"
      Color = ColorF.BuildByColor(System.Drawing.Color.Coral)

    Catch ex As System.Exception
      ' Any failure reaches the caller as a BELSAZO.Exception.Exception that wraps the original
      ' exception.
      Throw New BELSAZO.Exception.Exception(ex)

    Finally
      Undo.UndoModule.g_UndoManager.UnLockPush(undoStatus)
    End Try
  End Sub
#End Region ' Construct


#Region " Properties "
  ''' <summary>
  ''' Shape is assumed to hold a Shape.PlaneNurbs, as built in Initialize. If another shape type
  ''' were assigned, the CType calls in Get and Set would throw InvalidCastException.
  ''' </summary>
  <Category("Shape")> _
  Public Property Seed() As Integer
    Get
      Return CType(Shape, Shape.PlaneNurbs).Seed
    End Get
    Set(ByVal Value As Integer)

      ' Undo action
      Dim nPushID As Integer = PushActionStart(UndoAction.seed)
      ' PushActionStart has already captured the old seed through PushUndo. Locking here stops the
      ' inner shape update from adding its own entries, so the edit is recorded as one step.
      Dim nUndoStatus As Integer = Undo.UndoModule.g_UndoManager.LockPush()
      Try
        CType(Shape, Shape.PlaneNurbs).Seed = Value

      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)

      Finally
        Undo.UndoModule.g_UndoManager.UnLockPush(nUndoStatus)
      End Try
      ' PushActionEnd closes the entry opened above, but only when the shape update succeeded,
      ' because an exception from the Try block leaves the setter before this line.
      PushActionEnd(nPushID)
    End Set
  End Property
#End Region ' Properties


#Region " Undo / Redo "
  ''' <summary>
  ''' Narrows the base PushActionStart to this class's UndoAction enum so the IUndo(Of UndoAction)
  ''' contract is met.
  ''' </summary>
  Public Overloads Function PushActionStart( _
      ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
    Return MyBase.PushActionStart(v_UndoAction)
  End Function

  ''' <summary>
  ''' Restores a recorded value. For the seed, the stored text is parsed and assigned through the
  ''' Seed property, so the shape is rebuilt exactly as for a user edit. Every other action goes to
  ''' the base class.
  ''' </summary>
  Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
    Dim undoAction As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)
    Select Case undoAction
      Case UndoAction.seed
        ' Integer.Parse throws FormatException if the stored text is not an integer. With
        ' EngCultureInfo, text written as "42" by PushUndo reads back as 42 on any machine locale.
        Seed = Integer.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)

      Case Else
        MyBase.PopUndo(r_UndoValue)
    End Select
  End Sub

  ''' <summary>
  ''' Records the current value for an action about to change. The seed is stored as English-culture
  ''' text; any other action returns the base class's UndoValue instead of the one built here.
  ''' </summary>
  Protected Overrides Function PushUndo( _
      ByVal v_UndoAction As System.Enum) As UndoValue
    ' The entry is built before the action is known, but it is returned only in the seed branch.
    Dim undoValue As UndoValue = New UndoValue(GetType(UndoAction), v_UndoAction)
    Dim undoAction As UndoAction = CType(v_UndoAction, UndoAction)
    Select Case undoAction
      Case UndoAction.seed
        undoValue.Value = Seed.ToString(File.FileManager.EngCultureInfo)
        ' m_Name is read when the entry is recorded, so the description shows the name the object
        ' had at that moment.
        undoValue.Description = "Seed '" & m_Name & "'"

      Case Else
        Return MyBase.PushUndo(v_UndoAction)
    End Select

    Return undoValue
  End Function

  ''' <summary>
  ''' The numeric values matter because stored entries are cast back to this enum in PopUndo. name
  ''' through removeshape take 0 to 9, and the others are fixed at 20, 21, 30 and 40. Renumbering
  ''' would send old entries to the wrong branch.
  ''' </summary>
  Public Enum UndoAction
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
    removechild = 21

    details = 30
    seed = 40
  End Enum
#End Region ' Undo / Redo


#Region " Save & Load "
  ''' <summary>
  ''' Adds four schema descriptions for PlaneNurbs to the list, newest first: 1.3, 1.2, 1.1 and 1.0.
  ''' Each one lists the inner schemas of the versions it was built on.
  ''' </summary>
  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
    Dim baseSchema As XML.SchemaType

    ' Version 1.3 pairs with BaseInstance 3.1 and Object 2.3. Primitive, Nurbs and Maps entries
    ' are also listed.
    baseSchema = New XML.SchemaType(
                 "BELSAZO.PrimitivesLib.PlaneNurbs",
                 "PlugIns/Schemas/BELSAZO.PrimitivesLib.PlaneNurbs.v1.3.xsd",
                 PrimitivesLib.Resources.Schemas.ResourceManager,
                 1.3, "")
    baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Element",
           "Schemas/BELSAZO.Element.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.BaseInstance",
           "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd",
           BELSAZO.Resources.Schemas.ResourceManager,
           3.1, "ins"))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.BaseNode",
           "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connections",
           "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Instance",
           "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Shape",
           "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Material",
           "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object",
           "Schemas/BELSAZO.Instance.Object.v2.3.xsd",
           BELSAZO.Resources.Schemas.ResourceManager,
           2.3, "obj"))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Primitive",
           "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Nurbs",
           "Schemas/BELSAZO.Instance.Object.Nurbs.v1.3.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.3, ""))
    ' BELSAZO.Map.Maps is taken from this plug-in's resources, not from BELSAZO's. Only v1.3 and v1.2
    ' include it.
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Map.Maps",
           "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
           PrimitivesLib.Resources.Schemas.ResourceManager, 2.0, ""))

    Schemas.Add(baseSchema)


    ' Version 1.2 differs from 1.3 in using BaseInstance 3.0, Object 2.2, and Primitive and Nurbs
    ' 1.2.
    baseSchema = New XML.SchemaType(
                 "BELSAZO.PrimitivesLib.PlaneNurbs",
                 "PlugIns/Schemas/BELSAZO.PrimitivesLib.PlaneNurbs.v1.2.xsd",
                 PrimitivesLib.Resources.Schemas.ResourceManager,
                 1.2, "")
    baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Element",
           "Schemas/BELSAZO.Element.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.BaseInstance",
           "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager,
           3.0, "ins"))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.BaseNode",
           "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connections",
           "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Instance",
           "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Shape",
           "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Material",
           "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object",
           "Schemas/BELSAZO.Instance.Object.v2.2.xsd",
           BELSAZO.Resources.Schemas.ResourceManager,
           2.2, "obj"))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Primitive",
           "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Nurbs",
           "Schemas/BELSAZO.Instance.Object.Nurbs.v1.2.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.2, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Map.Maps",
           "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
           PrimitivesLib.Resources.Schemas.ResourceManager, 2.0, ""))

    Schemas.Add(baseSchema)


    ' Version 1.1 has no Maps entry, and its Object schema 2.1 is registered with an empty prefix
    ' instead of "obj".
    baseSchema = New XML.SchemaType(
                 "BELSAZO.PrimitivesLib.PlaneNurbs",
                 "PlugIns/Schemas/BELSAZO.PrimitivesLib.PlaneNurbs.v1.1.xsd",
                  PrimitivesLib.Resources.Schemas.ResourceManager,
                 1.1, "")
    baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Element",
           "Schemas/BELSAZO.Element.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.BaseInstance",
           "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager,
           3.0, "ins"))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.BaseNode",
           "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connections",
           "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Instance",
           "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Shape",
           "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Material",
           "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object",
           "Schemas/BELSAZO.Instance.Object.v2.1.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 2.1, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Primitive",
           "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Nurbs",
           "Schemas/BELSAZO.Instance.Object.Nurbs.v1.1.xsd",
           BELSAZO.Resources.Schemas.ResourceManager, 1.1, ""))

    Schemas.Add(baseSchema)


    ' Version 1.0 passes Nothing for every resource manager, unlike the newer versions, and uses
    ' BaseInstance 2.0 and Object 2.0.
    baseSchema = New XML.SchemaType(
                 "BELSAZO.PrimitivesLib.PlaneNurbs",
                 "PlugIns/Schemas/BELSAZO.PrimitivesLib.PlaneNurbs.v1.0.xsd",
                 Nothing, 1.0, "")
    baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Element",
           "Schemas/BELSAZO.Element.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.BaseInstance",
           "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd",
           Nothing, 2.0, "ins"))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.BaseNode",
           "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connections",
           "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Instance",
           "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Shape",
           "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Node.Connection.Material",
           "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object",
           "Schemas/BELSAZO.Instance.Object.v2.0.xsd",
           Nothing, 2.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Primitive",
           "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd",
           Nothing, 1.0, ""))
    baseSchema.InnerSchemas.Add(
           New XML.SchemaType(
           "BELSAZO.Instance.Object.Nurbs",
           "Schemas/BELSAZO.Instance.Object.Nurbs.v1.0.xsd",
           Nothing, 1.0, ""))

    Schemas.Add(baseSchema)
  End Sub

  ''' <summary>
  ''' Base attributes are written first, then "seed" as English-culture text, which ReadAttributes
  ''' parses back.
  ''' </summary>
  Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
    MyBase.WriteAttributes(Attributes)

    Attributes.Add(New XML.Attribute("seed", Seed.ToString(FileManager.EngCultureInfo)))
  End Sub

  Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
    ' The seed is applied before the base attributes are read, and through the property. If undo
    ' recording is not locked by the caller, loading adds a seed entry. A missing or non-integer
    ' attribute fails here before any base attribute is read.
    Seed = Integer.Parse(Attributes.Read("seed", True), FileManager.EngCultureInfo)

    MyBase.ReadAttributes(Attributes)
  End Sub
#End Region ' Save & Load

End Class
