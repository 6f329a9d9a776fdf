' Connection carrying a String, with empty sub-connection hooks so the text always travels whole.
Imports BELSAZO.XML

Namespace Node.Connection

Public Class [String]

    Inherits BaseConnection(Of String)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As String, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As String)

    End Sub

#End Region

    ''' <summary>
    ''' The text is stored as given, with no parsing or culture conversion.
    ''' </summary>
    Overrides Sub SetValueFromString(ByVal Value As String)

        SetValue(Value)

    End Sub

End Class

End Namespace
