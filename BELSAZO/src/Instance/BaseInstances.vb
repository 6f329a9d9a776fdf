' Keeps a keyed collection of BaseInstance elements in two modes: a root collection that owns its
' elements, and a type-filtered view made by GetCollectionByType. The view shares its father's
' collection and forwards key lookups, additions and removals to it. Enumeration, counting and
' positional access follow GetEnumerator, which can walk the hierarchy depth-first through each
' element's Children. Add gives each new element a key made unique by Enumerate, then registers it
' with the owning Scene and notifies that scene inside an undo group. Option Compare Text makes
' the VB string comparisons here case-insensitive.
Option Compare Text

Imports System.Drawing.Design
Imports BELSAZO.Element
Imports Belsazo.Undo

Namespace Instance
    <System.ComponentModel.Editor(GetType(BaseInstancesEditor), GetType(UITypeEditor))>
    Public Class BaseInstances
        Inherits BELSAZO.Element.BaseElements

#Region "Definizione"
        'Enumerator Ricorsivo
        Protected m_RicorsiveEnumerator As Boolean

#End Region


#Region "Constructor"
        'Init
        Public Sub New()
            Me.Initialize()
        End Sub
        Public Sub New(v_Parent As Scene)
            Me.m_Parent = v_Parent

            Me.Initialize()
        End Sub
        'Figlio
        Public Sub New(ByVal v_Type As System.Type, v_FatherInstances As BaseInstances, Optional ByVal v_RicorsiveEnum As Boolean = True)
            Try
                ' Only a type with BaseElement among its base types passes; the walk gives up at
                ' the first base type in a System. or Microsoft. namespace.
                If SearchBaseType(v_Type, GetType(BaseElement)) = False Then Throw New Exception.Exception(New System.Exception("Tipo non consentito!"))
                Me.m_ChildType = v_Type

                Me.m_InstancesFather = v_FatherInstances
                ' A view stores no elements of its own: it points at the father's collection and
                ' parent, and m_ChildInstances switches Item, Count, Add and Remove into
                ' forwarding or enumerating mode.
                Me.m_colElement = v_FatherInstances.m_colElement
                Me.m_Parent = v_FatherInstances.m_Parent
                Me.m_ChildInstances = True

                Me.Initialize()

                ' Must follow Initialize, which sets the flag back to True and would otherwise
                ' overwrite the caller's choice.
                Me.m_RicorsiveEnumerator = v_RicorsiveEnum
            Catch ex As System.Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Shared by the constructors and Clear; it restores recursive enumeration as the default.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_RicorsiveEnumerator = True
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                ' A collection whose flag was False is back to recursive enumeration after Clear.
                Me.Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region


#Region "Verificatore"
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                ' A view only borrows its father's collection, so the reference is dropped before
                ' MyBase.Dispose runs; the base then sees Nothing instead of the father's live
                ' collection.
                If disposing AndAlso Me.m_ChildInstances Then
                    Me.m_colElement = Nothing
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
#End Region


#Region "Properties"
        Default Public Overloads ReadOnly Property Item(strKey As String) As BaseInstance
            Get
                ' A view looks the key up in its father without applying its type filter, so an
                ' element of any type can be returned.
                If Me.m_ChildInstances Then
                    Return Me.m_InstancesFather.Item(strKey)
                End If

                If Me.m_colElement.Contains(strKey) Then
                    Return Me.m_colElement.Item(strKey)
                ElseIf Me.m_RicorsiveEnumerator Then
                    Dim objEl, objItem As BaseInstance

                    For Each objEl In Me.m_colElement
                        objItem = Me.SearchItem(objEl, strKey)

                        If objItem Is Nothing = False Then Return objItem
                    Next
                End If

                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Checks an element's direct children before descending into any of them. For example, if
        ''' A has children B and X, and B has its own child X, then A's direct child X is returned.
        ''' </summary>
        Private Function SearchItem(ByVal objFather As BaseInstance, strKey As String) As BaseInstance
            If objFather.Children.Contains(strKey) Then
                Return objFather.Children.Item(strKey)
            End If

            Dim objEl, objItem As BaseInstance
            For Each objEl In objFather.Children
                objItem = Me.SearchItem(objEl, strKey)

                If objItem Is Nothing = False Then Return objItem
            Next

            Return Nothing
        End Function
        Default Public Overloads ReadOnly Property Item(ByVal HashCode As HashCodeType) As BaseElement
            Get
                ' Views and collections that are not Children collections scan their enumeration
                ' order, which may be recursive and type-filtered, comparing each GetHashCode with
                ' HashCode.HashCode. Only a plain Children collection uses the base lookup.
                If Me.m_ChildInstances Or TypeOf Me Is Children = False Then
                    Dim objIstanza As BaseInstance
                    For Each objIstanza In Me
                        If objIstanza.GetHashCode.Equals(HashCode.HashCode) = True Then
                            Return objIstanza
                        End If
                    Next
                    Return Nothing
                Else
                    Return MyBase.Item(HashCode)
                End If

            End Get
        End Property
        Default Public Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseInstance
            Get
                If Me.m_ChildInstances Or TypeOf Me Is Children = False Then
                    Dim objIstanza As BaseInstance
                    Dim iIndexII As Integer

                    ' Positions are 1-based in enumeration order, so 0 and any position past the
                    ' last element give Nothing. In a recursive root, position 2 is the first
                    ' top-level element's first child, if it has one.
                    If iIndex >= 0 Then
                        iIndexII = 1
                        For Each objIstanza In Me
                            If iIndexII = iIndex Then
                                Return objIstanza
                            End If
                            iIndexII += 1
                        Next
                    End If

                    Return Nothing
                Else
                    If iIndex >= 0 And iIndex <= Me.m_colElement.Count Then
                        Return Me.m_colElement.Item(iIndex)
                    Else : Return Nothing
                    End If
                End If
            End Get
        End Property
        Public Overrides ReadOnly Property Count() As Integer
            Get
                ' A view counts by walking its own enumeration, so only elements of its type are
                ' counted, including nested ones when recursive, and every call costs a full
                ' traversal.
                If Me.m_ChildInstances Then
                    Dim iCount As Integer = 0
                    Dim objIstanza As BaseInstance
                    For Each objIstanza In Me
                        iCount += 1
                    Next
                    Return iCount
                End If

                Return MyBase.Count
            End Get
        End Property
#End Region


#Region "Add"
        Public Overridable Overloads Function Add(ByRef objInstance As BaseInstance, Optional ByRef sKey As String = "") As BaseInstance
            Try
                Dim NewInstance As BaseInstance = Nothing

                If Me.m_ChildInstances Then
                    ' A view adds through its father, then raises its own onAddNewItem with the
                    ' element the father returned.
                    NewInstance = Me.m_InstancesFather.Add(objInstance, sKey)
                    Me.Rise_onAddNewItem(NewInstance)
                Else
                    If objInstance Is Nothing Then
                        Throw New Exception.AddingOjectNullException
                    End If

                    ' An element that is already present is returned as is, without re-keying or
                    ' registering it again.
                    If Me.Contains(objInstance) = True Then
                        Return objInstance
                    End If

                    ' sKey is ByRef, so the caller sees the key finally used. When no key is
                    ' given, the type name is used and then made unique: if one element keyed
                    ' Sphere already exists, the new one becomes Sphere1.
                    If sKey = "" Then
                        sKey = objInstance.GetType.Name
                    End If

                    sKey = Me.Enumerate(sKey, objInstance)

                    Dim UndoGroup As Integer
                    NewInstance = MyBase.Add(CType(objInstance, BaseElement), sKey)
                    ' The undo group opens after the base add and wraps the scene registrations
                    ' and the notification below; UnLockPush at the end closes it.
                    UndoGroup = UndoModule.g_UndoManager.LockPush()

                    ' In a Children collection the element is nested under InstanceFather. It is
                    ' listed in AllInstances when that father is the Scene itself, and its Father
                    ' is set to the owning instance when it differs.
                    If TypeOf (Me) Is Children = True Then
                        Dim InstParent As BaseInstance
                        InstParent = DirectCast(Me, Children).InstanceFather

                        If TypeOf (InstParent) Is Scene = True Then
                            DirectCast(InstParent, Scene).AllInstances.Add(NewInstance, NewInstance.Key)
                        End If

                        If InstParent Is Nothing = False AndAlso Not InstParent.Equals(objInstance.Father) Then
                            objInstance.Father = InstParent
                        End If

                        ' For other fathers, the Instances collection from SearchTrueParent
                        ' supplies the scene: when its m_Parent is a Scene, the element also goes
                        ' into that scene's AllInstances.
                        If Not (TypeOf (InstParent) Is Scene) Then
                            Dim instTrueParent As Instances = BaseInstance.SearchTrueParent(Me)

                            If instTrueParent Is Nothing = False Then
                                InstParent = instTrueParent.m_Parent

                                If TypeOf (InstParent) Is Scene = True Then
                                    DirectCast(InstParent, Scene).AllInstances.Add(NewInstance, NewInstance.Key)
                                End If
                            End If
                        End If
                    Else
                        ' In a top-level collection, only elements without a Father are also added
                        ' to the parent scene's Children.
                        Dim objScena As Scene = Me.Parent

                        If objScena Is Nothing = False And objInstance.Father Is Nothing Then
                            objScena.Children.Add(NewInstance, NewInstance.Key)
                        End If
                    End If

                    ' Editor instances trigger no notification; other elements call
                    ' onInstanceAdding on the scene reached through the element's Parent
                    ' collection.
                    If TypeOf objInstance Is Editing.Editor = False Then
                        Dim objParentInstances As BaseInstances = objInstance.Parent
                        If objParentInstances Is Nothing = False Then
                            Dim objParentScene As Scene = objParentInstances.Parent
                            If objParentScene Is Nothing = False Then

                                objParentScene.onInstanceAdding(objInstance)

                            End If
                        End If
                    End If

                    UndoModule.g_UndoManager.UnLockPush(UndoGroup)
                End If

                Return NewInstance
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function
#End Region


#Region "Remove"
        Public Overrides Sub Remove(ByRef Key As String)
            ' A view removes through its father; when the father is an Instances, its own Remove
            ' is called.
            If Me.m_ChildInstances Then
                Dim instBase As BaseInstances
                instBase = Me.m_InstancesFather

                If TypeOf instBase Is Instances Then
                    DirectCast(instBase, Instances).Remove(Key)
                Else : instBase.Remove(Key)
                End If
            Else
                ' The key is dropped from the owning scene's Children first, then from this
                ' collection only if present, so an unknown key changes nothing here.
                If TypeOf Me.Parent Is Scene = True Then
                    Me.Parent.Children.Remove(Key)
                End If

                If Me.m_colElement.Contains(Key) Then
                    MyBase.Remove(Key)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The array starts at the top-level count, grows when a recursive enumeration yields more
        ''' items, and is then trimmed to the items kept. If none are kept, the result is an empty
        ''' array.
        ''' </summary>
        Public Function ToArray(ByVal bOnlyVisible As Boolean) As Array
            Dim ArrInstance(Me.m_colElement.Count - 1) As BaseInstance
            Dim iIndex As Integer = -1
            Dim objInstance As BaseInstance

            For Each objInstance In Me
                If bOnlyVisible = False Or objInstance.Visible = True Then
                    iIndex += 1
                    If iIndex > ArrInstance.Length - 1 Then ReDim Preserve ArrInstance(iIndex)
                    ArrInstance(iIndex) = objInstance
                End If
            Next

            ReDim Preserve ArrInstance(iIndex)
            Return ArrInstance
        End Function

        Public Overrides Sub Remove(ByRef Index As Integer)
            ' Views and non-Children collections treat Index as a 1-based position in enumeration
            ' order, though it is checked against the top-level count before the walk.
            If Me.m_ChildInstances = True Or TypeOf Me Is Children = False Then
                If Index >= 0 And Index <= Me.m_colElement.Count Then
                    Dim iIndex As Integer = 1
                    Dim objInstance As BaseInstance

                    For Each objInstance In Me
                        If iIndex = Index Then
                            ' When a scene owns this collection, the matching element leaves the
                            ' scene's Children inside its own undo group before the base removal.
                            If TypeOf Me.Parent Is Scene = True Then
                                Dim UndoGuoup As Integer
                                UndoGuoup = UndoModule.g_UndoManager.LockPush()
                                Me.Parent.Children.Remove(CType(objInstance, BaseElement))
                                UndoModule.g_UndoManager.UnLockPush(UndoGuoup)
                            End If
                            MyBase.Remove(CType(objInstance, BaseElement))
                            Exit For
                        End If

                        iIndex += 1
                    Next
                End If
            Else
                If Index > 0 And Index <= Me.m_colElement.Count Then
                    MyBase.Remove(Index)
                End If
            End If
        End Sub
#End Region


#Region "Support Enumerator"
        ''' <summary>
        ''' Returns strKey trimmed when no other element has that key, ignoring case; otherwise a
        ''' number chosen below is appended. The walks follow GetEnumerator, so with recursion on,
        ''' keys anywhere in the hierarchy count as taken. objTestInstance is skipped so that an
        ''' element being re-keyed never clashes with itself.
        ''' </summary>
        Public Overrides Function Enumerate(strKey As String, ByVal objTestInstance As BaseElement) As String
            Try
                strKey = Trim(strKey)

                Dim strInstanceKey, strInstanceKeyDelta As String
                Dim bFound As Boolean
                Dim iIntegerKey, iIntegerKeyMax, iIndexArray As Integer
                Dim iRetu As Integer
                Dim iMax As Integer
                Dim strKeySearch As String

                strKeySearch = UCase(strKey)
                Enumerate = strKey

                iIndexArray = strKey.Length
                Dim bFatherFound As Boolean

                'Ricerca che se padre allora aggiungere un numero
                bFatherFound = False
                For Each objInstance As BaseInstance In Me
                    If objInstance.Equals(objTestInstance) = False Then
                        strInstanceKey = UCase(objInstance.Key)

                        If strInstanceKey = strKeySearch Then
                            bFatherFound = True
                            Exit For
                        End If
                    End If

                Next

                If bFatherFound = False Then
                    'siccome non è stato trovato il padre allora deve rimanere solo
                    Return Enumerate
                End If

                'Ricerca se figlio, ovvero se deve aggiungere un numero
                Dim aIntegerKey(Me.Count) As Integer
                ' aIntegerKey has Count + 1 slots, all 0. Suffixes fill it from the front, and
                ' unused slots stay 0.
                iIntegerKeyMax = -1

                For Each objInstance As BaseInstance In Me
                    If objInstance.Equals(objTestInstance) = False Then
                        strInstanceKey = UCase(objInstance.Key)

                        ' Keys that start with the searched key supply a suffix. The bare key
                        ' counts as 0, a suffix beginning with a digit is converted, and any other
                        ' suffix, as in BOXER for BOX, is ignored.
                        If Left(strInstanceKey, iIndexArray) = strKeySearch Then
                            iMax = strInstanceKey.Length


                            If iMax <= iIndexArray Then
                                strInstanceKeyDelta = "0"
                            Else
                                strInstanceKeyDelta = Right(strInstanceKey, iMax - iIndexArray)
                            End If

                            If Char.IsDigit(strInstanceKeyDelta(0)) = True Then
                                Try
                                    iIntegerKeyMax += 1
                                    ' The suffix string is compared as a number. Values above
                                    ' Integer.MaxValue are stored as MaxValue - 1, and a suffix
                                    ' that does not convert, such as 1A, throws and the Catch
                                    ' gives its slot back.
                                    If strInstanceKeyDelta > Integer.MaxValue Then
                                        aIntegerKey(iIntegerKeyMax) = Int32.MaxValue - 1
                                    Else
                                        If iIntegerKeyMax > aIntegerKey.Count - 1 Then
                                            ReDim Preserve aIntegerKey(iIntegerKeyMax)
                                        End If
                                        aIntegerKey(iIntegerKeyMax) = strInstanceKeyDelta
                                    End If
                                Catch
                                    iIntegerKeyMax -= 1
                                End Try
                            End If
                        End If
                    End If
                Next

                ' After sorting, the padding zeros come first and the collected values fill the
                ' last iIntegerKeyMax + 1 slots, which is where the loop starts.
                Array.Sort(Of Integer)(aIntegerKey)


                bFound = False
                ' The first gap ends the search with the number just below its upper end. Example:
                ' Box, Box1 and Box3 give 0, 1 and 3. With Count 3 the sorted array is 0, 0, 1, 3;
                ' the loop starts at slot 1, finds 3 > 1 + 1 and picks 2, giving Box2.
                For iIntegerKey = aIntegerKey.Length - iIntegerKeyMax - 1 To aIntegerKey.Length - 1
                    If iIntegerKey > 0 Then
                        If aIntegerKey(iIntegerKey) > aIntegerKey(iIntegerKey - 1) + 1 Then
                            iRetu = aIntegerKey(iIntegerKey) - 1
                            bFound = True
                            Exit For
                        End If
                    End If
                Next

                ' Without a gap, the number after the largest is used: Box and Box1 sort to 0, 0,
                ' 1, which gives 2 and so Box2. A result of 0 leaves the key unchanged.
                If bFound = False AndAlso aIntegerKey.Length > 1 AndAlso iIntegerKeyMax >= 0 Then iRetu = aIntegerKey(aIntegerKey.Length - 1) + 1

                If iRetu > 0 Then
                    Enumerate = strKey & iRetu.ToString
                End If

                Return Enumerate
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function

        ''' <summary>
        ''' Pairs an old key with its replacement for the batch overload of UpdateChildrenKeys.
        ''' </summary>
        Friend Structure UpdateKey
            Public [New], Old As String
        End Structure
        ''' <summary>
        ''' Re-keys an instance's shape and then its whole subtree inside one undo group. A changed
        ''' shape key, computed by Enumerator.GetNewKey, is recorded with UpdUIKey.
        ''' </summary>
        Friend Sub UpdateHierarchyKeys(ByVal v_objInstance As BaseInstance)
            Dim OldKey As String
            Dim NewKey As String

            Dim UndoGroup As Integer
            UndoGroup = UndoModule.g_UndoManager.LockPush()

            If Not v_objInstance.Shape Is Nothing Then
                OldKey = v_objInstance.Shape.Key
                NewKey = Enumerator.GetNewKey(OldKey, v_objInstance.Shape)

                If Not OldKey = NewKey Then
                    v_objInstance.Shape.SetKey(NewKey)
                    UndoModule.g_UndoManager.UpdUIKey(NewKey, OldKey, v_objInstance.Shape)
                End If
            End If


            Dim Once As Boolean = True

            ' Each pass re-enumerates every child's key against this collection and recurses into
            ' that child. Any rename sets Once so another full pass runs, and the loop ends only
            ' after a pass renames nothing.
            Do While Once = True

                Once = False

                For Each objInstance As BaseInstance In v_objInstance.Children
                    OldKey = objInstance.Key
                    NewKey = Me.Enumerate(objInstance.Key, objInstance)

                    If Not (NewKey = OldKey) Then
                        v_objInstance.Children.UpdateChildrenKeys(OldKey, NewKey)
                        Once = True
                    End If

                    Me.UpdateHierarchyKeys(objInstance)
                Next
            Loop

            UndoModule.g_UndoManager.UnLockPush(UndoGroup)
        End Sub
        ''' <summary>
        ''' Every old key is removed before any new key is added, and elements are staged in a
        ''' temporary BaseElements in between. This way renames that reuse another element's old
        ''' key, such as swapping A and B, don't collide.
        ''' </summary>
        Friend Sub UpdateChildrenKeys(ByVal Keys() As UpdateKey)
            Dim ElementTmp As BaseElement
            Dim Elements As New BaseElements

            For Each Key As UpdateKey In Keys
                If Not Key.Old = Key.[New] Then
                    ElementTmp = m_colElement.Item(Key.Old)
                    m_colElement.Remove(Key.Old)
                    Elements.Add(CType(ElementTmp, BaseInstance), Key.[New])
                End If
            Next

            For Each ElementTmp In Elements
                m_colElement.Add(CType(ElementTmp, BaseInstance), ElementTmp.Key)
            Next

            Elements.Clear()
            Elements.Dispose()

            Me.RefreshArrays()
        End Sub
        ''' <summary>
        ''' Renames one element in place; RefreshArrays runs even when the key is unchanged.
        ''' </summary>
        Friend Sub UpdateChildrenKeys(ByVal OldKey As String, ByVal NewKey As String)
            If Not OldKey = NewKey Then
                Dim ElementTmp As BaseElement

                ElementTmp = m_colElement.Item(OldKey)
                m_colElement.Remove(OldKey)
                m_colElement.Add(CType(ElementTmp, BaseInstance), NewKey)

                ElementTmp.SetKey(NewKey)
            End If
            Me.RefreshArrays()
        End Sub

        ''' <summary>
        ''' A typed view walks its father's elements filtered by m_ChildType, recursing as chosen. A
        ''' recursive collection walks its whole hierarchy depth-first. Otherwise the underlying
        ''' collection's flat enumerator is used.
        ''' </summary>
        Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
            If Not Me.m_ChildType Is Nothing Then
                Return New InstancesEnumerator(Me.m_InstancesFather, Me.m_ChildType, Me.m_RicorsiveEnumerator)
            ElseIf Me.m_RicorsiveEnumerator Then
                Return New InstancesEnumerator(Me)
            Else
                Return Me.m_colElement.GetEnumerator
            End If
        End Function
        ''' <summary>
        ''' The view shares this collection's elements; a type not derived from BaseElement makes
        ''' its constructor throw.
        ''' </summary>
        Public Function GetCollectionByType(ByVal v_Type As System.Type, Optional ByVal v_RicorsiveEnum As Boolean = True) As BaseInstances
            Return New BaseInstances(v_Type, Me, v_RicorsiveEnum)
        End Function
        ''' <summary>
        ''' Set only for views; while it is set, GetEnumerator filters by type.
        ''' </summary>
        Private m_ChildType As System.Type = Nothing
        Private m_ChildInstances As Boolean = False
        Private m_InstancesFather As BaseInstances
#End Region


#Region "Cerca derivazione"
        ''' <summary>
        ''' True when Search is Nothing or is one of myType's base types. myType itself is never
        ''' compared, and the walk returns False at the first base type in a System. or Microsoft.
        ''' namespace.
        ''' </summary>
        Private Function SearchBaseType(ByRef myType As System.Type, Search As System.Type) As Boolean
            If Search Is Nothing Then
                Return True
            ElseIf myType Is Nothing Then
                Return False
            ElseIf myType.BaseType Is Nothing Then
                Return False
            ElseIf myType.BaseType.FullName.StartsWith("System.") Then
                Return False
            ElseIf myType.BaseType.FullName.StartsWith("Microsoft.") Then
                Return False
            ElseIf myType.BaseType.Equals(Search) Then
                Return True
            Else
                Return SearchBaseType(myType.BaseType, Search)
            End If
        End Function
#End Region


#Region "Enumeratore Istanze"
        ''' <summary>
        ''' Walks the hierarchy depth-first, each parent before its children, keeping its place in a
        ''' stack of frames. A Level 0 frame carries no instance, only the 1-based top-level
        ''' position. A deeper frame carries an instance and the 1-based index of its next child.
        ''' For top-level A, with children A1 and A2, followed by B, the order is A, A1, A2, B.
        ''' </summary>
        Private Class InstancesEnumerator
            Implements Collections.IEnumerator

            Private m_BaseInstances As BaseInstances
            Private m_SearchType As System.Type
            Private m_CurrentInstance As BaseInstance
            Private m_InstanceStack As New Generic.Stack(Of InstanceStack)

            Private m_Ricorsive As Boolean = True

            Private Structure InstanceStack
                Public Instance As BaseInstance
                Public Index As Integer
                Public Level As Integer

                Public Sub New(ByVal v_Instance As BaseInstance, ByVal v_Index As Integer,
                               ByVal v_Level As Integer)
                    Me.Instance = v_Instance
                    Me.Index = v_Index
                    Me.Level = v_Level
                End Sub

            End Structure

#Region "Costruttori"
            Public Sub New(ByVal BaseInstances As BaseInstances)
                Me.m_BaseInstances = BaseInstances
                Me.m_SearchType = Nothing
                Me.Reset()
            End Sub
            Public Sub New(ByVal BaseInstances As BaseInstances, ByVal SearchType As System.Type, Optional ByVal v_Ricorsive As Boolean = True)
                Me.m_BaseInstances = BaseInstances
                Me.m_SearchType = SearchType
                Me.m_Ricorsive = v_Ricorsive
                Me.Reset()
            End Sub
#End Region

#Region "Interfaccia IEnumerator"
            'Gestione deli'interfacia Enumerator
            Public ReadOnly Property Current() As Object Implements Collections.IEnumerator.Current
                Get
                    ' Before the first MoveNext, Reset has set this to the first top-level
                    ' element, or to Nothing when the collection is empty.
                    Return Me.m_CurrentInstance
                End Get
            End Property
            'Muove l'enumeratore
            Public Function MoveNext() As Boolean Implements Collections.IEnumerator.MoveNext
                Dim objInstance As BaseInstance
                Dim ActualIndex, ActualLevel As Integer
                Dim ActualInstance As BaseInstance
                Dim IndexCount As Integer
                Dim utfFatherType As Type

                ' An empty stack means a fresh start. The top-level frame at position 1 and the
                ' first element's frame are pushed. That element is then yielded, or skipped by a
                ' recursive MoveNext when its type doesn't match.
                If Me.m_InstanceStack.Count = 0 Then
                    'L'intanziazione è appena avvenuta per cui 

                    If Me.m_BaseInstances.Count > 0 Then
                        Me.m_InstanceStack.Push(New InstanceStack(Nothing, 1, 0))

                        Me.m_CurrentInstance = Me.m_BaseInstances.m_colElement.Item(1)
                        Me.m_InstanceStack.Push(New InstanceStack(Me.m_CurrentInstance, 1, 1))

                        utfFatherType = Me.m_CurrentInstance.GetType
                        If Me.SearchBaseType(utfFatherType, Me.m_SearchType) = True Then
                            Return True
                        Else
                            Return Me.MoveNext
                        End If
                    End If

                    Return False
                End If

                'Finche c'è qualcosa nella pila di staccking, prima preleviamo
                'l'ultimo elemento aggiunto.
                Dim IndexFather As Integer
                ' Pops finished frames until one still has work: a Level 0 frame within the
                ' top-level count, or a deeper frame whose next child index is within its child
                ' count. The child count is taken as 0 when recursion is off. The loop also stops
                ' when the stack runs empty.
                Do
                    With Me.m_InstanceStack.Pop
                        ActualIndex = .Index
                        ActualInstance = .Instance
                        ActualLevel = .Level
                    End With

                    'Test output
                    'Note: l'== 0 stà a significare che è il primo
                    If Not ActualInstance Is Nothing Then
                        If Me.m_Ricorsive = True Then
                            IndexFather = ActualInstance.Children.Count
                        Else : IndexFather = 0
                        End If
                    Else : IndexFather = 0
                    End If

                Loop Until (ActualIndex <= m_BaseInstances.m_colElement.Count And ActualLevel = 0) Or
                    (ActualIndex <= IndexFather And ActualLevel > 0) Or m_InstanceStack.Count = 0


                If ActualIndex <= Me.m_BaseInstances.m_colElement.Count And ActualLevel < 0 Or
                    (ActualIndex <= IndexFather And ActualLevel > 0) Or IndexFather = 0 Then

                    ' A deeper frame with children left goes back on the stack and is handled
                    ' below. Otherwise the walk moves to the next top-level position, and running
                    ' past the last one ends the enumeration.
                    If ActualIndex <= IndexFather Then
                        Me.m_InstanceStack.Push(New InstanceStack(ActualInstance, ActualIndex, ActualLevel))
                    Else
                        ActualIndex += 1
                        If ActualIndex <= Me.m_BaseInstances.m_colElement.Count Then
                            Me.m_InstanceStack.Push(New InstanceStack(Nothing, ActualIndex, 0))
                            Me.m_CurrentInstance = Me.m_BaseInstances.m_colElement.Item(ActualIndex)
                            Me.m_InstanceStack.Push(New InstanceStack(Me.m_CurrentInstance, 1, 1))
                            utfFatherType = Me.m_CurrentInstance.GetType
                            If Me.SearchBaseType(utfFatherType, Me.m_SearchType) = True Then
                                Return True
                            Else
                                Return Me.MoveNext
                            End If

                        Else : Return False
                        End If
                    End If
                Else
                    Return False
                End If


                ' The parent's frame is bumped to the following child index, and a frame for the
                ' child is pushed, so the next call looks at that child's own children first.
                If Me.m_Ricorsive = True AndAlso ActualIndex <= ActualInstance.Children.Count Then
                    For IndexCount = ActualIndex To ActualInstance.Children.Count
                        objInstance = ActualInstance.Children.Item(IndexCount)
                        If ActualLevel > 0 Then
                            Dim StackInside As InstanceStack = Me.m_InstanceStack.Pop
                            StackInside.Index = IndexCount + 1
                            Me.m_InstanceStack.Push(StackInside)
                        End If

                        Dim objChildren As BaseInstance
                        objChildren = objInstance
                        Me.m_InstanceStack.Push(New InstanceStack(objInstance, 1, ActualLevel + 1))

                        Me.m_CurrentInstance = objChildren
                        utfFatherType = objChildren.GetType
                        ' An element that fails the type test is skipped, but its frame stays on
                        ' the stack, so its descendants are still visited and can match.
                        If Me.SearchBaseType(utfFatherType, Me.m_SearchType) = True Then
                            Return True
                        Else
                            Return Me.MoveNext
                        End If
                    Next
                End If

                Me.m_InstanceStack.Pop()

                Return Me.MoveNext
            End Function
            'Reset dell'index esaminato
            Public Sub Reset() Implements Collections.IEnumerator.Reset
                ' Clearing the stack makes the next MoveNext start again from the first top-level
                ' element.
                If Me.m_BaseInstances.m_colElement.Count >= 1 Then
                    Me.m_CurrentInstance = Me.m_BaseInstances.m_colElement.Item(1)
                Else
                    Me.m_CurrentInstance = Nothing
                End If

                Me.m_InstanceStack.Clear()
            End Sub
#End Region

            ''' <summary>
            ''' Unlike the outer SearchBaseType, this also accepts myType equal to Search. That test
            ''' runs only after the framework checks, so a type whose direct base is in a System. or
            ''' Microsoft. namespace yields False even when it is Search itself.
            ''' </summary>
            Private Function SearchBaseType(ByRef myType As System.Type, Search As System.Type) As Boolean
                If Search Is Nothing Then
                    Return True
                ElseIf myType Is Nothing Then
                    Return False
                ElseIf myType.BaseType Is Nothing Then
                    Return False
                ElseIf myType.BaseType.FullName.StartsWith("System.") Then
                    Return False
                ElseIf myType.BaseType.FullName.StartsWith("Microsoft.") Then
                    Return False
                ElseIf myType.Equals(Search) Then
                    Return True
                ElseIf myType.BaseType.Equals(Search) Then
                    Return True
                Else
                    Return SearchBaseType(myType.BaseType, Search)
                End If
            End Function
        End Class
#End Region


    End Class
End Namespace
