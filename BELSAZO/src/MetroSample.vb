Imports System.Math
Imports BELSAZO.modCommons

''' <summary>
''' Values are mutated lazily: modify(k) records the round in which values(k) was last brought up to
''' date, and time is the current round.
''' </summary>
Public Class MetroSample
    Inherits Sampler
    Protected values() As Single = {}
    Protected modify() As Integer = {}
    Protected rayTypes() As Ray.RayType = {}
    Public time As Integer = 0
    Public i As Integer = -1
    Public Function getValue(index As Integer) As Single
        Return values(index)
    End Function
    Public Function MutateScaled(x As Single, mini As Single, maxi As Single, range As Single) As Single
        Dim bigrange As Single
        'returns a random value
        'takes an old random value and returns a randomly mutated new one
        'this scales the original value by reducing the range of the perturbation
        Dim tmp As Single
        Dim r1 As Single

        r1 = RandUnit() 'random between 0 and 1

        'size adaptation
        'this also fixes the % of such big samples

        bigrange = range / (0.9696969696969697 + 31.03030303030303 * Abs(2.0 * r1 - 1)) - range / 32

        ' bigrange runs from range when r1 is 0.5 down to 0 when r1 is 0 or 1, so small moves are
        ' far more likely than large ones. The result wraps around inside [mini, maxi) instead of
        ' being clamped.
        If (r1 < 0.5) Then
            tmp = x + bigrange
            Return If(tmp < maxi, tmp, tmp - maxi + mini)
        Else
            tmp = x - bigrange

            Return If(tmp < mini, tmp - mini + maxi, tmp)
        End If
    End Function
    Public Function mutate(x As Single) As Single
        'returns a random value
        'takes an old random value and returns a randomly mutated new one
        Dim r1, tmp As Single

        'size adaptation
        'this also fixes the % of such big samples
        tmp = Math.Exp(-Math.Log(64) * RandUnit()) / 16

        ' The step above is log-uniform, from 1/1024 (RandUnit near 1) to 1/16 (near 0). r1 then
        ' picks its direction, and the result wraps into [0, 1].
        r1 = RandUnit() 'random between 0 and 1

        If (r1 < 0.5) Then
            tmp += x
            Return If(tmp > 1, tmp - 1, tmp)
        Else
            tmp = x - tmp
            Return If(tmp < 0, tmp + 1, tmp)
        End If
    End Function
    Public Overrides Function valueNext(rayType As Ray.RayType) As Single
        i += 1
        Return value(i, rayType)
    End Function
    Public Sub setValues(index As Integer, rayType As Ray.RayType, value As Single)
        ' Bringing the slot up to date first makes modify(index) equal time, so the stored value
        ' is not mutated again on its next read.
        Me.value(index, rayType)
        Me.values(index) = value
    End Sub
    Public Overloads Function value(index As Integer, rayType As Ray.RayType) As Single
        Return Me.value(index, rayType, False, 0, 0, 0)
    End Function
    Public Overloads Function value(index As Integer, rayType As Ray.RayType, bRange As Boolean, vMin As Single, vMax As Single, vRange As Single) As Single
        'ensure we have enough cell in our Array
        i = index
        Try
            If i >= values.Length Then
                Dim Deb As Integer = values.Length
                Dim Long_ = (i + 1)
                ' Growing to index + 1 also fills every skipped slot with a fresh value stamped
                ' with the current round.
                ReDim Preserve values(Long_ - 1), modify(Long_ - 1), rayTypes(Long_ - 1)
                For a = Deb To Long_ - 1
                    values(a) = RandUnit()
                    modify(a) = time
                    rayTypes(a) = rayType ' flag the first screen sampler (used in strategy 1 only)
                Next
            End If

            'next random number needs to be mutated?
            While modify(i) < time
                ' A slot missed for several rounds is mutated once per missed round. Reading it
                ' with a different ray type than the one that created it is counted in
                ' g_MSRayErrors.
                If rayTypes(i) <> rayType Then modNow3D.g_MSRayErrors = modNow3D.g_MSRayErrors + 1
                If bRange Then
                    values(i) = MutateScaled(values(i), vMin, vMax, vRange)
                Else
                    values(i) = mutate(values(i))
                End If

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

        ' Rolling back the whole sequence moves time and every stamp back together, keeping their
        ' gap. At round 0 the sequence is emptied instead.
        If i = Steps - 1 Then
            'We use the Time system to remove sampler
            If time > 0 Then
                time -= 1
                For j = 0 To i
                    modify(j) -= 1
                Next
                i = -1
            Else
                ReDim Preserve modify(-1), values(-1)
                i = -1
            End If
        Else
            ' Slots created in round 0 are dropped by truncating the arrays there. Other slots are
            ' stamped one round older, so their next read mutates them again.
            For j = 0 To Steps - 1
                If modify(i - j) = 0 Then
                    ReDim Preserve modify(i - j - 1), values(i - j - 1)
                Else
                    modify(i - j) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub
    Public Function [next]() As MetroSample
        ' Nothing changes here; each value is mutated only when it is next read.
        time += 1
        Return Me
    End Function
End Class
