' Builds a pyramid-shaped path outline with its apex at the origin and a square base 2000 units
' down negative Z. Callers can stretch that base to the frame of a screen rectangle at a chosen
' depth. CameraCompute lays out five vertices and four triangular faces, and RefreshZoomControl
' then overwrites the four base corners while leaving the apex in place. Gouraud and Phong are
' empty, ray tracing gets a fixed maximum-distance result, and hit testing and wireframe go to the
' base path, with ShapeScanLine and ShapeHitTest both set to one Sphere(32).
Imports BELSAZO.Instance
Imports BELSAZO.Element
Imports BELSAZO.Vertex
Imports BELSAZO.Shape
Imports BELSAZO.Shape.Precalc
Imports BELSAZO.Shape.Primitive
Imports BELSAZO.Scene

Public Class ZoomShape
    Inherits BELSAZO.Shape.Path

    Dim m_LastZoomPosZ As Single
    Dim m_LastScreenSize As Point2D

    Public Sub New()

        Initialize()

    End Sub

    Private Sub Initialize()
        Try
            CameraCompute()
            ShapeScanLine = New Sphere(32)
            ShapeHitTest = ShapeScanLine


        Catch ex As System.Exception
            ' Any failure during construction is rethrown wrapped in BELSAZO's
            ' Exception.Exception.
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try

            MyBase.Clear()
            ' Rebuilding after MyBase.Clear restores the default pyramid and drops corners set by
            ' RefreshZoomControl; m_LastZoomPosZ and m_LastScreenSize keep their values.
            Initialize()

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    Public Sub RefreshZoomControl(ByVal ZoomPosZ As Single, ByVal ScreenSize As Point2D, ByRef objCamera As BaseCamera)

        m_LastZoomPosZ = ZoomPosZ
        m_LastScreenSize = ScreenSize

        ' Screen points are centred on the view, so an 800x600 size gives corners at plus or minus
        ' 400 and 300, each projected to depth ZoomPosZ. Indices 1 to 4 are the base vertices
        ' added by CameraCompute, and index 0, the apex, is not touched.
        m_N3DVertices(1) = objCamera.ScreenTo3D(New Point2D(-ScreenSize.X / 2, -ScreenSize.Y / 2), ZoomPosZ)
        m_N3DVertices(2) = objCamera.ScreenTo3D(New Point2D(ScreenSize.X / 2, -ScreenSize.Y / 2), ZoomPosZ)
        m_N3DVertices(3) = objCamera.ScreenTo3D(New Point2D(ScreenSize.X / 2, ScreenSize.Y / 2), ZoomPosZ)
        m_N3DVertices(4) = objCamera.ScreenTo3D(New Point2D(-ScreenSize.X / 2, ScreenSize.Y / 2), ZoomPosZ)

    End Sub

    ''' <summary>
    ''' Re-projects using the depth and size saved by the other overload, for example after the
    ''' camera changes. Until that overload has run, the saved fields hold their default values.
    ''' </summary>
    Public Sub RefreshZoomControl(ByRef objCamera As BaseCamera)

        m_N3DVertices(1) = objCamera.ScreenTo3D(New Point2D(-m_LastScreenSize.X / 2, -m_LastScreenSize.Y / 2), m_LastZoomPosZ)
        m_N3DVertices(2) = objCamera.ScreenTo3D(New Point2D(m_LastScreenSize.X / 2, -m_LastScreenSize.Y / 2), m_LastZoomPosZ)
        m_N3DVertices(3) = objCamera.ScreenTo3D(New Point2D(m_LastScreenSize.X / 2, m_LastScreenSize.Y / 2), m_LastZoomPosZ)
        m_N3DVertices(4) = objCamera.ScreenTo3D(New Point2D(-m_LastScreenSize.X / 2, m_LastScreenSize.Y / 2), m_LastZoomPosZ)

    End Sub


    Private Sub CameraCompute()

        Dim CUX As Single = 1000
        Dim CUY As Single = 1000
        Dim CUZ As Single = 2000

        ' Indices in the order the Add_PathVertex calls below add vertices: C1 is the apex, and C2
        ' to C5 are the base corners going round the square.
        Const C1 As Integer = 0
        Const C2 As Integer = 1
        Const C3 As Integer = 2
        Const C4 As Integer = 3
        Const C5 As Integer = 4

        Add_PathVertex(0, 0, 0)
        Add_PathVertex(-CUX, -CUY, -CUZ)
        Add_PathVertex(CUX, -CUY, -CUZ)
        Add_PathVertex(CUX, CUY, -CUZ)
        Add_PathVertex(-CUX, CUY, -CUZ)

        ' Each face joins the apex to two neighbouring base corners, and the last face wraps from
        ' C5 back to C2 to close the sides.
        Add_Path(RGB(30, 90, 180), New Integer() {C1, C2, C3})
        Add_Path(RGB(30, 90, 180), New Integer() {C1, C3, C4})
        Add_Path(RGB(30, 90, 180), New Integer() {C1, C4, C5})
        Add_Path(RGB(30, 90, 180), New Integer() {C1, C5, C2})

    End Sub


    Public Overrides Sub FinishCompute()
        MyBase.FinishCompute()
    End Sub

    ''' <summary>
    ''' Empty overrides, so the Gouraud and Phong passes draw nothing for this shape.
    ''' </summary>
    Public Overrides Sub Gouraud(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Light)
    End Sub

    Public Overrides Sub Phong(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Light)
    End Sub


    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera) As Single
        Return MyBase.HitTest(X, Y, objInstance, objCamera)
    End Function

    Public Overrides Sub WireFrame(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
        MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
    End Sub

    Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As RT_Parameters) As IntersectionPoint
        ' Each ray reports its hit distance as RT_MaxLenght, the farthest possible point.
        Return New IntersectionPoint With {.Distance = RT_MaxLenght}
    End Function

    Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As BaseInstance) As BasePrecalc
        Return Nothing
    End Function
End Class
