' Provides a read-only Mesh plus a MeshGenerated event that implementers can raise.
Namespace Shape
Public Interface ICanReturnMesh

    ReadOnly Property Mesh As Mesh

    Event MeshGenerated()

End Interface
End Namespace
