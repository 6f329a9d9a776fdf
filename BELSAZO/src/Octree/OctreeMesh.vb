' Specializes the octree for Integer items and replaces both ray queries with a traversal that
' tests each node box through Ray.RT_CheckAlignBox. The point form wraps origin and direction in a
' Diffuse ray. Results are not de-duplicated, so an item stored in several reached nodes appears
' once per node.
Namespace Octree
Public Class OctreeMesh
    Inherits Octree(Of Integer)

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

    Overrides Function Traversal(ByRef O As Point3D, ByRef D As Point3D) As List(Of Integer)
        Dim Founds As New List(Of Integer)
        TraversalNode(MyBase.m_Root, Founds, New Ray(O, D, Ray.RayType.Diffuse))
        Return Founds
    End Function
    Overrides Function Traversal(Ray As Ray) As List(Of Integer)
        Dim Founds As List(Of Integer)
        ' A root with an empty children array is a single leaf, and its own list is returned, not
        ' a copy.
        If m_Root.children.Count = 0 Then
            With m_Root.Bound
                If Not Ray.RT_CheckAlignBox(.XMin, .YMin, .ZMin, .XMax, .YMax, .ZMax) Then Return New List(Of Integer)
            End With
            Return m_Root.objects
        End If

        Founds = New List(Of Integer)
        TraversalNode(m_Root, Founds, Ray)
        Return Founds
    End Function
    Private Shadows Sub TraversalNode(Node As Node(Of Integer),
                                      ByRef colFounds As List(Of Integer),
                                      Ray As Ray)
        With Node.Bound
            If Not Ray.RT_CheckAlignBox(.XMin, .YMin, .ZMin, .XMax, .YMax, .ZMax) Then Return
        End With

        'Parse node's children recurrently
        For Each c In Node.children
            ' There is no Nothing check, so this relies on Release having packed every children
            ' array.
            TraversalNode(c, colFounds, Ray)
        Next

        colFounds.AddRange(Node.objects)
    End Sub

End Class
End Namespace
