Imports System.Math
Imports BELSAZO.File

''' <summary>
''' Single-precision 2D point or vector (texture coordinates, samples, screen positions). The text
''' form is "X Y" separated by a single space.
''' </summary>
Public Structure PointF2D
    Implements IFormattable, IParseable(Of PointF2D)

    Dim X As Single
    Dim Y As Single

    Public Shared ReadOnly Zero As PointF2D = New PointF2D(0, 0)

    Public Shared ReadOnly One As PointF2D = New PointF2D(1, 1)

    Sub New(ByVal v_X As Single, ByVal v_Y As Single)
        X = v_X
        Y = v_Y
    End Sub

    ''' <summary>
    ''' Sets both at once, written as p.Values(x) = y.
    ''' </summary>
    Public WriteOnly Property Values(ByVal v_X As Single) As Single
        Set(ByVal v_Y As Single)
            X = v_X
            Y = v_Y
        End Set
    End Property

    ''' <summary>
    ''' Screen position X, the same value as X.
    ''' </summary>
    Public ReadOnly Property pX() As Single
        Get
            Return X
        End Get
    End Property

    ''' <summary>
    ''' Screen position Y, the same value as Y.
    ''' </summary>
    Public ReadOnly Property pY() As Single
        Get
            Return Y
        End Get
    End Property

    Function LengthSquared() As Single
        Return X * X + Y * Y
    End Function

    ''' <summary>
    ''' Rounds both coordinates to the nearest integer.
    ''' </summary>
    Function ToPoint2D() As Point2D
        Return New Point2D(CInt(X), CInt(Y))
    End Function

    ''' <summary>
    ''' Maps this sample in [0,1]² to barycentric weights (b1, b2) uniform over a triangle; the
    ''' first vertex takes 1 - b1 - b2.
    ''' </summary>
    Function squareToUniformTriangle() As PointF2D
        Dim a As Single = CSng(Sqrt(1 - X))
        Return New PointF2D(1 - a, a * Y)
    End Function

    ''' <summary>
    ''' Concentric mapping of a sample in [0,1]² onto the unit disk.
    ''' </summary>
    Public Shared Function SampleUniformDiskConcentric(ByVal u As PointF2D) As PointF2D
        Dim uOffset As PointF2D = 2 * u - One
        If uOffset.X = 0 And uOffset.Y = 0 Then Return Zero

        Dim r, theta As Single
        If Abs(uOffset.X) > Abs(uOffset.Y) Then
            r = uOffset.X
            theta = CSng(PI / 4 * (uOffset.Y / uOffset.X))
        Else
            r = uOffset.Y
            theta = CSng(PI / 2 - PI / 4 * (uOffset.X / uOffset.Y))
        End If
        Return r * New PointF2D(CSng(Cos(theta)), CSng(Sin(theta)))
    End Function

    ''' <summary>
    ''' Polar mapping of a sample in [0,1]² onto the unit disk: radius √u.X, angle 2π·u.Y.
    ''' </summary>
    Public Shared Function SampleUniformDiskPolar(ByVal u As PointF2D) As PointF2D
        Dim r As Single = CSng(Sqrt(u.X))
        Dim theta As Single = CSng(2 * PI * u.Y)
        Return New PointF2D(CSng(r * Cos(theta)), CSng(r * Sin(theta)))
    End Function

    Public Shared Operator +(ByVal A As PointF2D, ByVal B As PointF2D) As PointF2D
        Return New PointF2D(A.X + B.X, A.Y + B.Y)
    End Operator

    Public Shared Operator -(ByVal A As PointF2D, ByVal B As PointF2D) As PointF2D
        Return New PointF2D(A.X - B.X, A.Y - B.Y)
    End Operator

    ''' <summary>
    ''' Per-component product.
    ''' </summary>
    Public Shared Operator *(ByVal A As PointF2D, ByVal B As PointF2D) As PointF2D
        Return New PointF2D(A.X * B.X, A.Y * B.Y)
    End Operator

    ''' <summary>
    ''' Per-component product with an integer size, e.g. a [0,1]² sample times the screen size.
    ''' </summary>
    Public Shared Operator *(ByVal A As PointF2D, ByVal B As Point2D) As PointF2D
        Return New PointF2D(A.X * B.X, A.Y * B.Y)
    End Operator

    Public Shared Operator *(ByVal k As Single, ByVal A As PointF2D) As PointF2D
        Return New PointF2D(k * A.X, k * A.Y)
    End Operator

    Public Shared Operator *(ByVal A As PointF2D, ByVal k As Single) As PointF2D
        Return New PointF2D(A.X * k, A.Y * k)
    End Operator

    ''' <summary>
    ''' Subtracts each component from k: 1 - (0.25, 0.5) gives (0.75, 0.5).
    ''' </summary>
    Public Shared Operator -(ByVal k As Single, ByVal A As PointF2D) As PointF2D
        Return New PointF2D(k - A.X, k - A.Y)
    End Operator

    Public Shared Operator =(ByVal A As PointF2D, ByVal B As PointF2D) As Boolean
        Return A.X = B.X And A.Y = B.Y
    End Operator

    Public Shared Operator <>(ByVal A As PointF2D, ByVal B As PointF2D) As Boolean
        Return Not (A = B)
    End Operator

    ''' <summary>
    ''' The format argument is not used. Output is "X Y", which Parse reads back.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements System.IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString("", FileManager.EngCultureInfo)
    End Function
    Public Overloads Overrides Function ToString() As String
        Return ToString("")
    End Function
    Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As PointF2D Implements IParseable(Of PointF2D).Parse
        Try
            Dim sVal() As String = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If sVal.Length = 2 Then
                Return New PointF2D(Single.Parse(sVal(0), formatProvider), Single.Parse(sVal(1), formatProvider))
            Else
                Throw New System.Exception("Wrong PointF2D format")
            End If
        Catch ex As System.Exception
            Throw New System.Exception("PointF2D type mismatch", ex)
        End Try
    End Function
    Public Overloads Function Parse(ByVal Value As String) As PointF2D
        Return Parse(Value, FileManager.EngCultureInfo)
    End Function

End Structure
