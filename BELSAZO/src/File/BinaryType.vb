' Selects big- or little-endian byte order for binary file data.
Namespace File
Public Enum BinaryType
    bin_big
    bin_little
End Enum
End Namespace
