' Lets the user spin the linked instance about its Y angle by dragging a red ring. StartAction
' records the instance's rotation and the mouse position at the press. Each SetAction then
' recomputes the Y angle from the total drag since that press, not from the last move. The ring
' turns yellow while hovered and reports that it cannot render when m_CameraRender is the linked
' instance.
Imports BELSAZO

Friend Class RotationX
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

        ' The press point is never updated in SetAction, so offsets are always measured from it.
        ' EventArgs must be a MouseEventArgs or the cast throws.
        With CType(EventArgs, Windows.Forms.MouseEventArgs)

            m_pntOldX = .X
            m_pntOldY = .Y

        End With

    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As EventArgs, ByVal Source As Element.BaseElement)

        'ARRIVA QUI SE HA PREMUTO E MUOVE DEL MOUSE
        With CType(EventArgs, Windows.Forms.MouseEventArgs)

            Dim Dx As Single = -(.X - m_pntOldX)
            Dim Dy As Single = -(.Y - m_pntOldY)

            Dy = modCommons.ModSingle2(Dy, cstMaxAngle)
            ' ModSingle2 keeps the sign of its input, so a negative result is shifted into 0..360:
            ' dragging down 30 pixels gives Dy -30, which becomes 330.
            If Dy < 0 Then Dy = cstMaxAngle + Dy

            'dx va invertito
            Dx = modCommons.ModSingle2(Dx, cstMaxAngle)
            If Dx < 0 Then Dx = cstMaxAngle + Dx
            ' Both horizontal and vertical drag add to the Y angle. For example, with a start Y
            ' angle of 350, dragging left 20 and down 10 gives Dx 20 and Dy 350, so (20 + 350 +
            ' 350) mod 360 = 0.
            Dx = modCommons.ModSingle2(Dx + Dy + m_sAngY, cstMaxAngle)

            'muovo la rotazione
            m_InstanceLinked.Rotation = New Point3D(m_sAngX, Dx, m_sAngZ)

        End With

    End Sub

    Protected Overrides Function Refresh_InstanceLinked_Attributes() As BELSAZO.TrasformList()
        Return Nothing
    End Function

    Public Overrides Property CanRender() As Boolean
        Get

            ' When m_CameraRender is set and equals the linked instance, the getter returns False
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
        Color = Color.BuildByColor(System.Drawing.Color.Red)
        Material = BELSAZO.Editing.Material.NoLight.Instance

    End Sub

#Region "EVENTS"

    Private Sub N3DRotationX_MouseEnter(ByVal sender As Object, ByVal e As BELSAZO.Viewport.ViewportEventArgs) Handles MyBase.MouseEnter

        ' The hover colour is swapped back to red on MouseLeave, so both handlers must agree with
        ' the colour set in CreateMesh.
        Color = Color.BuildByColor(System.Drawing.Color.Yellow)

    End Sub
    Private Sub N3DRotationX_MouseLeave(ByVal sender As Object, ByVal e As BELSAZO.Viewport.ViewportEventArgs) Handles MyBase.MouseLeave

        Color = Color.BuildByColor(System.Drawing.Color.Red)

    End Sub

#End Region

End Class
