' Typed connection carrying a Material.BaseMaterial between nodes; both sub-connection hooks are
' empty, so the material is read and written only as a whole through BaseConnection.
Imports BELSAZO.File
Imports BELSAZO.XML
Imports BELSAZO.Material

Namespace Node.Connection

Public Class BaseMaterial

    Inherits BaseConnection(Of Material.BaseMaterial)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Material.BaseMaterial, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Material.BaseMaterial)

    End Sub

#End Region

End Class

End Namespace
