' Defines the simplest SingleUnit: its unit value is just its one Single input. The base class
' then clamps that value to 0..1 and optionally inverts it before it reaches Out_Single.
' Construction runs the SingleUnit constructor first, which registers the output and clears
' Invert. This class then registers the input and sets it to 0.
Namespace Node
    Public NotInheritable Class SingleToSingleUnit
        Inherits SingleUnit

#Region "Delcarations"
        ''' <summary>
        ''' Created in the field initializer, which runs after the base constructor has finished.
        ''' </summary>
        Public ReadOnly In_Single As New Node.Connection.Single(Me)
#End Region

        Public Sub New()
            Me.m_colInConnection.Add(In_Single, "Single", False)

            'Inizializzo
            Initialize()
        End Sub

        ''' <summary>
        ''' Inizializzo il nodo
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Initialize()
            ' This private Initialize is separate from the one in SingleUnit; each class calls its
            ' own.
            Try
                'Assegno i valori di default
                In_Single.SetValue(0.0F)
            Catch ex As System.Exception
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

                ' MyBase.Clear resets Invert through SingleUnit, and this call then resets the
                ' input to 0.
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
                    In_Single.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Overridables"
        Protected Overrides Function GetElaborationUnit(ByVal parameter As Connection.ConnectionParameter) As Single
            ' For example, an input of 1.4 with Invert set is clamped to 1.0 by the base and then
            ' inverted to 0.0.
            Return In_Single.GetValue(parameter)
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim Schema As New XML.SchemaType("BELSAZO.Node.SingleToSingleUnit", "Schemas/BELSAZO.Node.SingleToSingleUnit.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            ' Unlike the other nodes, this one adds the SingleUnit schema as a fourth inner
            ' schema, matching the class it inherits.
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region
    End Class
End Namespace
