' Exposes a settable UVTessellation setting through the UVDetails property.
Namespace Shape
Public Interface IUVTessellation
    Property UVDetails As UVTessellation
End Interface
End Namespace
