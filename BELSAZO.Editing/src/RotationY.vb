' Lets the user tilt the linked instance about its X angle by dragging a green ring. StartAction
' stores the rotation and the press point, and every SetAction rebuilds the X angle from the total
' drag since the press, keeping Y and Z unchanged. The ring is built as a torus turned 90 on Z,
' turns yellow while hovered, and reports that it cannot render when m_CameraRender is the linked
' instance.
Imports BELSAZO

Friend Class RotationY
    Inherits Action

    Private m_sAngX As Single
    Private m_sAngY As Single
    Private m_sAngZ As Single

    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    Public Sub New()

        MyBase.New()

    End Sub

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)

        'ARRIVA QUI SE HA PREMUTO E MANTIENE
        m_sAngX = m_InstanceLinked.Rotation.X
        m_sAngY = m_InstanceLinked.Rotation.Y
        m_sAngZ = m_InstanceLinked.Rotation.Z

        ' EventArgs must be a MouseEventArgs or the cast throws; the stored point is the fixed
        ' origin for every later offset.
        With CType(EventArgs, Windows.Forms.MouseEventArgs)

            m_pntOldX = .X
            m_pntOldY = .Y

        End With

    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)

        'ARRIVA QUI SE HA PREMUTO E MUOVE DEL MOUSE
        With CType(EventArgs, Windows.Forms.MouseEventArgs)

            Dim Dx As Single = -(.X - m_pntOldX)
            Dim Dy As Single = -(.Y - m_pntOldY)

            Dy = modCommons.ModSingle2(Dy, cstMaxAngle)
            ' ModSingle2 keeps the input's sign, so dragging up 15 pixels gives Dy 15, while
            ' dragging down 15 gives -15, which is shifted to 345.
            If Dy < 0 Then Dy = cstMaxAngle + Dy

            'dx va invertito
            Dx = modCommons.ModSingle2(Dx, cstMaxAngle)
            If Dx < 0 Then Dx = cstMaxAngle + Dx
            ' Horizontal and vertical drags both feed the X angle. For example, with a start X of
            ' 30, dragging right 40 with no vertical move gives Dx 320 and Dy 0, so (0 + 320 + 30)
            ' mod 360 = 350.
            Dy = modCommons.ModSingle2(Dy + Dx + m_sAngX, cstMaxAngle)

            'muovo la rotazione
            m_InstanceLinked.Rotation = New Point3D(Dy, m_sAngY, m_sAngZ)

        End With

    End Sub

    Protected Overrides Function Refresh_InstanceLinked_Attributes() As BELSAZO.TrasformList()
        Return Nothing
    End Function

    Public Overrides Property CanRender() As Boolean
        Get

            ' When m_CameraRender is set and equals the linked instance, False is returned
            ' whatever was stored; the setter still passes its value to the base.
            If (Me.m_CameraRender IsNot Nothing) AndAlso (Me.m_CameraRender.Equals(m_InstanceLinked)) Then
                Return False
            Else
                Return MyBase.CanRender
            End If

        End Get
        Set(ByVal Value As Boolean)
            MyBase.CanRender = Value
        End Set
    End Property

    Protected Overrides Sub CreateMesh()

        m_strKey = m_Name
        SetShapeNoConnection(New Shape.Primitive.Torus(New Shape.UVTessellation(64, 8), 4000, 100))
        ' Only Z is changed: the current rotation is read, Z is set to 90 and the whole value is
        ' assigned back, whereas RotationX leaves its rotation as it is.
        Dim rot As Point3D = Rotation
        rot.Z = 90
        Rotation = rot
        Color = Color.BuildByColor(System.Drawing.Color.Green)
        Material = BELSAZO.Editing.Material.NoLight.Instance

    End Sub

#Region "EVENTS"

    Private Sub N3DRotationY_MouseEnter(ByVal sender As Object, ByVal e As BELSAZO.Viewport.ViewportEventArgs) Handles MyBase.MouseEnter

        Color = Color.BuildByColor(System.Drawing.Color.Yellow)

    End Sub
    Private Sub N3DRotationY_MouseLeave(ByVal sender As Object, ByVal e As BELSAZO.Viewport.ViewportEventArgs) Handles MyBase.MouseLeave

        ' MouseLeave restores the green set in CreateMesh, undoing the yellow from MouseEnter.
        Color = Color.BuildByColor(System.Drawing.Color.Green)

    End Sub

#End Region

End Class
