''' <summary>
''' Wraps a single QuaternionSelector child and hands all the work to it. Both constructors and
''' Clear build the selector through Initialize, and the linked instance set here is copied to it.
''' StartAction and SetAction are forwarded to it whatever Source is. The child's onAction and
''' BeforeDispose events, and the base class's, are raised again as this class's own events, so
''' listeners subscribe here only. CreateMesh is empty, so this object adds no shape of its own.
''' </summary>
Public Class Quaternion
    Inherits Action

    Private WithEvents m_QuaternionSelector As QuaternionSelector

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

    Private Sub Initialize()

        Try

            m_QuaternionSelector = New QuaternionSelector
            m_QuaternionSelector.Father = Me
            ' Without the interface the selector is still created and still receives every action;
            ' it only stops rendering its wireframe.
            If Not m_ShowInterface Then
                m_QuaternionSelector.CanRenderWireframe = False
            End If

        Catch ex As System.Exception

            ' Any failure while building the selector is thrown again, wrapped in the library's
            ' own exception type, with the original passed to its constructor.
            Throw New [Exception].Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            MyBase.Clear()
            ' After a Clear the object holds a freshly built selector, just as after construction.
            Initialize()

        Catch ex As System.Exception

            Throw New [Exception].Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not m_Disposed Then

            If disposing Then

                If m_QuaternionSelector IsNot Nothing Then m_QuaternionSelector.Dispose()

            End If

            ' Setting a WithEvents field to Nothing also detaches the Handles bindings on the
            ' selector, and this happens whether or not disposing is true.
            m_QuaternionSelector = Nothing

        End If

        MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub


    Private Sub Editors_onAction() Handles m_QuaternionSelector.onAction, MyBase.onAction

        RaiseEvent onAction()

    End Sub

    Private Sub Editors_BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles m_QuaternionSelector.BeforeDispose, MyBase.BeforeDispose

        ' bCancel is ByRef, so a cancel set by a handler of this event flows back to whoever
        ' raised the original event.
        RaiseEvent BeforeDispose(source, bCancel)

    End Sub

    Public Overrides Property InstanceLinked() As Instance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal value As Instance.BaseInstance)

            MyBase.InstanceLinked = value

            'PROPAGO IL VALORE AI SELETTORI A CHI APPARTIENE
            If m_QuaternionSelector IsNot Nothing Then m_QuaternionSelector.InstanceLinked = value

        End Set
    End Property

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)

        ' No Source check is made here, unlike the multi-handle RotationXY, because there is only
        ' one child to receive the drag.
        m_QuaternionSelector.StartAction(EventArgs, objViewPort, Source)

    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)

        m_QuaternionSelector.SetAction(EventArgs, Source)

    End Sub


    Protected Overrides Sub CreateMesh()



    End Sub
End Class
