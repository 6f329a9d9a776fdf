' Adds string keys and a lazily rebuilt lookup cache to the element collection. Add gives the
' element a key from Enumerate, which appends the lowest free number when the requested key is
' already taken, stores it under that key and calls RefreshArrays; the Remove overloads also call
' RefreshArrays. RefreshArrays only grows the three parallel cache arrays and marks them stale,
' and the indexers rebuild them from the Collection on their next read, so several changes in a
' row cost one rebuild. Option Compare Text makes the = and Left comparisons in Add and Enumerate
' ignore letter case.
Option Compare Text

Namespace Element

    <System.ComponentModel.TypeConverter(GetType(BaseElementsConverter))>
    Public Class BaseElements
        Inherits Element.BaseCollection

#Region "Constructors and destructors"

        Public Sub New()

            MyBase.New()

            initialize()

        End Sub

        ''' <summary>
        ''' There is no explicit MyBase.New call, so Visual Basic runs the parameterless base
        ''' constructor first and m_colElement exists before initialize runs.
        ''' </summary>
        Public Sub New(ByVal v_Parent As Scene)

            m_Parent = v_Parent

            initialize()

        End Sub
        ''' <summary>
        ''' Because this is private, it runs alongside the base class's own initialize instead of
        ''' replacing it. ReDim x(2) gives three slots, indexes 0 to 2, and the cache starts out
        ''' marked stale.
        ''' </summary>
        Private Overloads Sub initialize()

            Try

                ReDim m_arObjects(2)
                ReDim m_arKeys(2)
                ReDim m_arILenghts(2)

                m_bRefreshArrays = True

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        Public Overloads Overrides Sub Clear()

            Try

                ' The base Clear empties the elements through the overridden Remove; initialize
                ' then resets the cache arrays to three slots.
                MyBase.Clear()

                initialize()

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)

            If Not m_Disposed Then

                If (disposing) Then

                    If Not (m_arObjects Is Nothing) Then
                        ReDim m_arObjects(-1)
                    End If
                    If Not (m_arKeys Is Nothing) Then
                        ReDim m_arKeys(-1)
                    End If
                    If Not (m_arILenghts Is Nothing) Then
                        ReDim m_arILenghts(-1)
                    End If

                End If

                m_arObjects = Nothing
                m_arKeys = Nothing
                m_arILenghts = Nothing

                m_Parent = Nothing
            End If

            ' The base Dispose then disposes the stored elements.
            MyBase.Dispose(disposing)

            m_Disposed = True

        End Sub

#End Region

#Region "Variables"

        Protected m_Parent As Scene

        ''' <summary>
        ''' This is True whenever the cache arrays may not match m_colElement. RefreshArrays sets it
        ''' and RefreshSpeedUpArray clears it.
        ''' </summary>
        Private m_bRefreshArrays As Boolean

        ''' <summary>
        ''' These three are parallel cache arrays: slot i holds Collection item i+1, its Key and
        ''' that Key's length. They can be longer than Count, and slots past Count-1 keep leftovers
        ''' that lookups never read.
        ''' </summary>
        Private m_arObjects() As BaseElement
        Private m_arKeys() As String
        Private m_arILenghts() As Integer

#End Region

#Region "Properties"

        Public Property Parent() As Scene
            Get
                Return Me.m_Parent
            End Get
            Set(ByVal value As Scene)
                Me.m_Parent = value
            End Set
        End Property

        ''' <summary>
        ''' Indexes are one-based like the Collection: with Count 3, indexes 1 to 3 read slots 0 to
        ''' 2. Zero, negative or too-large indexes return Nothing instead of throwing.
        ''' </summary>
        Default Public Overloads Overridable ReadOnly Property Item(ByVal iIndex As Integer) As BaseElement
            Get

                If (Me.m_bRefreshArrays) Then
                    Me.RefreshSpeedUpArray
                End If

                If iIndex >= 1 And iIndex <= Me.m_colElement.Count Then
                    Return Me.m_arObjects(iIndex - 1)
                Else
                    Return Nothing
                End If

            End Get
        End Property

        Default Public Overloads Overridable ReadOnly Property Item(ByVal strKey As String) As BaseElement

            Get

                If Me.m_arObjects.Length > 0 Then

                    If (Me.m_bRefreshArrays) Then
                        Me.RefreshSpeedUpArray
                    End If

                    ' The key length is checked first as a cheap filter before the string
                    ' comparison.
                    Dim iLength As Integer = strKey.Length

                    For i As Integer = 0 To Me.m_colElement.Count - 1
                        If Me.m_arILenghts(i) = iLength Then
                            ' This ordinal comparison is case-sensitive and ignores Option Compare
                            ' Text, so "element" does not find "Element" here. Contains(Key) and
                            ' Remove(Key) use the Collection's key lookup, which ignores case.
                            If String.CompareOrdinal(Me.m_arKeys(i), strKey) = 0 Then
                                Return Me.m_arObjects(i)
                            End If
                        End If
                    Next

                End If

                Return Nothing

            End Get

        End Property

#End Region

#Region "Events"

        Public Event onElementKeyChange(ByVal source As Element.BaseElement)

#End Region

#Region "Functions"

        Public Overridable Function Add(ByRef objElement As BaseElement, Optional ByRef sKey As String = "") As BaseElement

            Try

                If (objElement Is Nothing) Then
                    Throw New BELSAZO.Exception.AddingOjectNullException
                End If

                ' A blank key falls back to "Element".
                If (sKey = "") Then
                    sKey = "Element"
                End If

                sKey = Me.Enumerate(sKey, objElement)
                ' The key is read back after SetKey, so the Collection key matches whatever Key
                ' the element ends up with. Because sKey is ByRef, the caller's variable also
                ' receives that key. A duplicate key still makes Collection.Add throw, and the
                ' error comes back wrapped.
                objElement.SetKey(sKey)
                sKey = objElement.Key

                Me.m_colElement.Add(objElement, sKey)
                AddHandler objElement.onNameChanged, AddressOf FireEvent_ItemNameChanged

                ' This only marks the cache stale; the rebuild happens when an onAddNewItem
                ' handler, or any later caller, reads Item.
                Me.RefreshArrays()
                Rise_onAddNewItem(objElement)

                Return objElement

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Function

        Public Overridable Overloads Sub Remove(ByRef Key As String)
            ' A missing key changes nothing except marking the cache stale. This overload disposes
            ' the removed element after raising onRemove, which the index and element overloads do
            ' not do.
            If Me.m_colElement.Contains(Key) Then
                Dim obj As BaseElement = Me.m_colElement.Item(Key)
                RemoveHandler obj.onNameChanged, AddressOf FireEvent_ItemNameChanged
                Me.m_colElement.Remove(Key)
                Me.FireEvent_Remove(obj)
                obj.Dispose()
            End If

            Me.RefreshArrays()
        End Sub

        Public Overridable Overloads Sub Remove(ByRef lIndex As Integer)
            ' lIndex is a one-based Collection position, and the Collection's Item throws for
            ' positions outside 1 to Count instead of returning Nothing.
            If Me.m_colElement.Item(lIndex) IsNot Nothing Then
                Dim obj As BaseElement = Me.m_colElement.Item(lIndex)
                RemoveHandler obj.onNameChanged, AddressOf FireEvent_ItemNameChanged
                Me.m_colElement.Remove(lIndex)
                Me.FireEvent_Remove(obj)
            End If

            Me.RefreshArrays()
        End Sub

        Public Overloads Overrides Sub Remove(ByRef objElement As BaseElement)
            ' The base removal finds the element by hash code; the cache is then marked stale.
            MyBase.Remove(objElement)
            Me.RefreshArrays()
        End Sub

        Public Overloads Function Contains(ByVal Key As String) As Boolean
            Return Me.m_colElement.Contains(Key)
        End Function

        'Returns the given Key when not existing as already contained in the collection. 
        'The returned key is modified by adding numbers, if the passed key already exists
        Public Overridable Function Enumerate(ByVal strKey As String, ByVal objTestInstance As Element.BaseElement) As String
            Dim strElemKey As String
            Dim strEnd As String
            Dim nIndex() As Integer
            Dim iLastFound As Integer

            Try
                strKey = Trim(strKey)
                Dim strSearchTest As String = UCase(strKey)

                Dim strEnumerate As String = strKey
                Dim iLenght As Integer = strKey.Length
                'Check for Existance of the Collection Item

                Dim bKeyExists As Boolean = False

                ' The first pass only decides whether another element, skipping the instance being
                ' keyed as matched by Equals, already uses this key in any letter case.
                For Each objElement As BaseElement In Me.m_colElement
                    If Not objElement.Equals(objTestInstance) Then
                        strElemKey = UCase(objElement.Key)
                        If strElemKey = strSearchTest Then
                            bKeyExists = True
                            Exit For
                        End If
                    End If
                Next

                'If not found in the collection the Orginal Key string then return
                If Not bKeyExists Then
                    Return strEnumerate
                Else
                    'The Key already Exists
                    'Now Find out the Next Number to add to the Key to create a 
                    'new element for the collection

                    ' Create an array to accomodate with the Maximum Size of the collection
                    ReDim nIndex(Me.m_colElement.Count)
                    ' nIndex has Count+1 zero-filled slots, at least one more than the numbers
                    ' that can be recorded, so after sorting the leftover zeros always come before
                    ' the recorded numbers. iLastFound ends as the count of recorded numbers minus
                    ' one.
                    iLastFound = -1

                    For Each objElement As BaseElement In Me.m_colElement
                        strElemKey = UCase(objElement.Key)

                        'Is it in the searched type?
                        If Left(strElemKey, iLenght) = strSearchTest Then
                            'Save the number, dont take into Account Key Names greater than 32 bits
                            Dim iKeyLength As Integer = strElemKey.Length
                            ' A key equal to the prefix counts as number 0, so the clashing key
                            ' itself always records 0. Suffixes that do not start with a digit,
                            ' such as "X1", are skipped.
                            If iKeyLength <= iLenght Then strEnd = "0" Else strEnd = Right(strElemKey, iKeyLength - iLenght)
                            'Handle only Digit Keys
                            If Char.IsDigit(strEnd(0)) Then
                                Try
                                    ' A suffix that starts with a digit but is not numeric, such
                                    ' as "2b", fails conversion, and the catch undoes this
                                    ' increment so that slot is reused.
                                    iLastFound += 1
                                    'Handle Overflow problem
                                    'Convert Numbers greater than  2,147,483,647 as 2,147,483,646
                                    'which is very large but if converted to Integer can cause error
                                    If CDbl(strEnd) > 2147483647 Then
                                        nIndex(iLastFound) = 2147483646
                                    Else
                                        nIndex(iLastFound) = CInt(strEnd)
                                    End If
                                Catch
                                    'Handle Overflow problem
                                    iLastFound -= 1
                                End Try
                            End If
                        End If
                    Next

                    ' After sorting, the recorded numbers fill the last iLastFound+1 slots, so
                    ' bClearTopIndex points at the first of them and the loop looks for the first
                    ' gap between neighbours.
                    Array.Sort(nIndex)
                    Dim bFreeIndexFound As Boolean = False
                    Dim bClearTopIndex As Integer = nIndex.Length - iLastFound - 1
                    For iClear As Integer = bClearTopIndex To nIndex.Length - 1
                        ' Example: adding "Element" next to "Element", "Element1" and "Element3"
                        ' records 0, 1 and 3 in four slots, which sort to [0,0,1,3]. The scan
                        ' starts at slot 1, finds 3 > 1+1 at slot 3 and sets iLastFound to 2,
                        ' giving "Element2".
                        If nIndex(iClear) > nIndex(iClear - 1) + 1 Then ' > needed not >=
                            iLastFound = nIndex(iClear) - 1
                            bFreeIndexFound = True
                            Exit For
                        End If
                    Next
                    ' With no gap, the next number is one past the largest. Keys "Element" and
                    ' "Element1" sort to [0,0,1], so iLastFound becomes 2.
                    If Not bFreeIndexFound AndAlso nIndex.Length > 1 AndAlso iLastFound >= 0 Then iLastFound = nIndex(nIndex.Length - 1) + 1

                    'Modify the return Key string if modified as one altogether with
                    'the number found
                End If

                ' Only a positive number is appended, and it goes onto the trimmed key in its
                ' original letter case.
                If iLastFound > 0 Then strEnumerate = strKey & iLastFound.ToString()

                Return strEnumerate
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Function

#End Region

#Region "Subs And Functions"

        ''' <summary>
        ''' Marks the cache stale and grows the arrays only when Count exceeds their length, to
        ''' 2*Count+1 slots; 4 elements against 3 slots gives 9. The old contents are dropped
        ''' because the next read rebuilds them, and the arrays never shrink.
        ''' </summary>
        Protected Sub RefreshArrays()

            Me.m_bRefreshArrays = True

            If Me.m_colElement.Count > Me.m_arObjects.Length Then
                ReDim Me.m_arObjects(-1)
                ReDim Me.m_arObjects(Me.m_colElement.Count * 2)
                ReDim Me.m_arKeys(-1)
                ReDim Me.m_arKeys(Me.m_colElement.Count * 2)
                ReDim Me.m_arILenghts(-1)
                ReDim Me.m_arILenghts(Me.m_colElement.Count * 2)
            End If

        End Sub

        Private Sub RefreshSpeedUpArray()

            ' The flag is cleared first. The loop then copies each Collection item, its key and
            ' the key's length into slots 0 to Count-1, relying on RefreshArrays having made room
            ' for Count entries.
            Me.m_bRefreshArrays = False

            For i As Integer = 1 To Me.m_colElement.Count
                Me.m_arObjects(i - 1) = Me.m_colElement.Item(i)
                Me.m_arKeys(i - 1) = Me.m_arObjects(i - 1).Key
                Me.m_arILenghts(i - 1) = Me.m_arKeys(i - 1).Length
            Next

        End Sub

#End Region

    End Class

End Namespace
