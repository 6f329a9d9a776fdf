''' <summary>
''' Two Metropolis primary-sample generators that hand a light-transport integrator random numbers
''' in [0,1) and perturb them between iterations. MetroSampler6i and the first half of
''' MetroSampler8c keep an array of SampleType records; value() fills each index lazily, with a
''' LargeStep on first use and then as many SmallSteps as the index lags behind the sampler's time.
''' BackSteps, Retry and next() rewind or advance that time. MetroSampler8c also keeps a
''' per-coordinate PrimarySample array driven by StartIteration, Get1D/Get2D (through EnsureReady),
''' then Accept or Reject. Alongside it are stream-interleaved index allocation, per-pixel array
''' bookkeeping and phase-function and MIS helpers.
''' </summary>
Public Class MetroSampler6i
    Inherits Sampler
    ''' <summary>
    ''' Names the fields of SampleType; in the shown code only Screen is acted on, in the SampleType
    ''' constructor.
    ''' </summary>
    Public Enum SampleEnum
        None = 0
        Screen = 1
        BSDF = 2
        RR = 3
        Direct = 4
        Light = 5
        ChooseBxDF = 6
    End Enum
    ' also based on Kelemen code: "A simple and robust Mutation-based Metropolis Light Transport Algorithm"
    Protected values() As SampleType
    ''' <summary>
    ''' Per-index pass counter: modify(t) equals time once index t has received every SmallStep up
    ''' to the current pass.
    ''' </summary>
    Protected modify() As Integer
    ' time = seed
    ' modify = current pass
    ' size = total samples in pass
    ' i = iteration
    Public time As Integer, i As Integer, size As Integer = -1
    ''' <summary>
    ''' Highest index the arrays are sized for; ReDim below gives MaxLength + 2 slots, indices 0 to
    ''' MaxLength + 1.
    ''' </summary>
    Public MaxLength As Integer
    Public Screen As ClipArea ' for mutation
    ''' <summary>
    ''' Upper bound of one screen-space small step in MutateScaled; e.g. Right-Left = 639 and
    ''' Down-Top = 479 give 1118 / 32 = 34.9375.
    ''' </summary>
    Public ScreenRange As Single
    Public Sub New(ByVal v_MaxLength As Integer, ByVal v_Screen As ClipArea)
        time = 0
        MaxLength = v_MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        size = 0
        Screen = v_Screen
        ScreenRange = (Screen.Right - Screen.Left + Screen.Down - Screen.Top) / 32.0F
    End Sub

    ''' <summary>
    ''' Copies the sample values but starts with a zeroed modify array and time = 1, so each index
    ''' below size gets one SmallStep on its first access.
    ''' </summary>
    Public Sub New(ByVal MS As MetroSampler6i)
        time = 1
        size = MS.size
        MaxLength = MS.MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        Screen = MS.Screen
        ScreenRange = MS.ScreenRange
        ' ToArray makes a separate array before copying, so the source's values are not aliased.
        MS.values.ToArray.CopyTo(values, 0)
        i = -1
    End Sub
    Public Function getValue(ByVal index As Integer) As SampleType
        Return values(index)
    End Function

    ''' <summary>
    ''' One path's worth of primary samples. Screen and Lens are set only by the constructor or by
    ''' SmallStep, never by LargeStep.
    ''' </summary>
    Public Structure SampleType
        Dim BSDF As PointF2D
        Dim Direct As PointF2D
        Dim RR As Single
        Dim Light As Single
        Dim Screen As PointF2D
        Dim Lens As PointF2D
        Dim ChooseBxDF As Single
        ''' <summary>
        ''' Only the Screen case does anything; any other SType leaves every field at its default
        ''' zero.
        ''' </summary>
        Public Sub New(ByVal SType As SampleEnum, ByVal Value As Single, Optional ByVal Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
                    Lens = New PointF2D(RandUnit(), RandUnit())
            End Select
        End Sub
        ''' <summary>
        ''' Redraws every field except Screen and Lens, so a regenerated index keeps its previous
        ''' screen position and lens sample.
        ''' </summary>
        Public Sub LargeStep()
            BSDF = New PointF2D(RandUnit(), RandUnit())
            Direct = New PointF2D(RandUnit(), RandUnit())
            RR = RandUnit()
            Light = RandUnit()
            ChooseBxDF = RandUnit()
        End Sub
        Public Sub SmallStep(ByVal v_Screen As ClipArea, ByVal v_ScreenRange As Single)
            BSDF = New PointF2D(mutate(BSDF.X), mutate(BSDF.Y))
            Direct = New PointF2D(mutate(Direct.X), mutate(Direct.Y))
            ' Screen coordinates wrap within [Left, Right+1) and [Top, Down+1), so the whole last
            ' pixel row and column stay reachable.
            Screen = New PointF2D(MutateScaled(Screen.X, v_Screen.Left, v_Screen.Right + 1, v_ScreenRange), MutateScaled(Screen.Y, v_Screen.Top, v_Screen.Down + 1, v_ScreenRange))
            RR = mutate(RR)
            Light = mutate(Light)
            ChooseBxDF = mutate(ChooseBxDF)
            Lens = New PointF2D(mutate(Lens.X), mutate(Lens.Y))
        End Sub
    End Structure
    ''' <summary>
    ''' Kelemen-style small step on a unit coordinate: dx = s1 * (s1/s2)^-u runs from 1/16 at u = 0
    ''' down to 1/1024 at u = 1, so short steps dominate.
    ''' </summary>
    Public Shared Function mutate(ByVal x As Single) As Single
        Const s1 As Single = 1.0 / 16.0
        Const s2 As Single = 1.0 / 1024.0
        Dim dx As Single = s1 * Math.Exp(-Math.Log(s1 / s2) * RandUnit())
        ' Direction is a separate coin flip; the result wraps around the unit interval, e.g. x =
        ' 0.98, dx = 0.05 gives 1.03, returned as 0.03.
        If RandUnit() < 0.5 Then
            Dim r As Single = x + dx
            Return If(r > 1, r - 1, r)
        Else
            Dim r As Single = x - dx
            Return If(r < 0, r + 1, r)
        End If
    End Function
    ''' <summary>
    ''' Screen-space step: the offset is largest at u = 0.5, where it equals range, and shrinks to
    ''' zero as u nears 0 or 1.
    ''' </summary>
    Public Shared Function MutateScaled(ByVal x As Single, ByVal mini As Single, ByVal maxi As Single, ByVal range As Single) As Single
        Dim u As Single = RandUnit()
        ' Denominator spans 32/33 at u = 0.5 to 32 at u = 0 or 1, so dxRaw = range*33/32 -
        ' range/32 = range at the middle and 0 at the ends.
        Dim dxRaw As Single = range / (32.0 / 33.0 + 1024.0 / 33.0 * Math.Abs(2.0 * u - 1.0)) - range / 32.0F
        If u < 0.5 Then
            Dim r As Single = x + dxRaw
            ' Wraps past maxi back to mini: with mini = 0, maxi = 100, x = 98 and dxRaw = 5, r =
            ' 103 becomes 3.
            Return If(r < maxi, r, r - maxi + mini)
        Else
            Dim r As Single = x - dxRaw
            Return If(r < mini, r - mini + maxi, r)
        End If
    End Function

    Public Overrides Function valueNext(ByVal rayType As Ray.RayType) As Single
        ' dummy
    End Function
    ''' <summary>
    ''' Steps to the index after the last one touched; after a reset (i = -1) this returns index 0.
    ''' </summary>
    Public Overloads Function valueNext() As SampleType
        Return value(i + 1)
    End Function
    ''' <summary>
    ''' Running value() first catches the index up to the current time, so the stored value is not
    ''' later overwritten by a LargeStep or pending SmallSteps.
    ''' </summary>
    Public Sub setValues(ByVal index As Integer, ByVal value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub
    ''' <summary>
    ''' Lazy evaluation: every index from size up to the requested one is freshly generated and
    ''' stamped with the current time, then the requested index alone catches up on missed small
    ''' steps. It also sets i, which valueNext and BackSteps depend on.
    ''' </summary>
    Public Function value(ByVal index As Integer) As SampleType
        i = index
        Try
            If i < size Then
                ' do not generate new values
            Else
                ' generate new larger values at pass <time>
                For t As Integer = size To i
                    values(t).LargeStep()
                    modify(t) = time
                Next
                size = i + 1
            End If
            ' Runs once per pass the index lags behind; e.g. modify(i) = 0 with time = 2 applies
            ' two SmallSteps.
            While modify(i) < time
                ' generate values at index <i> until modify value is actual <time> (only last value)
                values(i).SmallStep(Screen, ScreenRange)
                modify(i) += 1
            End While
            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lowering modify by one makes the next value(index) apply one further SmallStep, giving a
    ''' fresh mutation of the same index.
    ''' </summary>
    Public Sub Retry(ByVal index As Integer)
        i = index
        modify(i) -= 1 ' retry values for current index
    End Sub
    ''' <summary>
    ''' With no argument every index up to i is rewound, the same as Steps = i + 1.
    ''' </summary>
    Public Sub BackSteps(Optional ByVal Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        ' Rewinding the whole path: with time > 0 the pass is undone by lowering time and every
        ' modify entry; at time 0 only the generated values are discarded.
        If i = (Steps - 1) Then
            If time > 0 Then
                time -= 1
                For t As Integer = 0 To i
                    modify(t) -= 1
                Next t
                i = -1
            Else
                ' time = 0 seed
                size = 0 ' discard iteration results
                i = -1
            End If
        Else
            ' Partial rewind of the last Steps indices, e.g. i = 5, Steps = 2 handles indices 5
            ' and 4 and leaves i = 3.
            For t As Integer = 0 To Steps - 1
                If modify(i - t) = 0 Then
                    ' An index still at pass 0 cannot be undone, so size drops to it and the next
                    ' value() regenerates it with LargeStep.
                    size = i - t
                Else
                    modify(i - t) -= 1
                End If
            Next t
            i -= Steps
        End If
    End Sub
    ''' <summary>
    ''' Builds the next chain state from a copy. Large zeroes size so every index is redrawn on
    ''' access; otherwise time rises by one, and with the copy's zeroed modify array the first
    ''' access of an index applies time + 1 SmallSteps.
    ''' </summary>
    Public Function [next](ByVal Large As Boolean) As MetroSampler6i
        Dim res As New MetroSampler6i(Me)
        If Large Then
            res.size = 0 ' regenerate all values
        Else
            res.time = time + 1
        End If
        Return res
    End Function
End Class
''' <summary>
''' Carries the same SampleType machinery as MetroSampler6i plus an independent per-coordinate
''' Metropolis sampler, and the sampling helpers that go with it.
''' </summary>
Public Class MetroSampler8c
    Inherits Sampler
    Public Enum SampleEnum
        None = 0
        Screen = 1
        BSDF = 2
        RR = 3
        Direct = 4
        Light = 5
        ChooseBxDF = 6
    End Enum
    Public Structure SampleType
        Dim BSDF As PointF2D
        Dim Direct As PointF2D
        Dim RR As Single
        Dim Light As Single
        Dim Screen As PointF2D
        Dim Lens As PointF2D
        Dim ChooseBxDF As Single

        Public Sub New(ByVal SType As SampleEnum, ByVal Value As Single, Optional ByVal Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
                    Lens = New PointF2D(RandUnit(), RandUnit())
            End Select
        End Sub
        Public Sub LargeStep()
            BSDF = New PointF2D(RandUnit(), RandUnit())
            Direct = New PointF2D(RandUnit(), RandUnit())
            RR = RandUnit()
            Light = RandUnit()
            ChooseBxDF = RandUnit()
        End Sub
        Public Sub SmallStep(ByVal v_Screen As ClipArea, ByVal v_ScreenRange As Single)
            BSDF = New PointF2D(mutate(BSDF.X), mutate(BSDF.Y))
            Direct = New PointF2D(mutate(Direct.X), mutate(Direct.Y))
            Screen = New PointF2D(MutateScaled(Screen.X, v_Screen.Left, v_Screen.Right + 1, v_ScreenRange), MutateScaled(Screen.Y, v_Screen.Top, v_Screen.Down + 1, v_ScreenRange))
            RR = mutate(RR)
            Light = mutate(Light)
            ChooseBxDF = mutate(ChooseBxDF)
            Lens = New PointF2D(mutate(Lens.X), mutate(Lens.Y))
        End Sub
    End Structure
    ''' <summary>
    ''' Same unit-interval mutation as MetroSampler6i.mutate, with steps between 1/1024 and 1/16.
    ''' </summary>
    Public Shared Function mutate(ByVal x As Single) As Single
        Const s1 As Single = 1.0 / 16.0
        Const s2 As Single = 1.0 / 1024.0
        Dim dx As Single = s1 * Math.Exp(-Math.Log(s1 / s2) * RandUnit())
        If RandUnit() < 0.5 Then
            Dim r As Single = x + dx
            Return If(r > 1, r - 1, r)
        Else
            Dim r As Single = x - dx
            Return If(r < 0, r + 1, r)
        End If
    End Function
    ''' <summary>
    ''' Same screen-space mutation as MetroSampler6i.MutateScaled; offsets run from 0 up to range.
    ''' </summary>
    Public Shared Function MutateScaled(ByVal x As Single, ByVal mini As Single, ByVal maxi As Single, ByVal range As Single) As Single
        Dim u As Single = RandUnit()
        Dim dxRaw As Single = range / (32.0 / 33.0 + 1024.0 / 33.0 * Math.Abs(2.0 * u - 1.0)) - range / 32.0F
        If u < 0.5 Then
            Dim r As Single = x + dxRaw
            Return If(r < maxi, r, r - maxi + mini)
        Else
            Dim r As Single = x - dxRaw
            Return If(r < mini, r - mini + maxi, r)
        End If
    End Function
    ''' <summary>
    ''' Scrambles a 64-bit value through alternating shift-xor and multiply rounds.
    ''' </summary>
    Private Function MixBits(ByVal v As Int64) As Int64
        v = v Xor (v >> 31)
        v *= &H7FB5D329728EA185L
        v = v Xor (v >> 27)
        v *= &H81DADEF4BC2DD44DL
        v = v Xor (v >> 33)
        Return v
    End Function
    Protected values() As SampleType
    Protected modify() As Integer
    ' time = seed
    ' modify = current pass
    ' size = total samples in pass
    ' i = iteration
    Public time As Integer, i As Integer, size As Integer = -1
    Public MaxLength As Integer
    Public Screen As ClipArea ' for mutation
    Public ScreenRange As Single
    Public Sub New(ByVal v_MaxLength As Integer, ByVal v_Screen As ClipArea)
        time = 0
        MaxLength = v_MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        size = 0
        Screen = v_Screen
        ScreenRange = (Screen.Right - Screen.Left + Screen.Down - Screen.Top) / 32.0F
    End Sub

    Public Sub New(ByVal MS As MetroSampler8c)
        time = 1
        size = MS.size
        MaxLength = MS.MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        Screen = MS.Screen
        ScreenRange = MS.ScreenRange
        MS.values.ToArray.CopyTo(values, 0)
        i = -1
    End Sub
    Public Function getValue(ByVal index As Integer) As SampleType
        Return values(index)
    End Function

    Public Overrides Function valueNext(ByVal rayType As Ray.RayType) As Single
        ' dummy
    End Function
    Public Overloads Function valueNext() As SampleType
        Return value(i + 1)
    End Function
    Public Sub setValues(ByVal index As Integer, ByVal value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub
    ''' <summary>
    ''' Lazy fill-and-catch-up identical to MetroSampler6i.value; it works only on values and
    ''' modify, not on the PrimarySample array X.
    ''' </summary>
    Public Function value(ByVal index As Integer) As SampleType
        i = index
        Try
            If i < size Then
                ' do not generate new values
            Else
                ' generate new larger values at pass <time>
                For t As Integer = size To i
                    values(t).LargeStep()
                    modify(t) = time
                Next
                size = i + 1
            End If
            While modify(i) < time
                ' generate values at index <i> until modify value is actual <time> (only last value)
                values(i).SmallStep(Screen, ScreenRange)
                modify(i) += 1
            End While
            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    Public Sub Retry(ByVal index As Integer)
        i = index
        modify(i) -= 1 ' retry values for current index
    End Sub
    ''' <summary>
    ''' Same rewind rules as MetroSampler6i.BackSteps.
    ''' </summary>
    Public Sub BackSteps(Optional ByVal Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        If i = (Steps - 1) Then
            If time > 0 Then
                time -= 1
                For t As Integer = 0 To i
                    modify(t) -= 1
                Next t
                i = -1
            Else
                ' time = 0 seed
                size = 0 ' discard iteration results
                i = -1
            End If
        Else
            For t As Integer = 0 To Steps - 1
                If modify(i - t) = 0 Then
                    size = i - t
                Else
                    modify(i - t) -= 1
                End If
            Next t
            i -= Steps
        End If
    End Sub
    Public Function [next](ByVal Large As Boolean) As MetroSampler8c
        Dim res As New MetroSampler8c(Me)
        If Large Then
            res.size = 0 ' regenerate all values
        Else
            res.time = time + 1
        End If
        Return res
    End Function
    ''' <summary>
    ''' Weights f against g from their counts times densities; when f's term is infinite it returns
    ''' 1, since infinity over infinity would give NaN.
    ''' </summary>
    Public Shared Function PowerHeuristic(ByVal nf As Integer, ByVal fPdf As Single, ByVal ng As Integer, ByVal gPdf As Single) As Single
        Dim f As Single = nf * fPdf, g As Single = ng * gPdf
        Return If(Single.IsInfinity(Sqr(f)), 1, Sqr(f) / (Sqr(f) + Sqr(g)))
    End Function
    ''' <summary>
    ''' Inverts the exponential CDF: e.g. u = 0.5, a = 2 gives ln 2 / 2, about 0.347.
    ''' </summary>
    Public Shared Function SampleExponential(u As Single, a As Single) As Single
        Return -Math.Log(1 - u) / a
    End Function

    Public Shared Function SampleHenyeyGreenstein(wo As Point3D, g As Single, u As PointF2D, ByRef pdf As Single) As Point3D
        Dim cosTheta As Single
        ' Near g = 0 the general formula divides by almost zero, so the isotropic case cosTheta =
        ' 1 - 2u is used; e.g. u.X = 0.25 gives 0.5.
        If Math.Abs(g) < 0.001F Then
            cosTheta = 1 - 2 * u.X
        Else
            cosTheta = -1 / (2 * g) * (1 + Sqr(g) - Sqr((1 - Sqr(g)) / (1 + g - 2 * g * u.X)))
        End If

        Dim sinTheta As Single = SafeSqrt(1 - Sqr(cosTheta))
        Dim phi As Single = 6.28318530717958 * u.Y
        ' The local direction built from sinTheta, cosTheta and phi is taken into world space
        ' through Frame.FromZ(wo), so theta is measured relative to wo.
        Dim wi As Point3D = Frame.FromZ(wo).FromLocal(Point3D.SphericalDirection(sinTheta, cosTheta, phi))
        ' The density is returned through the ByRef pdf, evaluated at the same cosTheta.
        pdf = HenyeyGreenstein(cosTheta, g)
        Return wi
    End Function
    ''' <summary>
    ''' With g = 0 the denominator is constant, so the value does not depend on cosTheta.
    ''' </summary>
    Public Shared Function HenyeyGreenstein(cosTheta As Single, g As Single) As Single
        Dim denom As Single = 1 + Sqr(g) + 2 * g * cosTheta
        Return 0.07957747154594767 * (1 - Sqr(g)) / (denom * SafeSqrt(denom))
    End Function
    ''' <summary>
    ''' One primary coordinate plus a single-level backup, so Reject can undo exactly one
    ''' iteration's change.
    ''' </summary>
    Public Structure PrimarySample
        Public value As Single
        Public lastModificationIteration As Integer
        Public valueBackup As Single
        Public modifyBackup As Integer
        Public Sub Backup()
            valueBackup = value
            modifyBackup = lastModificationIteration
        End Sub
        Public Sub Restore()
            value = valueBackup
            lastModificationIteration = modifyBackup
        End Sub

    End Structure

    ''' <summary>
    ''' Starts with largeStep True and an empty X, so coordinates drawn before the first
    ''' StartIteration are fresh uniform values.
    ''' </summary>
    Public Sub New(ByVal mutationsPerPixel As Integer, ByVal rngSequenceIndex As Integer, ByVal v_sigma As Single, ByVal v_largeStepProbability As Single, ByVal v_streamCount As Integer)
        Me.samplesPerPixel = mutationsPerPixel
        sigma = v_sigma
        largeStepProbability = v_largeStepProbability
        streamCount = v_streamCount
        ' Each chain draws from its own sequence, so a chain started from bootstrap index i
        ' replays the path that gave that bootstrap weight.
        m_Rng = New Random(rngSequenceIndex)
        Me.largeStep = True
        Me.X = New PrimarySample() {}
    End Sub
    ''' <summary>
    ''' Takes the next index from the current stream, brings that coordinate up to the current
    ''' iteration, then returns it.
    ''' </summary>
    Public Function Get1D() As Single
        Dim index As Integer = GetNextIndex()
        EnsureReady(index)
        Return X(index).value
    End Function
    Public Function Get2D() As PointF2D
        ' Arguments are evaluated left to right, so X and Y take two consecutive indices of the
        ' stream.
        Return New PointF2D(Get1D(), Get1D())
    End Function
    Public Sub StartIteration()
        currentIteration += 1
        ' The large-or-small choice is made once per iteration and applies to every coordinate
        ' touched in it.
        largeStep = m_Rng.NextDouble() < largeStepProbability
    End Sub
    Public Sub Accept()
        ' Records when the state was last fully redrawn; EnsureReady resets any coordinate older
        ' than this.
        If largeStep Then lastLargeStepIteration = currentIteration
    End Sub
    Public Sub EnsureReady(ByVal index As Integer)
        ' Enlarge _MLTSampler::X_ if necessary and get current $\VEC{X}_i$
        If index >= X.Length Then ReDim Preserve X(index + 1)
        Dim Xi As PrimarySample = X(index)
        ' Reset $\VEC{X}_i.\称{value}$ and $\VEC{X}_i.\pcd{lastModificationIteration}$ if necessary
        If Xi.lastModificationIteration < lastLargeStepIteration Then
            Xi.value = CSng(m_Rng.NextDouble())
            Xi.lastModificationIteration = lastLargeStepIteration
        End If
        ' Apply remaining sequence of mutations to _sample_
        Xi.Backup()
        If largeStep Then
            Xi.value = CSng(m_Rng.NextDouble())
        Else
            ' Number of iterations this coordinate missed; they are applied as one combined
            ' Gaussian step.
            Dim nSmall As Integer = currentIteration - Xi.lastModificationIteration
            ' Apply _nSmall_ small step mutations

            ' Sample the standard normal distribution $\VEC{N}(0, 1)$

            Dim normalSample As Single = Math.Sqrt(2) * ErfInv(2 * CSng(m_Rng.NextDouble()) - 1)
            ' Redraws while the inverse-error-function transform gives NaN or infinity, as it can
            ' at the ends of its range.
            Do While Single.IsNaN(normalSample) Or Single.IsInfinity(normalSample)
                normalSample = Math.Sqrt(2) * ErfInv(2 * CSng(m_Rng.NextDouble()) - 1)
            Loop

            ' Compute the effective standard deviation and apply perturbation to
            ' $\VEC{X}_i$
            Dim effSigma As Single = sigma * CSng(Math.Sqrt(nSmall))
            Xi.value += normalSample * effSigma
            ' Subtracting the floor wraps into [0,1): 1.03 becomes 0.03 and -0.02 becomes 0.98.
            Xi.value -= CSng(Math.Floor(Xi.value))
        End If
        ' Update last modification for $\VEC{X}_i$
        Xi.lastModificationIteration = currentIteration
        ' PrimarySample is a structure, so the modified copy must be written back into X.
        X(index) = Xi
    End Sub
    Public Sub Reject()
        ' Only coordinates changed in this iteration carry its stamp, so only they are restored.
        For i As Integer = 0 To X.Count - 1
            Dim Xi As PrimarySample = X(i)
            If Xi.lastModificationIteration = currentIteration Then
                Xi.Restore()
                X(i) = Xi
            End If
        Next
        ' Update _MLTSampler::currentIteration_ to invalidate self samples
        currentIteration -= 1
    End Sub
    Public Sub StartStream(ByVal index As Integer)
        streamIndex = index
        sampleIndex = 0
    End Sub
    ''' <summary>
    ''' Interleaves streams: indices of one stream are congruent to streamIndex modulo streamCount,
    ''' so streams below streamCount never share an index.
    ''' </summary>
    Public Function GetNextIndex() As Integer
        ' we use streams for this sampler. 
        ' returns sequence: STREAM #3:    3,12,21,30...
        ' for streamCount = 9
        Dim r As Integer = streamIndex + streamCount * sampleIndex
        sampleIndex += 1
        Return r
    End Function
    Public samplesPerPixel As Integer
    Private X() As PrimarySample
    ''' <summary>
    ''' Stamp written into each coordinate by EnsureReady; Reject lowers it again.
    ''' </summary>
    Private currentIteration As Integer
    Private largeStep As Boolean
    Private lastLargeStepIteration As Integer
    Private streamIndex As Integer, sampleIndex As Integer
    Private sigma As Single, largeStepProbability As Single
    Private streamCount As Integer
    Private m_Rng As Random

    Public Sub StartPixel(ByVal p As Point2D)
        currentPixel = p
        currentPixelSampleIndex = 0
        array1DOffset = 0
        array2DOffset = 0
    End Sub
    ''' <summary>
    ''' Resets the array cursors for the new sample and reports whether the pixel still has samples
    ''' left.
    ''' </summary>
    Public Function StartNextSample() As Boolean
        array1DOffset = 0
        array2DOffset = 0
        currentPixelSampleIndex += 1
        Return currentPixelSampleIndex < samplesPerPixel
    End Function
    ''' <summary>
    ''' Jumps straight to a given sample of the pixel with fresh array cursors.
    ''' </summary>
    Public Function SetSampleNumber(ByVal sampleNum As Integer) As Boolean
        ' SetSampleNumber (win only)
        array1DOffset = 0
        array2DOffset = 0
        currentPixelSampleIndex = sampleNum
        Return currentPixelSampleIndex < samplesPerPixel
    End Function
    ''' <summary>
    ''' Grows both lists by one entry; the new array has n * samplesPerPixel + 1 slots, since VB
    ''' array bounds are inclusive.
    ''' </summary>
    Public Sub Request1DArray(ByVal n As Integer)
        ReDim Preserve samples1DArraySizes(samples1DArraySizes.Count)
        samples1DArraySizes(samples1DArraySizes.Count - 1) = n
        ReDim Preserve sampleArray1D(sampleArray1D.Count)
        sampleArray1D(sampleArray1D.Count - 1) = New Single(n * samplesPerPixel) {}
    End Sub
    Public Sub Request2DArray(ByVal n As Integer)
        ReDim Preserve samples2DArraySizes(samples2DArraySizes.Count)
        samples2DArraySizes(samples2DArraySizes.Count - 1) = n
        ReDim Preserve sampleArray2D(sampleArray2D.Count)
        sampleArray2D(sampleArray2D.Count - 1) = New Point2D(n * samplesPerPixel) {}
    End Sub
    ''' <summary>
    ''' Each call reads the next requested array in order at offset currentPixelSampleIndex * n;
    ''' once every array is read it returns 0.
    ''' </summary>
    Public Function Get1DArray(ByVal n As Integer) As Single
        If array1DOffset = sampleArray1D.Count Then
            Return 0
        End If
        Dim ret As Single = sampleArray1D(array1DOffset)(currentPixelSampleIndex * n)
        array1DOffset += 1
        Return ret
    End Function
    Public Function Get2DArray(ByVal n As Integer) As Point2D
        ' Past the last requested 2D array, Nothing is returned instead of reading out of range.
        If array2DOffset = sampleArray2D.Count Then
            Return Nothing
        End If
        Dim ret As Point2D = sampleArray2D(array2DOffset)(currentPixelSampleIndex * n)
        array2DOffset += 1
        Return ret
    End Function
    Private currentPixel As Point2D
    Private currentPixelSampleIndex As Integer
    ''' <summary>
    ''' Start as empty arrays so Count and ReDim Preserve work on the first request.
    ''' </summary>
    Private samples1DArraySizes() As Integer = New Integer() {}, samples2DArraySizes() As Integer = New Integer() {}
    Private sampleArray1D()() As Single = New Single()() {}, sampleArray2D()() As Point2D = New Point2D()() {}
    Private array1DOffset As Integer, array2DOffset As Integer

End Class
