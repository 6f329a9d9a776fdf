Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Drawing
Imports System.Windows.Forms
Imports BELSAZO.KDTree
Imports Microsoft.Win32
Imports BELSAZO.Undo
Imports System.Collections.Generic

Namespace Shape
'''<version>2.8.6</version>
Partial Public Class Mesh
    Inherits BaseShape
    Implements IParentPrimitive, IMeshAttributes, IUndo(Of UndoAction)

#Region "Declarations"

#End Region

#Region "Dispose"

    '''<exclude/>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' This guard makes repeated calls skip this class's cleanup; MyBase.Dispose is still
        ' called every time.
        If Not (m_Disposed) Then
            If (disposing) Then
                If Not (Me.m_N3DVerticesNative Is Nothing) Then
                    Me.m_N3DVerticesNative = New Point3D() {}
                End If

                If Not (Me.m_N3DNormalsNative Is Nothing) Then
                    Me.m_N3DNormalsNative = New Point3D() {}
                End If

                If Not (Me.m_N3DNormalsSmoothNative Is Nothing) Then
                    Me.m_N3DNormalsSmoothNative = New Point3D() {}
                End If

                If Not (Me.m_N3DPoligons Is Nothing) Then
                    Me.m_N3DPoligons = New Poly3Edge() {}
                End If

                If Not (Me.m_PolyTextCoords Is Nothing) Then
                    Me.m_PolyTextCoords = New PolyTextCoord() {}
                End If

                If Not (Me.m_N3DPolyQuadratics Is Nothing) Then
                    Me.m_N3DPolyQuadratics = New Poly4Edge() {}
                End If

                If Not (Me.m_Poly3EdgeUsed Is Nothing) Then
                    Me.m_Poly3EdgeUsed = New Int32() {}
                End If

                If Not (Me.m_N3DTextureCoords Is Nothing) Then
                    Me.m_N3DTextureCoords = New PointF2D() {}
                End If

                If Not (Me.m_OcTree Is Nothing) Then
                    Me.m_OcTree.Dispose()
                End If

                If Not (Me.cc Is Nothing) Then
                    cc.Dispose()
                End If

                If Not (Me.m_PlaneEquations Is Nothing) Then
                    Me.m_PlaneEquations = New PlaneEquation() {}
                End If

                If Not (Me.m_BoundingPoligons Is Nothing) Then
                    Me.m_BoundingPoligons = New BoundingBox() {}
                End If

                If Not (Me.m_PolyListID Is Nothing) Then
                    m_PolyListID.Clear()
                End If

                If Not (Me.m_colGroup Is Nothing) Then
                    Me.m_colGroup.Dispose()
                    Me.m_colGroup = Nothing
                End If

            End If
            ' Cleared whether or not disposing is set, so a finalizer pass also drops these
            ' references.
            Me.m_N3DVerticesNative = Nothing
            Me.m_N3DNormalsNative = Nothing
            Me.m_N3DNormalsSmoothNative = Nothing
            Me.m_N3DPoligons = Nothing
            Me.m_PolyTextCoords = Nothing
            Me.m_N3DPolyQuadratics = Nothing
            Me.m_Poly3EdgeUsed = Nothing
            Me.m_CameraRender = Nothing
            Me.m_N3DTextureCoords = Nothing
            Me.m_PlaneEquations = Nothing
            Me.m_BoundingPoligons = Nothing
            Me.m_PolyListID = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

#End Region

#Region "Proprietà"

    Public Overridable ReadOnly Property PoligonsCount() As Int32 Implements IMeshAttributes.PoligonsCount
        Get
            ' Counts are kept as the last used index, -1 when empty; the public count adds 1.
            Return m_PoligonCount + 1
        End Get
    End Property

    Public Overridable ReadOnly Property VerticesCount() As Int32 Implements IMeshAttributes.VerticesCount
        Get
            Return m_VerticesCount + 1
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property NormalsInverted() As Boolean
        Get
            Return m_NormalsInverted
        End Get
    End Property

    <Browsable(False)> _
    Public Property TestZBuffer() As Boolean
        Get
            Return m_TestZBuffer
        End Get
        Set(ByVal Value As Boolean)
            m_TestZBuffer = Value
        End Set
    End Property

    Public Property MinPolyForSemplify() As Int32
        Get
            Return m_MinPolyForSemplify
        End Get
        Set(ByVal Value As Int32)
            m_MinPolyForSemplify = Value
            CheckSimplifyShape()
            ' The simplified shape is resized to this mesh's native bound size, because HitTest
            ' delegates picking to it.
            If Not (m_SemplifyShape Is Nothing) Then
                m_SemplifyShape.Resize(m_BoundNative.Size())
            End If
        End Set
    End Property

    <TypeConverter(GetType(MeshGroupsConverter))> _
    Public ReadOnly Property [MeshGroups]() As MeshGroups
        Get
            Return m_colGroup
        End Get
    End Property

#End Region

#Region "Accessible Properties"

    Friend ReadOnly Property Octree() As Octree.OctreeMesh
        Get
            Return m_OcTree
        End Get
    End Property

    Friend ReadOnly Property KDTree() As KdTreeAccel
        Get
            Return cc
        End Get
    End Property

    Friend ReadOnly Property Poly3EdgeCount() As Int32
        Get
            Return m_Poly3EdgeCount + 1
        End Get
    End Property

    Friend ReadOnly Property Poly4EdgeCount() As Int32
        Get
            Return m_Poly4EdgeCount + 1
        End Get
    End Property

#End Region

#Region "Adding Functions In Object"

    ''' <summary>
    ''' Reads the physical geometry of the object.
    ''' </summary>
    ''' <param name="X">Coordinate X of the defined point in the Euclidean drawing space.</param>
    ''' <param name="Y">Coordinate Y of the defined point in the Euclidean drawing space.</param>
    ''' <param name="Z">Coordinate Z of the defined point in the Euclidean drawing space.</param>
    ''' <exception cref="BELSAZO.Exception.Exception">An error occurred during the process.</exception>
    ''' <remarks>First of all it is necessary the enter the vertices and only after the polygons.</remarks>
    ''' <example>
    '''   <code>
    ''' 
    '''     ShapeMesh.Add_Vertex(1, 2, 2)
    '''     'You can call the method Add_Vertex with more than one time
    '''     ShapeMesh.Add_Poligon(1,3,1)
    ''' </code>
    ''' </example>
    Public Sub Add_Vertex(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Try
            m_bRefreshPrecalc = True
            ' Clearing m_bFinishComputed makes Get_SurfaceAdaptive run FinishCompute again before
            ' reading normals.
            m_bFinishComputed = False
            m_VerticesCount += 1
            If (m_VerticesCount > Me.m_N3DVerticesNative.Length - 1) Then
                ' When full the array grows to twice the new index, so adding n vertices one at a
                ' time copies only a logarithmic number of times. ReDim takes an upper bound, so
                ' index 4 on a 4-slot array gives 9 slots. Slots past m_VerticesCount are spare
                ' capacity, not vertices.
                ReDim Preserve Me.m_N3DVerticesNative(m_VerticesCount * 2)
            End If
            m_N3DVerticesNative(m_VerticesCount).set_Values(X, Y, Z)
            'aggiornamento del bounding (non aggiorna temp bound che lo fa all'occorrenza) 
            m_BoundNative.AddPoint(X, Y, Z)
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub
    'Optimized Allocutation
    Public Sub Add_Vertices(ByRef vVertices() As Single)
        Try
            m_bRefreshPrecalc = True
            m_bFinishComputed = False
            ' Values are read as X, Y, Z triples. A length that is not a multiple of 3 adds the
            ' full triples, then throws on the rest, and the vertices already added stay in place.
            For I As Int32 = 0 To vVertices.Length - 1 Step 3
                Add_Vertex(vVertices(I), vVertices(I + 1), vVertices(I + 2))
            Next
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Allows to define the coordinates texture.
    ''' </summary>
    ''' <param name="arTextureCoords">The list of the coordinates texture.</param>
    ''' <remarks></remarks>
    ''' <example>
    '''   <code>
    '''    'Defines whether points of the texture will be mapped on a particular point of the mesh.
    '''    'The values must be between zero and one.
    '''    Dim arTexture(4) As BELSAZO.PointF2D
    '''    arTexture(0).X = 0F
    '''    arTexture(0).Y = 0F
    '''    arTexture(1).X = 1F
    '''    arTexture(1).Y = 0F
    '''    arTexture(2).X = 1F
    '''    arTexture(2).Y = 1F
    '''    arTexture(3).X = 0F
    '''    arTexture(3).Y = 1F
    '''    arTexture(4).X = 0F
    '''    arTexture(4).Y = 0F
    '''     Mesh1.Add_TextureCoords(arTexture)
    ''' </code>
    ''' </example>
    Public Sub Add_TextureCoords(ByRef arTextureCoords() As PointF2D)
        m_bRefreshPrecalc = True
        ' Keeps the caller's array itself, not a copy, so later changes the caller makes to it
        ' show up in the mesh. The count is its last index.
        m_N3DTextureCoords = arTextureCoords
        m_TextureCoordsCount = m_N3DTextureCoords.Count() - 1
    End Sub

    'Optimized Allocutation
    Public Sub Add_TextureCoords(ByRef arTextureCoords() As Single)
        Try
            m_bRefreshPrecalc = True
            ' Values are read as U, V pairs; an odd length throws after the full pairs have been
            ' added.
            For I As Int32 = 0 To arTextureCoords.Length - 1 Step 2
                Add_TextureCoord(arTextureCoords(I), arTextureCoords(I + 1))
            Next
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    Private Sub Add_TextureCoord(ByVal U As Single, ByVal V As Single)
        m_TextureCoordsCount += 1
        If (m_TextureCoordsCount > Me.m_N3DTextureCoords.Length - 1) Then
            ReDim Preserve Me.m_N3DTextureCoords(m_TextureCoordsCount * 2)
        End If
        m_N3DTextureCoords(m_TextureCoordsCount).Values(U) = V
    End Sub

    ''' <summary>
    ''' Inserts the information on the normals of the object.
    ''' </summary>
    ''' <param name="arNormals">Vectors of the normals to the surface of the object.</param>
    ''' <remarks>The list must hold three values for each vertex, in the order of the vertex indexes.</remarks>
    ''' <example>
    '''   <code>
    ''' 
    '''     Dim arVertices(8) As Single
    '''     'Vertex 1
    '''     arVertices(0) = 1
    '''     arVertices(1) = 2
    '''     arVertices(2) = 3
    '''     'Vertex 2
    '''     arVertices(3) = 1
    '''     arVertices(4) = 2
    '''     arVertices(5) = 3
    '''     'Vertex 3
    '''     arVertices(6) = 1
    '''     arVertices(7) = 2
    '''     arVertices(8) = 3
    '''     'adds the information on the normals
    '''     Mesh1.Add_VertexNormals(arVertices)
    ''' 
    ''' </code>
    ''' </example>
    Public Sub Add_VertexNormals(ByRef arNormals() As Single)
        Try
            Me.FinishCompute()
            Dim IVA, IVB, IVC As Int32
            For I As Int32 = 0 To m_PoligonCount

                ' arNormals is indexed by vertex, three values per vertex, so vertex 5 reads
                ' entries 15 to 17. Each corner receives its vertex's normal.
                IVA = m_N3DPoligons(I).IVA * 3
                IVB = m_N3DPoligons(I).IVB * 3
                IVC = m_N3DPoligons(I).IVC * 3
                m_N3DNormalsSmoothNative(I) = New Point3D(arNormals(IVA), arNormals(IVA + 1), arNormals(IVA + 2))
                ' Same three-block layout as Get_SurfaceAdaptive: corner B goes to the second
                ' block and corner C to the third.
                m_N3DNormalsSmoothNative(m_PoligonCount + 1 + I) = New Point3D(arNormals(IVB), arNormals(IVB + 1), arNormals(IVB + 2))
                m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + I) = New Point3D(arNormals(IVC), arNormals(IVC + 1), arNormals(IVC + 2))

            Next

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Add the normals to the mesh provided as by the poligons provided. 
    '''     Equal to the Add_VertexNormals, provided not to mix the normals as by the vertices
    ''' </summary>
    ''' <param name="arNormals">List of normals, with tern poligons used to set the normals</param>
    ''' <remarks></remarks>
    Public Sub Add_VertexNormals2(ByRef arNormals() As Single)
        Try
            Me.FinishCompute()
            Dim M As Int32 = -1
            Dim IVA, IVB, IVC As Int32
            ' Here arNormals is indexed by polygon, nine values per polygon (A, B and C each as x,
            ' y, z), so polygon 2 starts at entry 18.
            For I As Int32 = 0 To arNormals.Count - 1 Step 9
                M += 1
                IVA = I
                IVB = I + 3
                IVC = I + 6
                m_N3DNormalsSmoothNative(M) = New Point3D(arNormals(IVA), arNormals(IVA + 1), arNormals(IVA + 2))
                m_N3DNormalsSmoothNative(m_PoligonCount + 1 + M) = New Point3D(arNormals(IVB), arNormals(IVB + 1), arNormals(IVB + 2))
                m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + M) = New Point3D(arNormals(IVC), arNormals(IVC + 1), arNormals(IVC + 2))
            Next
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub


    ''' <summary> 
    ''' Defines a triangular polygon.
    ''' </summary>
    ''' <param name="IndexVA">Vertex index A</param>
    ''' <param name="IndexVB">Vertex index B</param>
    ''' <param name="IndexVC">Vertex index C</param>
    ''' <remarks>
    ''' Neither the direction of the assigned normal nor the correct direction of the vertices (clockwise, anticlockwise) are checked so you should be aware of your mistakes.
    ''' </remarks>
    Public Sub Add_Poligon(ByVal IndexVA As Int32, ByVal IndexVB As Int32, ByVal IndexVC As Int32)
        Try
            m_bRefreshPrecalc = True
            m_bFinishComputed = False
            m_PoligonCount += 1
            m_Poly3EdgeCount += 1
            If (Me.m_Poly3EdgeCount > Me.m_Poly3EdgeUsed.Length - 1) Then
                ReDim Preserve Me.m_Poly3EdgeUsed(m_Poly3EdgeCount * 2)
            End If
            ' m_Poly3EdgeUsed maps the k-th triangle added by Add_Poligon to its polygon index.
            ' Triangles made by Add_Poligon4Edge are not listed, so the triangle pass of HitTest
            ' skips them and the quad pass covers them.
            Me.m_Poly3EdgeUsed(m_Poly3EdgeCount) = m_PoligonCount

            If (Me.m_PoligonCount > Me.m_N3DPoligons.Length - 1) Then
                ReDim Preserve Me.m_N3DPoligons(m_PoligonCount * 2)
            End If
            Me.m_N3DPoligons(m_PoligonCount).IVA = IndexVA
            Me.m_N3DPoligons(m_PoligonCount).IVB = IndexVB
            Me.m_N3DPoligons(m_PoligonCount).IVC = IndexVC

            ' Face normals are indexed by polygon, so this array is grown together with
            ' m_N3DPoligons.
            If (Me.m_PoligonCount > Me.m_N3DNormalsNative.Length - 1) Then
                ReDim Preserve Me.m_N3DNormalsNative(m_PoligonCount * 2)
            End If

            'Even though this happens each time we do an add poligon, 
            'currently without this function, launching this function 
            'provides in the computation of variables for the user 
            'even with the coordinates vertices of each moving 
            '(unlike the FinishCompute, that is not used from the designer properties Grid, 
            'nor by linking to an existing sub).
            Me.Refresh_Poligon(m_PoligonCount)

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defines a quadratic polygon.
    ''' </summary>
    ''' <param name="IndexVA">Vertex index A.</param>
    ''' <param name="IndexVB">Vertex index B.</param>
    ''' <param name="IndexVC">Vertex index C.</param>
    ''' <param name="IndexVD">Vertex index D.</param>
    ''' <remarks>
    ''' Neither the direction of the assigned normal nor the correct direction of the vertices (clockwise, anticlockwise) are checked, so you should be aware of your mistakes.
    ''' </remarks>
    Public Sub Add_Poligon4Edge(ByVal IndexVA As Int32, ByVal IndexVB As Int32, ByVal IndexVC As Int32, ByVal IndexVD As Int32)
        Try
            m_bRefreshPrecalc = True
            m_bFinishComputed = False
            m_Poly4EdgeCount += 1

            If (Me.m_Poly4EdgeCount > Me.m_N3DPolyQuadratics.Length - 1) Then
                ReDim Preserve Me.m_N3DPolyQuadratics(m_Poly4EdgeCount * 2)
            End If
            With Me.m_N3DPolyQuadratics(m_Poly4EdgeCount)
                .IVA = IndexVA
                .IVB = IndexVB
                .IVC = IndexVC
                .IVD = IndexVD
                ' The quad is stored as triangles A,B,C and C,D,A at the next two polygon indices,
                ' which IPA and IPB record. With 4 polygons already present, they become 4 and 5.
                .IPA = m_PoligonCount + 1
                .IPB = m_PoligonCount + 2
            End With
            'adds the poligon
            m_PoligonCount += 1
            If (Me.m_PoligonCount > Me.m_N3DPoligons.Length - 1) Then
                ReDim Preserve Me.m_N3DPoligons(m_PoligonCount * 2)
            End If
            m_N3DPoligons(m_PoligonCount).IVA = IndexVA
            m_N3DPoligons(m_PoligonCount).IVB = IndexVB
            m_N3DPoligons(m_PoligonCount).IVC = IndexVC
            If (Me.m_PoligonCount > Me.m_N3DNormalsNative.Length - 1) Then
                ReDim Preserve Me.m_N3DNormalsNative(m_PoligonCount * 2)
            End If

            'Even though this happens each time we do an add poligon, 
            'currently without this function, launching this function 
            'provides in the computation of variables for the user 
            'even with the coordinates vertices of each moving 
            '(unlike the FinishCompute, that is not used from the designer properties Grid, 
            'nor by linking to an existing sub).
            Me.Refresh_Poligon(m_PoligonCount)

            'adds the secondary poligon composing the quadrilateral
            m_PoligonCount += 1

            If (Me.m_PoligonCount > Me.m_N3DPoligons.Length - 1) Then
                ReDim Preserve Me.m_N3DPoligons(m_PoligonCount * 2)
            End If
            ' The second triangle shares the diagonal A-C with the first and keeps the same
            ' winding as the quad's vertex order.
            m_N3DPoligons(m_PoligonCount).IVA = IndexVC
            m_N3DPoligons(m_PoligonCount).IVB = IndexVD
            m_N3DPoligons(m_PoligonCount).IVC = IndexVA
            If (Me.m_PoligonCount > Me.m_N3DNormalsNative.Length - 1) Then
                ReDim Preserve Me.m_N3DNormalsNative(m_PoligonCount * 2)
            End If
            Me.Refresh_Poligon(m_PoligonCount)
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the poligons contained in the object.
    ''' </summary>
    ''' <param name="vPoligons">Indexes of the vertices that define the poligons.</param>
    ''' <param name="VertexNumber">Number of additional vertices for each poligon. If the method is overrided you can choose from the list fo the pre-defined parameters or you can insert a value.</param>
    ''' <remarks>
    '''   <pre>
    ''' Possible values are:
    ''' - zero is the default value and determines that the number of vertices is read from the vector "Poligons":
    '''     the value is read on the vector and then the second vertices index are inserted after it.
    '''  EXAMPLE:
    '''     Poligons(0) = 3 : this means the poligon has 3 vertices
    '''     Poligon(1) = 1 : this means the first vertex index is 1
    '''     Poligon(2) = 3 : this means the second vertex index is 3
    '''     Poligon(3) = 0 : this means the third vertex index is 0
    '''     Poligon(4) = 4 : this means the poligon has 4 vertices
    '''     Poligon(5) = 1 : this means the first vertex index is 1
    '''     Poligon(6) = 2 : this means the second vertex index is 2
    '''     Poligon(7) = 3 : this means the third vertex index is 3
    '''     Poligon(8) = 0 : this means the fourth vertex index is 0
    ''' - Each index after a dimension unity in the list must define the index of the vertex corresponding to that unit number.
    '''   </pre>
    ''' </remarks>
    Public Sub Add_Poligons(ByRef vPoligons() As Int32, Optional ByRef VertexNumber As Int32 = 0)
        Try
            m_bRefreshPrecalc = True
            m_bFinishComputed = False

            'vertex3 then undefined, more then 4 using models different from 3,4
            If (VertexNumber < 3) Then VertexNumber = 0
            If (VertexNumber > 4) Then VertexNumber = 4

            ' VertexNumber below 3 selects the counted format, and above 4 is treated as 4. With 3
            ' or 4, vPoligons holds only indices, that many per polygon, with no counts.
            If (VertexNumber = 0) Then
                Dim vertexNumberItem As Int32
                For I As Int32 = 0 To vPoligons.Length - 1
                    vertexNumberItem = vPoligons(I)
                    Select Case vertexNumberItem
                        Case 3
                            Add_Poligon(vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3))
                        Case 4
                            Add_Poligon4Edge(vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3), vPoligons(I + 4))
                        Case 0
                        Case Else
                            ' Polygons with more than 4 vertices are split into a fan around the
                            ' first vertex: a,b,c,d,e gives a,b,c, then c,d,a, then d,e,a.
                            For M As Int32 = 1 To vertexNumberItem - 2
                                If (M = 1) Then
                                    Add_Poligon(vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3))
                                Else
                                    Add_Poligon(vPoligons(I + M + 1), vPoligons(I + M + 2), vPoligons(I + 1))
                                End If
                            Next
                    End Select
                    ' Skips this polygon's indices; with the loop's own step the next read lands
                    ' on the following count. A count of 0 skips only itself, and 1 or 2 skips
                    ' that many indices without adding a polygon.
                    I += vertexNumberItem
                Next

            ElseIf (VertexNumber = 3) Then
                ' A length that is not a multiple of 3 adds the full triangles and then throws on
                ' the partial one, wrapped in BELSAZO.Exception.Exception.
                For I As Int32 = 0 To vPoligons.Length - 1 Step 3
                    Add_Poligon(vPoligons(I), vPoligons(I + 1), vPoligons(I + 2))
                Next
            ElseIf (VertexNumber = 4) Then
                For I As Int32 = 0 To vPoligons.Length - 1 Step 4
                    Add_Poligon4Edge(vPoligons(I), vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3))
                Next
            End If
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

#End Region

#Region "Hittest"

    ''' <summary>
    ''' Tests the intersectionof a BaseShape.
    ''' </summary>
    ''' <param name="X">X coordinate of the screen position to test.</param>
    ''' <param name="Y">Y coordinate of the screen position to test.</param>
    ''' <param name="objInstance">Instance to test.</param>
    ''' <param name="objCamera">Camera used to test.</param>
    ''' <returns>The depth of the hit, or Int32.MinValue if no hit is detected.</returns>
    ''' <remarks></remarks>
    Public Overrides Function HitTest(ByVal X As Int32, ByVal Y As Int32, ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera) As Single

        ' When a simplified shape exists, picking is done entirely on it.
        If (Not (m_SemplifyShape Is Nothing)) Then
            Return m_SemplifyShape.HitTest(X, Y, objInstance, objCamera)
        End If

        If (Me.m_VerticesCount <= 0) Then
            Return MyBase.HitTest(X, Y, objInstance, objCamera)
        End If

        ' Int32.MinValue stored as a Single marks "no hit". Any hit raises it to the largest Z
        ' among the vertices of the hit polygons.
        Dim selectionDeep As Single = Int32.MinValue

        'Passaggio dati necessari alla trasformazione
        objInstance.Transform(objCamera)
        'Trasformiamo il pacchetto specificato
        Me.m_CameraRender = objCamera
        ' These fields hold the transform state for this call only; m_CameraRender is set back to
        ' Nothing before the normal return.
        Me.m_TransformMatrix = objInstance.TransformMatrix
        Me.m_NormalTransformMatrix = objInstance.NormalTransformMatrix

        If Not (Me.m_WireFramePen Is Nothing) Then Me.m_WireFramePen.Dispose()
        Me.m_WireFramePen = New Pen(objInstance.Color.ToColor(True))
        Me.m_Camera_HideBehindShapes = Me.m_CameraRender.HideBehindShapes
        Me.m_Camera_TypeCamera = Me.m_CameraRender.Type

        '-------------
        'Otteniamo il raggio della telecamera con due vettori rappresentanti i punti estremi
        Dim VO As Point3D
        Dim VD As Point3D
        objCamera.RT_GetPerspectiveRay(X, Y, VO, VD)
        VO.Normalize()

        'Calcolo del raggio punto/direzione rispetto al mondo dell'oggetto
        Dim PointOrigin As Point3D
        Dim VectorDirection As Point3D
        PointOrigin = objInstance.Get_OriginPoint(VD)
        VectorDirection = objInstance.Get_OriginNormal(VO)

        'Variabili per il test sui piani
        Dim InvVDX As Single
        ' A zero direction component leaves its inverse at 0 instead of dividing by zero.
        If (VectorDirection.X <> 0) Then InvVDX = 1 / VectorDirection.X
        Dim InvVDY As Single
        If (VectorDirection.Y <> 0) Then InvVDY = 1 / VectorDirection.Y
        Dim InvVDZ As Single
        If (VectorDirection.Z <> 0) Then InvVDZ = 1 / VectorDirection.Z

        Dim T As Boolean
        ' Quick rejection against the native bounding box in object space, before any polygon is
        ' transformed.
        T = m_BoundNative.RT_CheckAlignBox(PointOrigin.X, PointOrigin.Y, PointOrigin.Z, InvVDX, InvVDY, InvVDZ)
        If (T = False) Then Return selectionDeep

        Me.m_Bound2D = BoundingBox.Default
        m_P3Transformed = -1
        m_P4Transformed = -1


#Region "Generation function doesn't consider BackFace"
        Dim P3 As Int32
        Dim I As Int32
        For I = 0 To m_Poly3EdgeUsed.Length - 1
            P3 = m_Poly3EdgeUsed(I)

            'Viene eseguita la trasformazione prospettica del poligono
            If (Me.Poly3EdgeCheckBehind(P3)) Then
                Me.Polygon3VectorsPerspective(P3)

                'Viene eseguito un quick check per vedere se il poligono può essere quello su cui è stato fatto l'hit
                Dim BoundBox As BoundingBox2D = BoundingBox2D.Default
                BoundBox.AddPoint(m_arP3VectorsPerspective(0))
                BoundBox.AddPoint(m_arP3VectorsPerspective(1))
                BoundBox.AddPoint(m_arP3VectorsPerspective(2))
                T = True
                If (X > BoundBox.XMax) Then T = False
                If (X < BoundBox.XMin) Then T = False
                If (Y > BoundBox.YMax) Then T = False
                If (Y < BoundBox.YMin) Then T = False
                'Se effettivamente un punto è compreso nel raggio di test fa veramente parte del poligono?
                If (T = True) Then
                    Dim X1 As Single = m_arP3VectorsPerspective(0).X
                    Dim Y1 As Single = m_arP3VectorsPerspective(0).Y
                    Dim X2 As Single = m_arP3VectorsPerspective(1).X
                    Dim Y2 As Single = m_arP3VectorsPerspective(1).Y
                    Dim X3 As Single = m_arP3VectorsPerspective(2).X
                    Dim Y3 As Single = m_arP3VectorsPerspective(2).Y
                    Dim PX As Single = X
                    Dim PY As Single = Y
                    Dim Alfa As Double = 0
                    Dim Beta As Double = 0
                    If (Get_Barycentric(X1, Y1, X2, Y2, X3, Y3, PX, PY, Alfa, Beta) = True) Then
                        ' The depth taken is the largest vertex Z of the hit polygon, not the
                        ' depth at the picked point.
                        If (m_arP3VectorsTransformation(0).Z > selectionDeep) Then selectionDeep = m_arP3VectorsTransformation(0).Z
                        If (m_arP3VectorsTransformation(1).Z > selectionDeep) Then selectionDeep = m_arP3VectorsTransformation(1).Z
                        If (m_arP3VectorsTransformation(2).Z > selectionDeep) Then selectionDeep = m_arP3VectorsTransformation(2).Z
                    End If
                End If

            End If
        Next


        For P4 As Int32 = 0 To m_N3DPolyQuadratics.Length - 1
            If Me.Poly4EdgeCheckBehind(P4) Then
                Me.Polygon4VectorsPerspective(P4)

                'Viene eseguito un quick check per vedere se il poligono può essere quello su cui è stato fatto l'hit
                Dim BoundBox As BoundingBox2D = BoundingBox2D.Default
                BoundBox.AddPoint(m_arP4VectorsPerspective(0))
                BoundBox.AddPoint(m_arP4VectorsPerspective(1))
                BoundBox.AddPoint(m_arP4VectorsPerspective(2))
                BoundBox.AddPoint(m_arP4VectorsPerspective(3))
                T = True
                If X > BoundBox.XMax Then T = False
                If X < BoundBox.XMin Then T = False
                If Y > BoundBox.YMax Then T = False
                If Y < BoundBox.YMin Then T = False

                If (T = True) Then
                    Dim X1 As Single = m_arP4VectorsPerspective(0).X
                    Dim Y1 As Single = m_arP4VectorsPerspective(0).Y
                    Dim X2 As Single = m_arP4VectorsPerspective(1).X
                    Dim Y2 As Single = m_arP4VectorsPerspective(1).Y
                    Dim X3 As Single = m_arP4VectorsPerspective(2).X
                    Dim Y3 As Single = m_arP4VectorsPerspective(2).Y
                    Dim PX As Single = X
                    Dim PY As Single = Y
                    Dim Alfa As Double = 0
                    Dim Beta As Double = 0
                    ' The quad is tested as triangles 0,1,2 and 2,3,0, the same split that
                    ' Add_Poligon4Edge stores.
                    Dim T1 As Boolean = Get_Barycentric(X1, Y1, X2, Y2, X3, Y3, PX, PY, Alfa, Beta)

                    X1 = m_arP4VectorsPerspective(2).X
                    Y1 = m_arP4VectorsPerspective(2).Y
                    X2 = m_arP4VectorsPerspective(3).X
                    Y2 = m_arP4VectorsPerspective(3).Y
                    X3 = m_arP4VectorsPerspective(0).X
                    Y3 = m_arP4VectorsPerspective(0).Y
                    PX = X
                    PY = Y
                    Alfa = 0
                    Beta = 0
                    T = (T1 Or Get_Barycentric(X1, Y1, X2, Y2, X3, Y3, PX, PY, Alfa, Beta))

                    If (T = True) Then
                        'Viene eseguita la trasformazione prospettica del poligono
                        If (m_arP4VectorsTransformation(0).Z > selectionDeep) Then selectionDeep = m_arP4VectorsTransformation(0).Z
                        If (m_arP4VectorsTransformation(1).Z > selectionDeep) Then selectionDeep = m_arP4VectorsTransformation(1).Z
                        If (m_arP4VectorsTransformation(2).Z > selectionDeep) Then selectionDeep = m_arP4VectorsTransformation(2).Z
                        If (m_arP4VectorsTransformation(3).Z > selectionDeep) Then selectionDeep = m_arP4VectorsTransformation(3).Z
                    End If

                End If
            End If
        Next
#End Region


        'Release dell'elemento puntatore
        Me.m_CameraRender = Nothing
        Return selectionDeep
    End Function

#End Region

#Region "Mesh Barycentric Transformation"

    ''' <summary>
    ''' This function calculates the barycentric coords of a point inside a triangle. It works in any dimension. 
    ''' from 2D example
    ''' Ported to VB.NET
    ''' </summary>
    ''' <param name="X1">The A point x coordinate</param>
    ''' <param name="Y1">The A point y coordinate</param>
    ''' <param name="X2">The B point x coordinate</param>
    ''' <param name="Y2">The B point y coordinate</param>
    ''' <param name="X3">The C point x coordinate</param>
    ''' <param name="Y3">The C point y coordinate</param>
    ''' <param name="PointX">The X coordinate of the point to transform</param>
    ''' <param name="PointY">The Y coordinate of the point to transform</param>
    ''' <param name="Alpha">The alpha parameter (1/3)</param>
    ''' <param name="Beta">The beta parameter (1/3)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function Get_Barycentric(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single, ByVal PointX As Single, ByVal PointY As Single, ByRef Alpha As Double, ByRef Beta As Double) As Boolean
        'Le tre coordinate sono 2d e quelle originali nuberiche sono Single

        'x2-x1
        Dim v3v1 As Double = X2 - X1
        'x3-x1
        Dim v5v1 As Double = X3 - X1

        Dim px_v1 As Double
        Dim py_v2 As Double
        Dim y2_y1 As Double
        Dim y3_y1 As Double

        ' Solves P - V1 = Alpha * (V2 - V1) + Beta * (V3 - V1). P is inside when neither Alpha nor
        ' Beta is below a tiny negative tolerance and Alpha + Beta is at most 1, so points on an
        ' edge count as hits. When X2 = X1 the x equation contains only Beta, so Beta comes from x
        ' and Alpha from y, which avoids dividing by zero.
        If v3v1 = 0 Then
            If v5v1 = 0 Then Return False    'Degenerate
            px_v1 = PointX - X1
            Beta = px_v1 / v5v1
            If Beta < -1.0E-14F Then Return False
            If Beta > 1.0 Then Return False
            'Compute alpha 
            y2_y1 = Y2 - Y1
            If y2_y1 = 0 Then Return False   'Degenerate

            py_v2 = PointY - Y1
            y3_y1 = Y3 - Y1

            Alpha = (py_v2 - Beta * y3_y1) / y2_y1
        Else
            y2_y1 = Y2 - Y1
            y3_y1 = Y3 - Y1

            'Compute Beta
            Beta = ((y3_y1) * v3v1) - (v5v1 * (y2_y1))
            ' Cross product of the two edges; zero means the three points are collinear and no
            ' coordinates exist.
            If Beta = 0 Then Return False   'Degenerate

            px_v1 = PointX - X1
            py_v2 = PointY - Y1

            ' For V1 (0,0), V2 (2,0), V3 (0,2) and P (1,1), the determinant is 4 and Beta = 2 / 4
            ' = 0.5. Then Alpha = (1 - 0) / 2 = 0.5, and Alpha + Beta = 1, so P lies on an edge
            ' and counts as inside.
            Beta = ((py_v2 * v3v1) - (px_v1 * y2_y1)) / Beta

            If Beta < -1.0E-14F Then Return False   'The eps are needed because light maps rasterization sometimes gives beta < 0
            If Beta > 1.0 Then Return False
            'Compute alpha 
            Alpha = (px_v1 - Beta * v5v1) / v3v1
        End If

        ' On a False return, Alpha and Beta are left partly computed.
        If Alpha < -1.0E-14F Then Return False
        If (Alpha + Beta) > 1.0 Then Return False

        Return True
    End Function

#End Region

#Region "Add Surface"

    ''' <summary>
    '''   Function that recalculates the normals to the surface
    ''' </summary>
    ''' <param name="HIIndex">Index above the range.</param>
    ''' <param name="LOIndex">Index below the range.</param>
    ''' <remarks></remarks>
    <CanExecAction("Smooth Normals", "", False, Nothing)> _
    Public Sub Get_Surface(Optional ByVal HIIndex As Int32 = 0, Optional ByVal LOIndex As Int32 = -1)
        ' Counts hold the last used index, so a value below 0 means there are no polygons or no
        ' vertices.
        If m_PoligonCount < 0 Or m_VerticesCount < 0 Then Exit Sub
        ' Runs FinishCompute unconditionally, unlike Get_SurfaceAdaptive which checks
        ' m_bFinishComputed first.
        FinishCompute()

        Dim arIndices() As Int32

        ' LOIndex -1 or 0 means up to the last polygon. With HIIndex 2 and m_PoligonCount 5 the
        ' list is {2, 3, 4, 5}.
        If LOIndex = -1 Or LOIndex = 0 Then
            If m_colGroup.Count > 0 Then
                Dim ci As MeshGroup
                For Each ci In m_colGroup
                    ' Each group is smoothed on its own, so a vertex shared by two groups gets a
                    ' separate average on each side and the seam stays sharp. HIIndex is not
                    ' applied on this path.
                    Get_SurfacePrivate(ci.PoligonIndices)
                Next
            Else
                'Resize Answer List
                ReDim arIndices(0 To m_PoligonCount - HIIndex)

                'Populate the scratch list
                For I As Int32 = HIIndex To m_PoligonCount
                    arIndices(I - HIIndex) = I
                Next

                'Effettuo il Calcolo delle normali
                Get_SurfacePrivate(arIndices)

                'Release
                ReDim arIndices(-1)
                Exit Sub
            End If
        Else
            'Resize Answer List
            ReDim arIndices(0 To LOIndex - HIIndex)

            'Populate the scratch list
            For I As Int32 = HIIndex To LOIndex
                arIndices(I - HIIndex) = I
            Next

            'Effettuo il Calcolo delle normali
            Get_SurfacePrivate(arIndices)

            'Release
            ReDim arIndices(-1)
            Exit Sub
        End If

    End Sub

    Private Sub Get_SurfacePrivate(ByRef arIndices() As Int32)
        'Computes the smooth normals of the polygons listed in arIndices()

        'Declarations
        ' Normali temporanee per aggiornamento
        Dim TempVertexNormal() As Point3D
        Dim P As Int32

        'Initialization
        ReDim TempVertexNormal(m_VerticesCount)

        'We re calculate the average normal of each common vertex.
        For I As Int32 = 0 To arIndices.Count - 1
            P = arIndices(I)
            ' Face normals are summed as stored, without normalizing first, so each face weighs in
            ' with the length of its stored normal.
            TempVertexNormal(m_N3DPoligons(P).IVA) += m_N3DNormalsNative(P)
            TempVertexNormal(m_N3DPoligons(P).IVB) += m_N3DNormalsNative(P)
            TempVertexNormal(m_N3DPoligons(P).IVC) += m_N3DNormalsNative(P)
        Next

        'While whe had old smoothed normals correctly normalized now we do it.
        For I As Int32 = 0 To m_VerticesCount
            TempVertexNormal(I).Normalize()
            ' Both smoothing paths store unit normals scaled by 10000000.
            TempVertexNormal(I).ScalarMultiply(10000000.0F)
        Next

        'Passaggio finale per aggiornamento normali
        For I As Int32 = 0 To arIndices.Count - 1
            P = arIndices(I)
            ' Only corners of polygons listed in arIndices are written; smooth normals of other
            ' polygons keep their previous values.
            Me.m_N3DNormalsSmoothNative(P) = TempVertexNormal(m_N3DPoligons(P).IVA)
            Me.m_N3DNormalsSmoothNative(m_PoligonCount + 1 + P) = TempVertexNormal(m_N3DPoligons(P).IVB)
            Me.m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + P) = TempVertexNormal(m_N3DPoligons(P).IVC)
        Next

        'Release
        TempVertexNormal = Nothing

        'Note:
        'VUOL DIRE CHE HO N POLIGONI DI N TRIPLE DI PUNTI
        'OGNI VERTICE Può APPARTENERE AD + POLI ALLORA
        'TROVO I POLI DI UN DATO VERTICE E PER OGNUNO DI LORO
        'CHE MI RESTITUISCE RESTITUISCI LA SUA NORMALE PER OGNUNA
        'TROVATA ALLORA FACCIO LA MEDIA E NORMALIZZO, FINE, ESSE
        'SARANNO LE NUOVE NORMALI SMOOTH PER QUEL VERTICE
        'IL PROCESSO VA RIPETUTO PER TUTTI I VERTICI.

    End Sub

    ''' <summary>
    ''' Computes the normals to the surface of the object needed to its illumination. Thanks to the normals the following algorithms calculate different illuminations for each face of the solid creating an effect of solidity and enlightment.
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' The normal is a comparative value to show the different level of brightness of the surfaces which diverge only relatively.
    ''' Smooth Normal tries to smooth the drastic changes of the brightness in the neighboring surfaces.
    ''' </para>
    ''' <para>
    ''' First of calculating the smooth surfaces, the Poligons of the object must be defined.
    ''' The smooth create a sort of roundness to the normals by creating a smooth transaction of the surface's normals while the sharp changes of the direction and of the normals of the surface create a solid effect.
    ''' </para>
    ''' <list type="table">
    '''   <listheader>
    ''' 	   <term>Method:</term>
    '''     <description>Description:</description>
    ''' 	</listheader>
    ''' <item>
    ''' <term>Get_SurfaceAdaptive</term>
    ''' <description>You can create a real smoothed surface whe all the surfaces are rounded and adapted to each other around the common vertices, but with an adaptive surface you can adjust the roundness or lack thereof according to the neighborhood of each vertex. </description>
    ''' </item>
    ''' <item>
    ''' <term>Get_Surface</term>
    ''' <description>Calculates the average of the normals to the surfaces common to each vertex and to each surface assigning a average of all normals to the vertices</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    ''' <example>
    '''   <code>
    '''' Defines the coordinates of each vertex.
    '''    ShapeMesh1.Add_Vertex(0F, 1F, 0F)
    '''    ShapeMesh1.Add_Vertex(0F, 0F, 1F)
    '''    ShapeMesh1.Add_Vertex(1F, 0F, 0F)
    '''    ShapeMesh1.Add_Vertex(-1F, 0F, 0F)
    '''    ShapeMesh1.Add_Vertex(0F, 0F, -1F)
    '''    ShapeMesh1.Add_Vertex(0F, -1F, 0F)
    '''    'Defines the polygons.
    '''    ShapeMesh1.Add_Poligon(0, 3, 2)
    '''    ShapeMesh1.Add_Poligon(4, 1, 3)
    '''    ShapeMesh1.Add_Poligon(4, 3, 5)
    '''    ShapeMesh1.Add_Poligon(0, 4, 3)
    '''    ShapeMesh1.Add_Poligon(3, 1, 2)
    '''    ShapeMesh1.Add_Poligon(3, 5, 2)
    '''    ShapeMesh1.Add_Poligon(2, 5, 1)
    '''    ShapeMesh1.Add_Poligon(2, 1, 0)
    '''    ShapeMesh1.Add_Poligon(0, 1, 4)
    '''    ShapeMesh1.Add_Poligon(1, 5, 4)
    ''' </code>
    '''   <code>
    ''' 'Calculates the smooth surface and of the normals
    ''' ShapeMesh1.Get_SurfaceAdaptive(30)
    ''' </code>
    ''' </example>
    ''' <example>
    ''' <code>
    ''' 'transforms the object and shows the results
    ''' If (Me.Instance1 IsNot Nothing) Then
    '''        Me.Instance1.Transform(Me.Camera1)
    '''        If (Me.Instance1.NearFarPoligons = True) Then
    '''            Me.Instance1.ComputePrerender(Me.Camera1)
    ''' 
    '''            'Illuminates the surface with the parallel light
    '''            If Me.Terminator = True Then
    ''' 
    '''                 'RenderSolid + AddTerminator
    '''                Me.Instance1.RenderSolid(Me.Camera1, Me.AmbientLight, Me.arParallelLight, Me.arPointLight, Me.arSpotLight, Color.Black, True, False)
    '''                Me.Instance1.AddTerminator()
    '''            Else
    ''' 
    '''                'RenderSolid 
    '''                Me.Instance1.RenderSolid(Me.Camera1, Me.AmbientLight, Me.arParallelLight, Me.arPointLight, Me.arSpotLight, Color.Black, True, False)
    '''            End If
    '''        End If
    ''' End If
    '''   </code>
    ''' </example>
    ''' <param name="Angle">Maximum angle, in degrees, between the faces that are smoothed together.</param>
    <CanExecAction("Smooth Normals Adaptive", "", False, New String() {"Angle;Single;30"})> _
    Public Sub Get_SurfaceAdaptive(ByVal Angle As Single)
        If m_PoligonCount < 0 Or m_VerticesCount < 0 Then Exit Sub

        ' Add_Vertex and the Add_Poligon methods clear m_bFinishComputed, so new geometry makes
        ' this call FinishCompute again before the face normals are read.
        If Not m_bFinishComputed Then FinishCompute()

        Dim arPoly() As tp_NodePoly
        Dim vExists As Boolean
        Dim vNormal As Point3D
        Dim vPolyCount As Int32
        Dim PListTemp() As tp_NodePoly
        Dim PolyIndex As Int32
        Dim Cosin As Single

        ' The cosine falls as the angle grows, so a larger Angle merges more faces. Angle 0 gives
        ' a threshold of 1, which a dot product of unit vectors does not normally exceed, so each
        ' face keeps its own normal.
        Cosin = (System.Math.Cos(Radians(Angle)))

        'Il matrici rappresentano i triangoli adiacenti ad un punto
        'in pratica contano quanti triangoli sono uniti al punto posizionato al (Punti ... Triangoli)
        Dim PList(m_VerticesCount) As List(Of Int32())

        ' One list per vertex, including vertices no polygon uses, so every vertex index found in
        ' a polygon has a list.
        For PC As Int32 = 0 To m_VerticesCount
            PList(PC) = New List(Of Int32())
        Next

        ' Each entry is {polygon, corner}, with corner 0, 1, 2 for A, B, C; the corner later
        ' selects the block of m_N3DNormalsSmoothNative to write.
        For PC As Int32 = 0 To m_PoligonCount
            'Poligoni adiacenti al vertice A
            PList(m_N3DPoligons(PC).IVA).Add(New Int32() {PC, 0})
            'Poligoni adiacenti al vertice B
            PList(m_N3DPoligons(PC).IVB).Add(New Int32() {PC, 1})
            'Poligoni adiacenti al vertice C
            PList(m_N3DPoligons(PC).IVC).Add(New Int32() {PC, 2})
        Next

        'Creazione dei Nuovi Vettori
        For VP = 0 To m_VerticesCount
            PolyIndex = -1

            For Each arI As Int32() In PList(VP)
                PolyIndex += 1
                ReDim Preserve arPoly(PolyIndex)
                arPoly(PolyIndex).PIndex = arI(0)
                arPoly(PolyIndex).VIndex = arI(1)
                arPoly(PolyIndex).Adv = False
            Next

            ' Faces around one vertex are grouped greedily. The first unassigned face is the seed,
            ' and every remaining face within the angle of the seed (not of each other) joins its
            ' group. The group gets one averaged normal, and the unmatched faces go on to the next
            ' pass. The seed is always marked, so each pass shrinks the list and the loop ends.
            Do While PolyIndex > -1
                vPolyCount = arPoly(0).PIndex
                arPoly(0).Adv = True
                vExists = False

                vNormal.X = 0
                vNormal.Y = 0
                vNormal.Z = 0
                Dim vNormal1 As Point3D
                Dim vNormal2 As Point3D

                vNormal1 = m_N3DNormalsNative(vPolyCount)
                vNormal1.Normalize()

                ' Starts at 1 so the seed is not counted here; its normal is added once after the
                ' loop.
                For X As Int32 = 1 To UBound(arPoly)
                    vNormal2 = m_N3DNormalsNative(arPoly(X).PIndex)
                    vNormal2.Normalize()

                    ' Abs makes faces that point the opposite way count as close too. Two faces
                    ' are merged when the angle between their normals is under Angle or over 180
                    ' minus Angle. With Angle 30 the threshold is about 0.866: faces 25 degrees
                    ' apart (dot about 0.906) are merged, but faces 40 degrees apart (about 0.766)
                    ' are not.
                    If System.Math.Abs(vNormal1.DOT(vNormal2)) > Cosin Then
                        vNormal.X += vNormal2.X
                        vNormal.Y += vNormal2.Y
                        vNormal.Z += vNormal2.Z

                        arPoly(X).Adv = True
                        vExists = True
                    End If
                Next

                'Se è trovato un risultato valido allora un pò mischiamo le tre normali
                If vExists Then
                    vNormal.X += vNormal1.X
                    vNormal.Y += vNormal1.Y
                    vNormal.Z += vNormal1.Z
                Else
                    ' A face with no close neighbour at this vertex keeps its own flat normal.
                    vNormal = vNormal1
                End If

                vNormal.Normalize()

                ' Scaled to length 10000000, the same length Get_SurfacePrivate stores, so both
                ' smoothing paths leave interchangeable values.
                vNormal.X *= 10000000
                vNormal.Y *= 10000000
                vNormal.Z *= 10000000

                Erase PListTemp
                PolyIndex = -1
                For T = 0 To UBound(arPoly)
                    If arPoly(T).Adv Then
                        ' Smooth normals are stored as three blocks of PoligonsCount entries, one
                        ' block per corner. Corner A of polygon P sits at P, corner B at
                        ' PoligonsCount + P, and corner C at 2 * PoligonsCount + P. With 10
                        ' polygons, corner B of polygon 3 sits at 13. Every writer of
                        ' m_N3DNormalsSmoothNative in this file uses this layout.
                        m_N3DNormalsSmoothNative((arPoly(T).VIndex * (m_PoligonCount + 1)) + arPoly(T).PIndex) = vNormal
                    Else
                        PolyIndex += 1
                        ReDim Preserve PListTemp(PolyIndex)
                        PListTemp(PolyIndex) = arPoly(T)
                    End If
                Next
                ' arPoly becomes the unmatched faces only. When all are assigned it is Nothing, so
                ' the next vertex starts from an empty list.
                Erase arPoly
                arPoly = PListTemp
            Loop
        Next

        ReDim PList(-1)
        PList = Nothing
    End Sub

#End Region

End Class
End Namespace
