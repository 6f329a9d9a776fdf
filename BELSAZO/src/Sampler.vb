' Four samplers keep, for each index along a path, a SampleType of random numbers (BSDF and Direct
' pairs, RR and Light scalars, and a screen point) that LargeStep draws fresh and SmallStep
' nudges. In the first three classes each entry carries a modify count, and value(index) creates
' missing entries with LargeStep and then applies SmallStep until that count reaches the sampler's
' time. next(False) copies a sampler and raises time so reads mutate the copied entries,
' next(True) empties the copy so entries are redrawn, and BackSteps winds counts or the filled
' length back. MetroSampler5b instead grows its arrays on demand and keeps a one-level copy of
' earlier values that RestoreState rolls back to and ClearStack commits.
Imports System.Math

''' <summary>
''' LargeStep never touches Screen here, so the screen point changes only through SmallStep,
''' wrapping within Left to Right+1 and Top to Down+1.
''' </summary>
Public Class MetroSampler5e
    Inherits Sampler

    ''' <summary>
    ''' Only the Screen member selects anything in the SampleType constructor; the other members
    ''' leave the new structure at its defaults.
    ''' </summary>
    Public Enum SampleEnum
        None
        Screen
        BSDF
        RR
        Direct
        Light
    End Enum

    ''' <summary>
    ''' The BSDF, Direct, RR and Light fields are mutated with wrap-around on the unit interval,
    ''' while Screen is kept in the ClipArea's own coordinates.
    ''' </summary>
    Public Structure SampleType
        Public BSDF As PointF2D
        Public Direct As PointF2D
        Public RR As Single
        Public Light As Single
        Public Screen As PointF2D

        Public Sub New(ByVal SType As SampleEnum, ByVal Value As Single, Optional Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
                Case Else
            End Select
        End Sub

        ''' <summary>
        ''' The ClipArea argument is not read, so Screen keeps whatever value it already had.
        ''' </summary>
        Public Sub LargeStep(ByVal v_Screen As ClipArea)
            BSDF = New PointF2D(RandUnit(), RandUnit())
            Direct = New PointF2D(RandUnit(), RandUnit())
            RR = RandUnit()
            Light = RandUnit()
        End Sub

        Public Sub SmallStep(ByVal v_Screen As ClipArea, ByVal v_ScreenRange As Single)
            BSDF = New PointF2D(Mutate(BSDF.X), Mutate(BSDF.Y))
            Direct = New PointF2D(Mutate(Direct.X), Mutate(Direct.Y))
            ' Passing Right+1 and Down+1 as upper bounds means a coordinate wraps only once it
            ' reaches one past the right or bottom edge; the largest step is the sampler's
            ' ScreenRange.
            Screen = New PointF2D(MutateScaled(Screen.X, v_Screen.Left, v_Screen.Right + 1, v_ScreenRange), MutateScaled(Screen.Y, v_Screen.Top, v_Screen.Down + 1, v_ScreenRange))
            RR = Mutate(RR)
            Light = Mutate(Light)
        End Sub
    End Structure

    ''' <summary>
    ''' Entries at or beyond size are stale and are overwritten by LargeStep when read through
    ''' value.
    ''' </summary>
    Protected values As SampleType()
    ''' <summary>
    ''' For each entry, the time it was last brought up to; value applies SmallStep until this
    ''' equals time.
    ''' </summary>
    Protected modify As Integer()
    Public time As Integer
    ''' <summary>
    ''' Index of the latest read; valueNext pre-increments it, so -1 makes the next read index 0.
    ''' </summary>
    Public i As Integer
    ''' <summary>
    ''' Count of initialized leading entries; both constructors replace the -1.
    ''' </summary>
    Public size As Integer = -1
    Public MaxLength As Integer
    Public Screen As ClipArea
    Public ScreenRange As Single

    ''' <summary>
    ''' Both arrays get MaxLength+2 slots (indices 0 to MaxLength+1), which bounds every index value
    ''' can be given.
    ''' </summary>
    Public Sub New(ByVal v_MaxLength As Integer, ByVal v_Screen As ClipArea)
        time = 0
        MaxLength = v_MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        size = 0

        Screen = v_Screen
        ' For Left 0, Right 639, Top 0, Down 479 this is (639 + 479) / 32 = 34.9375 units.
        ScreenRange = (Screen.Right - Screen.Left + Screen.Down - Screen.Top) / 32
    End Sub

    ''' <summary>
    ''' Copies entries and size but not the modify counts, which start at zero, so with time 1 each
    ''' inherited entry gets one SmallStep on first read unless next changes time or size; i = -1
    ''' restarts valueNext at index 0.
    ''' </summary>
    Public Sub New(ByVal MS As MetroSampler5e)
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

    ''' <summary>
    ''' Unlike value, this neither creates nor mutates, so an index at or past size returns whatever
    ''' that slot last held.
    ''' </summary>
    Public Function getValue(ByVal index As Integer) As SampleType
        Return values(index)
    End Function

    ''' <summary>
    ''' The step s1 = 0.0625 * 64^-u runs from 0.0625 at u = 0 down to 0.0625/64, about 0.00098, at
    ''' u = 1; it is added or subtracted with equal odds and wrapped once, so x = 0.98 moved up by
    ''' 0.05 gives 1.03, returned as 0.03.
    ''' </summary>
    Public Shared Function mutate(ByVal x As Single) As Single
        Dim s1 = CSng(0.0625 * Exp(-Log(64.0) * RandUnit()))
        Dim s2 As Single
        If RandUnit() < 0.5 Then
            s2 = x + s1
            Return If(s2 > 1.0, s2 - 1.0, s2)
        Else
            s2 = x - s1
            Return If(s2 < 0.0, s2 + 1.0, s2)
        End If
    End Function

    ''' <summary>
    ''' The constants sum to 32 and 0.9696... is 32/33, so at u = 0.5 dx = range*33/32 - range/32 =
    ''' range, and at u = 0 or 1 dx = 0; u below 0.5 moves up, otherwise down, and a result past
    ''' maxi or below mini wraps once to the other end.
    ''' </summary>
    Public Shared Function MutateScaled(ByVal x As Single, ByVal mini As Single, ByVal maxi As Single, ByVal range As Single) As Single
        Dim u = RandUnit()
        Dim dx As Single = range / (0.9696969696969697 + 31.03030303030303 * Abs(2.0 * u - 1.0)) - range / 32
        If u < 0.5 Then
            Dim x1 = x + dx
            ' With mini 0, maxi 100, range 10 and u = 0.25, dx is about 10/16.48 - 0.3125 = 0.294,
            ' so x = 99.9 becomes 100.194 and is returned as 0.194.
            Return If(x1 < maxi, x1, x1 - maxi + mini)
        Else
            Dim x2 = x - dx
            Return If(x2 < mini, x2 - mini + maxi, x2)
        End If
    End Function

    Public Overrides Function valueNext(ByVal rayType As Ray.RayType) As Single

    End Function

    ''' <summary>
    ''' Sequential read: moves to the next index and returns it brought up to time.
    ''' </summary>
    Public Overloads Function valueNext() As SampleType
        i += 1
        Return value(i)
    End Function

    ''' <summary>
    ''' Calling value first extends size past index and stamps modify(index) with time, so a later
    ''' read at the same time does not mutate the stored sample; it also moves i to index.
    ''' </summary>
    Public Sub setValues(ByVal index As Integer, ByVal value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub

    ''' <summary>
    ''' Any gap from size up to index is filled with LargeStep entries stamped with the current
    ''' time, so every index below size is initialized; an older entry then gets one SmallStep per
    ''' missing time unit (modify 0 with time 2 means two calls). An index past MaxLength+1 raises
    ''' an out-of-range exception, which the Catch throws again.
    ''' </summary>
    Public Function value(ByVal index As Integer) As SampleType
        i = index
        Try
            If i >= size Then
                Dim v = size
                size = i + 1
                For k = v To size - 1
                    values(k).LargeStep(Screen)
                    modify(k) = time
                Next
            End If
            While modify(i) < time
                values(i).SmallStep(Screen, ScreenRange)
                modify(i) += 1
            End While
            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Steps defaults to every index read so far and must not exceed i+1; when it covers them all,
    ''' the sampler drops back one time unit, or at time 0 is emptied so every index is redrawn.
    ''' </summary>
    Public Sub BackSteps(Optional ByVal Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        If i = Steps - 1 Then
            If time > 0 Then
                time -= 1
                For j = 0 To i
                    modify(j) -= 1
                Next
            Else
                size = 0
                i = -1
            End If
        Else
            ' Walks the last Steps indices down from i: an entry at count 0 cuts size to its index
            ' so it is redrawn, and any other entry loses one count; with i = 5 and Steps = 2,
            ' indices 5 and 4 are handled and i ends at 3.
            For j = 0 To Steps - 1
                If modify(i - j) = 0 Then
                    size = i - j
                Else
                    modify(i - j) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub

    ''' <summary>
    ''' Large keeps the copy's time at 1 and sets size 0, so every read redraws with LargeStep;
    ''' otherwise time becomes this time plus one, and since the copied counts are zero, an
    ''' inherited entry receives that many SmallStep calls on first read.
    ''' </summary>
    Public Function [next](ByVal Large As Boolean) As MetroSampler5e
        [next] = New MetroSampler5e(Me)
        If Large Then
            [next].size = 0
        Else
            [next].time = time + 1
        End If
    End Function
End Class

''' <summary>
''' Like MetroSampler5e, except that LargeStep draws Screen uniformly over the clip area and
''' SmallStep wraps at Right and Down; both skip Screen when Right is not positive.
''' </summary>
Public Class MetroSampler6c
    Inherits Sampler

    Public Enum SampleEnum
        None
        Screen
        BSDF
        RR
        Direct
        Light
    End Enum

    Public Structure SampleType
        Public BSDF As PointF2D
        Public Direct As PointF2D
        Public RR As Single
        Public Light As Single
        Public Screen As PointF2D

        Public Sub New(ByVal SType As SampleEnum, ByVal Value As Single, Optional Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
                Case Else
            End Select
        End Sub

        Public Sub LargeStep(ByVal v_Screen As ClipArea)
            BSDF = New PointF2D(RandUnit(), RandUnit())
            Direct = New PointF2D(RandUnit(), RandUnit())
            ' A ClipArea whose Right is zero or negative turns off screen sampling, so Screen
            ' keeps its earlier value.
            If v_Screen.Right > 0 Then
                Screen = New PointF2D(v_Screen.Left + RandUnit() * (v_Screen.Right - v_Screen.Left), v_Screen.Top + RandUnit() * (v_Screen.Down - v_Screen.Top))
            End If
            RR = RandUnit()
            Light = RandUnit()
        End Sub

        Public Sub SmallStep(ByVal v_Screen As ClipArea, ByVal v_ScreenRange As Single)
            BSDF = New PointF2D(Mutate(BSDF.X), Mutate(BSDF.Y))
            Direct = New PointF2D(Mutate(Direct.X), Mutate(Direct.Y))
            If v_Screen.Right > 0 Then
                ' The wrap bounds here are Right and Down themselves, not one past them as in
                ' MetroSampler5e.
                Screen = New PointF2D(MutateScaled(Screen.X, v_Screen.Left, v_Screen.Right, v_ScreenRange), MutateScaled(Screen.Y, v_Screen.Top, v_Screen.Down, v_ScreenRange))
            End If
            RR = Mutate(RR)
            Light = Mutate(Light)
        End Sub
    End Structure

    Protected values As SampleType()
    Protected modify As Integer()
    Public time As Integer
    Public i As Integer
    Public size As Integer = -1
    Public MaxLength As Integer
    Public Screen As ClipArea
    Public ScreenRange As Single

    Public Sub New(ByVal v_MaxLength As Integer, ByVal v_Screen As ClipArea)
        time = 0
        MaxLength = v_MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        size = 0

        Screen = v_Screen
        ScreenRange = (Screen.Right - Screen.Left + Screen.Down - Screen.Top) / 32
    End Sub

    Public Sub New(ByVal MS As MetroSampler6c)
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

    Public Shared Function mutate(ByVal x As Single) As Single
        Dim s1 = CSng(0.0625 * Exp(-Log(64.0) * RandUnit()))
        Dim s2 As Single
        If RandUnit() < 0.5 Then
            s2 = x + s1
            Return If(s2 > 1.0, s2 - 1.0, s2)
        Else
            s2 = x - s1
            Return If(s2 < 0.0, s2 + 1.0, s2)
        End If
    End Function

    Public Shared Function MutateScaled(ByVal x As Single, ByVal mini As Single, ByVal maxi As Single, ByVal range As Single) As Single
        Dim u = RandUnit()
        Dim dx As Single = range / (0.9696969696969697 + 31.03030303030303 * Abs(2.0 * u - 1.0)) - range / 32
        If u < 0.5 Then
            Dim x1 = x + dx
            Return If(x1 < maxi, x1, x1 - maxi + mini)
        Else
            Dim x2 = x - dx
            Return If(x2 < mini, x2 - mini + maxi, x2)
        End If
    End Function

    Public Overrides Function valueNext(ByVal rayType As Ray.RayType) As Single

    End Function

    Public Overloads Function valueNext() As SampleType
        i += 1
        Return value(i)
    End Function

    Public Sub setValues(ByVal index As Integer, ByVal value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub

    ''' <summary>
    ''' Same lazy fill and catch-up as MetroSampler5e.value, with the same MaxLength+1 index limit.
    ''' </summary>
    Public Function value(ByVal index As Integer) As SampleType
        i = index
        Try
            If i >= size Then
                Dim v = size
                size = i + 1
                For k = v To size - 1
                    values(k).LargeStep(Screen)
                    modify(k) = time
                Next
            End If
            While modify(i) < time
                values(i).SmallStep(Screen, ScreenRange)
                modify(i) += 1
            End While
            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    Public Sub BackSteps(Optional ByVal Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        If i = Steps - 1 Then
            If time > 0 Then
                time -= 1
                For j = 0 To i
                    modify(j) -= 1
                Next
            Else
                size = 0
                i = -1
            End If
        Else
            For j = 0 To Steps - 1
                If modify(i - j) = 0 Then
                    size = i - j
                Else
                    modify(i - j) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub

    ''' <summary>
    ''' As in MetroSampler5e, a large step empties the copy and a small step sets time to this time
    ''' plus one.
    ''' </summary>
    Public Function [next](ByVal Large As Boolean) As MetroSampler6c
        [next] = New MetroSampler6c(Me)
        If Large Then
            [next].size = 0
        Else
            [next].time = time + 1
        End If
    End Function
End Class

''' <summary>
''' Same as MetroSampler6c without the Right check: Screen is always drawn uniformly inside the clip
''' area and wrapped at Right and Down.
''' </summary>
Public Class MetroSampler5c
    Inherits Sampler

    Public Enum SampleEnum
        None
        Screen
        BSDF
        RR
        Direct
        Light
    End Enum

    Public Structure SampleType
        Public BSDF As PointF2D
        Public Direct As PointF2D
        Public RR As Single
        Public Light As Single
        Public Screen As PointF2D

        Public Sub New(ByVal SType As SampleEnum, ByVal Value As Single, Optional Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
                Case Else
            End Select
        End Sub

        Public Sub LargeStep(ByVal v_Screen As ClipArea)
            BSDF = New PointF2D(RandUnit(), RandUnit())
            Direct = New PointF2D(RandUnit(), RandUnit())
            ' Width and height come from Right - Left and Down - Top, so each coordinate lands
            ' between those edges.
            Screen = New PointF2D(v_Screen.Left + RandUnit() * (v_Screen.Right - v_Screen.Left), v_Screen.Top + RandUnit() * (v_Screen.Down - v_Screen.Top))
            RR = RandUnit()
            Light = RandUnit()
        End Sub

        Public Sub SmallStep(ByVal v_Screen As ClipArea, ByVal v_ScreenRange As Single)
            BSDF = New PointF2D(Mutate(BSDF.X), Mutate(BSDF.Y))
            Direct = New PointF2D(Mutate(Direct.X), Mutate(Direct.Y))
            Screen = New PointF2D(MutateScaled(Screen.X, v_Screen.Left, v_Screen.Right, v_ScreenRange), MutateScaled(Screen.Y, v_Screen.Top, v_Screen.Down, v_ScreenRange))
            RR = Mutate(RR)
            Light = Mutate(Light)
        End Sub
    End Structure

    Protected values As SampleType()
    Protected modify As Integer()
    Public time As Integer
    Public i As Integer
    Public size As Integer = -1
    Public MaxLength As Integer
    Public Screen As ClipArea
    Public ScreenRange As Single

    Public Sub New(ByVal v_MaxLength As Integer, ByVal v_Screen As ClipArea)
        time = 0
        MaxLength = v_MaxLength
        ReDim values(MaxLength + 1)
        ReDim modify(MaxLength + 1)
        size = 0

        Screen = v_Screen
        ScreenRange = (Screen.Right - Screen.Left + Screen.Down - Screen.Top) / 32
    End Sub

    Public Sub New(ByVal MS As MetroSampler5c)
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

    Public Shared Function mutate(ByVal x As Single) As Single
        Dim s1 = CSng(0.0625 * Exp(-Log(64.0) * RandUnit()))
        Dim s2 As Single
        If RandUnit() < 0.5 Then
            s2 = x + s1
            Return If(s2 > 1.0, s2 - 1.0, s2)
        Else
            s2 = x - s1
            Return If(s2 < 0.0, s2 + 1.0, s2)
        End If
    End Function

    Public Shared Function MutateScaled(ByVal x As Single, ByVal mini As Single, ByVal maxi As Single, ByVal range As Single) As Single
        Dim u = RandUnit()
        Dim dx As Single = range / (0.9696969696969697 + 31.03030303030303 * Abs(2.0 * u - 1.0)) - range / 32
        If u < 0.5 Then
            Dim x1 = x + dx
            Return If(x1 < maxi, x1, x1 - maxi + mini)
        Else
            Dim x2 = x - dx
            Return If(x2 < mini, x2 - mini + maxi, x2)
        End If
    End Function

    Public Overrides Function valueNext(ByVal rayType As Ray.RayType) As Single

    End Function

    Public Overloads Function valueNext() As SampleType
        i += 1
        Return value(i)
    End Function

    Public Sub setValues(ByVal index As Integer, ByVal value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub

    ''' <summary>
    ''' Same fill and catch-up rules as MetroSampler5e.value.
    ''' </summary>
    Public Function value(ByVal index As Integer) As SampleType
        i = index
        Try
            If i >= size Then
                Dim v = size
                size = i + 1
                For k = v To size - 1
                    values(k).LargeStep(Screen)
                    modify(k) = time
                Next
            End If
            While modify(i) < time
                values(i).SmallStep(Screen, ScreenRange)
                modify(i) += 1
            End While
            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    Public Sub BackSteps(Optional ByVal Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        If i = Steps - 1 Then
            If time > 0 Then
                time -= 1
                For j = 0 To i
                    modify(j) -= 1
                Next
            Else
                size = 0
                i = -1
            End If
        Else
            For j = 0 To Steps - 1
                If modify(i - j) = 0 Then
                    size = i - j
                Else
                    modify(i - j) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub

    ''' <summary>
    ''' A large step empties the copy; otherwise time becomes this time plus one.
    ''' </summary>
    Public Function [next](ByVal Large As Boolean) As MetroSampler5c
        [next] = New MetroSampler5c(Me)
        If Large Then
            [next].size = 0
        Else
            [next].time = time + 1
        End If
    End Function
End Class

''' <summary>
''' Has no screen bounds, size field or length limit: arrays grow with ReDim Preserve, Screen is a
''' unit-square pair mutated like the other fields, and the old arrays hold a one-level undo copy.
''' </summary>
Public Class MetroSampler5b
    Inherits Sampler

    Public Enum SampleEnum
        None
        Screen
        BSDF
        RR
        Direct
        Light
    End Enum

    Public Structure SampleType
        Public BSDF As PointF2D
        Public Direct As PointF2D
        Public RR As Single
        Public Light As Single
        Public Screen As PointF2D


        Public Sub New(ByVal SType As SampleEnum, ByVal Value As Single, Optional Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
                Case Else
            End Select
        End Sub

        Public Sub LargeStep()
            BSDF = New PointF2D(RandUnit(), RandUnit())
            Direct = New PointF2D(RandUnit(), RandUnit())
            Screen = New PointF2D(RandUnit(), RandUnit())
            RR = RandUnit()
            Light = RandUnit()
        End Sub

        Public Sub SmallStep()
            BSDF = New PointF2D(Mutate(BSDF.X), Mutate(BSDF.Y))
            Direct = New PointF2D(Mutate(Direct.X), Mutate(Direct.Y))
            Screen = New PointF2D(Mutate(Screen.X), Mutate(Screen.Y))
            RR = Mutate(RR)
            Light = Mutate(Light)
        End Sub
    End Structure

    ''' <summary>
    ''' When True, an out-of-date entry is redrawn outright on read; when False it is caught up by
    ''' small steps.
    ''' </summary>
    Public Large_Step As Boolean = True
    ''' <summary>
    ''' Entries stamped below this time are redrawn before small steps; -1 sets no cutoff.
    ''' </summary>
    Public Large_Step_time As Integer = -1
    ''' <summary>
    ''' Each entry and count as they stood before value last changed them, read back by
    ''' RestoreState.
    ''' </summary>
    Protected oldvalues As SampleType()
    Protected oldmodify As Integer()
    Protected values As SampleType()
    Protected modify As Integer()
    Public time As Integer = 0
    Public i As Integer

    ''' <summary>
    ''' Starts with zero-length arrays; value grows them on first read.
    ''' </summary>
    Public Sub New()

        ReDim values(-1)
        ReDim modify(-1)

        ReDim oldvalues(-1)
        ReDim oldmodify(-1)
    End Sub

    Public Function getValue(ByVal index As Integer) As SampleType
        Return values(index)
    End Function

    Public Shared Function mutate(ByVal x As Single) As Single
        Dim s1 = CSng(0.0625 * Exp(-Log(64.0) * RandUnit()))
        Dim s2 As Single
        If RandUnit() < 0.5 Then
            s2 = x + s1
            Return If(s2 > 1.0, s2 - 1.0, s2)
        Else
            s2 = x - s1
            Return If(s2 < 0.0, s2 + 1.0, s2)
        End If
    End Function

    Public Overrides Function valueNext(ByVal rayType As Ray.RayType) As Single

    End Function

    Public Overloads Function valueNext() As SampleType
        i += 1
        Return value(i)
    End Function

    Public Sub setValues(ByVal index As Integer, ByVal value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub

    Public Function value(ByVal index As Integer) As SampleType
        i = index
        ' Growing all four arrays to i+1 elements keeps them parallel; each new entry is drawn at
        ' the current time and copied into the old arrays, so a restore keeps it.
        If i >= values.Length Then
            Dim v = values.Length
            ReDim Preserve values(i + 1 - 1)
            ReDim Preserve modify(i + 1 - 1)
            ReDim Preserve oldvalues(i + 1 - 1)
            ReDim Preserve oldmodify(i + 1 - 1)
            For k = v To i + 1 - 1
                modify(k) = time
                values(k).LargeStep()
                oldvalues(k) = values(k)
                oldmodify(k) = modify(k)
            Next
        End If
        ' Small-step example: modify 2, time 5, Large_Step_time 3 gives a LargeStep stamped 3, one
        ' SmallStep to 4, the state at 4 saved as old, then a final SmallStep to 5.
        If modify(i) < time Then
            If Large_Step Then
                ' The entry is saved before the redraw so RestoreState can undo it.
                oldvalues(i) = values(i)
                oldmodify(i) = modify(i)
                modify(i) = time
                values(i).LargeStep()
            Else
                If modify(i) < Large_Step_time Then
                    modify(i) = Large_Step_time
                    values(i).LargeStep()
                End If
                While modify(i) < time - 1
                    values(i).SmallStep()
                    modify(i) += 1
                End While
                ' Saving just before the last SmallStep leaves the old copy one mutation behind
                ' the current entry.
                oldvalues(i) = values(i)
                oldmodify(i) = modify(i)
                values(i).SmallStep()
                modify(i) += 1
            End If
        End If
        Return values(i)
    End Function

    ''' <summary>
    ''' After this, RestoreState changes nothing until value alters an entry.
    ''' </summary>
    Public Sub ClearStack()
        For k = 0 To values.Length - 1
            oldvalues(k) = values(k)
            oldmodify(k) = modify(k)
        Next
    End Sub

    ''' <summary>
    ''' Covers only values.Length entries, so after BackSteps shortens values just that prefix is
    ''' restored.
    ''' </summary>
    Public Sub RestoreState()
        For k = 0 To values.Length - 1
            values(k) = oldvalues(k)
            modify(k) = oldmodify(k)
        Next
    End Sub

    ''' <summary>
    ''' Same rules as the other BackSteps, except that a count of 0 truncates values and modify with
    ''' ReDim Preserve instead of lowering a size field; the old arrays keep their length.
    ''' </summary>
    Public Sub BackSteps(Optional ByVal Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        If i = Steps - 1 Then
            If time > 0 Then
                time -= 1
                For j = 0 To i
                    modify(j) -= 1
                Next
            Else
                ReDim Preserve modify(-1)
                ReDim Preserve values(-1)
                i = -1
            End If
        Else
            For j = 0 To Steps - 1
                If modify(i - j) = 0 Then
                    ReDim Preserve modify(i - j - 1)
                    ReDim Preserve values(i - j - 1)
                Else
                    modify(i - j) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub

    ''' <summary>
    ''' Number of entries now held, which grows through value and shrinks through BackSteps.
    ''' </summary>
    Public ReadOnly Property ValuesLenth As Integer
        Get
            Return values.Length
        End Get
    End Property
End Class
