' Builds a fixed path-based marker shaped as an octahedron of radius 2000. LightCompute adds six
' vertices (top, four around the horizontal equator, bottom) and eight triangular paths coloured
' RGB(30, 90, 180). Initialize runs that construction and assigns one Sphere, built with 32, as
' both the scan-line shape and the hit-test shape; it runs from the constructor and again after
' Clear. The Gouraud and Phong overrides draw nothing, ray intersection reports a point at
' Scene.RT_MaxLenght, and no precalculation is returned, while hit testing and wireframe defer to
' Shape.Path.
Imports BELSAZO.Shape.Primitive

Namespace Shape

    Friend Class Spot
        Inherits Shape.Path

        '********************************************************
        'Costructor
        '********************************************************
        Public Sub New()
            MyBase.New()

            ' The base constructor runs first, so the shape exists before the vertices, paths and
            ' sphere are added to it.
            Me.Initialize()
        End Sub


        '***********************************************************
        'Private Initialize
        '***********************************************************
        Private Sub Initialize()
            Try
                'Creo le vie e le coordinate delle normali
                Me.LightCompute()

                'Inizializza le shape
                ShapeScanLine = New Shape.Primitive.Sphere(32)
                ' ShapeHitTest refers to the same Sphere object just stored in ShapeScanLine, so
                ' scan-line drawing and hit testing use one shape.
                ShapeHitTest = MyBase.ShapeScanLine
            Catch ex As System.Exception
                ' Any failure is rewrapped in BELSAZO.Exception.Exception, so callers only see that
                ' type from here.
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        '*****************************************************
        'Clear
        '*****************************************************
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                ' Initialize follows MyBase.Clear, so the six vertices, eight paths and the sphere
                ' are created again on the emptied shape.
                Me.Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        '**********************************************************
        'Crea i vertici e le vie
        '**********************************************************
        Private Sub LightCompute()
            Dim Radius As Single

            ' Every vertex lies on an axis at this distance from the origin.
            Radius = 2000.0!

            'vertici
            'su
            'Coordinate
            '1
            Me.Add_PathVertex(0.0!, Radius, 0.0!)
            '2
            Me.Add_PathVertex(0.0!, 0.0!, -Radius)
            '3
            Me.Add_PathVertex(Radius, 0.0!, 0.0!)
            '4
            Me.Add_PathVertex(0.0!, 0.0!, Radius)
            '5
            Me.Add_PathVertex(-Radius, 0.0!, 0.0!)

            'Facce
            Me.Add_Path(RGB(30, 90, 180), New Integer() {0, 1, 2})
            ' Path indices are zero-based in Add_PathVertex call order: 0 is the top, 1 is at -Z,
            ' 2 at +X, 3 at +Z and 4 at -X. The upper faces fan from 0 around the equator 1-2-3-4
            ' and close back to 1.
            Me.Add_Path(RGB(30, 90, 180), New Integer() {0, 2, 3})
            Me.Add_Path(RGB(30, 90, 180), New Integer() {0, 3, 4})
            Me.Add_Path(RGB(30, 90, 180), New Integer() {0, 4, 1})

            'giu
            'Coordinate
            '6
            Me.Add_PathVertex(0, -Radius, 0.0!)

            'Facce
            Me.Add_Path(RGB(30, 90, 180), New Integer() {5, 1, 2})
            ' The lower faces reuse equator indices 1 to 4 with index 5, the bottom vertex that
            ' was added sixth.
            Me.Add_Path(RGB(30, 90, 180), New Integer() {5, 2, 3})
            Me.Add_Path(RGB(30, 90, 180), New Integer() {5, 3, 4})
            Me.Add_Path(RGB(30, 90, 180), New Integer() {5, 4, 1})

        End Sub

        '*****************************************************
        'FinishCompute
        '*****************************************************
        Public Overrides Sub FinishCompute()
            ' Adds nothing to the base computation.
            MyBase.FinishCompute()
        End Sub

        '*****************************************************
        'Gouraud Shader
        '*****************************************************
        Public Overrides Sub Gouraud(ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef objCamera As BELSAZO.Instance.BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As BELSAZO.Instance.Light)
        End Sub

        '*****************************************************
        'Phong Shader
        '*****************************************************
        Public Overrides Sub Phong(ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef objCamera As BELSAZO.Instance.BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As BELSAZO.Instance.Light)
        End Sub

        '*****************************************************
        'HitTest Shape Method
        '*****************************************************
        Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef objCamera As BELSAZO.Instance.BaseCamera) As Single
            ' Hit testing is left to Shape.Path.
            Return MyBase.HitTest(X, Y, objInstance, objCamera)
        End Function

        '*****************************************************
        'Wire Frame Method
        '*****************************************************
        Public Overrides Sub WireFrame(ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef objCamera As BELSAZO.Instance.BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
            MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
        End Sub

        '******************************************************
        'Get_ShapeIntersectRay
        '******************************************************
        Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As Instance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
            Dim intersectionPoint As New IntersectionPoint

            ' Instead of computing an intersection, this reports one at the maximum ray length for
            ' every ray.
            intersectionPoint.Distance = Scene.RT_MaxLenght

            Return intersectionPoint
        End Function

        Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As Instance.BaseInstance) As Precalc.BasePrecalc
            ' No precalculated data is produced for instances of this shape.
            Return Nothing
        End Function
    End Class
End Namespace
