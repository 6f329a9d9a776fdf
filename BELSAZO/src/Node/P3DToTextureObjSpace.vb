' Defines a node that maps an input point into texture space through the current render session's
' instance, using Get_WorldToTextureSpace. It yields Point3D.Zero whenever the parameter is not a
' session with an instance. It sets no default on its input.
Namespace Node
    Public NotInheritable Class P3DToTextureObjSpace
        Inherits BaseNode(Of Point3D)

#Region "Delcarations"
        Public ReadOnly In_P As Node.Connection.Point3D
        Public ReadOnly Out_P As Node.Connection.Point3D
#End Region

        Public Sub New()
            In_P = New Node.Connection.Point3D(Me)
            Me.m_colInConnection.Add(In_P, "Point", False)
            Out_P = New Node.Connection.Point3D(Me)
            Me.m_colOutConnection.Add(Out_P, "Point", False)
        End Sub

        ''' <summary>
        ''' dispose unmanaged and managed resources
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Both connections are disposed once, and only when disposing is True.
            If Not Me.m_Disposed Then
                If disposing Then
                    In_P.Dispose()
                    Out_P.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Overridables"
        Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Point3D
            ' CType passes a Nothing parameter through as Nothing, and the next check turns that
            ' into a zero point. A non-Nothing parameter of any other type makes CType throw
            ' InvalidCastException.
            Dim context As RenderSession = CType(parameter, RenderSession)
            If context Is Nothing Then
                Return Point3D.Zero
            ElseIf context.Instance Is Nothing Then
                Return Point3D.Zero
            End If

            ' The input is read only after both checks pass, so nothing linked to it is evaluated
            ' when there is no instance.
            Dim valueIn As Point3D = In_P.GetValue(parameter)
            Return context.Instance.Get_WorldToTextureSpace(valueIn)
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            ' Registers the 1.0 schema with Element, BaseNode and Connections as inner schemas.
            Dim Schema As New XML.SchemaType("BELSAZO.Node.P3DToTextureObjSpace", "Schemas/BELSAZO.Node.P3DToTextureObjSpace.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region
    End Class
End Namespace
