' Defines an editor disc object built on a UV tessellation, whose own state is the radius held
' inside its BELSAZO.Shape.Primitive.Disc shape; other actions come from BaseUVTessellation. The
' constructors fill in defaults and all end in the two-argument one. That constructor passes the
' tessellation to the base class, then builds the disc shape from it inside an undo-manager push
' lock. Radius edits go through the Radius property, bracketed by PushActionStart and
' PushActionEnd. PushUndo stores the radius as culture-fixed text, and PopUndo parses it back and
' reassigns it through Radius; the same text form is used for the "radius" XML attribute, and
' SetSchemas registers the XSD set for each file version.
Imports BELSAZO.Shape

Namespace Instance.Object
	''' <summary>
	''' Editor object that wraps a BELSAZO.Shape.Primitive.Disc on a UV tessellation. Its radius can be
	''' undone and redone and is saved in the "radius" XML attribute.
	''' </summary>
	Public Class Disc
      Inherits BaseUVTessellation
      Implements Undo.IUndo(Of UndoAction)

#Region "Constructors"
      ''' <summary>
      ''' The defaults are a 32 by 1 tessellation and radius 2000.
      ''' </summary>
      Public Sub New()
        Me.New(New BELSAZO.Shape.UVTessellation(32, 1), 2000)
      End Sub
      ''' <summary>
      ''' One detail count sets both tessellation arguments, so New Disc(16) gives
      ''' UVTessellation(16, 16) with radius 2000. An Integer literal binds here rather than to the
      ''' Single overload: New Disc(3000) makes a 3000 by 3000 tessellation, not a disc of radius
      ''' 3000. Pass 3000.0F to set the radius.
      ''' </summary>
      Public Sub New(ByVal v_Details As Integer)
        Me.New(New BELSAZO.Shape.UVTessellation(v_Details, v_Details), 2000)
      End Sub
      ''' <summary>
      ''' Keeps the default 32 by 1 tessellation and sets only the radius.
      ''' </summary>
      Public Sub New(ByVal v_Radius As Single)
        Me.New(New BELSAZO.Shape.UVTessellation(32, 1), v_Radius)
      End Sub
      Public Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation)
        Me.New(v_Details, 2000)
      End Sub
      ''' <summary>
      ''' The same v_Details argument goes to the base constructor and to the disc shape built in
      ''' Initialize. MyBase.New runs first, so the base class has its tessellation before the shape
      ''' is created.
      ''' </summary>
      Public Sub New(ByVal v_Details As BELSAZO.Shape.UVTessellation, ByVal v_Radius As Single)
        MyBase.New(v_Details)
        Me.Initialize(v_Details, v_Radius)
      End Sub
      Private Sub Initialize(ByVal v_UVDetails As BELSAZO.Shape.UVTessellation, ByVal v_Radius As Single)
        ' The lock token is returned in the Finally even when shape creation, naming or coloring
        ' throws.
        Dim v_Lock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
        Try
          ' Radius, PushUndo and the XML methods all cast Shape back to Primitive.Disc, so the
          ' shape given here must stay that type.
          Me.CreateTessellationShape(New BELSAZO.Shape.Primitive.Disc(v_UVDetails, v_Radius))
          Me.Name = "Disc"
          ' Color
          Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(107, 107, 33))
        Catch ex As System.Exception
          ' Failures are rethrown as Exception.Exception, wrapping the original exception.
          Throw New Exception.Exception(ex)
        Finally
          Undo.UndoModule.g_UndoManager.UnLockPush(v_Lock)
        End Try
      End Sub
#End Region

#Region "Properties - Shape Depency"

      ''' <summary>
      ''' Both accessors act on the Disc shape. The setter opens an undo action before the change
      ''' and closes it after the lock is released.
      ''' </summary>
      <System.ComponentModel.Category("Shape")>
      Public Property Radius() As Single
        Get
          ' Shape must hold a BELSAZO.Shape.Primitive.Disc. CType throws InvalidCastException if
          ' Shape holds any other type.
          Return CType(Me.Shape, BELSAZO.Shape.Primitive.Disc).Radius
        End Get
        Set(ByVal value As Single)
          ' The action is opened while the old radius is still in place, and this token must reach
          ' PushActionEnd.
          Dim v_Action As Integer = PushActionStart(UndoAction.radius)
          Dim v_Lock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
          Try
            ' A failed assignment rethrows a wrapped exception after the Finally releases the
            ' lock, so PushActionEnd is not reached for it.
            CType(Me.Shape, BELSAZO.Shape.Primitive.Disc).Radius = value
          Catch ex As System.Exception
            Throw New Exception.Exception(ex)
          Finally
            Undo.UndoModule.g_UndoManager.UnLockPush(v_Lock)
          End Try
          PushActionEnd(v_Action)
        End Set
      End Property

#End Region

#Region "Undo"
      ''' <summary>
      ''' Numbers are saved as ActionEnum and cast back in PopUndo, so they must stay fixed. Only
      ''' radius (40) is handled here, and the rest fall through to the base class. Cube uses the
      ''' same numbers but names 40 size, and each class casts to its own enum.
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
			radius = 40
		End Enum
		''' <summary>
		''' Passing the value as [Enum] sends the call to the inherited [Enum] overload. That
		''' satisfies IUndo(Of Disc.UndoAction) without recursion.
		''' </summary>
		Public Overloads Function PushActionStart(ByVal v_UndoAction As Disc.UndoAction) As Integer Implements Undo.IUndo(Of Disc.UndoAction).PushActionStart
			Return PushActionStart(CType(v_UndoAction, [Enum]))
		End Function
      ''' <summary>
      ''' For radius, the stored text is parsed with EngCultureInfo and assigned through Radius, so
      ''' restoring goes through the same undo bracketing as an edit. For example, a stored "2000"
      ''' becomes 2000.0F and the disc returns to radius 2000.
      ''' </summary>
      Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
        Dim v_ActionEnum As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)
        Select Case v_ActionEnum
          Case UndoAction.radius
            Me.Radius = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
          Case Else
            MyBase.PopUndo(r_UndoValue)
        End Select
      End Sub
      ''' <summary>
      ''' A fresh v_Undo is built for every action but returned only for radius; other actions
      ''' return the base class's UndoValue.
      ''' </summary>
      Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As Undo.UndoValue
        Dim v_Undo As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
        Dim v_ActionEnum As UndoAction = CType(v_UndoAction, UndoAction)
        Select Case v_ActionEnum
          Case UndoAction.radius
            ' Radius 2000 is stored as "2000". Using EngCultureInfo here and in PopUndo keeps
            ' writing and parsing on one culture, independent of the machine's current culture.
            v_Undo.Value = Me.Radius.ToString(File.FileManager.EngCultureInfo)
            ' The description reads m_Name directly, so it records the name at capture time.
            v_Undo.Description = "Disc Radius '" & m_Name & "'"
          Case Else
            Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return v_Undo
      End Function
#End Region

#Region "Xml Support"

      ''' <summary>
      ''' Adds four SchemaType entries, newest first: 1.3, 1.2, 1.1, then 1.0. Each Disc version
      ''' also lists BaseUVTessellation at the same version number as itself.
      ''' </summary>
      Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        ' v_1.3
        Dim v_XmlSchema As New XML.SchemaType("BELSAZO.Instance.Object.Disc", "Schemas/BELSAZO.Instance.Object.Disc.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
        ' Version 1.3 moves to BaseInstance 3.1, Object 2.3 and Primitive 1.3, from 1.2's 3.0, 2.2
        ' and 1.2.
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", Resources.Schemas.ResourceManager, 2.3F, "obj"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.3.xsd", Resources.Schemas.ResourceManager, 1.3F, ""))
        ' Versions 1.3 and 1.2 include BELSAZO.Map.Maps; the older versions do not.
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
        Schemas.Add(v_XmlSchema)
        ' v_1.2
        v_XmlSchema = New XML.SchemaType("BELSAZO.Instance.Object.Disc", "Schemas/BELSAZO.Instance.Object.Disc.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "obj"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
        Schemas.Add(v_XmlSchema)
        ' v_1.1
        v_XmlSchema = New XML.SchemaType("BELSAZO.Instance.Object.Disc", "Schemas/BELSAZO.Instance.Object.Disc.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
        ' From 1.1 down, the Object entry passes an empty final argument where 1.2 and 1.3 pass
        ' "obj".
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
        Schemas.Add(v_XmlSchema)
        ' v_1.0
        v_XmlSchema = New XML.SchemaType("BELSAZO.Instance.Object.Disc", "Schemas/BELSAZO.Instance.Object.Disc.v1.0.xsd", Nothing, 1, "")
        v_XmlSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 1, ""))
        v_XmlSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.BaseUVTessellation", "Schemas/BELSAZO.Instance.Object.BaseUVTessellation.v1.0.xsd", Nothing, 1, ""))
        Schemas.Add(v_XmlSchema)
      End Sub

		''' <summary>
		''' Base attributes are written first, then "radius" in the same text form that PushUndo
		''' stores, so the default disc writes "2000".
		''' </summary>
		Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
			MyBase.WriteAttributes(Attributes)
			Attributes.Add(New XML.Attribute("radius", CType(Me.Shape, BELSAZO.Shape.Primitive.Disc).Radius.ToString(File.FileManager.EngCultureInfo)))
		End Sub
		''' <summary>
		''' Base attributes are read first. If Read gives Nothing for "radius", the disc keeps the
		''' radius it was constructed with, which is 2000 for every constructor that does not take
		''' one.
		''' </summary>
		Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
			MyBase.ReadAttributes(Attributes)
			Dim v_Value As String = Attributes.Read("radius", False)
			If v_Value IsNot Nothing Then
				' Sets the shape directly rather than through Radius, so loading calls neither
				' PushActionStart nor PushActionEnd. If Single.Parse cannot read the text, its
				' exception leaves this method.
				CType(Me.Shape, BELSAZO.Shape.Primitive.Disc).Radius = Single.Parse(v_Value, File.FileManager.EngCultureInfo)
			End If
		End Sub
#End Region

	End Class
End Namespace
