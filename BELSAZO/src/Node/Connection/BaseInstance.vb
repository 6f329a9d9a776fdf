' Connection for an Instance.BaseInstance; it forwards its owning node to BaseConnection, and its
' empty sub-connection hooks leave the instance to be passed as a single value.
Imports BELSAZO.XML
Imports BELSAZO.Instance

Namespace Node.Connection

Public Class BaseInstance

    Inherits BaseConnection(Of Instance.BaseInstance)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Instance.BaseInstance, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Instance.BaseInstance)

    End Sub

#End Region

End Class

End Namespace
