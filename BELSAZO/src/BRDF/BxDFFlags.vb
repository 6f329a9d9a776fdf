' Bit flags describing scattering lobes: one bit each for reflection, transmission, diffuse,
' glossy and specular, with combined members ORing a lobe kind with a direction.
Imports BELSAZO.Engine.Render

Namespace BRDF
Public Enum BxDFFlags
    Unset = 0
    Empty = Unset
    Reflection = 1 << 0
    Transmission = 1 << 1
    Diffuse = 1 << 2
    Glossy = 1 << 3
    Specular = 1 << 4
    DiffuseReflection = Diffuse Or Reflection
    DiffuseTransmission = Diffuse Or Transmission
    GlossyReflection = Glossy Or Reflection
    GlossyTransmission = Glossy Or Transmission
    SpecularReflection = Specular Or Reflection
    SpecularTransmission = Specular Or Transmission
    ''' <summary>
    ''' All sets bits 0 to 4, giving the value 31.
    ''' </summary>
    All = Diffuse Or Glossy Or Specular Or Reflection Or Transmission
End Enum

Public Enum BxDFReflTransFlags
    Unset = 0
    Reflection = 1 << 0
    Transmission = 1 << 1
    All = Reflection Or Transmission
End Enum
End Namespace
