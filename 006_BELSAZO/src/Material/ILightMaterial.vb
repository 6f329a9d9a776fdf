Namespace Material
''' <summary>
''' Friend, so only visible inside this assembly. LightMap is read-only.
''' </summary>
Friend Interface ILightMaterial

    ReadOnly Property LightMap As Map.Light

End Interface
End Namespace
