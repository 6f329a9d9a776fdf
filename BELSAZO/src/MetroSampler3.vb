Public Class MetroSampler3
    Inherits Sampler

    'Propperies
    Public MLTSampler As MLTSample
    Protected values() As Single
    Protected modify() As Integer
    Protected rayTypes() As Ray.RayType

    Public time As Integer
    Public i As Integer
    Public FirstObjectID As Integer
    Public FirstType As Ray.RayType
    Public Large As Boolean = False

    'Constructores
    Public Sub New()
        FirstObjectID = 0
        FirstType = Ray.RayType.Dummy
        Large = False
        time = 0
        values = {}
        modify = {}
        rayTypes = {}
    End Sub
    Public Sub New(MS As MetroSampler3)
        ' MS.MLTSampler must have been built with New(maxLength), because its arrays are read
        ' unconditionally.
        MLTSampler = New MLTSample(MS.MLTSampler)
        FirstObjectID = MS.FirstObjectID
        FirstType = MS.FirstType
        Large = MS.Large
        time = 1
        Dim length As Integer = MS.values.Length
        ReDim values(length - 1)
        ReDim rayTypes(length - 1)
        ' Reversing, truncating and reversing again keeps the last length entries. Here one entry
        ' is dropped, so [a, b, c] becomes [b, c].
        MS.values.Reverse.ToArray.CopyTo(values, 0)
        MS.rayTypes.Reverse.ToArray.CopyTo(rayTypes, 0)
        length -= 1
        ' The clamp makes an empty source give empty arrays instead of a bound below -1.
        If length < 0 Then length = 0
        ReDim Preserve values(length - 1)
        ReDim Preserve rayTypes(length - 1)
        values = values.Reverse.ToArray
        rayTypes = rayTypes.Reverse.ToArray

        ' Zero counters against time 1 make every kept value mutate on its first read.
        ReDim modify(length - 1)
        i = -1
    End Sub
    Public Sub New(MS As MetroSampler3, index As Integer)
        ' This keeps the entries after index and leaves MLTSampler unset. Example: four values
        ' with index 1 keep the last two, and index -1 keeps all.
        FirstObjectID = MS.FirstObjectID
        FirstType = MS.FirstType
        Large = MS.Large
        time = 1
        Dim length As Integer = MS.values.Length
        ReDim values(length - 1)
        ReDim rayTypes(length - 1)
        MS.values.Reverse.ToArray.CopyTo(values, 0)
        MS.rayTypes.Reverse.ToArray.CopyTo(rayTypes, 0)
        length -= index + 1
        If length < 0 Then length = 0
        ReDim Preserve values(length - 1)
        ReDim Preserve rayTypes(length - 1)
        values = values.Reverse.ToArray
        rayTypes = rayTypes.Reverse.ToArray

        ReDim modify(length - 1)
        i = -1
    End Sub


    ''' <summary>
    ''' Elemente die fehlen zu MS übergeben
    ''' </summary>
    Public Sub BackValues(MS As MetroSampler3, index As Integer)
        ' Entries 0 to index keep their own values, and MS's values follow from index + 1.
        ' Example: three values in MS with index 1 give length 5. Counters in the copied range are
        ' not taken from MS; existing ones stay and new slots start at 0.
        Dim value_Length As Integer = MS.values.Length + (index + 1)
        If value_Length > values.Length Then 'So große Sampler MS
            ReDim Preserve values(value_Length - 1)
            ReDim Preserve rayTypes(value_Length - 1)
            ReDim Preserve modify(value_Length - 1)
        ElseIf value_Length < values.Length Then 'So kleiner Sampler MS
            ReDim Preserve values(value_Length - 1)
            ReDim Preserve rayTypes(value_Length - 1)
            ReDim Preserve modify(value_Length - 1)
        End If

        MS.values.CopyTo(values, index + 1)
        MS.rayTypes.CopyTo(rayTypes, index + 1)
    End Sub


    ''' <summary>
    ''' Zurück geben der Werte im Sampler an Position Index
    ''' </summary>
    Public Function getValue(index As Integer) As Single
        Return values(index)
    End Function


    ''' <summary>
    ''' Small step mutation
    ''' </summary>
    Public Function MutateScaled(x As Single, mini As Single, maxi As Single, range As Single) As Single

        ' Small step mutation
        '
        ' 39   37   35   33   31   29   27   25   23   21   19   17   15   13   11   9    7    5    3    1
        '-o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|--o--|-
        '                                         x1                                  x3     x2
        '          x4                                   ^  ^   \    \  ^/    /    /  /          x5


        'Scale mutation
        Dim r As Single = RandUnit()
        ' r sets both size and direction. s1 equals range at r = 0.5 and falls to 0 at r = 0 or 1,
        ' because the denominator goes from 32/33 to 32. Example: range 0.5 and r = 0.25 give
        ' about 0.0147, added.
        Dim s1 As Single = range / (0.9696969696969697 + 31.03030303030303 * Math.Abs(2.0 * r - 1.0)) - range / 32.0F

        If r < 0.5 Then
            Dim x1 As Single = x + s1
            ' For x in [mini, maxi), one wrap keeps the result there only while s1 is at most maxi
            ' - mini. Reaching maxi exactly wraps to mini.
            If x1 < maxi Then
                Return x1 'x1 ...
            Else
                Return x1 - maxi + mini
            End If
        Else
            Dim x2 As Single = x - s1
            If x2 < mini Then
                Return x2 - mini + maxi 'x2 ...
            Else
                Return x2
            End If
        End If
    End Function

    ''' <summary>
    ''' Small step mutation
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
            ' s1 runs from 1/16 at u = 0 down to 1/1024 at u = 1, and the result wraps across 0
            ' and 1. Example: 0.98 + 0.0625 gives 0.0425.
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

#Region "MS Lazy-Mentod"
    ''' <summary>
    ''' Erzeugt einen neuen Zufallswert vom Typ rayType an der Position Index
    ''' - Wenn Index größer als das aktuelle Array, wird es vergrößert
    '''   - Wenn ein vergrößern erfolgte, so werden alle neuen Werte erzeugt
    ''' - Vor der erzeugung wird die größe des Arrays in unseren Propperies gespeichert.
    ''' - Wenn der Wert nicht existiert, wird er eerzeugt und der mit unutation um ein 
    '''   erhöht
    ''' - Wenn der Wert existiert wird er Gelesen und verändert
    ''' </summary>
    ''' <param name="rayType">Wert Typ</param>
    ''' <returns>der Zufallswert</returns>
    Public Overrides Function valueNext(rayType As Ray.RayType) As Single
        i += 1
        Return value(i, rayType)
    End Function
    Public Sub setValues(index As Integer, rayType As Ray.RayType, value As Single)
        ' The read first grows the arrays, records rayType and brings the counter to time, so the
        ' value written here is not mutated again on the next read.
        Me.value(index, rayType)
        values(index) = value
    End Sub
    ''' <summary>
    ''' Erzeugt einen Zufallswert vom Typ rayType an der Position Index
    ''' - Wenn Index größer als das aktuelle Array, wird es vergrößert
    '''   - Wenn ein vergrößern erfolgte, so werden alle neuen Werte erzeugt
    ''' - Vor der erzeugung wird die größe des Arrays in unseren Propperies gespeichert.
    ''' - Wenn der Wert nicht existiert, wird er eerzeugt und der mit unutation um ein 
    '''   erhöht
    ''' - Wenn der Wert existiert wird er Gelesen und verändert
    ''' </summary>
    ''' <param name="index">Position</param>
    ''' <param name="rayType">Wert Typ</param>
    ''' <returns>der Zufallswert</returns>
    Public Function value(index As Integer, rayType As Ray.RayType) As Single
        i = index
        Try
            If i >= values.Length Then
                Dim Start As Integer = values.Length
                Dim Ende As Integer = i + 1
                ReDim Preserve values(Ende - 1)
                ReDim Preserve modify(Ende - 1)
                ReDim Preserve rayTypes(Ende - 1)
                For NeueWerte As Integer = Start To Ende - 1
                    ' New entries are fresh random values marked current, so they are not also
                    ' mutated this round.
                    values(NeueWerte) = RandUnit()
                    modify(NeueWerte) = time
                    rayTypes(NeueWerte) = rayType
                Next
            End If

            While modify(i) < time
                ' A type mismatch is counted once per catch-up mutation, and not at all when no
                ' catch-up is needed.
                If rayTypes(i) <> rayType Then g_MSRayErrors += 1
                values(i) = mutate(values(i))
                modify(i) += 1
            End While

            Return values(i)
        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Löscht Schritte aus dem Sampler
    ''' </summary>
    ''' <param name="Steps">Anzahl der zu Löschenden Schritten</param>
    Public Sub BackSteps(Optional Steps As Integer = -1)
        If Steps = -1 Then Steps = i + 1
        ' Rewinding the whole path moves time and every counter back by one and keeps the values.
        ' At time 0 all arrays are emptied instead.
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
                ReDim Preserve rayTypes(-1)
                i = -1
            End If
        Else
            ' Steps must not exceed i + 1. Walking back from the cursor, an entry with counter 0
            ' is cut off together with everything after it, and any other entry loses one counter
            ' step.
            For x As Integer = 0 To Steps - 1
                If modify(i - x) = 0 Then
                    ReDim Preserve modify(i - x - 1)
                    ReDim Preserve values(i - x - 1)
                    ReDim Preserve rayTypes(i - x - 1)
                Else
                    modify(i - x) -= 1
                End If
            Next
            i -= Steps
        End If
    End Sub

    Function [next]() As MetroSampler3
        ' Index -1 keeps every value, but MLTSampler is not carried over.
        Dim tmp As New MetroSampler3(Me, -1)
        tmp.time = time + 1
        Return tmp
    End Function
#End Region

    ReadOnly Property ValuesLenth As Integer
        Get
            Return values.Length
        End Get
    End Property

    ''' <summary>
    ''' LargeStep and SmallStep need the arrays allocated by New(maxLength); a default instance
    ''' holds Nothing.
    ''' </summary>
    Structure MLTSample
        Public CameraSample() As Single
        Public lightNumSample As Single
        Public DirectLightSamples As Single()
        Public cameraPathSamples As PathSample()
        Public iVertex As Integer

#Region "Konstruktoren"
        Public Sub New(maxLength As Integer)
            ' Each bounce gets its own pair of two-element arrays, since LargeStep and SmallStep
            ' write indexes 0 and 1 of both.
            CameraSample = New Single(1) {}
            cameraPathSamples = New PathSample(maxLength - 1) {}
            DirectLightSamples = New Single(1) {}

            For bounce As Integer = 0 To maxLength - 1
                cameraPathSamples(bounce) = New PathSample()
                cameraPathSamples(bounce).BrdfDSamples = New Single(1) {}
                cameraPathSamples(bounce).BrdfSamples = New Single(1) {}
            Next

            iVertex = -1

        End Sub
        Public Sub New(MLTSampler As MLTSample)
            'Vorbereitungen zum Arrey
            CameraSample = New Single(1) {}
            cameraPathSamples = New PathSample(MLTSampler.cameraPathSamples.Length - 1) {}
            DirectLightSamples = New Single(1) {}

            'Werte kopieren
            CameraSample(0) = MLTSampler.CameraSample(0)
            CameraSample(1) = MLTSampler.CameraSample(1)
            For bounce As Integer = 0 To MLTSampler.cameraPathSamples.Length - 1
                'Vorbereitungen zum Arrey
                cameraPathSamples(bounce) = New PathSample()
                cameraPathSamples(bounce).BrdfDSamples = New Single(1) {}
                cameraPathSamples(bounce).BrdfSamples = New Single(1) {}

                'Werte kopieren
                Dim source As PathSample = MLTSampler.cameraPathSamples(bounce)
                ' Assigning the structure copies rrSample and the array references. The Clone
                ' calls then give the copy arrays of its own. A Nothing array in the source stays
                ' Nothing here.
                cameraPathSamples(bounce) = source
                If source.BrdfDSamples IsNot Nothing Then cameraPathSamples(bounce).BrdfDSamples = CType(source.BrdfDSamples.Clone(), Single())
                If source.BrdfSamples IsNot Nothing Then cameraPathSamples(bounce).BrdfSamples = CType(source.BrdfSamples.Clone(), Single())
            Next

            'Werte kopieren
            DirectLightSamples(0) = MLTSampler.DirectLightSamples(0)
            DirectLightSamples(1) = MLTSampler.DirectLightSamples(1)
            lightNumSample = MLTSampler.lightNumSample
            iVertex = MLTSampler.iVertex

        End Sub
#End Region

#Region "Samples"
        ''' <summary>
        ''' Large-Step mutation
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        Public Sub LargeStep(x As Single, y As Single)
            'choose a new random sample
            CameraSample(0) = x
            ' The camera sample comes from the caller, and every other entry is drawn fresh.
            CameraSample(1) = y
            For bounce As Integer = 0 To cameraPathSamples.Count - 1
                cameraPathSamples(bounce).BrdfDSamples(0) = RandUnit()
                cameraPathSamples(bounce).BrdfDSamples(1) = RandUnit()
                cameraPathSamples(bounce).BrdfSamples(0) = RandUnit()
                cameraPathSamples(bounce).BrdfSamples(1) = RandUnit()
                cameraPathSamples(bounce).rrSample = RandUnit()
            Next
            lightNumSample = RandUnit()
            DirectLightSamples(0) = RandUnit()
            DirectLightSamples(1) = RandUnit()
        End Sub
        Public Sub SmallStep()
            'mutate the previous sample
            CameraSample(0) = mutate(CameraSample(0))
            CameraSample(1) = mutate(CameraSample(1))
            For bounce As Integer = 0 To cameraPathSamples.Count - 1
                cameraPathSamples(bounce).BrdfDSamples(0) = mutate(cameraPathSamples(bounce).BrdfDSamples(0))
                cameraPathSamples(bounce).BrdfDSamples(1) = mutate(cameraPathSamples(bounce).BrdfDSamples(1))
                cameraPathSamples(bounce).BrdfSamples(0) = mutate(cameraPathSamples(bounce).BrdfSamples(0))
                cameraPathSamples(bounce).BrdfSamples(1) = mutate(cameraPathSamples(bounce).BrdfSamples(1))
                cameraPathSamples(bounce).rrSample = mutate(cameraPathSamples(bounce).rrSample)
            Next
            lightNumSample = mutate(lightNumSample)
            DirectLightSamples(0) = mutate(DirectLightSamples(0))
            DirectLightSamples(1) = mutate(DirectLightSamples(1))
        End Sub
#End Region

    End Structure

    ''' <summary>
    ''' Copying this structure shares its arrays, so an independent copy needs Clone, as the
    ''' MLTSample copy constructor does.
    ''' </summary>
    Structure PathSample
        Public BrdfDSamples As Single()
        Public BrdfSamples As Single()
        Public rrSample As Single
    End Structure


End Class
