Imports BELSAZO.Shape.Primitive

Namespace Shape

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>
    '''     Class Light
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    '''-------------------------------------------------------------------------------------------------
    Friend Class Light
        Inherits Path

#Region "Constructors"

        ''' <summary>
        ''' Wireframe gizmo for a light. Shaded modes draw nothing for it, and the ray tracer never
        ''' hits it.
        ''' </summary>
        Sub New()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                LightCompute()
                ' Scanline drawing and hit-testing use this sphere, not the octahedron paths.
                ShapeScanLine = New Sphere(32)
                ShapeHitTest = ShapeScanLine
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The paths are rebuilt after clearing, so a cleared light still shows its gizmo.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

#End Region

#Region "Methods"

        Private Sub LightCompute()
            ' These six vertices at ±D on each axis form an octahedron 4000 units across.
            Dim D As Single = 2000
            ' The equator vertices 1–4 run front, right, back, left. Each consecutive pair plus a
            ' pole makes one triangle, and 4 wraps back to 1.
            Add_PathVertex(0, D, 0) ' 0 - Edge top
            Add_PathVertex(0, 0, -D) ' 1 - Edge front
            Add_PathVertex(D, 0, 0) ' 2 - Edge right
            Add_PathVertex(0, 0, D) ' 3 - Edge back
            Add_PathVertex(-D, 0, 0) ' 4 - Edge left

            Add_Path(RGB(30, 90, 180), 0, 1, 2)
            Add_Path(RGB(30, 90, 180), 0, 2, 3)
            Add_Path(RGB(30, 90, 180), 0, 3, 4)
            Add_Path(RGB(30, 90, 180), 0, 4, 1)

            ' The bottom pole gets index 5 because it is added after the first five vertices. The
            ' paths below refer to that index.
            Add_PathVertex(0, -D, 0) ' 5 - Edge bottom

            ' The lower four triangles reuse the same equator vertices.
            Add_Path(RGB(30, 90, 180), 5, 1, 2)
            Add_Path(RGB(30, 90, 180), 5, 2, 3)
            Add_Path(RGB(30, 90, 180), 5, 3, 4)
            Add_Path(RGB(30, 90, 180), 5, 4, 1)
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
            Return New IntersectionPoint With {.Distance = Scene.RT_MaxLenght}
        End Function

        Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As Instance.BaseInstance) As Precalc.BasePrecalc
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
