' Connection carrying an Integer with no sub-connections; the second constructor passes v_Linkable
' on to BaseConnection unchanged.
Imports BELSAZO.XML
Imports BELSAZO.File

Namespace Node.Connection

Public Class [Integer]

    Inherits BaseConnection(Of Integer)

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

    End Sub

    Public Sub New(ByVal v_Filter As BaseNode, ByVal v_Linkable As Boolean)

        MyBase.New(v_Filter, v_Linkable)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Integer, ByVal parameter As ConnectionParameter)

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Integer)

    End Sub

#End Region

    Overrides Sub SetValueFromString(ByVal Value As String)

        ' Text is parsed with FileManager.EngCultureInfo, so "42" gives 42, and non-numeric text
        ' makes Integer.Parse throw before SetValue runs.
        SetValue(Integer.Parse(Value, FileManager.EngCultureInfo))

    End Sub

End Class

End Namespace
