' Combines three single-axis scale handles with a uniform scale drag of its own. When the
' interface is shown it creates one handle per axis, makes itself their Father, and keeps their
' linked instance in step with its own. StartAction and SetAction route each drag to the handle
' that matches Source, or scale all axes when Source is this object. StartAction must run first
' because it records the starting scale and mouse point. Events from the base and from the handles
' are re-raised as this class's own.
Imports BELSAZO.Shape

Public Class ScaleXYZ : Inherits Action
    Private m_objViewPort As Viewport
    Private m_OldScale As Point3D
    ''' <summary>
    ''' Mouse position at StartAction. SetAction measures the whole drag from here rather than from
    ''' the previous move, so each move recomputes from m_OldScale.
    ''' </summary>
    Private m_pntOldX, m_pntOldY As Integer

    Private WithEvents m_ScaleX As ScaleX
    Private WithEvents m_ScaleY As ScaleY
    Private WithEvents m_ScaleZ As ScaleZ

    Public Event BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean)
    Public Event onAction()

    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub
    Public Sub New(ByVal v_ShowInterface As Boolean)
        MyBase.New(v_ShowInterface)
        Initialize()
    End Sub
    ''' <summary>
    ''' The handles exist only when the interface is shown. Otherwise the fields stay Nothing, which
    ''' is why Dispose and InstanceLinked test them before use.
    ''' </summary>
    Private Sub Initialize()
        If (m_ShowInterface = True) Then
            m_ScaleX = New ScaleX
            m_ScaleY = New ScaleY
            m_ScaleZ = New ScaleZ
            m_ScaleX.Father = Me
            m_ScaleY.Father = Me
            m_ScaleZ.Father = Me
        End If
    End Sub
    ''' <summary>
    ''' Child handles are disposed only on an explicit dispose, but their references are dropped in
    ''' both cases. m_Disposed stops a second call from repeating that work.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (Not m_Disposed) Then
            If (disposing = True) Then
                If (m_ScaleX Is Nothing = False) Then : m_ScaleX.Dispose() : End If
                If (m_ScaleY Is Nothing = False) Then : m_ScaleY.Dispose() : End If
                If (m_ScaleZ Is Nothing = False) Then : m_ScaleZ.Dispose() : End If
            End If
            m_ScaleX = Nothing
            m_ScaleY = Nothing
            m_ScaleZ = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
    Private Sub Editors_onAction() Handles MyBase.onAction, m_ScaleX.onAction, m_ScaleY.onAction, m_ScaleZ.onAction
        RaiseEvent onAction()
    End Sub
    ''' <summary>
    ''' bCancel is ByRef both here and in the re-raised event, so a cancel set by a listener of this
    ''' class flows back to whoever raised the original event.
    ''' </summary>
    Private Sub Editors_BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose, m_ScaleX.BeforeDispose, m_ScaleY.BeforeDispose, m_ScaleZ.BeforeDispose
        RaiseEvent BeforeDispose(source, bCancel)
    End Sub

    Public Overrides Property InstanceLinked() As Instance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal Value As Instance.BaseInstance)
            MyBase.InstanceLinked = Value
            If (m_ScaleX Is Nothing = False) Then : m_ScaleX.InstanceLinked = Value : End If
            If (m_ScaleY Is Nothing = False) Then : m_ScaleY.InstanceLinked = Value : End If
            If (m_ScaleZ Is Nothing = False) Then : m_ScaleZ.InstanceLinked = Value : End If
        End Set
    End Property

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
        If (Source.Equals(m_ScaleX) = True) Then
            m_ScaleX.StartAction(EventArgs, objViewPort, Source)
        ElseIf (Source.Equals(m_ScaleY) = True) Then
            m_ScaleY.StartAction(EventArgs, objViewPort, Source)
        ElseIf (Source.Equals(m_ScaleZ) = True) Then
            m_ScaleZ.StartAction(EventArgs, objViewPort, Source)
        ElseIf (Source.Equals(Me) = True) Then
            ' Snapshot of the scale before the drag. SetAction always scales from this value, so
            ' successive mouse moves do not compound.
            m_OldScale = m_InstanceLinked.Scale
            m_objViewPort = objViewPort
            With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
                m_pntOldX = .X
                m_pntOldY = .Y
            End With
        End If
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
        If (Source.Equals(m_ScaleX) = True) Then
            m_ScaleX.SetAction(EventArgs, Source)
        ElseIf (Source.Equals(m_ScaleY) = True) Then
            m_ScaleY.SetAction(EventArgs, Source)
        ElseIf (Source.Equals(m_ScaleZ) = True) Then
            m_ScaleZ.SetAction(EventArgs, Source)
        ElseIf (Source.Equals(Me) = True) Then
            With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
                Dim ObjContainer As New Point2D(.X - m_pntOldX, .Y - m_pntOldY)
                ' Moving right and moving down both count as positive. A drag of (30, 20) gives
                ' nValue 50, and a drag of (30, -30) gives 0.
                Dim nValue As Single = ObjContainer.X + ObjContainer.Y
                ' Growth multiplies by 1 + n/100 and shrinking divides by 1 + |n|/100. So +50
                ' gives ×1.5 and -50 gives ×1/1.5 ≈ 0.667, equal drags either way cancel, and the
                ' factor stays above zero. nValue 0 takes the Else branch with a factor of 1.
                If (nValue > 0) Then
                    m_InstanceLinked.Scale = m_OldScale * (1 + (nValue / 100))
                Else
                    m_InstanceLinked.Scale = m_OldScale * (1 / (1 + (-nValue / 100)))
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds no geometry of its own; the visible parts are the per-axis handles.
    ''' </summary>
    Protected Overrides Sub CreateMesh()

    End Sub
End Class
