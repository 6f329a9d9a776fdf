' Names the primitive numeric element types a file value may hold.
Namespace File
Public Enum ValueType
    [char]
    [short]
    [int]
    [float]
    [double]
End Enum
End Namespace
