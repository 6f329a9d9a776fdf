' Adds separate U and V tessellation detail to a tessellated object by reading and writing the
' UVDetails held by its shape, which must implement IUVTessellation. The Details and UVDetails
' setters each bracket the change as one undo action, hold the undo push lock while the shape is
' changed and release it in Finally. PushUndo stores the current value as text and PopUndo parses
' it back, handing every other action to the base class. SetSchemas registers the schema versions,
' and WriteAttributes and ReadAttributes extend the "details" attribute so that unequal U and V
' survive a save and load as a pair.
Option Compare Text

Imports BELSAZO.Shape
Imports BELSAZO.Map
Imports System.ComponentModel
Imports BELSAZO.Element.Single.Map
Imports System.Drawing
Imports BELSAZO.Math3D
Imports BELSAZO.Undo

Namespace Instance.Object
  ''' <summary>
  ''' Abstract; implements IUVTessellation through the UVDetails property and IUndo(Of UndoAction)
  ''' through the PushActionStart overload and the PopUndo and PushUndo overrides.
  ''' </summary>
  Public MustInherit Class BaseUVTessellation
    Inherits BaseTessellation
    Implements IUVTessellation,Undo.IUndo(Of UndoAction)

#Region " IUndo "

    ''' <summary>
    ''' Codes stored with undo entries; the values jump after 9 and after 21, and only details and
    ''' uvdetails are handled in this class, every other code going to MyBase.
    ''' </summary>
    Public Enum UndoAction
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
    End Enum

    ''' <summary>
    ''' Typed entry point for IUndo: casting to System.Enum picks the overload that takes
    ''' System.Enum, so this method does not call itself again.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
      Return PushActionStart(CType(v_UndoAction,System.Enum))
    End Function

    ' *****************************************************************************
    ' Procedure:    PopUndo
    ' Description:  Pop and execute a undo action
    ' Parameters:   v_UndoValue - Action data to be executed
    ' Return:       None
    ' Creation:     11/06/2010
    ' *****************************************************************************
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
      ' Values are restored through the public setters, so applying an undo here also calls
      ' PushActionStart and PushActionEnd, just as a user edit does.
      Select Case CType(r_UndoValue.ActionEnum,UndoAction)
        Case UndoAction.Details
          ' Reverses the Details.ToString() written by PushUndo; a stored "8" sets Details back to
          ' 8.
          Details = Integer.Parse(r_UndoValue.Value)
        Case UndoAction.UVDetails
          ' Text written by UVTessellationConverter.ConvertToString in PushUndo is turned back
          ' into a UVTessellation with the same converter type.
          UVDetails = CType((New Shape.UVTessellationConverter).ConvertFromString(r_UndoValue.Value),UVTessellation)
        Case Else
          ' Actions such as name, rotation or shape are left to the base class.
          MyBase.PopUndo(r_UndoValue)
      End Select
    End Sub

    ' *****************************************************************************
    ' Procedure:    PushUndo
    ' Description:  Obtain the action data of this undo action
    ' Parameters:   v_UndoAction - Undo action, associated to this data information
    ' Return:       Undo value data
    ' Creation:     11/06/2010
    ' *****************************************************************************
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
      ' Created before the Select but returned only for the two cases handled here; any other
      ' action returns the base class's value instead.
      Dim _UndoValue As New UndoValue(GetType(UndoAction),v_UndoAction)
      Select Case CType(v_UndoAction, UndoAction)
        Case UndoAction.Details
          ' Stored as the integer's text, which PopUndo reads back with Integer.Parse; the
          ' description names the object by m_Name.
          _UndoValue.Value = Details.ToString()
          _UndoValue.Description = "Details '" & m_Name & "'"
        Case UndoAction.UVDetails
          ' The whole UVTessellation is stored through the converter rather than a single integer
          ' as in the Details case.
          _UndoValue.Value = (New UVTessellationConverter).ConvertToString(UVDetails)
          _UndoValue.Description = "UVDetails '" & m_Name & "'"
        Case Else
          Return MyBase.PushUndo(v_UndoAction)
      End Select
      Return _UndoValue
    End Function

#End Region

#Region " Construction "

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Passes the single detail count on to the base constructor.
    ''' </summary>
    Public Sub New(ByVal v_Details As Integer)
      MyBase.New(v_Details)
    End Sub

    Public Sub New(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer)
      MyBase.New()
    End Sub

    Public Sub New(ByVal v_Details As UVTessellation)
      MyBase.New()
    End Sub

#Region " Behavior implementation "

    Public Overrides Sub CreateTessellationShape(ByVal v_objTessellationShape As ITessellation)
      ' The DirectCast of MyBase.Shape to IUVTessellation in Details and UVDetails depends on the
      ' shape implementing that interface, so other tessellation shapes are refused here before
      ' the base method is called.
      If Not (TypeOf v_objTessellationShape Is Shape.IUVTessellation) Then
        Throw New System.Exception("The object must be of IUVTessellation type")
      End If

      MyBase.CreateTessellationShape(v_objTessellationShape )
    End Sub

    ''' <summary>
    ''' Hidden from property grids, where UVDetails is shown instead; reading returns the Details
    ''' value of the shape's UVDetails.
    ''' </summary>
    <Browsable(False)> Public Overrides Property Details() As Integer
      Get
        Return DirectCast(MyBase.Shape,IUVTessellation).UVDetails.Details
      End Get
      Set(ByVal v_newValue As Integer)
        ' PushActionStart is called before the change and PushActionEnd after it, bracketing the
        ' assignment as one undo action.
        Dim _UndoId As Integer = PushActionStart(UndoAction.Details)
        ' LockPush returns a value that is handed back to UnLockPush in Finally, so the push lock
        ' state is restored even when the assignment throws.
        Dim _BackupPush As Integer = UndoModule.g_UndoManager.LockPush

        Try
          ' One value sets both directions: Details = 8 gives UVTessellation(8, 8), so U and V are
          ' always equal after this setter.
          Dim _NewDetails As New UVTessellation(v_newValue, v_newValue)
          DirectCast(MyBase.Shape,IUVTessellation).UVDetails = _NewDetails
        Catch _Excp As System.Exception
          ' Any failure in the assignment is rethrown wrapped in the library's own exception type,
          ' with the original passed in.
          Throw New BELSAZO.Exception.Exception(_Excp)
        Finally
          UndoModule.g_UndoManager.UnLockPush(_BackupPush)
        End Try
        PushActionEnd(_UndoId)
      End Set
    End Property

    ''' <summary>
    ''' The shape's own UVDetails, shown under the "Shape" category; setting it follows the same
    ''' undo and lock pattern as Details but passes the value on unchanged, so U and V can differ.
    ''' </summary>
    <Category("Shape")> Public Property UVDetails() As UVTessellation Implements IUVTessellation.UVDetails
      Get
        Return DirectCast(MyBase.Shape, IUVTessellation).UVDetails
      End Get
      Set(ByVal v_newValue As UVTessellation)
        Dim _UndoId As Integer = PushActionStart(UndoAction.UVDetails)
        Dim _BackupPush As Integer = UndoModule.g_UndoManager.LockPush

        Try
          DirectCast(MyBase.Shape, IUVTessellation).UVDetails = v_newValue
        Catch _Excp As System.Exception
          Throw New exception.Exception(_Excp)
        Finally
          UndoModule.g_UndoManager.UnLockPush(_BackupPush)
        End Try
        PushActionEnd(_UndoId)
      End Set
    End Property

#End Region

#End Region

#Region " Serialization "

#Region " Schema control version "

    ''' <summary>
    ''' Registers four versions newest first, 1.3 down to 1.0, each holding the same inner list as
    ''' the BasePrimitive set of that number plus the Primitive and BaseTessellation schemas; for
    ''' example the 1.2 set lists Primitive 1.2 and BaseTessellation 1.2.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
      Dim _Curschema As XML.SchemaType

      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3!, "obj"))
      ' In every set here the inner Primitive and BaseTessellation versions equal the outer
      ' version.
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
      Schemas.Add(_Curschema)

      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2!, "obj"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
      Schemas.Add(_Curschema)

      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, ""))
      Schemas.Add(_Curschema)

      ' As in BasePrimitive, the oldest set passes Nothing as the resource manager for every
      ' entry.
      _Curschema = New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd",Nothing , 1.0!, "")
      _Curschema.InnerSchemas = New List(Of XML.SchemaType)
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd",Nothing, 2.0!,"ins"))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd",Nothing, 2.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd",Nothing, 1.0!, ""))
      _Curschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseTessellation", "Schemas/BELSAZO.Instance.Object.BaseTessellation.v1.0.xsd",Nothing, 1.0!, ""))
      Schemas.Add(_Curschema)

    End Sub

#End Region

#Region " XmlSerializable "

    ''' <summary>
    ''' Same fallback as in BasePrimitive but with xsi type "nt:uvtessellation": a non-empty
    ''' namespace passes through, while an empty or Nothing namespace replaces all six arguments
    ''' with the node defaults.
    ''' </summary>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
      If v_MainElementNS <> "" Then
        MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
      Else
        MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:uvtessellation", "nt", True)
      End If
    End Sub

    ' ***********************************************************************************
    ' Routine:  WriteAttributes
    ' Description: 
    '   Fill the XML.Attributes object with the attributes menber. 
    ' 
    ' Parameters:
    '    Attributes : XML.Attributes object containing the object attributes.
    ' ***********************************************************************************
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      ' The base attributes are written first so that the "details" entry it may have produced can
      ' be replaced below.
      MyBase.WriteAttributes(Attributes)

      ' Only unequal U and V need the pair form; for example 16 and 8 replace "details" with
      ' Point2D(16, 8) as text, while 8 and 8 leave the base's entry untouched.
      If UVDetails.DetailsU <> UVDetails.DetailsV Then
        Attributes.Remove("details")
        ' EngCultureInfo is used both here and in ReadAttributes, so the pair is written and
        ' parsed the same way whatever the user's culture.
        Attributes.Add(New XML.Attribute("details", New Point2D(UVDetails.DetailsU, UVDetails.DetailsV).ToString(File.FileManager.EngCultureInfo)))
      End If
    End Sub

    ' ***********************************************************************************
    ' Routine:  ReadAttributes
    ' Description: 
    '   Read the attributes from the XML.Attributes collection and assign it 
    '   to the object proper ties.
    ' Parameters:
    '    Attributes : XML.Attributes object containing the object attributes.
    ' ***********************************************************************************
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      Dim _strAttrib As String
      Dim _P2D As Point2D

      ' Read before MyBase.ReadAttributes runs, so the pair form, when present, is applied first.
      _strAttrib = Attributes.Read("details", False)
      ' The pair form is told apart by a space after the first character; Nothing, a value with no
      ' space, or one starting with a space is skipped here and left to the base.
      If (_strAttrib IsNot Nothing) AndAlso (_strAttrib.IndexOf(" ") > 0) Then
        Try
          ' A value that fails to parse, or whose UVDetails assignment throws, is ignored by the
          ' empty Catch, and reading goes on with the base attributes.
          _P2D = CType(_P2D.Parse(_strAttrib, File.FileManager.EngCultureInfo), Point2D)
          ' Mirrors WriteAttributes, which writes DetailsU as X and DetailsV as Y; assigning
          ' through UVDetails also opens an undo action, as any edit does.
          UVDetails = New Shape.UVTessellation(_P2D.X, _P2D.Y)
        Catch
        End Try
      End If
      MyBase.ReadAttributes(Attributes)
    End Sub


#End Region

#End Region

  End Class
End Namespace
