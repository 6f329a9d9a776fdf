' Holds a shape made of 3D vertices and colored index paths, filled through Add_PathVertex and
' Add_Path and trimmed to size by FinishCompute. Gouraud and Phong shading go to the shape in
' ShapeScanLine, and hit testing goes to ShapeHitTest. WireFrame takes each path vertex through
' the instance transform and the camera perspective, then adds the visible runs of points to a
' GraphicsPath. A run is split wherever a vertex lies behind the camera. Ray intersection and
' precalculation are left to subclasses through the two MustOverride functions.
Option Explicit On
Option Strict On

Imports BELSAZO.Scene
Imports BELSAZO.Instance
Imports BELSAZO.Collision.Ray
Imports BELSAZO.BumpMapping
Imports BELSAZO.Composition
Imports BELSAZO.Shape.Precalc
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Shape
Partial Public MustInherit Class Path
    Inherits BaseShape
    Implements IHasShape

#Region "Declarations"
    ''' <summary>
    ''' Backing store for vertices; its capacity can exceed the count, so only indexes 0 to
    ''' m_PathVertexCount hold real data until FinishCompute trims it.
    ''' </summary>
    Protected m_N3DVertices() As Point3D
    ''' <summary>
    ''' Index of the last vertex added, -1 when empty; Add_PathVertex increments it before writing,
    ''' so the first vertex lands at 0.
    ''' </summary>
    Private m_PathVertexCount As Integer
    ''' <summary>
    ''' One entry per path; slots past m_PathCount stay unfilled until FinishCompute trims the
    ''' array.
    ''' </summary>
    Protected m_N3DPath() As PathEntry
    ''' <summary>
    ''' A path is an ordered list of indexes into m_N3DVertices plus one color value.
    ''' </summary>
    Protected Structure PathEntry
        Dim Indexes() As Integer
        Dim Color As Integer
        Sub set_Values(ByVal v_Indexes() As Integer, ByVal v_Color As Integer)
            ' Cloning means later changes to the caller's array do not alter the stored path.
            Indexes = CType(v_Indexes.Clone, Integer())
            Color = v_Color
        End Sub
    End Structure
    Private m_PathCount As Integer
    Private m_PathIndex As Integer

    Private m_ShapeScanLine As BaseShape
    Private m_ShapeHitTest As BaseShape

    ''' <summary>
    ''' Index of the vertex whose transform is cached in m_VectorTransformation, or -1 when nothing
    ''' is cached; VectorPerspective uses it to skip a second matrix multiply.
    ''' </summary>
    Private m_VTransformed As Integer
    Private m_VectorTransformation As Point3D
    Private m_VectorPerspective As Point2D
    Private m_TransformMatrix As Matrix4
    Private m_NormalTransformMatrix As Matrix4

    Private m_WireFramePen As Pen

    ''' <summary>
    ''' Copied from the camera at the start of each WireFrame call so that Check_Behind does not
    ''' read the camera once per vertex.
    ''' </summary>
    Private m_Camera_HideBehindShapes As Boolean

    ''' <summary>
    ''' Bound passed to modCommons.NumberInRange with each projected coordinate before it becomes a
    ''' Point.
    ''' </summary>
    Private Const cstMaxClippingRange As Integer = 100000000
#End Region

    Public Property Shape() As BaseShape Implements IHasShape.Shape
        Get
            Return m_ShapeScanLine
        End Get
        Set(ByVal value As BaseShape)
            m_ShapeScanLine = value
        End Set
    End Property

#Region "Constructors & Initialize"

    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Shared reset for the constructor and Clear: both sub-shapes are disposed, the arrays are
    ''' emptied and the counters are set to -1, so the next Add call writes index 0.
    ''' </summary>
    Private Sub Initialize()

        Try

            If Not m_ShapeScanLine Is Nothing Then
                m_ShapeScanLine.Dispose()
            End If

            If Not m_ShapeHitTest Is Nothing Then
                m_ShapeHitTest.Dispose()
            End If

            m_ShapeScanLine = Nothing
            m_ShapeHitTest = Nothing

            ' ReDim to -1 gives a zero-length array, so Length - 1 is -1 and the first Add always
            ' grows it.
            ReDim m_N3DVertices(-1)
            ReDim m_N3DPath(-1)

            m_PathCount = -1
            m_PathIndex = -1
            m_PathVertexCount = -1

            ' An existing map collection is emptied and reused rather than replaced.
            If m_colMap Is Nothing Then
                m_colMap = New BELSAZO.Map.Maps
            Else
                m_colMap.Clear()
            End If

            m_colMap.CanSave = False

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            ' The base state is cleared first, then this class resets its own fields.
            MyBase.Clear()
            Initialize()

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Dispose"
    ''' <summary>
    ''' The sub-shapes are disposed only on an explicit dispose, but their references are dropped in
    ''' both cases.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then

                If Not m_ShapeScanLine Is Nothing Then
                    m_ShapeScanLine.Dispose()
                End If

                If Not m_ShapeHitTest Is Nothing Then
                    m_ShapeHitTest.Dispose()
                End If

                If Not m_N3DVertices Is Nothing Then
                    ReDim m_N3DVertices(-1)
                End If

                If Not m_N3DPath Is Nothing Then
                    ReDim m_N3DPath(-1)
                End If

            End If
            m_CameraRender = Nothing
            m_ShapeScanLine = Nothing
            m_ShapeHitTest = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub


#End Region

#Region "Properties"

    <Browsable(False)>
    Public Overrides ReadOnly Property AlphaMap As Map.Single
        Get

            Return m_AlphaMap

        End Get
    End Property

    <Browsable(False)>
    Public Property ShapeScanLine As BaseShape
        Get

            Return m_ShapeScanLine

        End Get
        Set(ByVal Value As BaseShape)

            ' When the shape is replaced by a different one, this instance is first removed from
            ' the old shape's instance list.
            If Not m_ShapeScanLine Is Nothing AndAlso Not m_ShapeScanLine.Equals(Value) Then
                m_ShapeScanLine.RemoveInstance(Me)
                m_ShapeScanLine = Nothing
            End If

            If Not Value Is Nothing Then
                m_ShapeScanLine = Value
                m_ShapeScanLine.AddInstance(Me)
            Else
                m_ShapeScanLine = Nothing
            End If

            m_ShapeScanLine = Value

        End Set
    End Property

    <Browsable(False)>
    Public Property ShapeHitTest As BaseShape
        Get

            Return m_ShapeHitTest

        End Get
        Set(ByVal Value As BaseShape)

            If Not m_ShapeHitTest Is Nothing AndAlso Not m_ShapeHitTest.Equals(Value) Then
                m_ShapeHitTest.RemoveInstance(Me)
                m_ShapeHitTest = Nothing
            End If

            If Not Value Is Nothing Then
                m_ShapeHitTest = Value
                m_ShapeHitTest.AddInstance(Me)
            Else
                m_ShapeHitTest = Nothing
            End If

            m_ShapeHitTest = Value

        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Growth example: the first call has count 0 against length 0, so the array becomes length 1;
    ''' the second grows it to length 3, the third fits, and the fourth grows it to length 7.
    ''' Indexes are not checked against the vertex count.
    ''' </summary>
    Public Sub Add_Path(ByVal lColor As Integer, ByVal ParamArray v_Indexes() As Integer)

        Try

            ' Clearing the flag makes the next FinishCompute trim the arrays again.
            m_bFinishComputed = False

            m_PathCount += 1

            If m_PathCount > m_N3DPath.Length - 1 Then
                ReDim Preserve m_N3DPath(m_PathCount * 2)
            End If

            m_PathIndex = m_PathCount
            m_N3DPath(m_PathIndex).set_Values(v_Indexes, lColor)

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try

    End Sub


    Public Sub Add_PathVertex(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)

        Try

            m_bFinishComputed = False

            m_PathVertexCount += 1

            If m_PathVertexCount > m_N3DVertices.Length - 1 Then
                ReDim Preserve m_N3DVertices(m_PathVertexCount * 2)
            End If

            m_N3DVertices(m_PathVertexCount).set_Values(X, Y, Z)

            ' The native bounding box grows with every vertex added.
            m_BoundNative.AddPoint(X, Y, Z)

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    Public Sub MovePath(ByVal Index As Integer, ByVal traslate As Point3D)

    End Sub

    Public Sub ScalePath(ByVal Index As Integer, ByVal scale As Single)

    End Sub

    ''' <summary>
    ''' Does nothing until another Add clears the flag. The arrays are trimmed to their counts, so
    ''' with no vertices ReDim Preserve to -1 leaves an empty array.
    ''' </summary>
    Public Overrides Sub FinishCompute()

        If m_bFinishComputed Then Exit Sub
        m_bFinishComputed = True

        If m_PathVertexCount < 0 Then
            m_BoundNative = BoundingBox.Default
        End If

        If Not m_ShapeScanLine Is Nothing Then
            m_ShapeScanLine.FinishCompute()
        End If

        If Not m_ShapeHitTest Is Nothing Then
            m_ShapeHitTest.FinishCompute()
        End If

        ReDim Preserve m_N3DVertices(m_PathVertexCount)
        ReDim Preserve m_N3DPath(m_PathCount)

    End Sub

#Region "WireframeRender"

    ''' <summary>
    ''' Does nothing when no scan-line shape is set; Phong works the same way.
    ''' </summary>
    Public Overrides Sub Gouraud(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)

        If Not m_ShapeScanLine Is Nothing Then
            m_ShapeScanLine.Gouraud(objInstance, objCamera, objViewPort, colLights)
        End If

    End Sub

    Public Overrides Sub Phong(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)

        If Not m_ShapeScanLine Is Nothing Then
            m_ShapeScanLine.Phong(objInstance, objCamera, objViewPort, colLights)
        End If

    End Sub
    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera) As Single

        ' Without a hit-test shape, the result is Integer.MinValue converted to Single.
        HitTest = Integer.MinValue

        If Not m_ShapeHitTest Is Nothing Then
            HitTest = m_ShapeHitTest.HitTest(X, Y, objInstance, objCamera)
        End If

    End Function

    Public Overrides Sub WireFrame(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As GraphicsPath = Nothing)

        ' objCamera must be an BELSAZO.Instance.Camera or this cast throws.
        m_CameraRender = CType(objCamera, BELSAZO.Instance.Camera)

        m_TransformMatrix = objInstance.TransformMatrix
        m_NormalTransformMatrix = objInstance.NormalTransformMatrix

        If Not m_WireFramePen Is Nothing Then m_WireFramePen.Dispose()
        m_WireFramePen = New Pen(objInstance.Color.ToColor(True))
        m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes

        ' Reset here so that VectorPerspective can rebuild the screen bounds from this call's
        ' projected points.
        m_Bound2D = BoundingBox.Default

        ' Invalidates the transform cache left by any earlier call.
        m_VTransformed = -1

        Dim V, Vertice, VertexCount As Integer

        Dim N As Integer = -1

        For PT As Integer = 0 To m_PathCount

            N = -1
            VertexCount = m_N3DPath(PT).Indexes.Length - 1
            Dim TempPoints(VertexCount) As Point

            For V = 0 To VertexCount

                Vertice = m_N3DPath(PT).Indexes(V)
                VectorTransformation(Vertice)

                ' A vertex behind the camera ends the current run. The run is drawn only when N >
                ' 0, meaning at least two points; a lone visible point is dropped.
                If Check_Behind() Then

                    If N > 0 Then
                        ReDim Preserve TempPoints(N)
                        DrawPath(TempPoints, PT, GP)
                        ' DrawPath starts a new figure only for paths before the last one, so a
                        ' split in the last path starts one here; otherwise the next run would
                        ' join the previous one.
                        If PT = m_PathCount AndAlso Not GP Is Nothing Then GP.StartFigure()
                        ' A fresh full-size buffer for the next run, because ReDim Preserve shrank
                        ' the old one.
                        ReDim TempPoints(VertexCount)
                    End If

                    N = -1

                Else

                    N += 1

                    VectorPerspective(Vertice)

                    ' VectorTransformation has just run for this vertex, so VectorPerspective
                    ' reuses the cached result instead of multiplying again.
                    TempPoints(N) = New Point(modCommons.NumberInRange(CInt(m_VectorPerspective.X), cstMaxClippingRange), modCommons.NumberInRange(CInt(m_VectorPerspective.Y), cstMaxClippingRange))

                End If

            Next V

            ' Draws the run still open when the path ends, under the same rule of at least two
            ' points.
            If N > 0 Then
                ReDim Preserve TempPoints(N)
                DrawPath(TempPoints, PT, GP)
            End If

            Erase TempPoints
            TempPoints = Nothing

        Next PT

        ' The camera reference is held only for the duration of the call.
        m_CameraRender = Nothing

    End Sub

    Public Overrides Function Get_IntersectRay(objInstance As BaseInstance, v_RTRay As Ray, RTParameters As RT_Parameters) As IntersectionPoint

        Return Get_ShapeIntersectRay(objInstance, v_RTRay, RTParameters)

    End Function

    Public Overrides Function GetPrecalcInstance(v_Instance As BaseInstance, v_Shape As BaseShape) As BasePrecalc

        Return Get_ShapePrecalcInstance(v_Instance)

    End Function

    Public Overrides Sub Translate(ShiftValue As Point3D)

        ' Loops over the full array length, which before FinishCompute also covers spare slots
        ' beyond m_PathVertexCount.
        For i As Integer = 0 To m_N3DVertices.Length - 1
            m_N3DVertices(i) += ShiftValue
        Next

        m_BoundNative.Translate(ShiftValue)
        ' Listeners are notified only after both the vertices and the bound have moved.
        MyBase.Fire_UpdateEvent()

    End Sub

    Protected MustOverride Function Get_ShapeIntersectRay(objInstance As BaseInstance, v_RTRay As Ray, RTParameters As RT_Parameters) As IntersectionPoint
    Protected MustOverride Function Get_ShapePrecalcInstance(v_Instance As BaseInstance) As BasePrecalc

    ''' <summary>
    ''' Does nothing without a GraphicsPath. For every path except the last, each run is closed,
    ''' which joins its last point to its first, and a new figure is started.
    ''' </summary>
    Private Sub DrawPath(ByVal INP() As Point, ByVal PT As Integer, ByRef GP As GraphicsPath)

        If GP Is Nothing Then Exit Sub

        GP.AddLines(INP)

        If PT < m_PathCount Then
            GP.CloseFigure()
            GP.StartFigure()
        End If

    End Sub

    Private Function VectorTransformation(ByVal V As Integer) As Point3D

        ' Also records which vertex is now cached, for VectorPerspective.
        m_VectorTransformation = m_TransformMatrix.VertexMultiply(m_N3DVertices(V))
        m_VTransformed = V

        Return m_VectorTransformation

    End Function

    Private Function VectorPerspective(ByVal V As Integer) As Point2D

        ' The transform is recomputed only when the cache holds a different vertex.
        If m_VTransformed <> V Then VectorTransformation(V)

        Dim v_PointF2D As PointF2D = m_CameraRender.Get_Perspective(m_VectorTransformation)

        ' CInt rounds to the nearest integer, with halves going to the even value, so 2.5 becomes
        ' 2 and 3.5 becomes 4.
        m_VectorPerspective.X = CInt(v_PointF2D.X)
        m_VectorPerspective.Y = CInt(v_PointF2D.Y)

        m_Bound2D.AddPoint(m_VectorPerspective.X, m_VectorPerspective.Y, 0)

        Return m_VectorPerspective

    End Function

    Private Function Check_Behind() As Boolean

        ' Only applies when the camera hides shapes behind it; a transformed Z of zero or more
        ' counts as behind.
        If m_Camera_HideBehindShapes AndAlso m_VectorTransformation.Z >= 0.0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#End Region

End Class
End Namespace
