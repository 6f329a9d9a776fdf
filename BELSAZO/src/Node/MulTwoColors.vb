' Defines a node whose color output is the product of its two color inputs, computed with the
' ColorF multiplication operator on each GetElaboration call. The constructor creates and
' registers the output and both inputs, then sets each input to ColorF.Zero. Clear restores those
' defaults after the base clear, and Dispose releases the three connections before handing off to
' the base class.
Imports BELSAZO.Node.Connection

Namespace Node
    Public NotInheritable Class MulTwoColors
        Inherits BaseNode(Of Color.ColorF)

#Region "Delcarations"
        Public ReadOnly Out_Color As Node.Connection.Color

        Public ReadOnly In_Color1 As Node.Connection.Color
        Public ReadOnly In_Color2 As Node.Connection.Color
#End Region

        Public Sub New()
            Out_Color = New Node.Connection.Color(Me)
            Me.m_colOutConnection.Add(Out_Color, "Color", False)

            In_Color1 = New Node.Connection.Color(Me)
            In_Color2 = New Node.Connection.Color(Me)
            Me.m_colInConnection.Add(In_Color1, "Color1", False)
            Me.m_colInConnection.Add(In_Color2, "Color2", False)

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
                In_Color1.SetValue(Color.ColorF.Zero)
                In_Color2.SetValue(Color.ColorF.Zero)
            Catch ex As System.Exception
                ' Failures are rethrown as Exception.Exception, wrapping the caught exception.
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

                ' Called after MyBase.Clear so that both inputs end at their defaults.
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
            ' Guarded by m_Disposed, so repeat calls skip the connection disposals. The base
            ' disposal still runs on every call, and the flag is set afterwards.
            If Not Me.m_Disposed Then
                If disposing Then
                    Out_Color.Dispose()

                    In_Color1.Dispose()
                    In_Color2.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Overridables"
        Public Overrides Function GetElaboration(ByVal parameter As Node.Connection.ConnectionParameter) As Color.ColorF
            Dim valueIn1 As Color.ColorF = In_Color1.GetValue(parameter)
            Dim valueIn2 As Color.ColorF = In_Color2.GetValue(parameter)

            ' Both inputs are read through their connections with the same parameter, so linked
            ' inputs are evaluated for the current request before the operator combines them.
            Return valueIn1 * valueIn2
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            ' Registers the node's own 1.0 schema, with Element, BaseNode and Connections as inner
            ' schemas.
            Dim Schema As New XML.SchemaType("BELSAZO.Node.MulTwoColors", "Schemas/BELSAZO.Node.MulTwoColors.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region

    End Class
End Namespace
