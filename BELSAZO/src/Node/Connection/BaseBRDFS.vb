' Connection for a BRDF.BaseBRDFS value; apart from forwarding the owning node to BaseConnection
' it adds only empty sub-connection hooks, so the value is read and written as one object.
Imports BELSAZO.File
Imports BELSAZO.XML
Imports BELSAZO.Shape
Imports BELSAZO.BRDF

Namespace Node.Connection

Public Class BaseBRDFS

    Inherits BaseConnection(Of BRDF.BaseBRDFS)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As BRDF.BaseBRDFS, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As BRDF.BaseBRDFS)

    End Sub

#End Region

End Class

End Namespace
