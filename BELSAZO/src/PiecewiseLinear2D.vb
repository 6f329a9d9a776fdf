''' <summary> Piecewise-linear 2D function with optional parameter dimensions.
''' 
''' Stores the function data together with its marginal and conditional CDFs
''' so that it can be evaluated, sampled and inverted.
''' 
''' </summary>
Public Class PiecewiseLinear2D

    Dim Dimension As Integer
    Dim ArraySize As Integer

    ' Store 2D extents separately for convenience, and patch sizes.
    Dim m_size As Point2D
    Dim m_patch_size As PointF2D
    Dim m_inv_patch_size As PointF2D

    ' 1D indexing
    Dim m_param_size As Integer()

    ' Strides of the parameter dimensions.
    Dim m_param_strides As Integer()

    ' Stores the extents of the dynamic dimensions.
    ' These are the items which are looked up when navigating in f.
    Dim m_param_values As Single()()

    ' These are the actual data of the function.
    Dim m_data As Single()

    ' These are the marginal and conditional parts of the function's 2D components.
    Dim m_marginal_cdf As Single()
    Dim m_conditional_cdf As Single()

    Public Structure PLSample
        Public p As PointF2D
        Public pdf As Single

        Public Sub New(_p As PointF2D, _pdf As Single)
            p = _p
            pdf = _pdf
        End Sub
    End Structure

#Region "Evaluation"

    ''' <summary>
    ''' Builds an empty table with no data or CDFs.
    ''' </summary>
    Sub New(_dimension As Integer)
        Init(_dimension)

        m_data = New Single() {}

        m_marginal_cdf = New Single() {}
        m_conditional_cdf = New Single() {}

        ReDim m_param_values(ArraySize - 1)
        For i = 0 To ArraySize - 1
            m_param_values(i) = New Single() {}
        Next

    End Sub

    ''' <summary>
    ''' ArraySize equals Dimension, and the parameter arrays get one entry per parameter
    ''' dimension. With 0 they are empty.
    ''' </summary>
    Private Sub Init(_dimension As Integer)

        Dimension = _dimension
        ArraySize = Dimension

        ReDim m_param_size(ArraySize - 1)
        ReDim m_param_strides(ArraySize - 1)
    End Sub


    ' The constructor takes lots of data and derives a PiecewiseLinear2D from it.
    ''' <summary> Create the piecewise-linear interpolation data structure. </summary>
    Sub New(_dimension As Integer, _
            data As Single(), xSize As Integer, ySize As Integer, _
            Optional param_res As Integer() = Nothing, _
            Optional param_values As Single()() = Nothing, _
            Optional normalize As Boolean = True, _
            Optional build_cdf As Boolean = True)

        Init(_dimension)

        m_size = New Point2D(xSize, ySize)
        ' Both sizes must be at least 2, since there are size - 1 patches per axis.
        ' m_inv_patch_size holds size - 1: xSize = 5 gives a patch size of 0.25 and an inverse
        ' of 4.
        m_patch_size = New PointF2D(1.0F / (xSize - 1), 1.0F / (ySize - 1))
        With m_size - New Point2D(1, 1)
            m_inv_patch_size = New PointF2D(.X, .Y)
        End With
        ReDim m_param_values(-1)
        ReDim m_data(-1)
        ReDim m_marginal_cdf(-1)
        ReDim m_conditional_cdf(-1)

        Dim param_stride As Integer = 1

        ReDim m_param_values(ArraySize - 1)
        For i = 0 To ArraySize - 1
            m_param_values(i) = New Single() {}
        Next

        ' Determine the parameter strides.
        For i = Dimension - 1 To 0 Step -1
            ' When _dimension is 0 this loop does not run, so param_res and param_values may
            ' be Nothing. Otherwise each needs one entry per parameter dimension.
            Dim res = param_res(i)
            m_param_size(i) = param_res(i)
            ReDim m_param_values(i)(param_res(i))
            m_param_values(i) = param_values(i)


            ' Sizes of 1 don't need lookups.
            m_param_strides(i) = If(param_res(i) > 1, param_stride, 0)
            ' Strides are built from the last dimension backwards, so the last parameter
            ' varies fastest. For example, param_res = {3, 4} gives strides {4, 1} and 12
            ' slices in total.
            param_stride *= m_param_size(i)

        Next

        Dim lenBoth = xSize * ySize

        ' Every parameter combination owns one xSize * ySize slice of the data.
        ReDim m_data(param_stride * lenBoth)

        Dim _margin_offset As Integer = 0
        Dim _cond_offset As Integer = 0


        If build_cdf Then
            ' Per slice, the marginal CDF holds one entry per row and the conditional CDF
            ' holds one entry per grid point.
            ReDim m_marginal_cdf(param_stride * m_size.Y)
            ReDim m_conditional_cdf(param_stride * lenBoth)

            Dim _marginal_idx = m_marginal_cdf
            Dim _conditional_idx = m_conditional_cdf
            Dim _data_idx = m_data
            ' iterate over all dimensions of data
            For dim3 = 0 To param_stride - 1
                ' compute marginal CDF
                ' interate over rows
                For dim2 = 0 To m_size.Y - 1
                    ' column dim sum
                    Dim accum As Double = 0
                    ' offset to begining of current row
                    Dim row = dim2 * xSize
                    ' iterate over columns
                    ' set conditional_idx for first of each row
                    _conditional_idx(row + _cond_offset) = 0
                    ' Trapezoid rule with unit spacing, so the CDF is in grid units: a row of
                    ' 1, 3, 1 gives 0, 2, 4. The last entry of each row holds that row's
                    ' total.
                    For dim1 = 0 To m_size.X - 2
                        ' add next column item to accumulator
                        accum += 0.5 * (data(row + _cond_offset) + _
                                        data(row + 1 + _cond_offset))
                        ' store sum in _conditional_idx
                        _conditional_idx(row + 1 + _cond_offset) = accum
                        row += 1
                    Next
                Next
                ' now accumize each row to compute marginal_idx
                _marginal_idx(0 + _margin_offset) = 0
                Dim accum2 As Double = 0
                For i = 0 To m_size.Y - 2
                    ' Each marginal step averages the totals of rows i and i + 1, read from
                    ' the last conditional entry of each row.
                    accum2 += 0.5 * (_conditional_idx( _
                               ((i + 1) * xSize - 1) + _cond_offset) + _
                               _conditional_idx(((i + 2) * xSize - 1) + _cond_offset))
                    _marginal_idx(i + 1 + _margin_offset) = accum2
                Next

                ' now normalize the cdfs
                Dim inv As Single = 1.0F / _marginal_idx(m_size.Y - 1 + _margin_offset)
                ' scale the conditional cdf values and data values
                For i = 0 To lenBoth - 1
                    _conditional_idx(i + _cond_offset) *= inv
                Next
                ' scale the marginal cdfs
                For i = 0 To m_size.Y - 1
                    _marginal_idx(i + _margin_offset) *= inv
                Next

                ' scale data values
                For i = 0 To lenBoth - 1
                    _data_idx(i + _cond_offset) = data(i + _cond_offset) * inv
                Next

                ' Next dimension offset for cdfs
                _margin_offset += m_size.Y
                ' Advance to the next parameter slice. Marginal slices are ySize long, while
                ' conditional and data slices are xSize * ySize long.
                _cond_offset += lenBoth
            Next
        Else
            ' Scale the data according to the conditional PDF's scale. Normalize if requested.
            Dim _data_idx = m_data
            For dim3 = 0 To param_stride - 1

                ' Without normalization inv is 1 / ((xSize - 1)(ySize - 1)). Evaluate cancels
                ' this with its (xSize - 1)(ySize - 1) factor, so it returns the input values.
                Dim inv As Single = 1.0F / (m_inv_patch_size.X * m_inv_patch_size.Y)
                If normalize Then
                    ' Normalize the function using the composite trapezoidal rule.
                    ' Note that this overestimates (or underestimates, depending on your view point)
                    ' the actual surface area of the spline patches. 

                    Dim norm As Single = 0.0F
                    For dim2 = 0 To m_size.Y - 2
                        Dim row = dim2 * xSize
                        For dim1 = 0 To m_size.X - 2

                            Dim corner00 As Single = data(row + _cond_offset + 0)
                            Dim corner01 As Single = data(row + _cond_offset + 1)
                            Dim corner10 As Single = data(row + _cond_offset + xSize + 0)
                            Dim corner11 As Single = data(row + _cond_offset + xSize + 1)

                            ' The mean of the four corners is the bilinear patch's integral in
                            ' grid units. Summed over all patches, this gives the slice total
                            ' used for normalization.
                            Dim normPatch As Single = 0.25F * (corner00 + corner01 + corner10 + corner11)

                            norm += normPatch
                            row += 1
                        Next
                    Next

                    ' A zero norm makes inv infinite.
                    inv = CSng(1.0 / norm)
                End If

                For i = 0 To lenBoth - 1
                    _data_idx(i + _cond_offset) = data(i + _cond_offset) * inv
                Next

                _cond_offset += lenBoth
            Next

        End If

    End Sub

    ''' <summary> Warps a uniform sample to the distribution of the function. </summary>
    Public Function Sample(_sample As PointF2D, ParamArray params As Single()) As PLSample
        ' Needs the CDFs, so the instance must be built with build_cdf True; otherwise the CDF
        ' arrays are empty.
        Dim pos As PointF2D = _sample
        Dim _params(Dimension - 1) As Single
        _params = params
        ' Keeps the sample strictly inside (0, 1); 0.99999994 is the largest Single below 1.
        pos.X = Clamp(pos.X, 5.96046448E-08F, 0.99999994F)
        pos.Y = Clamp(pos.Y, 5.96046448E-08F, 0.99999994F)


        ' First, interpolate the parameters and compute the offset into the lookup table.
        Dim offset As Integer = 0
        ' Parameter dimension pi uses entry 2 * pi for the lower weight and 2 * pi + 1 for the
        ' upper one, which is the layout lookup reads.
        Dim weights As Single() = New Single(2 * ArraySize) {} ' Two weights per item
        For pi As Integer = 0 To Dimension - 1
            Dim paramIdx As Integer = 0

            If m_param_size(pi) = 1 Then
                ' Values with resolution 1 are simple constants.

                weights(2 * pi) = 1.0F
                weights(2 * pi + 1) = 0.0F

            Else
                ' Segment search
                paramIdx = FindInterval(m_param_size(pi), Function(idx As Integer) m_param_values(pi)(idx) <= _params(pi))

                Dim p0 As Single = m_param_values(pi)(paramIdx)
                Dim p1 As Single = m_param_values(pi)(paramIdx + 1)

                ' Normalization and clamping.
                weights(2 * pi + 1) = Clamp((_params(pi) - p0) / (p1 - p0), 0.0F, 1.0F)
                weights(2 * pi) = 1.0F - weights(2 * pi + 1)


                ' Add stride to indexing
                offset += m_param_strides(pi) * paramIdx

            End If


        Next

        ' Add a scanline offset for 3D
        Dim row As Integer = 0
        If Dimension <> 0 Then
            ' Marginal slices are ySize long, so the slice base is offset * ySize.
            row = offset * m_size.Y
        End If


        ' Now sample a row.
        ' Find interval in the marginal CDF

        Dim rowOffset As FetchLookupFun = Function(idx As Integer) lookup(Dimension, m_marginal_cdf, row + idx, m_size.Y, weights, 0)
        ' Finds the row band whose marginal CDF brackets pos.Y. Subtracting the CDF at the
        ' band's start leaves the mass to place inside the band.
        Dim v_idx = FindInterval(m_size.Y, Function(idx As Integer) rowOffset(idx) < pos.Y)

        With pos
            .Y -= rowOffset(v_idx)
        End With

        ' This is the size of the entire scanline.
        Dim cOffset = m_size.X * m_size.Y

        ' Add in the result from phi.
        row = v_idx * m_size.X
        If Dimension <> 0 Then
            row += offset * cOffset
        End If

        ' a0 and a1 are the normalized totals of the two rows bounding the band, taken from
        ' the last entry of each row.
        Dim a0 As Single = lookup(Dimension, m_conditional_cdf, row + (m_size.X - 1), cOffset, weights, 0)
        Dim a1 As Single = lookup(Dimension, m_conditional_cdf, row + (2 * m_size.X - 1), cOffset, weights, 0)

        Dim isEqual As Boolean = System.Math.Abs(a0 - a1) < 0.0001F * (a0 + a1)
        ' Solves a0 * t + (a1 - a0) * t² / 2 = pos.Y for t. With a0 = 1, a1 = 3 and pos.Y = 1
        ' this gives t = (1 - sqrt(5)) / -2 ≈ 0.618. When a0 and a1 agree within a relative
        ' 1e-4, the linear solution 2 * pos.Y / (a0 + a1) is used instead.
        pos.Y = If(isEqual, 2 * pos.Y, (a0 - SafeSqrt(a0 * a0 - 2 * pos.Y * (a0 - a1))))
        pos.Y /= If(isEqual, (a0 + a1), (a0 - a1))

        ' Linearly interpolate between the two scanlines.
        pos.X *= (1.0F - pos.Y) * a0 + pos.Y * a1

        ' Blends the conditional CDFs of the band's two rows; offset m_size.X reaches the
        ' upper row.
        Dim rowOffset2 As FetchLookupFun = Function(idx As Integer) _
            (1.0F - pos.Y) * lookup(Dimension, m_conditional_cdf, row + idx, cOffset, weights, 0) + _
            pos.Y * lookup(Dimension, m_conditional_cdf, row + idx, cOffset, weights, m_size.X)

        ' Binary search in the row.
        Dim i As Integer = FindInterval(m_size.X, Function(idx As Integer) rowOffset2(idx) < pos.X)
        With pos
            .X -= rowOffset2(i)
        End With
        ' row now indexes the lower-left corner of the chosen patch.
        row += i

        ' Linearly interpolate in the remaining two dimensions to compute the sample value.
        Dim f0 As Single = lookup(Dimension, m_data, row, cOffset, weights, 0)
        Dim f1 As Single = lookup(Dimension, m_data, row, cOffset, weights, 1)
        Dim f2 As Single = lookup(Dimension, m_data, row, cOffset, weights, m_size.X)
        Dim f3 As Single = lookup(Dimension, m_data, row, cOffset, weights, m_size.X + 1)

        ' Remapping.
        Dim d0 = FMA(1.0F - pos.Y, f0, pos.Y * f2)
        Dim d1 = FMA(1.0F - pos.Y, f1, pos.Y * f3)

        isEqual = System.Math.Abs(d0 - d1) < 0.0001F * (d0 + d1)

        ' Same quadratic inversion as for the rows, now across the patch.
        pos.X = If(isEqual, 2 * pos.X, (d0 - SafeSqrt(d0 * d0 - 2 * pos.X * (d0 - d1))))
        pos.X /= If(isEqual, (d0 + d1), (d0 - d1))

        ' Maps cell plus in-patch fraction back to [0, 1], and scales the density by the patch
        ' count so it refers to the unit square.
        Return New PLSample( _
                            New PointF2D((i + pos.X) * m_patch_size.X, _
                        (v_idx + pos.Y) * m_patch_size.Y), _
                        ((1.0F - pos.X) * d0 + pos.X * d1) * _
                            (m_inv_patch_size.X * m_inv_patch_size.Y))
    End Function

    ''' <summary>
    ''' Runs Sample's steps in reverse and needs the CDFs in the same way.
    ''' </summary>
    Public Function Invert(sample As PointF2D, ParamArray params As Single()) As PLSample
        Dim pos = sample
        Dim _params(Dimension - 1) As Single
        _params = params

        ' First, interpolate the parameters and compute the offset into the lookup table.


        Dim offset As Integer = 0
        Dim weights As Single() = New Single(2 * ArraySize) {} '  Note that we need two weights per item
        For pi As Integer = 0 To Dimension - 1
            Dim paramIdx As Integer = 0

            If m_param_size(pi) = 1 Then
                ' Values with resolution 1 are simple constants.
                weights(2 * pi) = 1.0F
                weights(2 * pi + 1) = 0.0F
            Else
                ' Segment search

                paramIdx = FindInterval(m_param_size(pi), Function(idx As Integer) m_param_values(pi)(idx) <= _params(pi))

                Dim p0 As Single = m_param_values(pi)(paramIdx)
                Dim p1 As Single = m_param_values(pi)(paramIdx + 1)

                ' Normalization and clamping.
                weights(2 * pi + 1) = Clamp((_params(pi) - p0) / (p1 - p0), 0.0F, 1.0F)
                weights(2 * pi) = 1.0F - weights(2 * pi + 1)

                ' This is a product weight.
                ' Add stride to indexing
                offset += m_param_strides(pi) * paramIdx

            End If
        Next

        pos.X *= m_inv_patch_size.X
        pos.Y *= m_inv_patch_size.Y

        ' Adjust pos to the (0, 1) x (0, 1) region relative to the
        '   lower left corner of its patch.
        Dim cell As Point2D = Point2D.Min(New Point2D(CInt(System.Math.Floor(pos.X)), CInt(System.Math.Floor(pos.Y))), m_size - New Point2D(2, 2))
        pos -= New PointF2D(cell.X, cell.Y)
        Dim row As Integer = cell.X + cell.Y * m_size.X

        ' This is the size of the entire scanline.
        Dim cOffset = m_size.X * m_size.Y

        If Dimension <> 0 Then
            row += offset * cOffset
        End If

        Dim f0 As Single = lookup(Dimension, m_data, row, cOffset, weights, 0)
        Dim f1 As Single = lookup(Dimension, m_data, row, cOffset, weights, 1)
        Dim f2 As Single = lookup(Dimension, m_data, row, cOffset, weights, m_size.X)
        Dim f3 As Single = lookup(Dimension, m_data, row, cOffset, weights, m_size.X + 1)

        ' Tensor product lerp
        ' Sampling PDF.

        Dim p = pos
        Dim pm = New PointF2D(1.0F, 1.0F) - p
        Dim v0 = FMA(pm.Y, f0, p.Y * f2)
        Dim v1 = FMA(pm.Y, f1, p.Y * f3)
        Dim pdf = FMA(pm.X, v0, p.X * v1)

        ' Inverse transform sampling.
        pos.X *= v0 + 0.5F * pos.X * (v1 - v0)


        ' Phi now.
        Dim c0 = lookup(Dimension, m_conditional_cdf, row, cOffset, weights, 0)
        Dim c1 = lookup(Dimension, m_conditional_cdf, row, cOffset, weights, m_size.X)

        ' Adds the conditional CDF at the cell's left edge, blended between its two rows.
        pos.X += (1.0F - pos.Y) * c0 + pos.Y * c1

        ' Update row.
        row = cell.Y * m_size.X
        If Dimension <> 0 Then
            row += offset * cOffset
        End If

        Dim g0 = lookup(Dimension, m_conditional_cdf, row + m_size.X - 1, cOffset, weights, 0)
        Dim g1 = lookup(Dimension, m_conditional_cdf, row + 2 * m_size.X - 1, cOffset, weights, 0)
        ' Divides by the blended row total, matching the scaling in Sample.
        pos.X /= (1.0F - pos.Y) * g0 + pos.Y * g1
        ' Integral of the row totals g0 to g1 across the band up to pos.Y; the marginal CDF at
        ' the band's start is added next.
        pos.Y *= g0 + 0.5F * pos.Y * (g1 - g0)

        row = cell.Y
        If Dimension <> 0 Then
            row += offset * m_size.Y
        End If
        pos.Y += lookup(Dimension, m_marginal_cdf, row, m_size.Y, weights, 0)
        Return New PLSample(pos, pdf * (m_inv_patch_size.X * m_inv_patch_size.Y))

    End Function

#End Region

#Region "Evaluation"

    ''' <summary>
    ''' Returns the bilinear value times (xSize - 1)(ySize - 1), which is the density on the
    ''' unit square, the same scale Sample and Invert report.
    ''' </summary>
    Public Function Evaluate(pos As PointF2D, ParamArray params As Single()) As Single
        Dim _params(Dimension - 1) As Single
        _params = params

        ' First, interpolate the parameters and compute the offset into the lookup table.
        Dim offset As Integer = 0
        Dim weights As Single() = New Single(2 * ArraySize) {} '  Note that we need two weights per item

        For pi As Integer = 0 To Dimension - 1
            If m_param_size(pi) = 1 Then
                ' Values with resolution 1 are simple constants.
                weights(2 * pi) = 1.0F
                weights(2 * pi + 1) = 0.0F
            Else
                ' Segment search
                Dim paramIdx As Integer = FindInterval(m_param_size(pi), Function(idx As Integer) m_param_values(pi)(idx) <= _params(pi))

                Dim p0 As Single = m_param_values(pi)(paramIdx)
                Dim p1 As Single = m_param_values(pi)(paramIdx + 1)

                ' Normalization and clamping.
                weights(2 * pi + 1) = Clamp((_params(pi) - p0) / (p1 - p0), 0.0F, 1.0F)
                weights(2 * pi) = 1.0F - weights(2 * pi + 1)


                ' This is a product weight.
                ' Add stride to indexing
                offset += m_param_strides(pi) * paramIdx

            End If
        Next

        ' Bilinear interpolation coefficients
        pos.X *= m_inv_patch_size.X
        ' Converts to grid units: with xSize = 5, pos.X = 0.6 becomes 2.4, which is cell 2
        ' with fraction 0.4.
        pos.Y *= m_inv_patch_size.Y

        ' Adjust pos to the (0, 1) x (0, 1) region relative to the
        '   lower left corner of its patch.
        Dim cell As Point2D = Point2D.Min(New Point2D(CInt(System.Math.Floor(pos.X)), CInt(System.Math.Floor(pos.Y))), m_size - New Point2D(2, 2))
        Dim p = pos - New PointF2D(cell.X, cell.Y)
        Dim pm = New PointF2D(1.0F, 1.0F) - p

        Dim row As Integer = cell.X + cell.Y * m_size.X

        ' This is the size of the entire scanline.
        Dim cOffset = m_size.X * m_size.Y

        If Dimension <> 0 Then
            row += offset * cOffset
        End If


        Dim v0 As Single = lookup(Dimension, m_data, row, cOffset, weights, 0)
        Dim v1 As Single = lookup(Dimension, m_data, row, cOffset, weights, 1)
        Dim v2 As Single = lookup(Dimension, m_data, row, cOffset, weights, m_size.X)
        Dim v3 As Single = lookup(Dimension, m_data, row, cOffset, weights, m_size.X + 1)

        ' (1-v)(1-u) v00 + (1-v)u v10 + v(1-u) v01 + vu v11
        ' Alternative formulation: v00 + v (v01 - v00) + u [ v10 - v00 + v (v11 - v01 - v10 + v00) ]
        Return _
            FMA(pm.Y, FMA(pm.X, v0, p.X * v1), p.Y * FMA(pm.X, v2, p.X * v3)) _
            * (m_inv_patch_size.X * m_inv_patch_size.Y)
    End Function

#End Region

    ''' <summary> Interpolates the data over the parameter dimensions. </summary>
    Public Function lookup(_dim As Integer, data As Single(), i0 As Integer, size As Integer, param_weight As Single(), Optional offset As Integer = 0) As Single
        ' Recurses from the last parameter dimension to the first, blending two neighbours per
        ' level, so Dimension parameters read 2^Dimension entries. size is the slice length of
        ' the passed array: ySize for the marginal CDF and xSize * ySize otherwise.
        Dim result As Single
        If _dim = 0 Then
            result = data(i0 + offset)
        Else
            ' For a size-1 dimension the stride is 0, so both reads hit the same slice, with
            ' weights 1 and 0.
            Dim i1 As Integer = i0 + m_param_strides(_dim - 1) * size
            Dim w0 As Single = param_weight(2 * _dim - 2)
            Dim w1 As Single = param_weight(2 * _dim - 1)
            Dim v0 As Single = lookup(_dim - 1, data, i0, size, param_weight, offset)
            Dim v1 As Single = lookup(_dim - 1, data, i1, size, param_weight, offset)
            result = FMA(v0, w0, v1 * w1)
        End If
        Return result
    End Function

End Class
