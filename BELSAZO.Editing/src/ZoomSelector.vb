' Drives a camera's field of view through a draggable handle whose Z position and the linked
' camera's FOV are two views of one value, related by Z = -((180 - FOV) * 20 + 1200). StartAction
' records the starting depth and the mouse point. Each SetAction turns the mouse offset into a Z
' shift, writes the FOV from it, and then sets Z again from that FOV. The handle is drawn as a
' small cube that turns red under the mouse.
Imports BELSAZO.Element
Imports BELSAZO.Instance

Public Class ZoomSelector
    Inherits BELSAZO.Editing.Action

    Private m_objViewPort As Viewport

    Private m_sZoom As Single
    Private m_sPosX As Single
    Private m_sPosY As Single
    Private m_sPosZ As Single
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    ''' <summary>
    ''' Z magnitude of the handle when FOV is 180; with the factor below, FOV 60 maps to Z -3600 and
    ''' FOV 0 to Z -4800.
    ''' </summary>
    Private m_cstMinDistance As Single = 1200
    ''' <summary>
    ''' Z units per degree of FOV, used by both conversion methods.
    ''' </summary>
    Private m_cstZoomDistanceFactor As Single = 20

    Public Sub New()
        Initialize()
    End Sub

    Private Sub Initialize()

        m_sScaleLocked = New Point3D(0.2, 0.2, 0.2)
        m_bScaleLocked = True
    End Sub


    Public Overrides Property InstanceLinked As Instance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(value As Instance.BaseInstance)
            MyBase.InstanceLinked = value
            ' Linking an instance moves the handle at once to the depth that matches its FOV; a
            ' non-camera instance leaves the position as it was.
            SetZPositionByZoom()
        End Set
    End Property

    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As Viewport, ByVal Source As Element.BaseElement)
        m_objViewPort = objViewPort

        ' Z is synced before Position is read, so m_sPosZ holds the depth that matches the current
        ' FOV.
        SetZPositionByZoom()
        If TypeOf (m_InstanceLinked) Is Instance.BaseCamera Then m_sZoom = CType(m_InstanceLinked, Instance.BaseCamera).FOV
        m_sPosX = Position.X
        m_sPosY = Position.Y
        m_sPosZ = Position.Z

        ' The cast assumes the action starts from a mouse event.
        Dim objMouse As Windows.Forms.MouseEventArgs = CType(EventArgs, Windows.Forms.MouseEventArgs)
        m_pntOldX = objMouse.X
        m_pntOldY = objMouse.Y
    End Sub

    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As Element.BaseElement)
        If Not TypeOf (m_InstanceLinked) Is Instance.BaseCamera Then Exit Sub

        Dim objMouse As Windows.Forms.MouseEventArgs = CType(EventArgs, Windows.Forms.MouseEventArgs)

        Dim objPoint As New Point2D(-(objMouse.X - m_pntOldX), -(objMouse.Y - m_pntOldY))

        Dim sFOV As Point3D = m_objViewPort.Camera.ScreenPointToObjectSpace(Me, objPoint, Flag3D.True)

        Dim objPosition As Point3D = Position
        ' The new Z is the drag's starting depth plus the converted offset from the press point,
        ' so successive moves in one drag do not add up.
        objPosition.Z = sFOV.Z + m_sPosZ
        Position = objPosition

        ' The FOV is written from Z and Z is then recomputed from it, so the handle ends at the
        ' depth the camera's stored FOV implies.
        SetZoomByZPosition()
        SetZPositionByZoom()
    End Sub

    Private Sub SetZoomByZPosition()
        Dim objPos As Point3D = Position
        ' Inverse of SetZPositionByZoom, FOV = 180 - (-Z - 1200) / 20, so Z -3600 gives 60. The
        ' cast is unchecked and relies on SetAction having already tested for a camera.
        CType(m_InstanceLinked, Instance.BaseCamera).FOV = -((-objPos.Z - m_cstMinDistance) / m_cstZoomDistanceFactor - 180)
    End Sub

    Private Sub SetZPositionByZoom()
        If TypeOf (m_InstanceLinked) Is Instance.BaseCamera Then
            Dim objPos As Point3D = Position
            objPos.Z = -((180 - CType(m_InstanceLinked, Instance.BaseCamera).FOV) * m_cstZoomDistanceFactor + m_cstMinDistance)
            Position = objPos
        End If
    End Sub

    Public Overrides Sub Transform(ByVal objCamera As BELSAZO.Instance.BaseCamera)
        MyBase.Transform(objCamera)
    End Sub


    Protected Overrides Function Refresh_InstanceLinked_Attributes() As TrasformList()
        Return Nothing
    End Function

    Public Overrides Property CanRender As Boolean
        Get
            ' Hidden while the viewport renders through the same camera this handle controls.
            If m_CameraRender IsNot Nothing AndAlso m_CameraRender.Equals(m_InstanceLinked) Then
                Return False
            Else
                Return MyBase.CanRender
            End If
        End Get
        Set(value As Boolean)
            MyBase.CanRender = value
        End Set
    End Property

    Protected Overrides Sub CreateMesh()
        SetShapeNoConnection(New BELSAZO.Shape.Primitive.Cube, False)
        Scale = New Point3D(0.1, 0.1, 0.1)
        Color = Color.BuildByColor(System.Drawing.Color.Blue)
    End Sub

    Private Sub ZoomSelector_MouseEnter(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseEnter
        Color = Color.BuildByColor(System.Drawing.Color.Red)
    End Sub

    Private Sub ZoomSelector_MouseLeave(ByVal sender As Object, ByVal e As Viewport.ViewportEventArgs) Handles MyBase.MouseLeave
        Color = Color.BuildByColor(System.Drawing.Color.Blue)
    End Sub


End Class
