''' <summary>
''' Holds random sample records for a Metropolis-style sampler and updates them lazily when they are
''' read. The cursor i walks through values, and for each slot value compares its modify counter
''' with time: a new slot gets LargeStep data, and an old slot gets SmallStep calls until its
''' counter reaches time. next builds a copy whose counters are all 0 and whose time is higher, so
''' its reads return neighbours of this instance's records. BackSteps moves the cursor back and
''' lowers the counters.
''' </summary>
Public Class MetroSampler6
    Inherits Sampler

    'Propperies
    Protected values() As SampleType
    Protected modify() As Integer
    Public time As Integer
    Public i As Integer

    'Constructores
    Public Sub New()
        time = 0
        values = {}
        modify = {}
    End Sub
    ''' <summary>
    ''' The zeroed modify array marks every copied slot as needing mutation, and i = -1 makes the
    ''' next valueNext read slot 0.
    ''' </summary>
    Public Sub New(MS As MetroSampler6)
        time = 1
        Dim length As Integer = MS.values.Length
        ReDim values(length - 1)
        MS.values.ToArray.CopyTo(values, 0)
        ReDim modify(length - 1)
        i = -1
    End Sub

    'Funtions
    Public Function getValue(index As Integer) As SampleType
        Return values(index)
    End Function

    Structure SampleType
        Public BSDF As PointF2D
        Public Direct As PointF2D
        Public RR As Single
        Public Light As Single
        ''' <summary>
        ''' Any SType other than Screen leaves every field at its default.
        ''' </summary>
        Public Sub New(SType As SampleEnum, Value As Single, Optional Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Screen = New PointF2D(Value, Value2)
            End Select
        End Sub

        Public Screen As PointF2D

        Public Sub LargeStep()
            BSDF = New PointF2D(RandUnit, RandUnit)
            Direct = New PointF2D(RandUnit, RandUnit)
            Screen = New PointF2D(RandUnit, RandUnit)
            RR = RandUnit()
            Light = RandUnit()
        End Sub

        ''' <summary>
        ''' Each of the eight scalars gets its own independent mutate call.
        ''' </summary>
        Public Sub SmallStep()
            BSDF = New PointF2D(mutate(BSDF.X), mutate(BSDF.Y))
            Direct = New PointF2D(mutate(Direct.X), mutate(Direct.Y))
            Screen = New PointF2D(mutate(Screen.X), mutate(Screen.Y))
            RR = mutate(RR)
            Light = mutate(Light)
        End Sub
    End Structure
    Public Enum SampleEnum
        None
        Screen
        BSDF
        RR
        Direct
        Light
    End Enum
    ''' <summary>
    ''' s1 lies between 1/1024 (draw 1) and 0.0625 (draw 0), spread evenly on a log scale. Results
    ''' wrap into the unit interval, so 0.99 + 0.03 returns 0.02.
    ''' </summary>
    Public Shared Function mutate(ByVal x As Single) As Single
        'Small step mutation

        '      3     5     7     9    11    13    15    17    19    21    23    25    27    29    31
        ' ...|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|---...
        '        \__x1___/  \___x2____/  \_____x3______/
        '


        Dim s1 As Single = 0.0625 * Math.Exp(-Math.Log(64) * RandUnit)

        'Normalen Mutation
        If RandUnit() < 0.5 Then
            Dim x1 As Single = x + s1
            If x1 > 1.0F Then
                Return x1 - 1.0F
            Else
                Return x1
            End If
        Else
            Dim x1 As Single = x - s1
            If x1 < 0.0F Then
                Return x1 + 1.0F
            Else
                Return x1
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns 0, since Nothing converts to 0 for Single.
    ''' </summary>
    Public Overrides Function valueNext(rayType As Ray.RayType) As Single
        Return Nothing
    End Function
    Public Overloads Function valueNext() As SampleType
        i += 1
        Return value(i)
    End Function
    ''' <summary>
    ''' value runs first so the slot exists and is up to date; the record assigned here then stays
    ''' unchanged for the rest of this time.
    ''' </summary>
    Public Sub setValues(index As Integer, value As SampleType)
        Me.value(index)
        values(index) = value
    End Sub

    Function value(index As Integer) As SampleType
        i = index
        Try
            ' Growing from length 2 to index 4 gives slots 2, 3 and 4 fresh random data, each
            ' marked with the current time.
            If i >= values.Length Then
                Dim Start As Integer = values.Length
                Dim Ende As Integer = i + 1
                ReDim Preserve values(Ende - 1)
                ReDim Preserve modify(Ende - 1)
                For NeueWerte As Integer = Start To Ende - 1
                    values(NeueWerte).LargeStep()
                    modify(NeueWerte) = time
                Next
            End If

            ' Applies one SmallStep per missing generation; a counter of 0 with time 3 means three
            ' steps.
            While modify(i) < time
                values(i).SmallStep()
                modify(i) += 1
            End While

            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    Sub BackSteps(Optional Steps As Integer = -1)
        ' With no argument, every slot read so far is rewound.
        If Steps = -1 Then Steps = i + 1
        If i = Steps - 1 Then
            If time > 0 Then
                time -= 1
                For x As Integer = 0 To i
                    modify(x) -= 1
                Next
                i = -1
            Else

                ReDim Preserve modify(-1)
                ReDim Preserve values(-1)
                i = -1
            End If
        Else
            ' A partial rewind from i = 6 with Steps = 3 touches slots 6, 5 and 4 and leaves i =
            ' 3.
            For x As Integer = 0 To Steps - 1
                If modify(i - x) = 0 Then
                    ReDim Preserve modify(i - x - 1)
                    ReDim Preserve values(i - x - 1)
                Else
                    modify(i - x) -= 1
                End If
            Next
            i -= Steps
        End If

    End Sub
    ''' <summary>
    ''' With time 0 here the copy has time 1, so each slot read from it gets exactly one SmallStep.
    ''' </summary>
    Function [next]() As MetroSampler6
        Dim tmp As New MetroSampler6(Me)
        tmp.time = time + 1
        Return tmp
    End Function

    ReadOnly Property ValuesLenth As Integer
        Get
            Return values.Length
        End Get
    End Property


End Class
