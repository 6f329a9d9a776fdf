' Base for shapes that can produce a mesh. The Mesh getter calls Refresh(True) while computation
' is unfinished. TransformInMesh, offered as an action that asks for confirmation, passes the
' scene and instance on to that mesh.
Imports System.ComponentModel

Namespace Shape
Public MustInherit Class BaseReturnMesh
    Inherits BaseShape
    Implements ICanReturnMesh

    Protected m_Mesh As Mesh

    Public Event MeshGenerated() Implements ICanReturnMesh.MeshGenerated

    <Browsable(False)> _
    Public Overridable ReadOnly Property Mesh() As Mesh Implements ICanReturnMesh.Mesh
        Get
            If Not m_bFinishComputed Then Refresh(True)
            Return m_Mesh
        End Get
    End Property

    <CanExecAction("Transform to mesh", _
               "Are you sure to tranform the shape in mesh?" & ChrW(13) & ChrW(10) & _
               "This is irreversible and cleans the undo history!", Nothing)> _
    Public Sub TransformInMesh(ByVal v_scene As Scene, ByVal v_instance As Instance.BaseInstance)
        Me.Mesh.TransformInMesh(v_scene, v_instance)
    End Sub

End Class
End Namespace
