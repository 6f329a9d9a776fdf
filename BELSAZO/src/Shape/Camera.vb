' Builds a fixed camera glyph out of paths, all in one color: a box, a flat trapezoid behind it
' and an outline above it. A Sphere created with 32 is used for scan-line drawing and hit testing.
' Construction and Clear both run Initialize, which adds the vertices and the paths that index
' them, assigns the sphere, and wraps any failure in the program's own exception type. The Gouraud
' and Phong passes draw nothing, wireframe drawing and hit testing go to the base path, and the
' ray-trace intersection always reports the maximum ray length as its distance.
Namespace Shape

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>
    '''     Class Camera
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    '''-------------------------------------------------------------------------------------------------
    Friend Class Camera
        Inherits Path

#Region "Constructors"

        Sub New()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                CameraCompute()
                ' ShapeScanLine and ShapeHitTest refer to the same sphere object, so scan-line
                ' drawing and hit tests use one geometry.
                ShapeScanLine = New BELSAZO.Shape.Primitive.Sphere(32)
                ShapeHitTest = ShapeScanLine
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                ' The base Clear runs first, then Initialize rebuilds the vertices, the paths and
                ' the sphere.
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

#End Region

#Region "Methods"

        Private Sub CameraCompute()
            ' Half-extents of the box derived from one scale of 1600: w is about 444.4, h about
            ' 888.9 and d about 1333.3, so the box spans 2w by 2h by 2d around the origin.
            Dim w As Single = 1600.0F * 0.2777777777777778F
            Dim h As Single = 1600.0F * 0.5555555555555556F
            Dim d As Single = 1600.0F * 0.8333333333333334F

            ' Add_Path indices refer to vertices in the order they are added, as numbered in the
            ' trailing comments, so inserting or removing a vertex here shifts every later index.
            Add_PathVertex(-w, -h, d) ' LF 0
            Add_PathVertex(w, -h, d) ' RB 1
            Add_PathVertex(w, h, d) ' RT 2
            Add_PathVertex(-w, h, d) ' LT 3
            Add_PathVertex(-w, -h, -d) ' LF 4
            Add_PathVertex(w, -h, -d) ' RB 5
            Add_PathVertex(w, h, -d) ' RT 6
            Add_PathVertex(-w, h, -d) ' LT 7

            ' The six quads are the faces z = +d, z = -d, y = -h, y = +h, x = +w and x = -w, in
            ' that order.
            Add_Path(RGB(30, 90, 180), 0, 1, 2, 3)
            Add_Path(RGB(30, 90, 180), 4, 5, 6, 7)
            Add_Path(RGB(30, 90, 180), 1, 0, 4, 5)
            Add_Path(RGB(30, 90, 180), 7, 3, 2, 6)
            Add_Path(RGB(30, 90, 180), 1, 5, 6, 2)
            Add_Path(RGB(30, 90, 180), 4, 0, 3, 7)

            ' Eyes
            Add_PathVertex(0, -h / 3, -d)         '  8 
            ' This quad lies in the plane x = 0 and widens from a height of 2h/3 at z = -d to 4h/3
            ' at z = -2d.
            Add_PathVertex(0, -h * (2 / 3), -2 * d)     '  9
            Add_PathVertex(0, h * (2 / 3), -2 * d)      ' 10
            Add_PathVertex(0, h / 3, -d) ' 11
            Add_Path(RGB(30, 90, 180), 8, 9, 10, 11)

            ' Bullet
            Add_PathVertex(0, h, -d) ' 12
            ' This outline also lies in x = 0. It starts and ends on the box top at z = -d and z =
            ' +d, and rises as high as y = 2.5h, about 2222 with the values above.
            Add_PathVertex(0, h + h / 2, -d - h / 2) ' 13
            Add_PathVertex(0, h + h / 2 + h / 2, -d - h / 2) ' 14
            Add_PathVertex(0, h + h / 2 + h / 2 + h / 2, -d) ' 15
            Add_PathVertex(0, h + h / 2 + h / 2 + h / 2, -d + h) ' 16
            Add_PathVertex(0, h + h / 2 + h / 2, 0) ' 17
            Add_PathVertex(0, h + h / 2 + h / 2 + h / 2, h / 2) ' 18
            Add_PathVertex(0, h + h / 2 + h / 2 + h / 2, h + h / 2) ' 19
            Add_PathVertex(0, h + h / 2 + h / 2, d + h / 2) ' 20
            Add_PathVertex(0, h + h / 2, d + h / 2) ' 21
            Add_PathVertex(0, h, d) ' 22

            ' Eleven indices make one path through vertices 12 to 22 in order.
            Add_Path(RGB(30, 90, 180), 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22)

        End Sub

        Overrides Sub FinishCompute()
            MyBase.FinishCompute()
        End Sub

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>
        '''     Gouraud.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <param name="objInstance">  The instance object. </param>
        ''' <param name="objCamera">    The camera object. </param>
        ''' <param name="objViewPort">  The view port object. </param>
        ''' <param name="colLights">    The lights collection. </param>
        '''-------------------------------------------------------------------------------------------------
        Overrides Sub Gouraud(ByRef objInstance As BELSAZO.Instance.BaseInstance,
                              ByRef objCamera As BELSAZO.Instance.BaseCamera,
                              ByRef objViewPort As BELSAZO.Viewport,
                              ByRef colLights As BELSAZO.Instance.Light())
        End Sub

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>
        '''     Phong.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <param name="objInstance">  The instance object. </param>
        ''' <param name="objCamera">    The camera object. </param>
        ''' <param name="objViewPort">  The view port object. </param>
        ''' <param name="colLights">    The lights collection. </param>
        '''-------------------------------------------------------------------------------------------------
        Overrides Sub Phong(ByRef objInstance As BELSAZO.Instance.BaseInstance,
                            ByRef objCamera As BELSAZO.Instance.BaseCamera,
                            ByRef objViewPort As BELSAZO.Viewport,
                            ByRef colLights As BELSAZO.Instance.Light())
        End Sub

        Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera) As Single
            Return MyBase.HitTest(X, Y, objInstance, objCamera)
        End Function

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>
        '''     WireFrame.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <param name="objInstance">  The instance object. </param>
        ''' <param name="objCamera">    The camera object. </param>
        ''' <param name="objViewPort">  The view port object. </param>
        '''-------------------------------------------------------------------------------------------------
        Overrides Sub WireFrame(ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef objCamera As BELSAZO.Instance.BaseCamera, ByRef objViewPort As BELSAZO.Viewport, Optional ByRef GP As Drawing2D.GraphicsPath = Nothing)
            MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
        End Sub

        Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As Instance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
            ' Ray tracing never finds this glyph nearer than the maximum ray length, since every
            ' ray reports that distance.
            Return New IntersectionPoint With {.Distance = Scene.RT_MaxLenght}
        End Function

        Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As Instance.BaseInstance) As Precalc.BasePrecalc
            ' No precalculated data is produced for an instance of this shape.
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
