' Implements a red handle with a box tip that stretches its linked instance along X only.
' StartAction records the scale and the mouse point. SetAction turns the total leftward plus
' upward mouse offset since then into a factor. That factor is applied to the recorded X scale,
' while Y and Z are written back unchanged.
Imports BELSAZO

Class ScaleX
	Inherits Action

	Private m_objViewPort As Viewport
	Private m_OldScale As Point3D
	Private m_pntOldX As Integer
	Private m_pntOldY As Integer

	Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
		m_OldScale = m_InstanceLinked.Scale
		m_objViewPort = objViewPort
		m_pntOldX = CType(EventArgs, System.Windows.Forms.MouseEventArgs).X
		m_pntOldY = CType(EventArgs, System.Windows.Forms.MouseEventArgs).Y
	End Sub
	Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
		Dim LoPntIn As Point2D
		With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
			LoPntIn = New Point2D(-(.X - m_pntOldX), -(.Y - m_pntOldY))
			' Diagonal motion combines, so 30 px left and 20 px up gives 50.
			Dim sDelta As Single = LoPntIn.X + LoPntIn.Y
			' Growth multiplies by 1 + d/100 and shrinking divides by 1 + |d|/100. So d = 50 gives
			' x1.5 and d = -50 gives about x0.667. The factor stays positive, and zero gives 1
			' through the Else branch.
			If sDelta > 0 Then
				m_InstanceLinked.Scale = New Point3D(m_OldScale.X * (1 + sDelta / 100), m_OldScale.Y, m_OldScale.Z)
			Else
				m_InstanceLinked.Scale = New Point3D(m_OldScale.X * (1 / (1 + ((-sDelta) / 100))), m_OldScale.Y, m_OldScale.Z)
			End If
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
		' Uses the same shaft layout as MoveX, with a 400-unit box in place of the cone.
		LoMesh = LoMesh.Concat(New Shape.Primitive.Box(New Shape.UVTessellation(1, 1), New Point3D(400, 400, 400)))
		LoMesh.Translate(New Point3D(0, 4200, 0))

		SetShapeNoConnection(CType(LoMesh, Shape.BaseShape), False)
		Dim LoRotation As Point3D = Rotation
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
