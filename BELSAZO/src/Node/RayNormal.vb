' Defines a source node that outputs the N point of the current RenderSession, passed through
' Point3D.Invert when the Invert property is set. The flag starts False and is restored by Clear.
' It raises the node's changed event when it changes, and it is written to and read from XML as a
' lowercase "invert" attribute.
Namespace Node
    Public NotInheritable Class RayNormal
        Inherits BaseNode(Of Point3D)

#Region "Declarations"
        ''' <summary>
        ''' Backing field for Invert, read on every GetElaboration call.
        ''' </summary>
        Private m_bInvert As Boolean
#End Region

#Region "Delcarations"
        Public ReadOnly Out_N As New Node.Connection.Point3D(Me)
#End Region

        Public Sub New()
            Me.m_colOutConnection.Add(Out_N, "Normal", False)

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
                m_bInvert = False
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

                ' After MyBase.Clear, Initialize puts the flag back to False.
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
            If Not Me.m_Disposed Then
                If disposing Then
                    Out_N.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Properties"
        Public Property Invert() As Boolean
            Get
                Return m_bInvert
            End Get
            Set(ByVal Value As Boolean)
                ' Setting the same value again does nothing, so onChanged is raised only for real
                ' changes.
                If m_bInvert <> Value Then
                    m_bInvert = Value
                    Me.RaiseEvent_onChanged()
                End If
            End Set
        End Property
#End Region

#Region "Overridables"
        Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Point3D
            ' A Nothing parameter becomes Nothing and returns a zero point. A non-session
            ' parameter makes CType throw.
            Dim tmpContext As RenderSession = CType(parameter, RenderSession)
            If tmpContext Is Nothing Then
                Return Point3D.Zero
            End If

            Dim R As Point3D = tmpContext.N
            ' With the flag off, N is returned without change.
            If m_bInvert Then R.Invert()

            Return R
        End Function
#End Region

#Region "Schema members"
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            ' Registers the 1.0 schema with Element, BaseNode and Connections as inner schemas.
            Dim Schema As New XML.SchemaType("BELSAZO.Node.RayNormal", "Schemas/BELSAZO.Node.RayNormal.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")
            Schema.InnerSchemas = New Generic.List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

            Schemas.Add(Schema)
        End Sub
#End Region

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            ' Boolean.ToString gives True or False, and ToLower stores true or false.
            ' Boolean.Parse accepts either case when the value is read back.
            Attributes.Add(New XML.Attribute("invert", m_bInvert.ToString(File.FileManager.EngCultureInfo).ToLower()))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            If Not Attributes.Contains("invert") Then
                ' When Read returns Nothing, the flag keeps its current value.
                Dim sInvert As String = Attributes.Read("invert", False)
                If Not sInvert Is Nothing Then
                    ' Any text other than true or false, in any case and with surrounding white
                    ' space allowed, makes Boolean.Parse throw FormatException.
                    m_bInvert = Boolean.Parse(sInvert)
                End If
            End If

            ' The base attributes are read after this node's own.
            MyBase.ReadAttributes(Attributes)
        End Sub
    End Class
End Namespace
