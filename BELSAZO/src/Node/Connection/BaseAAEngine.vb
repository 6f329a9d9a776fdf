' Typed connection that passes an Engine.AA.BaseAAEngine between nodes through BaseConnection;
' both sub-connection hooks are empty, so the engine travels as one value with no component
' sub-connections to read or write.
Imports BELSAZO.File
Imports BELSAZO.XML
Imports BELSAZO.Material
Imports BELSAZO.Engine.AA

Namespace Node.Connection

Public Class BaseAAEngine

    Inherits BaseConnection(Of Engine.AA.BaseAAEngine)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Engine.AA.BaseAAEngine, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Engine.AA.BaseAAEngine)

    End Sub

#End Region

End Class

End Namespace
