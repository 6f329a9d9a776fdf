''' <summary>
''' Ray-intersection contract returning a Boolean, with Indices and isect passed by reference.
''' </summary>
Public Interface IParentPrimitive

	Function Intersects(ByRef Indices As Integer(), ray As Ray, ByRef isect As IntersectionPoint) As Boolean

End Interface
