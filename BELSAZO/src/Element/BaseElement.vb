' Base for every element, giving each one a name, a key and a fixed hash identity, with name
' changes recorded for undo. The key comes from the global Enumerator registry and is returned to
' it on disposal, or else it is the type name; it is cleared when the element is detached. Load
' replaces a shared list of loading links, runs the base loader, then pairs entries whose link
' equals another's id and joins connections of the same type. Option Compare Text makes those id
' and link comparisons case-insensitive.
Option Compare Text

Imports BELSAZO.Element.Enumerator.Value

Namespace Element
    ''' <summary>
    ''' Base Element class of all elements, holds the Name and Key for all Elements
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BaseElement
        Inherits BELSAZO.XML
        Implements BELSAZO.Undo.IUndo(Of BaseElement.UndoAction)

#Region " Attributes "

#Region "LoadingLink"

        ''' <summary>
        ''' One pending link from loading: the element, its own id and the id of the element it
        ''' points to; an empty id or link is never matched.
        ''' </summary>
        Protected Structure LoadingLink
            Public instance As BaseElement
            Public id As String
            Public link As String

            Public Sub New(ByVal v_instance As BaseElement, ByVal v_id As String, ByVal v_link As String)
                instance = v_instance
                id = v_id
                link = v_link
            End Sub
        End Structure

#End Region

#Region "UndoAction"

        Public Enum UndoAction
            name
        End Enum

#End Region

#End Region

#Region " Member Attributes "

#Region "Name"

        Public Event onNameChanged(ByVal sender As BaseElement)
        Protected m_Name As String
#End Region

#Region "Key"
        ''' <summary>
        ''' Holds either the registry key or the type name, as chosen in Initialize; it becomes an
        ''' empty string when Parent is set to Nothing.
        ''' </summary>
        Protected m_strKey As String
        Protected m_bGlobalEnumerator As Boolean
#End Region

#Region "Parent"
        Protected ce As BaseElements


#End Region

#Region "LoadingLink"
        ''' <summary>
        ''' Shared by every element and replaced by a new list at the start of each Load.
        ''' </summary>
        Protected Shared m_LoadingLinks As List(Of LoadingLink)

#End Region

        Private m_HashCode As Integer = 0
        Private Shared s_LastHashCode As Integer = 0

#End Region

#Region " Constructors "

        Sub New()
            m_bGlobalEnumerator = False
            Initialize()
        End Sub

        Public Sub New(ByVal v_GlobalEnumerator As Boolean)
            m_bGlobalEnumerator = v_GlobalEnumerator
            Initialize()
        End Sub

        ''' <summary>
        ''' Name always restarts as the runtime type name, so Clear also resets a renamed element; a
        ''' registry key is requested only for elements built with the global flag.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_Name = Me.GetType.Name
                If m_bGlobalEnumerator Then
                    m_strKey = Enumerator.GetNewKey(m_Name, Me)
                Else : m_strKey = m_Name
                End If

            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

#End Region

#Region " Methods "

        Public Overridable Sub Clear()
            Try
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Removing the key from the store
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The flag lets the registry key be removed only once even if Dispose runs again,
            ' while the base Dispose is still called each time.
            If Not m_Disposed Then
                If m_bGlobalEnumerator Then
                    Enumerator.RemoveKey(m_strKey)
                End If
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#Region " Name "

        <System.ComponentModel.Category("Element"), _
        System.ComponentModel.DisplayName("Name")> _
        Public Overridable Property Name() As String
            Get
                Name = m_Name
            End Get
            Set(ByVal Value As String)
                ' The assignment and the event sit between the start and the end of one undo
                ' action, matched by the returned ID.
                Dim ActionID As Integer = PushActionStart(UndoAction.name)
                m_Name = Value
                RaiseEvent onNameChanged(Me)
                PushActionEnd(ActionID)
            End Set
        End Property
#End Region

#Region " Key "

        <System.ComponentModel.Browsable(False)> _
        Public Overridable ReadOnly Property Key() As String
            Get
                Key = m_strKey
            End Get
        End Property

        Friend Sub SetKey(ByVal value As String)
            m_strKey = value
        End Sub


#End Region

#Region " Parent "
        <System.ComponentModel.Browsable(False)> _
        Public Property Parent() As BaseElements
            Get
                Parent = ce
            End Get
            Set(ByVal Value As BaseElements)
                Try
                    ce = Value
                    If ce Is Nothing Then m_strKey = ""
                Catch ex As System.Exception
                    Throw New BELSAZO.Exception.Exception(ex)
                End Try
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Both operators call A.Equals, so A must not be Nothing.
        ''' </summary>
        Public Shared Operator =(ByVal A As BaseElement, ByVal B As BaseElement) As Boolean
            Return A.Equals(B)
        End Operator

        Public Shared Operator <>(ByVal A As BaseElement, ByVal B As BaseElement) As Boolean
            Return Not A.Equals(B)
        End Operator

        Public Overrides Function GetHashCode() As Integer
            If m_HashCode = 0 Then
                ' The hash is the element's identity (undo, saved links, lists of what is saved), so
                ' each element gets a number of its own, above zero: Mono gives the object hash of a
                ' collected object to new ones, and its hashes can be negative.
                m_HashCode = Threading.Interlocked.Increment(s_LastHashCode)
            End If
            ' The first call on the first element returns 1, and the next new element gets 2; once
            ' set, the value never changes.
            Return m_HashCode
        End Function

        Friend Sub RaiseEvent_NameChanged(ByVal sender As BaseElement)
            RaiseEvent onNameChanged(If(sender Is Nothing, Me, sender))
        End Sub

        Public Overloads Function PushActionStart(ByVal v_UndoAction As BaseElement.UndoAction) As Integer Implements BELSAZO.Undo.IUndo(Of BaseElement.UndoAction).PushActionStart
            ' The cast to System.Enum sends the call to the overload that takes System.Enum.
            Return PushActionStart(CType(v_UndoAction, System.Enum))
        End Function

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                ' Restoring goes through the Name setter, so it raises onNameChanged and opens an
                ' undo action of its own.
                Case UndoAction.name : Name = r_UndoValue.Value
            End Select
        End Sub

        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue
            Dim r_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.name
                    r_UndoValue.Value = Name
                    r_UndoValue.Description = "Changing name '" & m_Name & "'"
            End Select
            Return r_UndoValue
        End Function

        Public Overrides Function Load(ByVal v_Stream As System.IO.Stream, ByVal v_CreateClass As Boolean) As Object
            ' The list is replaced before the base load and resolved only after it returns, so any
            ' entries added during this load can be matched with each other.
            m_LoadingLinks = New List(Of LoadingLink)
            Load = MyBase.Load(v_Stream, v_CreateClass)
            SetLastLoadingLinks()
        End Function

        ''' <summary>
        ''' Each entry is tried first as the holder of a link, then as the target of other entries'
        ''' links. When a check removes entries, the list has changed under the For Each, so the
        ''' scan restarts. Example: A (id "1", no link) and B (id "2", link "1"): at A the second
        ''' check finds B, sets B's LinkedConnection to A, removes B and restarts, and A alone then
        ''' matches nothing.
        ''' </summary>
        Private Sub SetLastLoadingLinks()
            For Each v In m_LoadingLinks
                Dim count As Integer = m_LoadingLinks.Count
                CheckLoadingLinkByID(v)
                If count = m_LoadingLinks.Count Then
                    CheckLoadingLinkByLink(v)
                    If count <> m_LoadingLinks.Count Then
                        SetLastLoadingLinks()
                        Exit Sub
                    End If
                Else
                    SetLastLoadingLinks()
                    Exit Sub
                End If
            Next
            m_LoadingLinks.RemoveRange(0, m_LoadingLinks.Count)
        End Sub


        ''' <summary>
        ''' ByRef, so the caller's copy is reset to an empty LoadingLink once its entry is removed;
        ''' Exit Sub leaves the loop right after the removal.
        ''' </summary>
        Protected Sub CheckLoadingLinkByID(ByRef v_LoadingLink As LoadingLink)
            If v_LoadingLink.link <> "" Then
                For Each v In m_LoadingLinks
                    If v_LoadingLink.link = v.id Then
                        ConnectLoadingLinks(v_LoadingLink, v)
                        m_LoadingLinks.Remove(v_LoadingLink)
                        v_LoadingLink = Nothing
                        Exit Sub
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Calls itself after each match, so several entries linking to the same id are all
        ''' connected and removed, each in a fresh loop.
        ''' </summary>
        Protected Sub CheckLoadingLinkByLink(ByVal v_LoadingLink As LoadingLink)
            If v_LoadingLink.id <> "" Then
                For Each v In m_LoadingLinks
                    If v_LoadingLink.id = v.link Then
                        ConnectLoadingLinks(v, v_LoadingLink)
                        m_LoadingLinks.Remove(v)
                        CheckLoadingLinkByLink(v_LoadingLink)
                        Exit Sub
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The instance holding the link gets LinkedConnection set to the one whose id matched; the
        ''' pair is ignored unless both are connections of exactly the same runtime type.
        ''' </summary>
        Protected Overridable Sub ConnectLoadingLinks(ByVal IDLoadingLink As LoadingLink, ByVal LinkLoadingLink As LoadingLink)
            If Not TypeOf IDLoadingLink.instance Is BELSAZO.Node.Connection.BaseConnection Or Not TypeOf LinkLoadingLink.instance Is BELSAZO.Node.Connection.BaseConnection Then Exit Sub
            If Not IDLoadingLink.instance.GetType.Equals(LinkLoadingLink.instance.GetType) Then Exit Sub

            CType(IDLoadingLink.instance, BELSAZO.Node.Connection.BaseConnection).LinkedConnection = CType(LinkLoadingLink.instance, BELSAZO.Node.Connection.BaseConnection)
        End Sub

#End Region

    End Class
End Namespace
