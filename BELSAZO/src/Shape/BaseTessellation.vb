' Holds a tessellation detail count for Mesh-based shapes, keeps it within 1 to 1024, and records
' each change as an undoable action. Setting Details stores the clamped value between the undo
' start and end calls and, with auto-refresh on, rebuilds through Refresh(True). PopUndo and
' PushUndo handle only the details action and pass the other actions to the base class. For files,
' the count is written after the base attributes and read before them, and schema versions 1.1 and
' 1.0 are registered.
Imports BELSAZO.Undo

Namespace Shape
    ''' <summary>Interfaccia Shape a Tessellazione</summary>
    Public MustInherit Class BaseTessellation
        Inherits Mesh
        Implements ITessellation, IUndo(Of BaseTessellation.UndoAction)

#Region " Parameters "
        ''' <summary>Numero di Tessellazione</summary>
        Protected m_Details As Integer
        ''' <summary>Numero di Tessellazione</summary>
        Public Overridable Property Details As Integer Implements ITessellation.Details
            Get
                Return m_Details
            End Get
            Set(ByVal value As Integer)
                ' The store sits between PushActionStart and PushActionEnd, which share the handle
                ' l; the clamp maps 0 to 1 and 5000 to 1024.
                Dim l As Integer = PushActionStart(UndoAction.details)
                'Max 1024 Tasselazioni
                m_Details = modCommons.Clamp(value, 1, 1024)
                PushActionEnd(l)
                ' The field is assigned before Refresh(True), so the rebuild sees the new count;
                ' with auto-refresh off, the old tessellation stays until a later refresh.
                If m_bAutoRefresh Then
                    Refresh(True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Action codes: name is 0 and details is 1, and only details is handled in this class.
        ''' </summary>
        Public Enum UndoAction
            name
            details
        End Enum

#End Region

        Public Sub New()
            m_Details = 1
        End Sub

        Public Sub New(v_Details As Integer)
            ' Assigns the field directly, so neither the property's clamp nor undo recording or
            ' refresh runs for this value.
            m_Details = v_Details
        End Sub

#Region " Undo Redo "
        ''' <summary>
        ''' Converting to [Enum] routes the call to the base class's untyped overload; the returned
        ''' integer is the handle to pass back to PushActionEnd.
        ''' </summary>
        Public Overloads Function PushActionStart(ByVal v_UndoAction As BaseTessellation.UndoAction) As Integer Implements IUndo(Of BaseTessellation.UndoAction).PushActionStart
            Return PushActionStart(CType(v_UndoAction, [Enum]))
        End Function
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
            Dim UndoAct As BaseTessellation.UndoAction = r_UndoValue.ActionEnum
            Select Case UndoAct

                Case BaseTessellation.UndoAction.details
                    ' Restores through the Details property rather than the field, so the clamp
                    ' and auto-refresh also apply to the undone value.
                    Me.Details = Integer.Parse(r_UndoValue.Value)

                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub
        Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As UndoValue
            Dim UndoValue As New UndoValue(GetType(BaseTessellation.UndoAction), v_UndoAction)
            Dim UndoAct As BaseTessellation.UndoAction = CType(v_UndoAction, BaseTessellation.UndoAction)
            Select Case UndoAct

                Case BaseTessellation.UndoAction.details
                    ' The count is stored as text for Integer.Parse in PopUndo, and the
                    ' description quotes m_Name.
                    UndoValue.Value = Me.Details.ToString
                    UndoValue.Description = "Details '" & m_Name & "'"

                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select
            Return UndoValue
        End Function
#End Region

#Region "I/O"
        ''' <summary>
        ''' The newer schema is registered first: 1.1 pulls in BaseShape v1.1 with the extra "sh"
        ''' argument and Maps v2.0, while 1.0 lists BaseShape v1.0 and no Maps schema.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim mSchema As XML.SchemaType
            mSchema = New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1)
            mSchema.InnerSchemas = New List(Of XML.SchemaType)
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "sh"))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            Schemas.Add(mSchema)

            mSchema = New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0)
            mSchema.InnerSchemas = New List(Of XML.SchemaType)
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            Schemas.Add(mSchema)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' The file manager's culture is used for formatting, so the text parses back the same
            ' way in ReadAttributes whatever the machine locale.
            Attributes.Add(New XML.Attribute("details", Details.ToString(File.FileManager.EngCultureInfo)))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim mValue As String
            mValue = Attributes.Read("details", False)
            Try
                ' A missing attribute, or one that Integer.Parse rejects, leaves m_Details
                ' unchanged; a parsed value is stored without clamp, undo entry or refresh.
                If mValue IsNot Nothing Then m_Details = Integer.Parse(mValue, File.FileManager.EngCultureInfo)
            Catch ex As System.Exception

            End Try
            ' Base attributes are read after the count, the reverse of the order WriteAttributes
            ' uses.
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

    End Class

End Namespace
