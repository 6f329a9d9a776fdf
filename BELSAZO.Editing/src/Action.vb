Imports BELSAZO

''' <summary>
''' Base of the editing handles. A press on a handle starts the action on its topmost Action with
''' the handle as Source; each move with a button held sets it and raises onAction, until release.
''' </summary>
Public MustInherit Class Action
    Inherits Editor

    Protected m_ShowInterface As Boolean

    Private m_objViewPort As Viewport
    Private WithEvents m_EventControl As Control
    Private m_UndoHandle As Integer

    Public Event onAction()

    Public Sub New()
        MyBase.New(Point3D.One)
    End Sub
    Public Sub New(ByVal v_ShowInterface As Boolean)
        MyBase.New(Point3D.One)
        m_ShowInterface = v_ShowInterface
    End Sub

    Friend Overridable Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
    End Sub
    Friend Overridable Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
    End Sub

    ''' <summary>
    ''' The Action at the top of the Father chain, which routes by Source to the grabbed handle.
    ''' </summary>
    Private Function TopAction() As Action
        Dim objAction As Action = Me
        While TypeOf objAction.Father Is Action
            objAction = CType(objAction.Father, Action)
        End While
        Return objAction
    End Function

    ''' <summary>
    ''' While the button is held the viewport sends moves to its selected instance, which a handle
    ''' never is, so the drag follows the viewport's control until the button is released.
    ''' </summary>
    Private Sub Action_MouseDown(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseDown
        m_objViewPort = e.Viewport
        m_EventControl = e.Viewport.EventControl
        ' The drag is one undo step: what each move changes is recorded inside it.
        m_UndoHandle = m_InstanceLinked.PushActionStart(Instance.BaseInstance.UndoAction.traslation)
        TopAction().StartAction(e, m_objViewPort, Me)
    End Sub
    Private Sub m_EventControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_EventControl.MouseMove
        If e.Button = MouseButtons.None Then Exit Sub
        TopAction().SetAction(New Viewport.ViewportEventArgs(m_objViewPort, e), Me)
        RaiseEvent onAction()
    End Sub
    Private Sub m_EventControl_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_EventControl.MouseUp
        m_EventControl = Nothing
        m_InstanceLinked.PushActionEnd(m_UndoHandle)
    End Sub
End Class
