' A test colour node that outputs the 2D point on its Point input as a colour: X becomes red, Y
' green, and blue is always 0. The constructor registers one colour output and one point input
' before Initialize gives the input a default of (0, 0), and Clear restores that default.
Imports BELSAZO.Node

Namespace Node

    Public NotInheritable Class TestEnvironment

        Inherits NColorF

#Region "Declarations"

        Public ReadOnly Out_Color As Connection.Color
        Public ReadOnly In_PointF2D As Connection.PointF2D

#End Region

#Region "Initialize"

        Public Sub New()

            MyBase.New()
            Me.m_FileInfo = My.Resources.Messages.FileInfo
            Me.Out_Color = New Connection.Color(Me)
            Me.m_colOutConnection.Add(Out_Color, "Color", False)
            Me.In_PointF2D = New Connection.PointF2D(Me)
            Me.m_colInConnection.Add(In_PointF2D, "Point", False)
            Me.Initialize()

        End Sub

        Private Sub Initialize()
            Try
                Me.m_Name = "TestEnvironment"
                Me.In_PointF2D.SetValue(New PointF2D(0.0F, 0.0F))
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Overrides Sub Clear()
            Try
                MyBase.Clear()
                Me.Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Connections are disposed only on an explicit dispose. m_Disposed keeps a second call
        ''' from disposing them again, while the call still reaches the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    CType(Me.Out_Color, IDisposable).Dispose()
                    CType(Me.In_PointF2D, IDisposable).Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#End Region

#Region "Functions"

        ''' <summary>
        ''' Reads the point for this evaluation and maps it straight to a colour; a point (0.25,
        ''' 0.75) yields the colour (0.25, 0.75, 0).
        ''' </summary>
        Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As BELSAZO.Color.ColorF
            Return Me.Get_EnvironmentTestColor(Me.In_PointF2D.GetValue(parameter))
        End Function

        ''' <summary>
        ''' No clamping is applied, so coordinates outside 0..1 pass through unchanged as colour
        ''' values.
        ''' </summary>
        Private Function Get_EnvironmentTestColor(ByRef pUV As PointF2D) As Color.ColorF
            Return New Color.ColorF(pUV.X, pUV.Y, 0.0F)
        End Function

#End Region

#Region "XML"

        ''' <summary>
        ''' Uses the core library's schema resources, with the same three inner schemas as other
        ''' nodes.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim tmpSchema As XML.SchemaType

            tmpSchema = New XML.SchemaType("BELSAZO.Node.TestEnvironment",
                                           "Schemas/BELSAZO.Node.TestEnvironment.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")
            tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(tmpSchema)

        End Sub

#End Region

    End Class

End Namespace
