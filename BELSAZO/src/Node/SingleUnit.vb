' Defines an abstract base for nodes that produce one Single in the 0..1 range. Subclasses supply
' a raw value through GetElaborationUnit. The sealed GetElaboration clamps that value to 0..1 and,
' when Invert is set, returns 1 minus it. The Invert flag raises the changed event when it
' changes, is reset by Clear, and round-trips through XML as a lowercase "invert" attribute.
Namespace Node
    Public MustInherit Class SingleUnit
        Inherits BaseNode(Of Single)

#Region "Declarations"
        ''' <summary>
        ''' Protected so that subclasses can read the flag directly; it starts False.
        ''' </summary>
        Protected m_bInvert As Boolean
#End Region

#Region "Delcarations"
        Public ReadOnly Out_Single As New Node.Connection.Single(Me)
#End Region

        Public Sub New()
            Me.m_colOutConnection.Add(Out_Single, "Single", False)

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
                    If Not Out_Single Is Nothing Then Out_Single.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region "Properties"
        <System.ComponentModel.Category("Filters")> _
        Public Property Invert() As Boolean
            Get
                Return m_bInvert
            End Get
            Set(ByVal Value As Boolean)
                If m_bInvert <> Value Then
                    m_bInvert = Value
                    ' Raised only when the value actually changes.
                    Me.RaiseEvent_onChanged()
                End If
            End Set
        End Property
#End Region

#Region "Overridables"
        ''' <summary>
        ''' Subclasses return the raw value here. It may be any Single, because range handling
        ''' happens in GetElaboration.
        ''' </summary>
        Protected MustOverride Function GetElaborationUnit(ByVal parameter As Connection.ConnectionParameter) As Single

        ''' <summary>
        ''' NotOverridable keeps the clamp and invert steps in force for every subclass.
        ''' </summary>
        Public NotOverridable Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Single
            Dim R As Single = GetElaborationUnit(parameter)

            'Normalizzo
            R = Clamp(R, 0.0!, 1.0!)
            If m_bInvert Then
                ' For example, 0.3 becomes 0.7, and a raw -0.5 is clamped to 0 and then becomes 1.
                R = 1.0! - R
            End If

            Return R
        End Function

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            ' Stored as lowercase true or false, which Boolean.Parse accepts when reading.
            Attributes.Add(New XML.Attribute("invert", m_bInvert.ToString(File.FileManager.EngCultureInfo).ToLower()))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            If Not Attributes.Contains("invert") Then
                Dim sInvert As String = Attributes.Read("invert", False)
                If Not sInvert Is Nothing Then
                    ' Boolean.Parse ignores case but throws FormatException for any text other
                    ' than true or false.
                    m_bInvert = Boolean.Parse(sInvert)
                End If
            End If

            ' The base attributes are read after this class's own.
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region
    End Class
End Namespace
