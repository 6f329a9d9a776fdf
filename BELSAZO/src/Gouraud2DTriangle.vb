''' <summary>
''' Plain value record holding three integer 2D vertex coordinate pairs plus three integer and three
''' single-precision per-vertex values.
''' </summary>
Public Structure Gouraud2DTriangle
    Public V1X As Integer
    Public V1Y As Integer
    Public V2X As Integer
    Public V2Y As Integer
    Public V3X As Integer
    Public V3Y As Integer
    Public C1 As Integer
    Public C2 As Integer
    Public C3 As Integer
    Public Z1 As Single
    Public Z2 As Single
    Public Z3 As Single
End Structure
