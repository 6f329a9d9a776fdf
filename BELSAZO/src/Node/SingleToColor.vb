Namespace Node

    ''' <summary>
    ''' Classe che rappresenta un nodo in grado di mappare un valore Single ad un valore Color completamente in toni di grigio
    ''' </summary>
    Public NotInheritable Class SingleToColor
        Inherits BaseNode(Of Color.ColorF)


#Region " Public "

        ''' <summary>
        ''' Valore di output di tipo Color associato al valore di imput
        ''' </summary>
        Public ReadOnly Out_Color As Node.Connection.Color

        ''' <summary>
        ''' Valore di input di tipo Single da convertire in toni di grigio
        ''' </summary>
        Public ReadOnly In_Single As Node.Connection.Single

        ''' <summary>
        ''' The connections must exist before Initialize, because Initialize writes the default
        ''' input value into In_Single.
        ''' </summary>
        Public Sub New()
            Out_Color = New Node.Connection.Color(Me)
            m_colOutConnection.Add(Out_Color, "Color")
            In_Single = New Node.Connection.Single(Me)
            m_colInConnection.Add(In_Single, "Single")
            Me.Initialize()
        End Sub

        ''' <summary>
        ''' The default 0 is the value used when no external chain is connected to the input.
        ''' </summary>
        Private Sub Initialize()
            Try
                'Associo al nodo un Value che verra considerato quando non verranno connesse catene esterne
                In_Single.SetValue(0)

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)

            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                ' The base is cleared first, then the default input value is seeded again.
                MyBase.Clear()

                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)

            End Try
        End Sub

#Region " IDisposable "

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The connections are disposed once, and only on an explicit Dispose. The base class
            ' still receives every call.
            If Not Me.m_Disposed Then
                If disposing Then
                    ' Properly dispose of the nodes connections
                    Me.Out_Color.Dispose()
                    Me.In_Single.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#End Region

#End Region

#Region " Overrides "

        Public Overrides Function GetElaboration(ByVal parameter As BELSAZO.Node.Connection.ConnectionParameter) As Color.ColorF
            Dim sValue As Single

            ' Whatever the input returns is narrowed to Single before it becomes the single
            ' argument of ColorF.
            sValue = CSng(Me.In_Single.GetValue(parameter))

            Return New Color.ColorF(sValue)

        End Function

#Region " Schema & Serialize "

        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of BELSAZO.XML.SchemaType))
            'BELSAZO.Node.SingleToColor.v1.0.xsd
            Dim xSchema As XML.SchemaType
            ' Only one schema version exists, so every saved SingleToColor file must match v1.0.
            xSchema = New XML.SchemaType("BELSAZO.Node.SingleToColor", "Schemas/BELSAZO.Node.SingleToColor.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "")
            xSchema.InnerSchemas = New List(Of BELSAZO.XML.SchemaType)
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(xSchema)

        End Sub

#End Region

#End Region

    End Class


End Namespace
