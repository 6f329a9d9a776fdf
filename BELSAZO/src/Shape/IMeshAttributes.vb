' Reports a mesh's polygon and vertex counts as read-only integers.
Namespace Shape
Public Interface IMeshAttributes

	ReadOnly Property PoligonsCount As Integer
	ReadOnly Property VerticesCount As Integer

End Interface
End Namespace
