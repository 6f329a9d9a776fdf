' Reports the color space for image metadata, fixed at sRGB.
Imports BELSAZO.File
Imports BELSAZO.Spectra

Structure ImageMetadata
    Shared Function GetColorSpace() As RGBColorSpace
        Return RGBColorSpace.sRGB
    End Function

End Structure
