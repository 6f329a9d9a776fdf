' A zoom control for a linked camera: a blue ZoomShape that is neither selectable nor
' mouse-active, plus a ZoomSelector child that takes the drags. A drag on the selector is
' forwarded to it, and the shape is then refreshed from the selector's Z position, the viewport's
' screen size and the camera. Both action methods return at once unless the linked instance is a
' BaseCamera. StartAction must run before SetAction because it stores the viewport that SetAction
' reads.
Imports BELSAZO.Shape

Public Class Zoom : Inherits Action
    Private m_objViewPort As Viewport
    Private m_sZoom As Single
    Private m_pntOldX, m_pntOldY As Integer

    Private WithEvents m_ZoomSelector As ZoomSelector

    Public Event BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean)
    Public Event onAction()

    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub
    ''' <summary>
    ''' The selector is always created here, unlike the conditional scale handles, so InstanceLinked
    ''' sets it without a Nothing check. The field becomes Nothing only after Dispose.
    ''' </summary>
    Private Sub Initialize()
        m_ZoomSelector = New ZoomSelector
        m_ZoomSelector.Father = Me
        m_bScaleLocked = False
    End Sub
    ''' <summary>
    ''' The selector is disposed only when disposing is True, but it is released in either case, and
    ''' m_Disposed guards against repeating this.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (Not m_Disposed) Then
            If (disposing = True) Then
                If (m_ZoomSelector Is Nothing = False) Then : m_ZoomSelector.Dispose() : End If
            End If
            m_ZoomSelector = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
    Private Sub Editors_onAction() Handles MyBase.onAction, m_ZoomSelector.onAction
        RaiseEvent onAction()
    End Sub
    ''' <summary>
    ''' Passes bCancel ByRef, so a cancel set by this class's listeners reaches the original raiser.
    ''' </summary>
    Private Sub Editors_BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose, m_ZoomSelector.BeforeDispose
        RaiseEvent BeforeDispose(source, bCancel)
    End Sub

    Public Overrides Property InstanceLinked() As Instance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal Value As Instance.BaseInstance)
            MyBase.InstanceLinked = Value
            m_ZoomSelector.InstanceLinked = Value
        End Set
    End Property

    Public Overrides Property CanRender() As Boolean
        Get
            ' Returns False while the linked camera is the one being rendered, and the base value
            ' otherwise.
            If (Me.m_CameraRender Is Nothing = False AndAlso Me.m_CameraRender.Equals(m_InstanceLinked) = True) Then
                Return False
            End If
            Return MyBase.CanRender
        End Get
        Set(ByVal Value As Boolean)
            MyBase.CanRender = Value
        End Set
    End Property
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
        ' For a non-camera instance nothing happens, not even the viewport assignment below.
        If Not TypeOf (m_InstanceLinked) Is Instance.BaseCamera Then Exit Sub
        m_objViewPort = objViewPort
        If (Source.Equals(m_ZoomSelector) = True) Then
            m_ZoomSelector.StartAction(EventArgs, objViewPort, Source)
            ' The cast relies on m_Shape being the ZoomShape set in CreateMesh. The selector is
            ' moved first so the control is redrawn with its new Z.
            With CType(Me.m_Shape, ZoomShape)
                .RefreshZoomControl(m_ZoomSelector.Position.Z, m_objViewPort.ScreenSize, m_InstanceLinked)
            End With
        Else
            If (Source.Equals(Me) = True) Then
            End If
        End If
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
        If Not TypeOf (m_InstanceLinked) Is Instance.BaseCamera Then Exit Sub
        If (Source.Equals(m_ZoomSelector) = True) Then
            m_ZoomSelector.SetAction(EventArgs, Source)
            With CType(Me.m_Shape, ZoomShape)
                ' Reads the viewport stored by StartAction, so StartAction must have run on a
                ' camera before this drag.
                .RefreshZoomControl(m_ZoomSelector.Position.Z, m_objViewPort.ScreenSize, m_InstanceLinked)
            End With
        Else
            If (Source.Equals(Me) = True) Then
            End If
        End If
    End Sub
    Protected Overrides Sub CreateMesh()
        ' The shape is made unselectable and does not fire mouse events; the selector child is
        ' what the user drags.
        Me.SetShapeNoConnection(New ZoomShape, False)
        Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Blue)
        Me.CanSelect = False
        Me.CanFireEventsMouse = False
    End Sub

End Class
