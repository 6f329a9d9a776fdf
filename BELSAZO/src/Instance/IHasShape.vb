' Marks an object that exposes a settable BaseShape through its Shape property.
Imports BELSAZO.Shape

Namespace Instance
Public Interface IHasShape

	Property Shape As BaseShape

End Interface
End Namespace
