' Friend-only contract exposing a material's light map, image colour space and a Single scale
' value.
Namespace Material
Friend Interface ILightMaterial

    ReadOnly Property LightMap As Map.Light
    ReadOnly Property imageColorSpace As RGBColorSpace
    ReadOnly Property ScaleColorSpace As Single

End Interface
End Namespace
