' Connection for an Engine.Render.BaseRenderEngine; the constructor just passes the owning node to
' BaseConnection, and since both sub-connection hooks are empty the engine is carried as one value
' with no sub-connections.
Imports BELSAZO.File
Imports BELSAZO.XML
Imports BELSAZO.Material
Imports BELSAZO.Engine.Render

Namespace Node.Connection

Public Class BaseRenderEngine

    Inherits BaseConnection(Of Engine.Render.BaseRenderEngine)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Engine.Render.BaseRenderEngine, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Engine.Render.BaseRenderEngine)

    End Sub

#End Region

End Class

End Namespace
