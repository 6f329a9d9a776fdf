' Implements a draggable red arrow handle that moves its linked instance along one axis.
' StartAction records the instance's position, the viewport and the mouse point when a drag
' begins. Each later SetAction turns the total mouse offset since then into an object-space offset
' and sets the position to the recorded start plus that offset. StartAction must run before
' SetAction, because the viewport is only captured there.
Imports BELSAZO
Class MoveX
	Inherits Action

	Private m_objViewPort As Viewport
	Private m_sPosX As Single
	Private m_sPosY As Single
	Private m_sPosZ As Single
	Private m_pntOldX As Integer
	Private m_pntOldY As Integer

	Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
		m_sPosX = m_InstanceLinked.Position.X
		m_sPosY = m_InstanceLinked.Position.Y
		m_sPosZ = m_InstanceLinked.Position.Z
		m_objViewPort = objViewPort
		m_pntOldX = CType(EventArgs, System.Windows.Forms.MouseEventArgs).X
		m_pntOldY = CType(EventArgs, System.Windows.Forms.MouseEventArgs).Y
	End Sub
	Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
		Dim LoPntIn As Point2D
		Dim LoPntDelta As Point3D
		With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
			' The offset is old minus new. Moving from (100,50) to (110,40) gives (-10, 10).
			' Because it is measured from the drag start, each call replaces the previous result
			' rather than adding to it.
			LoPntIn = New Point2D(-(.X - m_pntOldX), -(.Y - m_pntOldY))
			' Only the first flag is set here, whereas MoveXY's free drag passes Flag3D.True.
			LoPntDelta = m_objViewPort.Camera.ScreenPointToObjectSpace(m_InstanceLinked, LoPntIn, New Flag3D(True, False, False))

			m_InstanceLinked.Position = New Point3D(LoPntDelta.X + m_sPosX, LoPntDelta.Y + m_sPosY, LoPntDelta.Z + m_sPosZ)
		End With
	End Sub
	Protected Overrides Function Refresh_InstanceLinked_Attributes() As BELSAZO.TrasformList()
		Return Nothing
	End Function
	Public Overrides Property CanRender() As Boolean
		Get
			' The handle is hidden while the camera renders from the linked instance itself.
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
		Dim LoMesh As Shape.Mesh = New Shape.Primitive.Cylinder(New Shape.UVTessellation(8, 3), 50, 50)
		LoMesh.Translate(New Point3D(0, -2200, 0))
		LoMesh = LoMesh.Concat(New Shape.Primitive.Cone(New Shape.UVTessellation(16, 3), 200, 400))
		' This translation acts on the joined mesh, so the shaft ends up 2000 units along Y and
		' the cone 4200.
		LoMesh.Translate(New Point3D(0, 4200, 0))

		SetShapeNoConnection(CType(LoMesh, Shape.BaseShape), False)
		Dim LoRotation As Point3D = Rotation
		' The arrow is built along Y and then turned 90 degrees about Z.
		LoRotation.Z = 90
		Rotation = LoRotation
		Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Red)
		Me.Material = BELSAZO.Editing.Material.NoLight.Instance
	End Sub

	Private Sub MoveX_MouseEnter(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseEnter
		' Hovering turns the handle yellow, and leaving restores red.
		Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Yellow)
	End Sub

	Private Sub MoveX_MouseLeave(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseLeave
		Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Red)
	End Sub
End Class
