' Defines a node that reflects a direction about a normal. Both inputs are read, normalized, and
' passed to Point3D.GetVectorReflected with the direction first and the normal second. Both inputs
' default to the zero vector, set at construction and again on Clear. The node reads no
' render-session fields itself and only forwards the parameter to its inputs.
Namespace Node
    Public NotInheritable Class ReflectRay
        Inherits BaseNode(Of Point3D)

#Region "Delcarations"
        Public ReadOnly Out_R As Node.Connection.Point3D
        Public ReadOnly In_N As Node.Connection.Point3D
        Public ReadOnly In_V As Node.Connection.Point3D
#End Region

        Public Sub New()
            Out_R = New Node.Connection.Point3D(Me)
            Me.m_colOutConnection.Add(Out_R, "Reflection", False)
            In_N = New Node.Connection.Point3D(Me)
            Me.m_colInConnection.Add(In_N, "Normal", False)
            In_V = New Node.Connection.Point3D(Me)
            Me.m_colInConnection.Add(In_V, "Direction", False)

            'Inizializzo
            Initialize()
        End Sub

        ''' <summary>
        ''' Inizializzo il nodo
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Initialize()
            Try
                'Assegno i valori di default
                In_N.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                In_V.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
            Catch ex As System.Exception
                ' Rethrows as Exception.Exception, wrapping the caught exception.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Chiudo la classe
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                ' After MyBase.Clear, both inputs return to the zero vector.
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Dispose unmanaged and managed resources
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then

                End If
            End If

            ' The base disposal runs and m_Disposed is set whether or not this is the first call.
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Overridables"
        Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Point3D
            Dim N As Point3D = In_N.GetValue(parameter)
            ' Because of this normalization, vectors of any length can be fed into Normal and
            ' Direction.
            N.Normalize()

            Dim V As Point3D = In_V.GetValue(parameter)
            V.Normalize()

            ' The reflected vector comes straight from GetVectorReflected and is not normalized
            ' again here.
            Return Point3D.GetVectorReflected(V, N)
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            ' Registers the 1.0 schema with Element, BaseNode and Connections as inner schemas.
            Dim Schema As New XML.SchemaType("BELSAZO.Node.ReflectRay", "Schemas/BELSAZO.Node.ReflectRay.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region
    End Class
End Namespace
