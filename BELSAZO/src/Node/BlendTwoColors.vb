' Defines a node that mixes two color inputs by a weight. The Single weight input is clamped to
' the 0..1 range, turned into a ColorF, and passed with both colors to ColorF.Blend, whose result
' the color output carries. The constructor builds and registers the connections, then sets their
' defaults. Clear restores the same defaults, and Dispose releases the four connections before the
' base class does its own disposal.
Namespace Node
    Public NotInheritable Class BlendTwoColors
        Inherits BaseNode(Of Color.ColorF)

#Region "Delcarations"
        Public ReadOnly Out_Color As Node.Connection.Color

        Public ReadOnly In_Blender As Node.Connection.Single
        Public ReadOnly In_Color1 As Node.Connection.Color
        Public ReadOnly In_Color2 As Node.Connection.Color
#End Region

        Public Sub New()
            Out_Color = New Node.Connection.Color(Me)
            Me.m_colOutConnection.Add(Out_Color, "Color", False)

            In_Blender = New Node.Connection.Single(Me)
            In_Color1 = New Node.Connection.Color(Me)
            In_Color2 = New Node.Connection.Color(Me)
            Me.m_colInConnection.Add(In_Blender, "Blender", False)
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
                In_Blender.SetValue(0.5F)
                In_Color1.SetValue(Color.ColorF.Zero)
                In_Color2.SetValue(Color.ColorF.Zero)
            Catch ex As System.Exception
                ' Any failure is rethrown as the project's Exception.Exception, wrapping the
                ' caught exception.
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

                ' Runs after MyBase.Clear so that the input defaults are the last values written,
                ' whatever the base clear leaves behind.
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' dispose unmanaged and managed resources
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The m_Disposed guard makes a second Dispose skip the connection disposals, and the
            ' connections are only touched when disposing is True.
            If Not Me.m_Disposed Then
                If disposing Then
                    Out_Color.Dispose()

                    In_Blender.Dispose()
                    In_Color1.Dispose()
                    In_Color2.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Overridables"
        Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Color.ColorF
            Dim blender As Single = In_Blender.GetValue(parameter)
            Dim valueIn1 As Color.ColorF = In_Color1.GetValue(parameter)
            Dim valueIn2 As Color.ColorF = In_Color2.GetValue(parameter)

            ' Out-of-range weights are pinned to the bounds: a linked value of 1.7 becomes 1.0 and
            ' -0.2 becomes 0.0, so Blend only sees weights from 0 to 1.
            blender = Clamp(blender, 0.0F, 1.0F)
            ' The scalar weight goes through the ColorF constructor that takes one Single, and
            ' that ColorF is the weight Blend receives.
            Dim vBlender As Color.ColorF = New Color.ColorF(blender)

            Return Color.ColorF.Blend(valueIn1, valueIn2, vBlender)
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            ' Registers this node's version 1.0 schema, with the Element, BaseNode and Connections
            ' schemas as its inner schemas, and appends it to the caller's list.
            Dim Schema As New XML.SchemaType("BELSAZO.Node.BlendTwoColors", "Schemas/BELSAZO.Node.BlendTwoColors.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region

    End Class
End Namespace
