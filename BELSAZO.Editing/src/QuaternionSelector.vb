Imports BELSAZO

''' <summary>
''' Trackball handle of Quaternion: a sphere around the linked instance. Dragging it turns the
''' instance's quaternion about the axis across the drag, one degree per pixel.
''' </summary>
Friend Class QuaternionSelector
    Inherits Action

    Private m_StartQuaternion As BELSAZO.Quaternion
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
        m_StartQuaternion = m_InstanceLinked.QuaternionTransform
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            m_pntOldX = .X
            m_pntOldY = .Y
        End With
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            ' As in RotationXY, a vertical drag turns about X and a horizontal one about Y, both
            ' negated. The turn is measured from the press, so steps never build on each other.
            Dim Dx As Single = -(.X - m_pntOldX)
            Dim Dy As Single = -(.Y - m_pntOldY)
            Dim sAngle As Single = CSng(Math.Sqrt(Dx * Dx + Dy * Dy))
            Dim sSin As Single = If(sAngle = 0, 0, CSng(Math.Sin(modCommons.Radians(sAngle) / 2)) / sAngle)
            Dim q As New BELSAZO.Quaternion With {.W = CSng(Math.Cos(modCommons.Radians(sAngle) / 2)), .X = Dy * sSin, .Y = Dx * sSin, .Z = 0}
            Dim s As BELSAZO.Quaternion = m_StartQuaternion

            ' The product q * s: the drag turn follows the start orientation.
            m_InstanceLinked.QuaternionTransform = New BELSAZO.Quaternion With {
                .W = q.W * s.W - q.X * s.X - q.Y * s.Y - q.Z * s.Z,
                .X = q.W * s.X + q.X * s.W + q.Y * s.Z - q.Z * s.Y,
                .Y = q.W * s.Y - q.X * s.Z + q.Y * s.W + q.Z * s.X,
                .Z = q.W * s.Z + q.X * s.Y - q.Y * s.X + q.Z * s.W}
        End With
    End Sub
    Protected Overrides Function Refresh_InstanceLinked_Attributes() As BELSAZO.TrasformList()
        Return Nothing
    End Function
    Public Overrides Property CanRender() As Boolean
        Get
            If m_CameraRender IsNot Nothing AndAlso m_CameraRender.Equals(m_InstanceLinked) Then
                Return False
            Else
                Return MyBase.CanRender
            End If
        End Get
        Set(ByVal value As Boolean)
            MyBase.CanRender = value
        End Set
    End Property
    Protected Overrides Sub CreateMesh()
        SetShapeNoConnection(New Shape.Primitive.Sphere(New Shape.UVTessellation(16, 8), 4000), False)
        Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Gray)
        Me.Material = BELSAZO.Editing.Material.NoLight.Instance
    End Sub
End Class
