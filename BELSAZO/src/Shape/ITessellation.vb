' Exposes a settable integer detail level for shapes that tessellate.
Namespace Shape
Public Interface ITessellation

	Property Details As Integer

End Interface
End Namespace
