' Contract for objects holding a settable BaseMaterial that can also remove a given one.
Namespace Material
Public Interface IHasMaterial

	Property Material As BaseMaterial

	Sub RemoveMaterial(MaterialToRemove As BaseMaterial)
End Interface
End Namespace
