' A 4×4 Single matrix value type for 3D transforms. Static builders make scale, translation and
' rotation matrices, the * operator composes them, and the VertexMultiply methods apply the result
' to Point3D values, taking translation from the fourth column. Because composition is read with
' column vectors, in A * B the transform B acts on a point first. Determinant and inversion work
' in Double through a cofactor expansion, and a near-singular input yields the identity instead of
' an error. ToString writes the 16 values column by column, the same order Parse and the array
' constructor read back, using a fixed culture unless a provider is given.
Option Compare Text
Option Strict On
Option Explicit On
Imports System

''' <summary>
''' In every field name the first digit selects the output component and the second the input
''' component, as VertexMultiply shows: X comes from M4_00..M4_03. Column 3 (M4_03, M4_13, M4_23)
''' holds the translation, and row 3 is used only by Multiply, Determinant, get_Inverse and the W of
''' VertexMultiplyW2D.
''' </summary>
<System.ComponentModel.TypeConverterAttribute(GetType(Matrix4Converter))> Public Structure Matrix4
    Implements IFormattable, IParseable(Of Matrix4)


    Public M4_00 As Single
    Public M4_01 As Single
    Public M4_02 As Single
    Public M4_03 As Single
    Public M4_10 As Single
    Public M4_11 As Single
    Public M4_12 As Single
    Public M4_13 As Single
    Public M4_20 As Single
    Public M4_21 As Single
    Public M4_22 As Single
    Public M4_23 As Single
    Public M4_30 As Single
    Public M4_31 As Single
    Public M4_32 As Single
    Public M4_33 As Single


    ''' <summary>
    ''' get_Inverse treats a matrix as singular only when the Double determinant is below this in
    ''' magnitude. An exact 0 is caught, for example a matrix with an all-zero row, but a
    ''' determinant of 1e-20 still gets inverted.
    ''' </summary>
    Public Const DeterminantThreashold As Double = 1.0E-80
    ''' <summary>
    ''' All sixteen fields are zero. Because Matrix4 is a structure, assigning either shared value
    ''' to a local gives an independent copy, so callers may modify the copy without touching the
    ''' shared instance.
    ''' </summary>
    Public Shared ReadOnly GetDefault As New Matrix4(False)
    Public Shared ReadOnly GetIdentity As New Matrix4(True)


    ''' <summary>
    ''' With False the fields keep the zero values every structure starts with, which is how
    ''' GetDefault gets a zero matrix.
    ''' </summary>
    Sub New(ByVal bIdentity As Boolean)
        If bIdentity Then
            Me.Identity()
        End If
    End Sub

    ''' <summary>
    ''' The array is read column by column: element index = column * 4 + row. For example {1,0,0,0,
    ''' 0,1,0,0, 0,0,1,0, 5,6,7,1} gives the identity with translation (5,6,7). The array must have
    ''' at least 16 elements, or indexing throws partway through.
    ''' </summary>
    Sub New(ByVal arMatrix4() As Single)

        Me.M4_00 = arMatrix4(0)
        Me.M4_10 = arMatrix4(1)
        Me.M4_20 = arMatrix4(2)
        Me.M4_30 = arMatrix4(3)
        Me.M4_01 = arMatrix4(4)
        Me.M4_11 = arMatrix4(5)
        Me.M4_21 = arMatrix4(6)
        Me.M4_31 = arMatrix4(7)
        Me.M4_02 = arMatrix4(8)
        Me.M4_12 = arMatrix4(9)
        Me.M4_22 = arMatrix4(10)
        Me.M4_32 = arMatrix4(11)
        Me.M4_03 = arMatrix4(12)
        Me.M4_13 = arMatrix4(13)
        Me.M4_23 = arMatrix4(14)
        Me.M4_33 = arMatrix4(15)
    End Sub

    ''' <summary>
    ''' Order matters. BuildByTranslate(1,0,0) * BuildByScale(2,2,2) maps (1,0,0) to (3,0,0),
    ''' scaling first. The reverse product translates first and gives (4,0,0).
    ''' </summary>
    Public Shared Operator *(ByVal A As Matrix4, ByVal B As Matrix4) As Matrix4
        Return Multiply(A, B)
    End Operator

    'Questo prodotto è normale, e non ha bisogno di essere reinterpretato nell'ottica di
    'una trasposizione di notazione
    Public Shared Function Multiply(ByVal A As Matrix4, ByVal B As Matrix4) As Matrix4
        ' Every one of the 16 fields is overwritten below, so the zero start only supplies a fresh
        ' value to fill. Entry (i,j) is row i of A dotted with column j of B.
        Dim MRet As Matrix4 = Matrix4.GetDefault
        MRet.M4_00 = (A.M4_00 * B.M4_00) + (A.M4_01 * B.M4_10) + (A.M4_02 * B.M4_20) + (A.M4_03 * B.M4_30)
        MRet.M4_01 = (A.M4_00 * B.M4_01) + (A.M4_01 * B.M4_11) + (A.M4_02 * B.M4_21) + (A.M4_03 * B.M4_31)
        MRet.M4_02 = (A.M4_00 * B.M4_02) + (A.M4_01 * B.M4_12) + (A.M4_02 * B.M4_22) + (A.M4_03 * B.M4_32)
        MRet.M4_03 = (A.M4_00 * B.M4_03) + (A.M4_01 * B.M4_13) + (A.M4_02 * B.M4_23) + (A.M4_03 * B.M4_33)

        MRet.M4_10 = (A.M4_10 * B.M4_00) + (A.M4_11 * B.M4_10) + (A.M4_12 * B.M4_20) + (A.M4_13 * B.M4_30)
        MRet.M4_11 = (A.M4_10 * B.M4_01) + (A.M4_11 * B.M4_11) + (A.M4_12 * B.M4_21) + (A.M4_13 * B.M4_31)
        MRet.M4_12 = (A.M4_10 * B.M4_02) + (A.M4_11 * B.M4_12) + (A.M4_12 * B.M4_22) + (A.M4_13 * B.M4_32)
        MRet.M4_13 = (A.M4_10 * B.M4_03) + (A.M4_11 * B.M4_13) + (A.M4_12 * B.M4_23) + (A.M4_13 * B.M4_33)

        MRet.M4_20 = (A.M4_20 * B.M4_00) + (A.M4_21 * B.M4_10) + (A.M4_22 * B.M4_20) + (A.M4_23 * B.M4_30)
        MRet.M4_21 = (A.M4_20 * B.M4_01) + (A.M4_21 * B.M4_11) + (A.M4_22 * B.M4_21) + (A.M4_23 * B.M4_31)
        MRet.M4_22 = (A.M4_20 * B.M4_02) + (A.M4_21 * B.M4_12) + (A.M4_22 * B.M4_22) + (A.M4_23 * B.M4_32)
        MRet.M4_23 = (A.M4_20 * B.M4_03) + (A.M4_21 * B.M4_13) + (A.M4_22 * B.M4_23) + (A.M4_23 * B.M4_33)

        MRet.M4_30 = (A.M4_30 * B.M4_00) + (A.M4_31 * B.M4_10) + (A.M4_32 * B.M4_20) + (A.M4_33 * B.M4_30)
        MRet.M4_31 = (A.M4_30 * B.M4_01) + (A.M4_31 * B.M4_11) + (A.M4_32 * B.M4_21) + (A.M4_33 * B.M4_31)
        MRet.M4_32 = (A.M4_30 * B.M4_02) + (A.M4_31 * B.M4_12) + (A.M4_32 * B.M4_22) + (A.M4_33 * B.M4_32)
        MRet.M4_33 = (A.M4_30 * B.M4_03) + (A.M4_31 * B.M4_13) + (A.M4_32 * B.M4_23) + (A.M4_33 * B.M4_33)
        Return MRet
    End Function

    Public Sub Identity()
        Me.M4_00 = 1
        Me.M4_01 = 0
        Me.M4_02 = 0
        Me.M4_03 = 0
        Me.M4_10 = 0
        Me.M4_11 = 1
        Me.M4_12 = 0
        Me.M4_13 = 0
        Me.M4_20 = 0
        Me.M4_21 = 0
        Me.M4_22 = 1
        Me.M4_23 = 0
        Me.M4_30 = 0
        Me.M4_31 = 0
        Me.M4_32 = 0
        Me.M4_33 = 1
    End Sub

    ''' <summary>
    ''' Each component is the length of one of the first three columns. BuildByScale(2,3,4) gives
    ''' (2,3,4). The sign is lost, so BuildByScale(-2,1,1) gives (2,1,1), and any shear or
    ''' fourth-row content is not separated out.
    ''' </summary>
    Public Function getScale() As Point3D


        Dim scaleX As Single = CSng(Math.Sqrt((Math.Pow(Me.M4_00, 2)) + (Math.Pow(Me.M4_10, 2)) + (Math.Pow(Me.M4_20, 2))))
        Dim scaleY As Single = CSng(Math.Sqrt((Math.Pow(Me.M4_01, 2)) + (Math.Pow(Me.M4_11, 2)) + (Math.Pow(Me.M4_21, 2))))
        Dim scaleZ As Single = CSng(Math.Sqrt((Math.Pow(Me.M4_02, 2)) + (Math.Pow(Me.M4_12, 2)) + (Math.Pow(Me.M4_22, 2))))

        Return New Point3D(scaleX, scaleY, scaleZ)
    End Function

    ''' <summary>
    ''' Sets this matrix to the inverse of Mat. Its own previous contents are never read, and
    ''' m.Inverse(m) inverts m in place because the full result is computed before any field is
    ''' written. A singular Mat leaves this matrix as the identity.
    ''' </summary>
    Public Sub Inverse(ByVal Mat As Matrix4)
        Dim MRet As Matrix4 = get_Inverse(Mat)
        Me.M4_00 = MRet.M4_00
        Me.M4_01 = MRet.M4_01
        Me.M4_02 = MRet.M4_02
        Me.M4_03 = MRet.M4_03
        Me.M4_10 = MRet.M4_10
        Me.M4_11 = MRet.M4_11
        Me.M4_12 = MRet.M4_12
        Me.M4_13 = MRet.M4_13
        Me.M4_20 = MRet.M4_20
        Me.M4_21 = MRet.M4_21
        Me.M4_22 = MRet.M4_22
        Me.M4_23 = MRet.M4_23
        Me.M4_30 = MRet.M4_30
        Me.M4_31 = MRet.M4_31
        Me.M4_32 = MRet.M4_32
        Me.M4_33 = MRet.M4_33
    End Sub

    ''' <summary>
    ''' Returns the raw determinant with no threshold check. For example BuildByScale(2,3,4) gives
    ''' 24 and the identity gives 1. The steps are the same cofactor expansion as in get_Inverse, so
    ''' a change to one should be mirrored in the other.
    ''' </summary>
    Public Function Determinant() As Double

        Dim tmp(11) As Double
        ' src holds the matrix column by column (index = column * 4 + row), the same layout the
        ' array constructor reads.
        Dim src(15) As Double

        src(0) = Me.M4_00
        src(1) = Me.M4_10
        src(2) = Me.M4_20
        src(3) = Me.M4_30
        src(4) = Me.M4_01
        src(5) = Me.M4_11
        src(6) = Me.M4_21
        src(7) = Me.M4_31
        src(8) = Me.M4_02
        src(9) = Me.M4_12
        src(10) = Me.M4_22
        src(11) = Me.M4_32
        src(12) = Me.M4_03
        src(13) = Me.M4_13
        src(14) = Me.M4_23
        src(15) = Me.M4_33
        ' First pass: the 12 pairwise products of entries from columns 2 and 3 (src 8 to 15).
        ' Combined with columns 0 and 1, they give the cofactors of the first eight src entries in
        ' dst(0) to dst(7).
        tmp(0) = src(10) * src(15)
        tmp(1) = src(11) * src(14)
        tmp(2) = src(9) * src(15)
        tmp(3) = src(11) * src(13)
        tmp(4) = src(9) * src(14)
        tmp(5) = src(10) * src(13)
        tmp(6) = src(8) * src(15)
        tmp(7) = src(11) * src(12)
        tmp(8) = src(8) * src(14)
        tmp(9) = src(10) * src(12)
        tmp(10) = src(8) * src(13)
        tmp(11) = src(9) * src(12)

        Dim dst(15) As Double


        dst(0) = (tmp(0) * src(5) + tmp(3) * src(6) + tmp(4) * src(7))
        dst(0) = dst(0) - (tmp(1) * src(5) + tmp(2) * src(6) + tmp(5) * src(7))
        dst(1) = (tmp(1) * src(4) + tmp(6) * src(6) + tmp(9) * src(7))
        dst(1) = dst(1) - (tmp(0) * src(4) + tmp(7) * src(6) + tmp(8) * src(7))
        dst(2) = (tmp(2) * src(4) + tmp(7) * src(5) + tmp(10) * src(7))
        dst(2) = dst(2) - (tmp(3) * src(4) + tmp(6) * src(5) + tmp(11) * src(7))
        dst(3) = (tmp(5) * src(4) + tmp(8) * src(5) + tmp(11) * src(6))
        dst(3) = dst(3) - (tmp(4) * src(4) + tmp(9) * src(5) + tmp(10) * src(6))
        dst(4) = (tmp(1) * src(1) + tmp(2) * src(2) + tmp(5) * src(3))
        dst(4) = dst(4) - (tmp(0) * src(1) + tmp(3) * src(2) + tmp(4) * src(3))
        dst(5) = (tmp(0) * src(0) + tmp(7) * src(2) + tmp(8) * src(3))
        dst(5) = dst(5) - (tmp(1) * src(0) + tmp(6) * src(2) + tmp(9) * src(3))
        dst(6) = (tmp(3) * src(0) + tmp(6) * src(1) + tmp(11) * src(3))
        dst(6) = dst(6) - (tmp(2) * src(0) + tmp(7) * src(1) + tmp(10) * src(3))
        dst(7) = (tmp(4) * src(0) + tmp(9) * src(1) + tmp(10) * src(2))
        dst(7) = dst(7) - (tmp(5) * src(0) + tmp(8) * src(1) + tmp(11) * src(2))
        ' Second pass: the same products, now from columns 0 and 1 (src 0 to 7), give the
        ' cofactors of src 8 to 15 in dst(8) to dst(15).
        tmp(0) = src(2) * src(7)
        tmp(1) = src(3) * src(6)
        tmp(2) = src(1) * src(7)
        tmp(3) = src(3) * src(5)
        tmp(4) = src(1) * src(6)
        tmp(5) = src(2) * src(5)
        tmp(6) = src(0) * src(7)
        tmp(7) = src(3) * src(4)
        tmp(8) = src(0) * src(6)
        tmp(9) = src(2) * src(4)
        tmp(10) = src(0) * src(5)
        tmp(11) = src(1) * src(4)
        dst(8) = (tmp(0) * src(13) + tmp(3) * src(14) + tmp(4) * src(15))
        dst(8) = dst(8) - (tmp(1) * src(13) + tmp(2) * src(14) + tmp(5) * src(15))
        dst(9) = (tmp(1) * src(12) + tmp(6) * src(14) + tmp(9) * src(15))
        dst(9) = dst(9) - (tmp(0) * src(12) + tmp(7) * src(14) + tmp(8) * src(15))
        dst(10) = (tmp(2) * src(12) + tmp(7) * src(13) + tmp(10) * src(15))
        dst(10) = dst(10) - (tmp(3) * src(12) + tmp(6) * src(13) + tmp(11) * src(15))
        dst(11) = (tmp(5) * src(12) + tmp(8) * src(13) + tmp(11) * src(14))
        dst(11) = dst(11) - (tmp(4) * src(12) + tmp(9) * src(13) + tmp(10) * src(14))
        dst(12) = (tmp(2) * src(10) + tmp(5) * src(11) + tmp(1) * src(9))
        dst(12) = dst(12) - (tmp(4) * src(11) + tmp(0) * src(9) + tmp(3) * src(10))
        dst(13) = (tmp(8) * src(11) + tmp(0) * src(8) + tmp(7) * src(10))
        dst(13) = dst(13) - (tmp(6) * src(10) + tmp(9) * src(11) + tmp(1) * src(8))
        dst(14) = (tmp(6) * src(9) + tmp(11) * src(11) + tmp(3) * src(8))
        dst(14) = dst(14) - (tmp(10) * src(11) + tmp(2) * src(8) + tmp(7) * src(9))
        dst(15) = (tmp(10) * src(10) + tmp(4) * src(8) + tmp(9) * src(9))
        dst(15) = dst(15) - (tmp(8) * src(9) + tmp(11) * src(10) + tmp(5) * src(8))

        Dim det As Double

        ' Expansion along column 0: the four entries M4_00, M4_10, M4_20 and M4_30, each times its
        ' own cofactor.
        det = src(0) * dst(0) + src(1) * dst(1) + src(2) * dst(2) + src(3) * dst(3)

        Return det
    End Function

    ''' <summary>
    ''' dst(k) ends up as the cofactor of src(k), which is stored column by column. Writing dst back
    ''' row by row, as done below, transposes the cofactors into the adjugate, and dividing by the
    ''' determinant then gives the inverse. All arithmetic stays in Double until the final CSng.
    ''' </summary>
    Public Shared Function get_Inverse(ByVal Mat As Matrix4) As Matrix4

        'This function does Inverse calculation on double precision

        Dim tmp(11) As Double
        Dim src(15) As Double
        Dim dst(15) As Double

        src(0) = Mat.M4_00
        src(4) = Mat.M4_01
        src(8) = Mat.M4_02
        src(12) = Mat.M4_03
        src(1) = Mat.M4_10
        src(5) = Mat.M4_11
        src(9) = Mat.M4_12
        src(13) = Mat.M4_13
        src(2) = Mat.M4_20
        src(6) = Mat.M4_21
        src(10) = Mat.M4_22
        src(14) = Mat.M4_23
        src(3) = Mat.M4_30
        src(7) = Mat.M4_31
        src(11) = Mat.M4_32
        src(15) = Mat.M4_33
        tmp(0) = src(10) * src(15)
        tmp(1) = src(11) * src(14)
        tmp(2) = src(9) * src(15)
        tmp(3) = src(11) * src(13)
        tmp(4) = src(9) * src(14)
        tmp(5) = src(10) * src(13)
        tmp(6) = src(8) * src(15)
        tmp(7) = src(11) * src(12)
        tmp(8) = src(8) * src(14)
        tmp(9) = src(10) * src(12)
        tmp(10) = src(8) * src(13)
        tmp(11) = src(9) * src(12)
        dst(0) = (tmp(0) * src(5) + tmp(3) * src(6) + tmp(4) * src(7))
        dst(0) = dst(0) - (tmp(1) * src(5) + tmp(2) * src(6) + tmp(5) * src(7))
        dst(1) = (tmp(1) * src(4) + tmp(6) * src(6) + tmp(9) * src(7))
        dst(1) = dst(1) - (tmp(0) * src(4) + tmp(7) * src(6) + tmp(8) * src(7))
        dst(2) = (tmp(2) * src(4) + tmp(7) * src(5) + tmp(10) * src(7))
        dst(2) = dst(2) - (tmp(3) * src(4) + tmp(6) * src(5) + tmp(11) * src(7))
        dst(3) = (tmp(5) * src(4) + tmp(8) * src(5) + tmp(11) * src(6))
        dst(3) = dst(3) - (tmp(4) * src(4) + tmp(9) * src(5) + tmp(10) * src(6))
        dst(4) = (tmp(1) * src(1) + tmp(2) * src(2) + tmp(5) * src(3))
        dst(4) = dst(4) - (tmp(0) * src(1) + tmp(3) * src(2) + tmp(4) * src(3))
        dst(5) = (tmp(0) * src(0) + tmp(7) * src(2) + tmp(8) * src(3))
        dst(5) = dst(5) - (tmp(1) * src(0) + tmp(6) * src(2) + tmp(9) * src(3))
        dst(6) = (tmp(3) * src(0) + tmp(6) * src(1) + tmp(11) * src(3))
        dst(6) = dst(6) - (tmp(2) * src(0) + tmp(7) * src(1) + tmp(10) * src(3))
        dst(7) = (tmp(4) * src(0) + tmp(9) * src(1) + tmp(10) * src(2))
        dst(7) = dst(7) - (tmp(5) * src(0) + tmp(8) * src(1) + tmp(11) * src(2))
        tmp(0) = src(2) * src(7)
        tmp(1) = src(3) * src(6)
        tmp(2) = src(1) * src(7)
        tmp(3) = src(3) * src(5)
        tmp(4) = src(1) * src(6)
        tmp(5) = src(2) * src(5)
        tmp(6) = src(0) * src(7)
        tmp(7) = src(3) * src(4)
        tmp(8) = src(0) * src(6)
        tmp(9) = src(2) * src(4)
        tmp(10) = src(0) * src(5)
        tmp(11) = src(1) * src(4)
        dst(8) = (tmp(0) * src(13) + tmp(3) * src(14) + tmp(4) * src(15))
        dst(8) = dst(8) - (tmp(1) * src(13) + tmp(2) * src(14) + tmp(5) * src(15))
        dst(9) = (tmp(1) * src(12) + tmp(6) * src(14) + tmp(9) * src(15))
        dst(9) = dst(9) - (tmp(0) * src(12) + tmp(7) * src(14) + tmp(8) * src(15))
        dst(10) = (tmp(2) * src(12) + tmp(7) * src(13) + tmp(10) * src(15))
        dst(10) = dst(10) - (tmp(3) * src(12) + tmp(6) * src(13) + tmp(11) * src(15))
        dst(11) = (tmp(5) * src(12) + tmp(8) * src(13) + tmp(11) * src(14))
        dst(11) = dst(11) - (tmp(4) * src(12) + tmp(9) * src(13) + tmp(10) * src(14))
        dst(12) = (tmp(2) * src(10) + tmp(5) * src(11) + tmp(1) * src(9))
        dst(12) = dst(12) - (tmp(4) * src(11) + tmp(0) * src(9) + tmp(3) * src(10))
        dst(13) = (tmp(8) * src(11) + tmp(0) * src(8) + tmp(7) * src(10))
        dst(13) = dst(13) - (tmp(6) * src(10) + tmp(9) * src(11) + tmp(1) * src(8))
        dst(14) = (tmp(6) * src(9) + tmp(11) * src(11) + tmp(3) * src(8))
        dst(14) = dst(14) - (tmp(10) * src(11) + tmp(2) * src(8) + tmp(7) * src(9))
        dst(15) = (tmp(10) * src(10) + tmp(4) * src(8) + tmp(9) * src(9))
        dst(15) = dst(15) - (tmp(8) * src(9) + tmp(11) * src(10) + tmp(5) * src(8))

        Dim det As Double

        det = src(0) * dst(0) + src(1) * dst(1) + src(2) * dst(2) + src(3) * dst(3)
        ' Singular or nearly singular input returns the identity rather than throwing. Callers
        ' cannot tell this result apart from a real inverse without checking Determinant
        ' themselves.
        If (Math.Abs(det) < DeterminantThreashold) Then

            'matrice singolare
            Return Matrix4.GetIdentity

            'danger: singular matrix
        End If


        ' Multiplying by the reciprocal replaces sixteen divisions. det cannot be zero here
        ' because of the threshold check above.
        det = 1 / det

        For i As Integer = 0 To 15
            dst(i) *= det
        Next i

        Dim MRet As Matrix4 = Matrix4.GetDefault
        ' dst(0..3) fill row 0, dst(4..7) row 1, and so on. This row order, against the column
        ' order of src, is what performs the adjugate transpose.
        MRet.M4_00 = CSng(dst(0))
        MRet.M4_01 = CSng(dst(1))
        MRet.M4_02 = CSng(dst(2))
        MRet.M4_03 = CSng(dst(3))
        MRet.M4_10 = CSng(dst(4))
        MRet.M4_11 = CSng(dst(5))
        MRet.M4_12 = CSng(dst(6))
        MRet.M4_13 = CSng(dst(7))
        MRet.M4_20 = CSng(dst(8))
        MRet.M4_21 = CSng(dst(9))
        MRet.M4_22 = CSng(dst(10))
        MRet.M4_23 = CSng(dst(11))
        MRet.M4_30 = CSng(dst(12))
        MRet.M4_31 = CSng(dst(13))
        MRet.M4_32 = CSng(dst(14))
        MRet.M4_33 = CSng(dst(15))

        Return (MRet)
    End Function

    ''' <summary>
    ''' Treats the point as (X, Y, Z, 1). Row 3 is ignored and there is no divide by W, so the
    ''' result is right only for affine matrices. Translation is added from column 3.
    ''' </summary>
    Public Function VertexMultiply(ByVal Vert As Point3D) As Point3D
        Dim Ret As New Point3D()
        Ret.X = Vert.X * M4_00 + Vert.Y * M4_01 + Vert.Z * M4_02 + M4_03
        Ret.Y = Vert.X * M4_10 + Vert.Y * M4_11 + Vert.Z * M4_12 + M4_13
        Ret.Z = Vert.X * M4_20 + Vert.Y * M4_21 + Vert.Z * M4_22 + M4_23
        Return Ret
    End Function

    ''' <summary>
    ''' Only rows 0, 1 and 3 are used. X and Y are returned undivided and W comes back through the
    ''' ByRef argument, leaving the perspective divide to the caller. With M4_32 = 1 and M4_33 = 0,
    ''' W equals the input Z.
    ''' </summary>
    Public Function VertexMultiplyW2D(ByVal Vert As Point3D, ByRef W As Single) As PointF2D
        Dim Ret As New PointF2D()
        Ret.X = Vert.X * M4_00 + Vert.Y * M4_01 + Vert.Z * M4_02 + M4_03
        Ret.Y = Vert.X * M4_10 + Vert.Y * M4_11 + Vert.Z * M4_12 + M4_13
        W = Vert.X * M4_30 + Vert.Y * M4_31 + Vert.Z * M4_32 + M4_33
        Return Ret
    End Function

    ''' <summary>
    ''' The same arithmetic as VertexMultiply for three points at once. Results go into the caller's
    ''' array, which must already have at least three elements; nothing is allocated here.
    ''' </summary>
    Friend Sub VertexMultiply_3Vertices(ByVal Vert1 As Point3D, ByVal Vert2 As Point3D, ByVal Vert3 As Point3D, ByRef Ret() As Point3D)

        Ret(0).X = Vert1.X * M4_00 + Vert1.Y * M4_01 + Vert1.Z * M4_02 + M4_03
        Ret(0).Y = Vert1.X * M4_10 + Vert1.Y * M4_11 + Vert1.Z * M4_12 + M4_13
        Ret(0).Z = Vert1.X * M4_20 + Vert1.Y * M4_21 + Vert1.Z * M4_22 + M4_23

        Ret(1).X = Vert2.X * M4_00 + Vert2.Y * M4_01 + Vert2.Z * M4_02 + M4_03
        Ret(1).Y = Vert2.X * M4_10 + Vert2.Y * M4_11 + Vert2.Z * M4_12 + M4_13
        Ret(1).Z = Vert2.X * M4_20 + Vert2.Y * M4_21 + Vert2.Z * M4_22 + M4_23

        Ret(2).X = Vert3.X * M4_00 + Vert3.Y * M4_01 + Vert3.Z * M4_02 + M4_03
        Ret(2).Y = Vert3.X * M4_10 + Vert3.Y * M4_11 + Vert3.Z * M4_12 + M4_13
        Ret(2).Z = Vert3.X * M4_20 + Vert3.Y * M4_21 + Vert3.Z * M4_22 + M4_23
    End Sub

    ''' <summary>
    ''' Only the translation column is written. Scale and rotation in the upper 3×3 are kept, so
    ''' this can move an already built matrix to a new position.
    ''' </summary>
    Public Sub SetTranslate(ByVal position As Point3D)

        With position
            Me.M4_03 = .X
            Me.M4_13 = .Y
            Me.M4_23 = .Z
        End With
    End Sub

    Public Function GetTranslate() As Point3D
        Return New Point3D(Me.M4_03, Me.M4_13, Me.M4_23)
    End Function

    ''' <summary>
    ''' Starts from the identity, so row 3 and the translation stay those of the identity, and only
    ''' the diagonal is changed.
    ''' </summary>
    Public Overloads Shared Function BuildByScale(ByVal sScaleX As Single, ByVal sScaleY As Single, ByVal sScaleZ As Single) As Matrix4
        Dim NewMat As Matrix4 = Matrix4.GetIdentity
        NewMat.M4_00 = sScaleX
        NewMat.M4_11 = sScaleY
        NewMat.M4_22 = sScaleZ

        Return NewMat
    End Function

    Public Overloads Shared Function BuildByTranslate(ByVal sPosX As Single, ByVal sPosY As Single, ByVal sPosZ As Single) As Matrix4
        Dim NewMat As Matrix4 = Matrix4.GetIdentity
        NewMat.M4_03 = sPosX
        NewMat.M4_13 = sPosY
        NewMat.M4_23 = sPosZ

        Return NewMat
    End Function

    'ANG roller indexes

    Public Overloads Shared Function BuildByXRotation(ByVal iAng As Integer) As Matrix4
        Dim NewMat As Matrix4 = Matrix4.GetIdentity

        ' The angle goes to modNow3D.N3DCos and N3DSin as an integer. Only the Y/Z block changes:
        ' y' = c·y + s·z and z' = -s·y + c·z. For example with s = 1 and c = 0, the point (0,1,0)
        ' becomes (0,0,-1).
        Dim sCos As Single = modNow3D.N3DCos(iAng)
        Dim sSin As Single = modNow3D.N3DSin(iAng)

        NewMat.M4_11 = sCos
        NewMat.M4_12 = sSin
        NewMat.M4_21 = -sSin
        NewMat.M4_22 = sCos


        Return NewMat
    End Function

    ''' <summary>
    ''' Only the X/Z block changes: x' = c·x - s·z and z' = s·x + c·z.
    ''' </summary>
    Public Overloads Shared Function BuildByYRotation(ByVal iAng As Integer) As Matrix4
        Dim NewMat As Matrix4 = Matrix4.GetIdentity

        Dim sCos As Single = modNow3D.N3DCos(iAng)
        Dim sSin As Single = modNow3D.N3DSin(iAng)

        NewMat.M4_00 = sCos
        NewMat.M4_02 = -sSin
        NewMat.M4_20 = sSin
        NewMat.M4_22 = sCos


        Return NewMat
    End Function

    ''' <summary>
    ''' Only the X/Y block changes: x' = c·x + s·y and y' = -s·x + c·y. This is the opposite sense
    ''' to MatrixByRotate about +Z for the same sine.
    ''' </summary>
    Public Overloads Shared Function BuildByZRotation(ByVal iAng As Integer) As Matrix4
        Dim NewMat As Matrix4 = Matrix4.GetIdentity

        Dim sCos As Single = modNow3D.N3DCos(iAng)
        Dim sSin As Single = modNow3D.N3DSin(iAng)

        NewMat.M4_00 = sCos
        NewMat.M4_01 = sSin
        NewMat.M4_10 = -sSin
        NewMat.M4_11 = sCos


        Return NewMat
    End Function


    ''' <summary>
    ''' Read right to left on a point: Z is applied first, then X, then Y.
    ''' </summary>
    Public Shared Function BuildByRotation(ByVal iAngX As Integer, ByVal iAngY As Integer, ByVal iAngZ As Integer) As Matrix4
        Return BuildByYRotation(iAngY) * BuildByXRotation(iAngX) * BuildByZRotation(iAngZ)
    End Function

    ''' <summary>
    ''' The reverse of BuildByRotation: Y is applied first, then X, then Z.
    ''' </summary>
    Public Shared Function BuildByCameraRotation(ByVal iAngX As Integer, ByVal iAngY As Integer, ByVal iAngZ As Integer) As Matrix4
        Return BuildByZRotation(iAngZ) * BuildByXRotation(iAngX) * BuildByYRotation(iAngY)
    End Function

    ''' <summary>
    ''' Y is applied first, then X. There is no Z term.
    ''' </summary>
    Public Shared Function BuildBySphericalRotation(ByVal iAngX As Integer, ByVal iAngY As Integer) As Matrix4
        Return BuildByXRotation(iAngX) * BuildByYRotation(iAngY)
    End Function

    ''' <summary>
    ''' Phi goes straight to Math.Cos and Math.Sin, so it is in radians, unlike the integer-angle
    ''' builders. PNT is not normalized here. For a unit axis the upper 3×3 is identical to what
    ''' MatrixByRotate builds from Sin(Phi) and Cos(Phi).
    ''' </summary>
    Public Overloads Shared Function BuildByVector(ByVal PNT As Point3D, ByVal Phi As Single) As Matrix4

        'IMPORTANTE: BuildByVector costruisce una matrice per il trattamento di normali, NON TIPO PUNTI!!!
        'Per l'applicazione ai punti, Transponete ed invertete

        Dim X As Single
        Dim Y As Single
        Dim Z As Single

        Dim NewMat As Matrix4 = Matrix4.GetIdentity
        Dim sCos As Single = CSng(Math.Cos(Phi))
        Dim sSin As Single = CSng(Math.Sin(Phi))

        X = PNT.X
        Y = PNT.Y
        Z = PNT.Z


        ' Example: for axis (0,0,1) and Phi = π/2 the block reduces to M4_00 ≈ 0, M4_01 = -1,
        ' M4_10 = 1, M4_11 ≈ 0, so (1,0,0) maps to about (0,1,0).
        NewMat.M4_00 = sCos + X * X * (1 - sCos)
        NewMat.M4_10 = Z * sSin + Y * X * (1 - sCos)
        NewMat.M4_20 = -Y * sSin + Z * X * (1 - sCos)

        NewMat.M4_01 = -Z * sSin + X * Y * (1 - sCos)
        NewMat.M4_11 = sCos + Y * Y * (1 - sCos)
        NewMat.M4_21 = X * sSin + Z * Y * (1 - sCos)

        NewMat.M4_02 = Y * sSin + X * Z * (1 - sCos)
        NewMat.M4_12 = -X * sSin + Y * Z * (1 - sCos)
        NewMat.M4_22 = sCos + Z * Z * (1 - sCos)

        Return (NewMat)

    End Function

    ''' <summary>
    ''' Each output entry (i,j) is the cofactor of entry (i,j) in the upper 3×3 of A. Row 3, column
    ''' 3 and even M4_33 stay zero, so the result carries no translation. For example
    ''' BuildByScale(2,3,4) gives the diagonal (12,8,6), which is the determinant 24 divided by each
    ''' scale.
    ''' </summary>
    Public Shared Function Transpose_adjoint(ByVal A As Matrix4) As Matrix4
        Dim O As Matrix4 = Matrix4.GetDefault
        O.M4_00 = A.M4_11 * A.M4_22 - A.M4_12 * A.M4_21
        O.M4_01 = A.M4_12 * A.M4_20 - A.M4_10 * A.M4_22
        O.M4_02 = A.M4_10 * A.M4_21 - A.M4_11 * A.M4_20
        O.M4_10 = A.M4_21 * A.M4_02 - A.M4_22 * A.M4_01
        O.M4_11 = A.M4_22 * A.M4_00 - A.M4_20 * A.M4_02
        O.M4_12 = A.M4_20 * A.M4_01 - A.M4_21 * A.M4_00
        O.M4_20 = A.M4_01 * A.M4_12 - A.M4_02 * A.M4_11
        O.M4_21 = A.M4_02 * A.M4_10 - A.M4_00 * A.M4_12
        O.M4_22 = A.M4_00 * A.M4_11 - A.M4_01 * A.M4_10
        Return O
    End Function



    ''' <summary>
    ''' All 16 entries are swapped, including the translation column, which moves into row 3.
    ''' </summary>
    Public Shared Function Transpose(ByVal m As Matrix4) As Matrix4
        Dim o As Matrix4 = Matrix4.GetDefault
        o.M4_00 = m.M4_00
        o.M4_01 = m.M4_10
        o.M4_02 = m.M4_20
        o.M4_03 = m.M4_30
        o.M4_10 = m.M4_01
        o.M4_11 = m.M4_11
        o.M4_12 = m.M4_21
        o.M4_13 = m.M4_31
        o.M4_20 = m.M4_02
        o.M4_21 = m.M4_12
        o.M4_22 = m.M4_22
        o.M4_23 = m.M4_32
        o.M4_30 = m.M4_03
        o.M4_31 = m.M4_13
        o.M4_32 = m.M4_23
        o.M4_33 = m.M4_33
        Return o
    End Function

    ''' <summary>
    ''' The axis passes through NormalizeFun before use, and the translation entries are explicitly
    ''' zero while row 3 stays (0,0,0,1) from the identity. Example: with n = (0,0,1), sinTheta = 1
    ''' and cosTheta = 0, the point (1,0,0) maps to (0,1,0).
    ''' </summary>
    Public Shared ReadOnly Property MatrixByRotate(ByVal sinTheta As Single, ByVal cosTheta As Single, ByVal axis As Point3D) As Matrix4
        Get
            Dim n As Point3D = axis.NormalizeFun
            Return New Matrix4(True) With {
                .M4_00 = n.X * n.X + (1 - n.X * n.X) * cosTheta, .M4_01 = n.X * n.Y * (1 - cosTheta) - n.Z * sinTheta, .M4_02 = n.X * n.Z * (1 - cosTheta) + n.Y * sinTheta, .M4_03 = 0,
                .M4_10 = n.X * n.Y * (1 - cosTheta) + n.Z * sinTheta, .M4_11 = n.Y * n.Y + (1 - n.Y * n.Y) * cosTheta, .M4_12 = n.Y * n.Z * (1 - cosTheta) - n.X * sinTheta, .M4_13 = 0,
                .M4_20 = n.X * n.Z * (1 - cosTheta) - n.Y * sinTheta, .M4_21 = n.Y * n.Z * (1 - cosTheta) + n.X * sinTheta, .M4_22 = n.Z * n.Z + (1 - n.Z * n.Z) * cosTheta, .M4_23 = 0
                }
        End Get
    End Property

    ''' <summary>
    ''' Columns 0, 1 and 2 get the vectors s, u and f, and column 3 gets pos. VertexMultiply
    ''' therefore maps the local origin to pos and the local point (0,0,d) to pos + d·f.
    ''' </summary>
    Public Shared ReadOnly Property MatrixByLookAt(ByVal pos As Point3D, ByVal look As Point3D, ByVal up As Point3D) As Matrix4
        Get
            Dim result As New Matrix4(True) With {
                .M4_03 = pos.X,
                .M4_13 = pos.Y,
                .M4_23 = pos.Z,
                .M4_33 = 1
            }
            ' f is the direction from pos toward look, and it becomes the local Z column.
            Dim f As Point3D = (look - pos).NormalizeFun
            Dim open As Point3D = up.NormalizeFun
            ' open is reused: it first holds the normalized up vector, then the Point3D.Multiply
            ' result with f, which is normalized into s on the next line.
            open = Point3D.Multiply(open, f)
            Dim s As Point3D = open.NormalizeFun
            Dim u As Point3D = Point3D.Multiply(f, s)
            result.M4_00 = s.X
            result.M4_10 = s.Y
            result.M4_20 = s.Z
            result.M4_30 = 0
            result.M4_01 = u.X
            result.M4_11 = u.Y
            result.M4_21 = u.Z
            result.M4_31 = 0
            result.M4_02 = f.X
            result.M4_12 = f.Y
            result.M4_22 = f.Z
            result.M4_32 = 0
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The comparison is exact, entry by entry, with no tolerance. Two products that differ only by
    ''' rounding compare unequal. A matrix containing NaN is never = to itself, while 0 and -0
    ''' compare equal.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal A As Matrix4, ByVal B As Matrix4) As Boolean
        If A.M4_00 <> B.M4_00 Then Return False
        If A.M4_10 <> B.M4_10 Then Return False
        If A.M4_20 <> B.M4_20 Then Return False
        If A.M4_30 <> B.M4_30 Then Return False
        If A.M4_01 <> B.M4_01 Then Return False
        If A.M4_11 <> B.M4_11 Then Return False
        If A.M4_21 <> B.M4_21 Then Return False
        If A.M4_31 <> B.M4_31 Then Return False
        If A.M4_02 <> B.M4_02 Then Return False
        If A.M4_12 <> B.M4_12 Then Return False
        If A.M4_22 <> B.M4_22 Then Return False
        If A.M4_32 <> B.M4_32 Then Return False
        If A.M4_03 <> B.M4_03 Then Return False
        If A.M4_13 <> B.M4_13 Then Return False
        If A.M4_23 <> B.M4_23 Then Return False
        If A.M4_33 <> B.M4_33 Then Return False
        Return True     'Risulta solo se sono TUTTI uguali!
    End Operator
    ''' <summary>
    ''' Written independently of =, but it returns True exactly when some entry differs, NaN entries
    ''' included.
    ''' </summary>
    Public Overloads Shared Operator <>(ByVal A As Matrix4, ByVal B As Matrix4) As Boolean
        If A.M4_00 <> B.M4_00 Then Return True
        If A.M4_10 <> B.M4_10 Then Return True
        If A.M4_20 <> B.M4_20 Then Return True
        If A.M4_30 <> B.M4_30 Then Return True
        If A.M4_01 <> B.M4_01 Then Return True
        If A.M4_11 <> B.M4_11 Then Return True
        If A.M4_21 <> B.M4_21 Then Return True
        If A.M4_31 <> B.M4_31 Then Return True
        If A.M4_02 <> B.M4_02 Then Return True
        If A.M4_12 <> B.M4_12 Then Return True
        If A.M4_22 <> B.M4_22 Then Return True
        If A.M4_32 <> B.M4_32 Then Return True
        If A.M4_03 <> B.M4_03 Then Return True
        If A.M4_13 <> B.M4_13 Then Return True
        If A.M4_23 <> B.M4_23 Then Return True
        If A.M4_33 <> B.M4_33 Then Return True
        Return False

    End Operator

    ''' <summary>
    ''' The format argument is ignored. Values are written column by column (index = column * 4 +
    ''' row), the order the array constructor and Parse expect.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements System.IFormattable.ToString
        Dim sRet As String = ""
        sRet &= M4_00.ToString(formatProvider) & " "
        sRet &= M4_10.ToString(formatProvider) & " "
        sRet &= M4_20.ToString(formatProvider) & " "
        sRet &= M4_30.ToString(formatProvider) & " "
        sRet &= M4_01.ToString(formatProvider) & " "
        sRet &= M4_11.ToString(formatProvider) & " "
        sRet &= M4_21.ToString(formatProvider) & " "
        sRet &= M4_31.ToString(formatProvider) & " "
        sRet &= M4_02.ToString(formatProvider) & " "
        sRet &= M4_12.ToString(formatProvider) & " "
        sRet &= M4_22.ToString(formatProvider) & " "
        sRet &= M4_32.ToString(formatProvider) & " "
        sRet &= M4_03.ToString(formatProvider) & " "
        sRet &= M4_13.ToString(formatProvider) & " "
        sRet &= M4_23.ToString(formatProvider) & " "
        sRet &= M4_33.ToString(formatProvider) & " "
        ' Removes the trailing space added after the last value. The string is never empty at this
        ' point, so the test always passes.
        If sRet <> "" Then sRet = Trim(sRet)
        Return sRet
    End Function
    ''' <summary>
    ''' The format argument is ignored here as well. This overload, and the parameterless ToString
    ''' that calls it, use the culture object supplied by FileManager rather than the current
    ''' culture.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString("", BELSAZO.File.FileManager.EngCultureInfo)
    End Function
    Public Overloads Overrides Function ToString() As String
        Return ToString("")
    End Function
    Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

#Region "IParseable"
    ''' <summary>
    ''' Does not read the instance, so it can be called on any Matrix4 value. Exactly 16 tokens are
    ''' required and they are read column by column, matching ToString.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As Matrix4 Implements IParseable(Of Matrix4).Parse

        Try
            ' Only the space character separates values. Runs of spaces are tolerated because
            ' empty entries are dropped, but tabs or line breaks inside a token make Single.Parse
            ' fail.
            Dim sVal() As String = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            If sVal.Length = 16 Then
                Dim arValores(15) As Single
                For i As Integer = 0 To 15
                    arValores(i) = Single.Parse(sVal(i), formatProvider)
                Next i
                Return New Matrix4(arValores)
            Else
                ' This exception is caught by the Catch below and wrapped, like the others.
                Throw New System.Exception("Wrong matrix format")
            End If

        Catch ex As System.Exception
            ' Every failure surfaces as this one exception, with the cause kept as the inner
            ' exception. That covers a wrong token count, a token Single.Parse rejects, and a
            ' Nothing Value.
            Throw New System.Exception("Matrix type mismatch", ex)
        End Try

    End Function
    ''' <summary>
    ''' Uses the same FileManager culture object as ToString(format), so text written by ToString()
    ''' is read back with the same culture.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String) As Matrix4
        Return Parse(Value, BELSAZO.File.FileManager.EngCultureInfo)
    End Function

#End Region
End Structure
