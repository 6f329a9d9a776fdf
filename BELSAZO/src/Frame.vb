Imports System.Math

''' <summary>
''' Definizione di Frame per la trasformazione tra coordinate
''' </summary>
Public Structure Frame

    ''' <summary>
    ''' Asse x originale
    ''' </summary>
    Public x As Point3D

    ''' <summary>
    ''' Asse Y originale
    ''' </summary>
    Public y As Point3D

    ''' <summary>
    ''' Asse Z originale
    ''' </summary>
    Public z As Point3D


    ''' <summary>
    ''' Crea un frame di riferimento a partire dai punti in esso definiti punto sugli assi.
    ''' </summary>
    ''' <param name="v_x">Punto sull'asse x</param>
    ''' <param name="v_y">Punto sull'asse y</param>
    ''' <param name="v_z">Punto sull'asse z</param>
    Sub New(ByVal v_x As Point3D, ByVal v_y As Point3D, ByVal v_z As Point3D)
        x = v_x
        y = v_y
        z = v_z
    End Sub


    ''' <summary>
    ''' Build a frame from only the z vector
    ''' </summary>
    ''' <param name="z">sets the z vector</param>
    Public Shared Function FromZ(ByVal z As Point3D) As Frame

        Dim x As Point3D, y As Point3D
        ' x and y come from CoordinateSystem. The result is a full frame only if they end up
        ' perpendicular to z and to each other.
        CoordinateSystem(z, x, y)
        Return New Frame(x, y, z)

    End Function

    ''' <summary>
    ''' Imposta le coordinate del sistema
    ''' </summary>
    Public Shared Sub CoordinateSystem(ByVal v1 As Point3D, ByRef v2 As Point3D, ByRef v3 As Point3D)

        Dim sign As Single = copysign(1.0!, v1.Z)
        ' The divisor sign + v1.Z is zero only when sign equals -v1.Z. All of this math runs in
        ' Single precision.
        Dim a As Single = -1.0! / (sign + v1.Z)
        Dim b As Single = v1.X * v1.Y * a
        v2 = New Point3D(1! + sign * Sqr(v1.X) * a, sign * b, -sign * v1.X)
        v3 = New Point3D(b, sign + Sqr(v1.Y) * a, -v1.Y)

    End Sub

    ''' <summary>
    ''' Calculates the coordinates of v from the local coordinate system
    ''' </summary>
    Public Function FromLocal(ByVal v As Point3D) As Point3D

        ' Weighted sum of the axes. This undoes ToLocal only when x, y and z are unit length and
        ' mutually perpendicular.
        Return v.X * x + v.Y * y + v.Z * z

    End Function

    ''' <summary>
    ''' Calculates the coordinates of n in the local coordinate system
    ''' </summary>
    Public Function ToLocal(ByVal n As Point3D) As Point3D

        ' Projects n onto each axis in turn.
        Return New Point3D(n.DOT(x), n.DOT(y), n.DOT(z))

    End Function

End Structure
