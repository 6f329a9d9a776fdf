''' <summary>
''' This uses the same lazy scheme as MetroSample, but each slot holds a whole SampleType. The
''' arrays have a fixed length of MaxLength + 2, and size counts the slots in use.
''' </summary>
Public Class MetroSampler6f
    Inherits Sampler

#Region "Declarations"
    Protected values() As SampleType
    Protected modify() As Integer
    Public time As Integer
    Public i As Integer
    Public size As Integer = -1
    Public MaxLength As Integer
    ' New
    Public Screen As ClipArea
    Public ScreenRange As Single
#End Region

#Region "New / Init"
    Public Sub New(v_MaxLength As Integer, v_Screen As ClipArea)
        time = 0
        MaxLength = v_MaxLength
        ReDim values(MaxLength + 1), modify(MaxLength + 1)
        size = 0
        Screen = v_Screen
        ' Screen moves scale with the clip size: Right-Left = 639 and Down-Top = 479 give (639 +
        ' 479) / 32 = 34.9375.
        ScreenRange = (Screen.Right - Screen.Left + Screen.Down - Screen.Top) / 32.0F
    End Sub
    Public Sub New(MS As MetroSampler6f)
        ' modify is copied while time is one above MS.time, so each copied value is small-stepped
        ' once on its first read.
        time = MS.time + 1
        size = MS.size
        MaxLength = MS.MaxLength
        ReDim values(MaxLength + 1), modify(MaxLength + 1)
        Screen = MS.Screen
        ScreenRange = MS.ScreenRange
        MS.values.ToArray.CopyTo(values, 0)
        MS.modify.CopyTo(modify, 0)
        ' Starting at -1 lets the first valueNext read index 0.
        i = -1
    End Sub
#End Region

#Region "Get / Set"
    Public Function getValue(index As Integer) As SampleType
        Return values(index)
    End Function
    Public Shared Function mutate(x As Single) As Single
        'returns a random value
        'takes an old random value and returns a randomly mutated new one
        Dim r1, tmp As Single

        'size adaptation
        'this also fixes the % of such big samples
        tmp = Math.Exp(-Math.Log(64.0F) * RandUnit()) / 16.0F

        r1 = RandUnit() 'random between 0 and 1

        If (r1 < 0.5F) Then
            tmp += x
            Return If(tmp > 1.0F, tmp - 1.0F, tmp)
        Else
            tmp = x - tmp
            Return If(tmp < 0.0F, tmp + 1.0F, tmp)
        End If
    End Function
    ''' <summary>
    ''' The step size runs from range at r1 = 0.5 down to 0 at r1 = 0 or 1, wrapping within [mini,
    ''' maxi).
    ''' </summary>
    Public Shared Function MutateScaled(x As Single, mini As Single, maxi As Single, range As Single) As Single
        Dim bigrange As Single
        'returns a random value
        'takes an old random value and returns a randomly mutated new one
        'this scales the original value by reducing the range of the perturbation
        Dim tmp As Single
        Dim r1 As Single

        r1 = RandUnit() 'random between 0 and 1

        'size adaptation
        'this also fixes the % of such big samples

        bigrange = range / (0.9696969696969697 + 31.03030303030303 * Math.Abs(2.0 * r1 - 1)) - range / 32.0F

        If (r1 < 0.5F) Then
            tmp = x + bigrange
            Return If(tmp < maxi, tmp, tmp - maxi + mini)
        Else
            tmp = x - bigrange
            Return If(tmp < mini, tmp - mini + maxi, tmp)
        End If
    End Function
#End Region

#Region "Sampling"
    Public Overrides Function valueNext(rayType As Ray.RayType) As Single

    End Function

    Public Overloads Function valueNext() As SampleType
        i += 1
        Return value(i)
    End Function
    Public Sub setValues(index As Integer, value As SampleType)
        Me.value(index)
        Me.values(index) = value
    End Sub
    Public Function value(index As Integer) As SampleType
        i = index
        Try
            ' Slots at or past size are redrawn even if the array still holds old data; this is
            ' how BackSteps and next(True) discard values. An index above MaxLength + 1 throws.
            If i >= size Then
                Dim Deb As Integer = size
                size = i + 1
                For a = Deb To size - 1
                    ' LargeStep leaves Screen untouched, so a redrawn slot keeps its previous
                    ' screen position, which is zero in a fresh array.
                    values(a).LargeStep()
                    modify(a) = time
                Next
            End If
            'next random number need to be mutated?
            While modify(i) < time
                values(i).SmallStep(Screen, ScreenRange)
                modify(i) += 1
            End While
            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    Public Sub BackSteps(Optional Steps As Integer = -1)
        'This function only works if Back is called BEFORE Next
        'Check MS.Time>... to know if we can use this function
        If Steps = -1 Then Steps = i + 1

        If i = Steps - 1 Then
            'We use the Time system to remove sampler
            If time > 0 Then
                time -= 1
                For j = 0 To i
                    modify(j) -= 1
                Next
                i = -1
            Else
                size = 0
                i = -1
            End If
        Else
            For j = 0 To Steps - 1
                If modify(i - j) = 0 Then
                    ' Lowering size makes this slot and every later one be redrawn on its next
                    ' read.
                    size = i - j
                Else
                    modify(i - j) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub
#End Region

#Region "Opérations"
    Public Function [next](Large As Boolean) As MetroSampler6f
        Dim retVal As New MetroSampler6f(Me)
        If Large Then
            ' A large step redraws every slot on read. A small step raises time one above the
            ' copied modify counts, so each copied value is small-stepped once on first read.
            retVal.size = 0
        Else
            retVal.time = time + 1
        End If
        Return retVal
    End Function
#End Region

#Region "Sample Type"
    Public Enum SampleEnum
        None = 0
        Screen
        BSDF
        RR
        Direct
        Light
    End Enum
    Public Structure SampleType
        'LazySample
        Public BSDF As PointF2D
        Public Direct As PointF2D
        Public RR As Single
        Public Light As Single

        Public Screen As PointF2D

        ''' <summary>
        ''' Only SampleEnum.Screen sets a field; any other kind leaves the structure all zero.
        ''' </summary>
        Public Sub New(SType As SampleEnum, Value As Single, Optional Value2 As Single = -1)
            Select Case SType
                Case SampleEnum.Screen
                    Me.Screen = New PointF2D(Value, Value2)
            End Select
        End Sub

        Public Sub LargeStep()
            Me.BSDF = New PointF2D(RandUnit(), RandUnit())
            Me.Direct = New PointF2D(RandUnit(), RandUnit())
            Me.RR = RandUnit()
            Me.Light = RandUnit()
        End Sub
        Public Sub SmallStep(v_Screen As ClipArea, v_ScreenRange As Single)
            Me.BSDF = New PointF2D(mutate(Me.BSDF.X), mutate(Me.BSDF.Y))
            Me.Direct = New PointF2D(mutate(Me.Direct.X), mutate(Me.Direct.Y))
            ' Adding 1 to Right and Down lets positions reach the last pixel column and row before
            ' wrapping back to Left or Top.
            Me.Screen = New PointF2D(MutateScaled(Me.Screen.X, v_Screen.Left, v_Screen.Right + 1, v_ScreenRange), MutateScaled(Me.Screen.Y, v_Screen.Top, v_Screen.Down + 1, v_ScreenRange))
            Me.RR = mutate(Me.RR)
            Me.Light = mutate(Me.Light)
        End Sub
    End Structure
#End Region
End Class
