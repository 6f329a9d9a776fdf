' Supplies a triangle mesh's geometry queries, ray-tracing precalculation, undo hooks and XML
' serialization. FinishCompute trims the growable vertex, polygon, normal and quad arrays to their
' final counts and builds normals. Precalc later reads those arrays. It first picks up any
' displacement map from the instance material, then rebuilds plane equations and padded
' per-polygon boxes, plus an octree or a KD tree, when the structure choice or the ray-tracing
' parameters change. Per-polygon boxes come from getPolyBBox, which widens each triangle by the
' displacement range when a map is active, so the trees and the instance's transformed bounds
' enclose displaced surfaces. XML output writes the vertex, normal, UV and triangle arrays plus
' mesh groups, but only for Mesh itself and not for subclasses.
Option Compare Text

Imports BELSAZO.Camera.Optics.BaseOptics
Imports BELSAZO.Element
Imports BELSAZO.Instance
Imports BELSAZO.Map
Imports BELSAZO.Object
Imports BELSAZO.Ray
Imports BELSAZO.Shape.Surface
Imports BELSAZO.Shape.Precalc
Imports BELSAZO.Undo
Imports BELSAZO.Octree
Imports BELSAZO.Light
Imports BELSAZO.Material
Imports BELSAZO.Object.BaseObject
Imports BELSAZO.Camera
Imports System.Runtime.InteropServices


Namespace Shape

    Partial Public Class Mesh
        Inherits BaseShape
        Implements IParentPrimitive
        Implements Undo.IUndo(Of UndoAction)
        Implements IMeshAttributes


        ''' <summary>
        ''' Builds two unit tangent directions for a triangle from its own edges: U points from
        ''' vertex B to vertex A, and V points from vertex B to vertex C. Example: A(2,0,0),
        ''' B(0,0,0), C(0,3,0) gives U=(1,0,0) and V=(0,1,0). If the triangle is the second half
        ''' (IPB) of a quad, both become (-1,0,0) and (0,-1,0).
        ''' </summary>
        Public Sub GetUVPolygon(ByVal PolyIndex As Integer, ByRef U As Point3D, ByRef V As Point3D)
            Dim Ux As Single
            Dim Uy As Single
            Dim Uz As Single
            Dim Vx As Single
            Dim Vy As Single
            Dim Vz As Single
            Dim i0, i1, i2 As Integer
            Dim TestFlip As Boolean = False

            'TEST INVERTIRE ASSE U
            For i As Integer = 0 To m_N3DPolyQuadratics.Length - 1
                ' A linear search over all quads, stopping at the first one that names this
                ' polygon. If it is the quad's first triangle (IPA) there is no flip, and if it is
                ' the second (IPB) the directions are negated. A polygon in no quad is never
                ' flipped.
                If PolyIndex = m_N3DPolyQuadratics(i).IPA Then
                    Exit For
                End If
                If PolyIndex = m_N3DPolyQuadratics(i).IPB Then
                    TestFlip = True
                    Exit For
                End If
            Next

            i0 = m_N3DPoligons(PolyIndex).IVA
            i1 = m_N3DPoligons(PolyIndex).IVB
            i2 = m_N3DPoligons(PolyIndex).IVC

            ' Differences are taken in Single before normalizing, so a degenerate triangle with
            ' coincident vertices gives a zero vector to Normalize.
            Ux = m_N3DVerticesNative(i0).X - m_N3DVerticesNative(i1).X
            Uy = m_N3DVerticesNative(i0).Y - m_N3DVerticesNative(i1).Y
            Uz = m_N3DVerticesNative(i0).Z - m_N3DVerticesNative(i1).Z

            Vx = m_N3DVerticesNative(i2).X - m_N3DVerticesNative(i1).X
            Vy = m_N3DVerticesNative(i2).Y - m_N3DVerticesNative(i1).Y
            Vz = m_N3DVerticesNative(i2).Z - m_N3DVerticesNative(i1).Z


            U = New Point3D(Ux, Uy, Uz)
            U.Normalize()
            V = New Point3D(Vx, Vy, Vz)
            V.Normalize()


            If TestFlip Then
                U = -U
                V = -V
            End If
        End Sub



        ''' <summary>
        ''' Runs its body once per mesh, guarded by m_bFinishComputed. The counts are last indices
        ''' rather than lengths, so ReDim Preserve to a count leaves count+1 elements.
        ''' </summary>
        Public Overrides Sub FinishCompute()
            If Not Me.m_bFinishComputed Then
                m_bFinishComputed = True

                ' With no vertices or no polygons (the counts are last indices, -1 when empty) the
                ' native bounds go back to the default box. The arrays are still trimmed below.
                If m_VerticesCount < 0 Or m_PoligonCount < 0 Then
                    m_BoundNative = BoundingBox.Default
                End If

                ' Trims each buffer to its final size. Quads use the Poly4 count and per-triangle
                ' normals use the polygon count, so each array has its own length.
                ReDim Preserve m_N3DVerticesNative(m_VerticesCount)
                ReDim Preserve m_Poly3EdgeUsed(m_Poly3EdgeCount)
                ReDim Preserve m_N3DPoligons(m_PoligonCount)
                ReDim Preserve m_N3DNormalsNative(m_PoligonCount)
                ReDim Preserve m_N3DPolyQuadratics(m_Poly4EdgeCount)
                ' Smooth normals are three per polygon in three consecutive blocks: first vertex
                ' at Index, second at PolyCount+1+Index, third at 2*(PolyCount+1)+Index. With 4
                ' polygons (count 3) the array has 12 entries and polygon 2 uses 2, 6 and 10.
                ' Plain ReDim discards any previous contents.
                ReDim m_N3DNormalsSmoothNative((m_PoligonCount + 1) * 3 - 1)
                FacetNormals()

                ' The simplified shape is kept at the same size as the final native bounds.
                If Not m_SemplifyShape Is Nothing Then
                    m_SemplifyShape.Resize(m_BoundNative.Size)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Scales every native vertex per axis so the native bounds reach the requested size.
        ''' Example: bounds size (2,4,1) and new size (4,4,1) give scale (2,1,1), which doubles only
        ''' X. When the scale is exactly One, nothing changes and no update event fires.
        ''' </summary>
        Public Sub Resize(v_newSize As Point3D)

            Dim scale As Point3D = New Point3D(CSng(v_newSize.X / Me.m_BoundNative.Size.X), CSng(v_newSize.Y / Me.m_BoundNative.Size.Y), CSng(v_newSize.Z / Me.m_BoundNative.Size.Z))
            If Not scale = Point3D.One Then
                For i As Integer = 0 To m_N3DVerticesNative.Count - 1
                    m_N3DVerticesNative(i).SimpleMultiply(scale)
                Next
                ' The bounding box is scaled by the same factors instead of being rebuilt from the
                ' vertices, so the two stay in step.
                Me.m_BoundNative.Scale(scale)
                Me.Fire_UpdateEvent()
            End If
        End Sub
        ''' <summary>
        ''' Gets shapes's polygons
        ''' In Cube is 6 faces (2 triangels)
        ''' </summary>
        Public Function GetPoligons() As Poly3Edge()
            ' Hands back the live triangle array itself, the same reference that GetArrayPoly3Edge
            ' returns.
            Return m_N3DPoligons
        End Function

        ''' <summary>
        ''' Gets the array containing all the native vertices.
        ''' Works only in Primitive FrameWork
        ''' </summary>
        ''' <returns>The array containing all the vertices</returns>
        ''' <remarks>
        ''' Only working or Compiled Mesh Primitives
        ''' Warning, do not modify the values of the returned array, 
        ''' this will modify the values of the shape itself and may lead to unexpected results. 
        ''' Instead, make a deep copy of the array and modify it.
        ''' </remarks>
        Public Overridable Function GetArrayVerticesNative() As Point3D()
            Return m_N3DVerticesNative
        End Function
        ''' <summary>
        ''' Gets the array containing all the poly3 edge values.
        ''' Works only in Primitive FrameWork
        ''' </summary>
        ''' <remarks>
        ''' Warning, do not modify the values of the returned array, 
        ''' this will modify the values of the shape itself and may lead to unexpected results. 
        ''' Instead, make a deep copy of the array and modify it.
        ''' just for sorting arrange
        ''' </remarks>
        Friend Overridable Function GetArrayPoly3Edge() As Poly3Edge()
            Return m_N3DPoligons
        End Function
        ''' <summary>
        ''' Gets the array containing all the poly4 edge values.
        ''' Works only in Primitive FrameWork
        ''' </summary>
        ''' <remarks>
        ''' Warning, do not modify the values of the returned array, 
        ''' this will modify the values of the shape itself and may lead to unexpected results. 
        ''' Instead, make a deep copy of the array and modify it.
        ''' just for sorting arrange
        ''' </remarks>
        Friend Function GetArrayPoly4Edge() As Poly4Edge()
            Return m_N3DPolyQuadratics
        End Function
        ''' <summary>
        ''' Gets the array containing all the Poly3EdgeUsed values.
        ''' Works only in Primitive FrameWork
        ''' </summary>
        ''' <remarks>
        ''' Warning, do not modify the values of the returned array, 
        ''' this will modify the values of the shape itself and may lead to unexpected results. 
        ''' Instead, make a deep copy of the array and modify it.
        ''' just for sorting arrange
        ''' </remarks>
        Friend Function GetArrayPoly3EdgeUsed() As Integer()
            Return m_Poly3EdgeUsed
        End Function
        ''' <summary>
        ''' Returns the live per-triangle normal array, which FinishCompute sizes to one entry per
        ''' polygon.
        ''' </summary>
        Public Function GetArrayNormalsNative() As Point3D()
            Return m_N3DNormalsNative
        End Function
        ''' <summary>
        ''' Gets the array containing all the poly smooth edge values.
        ''' Works only in Primitive FrameWork
        ''' </summary>
        ''' <remarks>
        ''' Warning, do not modify the values of the returned array, 
        ''' this will modify the values of the shape itself and may lead to unexpected results. 
        ''' Instead, make a deep copy of the array and modify it.
        ''' just for sorting arrange
        ''' </remarks>
        Friend Function GetArrayNormalsSmoothNative() As Point3D()
            Return m_N3DNormalsSmoothNative
        End Function


        ''' <summary>
        ''' Keeps a simplified shape only for meshes above the polygon threshold. The comparison
        ''' uses the last-index count, so with a threshold of 1000 a mesh needs at least 1002
        ''' triangles. Below it, an existing simplified shape is disposed and cleared, so calling
        ''' this again after edits keeps it consistent.
        ''' </summary>
        Private Sub CheckSimplifyShape()
            If m_PoligonCount > m_MinPolyForSemplify Then
                If m_SemplifyShape Is Nothing Then
                    m_SemplifyShape = getSemplifyShape()
                End If
            Else
                If Not m_SemplifyShape Is Nothing Then
                    m_SemplifyShape.Dispose()
                    m_SemplifyShape = Nothing
                End If
            End If
        End Sub

        Public Function GetArrayTextureCoords() As PointF2D()
            Return m_N3DTextureCoords
        End Function
        Public Function GetArrayPolyTextCoords() As PolyTextCoord()
            Return m_PolyTextCoords
        End Function

        ''' <summary>
        ''' True only for strict subclasses of Mesh. The schema methods use it so that derived
        ''' shapes skip writing and reading the raw mesh arrays and groups.
        ''' </summary>
        Private Function is_mesh_inherited() As Boolean
            Return Me.GetType().IsSubclassOf(GetType(Mesh))
        End Function

        Public Overrides ReadOnly Property Material(intersect As IntersectionPoint) As BaseMaterial
            Get
            ' Resolves the material of the hit triangle from its group number. Numbers from 1 to
            ' the group count select a group, and anything else falls back to the instance
            ' material. Example: a triangle with Group 0 always uses the instance material.
            Dim l_val As BaseMaterial
            If m_colGroup.Count > 0 Then
                Dim c As Integer = m_N3DPoligons(intersect.SubIndex).Group
                If c > m_colGroup.Count Or c < 1 Then
                    l_val = intersect.Instance.Material
                Else
                    Dim group = CType(m_colGroup(c), MeshGroup)
                    ' A group without its own material also defers to the instance, so groups only
                    ' override when a material is set.
                    If group.Material Is Nothing Then
                        l_val = intersect.Instance.Material
                    Else
                        l_val = group.Material
                    End If
                End If
            Else
                l_val = intersect.Instance.Material
            End If

            Return l_val
            End Get
        End Property

        ''' <summary>
        ''' Same group-number range rule as the Material property, but it returns Nothing instead of
        ''' falling back.
        ''' </summary>
        Public Function getGroupByPolyIndex(ByVal PolyIndex As Integer) As MeshGroup
            Dim c As Integer = m_N3DPoligons(PolyIndex).Group
            If c > m_colGroup.Count Or c < 1 Then
                Return Nothing
            Else
                Return CType(m_colGroup(c), MeshGroup)
            End If
        End Function

        ''' <summary>
        ''' Starts from BoundingBox.Default and lets the displacement helper add points. If the box
        ''' is still Default afterwards, no map was active, and the triangle's three vertices define
        ''' the box.
        ''' </summary>
        Public Overridable Function getPolyBBox(ByVal Index As Int32) As BoundingBox
            Dim bboxDisp As BoundingBox = BoundingBox.Default

            getPolyBBoxPrivate(Index, bboxDisp)

            If bboxDisp = BoundingBox.Default Then
                bboxDisp.AddPoint(Me.m_N3DVerticesNative(Me.m_N3DPoligons(Index).IVA))
                bboxDisp.AddPoint(Me.m_N3DVerticesNative(Me.m_N3DPoligons(Index).IVB))
                bboxDisp.AddPoint(Me.m_N3DVerticesNative(Me.m_N3DPoligons(Index).IVC))
            End If

            Return bboxDisp
        End Function

        ''' <summary>
        ''' Encloses the volume that displacement can sweep. Each edge contributes its two endpoints
        ''' moved along their negated smooth normals by both the minimum and maximum displacement,
        ''' which gives four points per edge and twelve in all. Only runs when a displacement map
        ''' was set by PrecalcPrivate.
        ''' </summary>
        Private Sub getPolyBBoxPrivate(ByVal Index As Int32, ByRef bbox As BoundingBox)
            If Not m_DisplacementMap Is Nothing Then

                ' These indices follow the three-block smooth-normal layout set up in
                ' FinishCompute.
                Dim NIndexSmoothB As Int32 = m_PoligonCount + 1 + Index
                Dim NIndexSmoothC As Int32 = 2 * (m_PoligonCount + 1) + Index

                Dim N0 As Point3D = Me.m_N3DVerticesNative(Me.m_N3DPoligons(Index).IVA)
                Dim N1 As Point3D = Me.m_N3DVerticesNative(Me.m_N3DPoligons(Index).IVB)
                Dim N2 As Point3D = Me.m_N3DVerticesNative(Me.m_N3DPoligons(Index).IVC)

                Dim DirA As Point3D = m_N3DNormalsSmoothNative(Index).NormalizeFun
                Dim DirB As Point3D = m_N3DNormalsSmoothNative(NIndexSmoothB).NormalizeFun
                Dim DirC As Point3D = m_N3DNormalsSmoothNative(NIndexSmoothC).NormalizeFun

                DirA = -DirA
                DirB = -DirB
                DirC = -DirC

                ' The map's limits are clamped to [-1, 1] before scaling. Example: offset 0.1,
                ' scale 2, Max 1.5 and Min -0.5 give max = 0.1 + 1*2 = 2.1 and min = 0.1 - 0.5*2 =
                ' -0.9.
                Dim max As Single = m_DisplacementOffset + Math.Min(m_DisplacementMax, 1.0F) * m_DisplacementScale
                Dim min As Single = m_DisplacementOffset + Math.Max(m_DisplacementMin, -1.0F) * m_DisplacementScale

                ' Edge A to B. The next two groups cover B to C and C to A, so each vertex is
                ' added twice with its own normal.
                Dim N0_1 As Point3D = N0 + min * DirA
                Dim N1_1 As Point3D = N1 + min * DirB
                Dim N2_1 As Point3D = N0 + max * DirA
                Dim N3_1 As Point3D = N1 + max * DirB

                bbox.AddPoint(N0_1)
                bbox.AddPoint(N1_1)
                bbox.AddPoint(N2_1)
                bbox.AddPoint(N3_1)

                N0_1 = N1 + min * DirB
                N1_1 = N2 + min * DirC
                N2_1 = N1 + max * DirB
                N3_1 = N2 + max * DirC

                bbox.AddPoint(N0_1)
                bbox.AddPoint(N1_1)
                bbox.AddPoint(N2_1)
                bbox.AddPoint(N3_1)

                N0_1 = N2 + min * DirC
                N1_1 = N0 + min * DirA
                N2_1 = N2 + max * DirC
                N3_1 = N0 + max * DirA

                bbox.AddPoint(N0_1)
                bbox.AddPoint(N1_1)
                bbox.AddPoint(N2_1)
                bbox.AddPoint(N3_1)

            End If
        End Sub


#Region "Precalc"
        ''' <summary>
        ''' Only Mesh shapes are accepted. Any failure, including the type check's own exception, is
        ''' rethrown wrapped in the project's Exception type.
        ''' </summary>
        Public Overrides Function GetPrecalcInstance(ByVal v_Instance As Instance.BaseInstance, ByVal v_Shape As BaseShape) As Precalc.BasePrecalc
            Try
                If Not TypeOf v_Shape Is Mesh Then
                    Throw New System.Exception("Shape must be of Mesh type!")
                End If
                Return New Shape.Precalc.Mesh(v_Instance, CType(v_Shape, Mesh))
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function

        ''' <summary>
        ''' The ray-tracing parameters from the last rebuild, compared on each Precalc call to
        ''' decide whether the acceleration data is stale.
        ''' </summary>
        Private cd As Scene.RT_Parameters
        Public Overridable Sub Precalc(ByVal RTParameters As Scene.RT_Parameters, ByVal CurrentInstance As Instance.BaseInstance)
            If cd Is Nothing Then
                cd = New Scene.RT_Parameters(RTParameters.Scene)
            End If

            m_iTestIntPoint = -1

            ' Must run before the tree choice below, because it sets m_CanUseKDTree, which is true
            ' only when no displacement map applies.
            PrecalcPrivate(RTParameters, CurrentInstance)

            'TEST PER FORZARE L'OCTREE O KD O NULLA
            If RTParameters.Octree And Not (RTParameters.Kdtree And (m_CanUseKDTree Or RTParameters.DisplacementKDTree)) Then
                ' The octree is chosen when octrees are enabled and the KD-tree condition fails.
                ' Switching structures forces a rebuild, and when neither condition holds the
                ' previous choice stays.
                If Not m_OcTreePrecalc Then
                    m_bRefreshPrecalc = True
                    m_OcTreePrecalc = True
                    m_KDTreePrecalc = False
                End If
            End If
            ' The KD tree wins when it is enabled and either there is no displacement or
            ' displacement KD trees are allowed.
            If RTParameters.Kdtree And (m_CanUseKDTree Or RTParameters.DisplacementKDTree) Then
                If Not m_KDTreePrecalc Then
                    m_bRefreshPrecalc = True
                    m_OcTreePrecalc = False
                    m_KDTreePrecalc = True
                End If
            End If

            ' Rebuilds when a refresh was requested or the parameters differ from the cached ones.
            If Not (Not m_bRefreshPrecalc And cd.Equals(RTParameters)) Then

                cd = New Scene.RT_Parameters(RTParameters)

                If m_OcTreePrecalc Then
                    CreateOctree(RTParameters)
                End If

                ' PrecalcArray must run before CreateKDTree, because the KD tree is built from the
                ' m_BoundingPoligons array that it fills. The octree computes its own boxes and
                ' does not depend on it.
                PrecalcArray()

                If m_KDTreePrecalc Then
                    CreateKDTree(RTParameters)
                End If

                cd = New Scene.RT_Parameters(RTParameters)
                m_bRefreshPrecalc = False
            End If
        End Sub


        ''' <summary>
        ''' Gives the KD tree an identity primitive list 0..n-1, so tree leaves refer to triangles
        ''' by their index in m_N3DPoligons. Any previous tree is disposed before it is replaced.
        ''' </summary>
        Private Sub CreateKDTree(ByVal RTParameters As Scene.RT_Parameters)
            Dim PrimList(m_N3DPoligons.Length - 1) As Int32
            For vN As Int32 = 0 To m_N3DPoligons.Length - 1
                PrimList(vN) = vN
            Next

            m_Primitives = PrimList

            Dim base_maxPrims As Int32 = 80
            Dim base_maxDepth As Int32 = 1
            Dim base_emptyBonus As Single = 0.5F
            Dim Min_Primitive As Integer = 1
            Dim DisplacementDepth As Integer = -1

            'Destroy previous tree if present
            If Not cc Is Nothing Then
                cc.Dispose()
            End If
            ' Builds the tree with fixed settings: 80 primitives per node, depth 1, empty bonus
            ' 0.5, at least 1 primitive and displacement depth -1.
            cc = New KDTree.KdTreeAccel(Me, Me.m_BoundingPoligons, base_maxPrims, base_maxDepth, base_emptyBonus, Min_Primitive, DisplacementDepth)

            cc.use_t = RTParameters.use_t


        End Sub

#Region "Displacement"

        ''' <summary>
        ''' Clears and re-resolves the displacement map on every call, so removing the map from the
        ''' material takes effect on the next Precalc. Only Surface and NewMaterial materials are
        ''' checked, and only with positive intensity.
        ''' </summary>
        Private Sub PrecalcPrivate(ByVal RTParameters As Scene.RT_Parameters, ByVal CurrentInstance As Instance.BaseInstance)
            m_DisplacementMap = Nothing

            If Not CurrentInstance.Material Is Nothing Then
                If TypeOf CurrentInstance.Material Is Material.Surface Then
                    Dim surf As Material.Surface = CType(CurrentInstance.Material, Material.Surface)
                    If surf.DisplacementMap.Intensity > 0 Then
                        Me.m_DisplacementMap = surf.DisplacementMap
                    End If
                ElseIf TypeOf CurrentInstance.Material Is Material.NewMaterial Then
                    Dim mat As Material.NewMaterial = CType(CurrentInstance.Material, Material.NewMaterial)
                    If mat.DisplacementMap.Intensity > 0 Then
                        Me.m_DisplacementMap = mat.DisplacementMap
                    End If
                End If


                If Not Me.m_DisplacementMap Is Nothing Then
                    Me.m_DisplacementSubdivLevels = Me.m_DisplacementMap.Subdivision
                    Me.m_DisplacementOffset = Me.m_DisplacementMap.Offset
                    Me.m_DisplacementScale = Me.m_DisplacementMap.Intensity
                    Me.m_DisplacementMax = Me.m_DisplacementMap.Max
                    Me.m_DisplacementMin = Me.m_DisplacementMap.Min
                    Me.m_TestNewNormal = Me.m_DisplacementMap.TestNewNormal

                    ' Takes the largest transformed axis. With ties it falls to the later
                    ' comparison, for example X = Y = 5 and Z = 3 gives Y = 5.
                    Dim Maxsize As Single
                    If CurrentInstance.TransformedSize.X > CurrentInstance.TransformedSize.Y Then
                        If CurrentInstance.TransformedSize.X > CurrentInstance.TransformedSize.Z Then
                            Maxsize = CurrentInstance.TransformedSize.X
                        Else
                            Maxsize = CurrentInstance.TransformedSize.Z
                        End If
                    Else
                        If CurrentInstance.TransformedSize.Y > CurrentInstance.TransformedSize.Z Then
                            Maxsize = CurrentInstance.TransformedSize.Y
                        Else
                            Maxsize = CurrentInstance.TransformedSize.Z
                        End If
                    End If


                    Dim mat_transf As Matrix4 = CurrentInstance.TransformMatrix
                    Dim BNew As BoundingBox = BoundingBox.Default
                    Dim BNative As BoundingBox = BoundingBox.Default
                    ' Unions every polygon's box, including its displacement shell, in native
                    ' space.
                    For i As Int32 = 0 To m_N3DPoligons.Length - 1
                        BNative += getPolyBBox(i)
                    Next

                    ' All eight corners of the native box are transformed, since a rotation can
                    ' move any corner to an extreme. BNew is then the box around those transformed
                    ' corners.
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMax, BNative.YMax, BNative.ZMax)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMax, BNative.YMax, BNative.ZMin)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMin, BNative.YMax, BNative.ZMin)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMin, BNative.YMax, BNative.ZMax)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMax, BNative.YMin, BNative.ZMax)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMax, BNative.YMin, BNative.ZMin)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMin, BNative.YMin, BNative.ZMin)))
                    BNew.AddPoint(mat_transf.VertexMultiply(New Point3D(BNative.XMin, BNative.YMin, BNative.ZMax)))
                    ' The padding scales with the instance's largest extent, so big instances get
                    ' a proportionally larger margin.
                    BNew.Increment(Maxsize * BoundingBox.IncrementTollerance)

                    CurrentInstance.Set_TransformedBoundBox(BNew)
                End If
            End If

            Me.m_CanUseKDTree = m_DisplacementMap Is Nothing
        End Sub

        Friend Sub RefreshPrecalc()
            m_bRefreshPrecalc = True
        End Sub

        ''' <summary>
        ''' Rebuilds the polygon id list, plane equations and padded boxes for every triangle index
        ''' from 0 to m_PoligonCount. Capacity grows only when too small, so repeated calls reuse
        ''' the list.
        ''' </summary>
        Private Sub PrecalcArray()
            m_PolyListID.Clear()
            If m_PoligonCount + 1 > m_PolyListID.Capacity Then
                m_PolyListID.Capacity = m_PoligonCount + 1
            End If

            ReDim m_PlaneEquations(Me.m_PoligonCount)
            ReDim m_BoundingPoligons(Me.m_PoligonCount)

            Dim index As Int32
            Dim Value_X As Single
            Dim Value_Y As Single
            Dim Value_Z As Single

            ' Coordinates are widened to Double so the products below lose less precision before
            ' being stored as Single.
            Dim x0 As Double, y0 As Double, z0 As Double
            Dim x1 As Double, y1 As Double, z1 As Double
            Dim x2 As Double, y2 As Double, z2 As Double

            Dim _A(2) As Point3D
            For i As Int32 = 0 To Me.m_PoligonCount

                m_PolyListID.Add(i)

                index = Me.m_N3DPoligons(i).IVA
                _A(0) = m_N3DVerticesNative(index)
                x0 = m_N3DVerticesNative(index).X
                y0 = m_N3DVerticesNative(index).Y
                z0 = m_N3DVerticesNative(index).Z

                index = Me.m_N3DPoligons(i).IVB
                _A(1) = m_N3DVerticesNative(index)
                x1 = m_N3DVerticesNative(index).X
                y1 = m_N3DVerticesNative(index).Y
                z1 = m_N3DVerticesNative(index).Z

                index = Me.m_N3DPoligons(i).IVC
                _A(2) = m_N3DVerticesNative(index)
                x2 = m_N3DVerticesNative(index).X
                y2 = m_N3DVerticesNative(index).Y
                z2 = m_N3DVerticesNative(index).Z
                ' A, B and C form the cross product (P1-P0)x(P2-P0) and D makes A*x+B*y+C*z+D zero
                ' at all three vertices. Example: (0,0,0), (1,0,0), (0,1,0) gives A=0, B=0, C=1,
                ' D=0.
                m_PlaneEquations(i).A = (CSng(y0 * (z1 - z2) + y1 * (z2 - z0) + y2 * (z0 - z1)))
                m_PlaneEquations(i).B = (CSng(z0 * (x1 - x2) + z1 * (x2 - x0) + z2 * (x0 - x1)))
                m_PlaneEquations(i).C = (CSng(x0 * (y1 - y2) + x1 * (y2 - y0) + x2 * (y0 - y1)))
                m_PlaneEquations(i).D = (CSng(-x0 * (y1 * z2 - y2 * z1) - x1 * (y2 * z0 - y0 * z2) - x2 * (y0 * z1 - y1 * z0)))

                ' The case code records the dominant axis of the facet normal: 1 for X, 2 for Y, 0
                ' for Z. Ties prefer X, then Y. Example: a normal of (0.2,-0.9,0.3) gives 2.
                Value_X = System.Math.Abs(Me.m_N3DNormalsNative(i).X)
                Value_Y = System.Math.Abs(Me.m_N3DNormalsNative(i).Y)
                Value_Z = System.Math.Abs(Me.m_N3DNormalsNative(i).Z)

                If Value_X >= Value_Y And Value_X >= Value_Z Then
                    m_PlaneEquations(i).ParticularCase = 1
                ElseIf Value_Y >= Value_X And Value_Y >= Value_Z Then
                    m_PlaneEquations(i).ParticularCase = 2
                Else
                    m_PlaneEquations(i).ParticularCase = 0
                End If

                ' Each box is padded by the tolerance percentage before the KD tree uses it.
                m_BoundingPoligons(i) = getPolyBBox(i)
                m_BoundingPoligons(i).IncrementPercentage(BoundingBox.IncrementTollerance)

            Next
        End Sub

        ''' <summary>
        ''' Works in two passes. It first collects every padded polygon box and their union so the
        ''' root can be sized, then adds each polygon with its box and calls Release once all have
        ''' been added.
        ''' </summary>
        Private Sub CreateOctree(ByVal RTParameters As Scene.RT_Parameters)
            Dim v_Bbox As BoundingBox = BoundingBox.Default
            If Not m_OcTree Is Nothing Then
                m_OcTree.Dispose()
            End If
            m_OcTree = New OctreeMesh()

            m_OcTree.MaxDepth = RTParameters.Octree_Mesh_Depth
            m_OcTree.MinFindElements = RTParameters.Octree_Mesh_MinFoundElements
            m_OcTree.OctreeR = RTParameters.Octree_Mesh_OctreeR

            Dim PolyBox As BoundingBox
            Dim BoxList(Me.m_N3DPoligons.Length - 1) As BoundingBox
            For i As Int32 = 0 To Me.m_N3DPoligons.Length - 1
                PolyBox = Me.getPolyBBox(i)
                PolyBox.IncrementPercentage(BoundingBox.IncrementTollerance)
                BoxList(i) = PolyBox
                Dim PMax As New Point3D(PolyBox.XMax, PolyBox.YMax, PolyBox.ZMax)
                Dim Pmin As New Point3D(PolyBox.XMin, PolyBox.YMin, PolyBox.ZMin)
                v_Bbox.AddPoint(PMax)
                v_Bbox.AddPoint(Pmin)

            Next
            ' The root gets the same percentage padding again on top of the padded polygon boxes.
            v_Bbox.IncrementPercentage(BoundingBox.IncrementTollerance)
            m_OcTree.ResetRoot(v_Bbox)

            For i As Int32 = 0 To Me.m_N3DPoligons.Length - 1
                m_OcTree.Add(i, BoxList(i))
            Next

            m_OcTree.Release()
        End Sub

#End Region

#End Region

#Region "Undo"

        ''' <summary>
        ''' Forwards to the base implementation and exposes it through IUndo(Of UndoAction) with the
        ''' typed action.
        ''' </summary>
        Public Overloads Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
            Return MyBase.PushActionStart(v_UndoAction)
        End Function

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Dim l_action As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)
            Select Case l_action
                Case Else
            End Select
        End Sub

        Protected Overrides Function PushUndo(v_UndoAction As [Enum]) As Undo.UndoValue
            ' Records the action's enum type together with its value so it can be cast back to
            ' UndoAction when popped.
            Dim l_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            Dim l_action As UndoAction = CType(v_UndoAction, UndoAction)
            Return l_UndoValue
        End Function

        Protected Overrides Function PushUndo(v_UndoAction As [Enum], v_Key As String) As Undo.UndoValue
            Dim l_UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            ' The keyed overload additionally stores the key on the undo value.
            l_UndoValue.Key = v_Key
            Dim l_action As UndoAction = CType(v_UndoAction, UndoAction)
            Select Case l_action
                Case Else
            End Select
            Return l_UndoValue
        End Function

#End Region

#Region "Schema"

        ''' <summary>
        ''' Registers four Mesh schema versions, newest first, each with its own inner schemas. Only
        ''' 1.3 adds the Maps schema and uses BaseShape 1.1 with the "sh" prefix, while 1.2 and
        ''' older use BaseShape 1.0.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim schema As XML.SchemaType

            schema = New XML.SchemaType("BELSAZO.Shape.Mesh", "Schemas/BELSAZO.Shape.Mesh.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3F, "")
            schema.InnerSchemas = New List(Of XML.SchemaType)
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "sh"))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            Schemas.Add(schema)

            schema = New XML.SchemaType("BELSAZO.Shape.Mesh", "Schemas/BELSAZO.Shape.Mesh.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2F, "")
            schema.InnerSchemas = New List(Of XML.SchemaType)
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(schema)

            schema = New XML.SchemaType("BELSAZO.Shape.Mesh", "Schemas/BELSAZO.Shape.Mesh.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "")
            schema.InnerSchemas = New List(Of XML.SchemaType)
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(schema)

            schema = New XML.SchemaType("BELSAZO.Shape.Mesh", "Schemas/BELSAZO.Shape.Mesh.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")
            schema.InnerSchemas = New List(Of XML.SchemaType)
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(schema)
        End Sub

        Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
            ' The instance's hash code string is the visit key, so a shape already collected is
            ' not walked twice.
            If v_colClass.Contains(CStr(GetHashCode())) Then Return
            MyBase.GetClasses(v_colClass)

            ' Only a plain Mesh contributes its groups' classes, which matches the group writing
            ' and reading below.
            If Not is_mesh_inherited() Then
                Dim node As MeshGroup
                For Each node In m_colGroup
                    node.GetClasses(v_colClass)
                Next
            End If

        End Sub
        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXml_NextSibling(writer)

            If Not is_mesh_inherited() Then
                ' Writes the groups element in the Mesh namespace with an XML Schema instance type
                ' attribute, and declares the msgp prefix for the group entries that m_colGroup
                ' writes.
                writer.WriteStartElement("groups", "BELSAZO.Shape.Mesh")
                writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "nt:groups")
                writer.WriteAttributeString("xmlns", "msgp", Nothing, "BELSAZO.Shape.MeshGroup")
                m_colGroup.WriteXml(writer)
                writer.WriteEndElement()
            End If
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            If Not is_mesh_inherited() Then
                Dim str As String
                Dim att As XML.Attribute

                ' Each array becomes one space-separated attribute built from the elements'
                ' ToString. An empty array yields an empty attribute value.
                str = String.Join(" ", Array.ConvertAll(Of Point3D, String)(m_N3DVerticesNative, Function(ByVal x As Point3D) x.ToString))
                att = New XML.Attribute("vertices", str)
                Attributes.Add(att)

                ' This writes the smooth-normal array, three entries per triangle, not the
                ' per-triangle facet normals.
                str = String.Join(" ", Array.ConvertAll(Of Point3D, String)(m_N3DNormalsSmoothNative, Function(ByVal x As Point3D) x.ToString))
                att = New XML.Attribute("normals", str)
                Attributes.Add(att)

                str = String.Join(" ", Array.ConvertAll(Of PointF2D, String)(m_N3DTextureCoords, Function(ByVal x As PointF2D) x.ToString))
                att = New XML.Attribute("uvcoordinates", str)
                Attributes.Add(att)

                str = String.Join(" ", Array.ConvertAll(Of Poly3Edge, String)(m_N3DPoligons, Function(ByVal x As Poly3Edge) x.ToString))
                att = New XML.Attribute("triangles", str)
                Attributes.Add(att)

                str = String.Join(" ", Array.ConvertAll(Of PolyTextCoord, String)(m_PolyTextCoords, Function(ByVal x As PolyTextCoord) x.ToString))
                att = New XML.Attribute("texels", str)
                Attributes.Add(att)
            End If
        End Sub

        Public Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
            ' The base call always receives False, while each group is passed True.
            MyBase.GetNodes(NodeList, False)

            If Not is_mesh_inherited() Then
                For Each node As MeshGroup In m_colGroup
                    node.GetNodes(NodeList, True)
                Next
            End If
        End Sub

        Protected Overrides Sub ReadXml_NextSibling(LocalName As String, reader As System.Xml.XmlReader)
            MyBase.ReadXml_NextSibling(LocalName, reader)

            ' Only a plain Mesh reads a groups element, using a subtree reader so the group
            ' parsing cannot move past that element.
            If Not is_mesh_inherited() Then
                If LocalName = "groups" Then
                    m_colGroup.ReadXml(reader.ReadSubtree)
                End If
            End If
        End Sub


#End Region

    End Class

End Namespace
