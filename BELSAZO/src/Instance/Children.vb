' A child collection bound to one father instance, which gives each added child a unique key and
' tells listeners before and after children are added or removed. Add decides which collection
' checks the key for uniqueness by looking at the father: a Scene's AllInstances, the AllInstances
' of the father's Parent.Parent, the father's Parent, or this collection itself. Each Remove
' overload reads the child's key, raises the before and after events around the base removal, and
' detaches the rename handler that Add attaches. When the father is a Scene, Add raises no add
' events and attaches no rename handler, so renames of those children do not reach the father.
Option Compare Text
Option Explicit On
Option Strict On

Namespace Instance
    Public NotInheritable Class Children
        Inherits BaseInstances

#Region "Private Declaration"
        Private m_InstanceFather As BaseInstance
#End Region

#Region "Events"
        Public Delegate Sub onBeforeAddingChildEventHandler(ByRef objInstance As BaseInstance, ByRef sKey As String)
        Public Event onBeforeAddingChild As onBeforeAddingChildEventHandler

        Public Delegate Sub onAfterAddingChildEventHandler(ByRef objInstance As BaseInstance, ByRef sKey As String)
        Public Event onAfterAddingChild As onAfterAddingChildEventHandler

        Public Delegate Sub onBeforeRemoveChildEventHandler(ByRef objInstance As BaseInstance, ByRef sKey As String)
        Public Event onBeforeRemoveChild As onBeforeRemoveChildEventHandler

        Public Delegate Sub onAfterRemoveChildEventHandler(ByRef sKey As String)
        Public Event onAfterRemoveChild As onAfterRemoveChildEventHandler
#End Region

#Region "New"
        ''' <summary>
        ''' The father is set once and has no setter; it may be Nothing, in which case Add checks
        ''' keys only within this collection.
        ''' </summary>
        Public Sub New(ByVal v_InstanceFather As BaseInstance)
            m_InstanceFather = v_InstanceFather

            Initialize()
        End Sub

        Private Sub Initialize()
            Try

                m_RicorsiveEnumerator = False

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' This class holds nothing of its own to release; the base call runs on every call, and
        ''' m_Disposed is set afterwards.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                ' Add code here to release the unmanaged resource.
            End If

            MyBase.Dispose(disposing)

            m_Disposed = True
        End Sub
#End Region

#Region "Public Property"
        Public ReadOnly Property InstanceFather() As BaseInstance
            Get
                InstanceFather = m_InstanceFather
            End Get
        End Property
#End Region

#Region "Overrides"
        ''' <summary>
        ''' An instance already in this collection is returned as is, with no new key and no events.
        ''' Otherwise an empty key becomes the child's class name, and the chosen collection's
        ''' Enumerate turns it into the key actually used. Because sKey is ByRef, the caller's
        ''' variable ends up holding that key.
        ''' </summary>
        Public Overrides Function Add(ByRef objInstance As BaseInstance, Optional ByRef sKey As String = "") As BaseInstance
            Dim bIsScene As Boolean = False

            If Me.Contains(objInstance) Then
                Add = objInstance
                Exit Function
            End If

            '' Enumera Instance 
            Dim v_Instances As BaseInstances

            If sKey = "" Then
                sKey = objInstance.GetType.Name
            End If

            ' 1) se child ha un padre (.Parent di child è valorizzato)
            ' 2)   se stesso padre di child è Scene allora non effettua controllo di unicità
            ' 3)   se stesso padre di child non è Scene (ha un padre) allora controlla se esiste l'oggetto con quel key e tipo
            ' 4) se non ha un padre
            ' 5)   se il padre di stesso ha i figli anche child, allora stesso effettua il controllo di unicità del key array
            ' 6)   se il padre non ha child allora padre effettua il controllo di univocità del key array e non stesso

            If Not m_InstanceFather Is Nothing Then
                ' For a father that is not a Scene: with no Parent, this collection checks the
                ' key. With a Parent but no Parent.Parent, or with no AllInstances there, the
                ' Parent collection checks it. Otherwise Parent.Parent.AllInstances checks it,
                ' unless it already contains the child, in which case this collection does.
                If Not TypeOf (m_InstanceFather) Is Scene Then
                    ' 1)
                    If Not m_InstanceFather.Parent Is Nothing Then
                        If Not m_InstanceFather.Parent.Parent Is Nothing Then
                            If Not m_InstanceFather.Parent.Parent.AllInstances Is Nothing Then
                                If m_InstanceFather.Parent.Parent.AllInstances.Contains(objInstance) Then
                                    v_Instances = Me
                                Else
                                    v_Instances = m_InstanceFather.Parent.Parent.AllInstances
                                End If
                            Else
                                v_Instances = m_InstanceFather.Parent
                            End If
                        Else
                            v_Instances = m_InstanceFather.Parent
                        End If
                    Else
                        v_Instances = Me
                    End If
                Else
                    ' For a Scene father, its AllInstances checks the key unless that is Nothing
                    ' or already holds the child. bIsScene also turns off the add events and the
                    ' rename handler below.
                    bIsScene = True
                    If Not CType(m_InstanceFather, Scene).AllInstances Is Nothing Then
                        If CType(m_InstanceFather, Scene).AllInstances.Contains(objInstance) Then
                            v_Instances = Me
                        Else
                            v_Instances = CType(m_InstanceFather, Scene).AllInstances
                        End If
                    Else
                        v_Instances = Me
                    End If
                End If
            Else
                v_Instances = Me
            End If

            ' Enumerate's result replaces sKey, and SetKey stores the same key on the child before
            ' it is placed anywhere.
            sKey = v_Instances.Enumerate(sKey, objInstance)
            objInstance.SetKey(sKey)

            'setta il key temporaneamente  per il controllo del child hierarchy key
            m_colElement.Add(objInstance, sKey)
            ' The child is put in m_colElement under its new key only for the UpdateHierarchyKeys
            ' call, then removed by that key before MyBase.Add stores it.
            v_Instances.UpdateHierarchyKeys(objInstance)

            m_colElement.Remove(sKey)

            If Not bIsScene Then
                ' The event arguments are ByRef, so a handler may swap the child or the key, and
                ' MyBase.Add receives whatever the handlers left.
                RaiseEvent onBeforeAddingChild(objInstance, sKey)
            End If

            Add = MyBase.Add(objInstance, sKey)

            If Not bIsScene Then
                RaiseEvent onAfterAddingChild(objInstance, sKey)
            End If

            If Not bIsScene Then
                ' The rename handler is attached only for a father that is not a Scene, but every
                ' Remove overload detaches it.
                AddHandler objInstance.onNameChanged, AddressOf RaiseEvent_ChildNameChanged
            End If

        End Function

        ''' <summary>
        ''' Only an index from 0 to Count is looked up. Any other index leaves objInstance Nothing,
        ''' so nothing is removed and no event fires.
        ''' </summary>
        Public Overrides Sub Remove(ByRef Index As Integer)
            Dim objInstance As BaseInstance = Nothing

            If Index >= 0 And Index <= Me.m_colElement.Count Then objInstance = CType(Me.m_colElement.Item(Index), BaseInstance)
            If Not objInstance Is Nothing Then

                Dim sKey As String = objInstance.Key

                ' The key is read before removal so both events get it; the after event receives
                ' only the key because the child is already gone.
                RaiseEvent onBeforeRemoveChild(objInstance, sKey)
                MyBase.Remove(Index)
                RemoveHandler objInstance.onNameChanged, AddressOf RaiseEvent_ChildNameChanged
                RaiseEvent onAfterRemoveChild(sKey)
            End If
        End Sub

        ''' <summary>
        ''' Finds the child by comparing hash codes over positions 1 to Count and takes the first
        ''' match. With no match there are no events and no base call.
        ''' </summary>
        Public Overrides Sub Remove(ByRef objElement As Element.BaseElement)
            Dim objInstance As BaseInstance = Nothing

            For iPos As Integer = 1 To Me.m_colElement.Count
                If m_colElement.Item(iPos).GetHashCode.Equals(objElement.GetHashCode()) Then
                    objInstance = CType(m_colElement.Item(iPos), BaseInstance)
                    Exit For
                End If
            Next
            If Not objInstance Is Nothing Then

                Dim sKey As String = objInstance.Key

                RaiseEvent onBeforeRemoveChild(objInstance, sKey)
                MyBase.Remove(objElement)
                RemoveHandler objInstance.onNameChanged, AddressOf RaiseEvent_ChildNameChanged
                RaiseEvent onAfterRemoveChild(sKey)
            End If
        End Sub

        ''' <summary>
        ''' Uses the same search as the element overload, matched against the HashCode carried in
        ''' v_HashCode.
        ''' </summary>
        Public Overrides Sub Remove(ByRef v_HashCode As Element.HashCodeType)
            Dim objInstance As BaseInstance = Nothing

            For iPos As Integer = 1 To Me.m_colElement.Count
                If m_colElement.Item(iPos).GetHashCode.Equals(v_HashCode.HashCode) Then
                    objInstance = CType(m_colElement.Item(iPos), BaseInstance)
                    Exit For
                End If
            Next
            If Not objInstance Is Nothing Then

                Dim sKey As String = objInstance.Key

                RaiseEvent onBeforeRemoveChild(objInstance, sKey)
                MyBase.Remove(v_HashCode)
                RemoveHandler objInstance.onNameChanged, AddressOf RaiseEvent_ChildNameChanged
                RaiseEvent onAfterRemoveChild(sKey)
            End If
        End Sub

        ''' <summary>
        ''' Only this overload also removes the child from a shared AllInstances, chosen as in Add:
        ''' the Scene father's AllInstances, or Parent.Parent.AllInstances for any other father when
        ''' every link exists. It removes there by the child's own Key, not by the Key argument.
        ''' </summary>
        Public Overrides Sub Remove(ByRef Key As String)
            Dim objInstance As BaseInstance = Nothing

            If Me.m_colElement.Contains(Key) Then objInstance = CType(Me.m_colElement.Item(Key), BaseInstance)
            If Not objInstance Is Nothing Then

                Dim sKey As String = objInstance.Key

                RaiseEvent onBeforeRemoveChild(objInstance, sKey)
                ' The push lock covers only the AllInstances removal and is handed back before
                ' MyBase.Remove runs.
                Dim iLockPush As Integer = Undo.UndoModule.g_UndoManager.LockPush
                If Not m_InstanceFather Is Nothing Then
                    If Not TypeOf (m_InstanceFather) Is Scene Then
                        If Not m_InstanceFather.Parent Is Nothing AndAlso _
                            Not m_InstanceFather.Parent.Parent Is Nothing AndAlso _
                            Not m_InstanceFather.Parent.Parent.AllInstances Is Nothing Then
                            m_InstanceFather.Parent.Parent.AllInstances.Remove(sKey)
                        End If
                    Else
                        If Not CType(m_InstanceFather, Scene).AllInstances Is Nothing Then
                            CType(m_InstanceFather, Scene).AllInstances.Remove(sKey)
                        End If
                    End If
                End If
                Undo.UndoModule.g_UndoManager.UnLockPush(iLockPush)
                MyBase.Remove(Key)
                RemoveHandler objInstance.onNameChanged, AddressOf RaiseEvent_ChildNameChanged
                RaiseEvent onAfterRemoveChild(sKey)

            End If
        End Sub

        ''' <summary>
        ''' Passes a child's rename on to the father's RaiseEvent_NameChanged; with no father the
        ''' rename goes nowhere.
        ''' </summary>
        Private Sub RaiseEvent_ChildNameChanged(ByVal sender As Element.BaseElement)
            If Not m_InstanceFather Is Nothing Then m_InstanceFather.RaiseEvent_NameChanged(sender)
        End Sub
#End Region

    End Class
End Namespace
