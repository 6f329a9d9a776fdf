' Three read-only Metropolis settings: a per-pixel sample count and two boolean switches.
Namespace Engine
Namespace Render
Public Interface IMetropolis

	ReadOnly Property SamplePerPixel As Integer
	ReadOnly Property SaveBackUp As Boolean
	ReadOnly Property NewMetropolis As Boolean

End Interface
End Namespace
End Namespace
