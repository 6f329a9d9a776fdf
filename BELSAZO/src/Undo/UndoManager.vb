Option Compare Text

Namespace Undo
    Public Class UndoManager
        Inherits DisposableBase
        Implements System.Collections.IEnumerable


        Protected m_colUndoStep As Collection
        ''' <summary>
        ''' The 1-based position of the current step. Steps above it form the redo branch.
        ''' </summary>
        Protected m_Index As Integer ' Vrcholový index


        Public Enum StateEnum
            ' Vlastot, kdy je hodnota Ready povolí zÃ¡pis
            Ready = 0

            ' Hodnota Pushing iniciuje proces zapisování do zásobníku
            Pushing = 1

            ' Hodnota Stopping blokuje zápis kódem, který není schopen si pomocî LockPush
            ' vygenerovat identifikátor, který po UnLockPush povolí smazat
            Stopping = 2
        End Enum ' Stavy  zásobníku

        Private m_State As UndoManager.StateEnum = UndoManager.StateEnum.Ready ' Počáteční hodnota je Ready

        Private Enum DuplicityEnum
            [True] = 0
            [False] = 1
            Null = 2
        End Enum

        Private m_NoDuplicatedValues As Boolean = False
        ''' <summary>
        ''' -1 means no block is open, and 0 means only the outer block is open. Above 0, it is the
        ''' sub-step count of the top step.
        ''' </summary>
        Private m_CountSubElement As Integer = -1
        Private m_iPushHandle As Integer = -1
        Private m_iLockPushHandle As Integer = -1

        Public Event onPopUndo(ByVal v_UndoObj As BaseUndo, ByVal v_UndoEnums As List(Of UndoValue.PopUndoType))
        Public Event onStepsListUpdated()

        Public Sub New()
            MyBase.New()
            Me.Initialize()
        End Sub

        ''' <summary>
        ''' Collection is 1-based. Position 1 always holds the Start step, and m_Index starts there.
        ''' </summary>
        Private Sub Initialize()
            Try

                If Me.m_colUndoStep Is Nothing Then
                    'procedura vytvoøí kolekci
                    Me.m_colUndoStep = New Collection
                Else
                    'Pokud již kolekce exituje v pamìti, tak jsou odstraòeny všechna data 
                    While Me.m_colUndoStep.Count > 0
                        Me.Remove(1)
                    End While
                End If

                'vytvoøí poèáteèní položku zásobníku a vloží do nì název Start a umistí index
                Dim objUndoValue As New UndoValue("Start")
                Dim objUndoStep As New UndoStep(objUndoValue)
                Me.m_colUndoStep.Add(objUndoStep)

                Me.m_Index = 1

            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' Resets only the list and m_Index. m_State, the sub-step counter and the handles are left
        ''' as they are.
        ''' </summary>
        Public Overridable Sub Clear()
            Try
                'vymažou se všechná data s collection
                Me.Initialize()

                RaiseEvent onStepsListUpdated()

            Catch ex As System.Exception
            End Try
        End Sub

        ' Uvolnit zdržné
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    ' Uvolnit řetězec v zásobníku

                    If Not m_colUndoStep Is Nothing Then
                        Me.m_colUndoStep.Clear()
                        Me.m_colUndoStep = Nothing
                    End If

                Else
                    ' Sdílené prostředky pro uvolnění
                End If 'disposing

            End If 'm_disposed

            MyBase.Dispose(disposing)  ' Uvolnit základní třídu
            ' Set after the base call so that a second Dispose skips the clearing above.
            Me.m_Disposed = True

        End Sub

        '--------------------------------------------------------------------

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As UndoStep
            Get
                Dim Result As UndoStep
                If iIndex >= 1 And iIndex <= Me.m_colUndoStep.Count Then
                    Result = CType(Me.m_colUndoStep.Item(iIndex), UndoStep)
                Else
                    Result = Nothing
                End If
                Return Result
            End Get

        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.m_colUndoStep.Count
            End Get
        End Property

        Public ReadOnly Property Index() As Integer
            Get
                Return Me.m_Index
            End Get
        End Property

        Public ReadOnly Property State() As StateEnum
            Get
                Return Me.m_State
            End Get
        End Property

        Public Property NoDuplicatedValues() As Boolean
            Set(ByVal Value As Boolean)
                Me.m_NoDuplicatedValues = Value
            End Set
            Get
                Return Me.m_NoDuplicatedValues
            End Get
        End Property

        ''' <summary>
        ''' Only Stopping counts as locked. Pushing still accepts new records.
        ''' </summary>
        Public ReadOnly Property IsLockPush() As Boolean
            Get
                Return (Me.m_State = StateEnum.Stopping)
            End Get
        End Property

        ''' <summary>
        ''' Returns the handle that UnLockPush needs, or -1 when already locked. A nested caller's
        ''' UnLockPush(-1) leaves the outer lock in place. Rnd without Randomize repeats the same
        ''' sequence on each run.
        ''' </summary>
        Public Function LockPush() As Integer
            Dim Result As Integer
            ' Postup pouze pro povo?ená data

            If Me.m_State <> StateEnum.Stopping Then
                Me.m_iLockPushHandle = CInt(Rnd() * 2147483647)
                Me.m_State = UndoManager.StateEnum.Stopping
                Result = Me.m_iLockPushHandle
            Else
                Result = -1
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Works like LockPush but takes a caller-chosen handle, so the handle is known before
        ''' locking.
        ''' </summary>
        Public Function LockPush(ByVal v_ForceHandle As Integer) As Integer
            Dim Result As Integer
            ' Postup pouze pro povo?ená data
            If Me.m_State <> StateEnum.Stopping Then
                Me.m_iLockPushHandle = v_ForceHandle
                Me.m_State = UndoManager.StateEnum.Stopping
                Result = Me.m_iLockPushHandle
            Else
                Result = -1
            End If
            Return Result
        End Function

        Public Sub UnLockPush(ByVal v_LockPushHandle As Integer)
            If v_LockPushHandle = Me.m_iLockPushHandle Then
                Me.m_State = UndoManager.StateEnum.Ready
            End If
        End Sub

        'Pokud chcete zamnout ZÁsobník je jednou v kódu while pak by ste mìli mít uložen querry tohoto ID

        Public Function GetLockPushHandle() As Integer
            ' UnLockPush does not clear the field, so this returns the last handle issued even
            ' after unlocking.
            Return Me.m_iLockPushHandle
        End Function

        ''' <summary>
        ''' Opens a recording block. Only the outermost call, which moves the counter from -1 to 0,
        ''' gets a handle. Nested calls return -1 and record a sub-step under the current top step.
        ''' While locked, nothing is recorded and -1 is returned. Example: with Start and A and
        ''' m_Index 2, the outer call adds B at 3, and two nested calls add two sub-steps to B.
        ''' </summary>
        Public Function PushActionStart(ByRef objElement As UndoValue) As Integer
            Dim Result As Integer ' začátek bloku
            ' Zásobník je plně využit pokud není ve stavu "Stopping"
            If Me.m_State <> StateEnum.Stopping Then
                Me.m_State = UndoManager.StateEnum.Pushing

                Me.m_CountSubElement += 1
                If Me.m_CountSubElement = 0 Then
                    Me.m_iPushHandle = CInt(Rnd() * 2147483647)
                    Result = Me.m_iPushHandle
                Else
                    Result = -1
                End If

                ' Recording after an undo discards every step above m_Index, so the redo branch is
                ' lost. Nested calls find m_Index already at Count and remove nothing.
                While Me.m_Index < (Me.m_colUndoStep.Count)
                    Me.Remove(Me.m_colUndoStep.Count)
                End While

                If Me.m_CountSubElement > 0 Then
                    Dim objUndoStep As New UndoStep(objElement)
                    Dim objUndoStep_MainElement As UndoStep = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep)
                    objUndoStep_MainElement.SubSteps.Add(objUndoStep)
                    ' The counter is kept equal to the sub-step count so GetActualElement
                    ' addresses the sub-step just added.
                    Me.m_CountSubElement = objUndoStep_MainElement.SubSteps.Count

                Else
                    Dim objUndoStep As New UndoStep(objElement)
                    Me.m_colUndoStep.Add(objUndoStep)

                End If


                Me.m_Index = Me.m_colUndoStep.Count

            Else
                ' Zápis do zásobníku je zmrazený
                Result = -1
            End If

            Return Result
        End Function

        'Slouží pro kontrolu jestli se ten vstupní hash rovná startovací verzi pokud ano tak končí
        Public Sub PushActionEnd(ByVal v_PushStartHandle As Integer)
            ' Closes a block opened by PushActionStart. The outer handle closes the main step. Any
            ' other handle closes the latest sub-step and lowers the counter.
            Dim objUndoStep As UndoStep
            Dim objUndoValue_Prev As UndoValue
            Dim objUndoValue_Next As UndoValue
            Dim enumDuplicity As DuplicityEnum

            ' Nezacyklit samotnou 'state stopping'
            If Me.m_State <> StateEnum.Stopping Then

                ' Smazat příznak zápisu
                If v_PushStartHandle = Me.m_iPushHandle Then
                    ' Resetting before GetNextUndoValue makes GetActualElement return the main
                    ' step rather than a sub-step.
                    Me.m_CountSubElement = -1
                End If

                ' Povolit čtení pouze pro povolená data
                Dim LockPushHandle As Integer = Me.LockPush()
                ' Recording is locked while the after-value is read, so GetUndoValue callbacks
                ' cannot push new steps. Finally unlocks even if reading throws.
                Try
                    Me.GetNextUndoValue()

                Finally
                    ' UnLockPush leaves the state Ready, not Pushing. Only Stopping blocks
                    ' recording, so open nested blocks are unaffected.
                    Me.UnLockPush(LockPushHandle)
                    If v_PushStartHandle = Me.m_iPushHandle Then


                        If Me.m_NoDuplicatedValues Then

                            objUndoStep = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep)
                            objUndoValue_Prev = objUndoStep.PreviousValue
                            objUndoValue_Next = objUndoStep.NextValue
                            enumDuplicity = DuplicityEnum.Null

                            ' The main step is judged first. Any result except False is then
                            ' passed on to the sub-steps.
                            enumDuplicity = Me.SearchDuplicity(objUndoValue_Prev, objUndoValue_Next)

                            'pokud je to duplicita na hlavním elementu tak se podíváme hned jestli ty potomey nejsou duplicitní
                            If enumDuplicity <> DuplicityEnum.False Then

                                ' Each sub-step overwrites the verdict, so the step is dropped
                                ' only when no sub-step is False and the last one compared is
                                ' True. Example: main "5"/"5" with subs "a"/"a" and "b"/"c" stops
                                ' at False and the step stays. A step with no sub-steps and an
                                ' empty main Value stays Null and is kept.
                                For Each objUndoStepSub As UndoStep In objUndoStep.SubSteps

                                    enumDuplicity = Me.SearchDuplicity(objUndoStepSub.PreviousValue, objUndoStepSub.NextValue)
                                    If enumDuplicity = DuplicityEnum.False Then
                                        Exit For
                                    End If

                                Next
                            End If

                            ' Pokud není změna hodnot a máme povoleno, aby nebylo duplicity,
                            'pak se smazal element, ale jeho potomy se nezkolabují proto je aslub 
                            If enumDuplicity = DuplicityEnum.True Then
                                ' This drops the whole step with its sub-steps. m_Index still
                                ' pointed at it, so it moves down to the new top.
                                Me.Remove(Me.m_Index)
                                Me.m_Index -= 1

                            End If

                        End If

                        ' Only the outermost close resets the state and the counter and raises
                        ' onStepsListUpdated. Nested closes raise nothing.
                        Me.m_State = UndoManager.StateEnum.Ready
                        Me.m_CountSubElement = -1
                        RaiseEvent onStepsListUpdated()

                    Else
                        If Me.m_CountSubElement >= 0 Then
                            Me.m_CountSubElement -= 1
                        End If

                    End If

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Records the before-state into the main step at m_Index, never into a sub-step: first the
        ''' shape of a non-primitive object, then every descendant depth-first. Dictionary.Add
        ''' throws if a key is already recorded in this value. PushInstanceAfter walks the same tree
        ''' in the same order, so positions pair up in UpdUIHashCode.
        ''' </summary>
        Public Sub PushInstanceBefore(ByVal objInstance As BELSAZO.Instance.BaseInstance)

            Dim PrevValue As UndoValue = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep).PreviousValue
            'zálohujeme hodnotu stavu prvku

            If TypeOf objInstance Is BELSAZO.Instance.BaseObject And Not TypeOf objInstance Is BELSAZO.Instance.Object.BasePrimitive Then

                If objInstance.Shape IsNot Nothing Then
                    PrevValue.UndoInstances.Add(objInstance.Shape.Key, New UndoInstance(objInstance.Shape))
                End If

            End If

            For Each child As BELSAZO.Instance.BaseInstance In objInstance.Children
                PrevValue.UndoInstances.Add(child.Key, New UndoInstance(child))
                Me.PushInstanceBefore(child)
            Next child

        End Sub

        ''' <summary>
        ''' Records Nothing placeholders under the same keys PushInstanceBefore would use, for
        ''' instances that have no before-state.
        ''' </summary>
        Public Sub PushNullInstanceBefore(ByVal objInstance As BELSAZO.Instance.BaseInstance)

            Dim objUndoStep As UndoStep = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep)
            Dim v_NextValue As UndoValue = objUndoStep.NextValue
            Dim PrevValue As UndoValue = objUndoStep.PreviousValue
            'zálohujeme hodnotu stavu prvku

            If TypeOf objInstance Is BELSAZO.Instance.BaseObject And Not TypeOf objInstance Is BELSAZO.Instance.Object.BasePrimitive Then

                If objInstance.Shape IsNot Nothing Then
                    PrevValue.UndoInstances.Add(objInstance.Shape.Key, New UndoInstance())
                End If

            End If

            For Each child As BELSAZO.Instance.BaseInstance In objInstance.Children
                PrevValue.UndoInstances.Add(child.Key, New UndoInstance())
                Me.PushNullInstanceBefore(child)
            Next child

        End Sub

        'PushInstanceAfter - Tato metoda nebere na vědomí omezení dvou objektů, ale zálohuje všechny,
        'tedy first instance se změní na všechny
        Public Sub PushInstanceAfter(ByVal objInstance As BELSAZO.Instance.BaseInstance)

            Dim NextBackup As UndoValue = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep).NextValue
            'zálohujeme hodnotu stavu prvku

            If TypeOf objInstance Is BELSAZO.Instance.BaseObject And Not TypeOf objInstance Is BELSAZO.Instance.Object.BasePrimitive Then

                If objInstance.Shape IsNot Nothing Then
                    NextBackup.UndoInstances.Add(objInstance.Shape.Key, New UndoInstance(objInstance.Shape))
                End If

            End If

            For Each child As BELSAZO.Instance.BaseInstance In objInstance.Children

                NextBackup.UndoInstances.Add(child.Key, New UndoInstance(child))
                Me.PushInstanceAfter(child)

            Next child


        End Sub


        ''' <summary>
        ''' Mirrors the keys of PreviousValue into NextValue as Nothing placeholders, skipping the
        ''' first entry. Example: if Previous holds k1, k2 and k3 and Next is empty, Next gets k2
        ''' and k3. The counts (3 and 2) then differ, and UpdUIHashCode changes nothing.
        ''' </summary>
        Public Sub PushNullInstanceAfter()

            Dim objUndoStep As UndoStep = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep)

            Dim NextBackup As UndoValue = objUndoStep.NextValue
            Dim PrevBackup As UndoValue = objUndoStep.PreviousValue

            For index2 As Integer = 2 To PrevBackup.UndoInstances.Count
                Dim v_Key = PrevBackup.UndoInstances.Keys(index2 - 1)
                NextBackup.UndoInstances.Add(v_Key, New UndoInstance())
            Next

            Call UpdUIHashCode(NextBackup, PrevBackup)


        End Sub


        ' Undo(0) = aktuální assembly není povoleno smazat
        ' Undo(1) = bloky Start elementu nejsou povoleny smazat
        ' Undo(2,3,4,5...) = normální používání

        Public Sub Undo(Optional ByVal Index As Integer = 0) '1 krok zpìt

            ' A nonzero Index names the 1-based position that becomes current, and 0 undoes only
            ' the top step. Start at position 1 is never undone. Example: with m_Index 5, Undo(2)
            ' undoes steps 5, 4 and 3 and leaves m_Index at 2. Locking keeps PopUndo side effects
            ' from being recorded as new edits.
            Dim LockPushHandle As Integer = Me.LockPush()
            Try
                Dim objUndoStep As UndoStep
                Dim objUndoValue_Prev As UndoValue
                Dim objUndoValue_First As UndoValue
                Dim objUndoValue_Second As UndoValue
                Dim objlstPopType As List(Of UndoValue.PopUndoType)

                If Index = 0 Then
                    Index = Me.m_Index
                Else
                    'Tady je omezení delteky světů
                    Index += 1
                End If

                'Pokud se odhlašuje aktuální verzi Assembly je zakázáno operace
                If Index < 1 Then Exit Sub

                ' start_ is not allowed
                If Index = 1 Then
                    Index = 2
                End If

                'pokud je požadovaný index větší než aktuálně nastavený
                If Index > Me.m_Index Then
                    ' Exit Sub inside Try still runs Finally, so the list event fires and the lock
                    ' is released on every early return.
                    Exit Sub
                End If

                Dim index2 As Integer
                Dim Count As Integer = Me.m_Index

                For index2 = Count To Index Step -1
                    objUndoStep = CType(Me.m_colUndoStep.Item(index2), UndoStep)
                    objUndoValue_Prev = objUndoStep.PreviousValue

                    ' Sub-steps are undone in reverse order before their main step. Redo replays
                    ' them in forward order after the main step.
                    For Index3 As Integer = objUndoStep.SubSteps.Count - 1 To 0 Step -1

                        Dim objSubUndoStep As UndoStep = objUndoStep.SubSteps.Item(Index3)
                        Dim objSubUndoValue_Prev As UndoValue = objSubUndoStep.PreviousValue
                        objUndoValue_First = objSubUndoStep.NextValue
                        objSubUndoValue_Prev.PopUndo()
                        Call UpdUIHashCode(objSubUndoValue_Prev, objUndoValue_First)

                    Next

                    objUndoValue_Second = objUndoStep.NextValue


                    'Formulář předpoklála pro každého vykonavatele akce jedinečný key proto nebylo nutné poslat UndoINstance,
                    'ale tuhle charakteristiku jsem vynechal a teo proto, bylo nutné předat objekt undoo instance
                    'to se stačilo zajistit tím, že po každé zmìnì se uloží hodnota hashe a test se provádí proti této
                    'hodní, pokud je shoda tak se duplicitní prvky nahrazují prvkem, který se nyní Pushne popUndoPop
                    objlstPopType = objUndoValue_Prev.PopUndo()

                    ' Restoring may produce new object instances. This rebinds history entries
                    ' that still refer to the instances that existed before the undo.
                    Call UpdUIHashCode(objUndoValue_Prev, objUndoValue_Second)
                    If objlstPopType IsNot Nothing Then

                        ' onPopUndo is raised for main steps only. The PopUndo results of
                        ' sub-steps are discarded.
                        RaiseEvent onPopUndo(objUndoValue_Prev.UndoObject, objlstPopType)

                    End If

                Next
                Me.m_Index = Index - 1

            Finally
                RaiseEvent onStepsListUpdated()

                Me.UnLockPush(LockPushHandle)
            End Try
        End Sub

        ''' <summary>
        ''' The position rule is the same as in Undo: a nonzero Index becomes current, and 0 redoes
        ''' one step. Example: with Count 5 and m_Index 2, Redo(4) replays 3 and 4 and sets m_Index
        ''' to 4. An Index not above m_Index, or past Count, does nothing.
        ''' </summary>
        Public Sub Redo(Optional ByVal Index As Integer = 0) 'krok vpred
            'Pokud se zde posune o více než má správnì by se mìlo aktualizovat UI. Zda je tato akce vùbec povolena
            Dim objUndoStep As UndoStep
            Dim objUndoValue_Prev As UndoValue
            Dim objUndoValue_Next As UndoValue
            Dim objlstPopType As List(Of UndoValue.PopUndoType)


            ' Povolit čtení pouze pro povolená data
            Dim LockPushHandle As Integer = Me.LockPush()
            Try
                'Pokud není index zadán zpracovává se jeden krok vpred
                If Index = 0 Then
                    Index = Me.m_Index
                Else
                    Index -= 1
                End If

                If Index < Me.m_Index Or Index >= Me.m_colUndoStep.Count Then Exit Sub
                Index += 1

                For index2 As Integer = Me.m_Index + 1 To Index
                    objUndoStep = CType(Me.m_colUndoStep.Item(index2), UndoStep)

                    objUndoValue_Next = objUndoStep.NextValue
                    objUndoValue_Prev = objUndoStep.PreviousValue

                    ' A step whose after-value was never captured is skipped but still counted, so
                    ' m_Index moves past it.
                    If objUndoValue_Next.UndoObject IsNot Nothing Then

                        objlstPopType = objUndoValue_Next.PopUndo()
                        Call UpdUIHashCode(objUndoValue_Next, objUndoValue_Prev)

                        'Projdou se subelementy a popWnou se také
                        For index3 As Integer = 0 To objUndoStep.SubSteps.Count - 1
                            Dim objUndoStepValue As UndoStep = objUndoStep.SubSteps.Item(index3)
                            Dim objSubUndoValue_Next As UndoValue = objUndoStepValue.NextValue
                            objUndoValue_Prev = objUndoStepValue.PreviousValue

                            If objSubUndoValue_Next.UndoObject IsNot Nothing Then

                                objSubUndoValue_Next.PopUndo()

                                Call UpdUIHashCode(objSubUndoValue_Next, objUndoValue_Prev)
                            End If

                        Next

                        If objlstPopType IsNot Nothing Then
                            RaiseEvent onPopUndo(objUndoValue_Next.UndoObject, objlstPopType)
                        End If
                    End If

                Next
                Me.m_Index = Index


            Finally
                RaiseEvent onStepsListUpdated()

                Me.UnLockPush(LockPushHandle)
            End Try

        End Sub

        ' Iterátor
        '--------------------------------------------------------------------------

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Dim Enumerator As System.Collections.IEnumerator = Me.m_colUndoStep.GetEnumerator
            Return Enumerator
        End Function
        ' Iterátor
        '--------------------------------------------------------------------------

        '--------------------------------------------------------------------------
        Private Function GetActualElement() As UndoStep
            ' With the counter above 0, this is the latest sub-step of the top step. Otherwise it
            ' is the top step itself.
            Dim objResult As UndoStep = Nothing
            Dim objUndoStep As UndoStep = (CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep))

            If Me.m_CountSubElement > 0 Then
                objResult = objUndoStep.SubSteps.Item(Me.m_CountSubElement - 1)
            Else
                objResult = objUndoStep
            End If
            Return objResult

        End Function

        ''' <summary>
        ''' Option Compare Text makes these string comparisons case-insensitive, so "Red" against
        ''' "red" returns True. An empty or Nothing Value on either side gives Null, meaning no
        ''' verdict.
        ''' </summary>
        Private Function SearchDuplicity(ByVal v_PrevUndo As UndoValue, ByVal v_NextUndo As UndoValue) As DuplicityEnum

            If v_PrevUndo.Value <> "" And v_NextUndo.Value <> "" Then

                If v_PrevUndo.Value = v_NextUndo.Value Then
                    Return (DuplicityEnum.True)
                Else
                    Return (DuplicityEnum.False)
                End If
            Else
                Return (DuplicityEnum.Null)
            End If
        End Function

        '--------------------------------------------------------------------------

        Private Sub GetNextUndoValue()
            ' Captures the after-state of the step or sub-step being closed. This happens only
            ' once, and only when the before-value names an object. A non-empty Key selects the
            ' keyed GetUndoValue overload, and a Nothing Key also counts as empty here.
            If Me.m_Index > 0 And Me.m_Index <= Me.m_colUndoStep.Count Then
                Dim objUndoStep As UndoStep = Me.GetActualElement
                Dim objPrevUndo As UndoValue = objUndoStep.PreviousValue

                If objUndoStep.NextValue.UndoObject Is Nothing And objPrevUndo.UndoObject IsNot Nothing Then

                    Dim objNextUndo As UndoValue

                    If objPrevUndo.Key <> "" Then
                        objNextUndo = objPrevUndo.UndoObject.GetUndoValue(objPrevUndo.ActionEnum, objPrevUndo.Key)
                    Else
                        objNextUndo = objPrevUndo.UndoObject.GetUndoValue(objPrevUndo.ActionEnum)
                    End If

                    objUndoStep.SetNext(objNextUndo)

                    Call UpdUIHashCode(objNextUndo, objPrevUndo)

                End If

            End If

        End Sub


        ''' <summary>
        ''' Entries of the two values are paired by position, so both must list the same keys in the
        ''' same order. If the counts differ, nothing is updated. A HashCode above zero counts as a
        ''' known identity. Example: position 0 holds hash 101 in CheckUndoValue and 202 in
        ''' NewUndoValue, so every reference to 101 anywhere in the history is rebound to the 202
        ''' instance.
        ''' </summary>
        Private Sub UpdUIHashCode(ByRef NewUndoValue As UndoValue, ByRef CheckUndoValue As UndoValue)
            Dim NewUI As UndoInstance
            Dim PrevUI As UndoInstance

            If CheckUndoValue.UndoInstances.Count = NewUndoValue.UndoInstances.Count Then

                For i As Integer = 1 To CheckUndoValue.UndoInstances.Count
                    PrevUI = CheckUndoValue.UndoInstances.Values(i - 1)

                    'Pokud byl objekt nalezen v předchození historické verzi tak může aktualizovat, pokud není najdena
                    'pak zůstane stejný. A tím se odkazuje ten samý object
                    If PrevUI.HashCode > 0 Then
                        NewUI = NewUndoValue.UndoInstances.Values(i - 1)

                        If NewUI.HashCode > 0 Then
                            If PrevUI.HashCode <> NewUI.HashCode Then
                                Dim v_TestHashCode As Integer = PrevUI.HashCode

                                ' Every step and sub-step is scanned, so the cost grows with
                                ' history length times the number of recorded instances.
                                For Each objNewUndoStep As UndoStep In Me.m_colUndoStep

                                    UpdHashCodeClassObjectByElement(objNewUndoStep, NewUI, v_TestHashCode)

                                    For Each objSubUndoStep As UndoStep In objNewUndoStep.SubSteps
                                        UpdHashCodeClassObjectByElement(objSubUndoStep, NewUI, v_TestHashCode)

                                    Next
                                Next
                            End If
                        Else
                            ' The new entry has no identity yet, so it inherits the earlier hash
                            ' and later rebinding treats both as the same object.
                            NewUI.SetHashCode(PrevUI.HashCode)

                        End If

                    End If

                Next

            End If
        End Sub

        ''' <summary>
        ''' Rebinds every reference in one step whose hash equals v_TestHashCode to
        ''' v_NewUI.Instance. When a matching entry's key differs from the new instance's Key, that
        ''' key is renamed throughout the history. The rename path needs Instance to be a
        ''' BaseElement, and AndAlso keeps the cast from running when nothing matched. If several
        ''' entries match, the last one's key is used.
        ''' </summary>
        Private Sub UpdHashCodeClassObjectByElement(ByRef objEle As UndoStep, ByRef v_NewUI As UndoInstance, ByVal v_TestHashCode As Integer)
            Dim v_Key As String = ""
            'objEle.Previous HashCode testte a nahradíte vše co odkazuje na stejný object, je jasné, že jedna se o stejný akt zásahu uživatelem, který
            'například považoval prvek za parent a změna se týkala stejného prvku či vlastnosti, teď není ale možné zjistit, jak stejný akt provést,
            'proto se jen aktualizuje nový hashcode
            If objEle.PreviousValue.HashCode = v_TestHashCode Then
                objEle.PreviousValue.UndoObject = v_NewUI.Instance
            End If
            'objEle.Previous UndoInstance 
            v_Key = ""
            Dim objUI As UndoInstance
            For i As Integer = 0 To objEle.PreviousValue.UndoInstances.Count - 1
                objUI = objEle.PreviousValue.UndoInstances.Values(i)
                If objUI.HashCode = v_TestHashCode Then
                    v_Key = objEle.PreviousValue.UndoInstances.Keys(i)
                    objUI.Instance = v_NewUI.Instance
                End If
            Next

            'Zajímá mě zda došlo k úpravě, pak je nutná aktualizace i u instnací obalovacího objektu
            If v_Key <> "" AndAlso v_Key <> CType(v_NewUI.Instance, BELSAZO.Element.BaseElement).Key Then
                Call UpdUIKeyFirstInstances(CType(v_NewUI.Instance, BELSAZO.Element.BaseElement).Key, v_Key, v_NewUI.Instance)
            End If
            'objEle.Next HashCode
            If objEle.NextValue.HashCode = v_TestHashCode Then
                objEle.NextValue.UndoObject = v_NewUI.Instance
            End If
            'objEle.Next UndoInstance
            v_Key = ""
            For i As Integer = 0 To objEle.NextValue.UndoInstances.Count - 1
                objUI = objEle.NextValue.UndoInstances.Values(i)
                If objUI.HashCode = v_TestHashCode Then
                    v_Key = objEle.NextValue.UndoInstances.Keys(i)
                    objUI.Instance = v_NewUI.Instance
                End If
            Next

            'Zajímá mě zda došlo k úpravě, pak je nutná aktualizace i u instnací obalovacího objektu
            If v_Key <> "" AndAlso v_Key <> CType(v_NewUI.Instance, BELSAZO.Element.BaseElement).Key Then
                Call UpdUIKeyFirstInstances(CType(v_NewUI.Instance, BELSAZO.Element.BaseElement).Key, v_Key, v_NewUI.Instance)
            End If

        End Sub

        Private Sub Remove(ByRef Index As Integer)
            Me.m_colUndoStep.Remove(Index)
        End Sub

        Public Sub UpdUIKeyFirstInstances(ByRef NewKey As String, ByRef OldKey As String, ByRef objInstance As BaseUndo)

            For Each objStep As UndoStep In Me.m_colUndoStep
                Dim objPrev As Dictionary(Of String, UndoInstance) = objStep.PreviousValue.UndoInstances

                ' Renames only where OldKey is the first entry and its stored hash equals
                ' objInstance's current GetHashCode. Keys(0) depends on the dictionary's
                ' enumeration order.
                If objPrev.ContainsKey(OldKey) AndAlso objStep.PreviousValue.UndoInstances.Keys(0) = OldKey AndAlso objStep.PreviousValue.UndoInstances.Item(OldKey).HashCode = objInstance.GetHashCode() Then
                    objPrev.Remove(OldKey)
                    objPrev.Add(NewKey, New UndoInstance(objInstance))
                End If
                objPrev = Nothing

                Dim objNext As Dictionary(Of String, UndoInstance) = objStep.NextValue.UndoInstances
                If objNext.ContainsKey(OldKey) AndAlso objStep.NextValue.UndoInstances.Keys(0) = OldKey AndAlso objStep.NextValue.UndoInstances.Item(OldKey).HashCode = objInstance.GetHashCode() Then
                    objNext.Remove(OldKey)
                    objNext.Add(NewKey, New UndoInstance(objInstance))
                End If
                objNext = Nothing

            Next objStep
        End Sub

        ''' <summary>
        ''' Renames OldKey to NewKey in every step regardless of position, then rebinds UndoObject
        ''' on values carrying the old hash. Two passes are needed because the old hash is known
        ''' only once the key has been found. If several steps hold the key, the last one found
        ''' supplies the hash.
        ''' </summary>
        Public Sub UpdUIKey(ByRef NewKey As String, ByRef OldKey As String, ByRef objInstance As BaseUndo)
            Dim v_Hash As Integer = objInstance.GetHashCode
            Dim v_OldHash As Integer = -1

            For Each objStep As UndoStep In Me.m_colUndoStep
                Dim objPrev As Dictionary(Of String, UndoInstance) = objStep.PreviousValue.UndoInstances

                If objPrev.ContainsKey(OldKey) Then
                    v_OldHash = objStep.PreviousValue.UndoInstances.Item(OldKey).HashCode
                    objPrev.Remove(OldKey)
                    objPrev.Add(NewKey, New UndoInstance(objInstance))
                End If
                objPrev = Nothing

                Dim objNext As Dictionary(Of String, UndoInstance) = objStep.NextValue.UndoInstances
                If objNext.ContainsKey(OldKey) Then
                    v_OldHash = objStep.NextValue.UndoInstances.Item(OldKey).HashCode
                    objNext.Remove(OldKey)
                    objNext.Add(NewKey, New UndoInstance(objInstance))
                End If
                objNext = Nothing

            Next objStep

            For Each objStep As UndoStep In Me.m_colUndoStep

                If v_OldHash.Equals(objStep.PreviousValue.HashCode) Then
                    objStep.PreviousValue.UndoObject = objInstance
                End If

                If v_OldHash.Equals(objStep.NextValue.HashCode) Then
                    objStep.NextValue.UndoObject = objInstance
                End If

            Next objStep
        End Sub

        Private Sub UpdHashCodeClassObjectByElement_(ByRef objEle As UndoStep, ByRef v_NewUI As UndoInstance, ByVal v_TestHashCode As Integer)
            'objEle.Previous HashCode testte a nahradíte vše co odkazuje na stejný object, je jasné, že jedna se o stejný akt zásahu uživatelem, který
            'například považoval prvek za parent a změna se týkala stejného prvku či vlastnosti, teď není ale možné zjistit, jak stejný akt provést,
            'proto se jen aktualizuje nový hashcode
            If objEle.PreviousValue.HashCode = v_TestHashCode Then
                objEle.PreviousValue.UndoObject = v_NewUI.Instance
            End If
            'objEle.Previous UndoInstance 
            Dim objUI As UndoInstance
            For Each objUI In objEle.PreviousValue.UndoInstances.Values
                If objUI.HashCode = v_TestHashCode Then
                    objUI.Instance = v_NewUI.Instance
                End If
            Next

            'objEle.Next HashCode
            If objEle.NextValue.HashCode = v_TestHashCode Then
                objEle.NextValue.UndoObject = v_NewUI.Instance
            End If
            'objEle.Next UndoInstance
            For Each objUI In objEle.NextValue.UndoInstances.Values
                If objUI.HashCode = v_TestHashCode Then
                    objUI.Instance = v_NewUI.Instance
                End If
            Next

        End Sub

    End Class


    Public Class UndoStep
        Public PreviousValue As UndoValue
        Public NextValue As UndoValue
        Public SubSteps As List(Of UndoStep) 'v případě, že se jedná o Update pak to jsou changed properties

        ''' <summary>
        ''' NextValue starts as an empty value with the same description. A Nothing UndoObject means
        ''' the after-state has not been captured yet, which GetNextUndoValue and Redo test.
        ''' </summary>
        Friend Sub New(ByVal v_PreviousValue As UndoValue)
            Me.SubSteps = New List(Of UndoStep)

            Me.PreviousValue = v_PreviousValue
            Me.NextValue = New UndoValue
            Me.NextValue.Description = Me.PreviousValue.Description
        End Sub

        Friend Sub SetNext(ByVal v_NextValue As UndoValue)
            Me.NextValue = v_NextValue
        End Sub

    End Class
End Namespace
