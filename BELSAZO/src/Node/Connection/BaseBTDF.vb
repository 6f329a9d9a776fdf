' Typed connection carrying a BRDF.BaseBTDF between nodes; with both sub-connection hooks empty,
' the value has no per-part sub-connections and passes through BaseConnection as a whole.
Imports BELSAZO.File
Imports BELSAZO.XML
Imports BELSAZO.Shape
Imports BELSAZO.BRDF

Namespace Node.Connection

Public Class BaseBTDF

    Inherits BaseConnection(Of BRDF.BaseBTDF)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As BRDF.BaseBTDF, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As BRDF.BaseBTDF)

    End Sub

#End Region

End Class

End Namespace
