' Connection that moves an Instance.BaseCamera from one node to another as a whole value: the
' constructor only forwards the owning node, and neither sub-connection hook does anything.
Imports BELSAZO.XML
Imports BELSAZO.Instance

Namespace Node.Connection

Public Class BaseCamera

    Inherits BaseConnection(Of Instance.BaseCamera)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Instance.BaseCamera, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Instance.BaseCamera)

    End Sub

#End Region

End Class

End Namespace
