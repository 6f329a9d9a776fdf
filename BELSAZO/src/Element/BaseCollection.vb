' Keeps BaseElement objects in a one-based Visual Basic Collection and reports changes to them as
' events. Adding an element subscribes the collection to that element's onNameChanged, so a rename
' surfaces as onItemNameChanged. RemoveAll and both Remove overloads detach that handler and raise
' onRemove. Lookups and removals by HashCodeType or by element compare GetHashCode results in a
' linear scan, while Contains uses Equals. Derived classes share the protected m_colElement and
' raise the events through Rise_onAddNewItem and the FireEvent_ members.
Namespace Element

    Public Class BaseCollection
        Inherits Element.BaseElement
        Implements System.Collections.IEnumerable

#Region "Constructors and destructors"

        Public Sub New()

            MyBase.New()

            ' Creates the storage that every other member reads, so no member works on an instance
            ' built without it.
            initialize()

        End Sub

#End Region

#Region "Methods"

        Private Sub initialize()

            Try

                If (m_colElement Is Nothing) Then
                    m_colElement = New Collection
                Else
                    ' An existing collection is emptied through the overridable Remove, so each
                    ' element's rename handler is detached, onRemove fires and a derived class's
                    ' Remove override also runs.
                    For Each obj As BaseElement In m_colElement
                        Me.Remove(obj)
                    Next
                End If

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

        Public Overloads Overrides Sub Clear()

            Try

                ' Base state is reset first, then initialize empties the existing storage instead
                ' of creating a new Collection.
                MyBase.Clear()

                initialize()

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)

            If Not m_Disposed Then

                If (disposing) Then

                    If (Not m_colElement Is Nothing) Then
                        ' The collection owns its elements, so disposing it disposes each stored
                        ' element before the storage reference is dropped.
                        For Each obj As BaseElement In m_colElement
                            obj.Dispose()
                        Next

                        m_colElement = Nothing
                    End If

                End If

                ce = Nothing
            End If

            MyBase.Dispose(disposing)

            ' Setting the flag after the base Dispose makes later calls skip the element disposal.
            m_Disposed = True

        End Sub

#End Region

#Region "Variables"

        Protected m_colElement As Collection

        ''' <summary>
        ''' Scans positions 1 to Count, because the Collection is one-based, and returns the first
        ''' element whose GetHashCode equals HashCode.HashCode. It returns Nothing when nothing
        ''' matches, including when the collection is empty.
        ''' </summary>
        Public Overridable ReadOnly Property Item(ByVal HashCode As HashCodeType) As BaseElement
            Get

                For i As Integer = 1 To m_colElement.Count
                    If m_colElement.Item(i).GetHashCode().Equals(HashCode.HashCode) Then
                        Return m_colElement.Item(i)
                    End If
                Next

                Return Nothing

            End Get
        End Property

        Public Overridable ReadOnly Property Count() As Integer
            Get
                Return m_colElement.Count
            End Get
        End Property

#End Region

#Region "Events"

        Public Event onAddNewItem(ByVal source As Element.BaseElement)
        Public Event onRemove(ByVal source As Element.BaseElement)
        Public Event onItemNameChanged(ByVal source As Element.BaseElement)

#End Region

#Region "Functions"

        ''' <summary>
        ''' The function adds an element in the collection.
        ''' </summary>     
        ''' <param name="objElement"></param>
        ''' <returns></returns>
        Public Overridable Function Add(ByRef objElement As BaseElement) As BaseElement

            Try

                ' This exception is itself caught below and rethrown wrapped, like any other
                ' failure in Add.
                If (objElement Is Nothing) Then
                    Throw New BELSAZO.Exception.AddingOjectNullException
                End If

                ' The element is stored without a key, so only its position, hash code or Equals
                ' can find it later.
                Me.m_colElement.Add(objElement)
                ' This relay subscription is undone by RemoveAll and by both Remove overloads.
                AddHandler objElement.onNameChanged, AddressOf FireEvent_ItemNameChanged
                RaiseEvent onAddNewItem(objElement)

                Return objElement

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Function

        ''' <summary>
        ''' Derived classes need this, because a Visual Basic event can only be raised by the class
        ''' that declares it.
        ''' </summary>
        Protected Sub Rise_onAddNewItem(source As BaseElement)
            RaiseEvent onAddNewItem(source)
        End Sub

        ''' <summary>
        ''' Enumerates the underlying Collection directly, so elements come back in insertion order.
        ''' </summary>
        Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

            Return DirectCast(Me.m_colElement.GetEnumerator, IEnumerator)

        End Function

        Public Sub RemoveAll()
            ' Walks from last to first, so removing position i does not shift the positions still
            ' to be visited; with 3 items it removes 3, then 2, then 1. The elements are not
            ' disposed.
            For i As Integer = Me.m_colElement.Count To 1 Step -1
                Dim elemToDel As BaseElement = Me.m_colElement.Item(i)
                RemoveHandler elemToDel.onNameChanged, AddressOf FireEvent_ItemNameChanged
                Me.m_colElement.Remove(i)
                RaiseEvent onRemove(elemToDel)
            Next
        End Sub

        Public Overridable Sub Remove(ByRef objElement As BaseElement)
            For i As Integer = 1 To Me.m_colElement.Count
                ' Matches by hash code and stops at the first hit. Exit For matters because the
                ' loop bound was fixed at the starting Count, so continuing after a removal would
                ' read past the end. onRemove receives the argument rather than the stored
                ' instance.
                If Me.m_colElement.Item(i).GetHashCode().Equals(objElement.GetHashCode()) Then
                    Dim objStored As BaseElement = Me.m_colElement.Item(i)
                    RemoveHandler objStored.onNameChanged, AddressOf FireEvent_ItemNameChanged
                    Me.m_colElement.Remove(i)
                    RaiseEvent onRemove(objElement)
                    Exit For
                End If
            Next
        End Sub

        Public Overridable Sub Remove(ByRef v_HashCode As HashCodeType)
            For i As Integer = 1 To Me.m_colElement.Count
                ' Same single-removal scan, keyed by HashCodeType; here onRemove receives the
                ' stored instance.
                If Me.m_colElement.Item(i).GetHashCode().Equals(v_HashCode.HashCode) Then
                    Dim objElement As BaseElement = Me.m_colElement.Item(i)
                    RemoveHandler objElement.onNameChanged, AddressOf FireEvent_ItemNameChanged
                    Me.m_colElement.Remove(i)
                    RaiseEvent onRemove(objElement)
                    Exit For
                End If
            Next
        End Sub

        Public Overridable Function ToArray() As Array

            ' Declaring the upper bound as Count-1 gives Count slots, and an empty collection
            ' yields a zero-length array.
            Dim arO(Me.m_colElement.Count - 1) As Element.BaseElement

            Dim i As Integer = -1

            For Each obj As Element.BaseElement In Me.m_colElement
                i += 1
                arO(i) = obj
            Next

            Return arO

        End Function

        Public Function Contains(ByVal Element As BaseElement) As Boolean
            For Each obj As BaseElement In Me.m_colElement
                ' Matches with Equals, unlike Item and Remove, which compare hash codes.
                If obj.Equals(Element) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' FireEvent_Remove is a function that permites to be fired by child class.
        ''' </summary>
        ''' <param name="objElement"></param>
        ''' <remarks></remarks>
        Friend Sub FireEvent_Remove(ByRef objElement As BaseElement)
            RaiseEvent onRemove(objElement)
        End Sub

        ''' <summary>
        ''' FireEvent_ItemNameChanged is a function that permites to be fired by child class.
        ''' </summary>
        ''' <param name="objElement"></param>
        ''' <remarks></remarks>
        Friend Sub FireEvent_ItemNameChanged(objElement As BaseElement)
            ' This also serves as the handler attached to each added element's onNameChanged, so
            ' it forwards the renamed element.
            RaiseEvent onItemNameChanged(objElement)
        End Sub

#End Region

    End Class

End Namespace
