' Transforms a 3D point with a matrix derived from the camera of the current render session. The
' parameter is taken as a RenderSession. Without a session the node returns Nothing, not
' Point3D.Zero as the object-space nodes do. It does not check session.Instance, only the camera.
' The matrix is rebuilt on every evaluation, so it follows the camera's current transform.
Imports BELSAZO.XML
Imports BELSAZO.Node.Connection

Namespace Node
Public NotInheritable Class P3DToWorldSpace
  Inherits BaseNode(Of Point3D)

#Region " Connections "

  ' In
  Public ReadOnly In_P As New Connection.Point3D(Me)
  ' Out
  Public ReadOnly Out_P As New Connection.Point3D(Me)

#End Region

  ''' <summary>
  ''' Input and output both go under the name "Point".
  ''' </summary>
  Public Sub New()
    MyBase.New()

    ' Connessioni
    m_colInConnection.Add(In_P, "Point")
    m_colOutConnection.Add(Out_P, "Point")
  End Sub

#Region " Dispose "

  ''' <summary>
  ''' The connections are disposed only on an explicit dispose, and only once because of m_Disposed.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_Disposed Then
      If disposing Then
        ' Dispose delle connessioni
        In_P.Dispose()
        Out_P.Dispose()
      End If

    End If
    MyBase.Dispose(disposing)
    Me.m_Disposed = True
  End Sub


#End Region

  Public Overrides Function GetElaboration(ByVal parameter As Node.Connection.ConnectionParameter) As Point3D

    Dim session As RenderSession = parameter
    ' A missing session returns the default Point3D here, rather than Point3D.Zero.
    If session Is Nothing Then Return Nothing

    ' The matrix is Transpose_adjoint applied to the camera transform's InverseTransform. It is
    ' computed before the input is read, so any camera lookup happens first.
    Dim camProjection As Matrix4 = Matrix4.Transpose_adjoint(session.Camera.CameraTransform.InverseTransform)
    Dim pIn As Point3D = In_P.GetValue(parameter)
    ' The point is transformed with VertexMultiply, the vertex form of the multiply.
    Dim pOut As Point3D = camProjection.VertexMultiply(pIn)
    Return pOut
  End Function

#Region "XML"

  ''' <summary>
  ''' Registers the v1.1 schema from the resources, followed by the v1.0 layout with no resource
  ''' manager.
  ''' </summary>
  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
    Dim mySchema As New XML.SchemaType("BELSAZO.Node.P3DToWorldSpace", "Schemas/BELSAZO.Node.P3DToWorldSpace.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    Schemas.Add(mySchema)


    ' <v1.1.x>
    mySchema = New XML.SchemaType("BELSAZO.Node.P3DToWorldSpace", "Schemas/BELSAZO.Node.P3DToWorldSpace.v1.0.xsd", Nothing, 1.0, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
    Schemas.Add(mySchema)
    ' </v1.1.x>
  End Sub

#End Region

End Class
End Namespace
