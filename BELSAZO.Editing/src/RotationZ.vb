' Implements a blue ring handle that turns its linked instance about Z while it is dragged.
' StartAction records the rotation and the mouse point. SetAction derives a new Z angle from the
' total mouse offset since then. It writes that angle together with the recorded X and Y angles,
' so only Z changes during the drag.
Imports BELSAZO

Class RotationZ
	Inherits Action

	Private m_sAngX As Single
	Private m_sAngY As Single
	Private m_sAngZ As Single
	Private m_pntOldX As Integer
	Private m_pntOldY As Integer

	Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
		m_sAngX = m_InstanceLinked.Rotation.X
		m_sAngY = m_InstanceLinked.Rotation.Y
		m_sAngZ = m_InstanceLinked.Rotation.Z
		m_pntOldX = CType(EventArgs, System.Windows.Forms.MouseEventArgs).X
		m_pntOldY = CType(EventArgs, System.Windows.Forms.MouseEventArgs).Y
	End Sub
	Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
		Dim dDeltaX As Integer
		Dim sAngX As Single
		Dim sAngY As Single

		With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
			' Leftward and upward motion both count as positive, one unit per pixel.
			dDeltaX = -(.X - m_pntOldX)
			sAngY = modCommons.ModSingle2(-(.Y - m_pntOldY), 360)
		End With
		' A negative remainder is shifted up by 360 so the angle stays non-negative.
		If sAngY < 0 Then
			sAngY = 360 + sAngY
		End If
		sAngX = modCommons.ModSingle2(dDeltaX, 360)
		If sAngX < 0 Then
			sAngX = 360 + sAngX
		End If

		' The X and Y remainders are summed with the recorded start angle; for example, remainders
		' of 20 and 10 from a start of 30 give 60 before the final wrap.
		Dim sAngZ As Single = modCommons.ModSingle2(sAngY + sAngX + m_sAngZ, 360)

		m_InstanceLinked.Rotation = New Point3D(m_sAngX, m_sAngY, sAngZ)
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
		m_strKey = m_Name
		Dim LoMesh As Shape.BaseShape = New Shape.Primitive.Torus(New Shape.UVTessellation(64, 8), 4000, 100)

		SetShapeNoConnection(LoMesh, False)
		Dim LoRotation As Point3D = Rotation
		' Tilts the ring 90 degrees about X.
		LoRotation.X = 90
		Rotation = LoRotation
		Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Blue)
		Me.Material = BELSAZO.Editing.Material.NoLight.Instance
	End Sub

	Private Sub N3DRotationZ_MouseEnter(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseEnter
		' Hovering turns the ring yellow, and leaving restores blue.
		Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Yellow)
	End Sub

	Private Sub N3DRotationZ_MouseLeave(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseLeave
		Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.Blue)
	End Sub
End Class
