''' <summary>
''' A 3x3 single-precision matrix whose M3 array is indexed (row, column). A parameterless New
''' leaves M3 Nothing, so GetDefault, Diag and the ParamArray constructor call Initialize for a zero
''' matrix; the ParamArray form reads nine values row by row. CrossProduct and the * operator both
''' compute the ordinary product A×B, the first storing it into Me. Get_VertexMultiply applies the
''' top two rows as a 2D affine transform, rounding with CInt. Inverse runs Gauss-Jordan elimination
''' with full pivoting on a copy and returns the zero matrix when a pivot is exactly zero.
''' </summary>
Module modMatrix
    Structure Matrix3

        Public M3 As Single(,)

        Sub New(ByVal ParamArray args As Single())
            Initialize()
            Dim cc As Integer = 0
            For r As Integer = 0 To 2
                For c As Integer = 0 To 2
                    M3(r, c) = args(cc)
                    cc += 1
                Next
            Next
        End Sub

        Sub New(ByVal m As Single(,))
            M3 = m
        End Sub

        Shared Function Diag(ByVal ParamArray args As Single()) As Matrix3
            Diag = New Matrix3
            Diag.Initialize()
            Diag.M3(0, 0) = args(0)
            Diag.M3(1, 1) = args(1)
            Diag.M3(2, 2) = args(2)
        End Function

        Sub Initialize()
            M3 = New Single(2, 2) {}
        End Sub

        Shared Function GetDefault() As Matrix3
            GetDefault = New Matrix3
            GetDefault.Initialize()
        End Function

        Sub CrossProduct(ByRef A As Matrix3, ByRef B As Matrix3)
            Dim res As Matrix3 = GetDefault()

            For row As Integer = 0 To 2
                For col As Integer = 0 To 2
                    res.M3(row, col) = 0.0F
                    For cc As Integer = 0 To 2
                        res.M3(row, col) += A.M3(row, cc) * B.M3(cc, col)
                    Next
                Next
            Next

            Me.M3 = res.M3
        End Sub


        Sub Get_Identity()
            For r As Integer = 0 To 2
                For c As Integer = 0 To 2
                    If r = c Then Me.M3(r, c) = 1 Else Me.M3(r, c) = 0
                Next
            Next
        End Sub


        Private Function Determinant() As Single
            Determinant = Me.M3(0, 0) * (Me.M3(1, 1) * Me.M3(2, 2) - Me.M3(2, 1) * Me.M3(1, 2)) - _
                Me.M3(0, 1) * (Me.M3(1, 0) * Me.M3(2, 2) - Me.M3(2, 0) * Me.M3(1, 2)) + _
                Me.M3(0, 2) * (Me.M3(1, 0) * Me.M3(2, 1) - Me.M3(2, 0) * Me.M3(1, 1))
        End Function

        Function Get_VertexMultiply(ByRef Vert As Point2D) As Point2D
            Dim res As Point2D
            res.X = CInt(Vert.X * M3(0, 0) + Vert.Y * M3(0, 1) + M3(0, 2))
            res.Y = CInt(Vert.X * M3(1, 0) + Vert.Y * M3(1, 1) + M3(1, 2))
            Return res
        End Function

        Shared Function Inverse(m As Matrix3) As Matrix3

            Const N As Integer = 3
            Dim columnIndex(N - 1) As Integer
            Dim rowIndex(N - 1) As Integer
            Dim pivotFlag(N - 1) As Integer

            Dim inv_mat As Single(,) = New Single(N - 1, N - 1) {}
            For r As Integer = 0 To N - 1
                For c As Integer = 0 To N - 1
                    inv_mat(r, c) = m.M3(r, c)
                Next
            Next

            For i As Integer = 0 To N - 1

                Dim icol As Integer = 0
                Dim irow As Integer = 0

                Dim amax As Single = 0.0

                ' find pivot
                For j As Integer = 0 To N - 1
                    If (pivotFlag(j) <> 1) Then
                        For k As Integer = 0 To N - 1
                            If (pivotFlag(k) = 0) Then
                                If (Math.Abs(inv_mat(j, k)) >= amax) Then
                                    amax = CSng(Math.Abs(inv_mat(j, k)))
                                    irow = j
                                    icol = k
                                End If
                            ElseIf (pivotFlag(k) > 1) Then
                                ' ERROR  No inverse exists!
                                Return GetDefault()
                            End If
                        Next
                    End If
                Next

                pivotFlag(icol) += 1

                If (irow <> icol) Then
                    For m1 As Integer = 0 To N - 1
                        Swap(inv_mat(irow, m1), inv_mat(icol, m1))
                    Next
                End If

                rowIndex(i) = irow
                columnIndex(i) = icol

                If (inv_mat(icol, icol) = 0.0) Then
                    ' ERROR No inverse exists!
                    Return GetDefault()
                End If

                Dim pivinv As Single = CSng(1.0 / inv_mat(icol, icol))
                inv_mat(icol, icol) = 1.0F

                For m2 As Integer = 0 To N - 1
                    inv_mat(icol, m2) *= pivinv
                Next

                For m1 As Integer = 0 To N - 1
                    If (m1 <> icol) Then
                        Dim dum As Single = inv_mat(m1, icol)
                        inv_mat(m1, icol) = 0.0F
                        For m2 As Integer = 0 To N - 1
                            inv_mat(m1, m2) = FMA(-inv_mat(icol, m2), dum, inv_mat(m1, m2))
                        Next
                    End If
                Next
            Next

            For l As Integer = N - 1 To 0 Step -1
                If (rowIndex(l) <> columnIndex(l)) Then
                    For k As Integer = 0 To N - 1
                        Swap(inv_mat(k, rowIndex(l)), inv_mat(k, columnIndex(l)))
                    Next
                End If
            Next

            Inverse = New Matrix3(inv_mat)

        End Function

        Shared Operator *(ByVal m1 As Matrix3, ByVal m2 As Matrix3) As Matrix3
            Dim res As Matrix3 = GetDefault()
            For row As Integer = 0 To 2
                For col As Integer = 0 To 2
                    res.M3(row, col) = 0.0F
                    For cc As Integer = 0 To 2
                        res.M3(row, col) = FMA(m1.M3(row, cc), m2.M3(cc, col), res.M3(row, col))
                    Next
                Next
            Next
            Return res
        End Operator

    End Structure

End Module
