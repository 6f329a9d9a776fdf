' Specializes the octree for BaseInstance items. Traversal tests node boxes through
' Ray.RT_CheckAlignBox and collects items from every reached node without removing duplicates.
' When the root has no children, the root's own list is returned directly rather than copied.
Imports BELSAZO.Instance

Namespace Octree
Public Class OctreeScene
    Inherits Octree(Of BaseInstance)
    Public Sub New()
        MyBase.New()

        Initialize()
    End Sub
    Private Sub Initialize()
    End Sub
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    Overrides Function Traversal(Ray As Ray) As List(Of BaseInstance)
        Dim Founds As List(Of BaseInstance)
        If m_Root.children.Count = 0 Then
            With m_Root.Bound
                If Not Ray.RT_CheckAlignBox(.XMin, .YMin, .ZMin, .XMax, .YMax, .ZMax) Then Return New List(Of BaseInstance)
            End With
            Return m_Root.objects
        End If

        Founds = New List(Of BaseInstance)
        TraversalNode(m_Root, Founds, Ray)
        Return Founds
    End Function
    Private Sub TraversalNode(Node As Node(Of BaseInstance),
                              ByRef colFounds As List(Of BaseInstance),
                              Ray As Ray)
        With Node.Bound
            If Not Ray.RT_CheckAlignBox(.XMin, .YMin, .ZMin, .XMax, .YMax, .ZMax) Then Return
        End With

        'Parse node's children recurrently
        For Each c In Node.children
            ' Children are visited without a Nothing check, which relies on Release having packed
            ' the arrays.
            TraversalNode(c, colFounds, Ray)
        Next

        colFounds.AddRange(Node.objects)
    End Sub

End Class
End Namespace
