''' <summary>
''' Provides three independent helpers: a shared progress window, piecewise-constant 1D and 2D
''' distributions sampled by inverse CDF, and a throttle that sleeps the caller based on process CPU
''' time. ProgressDialog keeps one form and bar in shared fields, created on first use and released
''' by EndProgress. Distribution2D builds one Distribution1D per row plus a marginal over the row
''' integrals, then samples a row from the marginal and a column within that row. CPULimiter
''' compares the growth of process CPU time against wall time times processor count between
''' successive calls.
''' </summary>
Public NotInheritable Class ProgressDialog
    Private Shared m_Progress As Form
    Private Shared m_Prog As ProgressBar
    ''' <summary>
    ''' Setting the value creates and shows the window on first use; the bar runs from 0 to 1000, so
    ''' 50% is passed as 500, and the ProgressBar rejects values outside that range.
    ''' </summary>
    Public Shared Property ProgressValue() As Integer
        Get
            If m_Prog IsNot Nothing Then
                Return m_Prog.Value
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            If m_Prog Is Nothing Then
                StartProgress()
            End If
            m_Prog.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Reuses an existing form and bar when present, so repeated calls show the same window rather
    ''' than opening another.
    ''' </summary>
    Public Shared Sub StartProgress()
        If m_Progress Is Nothing Then
            m_Progress = New Form
        End If
        m_Progress.Size = New Size(300, 100)
        m_Progress.StartPosition = FormStartPosition.CenterScreen
        m_Progress.FormBorderStyle = FormBorderStyle.FixedToolWindow
        If m_Prog Is Nothing Then
            m_Prog = New ProgressBar
        End If
        m_Progress.Controls.Add(m_Prog)
        m_Prog.Dock = DockStyle.Fill
        m_Prog.Maximum = 1000
        m_Prog.Minimum = 0
        m_Progress.Show()
    End Sub

    ''' <summary>
    ''' Disposes the bar before its form and clears both fields, so the next StartProgress or
    ''' ProgressValue set builds a fresh window.
    ''' </summary>
    Public Shared Sub EndProgress()
        If m_Prog IsNot Nothing Then
            m_Prog.Dispose()
            m_Prog = Nothing
        End If
        If m_Progress IsNot Nothing Then
            m_Progress.Dispose()
            m_Progress = Nothing
        End If
    End Sub

End Class

Public Class Distribution

    ''' <summary>
    ''' Copies length elements starting at index into a new array; Array.Copy throws if index plus
    ''' length runs past the end of data.
    ''' </summary>
    Public Shared Function SubArray(Of T)(ByVal data As T(), ByVal index As Integer, ByVal length As Integer) As T()
        Dim result As T() = New T(length - 1) {}
        Array.Copy(data, index, result, 0, length)
        Return result
    End Function


    ''' <summary>
    ''' Piecewise-constant function over [0,1] split into count equal cells; cdf has count+1
    ''' entries, normalised so cdf(0) is 0 and cdf(count) is 1.
    ''' </summary>
    Public Structure Distribution1D
        Public func As Single()
        Public cdf As Single()
        Public funcInt As Single
        Public InvFuncInt As Single
        Public count As Integer
        Public InvCount As Single

        ''' <summary>
        ''' f may not be longer than n, or CopyTo throws. Example f={1,3}, n=2: the running integral
        ''' is 0, 0.5, 2, so funcInt is 2 and cdf normalises to 0, 0.25, 1. An all-zero f gives
        ''' funcInt 0, an infinite InvFuncInt and NaN cdf entries.
        ''' </summary>
        Public Sub New(ByVal f As Single(), ByVal n As Integer)
            count = n
            InvCount = CSng(1 / count)
            ReDim func(n - 1)
            f.CopyTo(func, 0)
            ReDim cdf(n)

            cdf(0) = 0.0!
            For i As Integer = 1 To count + 1 - 1
                cdf(i) = cdf(i - 1) + func(i - 1) / CSng(n)
            Next i
            funcInt = cdf(count)
            InvFuncInt = 1.0! / funcInt
            For i As Integer = 1 To n + 1 - 1
                cdf(i) = cdf(i) / funcInt
            Next i
        End Sub

        ''' <summary>
        ''' Binary search for the first cdf entry not below u, then one step back to the cell
        ''' containing u. With cdf 0, 0.25, 1 and u=0.5 the search ends at offset 2, so cell 1 is
        ''' returned.
        ''' </summary>
        Public Function SampleDiscrete(ByVal u As Single, ByRef pdf As Single) As Integer
            'Find surrounding PDF range using binary search
            Dim offset As Integer = -1
            Dim first As Integer = 0, len As Integer = cdf.Count() - 1 - first, half As Integer
            While len > 0
                offset = first
                ' CInt rounds halves to even, so len 3 gives half 2 and len 5 gives half 2, unlike
                ' the integer division in FindInterval.
                half = CInt(len / 2)
                offset += half
                If cdf(offset) < u Then
                    offset += 1
                    first = offset
                    len -= (half + 1)
                Else
                    len = half
                End If
            End While
            'Return offset of closest interval whose CDF <=u
            Dim it As Integer = Math.Max(0, offset - 0 - 1)
            ' pdf is the cell's probability, func over total times count: for the example cell 1
            ' that is 3/(2*2)=0.75.
            pdf = func(it) / (funcInt * count)
            Return it
        End Function

        Public Function DiscretePDF(ByVal index As Integer) As Single
            Return func(index) / (funcInt * count)
        End Function

        ''' <summary>
        ''' Lower-bound search: finds the first index where pred turns false and returns the index
        ''' before it. pred must be true for a prefix and false after it. The result is clamped to
        ''' 0..Length-2, so both it and the next index are valid. Example: cdf 0, 0.25, 1 with
        ''' cdf(i)&lt;=0.5 is false first at 2, so 1 is returned.
        ''' </summary>
        Public Function FindInterval(ByVal myArray() As Single, ByVal pred As Func(Of Integer, Single(), Boolean)) As Integer
            'Find surrounding PDF range using binary search
            Dim first As Integer = 0, len As Integer = myArray.Length, half As Integer
            While len > 0
                half = len \ 2
                Dim middle As Integer = first + half
                'Bisect range based on value of modPredicate at middle
                If pred(middle, myArray) Then
                    first = middle + 1
                    len -= (half + 1)
                Else
                    len = half
                End If
            End While
            'Return offset of closest interval whose CDF <=u
            Return Clamp(first - 1, 0, myArray.Length - 2)
        End Function

        ''' <summary>
        ''' Maps u into [0,1) by finding its cdf segment and interpolating linearly inside it; off
        ''' reports the chosen cell so Distribution2D can pick a row. Example: u=0.5 gives offset 1,
        ''' du=(0.5-0.25)/0.75=1/3, result (1+1/3)/2≈0.667 and pdf 3/2=1.5.
        ''' </summary>
        Public Function SampleContinuous(ByVal u As Single, ByRef pdf As Single, Optional ByRef off As Integer = 0) As Single
            'Distribution1D::SampleContinuous
            'find surrounding CDF intervals
            Dim offset As Integer = FindInterval(cdf, Function(index As Integer, cdf As Single()) cdf(index) <= u)
            off = offset
            'Compute offset along CDF segment
            Dim du As Single = u - cdf(offset)
            ' Zero-valued cells make zero-width segments; skipping the division keeps du finite
            ' there.
            If cdf(offset + 1) - cdf(offset) > 0 Then du /= (cdf(offset + 1) - cdf(offset))
            pdf = If(funcInt > 0.0!, func(offset) / funcInt, 0.0!)
            'Return distribution
            Return (offset + du) / count
        End Function
    End Structure

    ''' <summary>
    ''' Row-major grid of nu by nv cells: func must hold at least nu*nv values, and row v starts at
    ''' nu*v.
    ''' </summary>
    Public Structure Distribution2D
        Private pConditionalV As Distribution1D()
        Private pMarginal As Distribution1D

        Public Sub New(ByVal func As Single(), ByVal nu As Integer, ByVal nv As Integer)
            ReDim pConditionalV(nv - 1)
            For v As Integer = 0 To nv - 1
                pConditionalV(v) = New Distribution1D(SubArray(Of Single)(func, nu * v, nu), nu)
            Next v
            Dim marginalFunc As Single() = New Single(nv - 1) {}
            For v As Integer = 0 To nv - 1
                marginalFunc(v) = pConditionalV(v).funcInt
            Next v

            ' The marginal over rows is built from each row's integral, so rows with more total
            ' weight are chosen more often.
            pMarginal = New Distribution1D(marginalFunc, nv)

        End Sub

        ''' <summary>
        ''' Samples the row from u.Y through the marginal, which returns its cell through v, then
        ''' samples X inside that row. The joint pdf is the marginal density times the conditional
        ''' density.
        ''' </summary>
        Public Function SampleContinuous(ByVal u As PointF2D, ByRef pdf As Single) As PointF2D
            Dim d As Single() = New Single(1) {}
            Dim v As Integer
            Dim d1 As Single = pMarginal.SampleContinuous(u.Y, d(1), v)
            Dim d0 As Single = pConditionalV(v).SampleContinuous(u.X, d(0))
            pdf = d(0) * d(1)
            Return New PointF2D(d0, d1)
        End Function

        Public Function Pdf(ByVal p As PointF2D) As Single
            ' Coordinates are clamped into the grid, so points outside [0,1] use the edge cell.
            Dim iu As Integer = Clamp(CInt(Math.Floor(p.X * pConditionalV(0).count)), 0, pConditionalV(0).count - 1)
            Dim iv As Integer = Clamp(CInt(Math.Floor(p.Y * pMarginal.count)), 0, pMarginal.count - 1)
            ' The marginal's funcInt is the mean of all cells, so the result is the cell value
            ' divided by the grid mean.
            Return pConditionalV(iv).func(iu) / pMarginal.funcInt
        End Function
    End Structure

End Class

''' <summary>
''' Throttles the calling thread so process CPU time stays near Ratio percent of elapsed time across
''' all processors, measured against totals saved by the previous call.
''' </summary>
Public Class CPULimiter
    Private m_lastTotalSystemTime As Long
    Private m_lastThreadUsageTime As Long
    Private m_ratio As Integer

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetThreadTimes(ByVal handle As IntPtr, <System.Runtime.InteropServices.Out()> ByRef creation As Long, <System.Runtime.InteropServices.Out()> ByRef [exit] As Long, <System.Runtime.InteropServices.Out()> ByRef kernel As Long, <System.Runtime.InteropServices.Out()> ByRef user As Long) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Private Shared Function GetSystemTimes(ByRef idleTime As Long, ByRef kernelTime As Long, ByRef userTime As Long) As Boolean
    End Function


    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Private Shared Function GetCurrentThread() As IntPtr
    End Function

    Public Sub New()
        m_ratio = 100
    End Sub
    ''' <summary>
    ''' Unlike the Ratio setter, this stores the value without clamping it to 1..100.
    ''' </summary>
    Public Sub New(ByVal p_ratio As Integer)
        m_ratio = p_ratio
    End Sub
    Public Property Ratio() As Integer
        Get
            Return m_ratio
        End Get
        Set(ByVal value As Integer)
            m_ratio = Clamp(value, 1, 100)
        End Set
    End Property
    ''' <summary>
    ''' Both totals are in 100-ns ticks. Returns False, without storing the new totals, when the
    ''' rounded excess is zero or less; otherwise it stores them and returns True.
    ''' </summary>
    Public Function CalculateAndSleep() As Boolean
        '-------------------------------------------------------------------------------
        'win32 functions used:
        ' GetThreadTimes
        ' GetSystemTimes
        'see:
        ' http://msdn.microsoft.com/en-us/library/ms683237(VS.85).aspx
        ' http://msdn.microsoft.com/en-us/library/ms724400(VS.85).aspx
        'parameters:      
        ' ratio [1..100] used as an estimation in changing thread priorities and setting sleep times
        ' actualThreadRatio (return value / 10000d = 100%)
        ' lastTotalSystemTime, lastThreadUsageTime: needed, if you use another function (not Calculate)
        'comments:
        ' thread ratio [%] = [1s = 100%] * (actual - last thread usage time [ms]) / [1000ms] / [number of cpus]
        ' system overall ratio [%] = [1s = 100%*1000] * (actual - last total system time [ms]) / [1000ms] / [number of cpus]
        '-------------------------------------------------------------------------------
        Dim idleTime, kernelTime, userTime As Long
        ' Wall time since process start times processor count, the CPU time the process could have
        ' used.
        userTime = (DateTime.UtcNow - Process.GetCurrentProcess().StartTime.ToUniversalTime()).Ticks * Environment.ProcessorCount
        Dim tmpKernelTime, tmpExitTime, tmpCreationTime, tmpUserTime As Long
        ' Total CPU time of the whole process, not only the current thread.
        tmpUserTime = Process.GetCurrentProcess().TotalProcessorTime.Ticks
        Dim actualTotalSystemTime As Long
        actualTotalSystemTime = idleTime + kernelTime + userTime
        Dim actualThreadUsageTime As Long
        actualThreadUsageTime = tmpKernelTime + tmpUserTime
        ' The stored totals start at zero, so the first call measures from process start.
        If actualThreadUsageTime <> 0 And (actualThreadUsageTime - m_lastThreadUsageTime) * 100 - (actualTotalSystemTime - m_lastTotalSystemTime) * m_ratio > 0 Then
            Dim sleepTimeMs As Long
            ' Holds ticks, divided by 10000 below to get ms. Example with ratio 50: CPU use grew
            ' by 4,000,000 ticks while system time grew by 6,000,000, so the excess is
            ' 4,000,000*100/50-6,000,000=2,000,000 ticks, a 200 ms sleep.
            sleepTimeMs = CLng(CDbl(((actualThreadUsageTime - m_lastThreadUsageTime) * 100)) / m_ratio - (actualTotalSystemTime - m_lastTotalSystemTime))
            If sleepTimeMs / 10000 <= 0 Then Return False
            System.Threading.Thread.Sleep(CInt(sleepTimeMs / 10000))
        End If
        m_lastTotalSystemTime = actualTotalSystemTime
        m_lastThreadUsageTime = actualThreadUsageTime
        Return True
    End Function
End Class
