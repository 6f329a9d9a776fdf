' Defines a source node with no inputs whose one output is the V point of the current
' RenderSession, or Point3D.Zero when there is no session.
Namespace Node
    Public NotInheritable Class RayDirection
        Inherits BaseNode(Of Point3D)

#Region "Delcarations"
        ''' <summary>
        ''' Out_P is created in its field initializer. In Visual Basic this runs inside the
        ''' constructor after the base constructor, so Me is already usable here.
        ''' </summary>
        Public ReadOnly Out_P As New Node.Connection.Point3D(Me)
#End Region

        Public Sub New()
            Me.m_colOutConnection.Add(Out_P, "Point", False)
        End Sub

        ''' <summary>
        ''' dispose unmanaged and managed resources
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The output is disposed once, guarded by m_Disposed, and only when disposing is True.
            If Not Me.m_Disposed Then
                If disposing Then
                    Out_P.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Overridables"
        Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Point3D
            ' A Nothing parameter stays Nothing through CType and yields a zero point. A parameter
            ' of any other class makes the cast throw.
            Dim context As RenderSession = CType(parameter, RenderSession)
            If context Is Nothing Then
                Return Point3D.Zero
            Else
                ' The session's V value is returned as the session holds it, with no normalization
                ' here.
                Return context.V
            End If
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim Schema As New XML.SchemaType("BELSAZO.Node.RayDirection", "Schemas/BELSAZO.Node.RayDirection.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region
    End Class
End Namespace
