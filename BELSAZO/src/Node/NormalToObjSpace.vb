' Converts a normal from the input into object space by passing it to the current render
' instance's Get_OriginNormal. The connection parameter is taken as a RenderSession. When there is
' no session, or the session has no instance, the result is Point3D.Zero and the input is never
' evaluated. There is no Initialize or Clear override, so this class sets no explicit default
' value on its input.
Imports BELSAZO.XML
Imports BELSAZO.Node.Connection

Namespace Node

Public NotInheritable Class NormalToObjSpace
  Inherits BaseNode(Of Point3D)

#Region " Connections "

  ' In
  Public ReadOnly In_N As New Connection.Point3D(Me)

  ' Out
  Public ReadOnly Out_N As New Connection.Point3D(Me)

#End Region

  ''' <summary>
  ''' Input and output are both registered under the name "Normal", one in each collection.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    ' Connessioni
    m_colInConnection.Add(In_N, "Normal")

    m_colOutConnection.Add(Out_N, "Normal")

  End Sub

#Region " Dispose "

  ''' <summary>
  ''' Connections are released only on an explicit dispose. The m_Disposed flag stops them being
  ''' disposed twice, while the base Dispose is still called every time.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_Disposed Then
      If disposing Then
        ' Dispose delle connessioni
        In_N.Dispose()
        Out_N.Dispose()
      End If

    End If
    MyBase.Dispose(disposing)
    Me.m_Disposed = True
  End Sub

#End Region

  Public Overrides Function GetElaboration(ByVal parameter As Node.Connection.ConnectionParameter) As Point3D

    ' A Nothing parameter becomes a Nothing session, which leads to Point3D.Zero on the next line.
    Dim session As RenderSession = parameter
    If session Is Nothing Then Return Point3D.Zero
    If session.Instance Is Nothing Then Return Point3D.Zero

    ' The upstream value is requested only after both checks pass, so nodes feeding this one are
    ' not evaluated when there is no instance.
    Dim nIn As Point3D = In_N.GetValue(parameter)
    ' The instance performs the conversion. This node adds no scaling or normalization of its own.
    Dim nOut As Point3D = session.Instance.Get_OriginNormal(nIn)

    Return nOut
  End Function

#Region " XML "

  ''' <summary>
  ''' Registers the v1.1 schema from the embedded resources, then the v1.0 layout with no resource
  ''' manager, each with the same three inner schemas.
  ''' </summary>
  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
    Dim mySchema As New XML.SchemaType("BELSAZO.Node.NormalToObjSpace", "Schemas/BELSAZO.Node.NormalToObjSpace.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    Schemas.Add(mySchema)

    ' <v1.1>
    mySchema = New XML.SchemaType("BELSAZO.Node.NormalToObjSpace", "Schemas/BELSAZO.Node.NormalToObjSpace.v1.0.xsd", Nothing, 1.0, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
    Schemas.Add(mySchema)
    ' </v1.1>

  End Sub

#End Region

End Class
End Namespace
