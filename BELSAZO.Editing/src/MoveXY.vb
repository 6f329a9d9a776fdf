' Combines a free-move handle with three child axis handles that all act on one shared instance.
' When m_ShowInterface is set, Initialize creates the children and makes this object their Father.
' The InstanceLinked setter pushes every new instance down to them. StartAction and SetAction
' route each drag to the child whose element was hit, or handle it here when the hit element is
' this object. The children's onAction and BeforeDispose events are re-raised as this object's
' own, and Dispose releases the children before calling the base.
Imports BELSAZO
Public Class MoveXY
	Inherits Action

	Private m_objViewPort As Viewport
	Private m_sPosX As Single
	Private m_sPosY As Single
	Private m_sPosZ As Single
	Private m_pntOldX As Integer
	Private m_pntOldY As Integer

	Private WithEvents m_MoveX As MoveX
	Private WithEvents m_MoveY As MoveY
	Private WithEvents m_MoveZ As MoveZ

	Public Event BeforeDispose(ByVal source As BELSAZO.DisposableBase, ByRef bCancel As Boolean)
	Public Event onAction()

	Public Sub New()
		Initialize()
	End Sub
	Public Sub New(ByVal v_ShowInterface As Boolean)
		MyBase.New(v_ShowInterface)
		Initialize()
	End Sub
	Private Sub Initialize()
		' Without the interface flag the children stay Nothing, and only the free move remains.
		If m_ShowInterface Then
			m_MoveX = New MoveX
			m_MoveY = New MoveY
			m_MoveZ = New MoveZ
			m_MoveX.Father = Me
			m_MoveY.Father = Me
			m_MoveZ.Father = Me
		End If
	End Sub
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If Me.m_Disposed = False Then
			If disposing Then
				If m_MoveX IsNot Nothing Then m_MoveX.Dispose()
				If m_MoveY IsNot Nothing Then m_MoveY.Dispose()
				If m_MoveZ IsNot Nothing Then m_MoveZ.Dispose()
			End If
			' References are cleared even when disposing is False, but the children are only
			' disposed on an explicit Dispose.
			m_MoveX = Nothing
			m_MoveY = Nothing
			m_MoveZ = Nothing
		End If
		MyBase.Dispose(disposing)
		Me.m_Disposed = True
	End Sub
	Private Sub Editors_onAction() Handles MyBase.onAction, m_MoveX.onAction, m_MoveY.onAction, m_MoveZ.onAction
		' Actions from the base and from every child reach listeners through this single event.
		RaiseEvent onAction()
	End Sub
	Private Sub Editors_BeforeDispose(ByVal source As BELSAZO.DisposableBase, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose, m_MoveX.BeforeDispose, m_MoveY.BeforeDispose, m_MoveZ.BeforeDispose
		' bCancel is ByRef in both the handler and the event, so a listener that sets it is seen
		' by the element that raised the original event.
		RaiseEvent BeforeDispose(source, bCancel)
	End Sub
	Public Overrides Property InstanceLinked() As Instance.BaseInstance
		Get
			Return MyBase.InstanceLinked
		End Get
		Set(ByVal value As Instance.BaseInstance)
			MyBase.InstanceLinked = value
			' Every child must point at the same instance, or an axis drag would move a different
			' object than the free drag.
			If m_MoveX IsNot Nothing Then m_MoveX.InstanceLinked = value
			If m_MoveY IsNot Nothing Then m_MoveY.InstanceLinked = value
			If m_MoveZ IsNot Nothing Then m_MoveZ.InstanceLinked = value
		End Set
	End Property

	Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
		If Source.Equals(m_MoveX) Then
			m_MoveX.StartAction(EventArgs, objViewPort, Source)
		ElseIf Source.Equals(m_MoveY) Then
			m_MoveY.StartAction(EventArgs, objViewPort, Source)
		ElseIf Source.Equals(m_MoveZ) Then
			m_MoveZ.StartAction(EventArgs, objViewPort, Source)
		ElseIf Source.Equals(Me) Then
			m_sPosX = m_InstanceLinked.Position.X
			m_sPosY = m_InstanceLinked.Position.Y
			m_sPosZ = m_InstanceLinked.Position.Z
			m_objViewPort = objViewPort
			m_pntOldX = CType(EventArgs, System.Windows.Forms.MouseEventArgs).X
			m_pntOldY = CType(EventArgs, System.Windows.Forms.MouseEventArgs).Y
		End If
	End Sub
	Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
		If Source.Equals(m_MoveX) Then
			m_MoveX.SetAction(EventArgs, Source)
		ElseIf Source.Equals(m_MoveY) Then
			m_MoveY.SetAction(EventArgs, Source)
		ElseIf Source.Equals(m_MoveZ) Then
			m_MoveZ.SetAction(EventArgs, Source)
		ElseIf Source.Equals(Me) Then
			Dim LoPntIn As Point2D
			Dim LoPntDelta As Point3D
			With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
				LoPntIn = New Point2D(-(.X - m_pntOldX), -(.Y - m_pntOldY))
				' Flag3D.True leaves all three axes free, so the instance follows the mouse in
				' object space. The offset is taken from the drag start, as in MoveX.
				LoPntDelta = m_objViewPort.Camera.ScreenPointToObjectSpace(m_InstanceLinked, LoPntIn, Flag3D.True)

				m_InstanceLinked.Position = New Point3D(LoPntDelta.X + m_sPosX, LoPntDelta.Y + m_sPosY, LoPntDelta.Z + m_sPosZ)
			End With
		End If
	End Sub
	''' <summary>
	''' This object has no geometry of its own; the visible parts come from the child handles.
	''' </summary>
	Protected Overrides Sub CreateMesh()
	End Sub
End Class
