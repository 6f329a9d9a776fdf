' Adds two 3D point inputs and outputs their sum, using Point3D's + operator. Both inputs are set
' to (0,0,0) on construction and again on every Clear. The node needs no render session, since the
' parameter is only passed on to the inputs. Unlike the other point nodes it registers just one
' schema version.
Imports BELSAZO.XML
Imports BELSAZO.Node.Connection

Namespace Node
Public NotInheritable Class SumTwoPoint3D
  Inherits BaseNode(Of Point3D)

#Region " Connections "

  ' Out
  Public ReadOnly Out_Point3D As New Connection.Point3D(Me)

  ' In
  Public ReadOnly In_Point3D1 As New Connection.Point3D(Me)
  Public ReadOnly In_Point3D2 As New Connection.Point3D(Me)


#End Region

  ''' <summary>
  ''' One output and two inputs are registered, named "Point3D", "Point3D1" and "Point3D2", before
  ''' the defaults are applied.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    ' Connessioni
    m_colOutConnection.Add(Out_Point3D, "Point3D")

    m_colInConnection.Add(In_Point3D1, "Point3D1")
    m_colInConnection.Add(In_Point3D2, "Point3D2")


    Initialize()
  End Sub

#Region " Initialization "

  ''' <summary>
  ''' Both inputs are set to the origin, and Clear calls this again after the base reset. A failure
  ''' is wrapped in the program's own Exception type.
  ''' </summary>
  Private Sub Initialize()
    Try
      In_Point3D1.SetValue(New Point3D(0, 0, 0))
      In_Point3D2.SetValue(New Point3D(0, 0, 0))
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try
  End Sub

  Public Overrides Sub Clear()
    Try
      MyBase.Clear()
      Initialize()
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try
  End Sub

#End Region

#Region " Dispose "

  ''' <summary>
  ''' All three connections are released only when disposing is True, and the m_Disposed guard
  ''' prevents a second release.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_Disposed Then
      If disposing Then
        ' Dispose delle connessioni
        Out_Point3D.Dispose()
        In_Point3D1.Dispose()
        In_Point3D2.Dispose()
      End If

    End If
    MyBase.Dispose(disposing)
    Me.m_Disposed = True
  End Sub


#End Region

  ''' <summary>
  ''' Both inputs are read for every evaluation, in order, before they are added together.
  ''' </summary>
  Public Overrides Function GetElaboration(ByVal parameter As Node.Connection.ConnectionParameter) As Point3D

    Dim val1 As Point3D = In_Point3D1.GetValue(parameter)
    Dim val2 As Point3D = In_Point3D2.GetValue(parameter)

    Return val1 + val2
  End Function

#Region " XML "

  ''' <summary>
  ''' Only the v1.0 schema is registered, loaded from the embedded resources along with the shared
  ''' inner schemas.
  ''' </summary>
  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
    Dim mySchema As New XML.SchemaType("BELSAZO.Node.SumTwoPoint3D", "Schemas/BELSAZO.Node.SumTwoPoint3D.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    Schemas.Add(mySchema)
  End Sub

#End Region

End Class
End Namespace
