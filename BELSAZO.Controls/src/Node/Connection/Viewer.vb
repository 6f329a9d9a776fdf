Imports BELSAZO.Node

Namespace Node.Connection
    Public Class Viewer
        Inherits BELSAZO.Node.Connection.BaseConnection(Of BELSAZO.Instance.BaseInstance)
        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub

        ''' <summary>
        ''' This override leaves myValue unchanged.
        ''' </summary>
        Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Instance.BaseInstance, ByVal parameter As BELSAZO.Node.Connection.ConnectionParameter)
            '? Il y a bien quelque chose à faire mais ici cela n'a pas de sens!
        End Sub

        ''' <summary>
        ''' This override stores nothing, so setting a value through this connection has no effect.
        ''' </summary>
        Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Instance.BaseInstance)
            '? Il y a bien quelque chose à faire mais ici cela n'a pas de sens!
        End Sub

    End Class
End Namespace
