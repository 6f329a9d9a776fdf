''' <summary>
''' Rotation quaternion W + Xi + Yj + Zk. A unit quaternion (cos(a/2), sin(a/2) * axis) gives the
''' same matrix as the Matrix4 axis builders for the angle a: about X it equals BuildByXRotation.
''' </summary>
Public Structure Quaternion
    Public W As Single
    Public X As Single
    Public Y As Single
    Public Z As Single

    ''' <summary>
    ''' The identity rotation (1, 0, 0, 0).
    ''' </summary>
    Public Shared ReadOnly [Default] As New Quaternion With {.W = 1}

    ''' <summary>
    ''' Scales to unit length in place. A zero quaternion is left as it is.
    ''' </summary>
    Public Sub Normalize()
        Dim l As Single = CSng(Math.Sqrt(W * W + X * X + Y * Y + Z * Z))
        If l > 0 Then
            W /= l : X /= l : Y /= l : Z /= l
        End If
    End Sub

    ''' <summary>
    ''' The rotation matrix of a unit quaternion, laid out as BuildByXRotation, BuildByYRotation and
    ''' BuildByZRotation lay theirs (M4_12 = sin for a rotation about X). Translation is zero and the
    ''' bottom row is 0 0 0 1.
    ''' </summary>
    Public Function ConvertTo_Matrix() As Matrix4
        Dim M As Matrix4 = Matrix4.GetIdentity
        M.M4_00 = 1 - 2 * (Y * Y + Z * Z)
        M.M4_01 = 2 * (X * Y + W * Z)
        M.M4_02 = 2 * (X * Z - W * Y)
        M.M4_10 = 2 * (X * Y - W * Z)
        M.M4_11 = 1 - 2 * (X * X + Z * Z)
        M.M4_12 = 2 * (Y * Z + W * X)
        M.M4_20 = 2 * (X * Z + W * Y)
        M.M4_21 = 2 * (Y * Z - W * X)
        M.M4_22 = 1 - 2 * (X * X + Y * Y)
        Return M
    End Function

    ''' <summary>
    ''' "W X Y Z" separated by spaces, in FileManager.EngCultureInfo, as Parse reads it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim c As Globalization.CultureInfo = BELSAZO.File.FileManager.EngCultureInfo
        Return W.ToString(c) & " " & X.ToString(c) & " " & Y.ToString(c) & " " & Z.ToString(c)
    End Function

    ''' <summary>
    ''' Reads the text ToString writes. The current values are not used.
    ''' </summary>
    Public Function Parse(ByVal Value As String) As Quaternion
        Dim c As Globalization.CultureInfo = BELSAZO.File.FileManager.EngCultureInfo
        Dim s() As String = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        If s.Length <> 4 Then Throw New System.Exception("Quaternion type mismatch")
        Return New Quaternion With {.W = Single.Parse(s(0), c), .X = Single.Parse(s(1), c), .Y = Single.Parse(s(2), c), .Z = Single.Parse(s(3), c)}
    End Function
End Structure
