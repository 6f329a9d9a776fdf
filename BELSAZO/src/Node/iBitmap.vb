' Contract for an image-backed node: settable exposure, gamma, file name and Bifilter flag, plus
' read-only image and size.
Imports BELSAZO.Drawing

Namespace Node
Public Interface iBitmap

	Property Exposure As Single
	Property Gamma As Single
	ReadOnly Property Image As ImageBase
	Property FileName As String
	Property Bifilter As Boolean
	ReadOnly Property Size As System.Drawing.Size

End Interface
End Namespace
