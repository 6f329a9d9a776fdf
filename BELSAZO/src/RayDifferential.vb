''' <summary>
''' Wraps an existing Ray through the base constructor, starting with hasDifferentials False.
''' </summary>
Public Class RayDifferential : Inherits Ray
    Public hasDifferentials As Boolean = False
    Public Sub New(ByRef r_Ray As Ray)
        MyBase.New(r_Ray)
    End Sub

End Class
