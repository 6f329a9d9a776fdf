' A drag handle that scales only the Y component of the linked instance. StartAction records the
' starting scale and mouse point. Each SetAction then rebuilds the scale from that snapshot, so X
' and Z keep their starting values. CreateMesh builds a green stem-and-box marker that turns
' yellow while the mouse is over it.
Imports BELSAZO.Element
Imports BELSAZO.Shape

Friend Class ScaleY : Inherits Action
    Private m_objViewPort As Viewport
    Private m_OldScale As Point3D
    Private m_pntOldX, m_pntOldY As Integer

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
        m_OldScale = m_InstanceLinked.Scale
        m_objViewPort = objViewPort
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            m_pntOldX = .X
            m_pntOldY = .Y
        End With
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            ' Both deltas are negated, and WinForms mouse Y grows downward, so moving left or up
            ' enlarges. For example, a move from (100,100) to (80,90) gives (20,10), nValue 30,
            ' and a Y scale of ×1.3.
            Dim ObjContainer As New Point2D(-(.X - m_pntOldX), -(.Y - m_pntOldY))
            Dim nValue As Single = ObjContainer.X + ObjContainer.Y
            ' Shrinking divides instead of subtracting, so a drag of -30 gives Y ×1/1.3 and the
            ' scale stays above zero however far the mouse moves.
            If (nValue > 0) Then
                m_InstanceLinked.Scale = New Point3D(m_OldScale.X, m_OldScale.Y * (1 + (nValue / 100)), m_OldScale.Z)
            Else
                m_InstanceLinked.Scale = New Point3D(m_OldScale.X, m_OldScale.Y * (1 / (1 + (-nValue / 100))), m_OldScale.Z)
            End If
        End With
    End Sub
    Protected Overrides Function Refresh_InstanceLinked_Attributes() As TrasformList()
        Return Nothing
    End Function

    Public Overrides Property CanRender() As Boolean
        Get
            ' Returns False while the camera being rendered is the linked instance itself;
            ' otherwise the base decides.
            If (Me.m_CameraRender Is Nothing = False AndAlso Me.m_CameraRender.Equals(m_InstanceLinked) = True) Then
                Return False
            End If
            Return MyBase.CanRender
        End Get
        Set(ByVal Value As Boolean)
            MyBase.CanRender = Value
        End Set
    End Property
    Protected Overrides Sub CreateMesh()
        ' The cylinder is moved -2200 before the box is added, then the combined mesh is moved
        ' +4200. This leaves the cylinder offset +2000 and the box +4200 along local Y.
        Dim ObjMesh As Mesh = New Primitive.Cylinder(New UVTessellation(8, 3), 50, 50)
        ObjMesh.Translate(New Point3D(0, -2200, 0))
        ObjMesh = ObjMesh.Concat(New Primitive.Box(New UVTessellation(1, 1), New Point3D(400, 400, 400)))
        ObjMesh.Translate(New Point3D(0, 4200, 0))
        SetShapeNoConnection(ObjMesh, False)
        ' Only the Y rotation is replaced; the other components keep their current values.
        Dim ObjRotation As Point3D = Me.Rotation
        ObjRotation.Y = 90
        Me.Rotation = ObjRotation
        Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Green)
        Me.Material = CType(BELSAZO.Editing.Material.NoLight.Instance, BELSAZO.Material.BaseMaterial)
    End Sub

    Private Sub MoveX_MouseEnter(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseEnter
        Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Yellow)
    End Sub
    ''' <summary>
    ''' Must restore the same green that CreateMesh sets, or the handle stays recolored after a
    ''' hover.
    ''' </summary>
    Private Sub MoveX_MouseLeave(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseLeave
        Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Green)
    End Sub
End Class
