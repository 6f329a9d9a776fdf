' Renders a mesh instance with Gouraud shading, where each triangle gets a color per vertex and
' those colors are blended across its pixels. Gouraud transforms every triangle into camera space
' and drops it if it is behind the camera, back-facing with culling on, or fully off-screen. It
' lights each kept vertex through the polygon's material. Each triangle then goes one of two ways:
' it is packed into a buffer for the external engine, or it is drawn by RenderPoly_Gouraud2.
' RenderPoly_Gouraud2 calls ScanLine_Gouraud2 once per edge to fill the shared ScanGouraud2 row
' table with span ends and colors, then walks each row to write pixels or depth. The rasterizer
' reads clip area, buffers and transformed vertices from fields, so Gouraud must set them before
' any triangle is drawn.
#Region " Option "

Option Strict On
Option Explicit On 
Option Infer Off

#End Region

#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Diagnostics
Imports System.Runtime.InteropServices


#End Region

Namespace Shape

    Partial Public Class Mesh
        Inherits BaseShape
        Implements IParentPrimitive
        Implements IMeshAttributes
        Implements Undo.IUndo(Of UndoAction)


#Region " Ray Tracing Variables "
        Private m_bTestIntPoint As Boolean
        Private m_iTestIntPoint As Integer


        Private Shared ray_epsilon As Double = 0.000000000001


#End Region '"Ray Tracing Variables "


#Region " Flat/Gouraud/Phong/Mapped variables "
        ''' <summary>
        ''' Per-row span tables indexed directly by screen Y; this renderer uses ScanGouraud2, which
        ''' Gouraud sizes to rows 0 through the clip area's bottom row on every call.
        ''' </summary>
        Dim ScanFlat() As type_ScanFlat
        Dim ScanGouraud() As type_ScanGouraud
        Dim ScanGouraud2() As type_ScanGouraud2
        Dim ScanPhong() As type_ScanPhong

#End Region '"Flat/Gouraud/Phong/Mapped variables "

#Region " Rendering variables "
        ''' <summary>
        ''' Copied from the viewport on each Gouraud call, with Right and Down lowered by one so the
        ''' rasterizer can use them as inclusive last pixel column and row.
        ''' </summary>
        Private m_ClipArea As ClipArea
        ''' <summary>
        ''' Row stride of the color buffer; the rasterizer passes m_XBuffer * Y as the row offset to
        ''' SetPixelToBuffer, while depth indexing uses m_ScreenSize.X instead.
        ''' </summary>
        Private m_XBuffer As Integer
        Private m_ScreenSize As Point2D
        Private m_Buffer() As Byte
        Private m_ZBuffer() As Single
        Private m_ZBufferTransparent() As Single
        ''' <summary>
        ''' When True the rasterizer writes colored pixels; when False it runs a depth-only pass
        ''' that updates m_ZBuffer and skips all lighting.
        ''' </summary>
        Private m_bColorBuffer As Boolean
        Private m_sOffSet2D As PointF2D
        ''' <summary>
        ''' Exposure multiplier 2 ^ Exposure; an exposure of 1 doubles every vertex color, and an
        ''' exposure of 0 gives 1, which skips the multiply.
        ''' </summary>
        Private m_ExposurePrecalc As Single
        ''' <summary>
        ''' Reciprocal of the camera gamma after clamping it to 0.1..100, so it lies in 0.01..10; a
        ''' gamma of 2 gives 0.5, applied as a per-channel power.
        ''' </summary>
        Private m_GammaPrecalc As Single
        ''' <summary>
        ''' Added as 39.0625 per step to every packed depth, so a higher ZOrder lifts a whole
        ''' instance's depth values in the external engine buffer.
        ''' </summary>
        Private m_ZOrder As Byte
        ''' <summary>
        ''' When set, triangles are collected into the viewport's Gouraud2DTrianglesBuffer instead
        ''' of being rasterized here.
        ''' </summary>
        Private m_bUseExternalEngine As Boolean
        ''' <summary>
        ''' Seeded from the viewport, widened by every packed vertex depth, and written back to the
        ''' viewport once the external-engine triangles are appended.
        ''' </summary>
        Private m_MinZ As Single
        Private m_MaxZ As Single
        Private m_ABufferAA As Boolean
        Private m_ABuffer() As UInt16
        Private m_sWeightABuffer As Single '0 Or 256
        Private m_sTransparentWeightABuffer As Single

#End Region '"Rendering variables "

        Public Const cstLessZNumber As Integer = 40
        Private m_Primitives As Integer()

#Region " Displacement "


#End Region

#Region " Render N-Gon's Polygon variables "
#End Region '"Render N-Gon's Polygon variables "

#Region " Declarations "

        'Point3D
        Protected m_N3DVerticesNative() As Point3D 'Native Point Coord
        Protected m_N3DNormalsNative() As Point3D 'native face normal. If poly is concave, then normal must be computed for each sub-triangle.
        'if Smooth Shading, then triangles have flat face normals and the smooth/gouraud normals are stored in worldSmoothNormals.
        Protected m_N3DNormalsSmoothNative() As Point3D

        ''' <summary>
        ''' IVA, IVB and IVC index m_N3DVerticesNative; when a polygon has no entry in
        ''' m_PolyTextCoords, the same indices are used for m_N3DTextureCoords.
        ''' </summary>
        Protected m_N3DPoligons() As Poly3Edge 'This array also stores shaders/material
        ''' <summary>
        ''' Read for polygon i only while m_PolyTextCoordCount &gt;= i; beyond that the polygon's
        ''' vertex indices are used for texture lookup.
        ''' </summary>
        Protected m_PolyTextCoords() As PolyTextCoord 'Texture Primitives for vertices multi/single texturing.
        Protected m_N3DPolyQuadratics() As Poly4Edge
        Protected m_Poly3EdgeUsed() As Integer
        Protected m_Poly4EdgeCount As Integer
        ''' <summary>
        ''' Also the block stride for smooth normals: the three vertex normals of polygon i sit at
        ''' i, m_PoligonCount + 1 + i and 2 * (m_PoligonCount + 1) + i.
        ''' </summary>
        Protected m_PoligonCount As Integer
        Protected m_VerticesCount As Integer
        Protected m_Poly3EdgeCount As Integer
        Protected m_PolyTextCoordCount As Integer
        Protected m_NormalsCount As Integer
        Protected n_bTextureCoordsGenerated As Boolean
        Protected m_TextureCoordsCount As Integer
        Protected m_N3DTextureCoords() As PointF2D
        Protected m_PlaneEquations() As PlaneEquation
        Protected m_BoundingPoligons() As BoundingBox
        Protected m_PolyListID As List(Of Integer)

        'Debug
        Private m_NormalsInverted As Boolean

        'Transforms support variables 
        Private m_P3Transformed As Integer
        ''' <summary>
        ''' Instance transform applied to native vertices; the result is the camera space in which
        ''' HideBehindShapes treats Z &lt; 0 as in front of the camera.
        ''' </summary>
        Private m_P4Transformed As Integer
        ''' <summary>
        ''' Face normal of the current polygon after the normal matrix, used only for the back-face
        ''' test.
        ''' </summary>
        Private m_arP3NormalTransformation As Point3D
        Private m_TransformMatrix As Matrix4
        ''' <summary>
        ''' Transforms both face normals and smooth vertex normals, kept apart from
        ''' m_TransformMatrix so vertex positions and normals go through separate matrices.
        ''' </summary>
        Private m_NormalTransformMatrix As Matrix4

#End Region '"Declarations "

#Region " Render Support Variables "

        'Rendering variables
        Private m_WireFramePen As Pen
        'Flags and variables for acceleration structures
        Protected m_OcTree As Octree.OctreeMesh
        Protected cc As KDTree.KdTreeAccel
        Protected m_bRefreshPrecalc As Boolean

        ''' <summary>
        ''' Gates depth writes in the depth-only pass; with it False that pass writes nothing.
        ''' </summary>
        Private m_TestZBuffer As Boolean
        ''' <summary>
        ''' Camera settings cached per Gouraud call so the per-triangle loop does not read the
        ''' camera object.
        ''' </summary>
        Private m_Camera_HideBehindShapes As Boolean
        Private m_Camera_TypeCamera As BELSAZO.Instance.Camera.CameraType

        'Clipping Optimization
        Private Const cstMaxClippingRange As Integer = 100000000

        'Threaded Render Structures
        Protected m_SemplifyShape As Mesh


        'Events
        Public Event MeshChanged As MeshChangedEventHandler

#End Region '"Render Structures "

#Region " ShareVars Groups "
        Private m_colGroup As MeshGroups
#End Region ' "ShareVars Groups "

#Region " Class Events "

        ''' <summary>
        ''' Runs on BeforeDispose unless a handler cancelled it. Because ReDim without Preserve
        ''' assigns a new array, the arrays shared with the viewport are only detached from this
        ''' mesh, not emptied.
        ''' </summary>
        Private Sub BeforeDisposeSL(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles Me.BeforeDispose

            If bCancel = False Then

                If Not Me.ScanFlat Is Nothing Then
                    ' ReDim to -1 replaces the table with a zero-length array, dropping this
                    ' mesh's reference to the old rows.
                    ReDim Me.ScanFlat(-1)
                End If
                If Not Me.ScanGouraud Is Nothing Then
                    ReDim Me.ScanGouraud(-1)
                End If
                If Not Me.ScanGouraud2 Is Nothing Then
                    ReDim Me.ScanGouraud2(-1)
                End If
                If Not Me.ScanPhong Is Nothing Then
                    ReDim Me.ScanPhong(-1)
                End If
                If Not Me.m_Buffer Is Nothing Then
                    ReDim Me.m_Buffer(-1)
                End If
                If Not Me.m_ZBuffer Is Nothing Then
                    ReDim Me.m_ZBuffer(-1)
                End If
                If Not Me.m_ZBufferTransparent Is Nothing Then
                    ReDim Me.m_ZBufferTransparent(-1)
                End If
                If Not Me.m_ABuffer Is Nothing Then
                    ReDim Me.m_ABuffer(-1)
                End If
                ' The pixel, depth and A-buffer references end as Nothing, while the scan tables
                ' remain as empty arrays.
                Me.m_Buffer = Nothing
                Me.m_ZBuffer = Nothing
                Me.m_ZBufferTransparent = Nothing
                Me.m_ABuffer = Nothing

            End If

        End Sub


#End Region '"Class Events "

#Region " Renderer - Gouraud2 "


#Region " Gouraud2 "
        ''' <summary> Render the Mesh with Gouraud shaded polygons with Cache Triangle Buffer</summary>
        Public Overrides Sub Gouraud(ByRef objInstance As Instance.BaseInstance,
                                  ByRef objCamera As Instance.BaseCamera,
                                  ByRef objViewPort As Viewport,
                                  ByRef colLights() As Instance.Light)
            ' With simplification requested and a simplified mesh present, the whole render is
            ' delegated to it and this mesh draws nothing.
            If objViewPort.UseSemplifyShape AndAlso Not m_SemplifyShape Is Nothing Then
                m_SemplifyShape.Gouraud(objInstance, objCamera, objViewPort, colLights)
                Return
            End If
            Try
                ' An empty polygon list exits before any field is touched, leaving the viewport
                ' and its triangle buffer unchanged.
                If m_N3DPoligons.Length <= 0 Then
                    Return
                End If

                'Viewport : CurrentInstanceFrame
                m_CameraRender = DirectCast(objCamera, Instance.Camera)
                ' Instance, material and matrices are cached in fields because RenderPoly_Gouraud2
                ' and the session calls read them from there rather than from parameters.
                m_objInstance = objInstance
                m_objMaterial = objInstance.Material
                m_TransformMatrix = objInstance.TransformMatrix
                m_NormalTransformMatrix = objInstance.NormalTransformMatrix

                'to Avoid PointPerfect Clipping
                m_ClipArea = objViewPort.ClipArea
                ' Makes Right and Down inclusive: with a viewport Right of 640 the last pixel
                ' column the span loops can write is 639.
                m_ClipArea.Right = m_ClipArea.Right - 1
                m_ClipArea.Down = m_ClipArea.Down - 1

                m_XBuffer = objViewPort.XBuffer
                m_ScreenSize = objViewPort.ScreenSize
                m_Buffer = objViewPort.Buffer
                m_ZBuffer = objViewPort.ZBuffer
                m_bColorBuffer = objViewPort.GetBuffer
                m_sOffSet2D = objViewPort.OffSet2D
                m_ABufferAA = objViewPort.ABufferAA
                m_ABuffer = objViewPort.ABuffer
                m_sWeightABuffer = objViewPort.WeightABuffer
                m_bUseExternalEngine = objViewPort.UseExternalEngine
                m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
                m_Camera_TypeCamera = m_CameraRender.Type
                m_MinZ = objViewPort.MinZ
                m_MaxZ = objViewPort.MaxZ

                ' 2 ^ Exposure, computed once per call rather than per vertex.
                m_ExposurePrecalc = CSng(Math.Pow(2, m_CameraRender.Exposure))
                ' Clamping keeps the reciprocal finite; a gamma of 0 becomes 0.1, giving 10.
                m_GammaPrecalc = 1 / Clamp(m_CameraRender.Gamma, 0.1F, 100.0F)
                m_ZOrder = objInstance.ZOrder
                ' Reset so it collects the screen bounds of only this call's visible triangles.
                m_Bound2D = BoundingBox.Default

                m_P3Transformed = -1
                ' Simple-material and flat-color views drop the material, so the instance color
                ' below becomes the global color.
                If (objViewPort.SimpleMaterial Or objViewPort.FlatColor) Then
                    m_objMaterial = Nothing
                End If

                'Define Transparency
                Dim bTransparent As Boolean = False

                'Define Global Color
                Dim iColor As System.Drawing.Color
                ' A NewMaterial reports transparency through its own flag; any other material
                ' counts as transparent once its opacity map intensity drops below 1.
                If Not m_objMaterial Is Nothing Then
                    If TypeOf m_objMaterial Is Material.NewMaterial Then
                        bTransparent = m_objMaterial.Trasparent
                    Else
                        If m_objMaterial.OpacityMap.Intensity < 1 Then
                            bTransparent = True
                        Else
                            bTransparent = False
                        End If
                    End If
                End If

                Dim i As Integer
                Dim bBackFaceCullingEnabled As Boolean 'Leave True
                Dim bVisible As Boolean
                Dim P2D() As PointF2D
                Dim Color() As Color.ColorF
                Dim Intensity() As Color.ColorF
                Dim ColorGlobal As Color.ColorF
                Dim ColorPoly() As Color.ColorF
                Dim ip As IntersectionPoint
                Dim materialColor As Color.ColorF
                Dim instanceColor As Color.ColorF

                ' With no material, the instance color is used and the default material is
                ' substituted, so m_objMaterial is set for the lighting and culling steps that
                ' follow.
                If (m_objMaterial Is Nothing) Then
                    instanceColor = objInstance.Color
                    iColor = instanceColor.ToColor(True)
                    m_objMaterial = g_DefaultMaterial
                Else
                    ' For transparent materials the base color is the opacity map inverted per
                    ' channel, so an opacity of 0.25 gives 0.75.
                    If bTransparent Then
                        materialColor = m_objMaterial.OpacityMap.Get_Value(m_RenderSession)
                        materialColor.set_Values(1 - materialColor.R, 1 - materialColor.G, 1 - materialColor.B)
                    Else
                        materialColor = m_objMaterial.ColorMap.Get_Value(m_RenderSession)
                    End If

                    ' Channels are clamped to 0..1 before ToColor so the 8-bit conversion stays in
                    ' range.
                    materialColor.R = Clamp(materialColor.R, 0, 1)
                    materialColor.G = Clamp(materialColor.G, 0, 1)
                    materialColor.B = Clamp(materialColor.B, 0, 1)

                    iColor = materialColor.ToColor(True)

                End If

                ' Culling defaults to on and is then taken from the material, which may be the
                ' default material set above.
                bBackFaceCullingEnabled = True
                If Not m_objMaterial Is Nothing Then
                    bBackFaceCullingEnabled = m_objMaterial.BackfaceCulling
                End If

                'Preparazione Dati
                m_RenderSession.SetScanLineAttributes(objViewPort, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)
                ' One entry per screen row from 0 to the clip bottom, so RenderPoly_Gouraud2 can
                ' index rows directly by Y.
                ReDim ScanGouraud2(m_ClipArea.Down)

                m_P3Transformed = -1

                Intensity = New Color.ColorF(2) {}
                Color = New Color.ColorF(2) {}
                ColorPoly = New Color.ColorF(2) {}
                ColorGlobal = New Color.ColorF(0)
                ' Sized to the polygon count plus one, enough for every polygon to become a packed
                ' triangle; TriangleCount holds the last used index, -1 meaning none.
                Dim Triangles() As Gouraud2DTriangle = New Gouraud2DTriangle() {}
                Dim TriangleCount As Integer = -1
                Dim bAddTriangle As Boolean = False
                Dim bCullTriangle As Boolean = False
                Dim Bound2DGroup As BoundingBox2D = New BoundingBox2D()
                ' Clip rectangle in screen space, used to reject triangles whose projected bounds
                ' miss it entirely.
                Dim Render2DBound As BoundingBox2D = New BoundingBox2D() With {.XMin = m_ClipArea.Left, .YMin = m_ClipArea.Top, .XMax = m_ClipArea.Right, .YMax = m_ClipArea.Down}
                For ic As Integer = 0 To 2
                    Color(ic) = BELSAZO.Color.ColorF.Zero
                    Intensity(ic) = BELSAZO.Color.ColorF.Zero
                    ColorPoly(ic) = BELSAZO.Color.ColorF.Zero
                Next
                P2D = New PointF2D(2) {}

                'Redim Triangle Buffer For unModified Shapes only
                Triangles = New Gouraud2DTriangle(m_N3DPoligons.Length) {}
                ColorGlobal = New Color.ColorF(iColor)

                ' Per-vertex color table indexed by vertex number; in FastShade mode it caches lit
                ' colors shared by triangles that meet at a vertex.
                Dim ArrayLen As Integer = m_N3DVerticesNative.Length
                Dim arVertexColors() As Color.ColorF = New Color.ColorF(ArrayLen) {}


                ' One intersection point reused for every polygon; only SubIndex changes, which
                ' selects the polygon's own material.
                ip = New IntersectionPoint(m_objInstance)
                ' Render the Mesh
                For i = 0 To m_N3DPoligons.Length - 1
                    'reduce overhead by reducing the use of variable pointers for deep multilevel variable
                    With m_N3DPoligons(i)
                        'Do Screen Transform of current 3 Vertices 3D
                        Me.m_TransformMatrix.VertexMultiply_3Vertices(m_N3DVerticesNative(.IVA),
                                                          m_N3DVerticesNative(.IVB),
                                                          m_N3DVerticesNative(.IVC), m_arP3VectorsTransformation)
                        ' Flags reset per polygon: bAddTriangle marks a back face kept because
                        ' culling is off, and bCullTriangle selects the winding used when packing.
                        bCullTriangle = False
                        bAddTriangle = False
                        'Hide
                        bVisible = True
                        ' With HideBehindShapes, a triangle survives only if all three
                        ' camera-space Z values are negative; one vertex at Z >= 0 drops the whole
                        ' triangle, as there is no near-plane clipping.
                        If m_Camera_HideBehindShapes Then
                            If m_arP3VectorsTransformation(0).Z < 0 Then
                                If m_arP3VectorsTransformation(1).Z < 0 Then
                                    If m_arP3VectorsTransformation(2).Z < 0 Then

                                    Else
                                        bVisible = False
                                    End If
                                Else
                                    bVisible = False
                                End If
                            Else
                                bVisible = False
                            End If

                        End If

                        If bVisible Then
                            'BackFaceCulling
                            m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(i))
                            ' Orthographic views decide facing from the transformed normal's Z
                            ' sign alone; with culling off a back face is kept, its normals are
                            ' inverted and its winding is flipped.
                            If m_Camera_TypeCamera = Instance.Camera.CameraType.Orthographic Then
                                If m_arP3NormalTransformation.Z > 0 Then
                                    If bBackFaceCullingEnabled = False Then
                                        'If Camera is orthographic then skip every DOT
                                        bCullTriangle = True
                                        bAddTriangle = True
                                    Else
                                        bVisible = False
                                    End If
                                ElseIf m_NormalsInverted Then
                                    ' With inverted mesh normals, front faces also flip winding,
                                    ' but their shading normals are not inverted.
                                    bCullTriangle = True
                                End If
                            Else
                                ' Perspective views take the dot product of the first vertex's
                                ' camera-space position with the face normal; a negative result is
                                ' treated as back-facing.
                                If m_arP3VectorsTransformation(0).DOT(m_arP3NormalTransformation) < 0 Then
                                    If bBackFaceCullingEnabled = False Then
                                        'if BackFaceCulling is enabled the the Mesh Poly will be hidden.
                                        'Camera can be inverted... but renderer computation time is the same so we just render the inverted normal
                                        bCullTriangle = True
                                        bAddTriangle = True
                                    Else
                                        bVisible = False
                                    End If
                                ElseIf m_NormalsInverted Then
                                    bCullTriangle = True
                                End If
                            End If
                        End If

                        ' Projects the three vertices to screen space and drops the triangle only
                        ' when its 2D box misses the clip rectangle; partly visible triangles are
                        ' clipped later per row.
                        If bVisible Then
                            'Convert Vector to Perpspective 2D and Do ZBuffering only if camera is perspective
                            m_CameraRender.Get_CameraPerspective(m_arP3VectorsTransformation, P2D)
                            Bound2DGroup = BoundingBox2D.Default
                            For ic As Integer = 0 To 2
                                Bound2DGroup.AddPoint(P2D(ic).X, P2D(ic).Y)
                            Next
                            bVisible = Render2DBound.CheckBoxIntersection(Bound2DGroup)
                        End If

                        If bVisible Then
                            'Poly is visible and not culled
                            For ic As Integer = 0 To 2
                                ' Grows the instance's screen bounds with every triangle that
                                ' passes all tests.
                                m_Bound2D.AddPoint(P2D(ic).X, P2D(ic).Y, 0)
                            Next

                            If m_bColorBuffer Then
                                ' Flat color gives all three vertices the global color. Otherwise
                                ' the polygon's three smooth normals are read from
                                ' m_N3DNormalsSmoothNative and transformed together.
                                If objViewPort.FlatColor Then
                                    Color(0) = ColorGlobal
                                    Color(1) = ColorGlobal
                                    Color(2) = ColorGlobal
                                Else

                                    'transform only the needed data

                                    m_NormalTransformMatrix.VertexMultiply_3Vertices(m_N3DNormalsSmoothNative(i),
                                                                       m_N3DNormalsSmoothNative(m_PoligonCount + 1 + i),
                                                                       m_N3DNormalsSmoothNative((2 * (m_PoligonCount + 1)) + i),
                                                                       m_arNormalSmoothTransformation)

                                    ' Normalizing after the transform undoes any scaling in the
                                    ' normal matrix; kept back faces get inverted normals so they
                                    ' are lit as if facing the camera.
                                    For ic As Integer = 0 To 2
                                        m_arNormalSmoothTransformation(ic).Normalize()
                                        If bAddTriangle Then m_arNormalSmoothTransformation(ic).Invert()
                                    Next

                                    'NEW PART TO ALLOW ONE MATERIAL PER POLY
                                    ip.SubIndex = i
                                    ' The material is looked up per polygon through ip.SubIndex,
                                    ' falling back to the default material, and the session is
                                    ' told which polygon it is shading.
                                    Me.m_objMaterial = Me.Material(ip)

                                    m_RenderSession.Material = m_objMaterial
                                    Dim internalMat As Material.BaseMaterial
                                    If m_objMaterial Is Nothing Then
                                        internalMat = g_DefaultMaterial
                                    Else
                                        internalMat = m_objMaterial
                                    End If

                                    m_RenderSession.SubIndex = i
                                    Dim arP2D_VertexPerspective() As PointF2D = New PointF2D(2) {}
                                    ' Texture coordinates come from the polygon's own texture
                                    ' entry when one exists for index i, else from its vertex
                                    ' indices. Without texture coordinates all three stay at their
                                    ' default value.
                                    If m_TextureCoordsCount > 0 Then
                                        If m_PolyTextCoordCount >= i Then
                                            With m_PolyTextCoords(i)
                                                'the 3D_UVW setted here is not Perspective Correct
                                                arP2D_VertexPerspective(0) = m_N3DTextureCoords(.IVA)
                                                arP2D_VertexPerspective(1) = m_N3DTextureCoords(.IVB)
                                                arP2D_VertexPerspective(2) = m_N3DTextureCoords(.IVC)
                                            End With
                                        Else 'WatchOut Here:TEXTCOORDS MUST be at least one to one
                                            With m_N3DPoligons(i)
                                                arP2D_VertexPerspective(0) = m_N3DTextureCoords(.IVA)
                                                arP2D_VertexPerspective(1) = m_N3DTextureCoords(.IVB)
                                                arP2D_VertexPerspective(2) = m_N3DTextureCoords(.IVC)
                                            End With
                                        End If
                                    End If


                                    ' FastShade lights each shared vertex once and reuses that
                                    ' color in later triangles, so the color keeps the normal and
                                    ' texture coordinate of the first triangle that reached the
                                    ' vertex.
                                    If objViewPort.FastShade Then
                                        Dim iPoint_Index As Integer = 0
                                        For Points As Integer = 0 To 2
                                            'Reduce vertextransform Optimizing Buffered VertexBuffer
                                            Select Case Points
                                                Case 0
                                                    iPoint_Index = m_N3DPoligons(i).IVA
                                                Case 1
                                                    iPoint_Index = m_N3DPoligons(i).IVB
                                                Case 2
                                                    iPoint_Index = m_N3DPoligons(i).IVC
                                            End Select

                                            ' A cached color whose average is exactly 0 counts as
                                            ' not yet shaded, so black vertices are lit again by
                                            ' each triangle that uses them.
                                            If arVertexColors(iPoint_Index).Average = 0 Then

                                                m_RenderSession.SetScanLinePoint(m_arP3VectorsTransformation(Points), m_arNormalSmoothTransformation(Points), arP2D_VertexPerspective(Points))
                                                arVertexColors(iPoint_Index) = internalMat.Get_SurfaceScanLine(m_RenderSession, colLights)
                                                ' Exposure then gamma: a channel of 0.25 with
                                                ' exposure 1 becomes 0.5, and with gamma 2 it
                                                ' becomes 0.5 ^ 0.5, about 0.707.
                                                If m_ExposurePrecalc <> 1 Then
                                                    arVertexColors(iPoint_Index) *= m_ExposurePrecalc
                                                End If

                                                If m_GammaPrecalc <> 1 Then
                                                    arVertexColors(iPoint_Index) ^= m_GammaPrecalc
                                                End If
                                            End If

                                            Color(Points) = arVertexColors(iPoint_Index)
                                        Next

                                    Else
                                        ' Without FastShade every vertex is relit for each
                                        ' triangle with that triangle's own normal, so colors can
                                        ' differ across triangles sharing a vertex.
                                        Dim iPoint_Index As Integer = 0
                                        'Reduce vertextransform
                                        For Points As Integer = 0 To 2
                                            Select Case Points
                                                Case 0
                                                    iPoint_Index = m_N3DPoligons(i).IVA
                                                Case 1
                                                    iPoint_Index = m_N3DPoligons(i).IVB
                                                Case 2
                                                    iPoint_Index = m_N3DPoligons(i).IVC
                                            End Select


                                            m_RenderSession.SetScanLinePoint(m_arP3VectorsTransformation(Points), m_arNormalSmoothTransformation(Points), arP2D_VertexPerspective(Points))
                                            arVertexColors(iPoint_Index) = internalMat.Get_SurfaceScanLine(m_RenderSession, colLights)
                                            If m_ExposurePrecalc <> 1 Then
                                                arVertexColors(iPoint_Index) *= m_ExposurePrecalc
                                            End If

                                            If m_GammaPrecalc <> 1 Then
                                                arVertexColors(iPoint_Index) ^= m_GammaPrecalc
                                            End If

                                            Color(Points) = arVertexColors(iPoint_Index)
                                        Next
                                    End If

                                End If


                            End If 'm_bColorBuffer

                            ' External path: colors are scaled from 0..1 to 0..255 and the
                            ' triangle is stored for the viewport instead of being drawn here.
                            If m_bUseExternalEngine Then
                                'We simply need to avoid PointPerfect Vertices clipping.

                                Color(0) *= 255
                                Color(1) *= 255
                                Color(2) *= 255

                                ' Vertex order stays 0,1,2 when bCullTriangle is set and is
                                ' otherwise reversed to 2,1,0, so kept back faces and
                                ' inverted-normal faces keep a consistent winding for the engine.
                                Dim p1min As Integer = 0
                                Dim p2min As Integer = 1
                                Dim p3min As Integer = 2

                                If bCullTriangle = False Then 'if model geometry has not to be culled... we must draw it inverted.
                                    p1min = 2
                                    p3min = 0
                                End If

                                Dim vr As Integer
                                Dim vg As Integer
                                Dim vb As Integer
                                ' Advance first, so the first triangle lands at index 0.
                                TriangleCount += 1
                                With Triangles(TriangleCount)
                                    .V1X = CInt(P2D(p1min).X)
                                    .V1Y = CInt(P2D(p1min).Y)
                                    .Z1 = m_arP3VectorsTransformation(p1min).Z
                                    ' Packed depth is Z / 10000 * 256 plus 39.0625 per ZOrder
                                    ' step; for example Z = -5000 with ZOrder 2 gives -128 +
                                    ' 78.125 = -49.875.
                                    .Z1 = (.Z1 / 10000) * 256 + 39.0625F * m_ZOrder

                                    ' Each channel is rounded and clamped to 0..255 so it fits its
                                    ' byte in the packed color.
                                    vr = CInt(Color(p1min).R)
                                    If vr > 255 Then
                                        vr = 255
                                    ElseIf vr < 0 Then
                                        vr = 0
                                    End If

                                    vg = CInt(Color(p1min).G)
                                    If vg > 255 Then
                                        vg = 255
                                    ElseIf vg < 0 Then
                                        vg = 0
                                    End If

                                    vb = CInt(Color(p1min).B)
                                    If vb > 255 Then
                                        vb = 255
                                    ElseIf vb < 0 Then
                                        vb = 0
                                    End If


                                    ' Packs opaque alpha in the top byte with red, green and blue
                                    ' below; 255, 128, 0 becomes &HFFFF8000 stored as a signed
                                    ' Integer.
                                    .C1 = CInt(&HFF000000 Or CInt(vr << 16) Or CInt(vg << 8) Or vb)
                                    .V2X = CInt(P2D(p2min).X)
                                    .V2Y = CInt(P2D(p2min).Y)
                                    .Z2 = m_arP3VectorsTransformation(p2min).Z
                                    .Z2 = (.Z2 / 10000) * 256 + 39.0625F * m_ZOrder


                                    vr = CInt(Color(p2min).R)
                                    If vr > 255 Then
                                        vr = 255
                                    ElseIf vr < 0 Then
                                        vr = 0
                                    End If

                                    vg = CInt(Color(p2min).G)
                                    If vg > 255 Then
                                        vg = 255
                                    ElseIf vg < 0 Then
                                        vg = 0
                                    End If

                                    vb = CInt(Color(p2min).B)
                                    If vb > 255 Then
                                        vb = 255
                                    ElseIf vb < 0 Then
                                        vb = 0
                                    End If

                                    .C2 = CInt(&HFF000000 Or CInt(vr << 16) Or CInt(vg << 8) Or vb)
                                    .V3X = CInt(P2D(p3min).X)
                                    .V3Y = CInt(P2D(p3min).Y)
                                    .Z3 = m_arP3VectorsTransformation(p3min).Z
                                    .Z3 = (.Z3 / 10000) * 256 + 39.0625F * m_ZOrder
                                    vr = CInt(Color(p3min).R)
                                    If vr > 255 Then
                                        vr = 255
                                    ElseIf vr < 0 Then
                                        vr = 0
                                    End If

                                    vg = CInt(Color(p3min).G)
                                    If vg > 255 Then
                                        vg = 255
                                    ElseIf vg < 0 Then
                                        vg = 0
                                    End If

                                    vb = CInt(Color(p3min).B)
                                    If vb > 255 Then
                                        vb = 255
                                    ElseIf vb < 0 Then
                                        vb = 0
                                    End If


                                    .C3 = CInt(&HFF000000 Or CInt(vr << 16) Or CInt(vg << 8) Or vb)

                                    ' Track the depth range over every packed vertex of this
                                    ' instance, starting from the viewport's previous range.
                                    If m_MinZ > .Z1 Then
                                        m_MinZ = .Z1
                                    End If

                                    If m_MinZ > .Z2 Then
                                        m_MinZ = .Z2
                                    End If

                                    If m_MinZ > .Z3 Then
                                        m_MinZ = .Z3
                                    End If

                                    If m_MaxZ < .Z1 Then
                                        m_MaxZ = .Z1
                                    End If

                                    If m_MaxZ < .Z2 Then
                                        m_MaxZ = .Z2
                                    End If

                                    If m_MaxZ < .Z3 Then
                                        m_MaxZ = .Z3
                                    End If

                                End With

                            Else
                                ' Internal path: vertices are rounded to whole pixels and drawn
                                ' straight away with the three lit colors.
                                Dim arP2D_Render(2) As Point2D
                                'Render2DPoly
                                arP2D_Render(0).X = CInt(P2D(0).X)
                                arP2D_Render(1).X = CInt(P2D(1).X)
                                arP2D_Render(2).X = CInt(P2D(2).X)
                                arP2D_Render(0).Y = CInt(P2D(0).Y)
                                arP2D_Render(1).Y = CInt(P2D(1).Y)
                                arP2D_Render(2).Y = CInt(P2D(2).Y)

                                Me.RenderPoly_Gouraud2(arP2D_Render, Color, bTransparent)

                            End If

                        End If


                    End With


                Next i 'For i = 0 To m_N3DPoligons.Length - 1

                ' Appends this call's triangles after those already in the viewport buffer; with
                ' 10 stored and TriangleCount 3, the buffer grows to 14 and entries 10..13 are
                ' filled.
                If m_bUseExternalEngine Then
                    If TriangleCount > -1 Then
                        With objViewPort
                            Dim BufferLen As Integer = .Gouraud2DTrianglesBuffer.Length
                            ReDim Preserve .Gouraud2DTrianglesBuffer(BufferLen - 1 + TriangleCount + 1)
                            Array.Copy(Triangles, 0, .Gouraud2DTrianglesBuffer, BufferLen, (TriangleCount + 1))

                            'Debug Output
                            .MinZ = m_MinZ
                            .MaxZ = m_MaxZ

                        End With
                    End If
                End If

                ' The camera reference is dropped on both normal exit and failure, so it does not
                ' outlive the call.
                m_CameraRender = Nothing

            Catch ex As System.Exception
                m_CameraRender = Nothing
                ' Any failure is rethrown wrapped in the project's own exception type.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Fills one screen triangle with colors blended between its vertices, using a single depth
        ''' for all its pixels. Reads m_ClipArea and m_arP3VectorsTransformation, so Gouraud must
        ''' have set both for this triangle.
        ''' </summary>
        Private Sub RenderPoly_Gouraud2(ByVal P2D() As Point2D, ByVal Color() As Color.ColorF, ByVal bTransparent As Boolean)

            Dim i, X, Y, dX As Integer
            Dim dCr, dCb, dCg, Cr0, Cb0, Cg0 As Single
            Dim xLeft, xRight As Integer
            Dim yTop, yBottom, xMin, xMax, cY As Integer
            Dim m1KO As Single 'Draft Opt

            Dim A2D(2) As Point2D
            ' A2D is pointed at the caller's array rather than given a copy; it is only read here.
            A2D = P2D

            'Bound screen
            yTop = Integer.MaxValue
            ' Vertical extent of the triangle, used to reject it and to pick the rows to reset.
            yBottom = -Integer.MaxValue
            For i = 0 To 2
                If yTop > A2D(i).Y Then
                    yTop = A2D(i).Y
                End If
                If yBottom < A2D(i).Y Then
                    yBottom = A2D(i).Y
                End If
            Next i

            ' Triangles wholly above or below the clip rows are skipped.
            If yBottom < m_ClipArea.Top OrElse yTop > m_ClipArea.Down Then Return

            'Draft clipping
            xMin = Integer.MaxValue
            xMax = -Integer.MaxValue
            For i = 0 To 2
                If xMin > A2D(i).X Then
                    xMin = A2D(i).X
                End If
                If xMax < A2D(i).X Then
                    xMax = A2D(i).X
                End If
            Next i
            ' Triangles wholly left or right of the clip columns are skipped.
            If xMax < m_ClipArea.Left OrElse xMin > m_ClipArea.Right Then Return

            ' One depth for the whole triangle: the mean camera-space Z of its three vertices,
            ' used for every pixel instead of a per-pixel value.
            m1KO = (m_arP3VectorsTransformation(0).Z + m_arP3VectorsTransformation(1).Z + m_arP3VectorsTransformation(2).Z) / 3

            ' Rows are clamped to the clip area so only ScanGouraud2 rows that exist are reset and
            ' walked.
            If yTop < m_ClipArea.Top Then
                yTop = m_ClipArea.Top
            End If
            If yBottom > m_ClipArea.Down Then
                yBottom = m_ClipArea.Down
            End If
            ' Each row starts as an empty span (X1 at the maximum, X2 at the minimum) so that each
            ' edge's points can only widen it.
            For Y = yTop To yBottom
                ScanGouraud2(Y).X1 = Integer.MaxValue
                ScanGouraud2(Y).X2 = -Integer.MaxValue
            Next Y

            ' The three edges in turn; together they leave, per row, the leftmost and rightmost x
            ' with the color carried at each.
            ScanLine_Gouraud2(CInt(A2D(0).X), CInt(A2D(0).Y), Color(0).R, Color(0).G, Color(0).B,
                                 CInt(A2D(1).X), CInt(A2D(1).Y), Color(1).R, Color(1).G, Color(1).B, yTop)

            ScanLine_Gouraud2(CInt(A2D(1).X), CInt(A2D(1).Y), Color(1).R, Color(1).G, Color(1).B,
                                 CInt(A2D(2).X), CInt(A2D(2).Y), Color(2).R, Color(2).G, Color(2).B, yTop)

            ScanLine_Gouraud2(CInt(A2D(2).X), CInt(A2D(2).Y), Color(2).R, Color(2).G, Color(2).B,
                                 CInt(A2D(0).X), CInt(A2D(0).Y), Color(0).R, Color(0).G, Color(0).B, yTop)

            For Y = yTop To yBottom

                xLeft = ScanGouraud2(Y).X1
                xRight = ScanGouraud2(Y).X2
                Cr0 = ScanGouraud2(Y).CR1
                Dim Cr1 As Single = ScanGouraud2(Y).CR2

                Cg0 = ScanGouraud2(Y).CG1
                Dim Cg1 As Single = ScanGouraud2(Y).CG2

                Cb0 = ScanGouraud2(Y).CB1
                Dim Cb1 As Single = ScanGouraud2(Y).CB2

                ' Start of row Y in the color buffer.
                cY = m_XBuffer * Y

                dX = xRight - xLeft

                ' Reversed span ends are swapped together with their colors so the walk always
                ' runs left to right.
                If dX < 0 Then
                    Dim tinT As Integer
                    tinT = xLeft
                    xLeft = xRight
                    xRight = tinT
                    Dim tfltT As Single

                    tfltT = Cr0
                    Cr0 = Cr1
                    Cr1 = tfltT

                    tfltT = Cg0
                    Cg0 = Cg1
                    Cg1 = tfltT

                    tfltT = Cb0
                    Cb0 = Cb1
                    Cb1 = tfltT
                    dX = xRight - xLeft
                End If

                If xLeft <= xRight Then

                    ' A one-pixel span has no length to spread over; it is drawn only if that
                    ' pixel lies inside the clip columns.
                    If dX = 0 Then 'single pixel: only check, no interpolation

                        If xLeft >= m_ClipArea.Left And xRight <= m_ClipArea.Right Then
                        Else
                            Continue For
                        End If
                    Else

                        Dim tinT As Integer = xLeft
                        Dim tfltT As Single = Cr0
                        Dim tfltT1 As Single = Cg0
                        Dim tfltT2 As Single = Cb0

                        'straight cuts
                        If xLeft < m_ClipArea.Left Then
                            ' Left clip: the color at the new left end is found by stepping back
                            ' from the right end; with xLeft -10, xRight 90 and Left 0, dX is 100
                            ' and Cr0 = Cr1 - (Cr1 - Cr0) / 100 * 90.
                            xLeft = m_ClipArea.Left
                            Cr0 = Cr1 - (Cr1 - Cr0) / dX * (xRight - xLeft)
                            Cg0 = Cg1 - (Cg1 - Cg0) / dX * (xRight - xLeft)
                            Cb0 = Cb1 - (Cb1 - Cb0) / dX * (xRight - xLeft)

                        End If

                        ' Right clip measures from the saved unclipped left end and color, since
                        ' xLeft and Cr0 may already have been moved by the left clip.
                        If xRight > m_ClipArea.Right Then
                            xRight = m_ClipArea.Right
                            Cr1 = tfltT + (Cr1 - tfltT) / dX * (xRight - tinT)
                            Cg1 = tfltT1 + (Cg1 - tfltT1) / dX * (xRight - tinT)
                            Cb1 = tfltT2 + (Cb1 - tfltT2) / dX * (xRight - tinT)

                        End If

                        ' Per-pixel color step across the clipped span; a span clipped to one
                        ' pixel takes the whole difference, but the loop draws only that pixel.
                        If xLeft = xRight Then
                            dCr = Cr1 - Cr0
                            dCg = Cg1 - Cg0
                            dCb = Cb1 - Cb0
                        Else
                            dCr = (Cr1 - Cr0) / (xRight - xLeft)
                            dCg = (Cg1 - Cg0) / (xRight - xLeft)
                            dCb = (Cb1 - Cb0) / (xRight - xLeft)
                        End If
                    End If
                Else 'xLeft>xRight
                    Continue For
                End If


                For X = xLeft To xRight
                    ' Depth index uses m_ScreenSize.X as row width, whereas the color offset uses
                    ' m_XBuffer.
                    Dim iZIndex As Integer = (Y * m_ScreenSize.X) + X
                    If m_bColorBuffer Then
                        ' Transparent triangles skip pixels where X and Y are both even, leaving
                        ' one pixel in four uncovered as a screen-door effect.
                        If Not bTransparent OrElse Not ((X Mod 2 = 0) And (Y Mod 2 = 0)) Then
                            SetPixelToBuffer(m1KO, iZIndex, X, cY, ByteInRangeOneUnit(Cr0), ByteInRangeOneUnit(Cg0), ByteInRangeOneUnit(Cb0))
                        End If

                    Else 'm_bColorBuffer

                        ' Depth-only pass: the triangle's single depth replaces the stored value
                        ' only when it is larger and depth writes are enabled.
                        If m1KO > m_ZBuffer(iZIndex) And m_TestZBuffer Then
                            m_ZBuffer(iZIndex) = m1KO
                        End If
                    End If

                    ' Colors advance per pixel even when a pixel is skipped for transparency, so
                    ' the blend stays aligned with X.
                    Cr0 += dCr
                    Cg0 += dCg
                    Cb0 += dCb

                Next X


            Next Y

        End Sub

        ''' <summary>
        ''' Walks one edge from its upper to its lower end, one row at a time, stepping x and color
        ''' by fixed amounts and widening the ScanGouraud2 span of every row it crosses.
        ''' </summary>
        Private Sub ScanLine_Gouraud2(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal ColR1 As Single,
                                  ByVal ColG1 As Single, ByVal ColB1 As Single, ByVal X2 As Integer,
                                  ByVal Y2 As Integer, ByVal ColR2 As Single, ByVal ColG2 As Single,
                                  ByVal ColB2 As Single, ByRef PolyYStart As Integer)

            Dim X As Single
            Dim cR As Single, dClR As Single, cG As Single, dClG As Single, cB As Single, dClB As Single
            Dim Y As Integer
            Dim lY As Single
            Dim y1Clip As Integer
            Dim y2Clip As Integer

            ' Endpoints and their colors are swapped together so the walk always goes downward in
            ' Y.
            If Y2 < Y1 Then
                Dim t As Integer
                t = Y1 : Y1 = Y2 : Y2 = t
                t = X1 : X1 = X2 : X2 = t
                Dim swapValue As Single
                swapValue = ColR1 : ColR1 = ColR2 : ColR2 = swapValue
                swapValue = ColG1 : ColG1 = ColG2 : ColG2 = swapValue
                swapValue = ColB1 : ColB1 = ColB2 : ColB2 = swapValue


            End If


            X = X1
            cR = ColR1
            cG = ColG1
            cB = ColB1

            ' Per-row steps: an edge from (0,0) to (10,5) moves x by 2 per row, and each color
            ' channel by a fifth of its total change.
            lY = Y2 - Y1

            ' A horizontal edge covers a single row and records only its start point; its other
            ' end is recorded by the adjacent edge that shares that vertex.
            If lY = 0 Then
                lY = X2 - X1
                dClR = ColR2 - ColR1
                dClG = ColG2 - ColG1
                dClB = ColB2 - ColB1


            Else
                dClR = (ColR2 - ColR1) / lY
                dClG = (ColG2 - ColG1) / lY
                dClB = (ColB2 - ColB1) / lY
                lY = (X2 - X1) / lY

            End If

            ' Edges starting below the top row skip their first row, because the edge ending at
            ' that shared vertex has already recorded it; starting one row down, x and color
            ' advance by one step.
            If Y1 <= PolyYStart Then
            Else
                Y1 = Y1 + 1
                X = X1 + lY
                cR = cR + dClR
                cG = cG + dClG
                cB = cB + dClB

            End If

            ' Top clip restarts x and color from the edge's stored start point, advanced by the
            ' rows cut off; with Y1 = -5 and Top 0, x becomes X1 + 5 * lY.
            If Y1 < m_ClipArea.Top Then
                y1Clip = m_ClipArea.Top
                Dim dy As Single
                dy = Math.Abs(Y1 - y1Clip)
                X = X1 + (lY * dy)
                cR = ColR1 + (dClR * dy)
                cG = ColG1 + (dClG * dy)
                cB = ColB1 + (dClB * dy)

            Else
                y1Clip = Y1
            End If

            ' The walk stops at the clip bottom, so rows past the ScanGouraud2 table are never
            ' touched.
            If Y2 > m_ClipArea.Down Then
                y2Clip = m_ClipArea.Down
            Else
                y2Clip = Y2
            End If


            ' Each row keeps the smallest x seen as its left end and the largest as its right end,
            ' each with the color the edge had there.
            For Y = y1Clip To y2Clip

                If X < ScanGouraud2(Y).X1 Then
                    ' x is rounded to the nearest pixel only when stored; the running value stays
                    ' fractional so rounding errors do not build up along the edge.
                    ScanGouraud2(Y).X1 = CInt(X)

                    ScanGouraud2(Y).CR1 = cR
                    ScanGouraud2(Y).CG1 = cG
                    ScanGouraud2(Y).CB1 = cB
                End If

                If X > ScanGouraud2(Y).X2 Then
                    ScanGouraud2(Y).X2 = CInt(X)

                    ScanGouraud2(Y).CR2 = cR
                    ScanGouraud2(Y).CG2 = cG
                    ScanGouraud2(Y).CB2 = cB
                End If
                ' Steps to the next row's x and color.
                X = X + lY
                cR = cR + dClR
                cG = cG + dClG
                cB = cB + dClB

            Next Y
        End Sub

#End Region ' Gouraud2

#End Region '"Renderer - Gouraud2 "


    End Class

End Namespace
