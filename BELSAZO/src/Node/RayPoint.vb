' Defines a source node with no inputs whose output is the P point of the current RenderSession,
' or Point3D.Zero when no session is given.
Namespace Node
    Public NotInheritable Class RayPoint
        Inherits BaseNode(Of Point3D)

#Region "Delcarations"
        ''' <summary>
        ''' The field initializer runs inside the constructor after the base constructor, so passing
        ''' Me is allowed here.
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
            ' Guarded by m_Disposed, so the output is disposed once, and only when disposing is
            ' True.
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
            ' CType passes Nothing through to the zero-point branch. Any other non-session type
            ' makes the cast throw.
            Dim context As RenderSession = CType(parameter, RenderSession)
            If context Is Nothing Then
                Return Point3D.Zero
            Else
                Return context.P
            End If
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            ' Registers the 1.0 schema with Element, BaseNode and Connections as inner schemas.
            Dim Schema As New XML.SchemaType("BELSAZO.Node.RayPoint", "Schemas/BELSAZO.Node.RayPoint.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region
    End Class
End Namespace
