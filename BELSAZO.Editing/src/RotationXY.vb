' Combines free two-axis rotation of the linked instance with optional per-axis ring handles. When
' the interface is shown it creates RotationX, RotationY and RotationZ children and shares the
' linked instance with them. StartAction and SetAction route each mouse event to whichever child
' is Source, and handle it here only when Source is this object. A drag on this object maps
' horizontal movement to the Y angle and vertical movement to the X angle, both measured from the
' press point. All child and base onAction and BeforeDispose events come out through this class's
' own events.
Imports BELSAZO

Public Class RotationXY
    Inherits Action

    Private m_sAngX As Single
    Private m_sAngY As Single
    Private m_sAngZ As Single

    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to them; they stay Nothing when the
    ''' interface is hidden.
    ''' </summary>
    Private WithEvents m_RotationX As RotationX
    Private WithEvents m_RotationY As RotationY
    Private WithEvents m_RotationZ As RotationZ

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

        ' Without the interface no children exist, so only the Source = Me branches of StartAction
        ' and SetAction can act.
        If m_ShowInterface Then

            m_RotationX = New RotationX
            m_RotationY = New RotationY
            m_RotationZ = New RotationZ

            m_RotationX.Father = Me
            m_RotationY.Father = Me
            m_RotationZ.Father = Me

        End If

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not m_Disposed Then

            If disposing Then

                If m_RotationX IsNot Nothing Then m_RotationX.Dispose()
                If m_RotationY IsNot Nothing Then m_RotationY.Dispose()
                If m_RotationZ IsNot Nothing Then m_RotationZ.Dispose()

            End If

            ' Clearing the WithEvents fields detaches the Handles bindings even when disposing is
            ' False.
            m_RotationX = Nothing
            m_RotationY = Nothing
            m_RotationZ = Nothing

        End If

        MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub


    Private Sub Editors_onAction() Handles m_RotationX.onAction, m_RotationY.onAction, m_RotationZ.onAction, MyBase.onAction

        ' One event funnels drags from any ring or from this object itself, so a listener cannot
        ' tell them apart.
        RaiseEvent onAction()

    End Sub

    Private Sub Editors_BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles m_RotationX.BeforeDispose, m_RotationY.BeforeDispose, m_RotationZ.BeforeDispose, MyBase.BeforeDispose

        ' bCancel is ByRef, so a cancel set by a handler of this event reaches the child or base
        ' that raised the original one.
        RaiseEvent BeforeDispose(source, bCancel)

    End Sub

    Public Overrides Property InstanceLinked() As Instance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal value As Instance.BaseInstance)

            ' Each child reads Rotation from its own m_InstanceLinked in StartAction, so all of
            ' them must get the same instance as this object.
            MyBase.InstanceLinked = value

            'PROPAGO IL VALORE AI SELETTORI A CHI APPARTIENE
            If m_RotationX IsNot Nothing Then m_RotationX.InstanceLinked = value
            If m_RotationY IsNot Nothing Then m_RotationY.InstanceLinked = value
            If m_RotationZ IsNot Nothing Then m_RotationZ.InstanceLinked = value

        End Set
    End Property

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)

        ' Source must not be Nothing because Equals is called on it; a Source that matches none of
        ' the branches is ignored.
        If Source.Equals(m_RotationX) Then

            m_RotationX.StartAction(EventArgs, objViewPort, Source)

        ElseIf Source.Equals(m_RotationY) Then

            m_RotationY.StartAction(EventArgs, objViewPort, Source)

        ElseIf Source.Equals(m_RotationZ) Then

            m_RotationZ.StartAction(EventArgs, objViewPort, Source)

        ElseIf Source.Equals(Me) Then

            'ARRIVA QUI SE HA PREMUTO E MANTIENE
            m_sAngX = m_InstanceLinked.Rotation.X
            m_sAngY = m_InstanceLinked.Rotation.Y
            m_sAngZ = m_InstanceLinked.Rotation.Z

            ' Angles and the press point are taken once per press; SetAction never updates them,
            ' so every move is computed from this snapshot.
            With CType(EventArgs, System.Windows.Forms.MouseEventArgs)

                m_pntOldX = .X
                m_pntOldY = .Y

            End With

        End If

    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)

        If Source.Equals(m_RotationX) Then

            m_RotationX.SetAction(EventArgs, Source)

        ElseIf Source.Equals(m_RotationY) Then

            m_RotationY.SetAction(EventArgs, Source)

        ElseIf Source.Equals(m_RotationZ) Then

            m_RotationZ.SetAction(EventArgs, Source)

        ElseIf Source.Equals(Me) Then

            'ARRIVA QUI SE HA PREMUTO E MUOVE DEL MOUSE

            With CType(EventArgs, Windows.Forms.MouseEventArgs)

                Dim Dx As Single = -(.X - m_pntOldX)
                Dim Dy As Single = -(.Y - m_pntOldY)

                Dy = modCommons.ModSingle2(Dy, cstMaxAngle)
                ' Both offsets are wrapped into 0..360 first; ModSingle2 keeps the input's sign,
                ' hence the added 360 for negatives.
                If Dy < 0 Then Dy = cstMaxAngle + Dy

                'dx va invertito
                Dx = modCommons.ModSingle2(Dx, cstMaxAngle)
                If Dx < 0 Then Dx = cstMaxAngle + Dx
                Dy = modCommons.ModSingle2(Dy + m_sAngX, cstMaxAngle)
                ' For example, with start angles X 10 and Y 20, dragging right 30 and down 15
                ' gives Dx 330 and Dy 345, then Dy = (345 + 10) mod 360 = 355 and Dx = (330 + 20)
                ' mod 360 = 350, so the rotation becomes (355, 350, start Z).
                Dx = modCommons.ModSingle2(Dx + m_sAngY, cstMaxAngle)

                'muovo la rotazione
                m_InstanceLinked.Rotation = New Point3D(Dy, Dx, m_sAngZ)

            End With

        End If

    End Sub


    Protected Overrides Sub CreateMesh()

    End Sub
End Class
