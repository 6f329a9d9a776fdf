' Connection carrying a BELSAZO.Scene between nodes; its sub-connection hooks are empty, so the
' scene is passed as one whole value.
Namespace Node.Connection

Public Class Scene

    Inherits BaseConnection(Of BELSAZO.Scene)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As BELSAZO.Scene, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As BELSAZO.Scene)

    End Sub

#End Region

End Class

End Namespace
