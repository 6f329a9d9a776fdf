' Editing actions, whole-mesh construction and wireframe output for a mesh made of triangles and
' quads. Geometry is kept as native (untransformed) vertices, one facet normal per triangle and
' three per-corner smooth normals per triangle, and every count field holds the last valid index,
' so -1 means empty. BuildFromMesh, BuildFromArrays and Concat rewrite these arrays and counts
' together and then fire the update event. WireFrame first stores the camera, the transform
' matrices and the camera flags in fields. Then, for each used triangle and each quad, it runs a
' visibility test and projects the polygons that pass into a GraphicsPath, sharing fixed transform
' and projection buffers whose cached polygon index is m_P3Transformed or m_P4Transformed.
#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Windows.Forms


Imports BELSAZO.Layout
Imports BELSAZO.Instance
Imports BELSAZO.Scene
Imports BELSAZO.Texture
Imports BELSAZO.Shape.Primitive
Imports BELSAZO.Exception
Imports BELSAZO.Material
Imports BELSAZO.Node
Imports BELSAZO.Element

#End Region

Namespace Shape

Partial Public Class Mesh
    Inherits BaseShape
    Implements IParentPrimitive
    Implements IMeshAttributes
    Implements Undo.IUndo(Of UndoAction)

#Region "Variables"

#End Region

#Region "Actions"

    ''' <summary>
    ''' Copies each triangle's facet normal into all three of its corner slots, which gives flat
    ''' shading. Smooth normals are stored in three blocks of m_PoligonCount + 1 entries (corner A,
    ''' then B, then C), so corner i of triangle p is at i * (m_PoligonCount + 1) + p. The guard
    ''' returns when either count is -1, meaning an empty mesh.
    ''' </summary>
    <CanExecAction("Facet Normals", "")>
    Public Sub FacetNormals()
        If m_PoligonCount < 0 Or m_VerticesCount < 0 Then Exit Sub
        FinishCompute()
        Dim i As Integer
        For iPoly As Integer = 0 To m_N3DPoligons.Length - 1

            For i = 0 To 2
                ' With 4 triangles (m_PoligonCount = 3), triangle 2 writes slots 2, 6 and 10.
                m_N3DNormalsSmoothNative(i * (m_PoligonCount + 1) + iPoly) = m_N3DNormalsNative(iPoly)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the three corner normals of one triangle into the A, B and C blocks of the
    ''' smooth-normal array; iPoly must be between 0 and m_PoligonCount.
    ''' </summary>
    Public Sub SetSmoothPoligonNormals(ByVal iPoly As Integer, ByVal NA As Point3D, ByVal NB As Point3D, ByVal NC As Point3D)

        m_N3DNormalsSmoothNative(iPoly) = NA
        m_N3DNormalsSmoothNative(m_PoligonCount + 1 + iPoly) = NB
        m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + iPoly) = NC

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Moves the mesh in native space. Normals are left alone because a translation does not change
    ''' directions; the native bound is shifted with the vertices so it stays in step without a
    ''' rescan.
    ''' </summary>
    Public Overrides Sub Translate(ByVal ShiftValue As Point3D)

        For i As Integer = 0 To m_N3DVerticesNative.Length - 1
            m_N3DVerticesNative(i) += ShiftValue
        Next

        m_BoundNative.Translate(ShiftValue)
        Fire_UpdateEvent()

    End Sub

    ''' <summary>
    ''' Scales every vertex component-wise and scales the bound to match; normals are not touched.
    ''' The guard multiplies the smallest absolute bound coordinate by the smallest scale component
    ''' and throws ApproximationException below 0.001. For example, a box whose smallest
    ''' |coordinate| is 0.5 with scale (0.001, 2, 2) gives 0.0005 and throws, and a box with any
    ''' bound coordinate at 0 gives 0 and also throws.
    ''' </summary>
    Public Sub Scale(ByVal ScaleValue As Point3D)

        If Math.Min(MIN3(Math.Abs(m_BoundNative.XMin), Math.Abs(m_BoundNative.YMin), Math.Abs(m_BoundNative.ZMin)), MIN3(Math.Abs(m_BoundNative.XMax), Math.Abs(m_BoundNative.YMax), Math.Abs(m_BoundNative.ZMax))) * ScaleValue.Min() < 0.001 Then Throw New ApproximationException

        For i As Integer = 0 To m_N3DVerticesNative.Length - 1
            m_N3DVerticesNative(i).SimpleMultiply(ScaleValue)
        Next

        m_BoundNative.Scale(ScaleValue)
        Fire_UpdateEvent()

    End Sub

    ''' <summary>
    ''' Toggles m_NormalsInverted and flips the facet normal and all three corner normals of every
    ''' triangle. The loop runs to m_PoligonCount inclusive because that field is the last index;
    ''' calling it twice restores the original normals.
    ''' </summary>
    <CanExecAction("Invert Normals", "")>
    Public Sub InvertNormals()

        m_NormalsInverted = Not (m_NormalsInverted)
        Dim i As Integer
        For i = 0 To m_PoligonCount
            m_N3DNormalsNative(i).Invert()
            m_N3DNormalsSmoothNative(i).Invert()
            m_N3DNormalsSmoothNative(m_PoligonCount + 1 + i).Invert()
            m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + i).Invert()
        Next

    End Sub

    ''' <summary>
    ''' Makes this mesh an independent copy of another mesh's triangles, normals and texture data,
    ''' marks every triangle as used in order, and marks the mesh as finish-computed so no later
    ''' recompute is needed.
    ''' </summary>
    Public Sub BuildFromMesh(ByVal v_Mesh As Mesh)

        'chiamo proprio, non alias FinishCompute per essere certo
        'che mi trovo i vertici senza Clipping e Occlusion
        v_Mesh.FinishCompute()

        ' Clone gives this mesh its own arrays, so later edits to either mesh do not touch the
        ' other's arrays.
        m_N3DVerticesNative = DirectCast(v_Mesh.GetArrayVerticesNative.Clone, Point3D())
        m_N3DNormalsNative = DirectCast(v_Mesh.GetArrayNormalsNative.Clone, Point3D())
        m_N3DNormalsSmoothNative = DirectCast(v_Mesh.GetArrayNormalsSmoothNative.Clone, Point3D())
        m_N3DPoligons = DirectCast(v_Mesh.GetArrayPoly3Edge.Clone, Poly3Edge())
        m_N3DTextureCoords = DirectCast(v_Mesh.GetArrayTextureCoords.Clone, PointF2D())
        m_PolyTextCoords = DirectCast(v_Mesh.GetArrayPolyTextCoords.Clone, PolyTextCoord())

        ' Every copied triangle is listed as used, in order: with 3 triangles the used list is (0,
        ' 1, 2) and m_Poly3EdgeCount = 2.
        ReDim m_Poly3EdgeUsed(0 To m_N3DPoligons.Count - 1)
        Dim i As Integer
        For i = 0 To m_N3DPoligons.Count - 1
            m_Poly3EdgeUsed(i) = i
        Next
        m_Poly3EdgeCount = m_Poly3EdgeUsed.Length - 1

        ' ReDim (0) leaves a one-element quad array, so m_Poly4EdgeCount becomes 0 rather than -1.
        ReDim m_N3DPolyQuadratics(0)
        m_Poly4EdgeCount = m_N3DPolyQuadratics.Length - 1
        m_VerticesCount = m_N3DVerticesNative.Length - 1
        m_PoligonCount = m_N3DPoligons.Length - 1
        m_TextureCoordsCount = m_N3DTextureCoords.Count - 1
        m_PolyTextCoordCount = m_PolyTextCoords.Count - 1
        m_bFinishComputed = True

        m_BoundNative = v_Mesh.BoundNative


        Fire_UpdateEvent()

    End Sub

    ''' <summary>
    ''' Finds the mesh behind an instance's shape: the shape itself if it is a Mesh, the
    ''' ShapeScanLine of a Path, or the Mesh of a Nurbs. Returns Nothing for any other shape type.
    ''' </summary>
    Public Shared ReadOnly Property MeshShape(ByVal objInstance As BaseInstance) As Mesh

        Get
            If TypeOf objInstance.Shape Is Mesh Then
                MeshShape = DirectCast(objInstance.Shape, Mesh)
            ElseIf TypeOf objInstance.Shape Is Path AndAlso TypeOf DirectCast(objInstance.Shape, Path).ShapeScanLine Is Mesh Then
                MeshShape = DirectCast(DirectCast(objInstance.Shape, Path).ShapeScanLine, Mesh)
            ElseIf TypeOf objInstance.Shape Is Nurbs AndAlso TypeOf DirectCast(objInstance.Shape, Nurbs).Mesh Is Mesh Then
                MeshShape = DirectCast(objInstance.Shape, Nurbs).Mesh
            Else
                MeshShape = Nothing
            End If
        End Get

    End Property

    ''' <summary>
    ''' Replaces all geometry with copies of the given arrays and sets every count to its array's
    ''' last index. Clone followed by LINQ ToArray yields arrays owned by this mesh, so the caller's
    ''' arrays are never shared even though they are passed ByRef. Texture coordinates are not set
    ''' here. The smooth-normal array must already use the three-block layout for the number of
    ''' triangles passed.
    ''' </summary>
    Public Sub BuildFromArrays(ByRef ArrayVerticesNative() As Point3D, ByRef ArrayPoly3Edge() As Poly3Edge, ByRef ArrayPoly3EdgeUsed() As Integer, ByRef ArrayPoly4Edge() As Poly4Edge, ByRef ArrayNormalsNative() As Point3D, ByRef ArrayNormalsSmoothNative() As Point3D, ByVal v_BoundNative As BoundingBox)

        m_N3DVerticesNative = DirectCast(ArrayVerticesNative.Clone, Point3D()).ToArray
        m_N3DPoligons = DirectCast(ArrayPoly3Edge.Clone, Poly3Edge()).ToArray
        m_Poly3EdgeUsed = DirectCast(ArrayPoly3EdgeUsed.Clone, Integer()).ToArray
        m_N3DPolyQuadratics = DirectCast(ArrayPoly4Edge.Clone, Poly4Edge()).ToArray
        m_N3DNormalsNative = DirectCast(ArrayNormalsNative.Clone, Point3D()).ToArray
        m_N3DNormalsSmoothNative = DirectCast(ArrayNormalsSmoothNative.Clone, Point3D()).ToArray
        m_BoundNative = v_BoundNative
        m_Poly3EdgeCount = m_Poly3EdgeUsed.Length - 1
        m_Poly4EdgeCount = m_N3DPolyQuadratics.Length - 1
        m_VerticesCount = m_N3DVerticesNative.Length - 1
        m_PoligonCount = m_N3DPoligons.Length - 1
        m_bFinishComputed = True
        Fire_UpdateEvent()

    End Sub

    ''' <summary>
    ''' Returns a new mesh holding this mesh's polygons followed by v_Mesh's. Neither source keeps
    ''' the result's arrays, but both are finish-computed first. Indices in the appended part are
    ''' shifted past this mesh's vertices and triangles, and the smooth normals are reinterleaved
    ''' because their block stride depends on the total triangle count.
    ''' </summary>
    Public Function Concat(ByVal v_Mesh As Mesh) As Mesh

        'chiamo proprio, non alias FinishCompute per essere certo
        'che mi trovo i vertici senza Clipping e Occlusion nell Instance.
        v_Mesh.FinishCompute()
        FinishCompute()

        Dim ArrayNormalsNative() As Point3D = v_Mesh.GetArrayNormalsNative
        Dim ArrayNormalsSmoothNative() As Point3D = v_Mesh.GetArrayNormalsSmoothNative
        Dim ArrayPoly3Edge() As Poly3Edge = v_Mesh.GetArrayPoly3Edge
        Dim ArrayPoly3EdgeUsed() As Integer = v_Mesh.GetArrayPoly3EdgeUsed
        Dim ArrayPoly4Edge() As Poly4Edge = v_Mesh.GetArrayPoly4Edge
        Dim ArrayVerticesNative() As Point3D = v_Mesh.GetArrayVerticesNative

        ArrayVerticesNative = DirectCast(m_N3DVerticesNative.Concat(ArrayVerticesNative).ToArray, Point3D())
        ArrayPoly3Edge = DirectCast(m_N3DPoligons.Concat(ArrayPoly3Edge).ToArray, Poly3Edge())
        Dim ArrayPoly3EdgeDimension As Integer = ArrayPoly3Edge.Length


        ' Appended triangles point into the joined vertex array. With this mesh at 8 vertices
        ' (m_VerticesCount = 7), an appended triangle (0, 1, 2) becomes (8, 9, 10).
        For i As Integer = m_PoligonCount + 1 To ArrayPoly3EdgeDimension - 1
            With ArrayPoly3Edge(i)
                .IVA += m_VerticesCount + 1
                .IVB += m_VerticesCount + 1
                .IVC += m_VerticesCount + 1
            End With
        Next
        Dim Poly3EdgeUsedDimension As Integer
        ' The used-triangle list is merged only when v_Mesh has one; its entries are triangle
        ' indices, so they are shifted by this mesh's triangle count.
        If v_Mesh.Poly3EdgeCount >= 0 Then
            ArrayPoly3EdgeUsed = DirectCast(m_Poly3EdgeUsed.Concat(ArrayPoly3EdgeUsed).ToArray, Integer())
            Poly3EdgeUsedDimension = ArrayPoly3EdgeUsed.Length
            For i As Integer = m_Poly3EdgeCount + 1 To Poly3EdgeUsedDimension - 1
                ArrayPoly3EdgeUsed(i) += m_PoligonCount + 1
            Next
        End If

        ArrayPoly4Edge = DirectCast(m_N3DPolyQuadratics.Concat(ArrayPoly4Edge).ToArray, Poly4Edge())
        Dim i4 As Integer = ArrayPoly4Edge.Length
        ' Quads carry four vertex indices and two triangle indices (IPA, IPB) that select facet
        ' normals, so both kinds are shifted, by the vertex count and the triangle count.
        For i As Integer = m_Poly4EdgeCount + 1 To i4 - 1
            With ArrayPoly4Edge(i)
                .IVA += m_VerticesCount + 1
                .IVB += m_VerticesCount + 1
                .IVC += m_VerticesCount + 1
                .IVD += m_VerticesCount + 1
                .IPA += m_PoligonCount + 1
                .IPB += m_PoligonCount + 1
            End With
        Next


        ' Facet normals are indexed by triangle, so a plain append matches the joined triangle
        ' array.
        ArrayNormalsNative = DirectCast(m_N3DNormalsNative.Concat(ArrayNormalsNative).ToArray, Point3D())

        ' SubArray is v_Mesh's triangle count, the block stride of its smooth-normal array, and
        ' NumberOfPoly is the stride of the joined one.
        Dim SubArray As Integer = ArrayPoly3Edge.Length - (m_PoligonCount + 1)
        Dim NumberOfPoly As Integer = ArrayPoly3Edge.Length
        Dim ArrayNormalsSmoothNativeDimension As Integer = NumberOfPoly * 3 - 1
        Dim ArrayNormalsSmoothNativeCurrent(0 To ArrayNormalsSmoothNativeDimension) As Point3D


        Dim i3 As Integer

        For iPoly As Integer = 0 To m_PoligonCount

            For i3 = 0 To 2
                ArrayNormalsSmoothNativeCurrent(i3 * NumberOfPoly + iPoly) = m_N3DNormalsSmoothNative(i3 * (m_PoligonCount + 1) + iPoly)
            Next
        Next
        ' Example: this mesh has 2 triangles and v_Mesh has 3, so NumberOfPoly = 5 and SubArray =
        ' 3. Corner B of v_Mesh's triangle 1 moves from slot 1*3+1 = 4 to slot 1*5+3 = 8.
        For iPoly As Integer = m_PoligonCount + 1 To ArrayPoly3Edge.Length - 1


            For i3 = 0 To 2
                ArrayNormalsSmoothNativeCurrent(i3 * NumberOfPoly + iPoly) = ArrayNormalsSmoothNative(i3 * SubArray + (iPoly - (m_PoligonCount + 1)))
            Next
        Next

        Dim Mesh As New Mesh
        ' The new bound is built with the BoundingBox + operator from both native bounds.
        Mesh.BuildFromArrays(ArrayVerticesNative, ArrayPoly3Edge, ArrayPoly3EdgeUsed, ArrayPoly4Edge, ArrayNormalsNative, ArrayNormalsSmoothNativeCurrent, m_BoundNative + v_Mesh.BoundNative)
        Concat = Mesh

    End Function

    Public Overridable Function getSemplifyShape() As Mesh

        getSemplifyShape = New Cube

    End Function

    Public Overridable Function getSemplifyPolygonCount() As Integer

        getSemplifyPolygonCount = 12

    End Function

    ''' <summary>
    ''' Replaces the instance with a new plain object whose shape is a standalone Mesh copy of this
    ''' shape's geometry, then clears the undo history. Undo pushes are locked so the removal and
    ''' addition are not recorded.
    ''' </summary>
    <CanExecAction("Transform to mesh", "Are you sure to tranform the shape in mesh?" & vbCrLf & "This is irreversible and cleans the undo history!", True)>
    Public Sub TransformInMesh(ByVal v_scene As Scene, ByVal v_instance As BaseInstance)

        Dim lockPushID As Integer = Undo.UndoModule.g_UndoManager.LockPush

        Dim newInstance As New BaseObject
        newInstance.CopyAttributes(v_instance, False)

        ' The scale is read before the old instance is disposed and is applied again after the new
        ' shape is attached.
        Dim savedScale As Point3D = v_instance.Scale

        Dim CustMesh As New Mesh
        ' The copy is made before the old instance is disposed, because this shape belongs to that
        ' instance.
        CustMesh.BuildFromMesh(Me)

        Dim tmpElement As BaseElement = v_instance
        Dim tmpFather As Scene = Nothing

        Dim objTmpObject As BaseInstance
        If TypeOf tmpElement Is BaseInstance Then
            objTmpObject = DirectCast(tmpElement, BaseInstance)
            If Not (objTmpObject.Father Is Nothing) Then
                tmpFather = TryCast(objTmpObject.Father, Scene)
            End If
        End If

        ' The old element is removed from the scene collection that matches its type and from its
        ' father's children, so no reference to it stays before Dispose.
        If TypeOf tmpElement Is BaseObject Then
            v_scene.Objects.Remove(tmpElement.Key)
        ElseIf TypeOf tmpElement Is BaseLight Then
            v_scene.Lights.Remove(tmpElement.Key)
        ElseIf TypeOf tmpElement Is BaseCamera Then
            v_scene.Cameras.Remove(tmpElement.Key)
        End If

        If Not (tmpElement Is Nothing) Then
            If TypeOf tmpElement Is BaseInstance Then

                objTmpObject = DirectCast(tmpElement, BaseInstance)

                If Not (objTmpObject.Father Is Nothing) Then objTmpObject.Father.Children.Remove(objTmpObject.Key)

            End If
            tmpElement.Dispose()
            tmpElement = Nothing
        End If

        v_scene.Objects.Add(CType(newInstance, BaseInstance))


        ' The shape is cleared first, then the new mesh is assigned.
        newInstance.Shape = Nothing
        newInstance.Shape = CustMesh

        newInstance.Scale = savedScale

        Undo.UndoModule.g_UndoManager.UnLockPush(lockPushID)
        Undo.UndoModule.g_UndoManager.Clear()

    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Tags each listed triangle with the group number; every index must be a valid triangle index.
    ''' </summary>
    Friend WriteOnly Property GroupPolyIndices(ByVal GroupIndex As Short) As Integer()

        Set(ByVal value As Integer())
            For Each ind As Integer In value
                m_N3DPoligons(ind).Group = GroupIndex
            Next
        End Set

    End Property

    ''' <summary>
    ''' Stores the given array as is, without a copy, and sets its count to the last index.
    ''' </summary>
    Public WriteOnly Property PolyTextCoords() As PolyTextCoord()

        Set(ByVal value As PolyTextCoord())
            m_PolyTextCoords = value
            m_PolyTextCoordCount = m_PolyTextCoords.Count - 1
        End Set

    End Property
#End Region

    ''' <summary>
    ''' Builds one texture coordinate per native vertex with XYZ2UV, spherical mapping by default,
    ''' replacing any existing coordinates. Because it uses untransformed vertices, the result does
    ''' not depend on the instance's placement.
    ''' </summary>
    Public Sub GenerateUVCoords(Optional ByVal mapping_type As XYZ2UV.MappingEnum = XYZ2UV.MappingEnum.Spherical)

        Dim xyz2uv As New XYZ2UV()
        xyz2uv.MappingType = mapping_type

        Dim renderSession As New RenderSession()

        ReDim m_N3DTextureCoords(0 To m_N3DVerticesNative.Count - 1)
        Dim vertex As Point3D
        For i As Integer = 0 To m_N3DVerticesNative.Count - 1
            vertex = m_N3DVerticesNative(i)
            m_N3DTextureCoords(i) = xyz2uv.Get_EnvironmentTexel(vertex, renderSession)
        Next
        m_TextureCoordsCount = m_N3DTextureCoords.Count - 1

    End Sub

    ''' <summary>
    ''' Adds the outline of every visible triangle and quad to GP. When the viewport uses simplified
    ''' shapes and one exists, the simplified shape draws instead. The fields set here are read by
    ''' the private helpers, and the camera reference is released at the end.
    ''' </summary>
    Public Overloads Overrides Sub WireFrame(ByRef objInstance As BaseInstance, ByRef objCamera As Instance.BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As GraphicsPath = Nothing)

        If objViewPort.UseSemplifyShape AndAlso Not (m_SemplifyShape Is Nothing) Then
            m_SemplifyShape.WireFrame(objInstance, objCamera, objViewPort, GP)
            Exit Sub
        End If

        m_CameraRender = objCamera
        m_TransformMatrix = objInstance.TransformMatrix
        m_NormalTransformMatrix = objInstance.NormalTransformMatrix
        ' The previous pass's pen is disposed before a new one is made in the instance colour, so
        ' only one pen is held at a time.
        If m_WireFramePen IsNot Nothing Then m_WireFramePen.Dispose()
        m_WireFramePen = New Pen(objInstance.Color.ToColor(True))
        m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
        m_Camera_TypeCamera = m_CameraRender.Type

        Dim Poly3Edge As Integer
        Dim Poly3UsedEdge As Integer
        Dim BackfaceCulling As Boolean = True
        ' The 2D bound restarts empty and grows as polygons are projected. The transform caches
        ' are set to -1 so that no polygon counts as already transformed.
        m_Bound2D = BoundingBox.Default
        m_P3Transformed = -1
        m_P4Transformed = -1
        ' Backface culling defaults to on and follows the material only when the instance has one.
        If Not objInstance.Material Is Nothing Then BackfaceCulling = objInstance.Material.BackfaceCulling
        ' Only triangles listed in m_Poly3EdgeUsed are drawn, in list order.
        For Poly3Edge = 0 To m_Poly3EdgeUsed.Length - 1
            Poly3UsedEdge = m_Poly3EdgeUsed(Poly3Edge)
            If Poly3EdgeVisible(Poly3UsedEdge, BackfaceCulling) Then Get_WirePoly3Edge(Poly3UsedEdge, GP)
        Next

        For Poly4Edge As Integer = 0 To m_N3DPolyQuadratics.Length - 1
            If Poly4EdgeVisible(Poly4Edge, BackfaceCulling) Then
                Get_WirePoly4Edge(Poly4Edge, GP)
            End If
        Next

        m_CameraRender = Nothing

    End Sub

#Region "Private Methods"

    ''' <summary>
    ''' Transforms a triangle's facet normal and three vertices into the shared buffers and records
    ''' P3 as the cached triangle. The buffer is overwritten by the next call, so callers must read
    ''' it before transforming another polygon.
    ''' </summary>
    Private Function Polygon3VectorsTransformation(ByVal P3 As Integer) As System.Array

        m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(P3))

        m_arP3VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVA))
        m_arP3VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVB))
        m_arP3VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVC))

        m_P3Transformed = P3

        Return m_arP3VectorsTransformation

    End Function

    ''' <summary>
    ''' Same as the triangle version for a quad: two normals taken from triangles IPA and IPB, and
    ''' four vertices.
    ''' </summary>
    Private Function Polygon4VectorsTransformation(ByVal P4 As Integer) As System.Array

        m_arP4NormalTransformation(0) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPA))
        m_arP4NormalTransformation(1) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPB))

        m_arP4VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVA))
        m_arP4VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVB))
        m_arP4VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVC))
        m_arP4VectorsTransformation(3) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVD))
        m_P4Transformed = P4

        Return m_arP4VectorsTransformation

    End Function

    ''' <summary>
    ''' Projects the cached triangle through the camera, adds the 2D offset, rounds to whole pixels
    ''' with CInt (10.5 becomes 10, 11.5 becomes 12) and widens m_Bound2D. Poly3EdgeVisible fills
    ''' the same buffer without setting m_P3Transformed, so after a visibility test this recomputes
    ''' all three vertices.
    ''' </summary>
    Private Function Polygon3VectorsPerspective(ByVal P3 As Integer) As System.Array

        Dim arrP3Perspective(0 To 2) As PointF2D

        If m_P3Transformed <> P3 Then Polygon3VectorsTransformation(P3)
        m_CameraRender.Get_CameraPerspective(m_arP3VectorsTransformation, arrP3Perspective)

        For i As Integer = 0 To 2
            m_arP3VectorsPerspective(i).X = CInt(arrP3Perspective(i).X + m_sOffSet2D.X)
            m_arP3VectorsPerspective(i).Y = CInt(arrP3Perspective(i).Y + m_sOffSet2D.Y)
            m_Bound2D.AddPoint(m_arP3VectorsPerspective(i).X, m_arP3VectorsPerspective(i).Y, 0)
        Next

        Return m_arP3VectorsPerspective

    End Function

    ''' <summary>
    ''' Quad counterpart of the triangle projection: four corners are projected, offset, rounded and
    ''' added to m_Bound2D.
    ''' </summary>
    Private Function Polygon4VectorsPerspective(ByVal P4 As Integer) As System.Array

        Dim arP4Perspective(0 To 3) As PointF2D

        If m_P4Transformed <> P4 Then Polygon4VectorsTransformation(P4)

        m_CameraRender.Get_CameraPerspective(m_arP4VectorsTransformation, arP4Perspective)
        For i As Integer = 0 To 3
            m_arP4VectorsPerspective(i).X = CInt(arP4Perspective(i).X + m_sOffSet2D.X)
            m_arP4VectorsPerspective(i).Y = CInt(arP4Perspective(i).Y + m_sOffSet2D.Y)
            m_Bound2D.AddPoint(m_arP4VectorsPerspective(i).X, m_arP4VectorsPerspective(i).Y, 0)
        Next

        Return m_arP4VectorsPerspective

    End Function

    ''' <summary>
    ''' Tests whether a triangle should be drawn. When HideBehindShapes is set, a vertex with Z
    ''' &gt;= 0 counts as behind the camera and ends the test at once. With culling on, an
    ''' orthographic camera hides a triangle whose normal has Z &gt; 0; other cameras hide it when
    ''' the dot product of vertex A with the normal is negative. Vertices B and C are transformed
    ''' only if the triangle passes the facing test.
    ''' </summary>
    Private Function Poly3EdgeVisible(ByVal P3 As Integer, ByVal BackfaceCulling As Boolean) As Boolean

        'valuto i vertici che costituiscono il lato Poly3, uno per volta terminando appena viene trovato un 
        'punto dietro la camera. Se non viene trovato termina l'elaborazione se ci sono solo punti dietro la
        'camera e imposta true se ci sono anche punti davanti lasciando la valutazione all'algoritmo.
        m_arP3VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVA))
        If m_Camera_HideBehindShapes AndAlso m_arP3VectorsTransformation(0).Z >= 0 Then
            Return False
        End If

        m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(P3))

        Dim PolyHidden As Boolean = False
        If BackfaceCulling Then
            If m_Camera_TypeCamera = Instance.Camera.CameraType.Orthographic Then
                If m_arP3NormalTransformation.Z > 0 Then
                    PolyHidden = True
                End If
            ElseIf m_arP3VectorsTransformation(0).DOT(m_arP3NormalTransformation) < 0 Then
                PolyHidden = True
            End If
        End If

        If Not PolyHidden Then
            m_arP3VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVB))
            If m_Camera_HideBehindShapes AndAlso m_arP3VectorsTransformation(1).Z >= 0 Then
                Return False
            End If
            m_arP3VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVC))
            If m_Camera_HideBehindShapes AndAlso m_arP3VectorsTransformation(2).Z >= 0 Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when no vertex of the triangle is behind the camera, the opposite of
    ''' Check_Behind. It transforms the triangle first unless it is already cached.
    ''' </summary>
    Private Function Poly3EdgeCheckBehind(ByVal P3 As Integer) As Boolean

        If m_P3Transformed <> P3 Then Polygon3VectorsTransformation(P3)
        If Not Check_Behind() Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Reads the transform buffer as it is; it is False whenever HideBehindShapes is off and True
    ''' as soon as one vertex has Z &gt;= 0.
    ''' </summary>
    Private Function Check_Behind() As Boolean

        If m_Camera_HideBehindShapes Then
            If m_arP3VectorsTransformation(0).Z >= 0 Then Return True
            If m_arP3VectorsTransformation(1).Z >= 0 Then Return True
            If m_arP3VectorsTransformation(2).Z >= 0 Then Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' InvertNormal reports whether the triangle faces away, using the same test as
    ''' Poly3EdgeVisible, whether or not culling is on. The return value is that flag only when
    ''' culling is on. It expects the transformed normal and vertex A to be in the buffers already.
    ''' </summary>
    Private Function Check_Hidden(ByRef InvertNormal As Boolean, ByVal BackfaceCulling As Boolean) As Boolean

        InvertNormal = False

        If m_Camera_TypeCamera = Instance.Camera.CameraType.Orthographic Then
            If m_arP3NormalTransformation.Z > 0 Then
                InvertNormal = True
            End If
        ElseIf m_arP3VectorsTransformation(0).DOT(m_arP3NormalTransformation) < 0 Then
            InvertNormal = True
        End If

        If BackfaceCulling Then Return InvertNormal

        Return False

    End Function

    ''' <summary>
    ''' Tests the diagonal corners A and C first, then the two triangle normals, each with its own
    ''' corner. The quad is hidden when either half faces away, and corners B and D are transformed
    ''' and checked only after it passes.
    ''' </summary>
    Private Function Poly4EdgeVisible(ByVal P4 As Integer, ByVal BackfaceCulling As Boolean) As Boolean

        Dim PolyHidden As Boolean = False

        m_arP4VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVA))
        If m_Camera_HideBehindShapes AndAlso m_arP4VectorsTransformation(0).Z >= 0 Then
            Return False
        End If
        m_arP4VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVC))
        If m_Camera_HideBehindShapes AndAlso m_arP4VectorsTransformation(2).Z >= 0 Then
            Return False
        End If

        m_arP4NormalTransformation(0) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPA))
        m_arP4NormalTransformation(1) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPB))

        If BackfaceCulling Then
            If m_Camera_TypeCamera = Instance.Camera.CameraType.Orthographic Then
                If m_arP4NormalTransformation(0).Z > 0 Then
                    PolyHidden = True
                End If
                If m_arP4NormalTransformation(1).Z > 0 Then
                    PolyHidden = True
                End If
            Else
                If m_arP4VectorsTransformation(0).DOT(m_arP4NormalTransformation(0)) < 0 Then
                    PolyHidden = True
                End If
                If m_arP4VectorsTransformation(2).DOT(m_arP4NormalTransformation(1)) < 0 Then
                    PolyHidden = True
                End If
            End If
        End If

        If Not PolyHidden Then
            m_arP4VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVB))
            If m_Camera_HideBehindShapes AndAlso m_arP4VectorsTransformation(1).Z >= 0 Then
                Return False
            End If
            m_arP4VectorsTransformation(3) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVD))
            If m_Camera_HideBehindShapes AndAlso m_arP4VectorsTransformation(3).Z >= 0 Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when no corner of the quad is behind the camera, transforming the quad first
    ''' unless it is already cached.
    ''' </summary>
    Private Function Poly4EdgeCheckBehind(ByVal P4 As Integer) As Boolean

        If m_P4Transformed <> P4 Then Polygon4VectorsTransformation(P4)
        If Not Check_Behind4Edge() Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Same check as Check_Behind over the four quad corners; it is False whenever HideBehindShapes
    ''' is off.
    ''' </summary>
    Private Function Check_Behind4Edge() As Boolean

        If m_Camera_HideBehindShapes Then
            If m_arP4VectorsTransformation(0).Z >= 0 Then Return True
            If m_arP4VectorsTransformation(1).Z >= 0 Then Return True
            If m_arP4VectorsTransformation(2).Z >= 0 Then Return True
            If m_arP4VectorsTransformation(3).Z >= 0 Then Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Projects the triangle; this also widens m_Bound2D even when GP is Nothing. With a path, each
    ''' coordinate goes through NumberInRange with cstMaxClippingRange before being added as a
    ''' closed polygon.
    ''' </summary>
    Private Sub Get_WirePoly3Edge(ByRef P3 As Integer, ByRef GP As GraphicsPath)

        Dim arrP3Pers(0 To 2) As Point2D

        Polygon3VectorsPerspective(P3)
        ' This makes the local point to the shared projection buffer itself, not a copy.
        arrP3Pers = m_arP3VectorsPerspective
        If Not GP Is Nothing Then
            Dim arP3(0 To 2) As Point
            For i As Integer = 0 To 2
                arP3(i).X = NumberInRange(arrP3Pers(i).X, cstMaxClippingRange)
                arP3(i).Y = NumberInRange(arrP3Pers(i).Y, cstMaxClippingRange)
            Next

            GP.AddPolygon(arP3)
            arP3 = Nothing
        End If
        arrP3Pers = Nothing

    End Sub

    ''' <summary>
    ''' Quad counterpart: projects four corners, passes them through NumberInRange and adds them to
    ''' GP as one closed polygon.
    ''' </summary>
    Private Sub Get_WirePoly4Edge(ByRef P4 As Integer, ByRef GP As GraphicsPath)

        Dim arrP4Pers(0 To 3) As Point2D

        Polygon4VectorsPerspective(P4)
        arrP4Pers = m_arP4VectorsPerspective
        If Not GP Is Nothing Then
            Dim arP4(0 To 3) As Point
            For i As Integer = 0 To 3
                arP4(i).X = NumberInRange(arrP4Pers(i).X, cstMaxClippingRange)
                arP4(i).Y = NumberInRange(arrP4Pers(i).Y, cstMaxClippingRange)
            Next

            GP.AddPolygon(arP4)
            arP4 = Nothing
        End If
        arrP4Pers = Nothing

    End Sub

    ''' <summary>
    ''' Recomputes a triangle's facet normal as the cross product of (V1 - V2) and (V3 - V2), scaled
    ''' to length 100; a degenerate triangle gets a zero normal. Example: with V2 at the origin, V1
    ''' = (1,0,0) and V3 = (0,1,0), the cross product is (0,0,1), U = 1, and the stored normal is
    ''' (0,0,100).
    ''' </summary>
    Private Sub Refresh_Poligon(ByVal lIndex As Integer)

        Dim A As Single
        Dim B As Single
        Dim C As Single
        Dim V1 As Integer
        Dim V2 As Integer
        Dim V3 As Integer
        Dim dx1 As Single
        Dim dy1 As Single
        Dim dz1 As Single
        Dim dx2 As Single
        Dim dy2 As Single
        Dim dz2 As Single
        Dim U As Single
        Dim Lunghezza As Single

        V1 = m_N3DPoligons(lIndex).IVA
        V2 = m_N3DPoligons(lIndex).IVB
        V3 = m_N3DPoligons(lIndex).IVC
        Lunghezza = 100
        dx1 = m_N3DVerticesNative(V1).X - m_N3DVerticesNative(V2).X
        dy1 = m_N3DVerticesNative(V1).Y - m_N3DVerticesNative(V2).Y
        dz1 = m_N3DVerticesNative(V1).Z - m_N3DVerticesNative(V2).Z
        dx2 = m_N3DVerticesNative(V3).X - m_N3DVerticesNative(V2).X
        dy2 = m_N3DVerticesNative(V3).Y - m_N3DVerticesNative(V2).Y
        dz2 = m_N3DVerticesNative(V3).Z - m_N3DVerticesNative(V2).Z

        A = dy1 * dz2 - dz1 * dy2
        B = dz1 * dx2 - dx1 * dz2
        C = dx1 * dy2 - dy1 * dx2

        ' U is the cross product's length; multiplying by 100 / U gives the fixed length 100
        ' whatever the triangle's size.
        U = CSng(Sqrt(CDbl(A * A + B * B + C * C)))
        If U = 0 Then
            A = 0
            B = 0
            C = 0
        Else
            U = 1 / U * Lunghezza
            A *= U
            B *= U
            C *= U
        End If

        m_N3DNormalsNative(lIndex).X = A
        m_N3DNormalsNative(lIndex).Y = B
        m_N3DNormalsNative(lIndex).Z = C

        CheckSimplifyShape()

    End Sub

#End Region

End Class
End Namespace
