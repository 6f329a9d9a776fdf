Imports BELSAZO.Drawing

Namespace Node
''' <summary>
''' Exposure and Gamma are settable, while Image is read-only.
''' </summary>
Public Interface iBitmap

	Property Exposure As Single
	Property Gamma As Single
	ReadOnly Property Image As ImageBase

End Interface
End Namespace
