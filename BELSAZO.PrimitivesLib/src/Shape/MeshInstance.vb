' Places one copy of an instance shape at every native vertex of a mesh-capable shape. Both shapes
' arrive through two input connections whose onLinked handlers store them and rebuild the copies.
' The copies are BaseObject entries keyed "k0", "k1", … in a SpeedyInstances collection; they
' share the instance shape, the ScaleInstance scale and, at draw or precalc time, the owning
' instance's material. Scanline and wireframe passes chain each copy's transform under the owning
' instance and draw it, unless the viewport and CheckSimplify let the mesh shape stand in for the
' whole set. For raytracing, Precalc has to run before Get_IntersectRay, because it transforms the
' copies and builds the kd-tree (searched back through Intersects) or the octree that the ray
' query walks.
Imports BELSAZO.Instance.Light
Imports System.Windows.Forms
Imports BELSAZO.Node.Connection

Namespace Shape

    ''' <summary>
    ''' Rappresenta un mesh array.
    ''' </summary>
    Public Class MeshInstance
        Inherits BELSAZO.Shape.Mesh
        Implements IParentPrimitive

        ''' <summary>
        ''' Picks the shading call that ScanLine forwards to each copy's shape, so Gouraud and Phong
        ''' share one loop.
        ''' </summary>
        Private Enum enumScanLine
            Gouraud = 1
            Phong = 2
        End Enum
        ''' <summary>
        ''' Shape shared by every copy. Only the ShapeInstance connection handler assigns it, and
        ''' its ShapeUpdated event re-runs CheckSimplify.
        ''' </summary>
        Private WithEvents m_ShapeInstance As BELSAZO.Shape.BaseShape
        ''' <summary>
        ''' Shape whose native vertices give the copy positions. Its ShapeUpdated event resizes this
        ''' node's box and rebuilds every copy.
        ''' </summary>
        Private WithEvents m_ShapeMesh As BELSAZO.Shape.BaseShape

        ''' <summary>
        ''' Read only by Get_IntersectRay. Precalc builds the octree from RTParameters alone,
        ''' whatever this flag holds.
        ''' </summary>
        Private m_bOcTree As Boolean

        ''' <summary>
        ''' Scale given to every copy, both in CreateInstance and whenever ScaleInstance is set.
        ''' </summary>
        Private m_ScaleInstance As Point3D
        ''' <summary>
        ''' The copies, keyed "k" plus their vertex index. Parent points at the owning instance's
        ''' grandparent only during a draw pass and is Nothing otherwise.
        ''' </summary>
        Private WithEvents m_colInstance As SpeedyInstances

        ''' <summary>
        ''' Rebuilt by CreateOctree on each Precalc that chooses the octree. Disposed and replaced,
        ''' never reused.
        ''' </summary>
        Private m_OcTree As BELSAZO.Octree.OctreeScene
        ''' <summary>
        ''' Built by CreateKdtree. Its leaf indices point into m_Primitives, not into m_colInstance.
        ''' </summary>
        Private m_KDTreeScreen As KDTree.KdTreeAccel
        ''' <summary>
        ''' Last material pushed to the copies. ScanLine and Precalc compare it with the owning
        ''' instance's material and reassign the copies only on a change; ReInitialize sets it to
        ''' Nothing so the next pass pushes again.
        ''' </summary>
        Private m_MaterialInstance As Material.BaseMaterial
        ''' <summary>
        ''' Result of CheckSimplify. When true and the viewport allows simplification, the mesh
        ''' shape is drawn once instead of every copy.
        ''' </summary>
        Private m_UseSemplifyShape As Boolean = False
        ''' <summary>
        ''' Helper object created once in ReInitialize. The ShapeInstance handler keeps it bound to
        ''' the newest linked instance shape.
        ''' </summary>
        Private m_AppoInstance As Instance.BaseObject
        ''' <summary>
        ''' Raised by Precalc with whole percentages, only when the value rises.
        ''' </summary>
        Public Event onPrecalcRaytracing(ByRef Percentage As Integer)
        ''' <summary>
        ''' The instance mesh's own MinPolyForSemplify, saved before CheckSimplify overrides it.
        ''' Zero means nothing is saved, so CheckSimplify restores it only when it is above zero.
        ''' </summary>
        Private m_oldSemplifyShape As Integer = 0

#Region "Connection"
        ''' <summary>
        ''' These replace the base node's inputs of the same names. CanFlow is False on both, and
        ''' their onLinked events drive all shape changes.
        ''' </summary>
        Private WithEvents m_ConnShapeInstance As Node.Connection.BaseShape
        Private WithEvents m_ConnShapeMesh As Node.Connection.BaseShape
        ''' <summary>
        ''' Compact array filled by CreateKdtree in the same order as the boxes given to the tree,
        ''' so a tree index picks the matching copy.
        ''' </summary>
        Private m_Primitives As Instance.BaseInstance()
#End Region

        ''' <summary>
        ''' Default copy scale is 0.05 on each axis.
        ''' </summary>
        Public Sub New()
            Me.New(New Point3D(0.05F, 0.05F, 0.05F))
        End Sub

        ''' <summary>
        ''' Initialize runs first so the collection exists before any link can fire a handler that
        ''' fills it.
        ''' </summary>
        Public Sub New(ByVal v_ScaleInstance As Point3D)
            MyBase.New()

            Initialize()

            ' The inherited connection under this key is removed first, so the Add that follows
            ' does not collide with it, and the WithEvents field then receives its onLinked
            ' events.
            Me.m_colInConnection.Remove("ShapeInstance")
            Me.m_ConnShapeInstance = New BaseShape(Me)
            Me.m_ConnShapeInstance.CanFlow = False
            Me.m_colInConnection.Add(Me.m_ConnShapeInstance, "ShapeInstance", False)


            Me.m_colInConnection.Remove("ShapeMesh")
            Me.m_ConnShapeMesh = New BaseShape(Me)
            Me.m_ConnShapeMesh.CanFlow = False
            Me.m_colInConnection.Add(Me.m_ConnShapeMesh, "ShapeMesh", False)


            ' Octree traversal is allowed by default. Get_IntersectRay still needs
            ' RTParameters.Octree set and Kdtree cleared.
            Me.m_bOcTree = True

            Me.m_ScaleInstance = v_ScaleInstance
        End Sub

        ''' <summary>
        ''' The mesh is linked before the instance shape. If the mesh handler has already run when
        ''' the instance shape arrives, the instance handler calls CreateInstance at once.
        ''' </summary>
        Public Sub New(ByVal v_ShapeMesh As BELSAZO.Shape.Mesh, ByVal v_ShapeInstance As BELSAZO.Shape.BaseShape)
            Me.New(New Point3D(0.05F, 0.05F, 0.05F))
            Me.ShapeMesh = v_ShapeMesh
            Me.ShapeInstance = v_ShapeInstance
        End Sub

        ''' <summary>
        ''' Sets the node name and empties the copy set. Both the constructor and Clear use it.
        ''' </summary>
        Private Sub Initialize()
            Me.m_Name = "MeshInstance"
            ReInitialize()
        End Sub

        ''' <summary>
        ''' On the first call it creates the collection and the helper object. Later calls detach
        ''' shape and material from every copy before dropping them, so no removed copy still points
        ''' at the shared instance shape or material.
        ''' </summary>
        Private Sub ReInitialize()
            Dim i, n As Integer

            Try
                If Me.m_colInstance Is Nothing Then
                    Me.m_colInstance = New SpeedyInstances
                    Me.m_AppoInstance = New Instance.BaseObject
                Else
                    For Each objInstance As Instance.BaseInstance In Me.m_colInstance
                        objInstance.SetShapeNoConnection(Nothing)
                        objInstance.SetMaterialNoConnection(Nothing)
                    Next


                    ' The count is read before the loop because each Remove lowers it.
                    n = Me.m_colInstance.Count
                    For i = 0 To n - 1
                        Me.m_colInstance.Remove("k" & CStr(i))
                    Next
                    ' Clear empties anything the keyed removals left behind.
                    Me.m_colInstance.Clear()
                End If


                Me.m_MaterialInstance = Nothing

                ' Resets Parent as well, since a draw pass that threw could have left it set.
                Me.m_colInstance.Parent = Nothing

            Catch ex As System.Exception
                ' Any failure is rethrown wrapped in the library's own exception type, the same
                ' pattern as elsewhere in the class.
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clears the base geometry and drops the copies. The connection fields and the linked
        ''' shape fields are left as they are.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()

            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' With disposing True, the copies are detached through ReInitialize before the collection
        ''' is disposed, then both trees and both linked shapes are disposed. Fields are set to
        ''' Nothing in either case, and the base Dispose is called even on a repeat call.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If Me.m_colInstance IsNot Nothing Then
                        ReInitialize()
                        Me.m_colInstance.Dispose()
                    End If
                    If Not Me.m_OcTree Is Nothing Then Me.m_OcTree.Dispose()
                    If Not Me.m_KDTreeScreen Is Nothing Then Me.m_KDTreeScreen.Dispose()

                    If Me.m_ShapeInstance IsNot Nothing Then
                        Me.m_ShapeInstance.Dispose()
                    End If
                    If Me.m_ShapeMesh IsNot Nothing Then
                        Me.m_ShapeMesh.Dispose()
                    End If
                End If

                m_colInstance = Nothing

                Me.m_OcTree = Nothing
                Me.m_KDTreeScreen = Nothing

                Me.m_ShapeInstance = Nothing
                Me.m_ShapeMesh = Nothing
                Me.m_MaterialInstance = Nothing
            End If
            MyBase.Dispose(disposing)

            m_Disposed = True
        End Sub


        ''' <summary>
        ''' This is read only by Get_IntersectRay, which uses octree traversal when it is true,
        ''' RTParameters.Kdtree is false and RTParameters.Octree is true.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property OcTree() As Boolean
            Get
                ' Only Get_IntersectRay reads this value.
                Return Me.m_bOcTree
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bOcTree = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter never writes m_ShapeInstance. It only links the input connection to the
        ''' shape's "Shape" output, and Nothing unlinks it; the field changes in
        ''' m_ConnShapeInstance_onLinked.
        ''' </summary>
        <System.ComponentModel.DefaultValue(CObj(Nothing))> _
        Public Property ShapeInstance() As BELSAZO.Shape.BaseShape
            Get
                Return Me.m_ShapeInstance
            End Get
            Set(ByVal Value As BELSAZO.Shape.BaseShape)
                If Value Is Nothing = False Then
                    Me.m_ConnShapeInstance.LinkedConnection = CType(Value.OutConnections("Shape"), BaseShape)
                Else
                    Me.m_ConnShapeInstance.LinkedConnection = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like ShapeInstance, the setter only links or unlinks the connection;
        ''' m_ConnShapeMesh_onLinked stores the shape.
        ''' </summary>
        <System.ComponentModel.DefaultValue(CObj(Nothing))> _
        Public Property ShapeMesh() As BELSAZO.Shape.BaseShape
            Get
                Return Me.m_ShapeMesh
            End Get
            Set(ByVal Value As BELSAZO.Shape.BaseShape)
                If Value Is Nothing = False Then
                    ' Only a Mesh or an ICanReturnMesh can supply vertex positions. Any other
                    ' shape throws ShapeNotMesh before the link is touched.
                    If Not TypeOf Value Is BELSAZO.Shape.Mesh AndAlso Not TypeOf Value Is BELSAZO.Shape.ICanReturnMesh Then
                        Throw New BELSAZO.PrimitivesLib.MeshInstance.ShapeNotMesh()
                    End If

                    Me.m_ConnShapeMesh.LinkedConnection = CType(Value.OutConnections("Shape"), BaseShape)
                Else
                    Me.m_ConnShapeMesh.LinkedConnection = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Polygon count of one copy's shape, taken through the Mesh property first so a shape that
        ''' is both types reports its returned mesh. A shape of neither kind counts as 12.
        ''' </summary>
        Private Function getPolyInstanceCount() As Integer
            Dim l_Count As Integer = 1
            If TypeOf Me.m_ShapeInstance Is BELSAZO.Shape.ICanReturnMesh Then
                l_Count = CType(Me.m_ShapeInstance, BELSAZO.Shape.ICanReturnMesh).Mesh.PoligonsCount
            ElseIf TypeOf Me.m_ShapeInstance Is BELSAZO.Shape.Mesh Then
                l_Count = CType(Me.m_ShapeInstance, BELSAZO.Shape.Mesh).PoligonsCount
            Else
                l_Count = 12
            End If

            Return l_Count
        End Function

        ''' <summary>
        ''' Decides whether the whole set may be drawn as the mesh shape, and may lower the instance
        ''' mesh's own simplify threshold instead. For example, 200 copies of a 500-polygon mesh
        ''' that simplifies to 40, with MinPolyForSemplify 20000: the total of 100000 passes the
        ''' limit, but 200 × 40 = 8000 does not, so the flag ends False and the mesh threshold
        ''' becomes 40, its old value saved. With 1000 copies, 40000 exceeds 20000 and the flag
        ''' stays True.
        ''' </summary>
        Private Sub CheckSimplify()
            Dim mesh As BELSAZO.Shape.Mesh = TryCast(Me.m_ShapeInstance, BELSAZO.Shape.Mesh)

            If Not mesh Is Nothing Then
                ' Any earlier override is undone first, so each evaluation starts from the mesh's
                ' own threshold.
                If Me.m_oldSemplifyShape > 0 Then
                    mesh.MinPolyForSemplify = Me.m_oldSemplifyShape
                    Me.m_oldSemplifyShape = 0
                End If
            End If

            ' PoligonsCount is the per-copy count times the number of copies, so an empty set
            ' never passes.
            Me.m_UseSemplifyShape = Me.PoligonsCount > Me.MinPolyForSemplify

            If Me.m_UseSemplifyShape Then
                Dim iPoly As Integer = getPolyInstanceCount()

                Dim iPolySempl As Integer = 12 'Meglio così perchè in automatico con il Phong si vede fatto di strisce e fa vomitare

                If Not mesh Is Nothing Then
                    ' Only a Mesh reports its simplified count; an ICanReturnMesh instance keeps
                    ' 12.
                    iPolySempl = mesh.getSemplifyPolygonCount()
                End If

                If iPoly > iPolySempl Then
                    ' The set is drawn as one shape only if even the simplified copies together
                    ' would exceed the limit.
                    Me.m_UseSemplifyShape = Me.m_colInstance.Count * iPolySempl > Me.MinPolyForSemplify

                    If Me.m_UseSemplifyShape = False AndAlso Not mesh Is Nothing Then
                        ' The original threshold is saved only once, so a second override cannot
                        ' save the lowered value.
                        If Me.m_oldSemplifyShape = 0 Then
                            Me.m_oldSemplifyShape = mesh.MinPolyForSemplify
                        End If
                        mesh.MinPolyForSemplify = iPolySempl
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Per-copy polygon count times the number of copies, computed in Int64 and clamped. For
        ''' example, 100000 polygons × 30000 copies = 3e9, which is above Int32.MaxValue, so
        ''' 2147483647 is returned. A shape of neither kind counts 1 per copy here, and an empty set
        ''' gives 0.
        ''' </summary>
        Public Overrides ReadOnly Property PoligonsCount() As Integer
            Get
                Dim l_Count As Integer = 1
                If TypeOf Me.m_ShapeInstance Is BELSAZO.Shape.ICanReturnMesh Then
                    l_Count = CType(Me.m_ShapeInstance, BELSAZO.Shape.ICanReturnMesh).Mesh.PoligonsCount
                ElseIf TypeOf Me.m_ShapeInstance Is BELSAZO.Shape.Mesh Then
                    l_Count = CType(Me.m_ShapeInstance, BELSAZO.Shape.Mesh).PoligonsCount
                End If

                If Convert.ToInt64(l_Count) * Convert.ToInt64(Me.m_colInstance.Count) > Int32.MaxValue Then
                    l_Count = Int32.MaxValue
                Else
                    l_Count *= Me.m_colInstance.Count
                End If

                Return l_Count
            End Get
        End Property

        ''' <summary>
        ''' Same product and clamp as PoligonsCount, using vertex counts.
        ''' </summary>
        Public Overrides ReadOnly Property VerticesCount() As Integer
            Get
                Dim l_Count As Integer = 1
                If TypeOf Me.m_ShapeInstance Is BELSAZO.Shape.ICanReturnMesh Then
                    l_Count = CType(Me.m_ShapeInstance, BELSAZO.Shape.ICanReturnMesh).Mesh.VerticesCount
                ElseIf TypeOf Me.m_ShapeInstance Is BELSAZO.Shape.Mesh Then
                    l_Count = CType(Me.m_ShapeInstance, BELSAZO.Shape.Mesh).VerticesCount
                End If

                If Convert.ToInt64(l_Count) * Convert.ToInt64(Me.m_colInstance.Count) > Int32.MaxValue Then
                    l_Count = Int32.MaxValue
                Else
                    l_Count *= Me.m_colInstance.Count
                End If

                Return l_Count
            End Get
        End Property

        ''' <summary>
        ''' Storing a new scale rescales every existing copy, then raises the node's update.
        ''' </summary>
        Public Property ScaleInstance() As Point3D
            Get
                Return Me.m_ScaleInstance
            End Get
            Set(ByVal Value As Point3D)
                Me.m_ScaleInstance = Value

                ' The copy updates run between LockPush and UnLockPush on the global undo manager.
                ' UnLockPush sits in Finally, so the lock is released even when a copy throws.
                Dim l_UndoCounter As Integer = Undo.UndoModule.g_UndoManager.LockPush

                Try
                    For Each objInstance As Instance.BaseObject In Me.m_colInstance
                        objInstance.Scale = Me.m_ScaleInstance
                    Next

                    Me.Fire_UpdateEvent()
                Catch ex As System.Exception
                    Throw New BELSAZO.Exception.Exception(ex)
                Finally
                    Undo.UndoModule.g_UndoManager.UnLockPush(l_UndoCounter)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the set from scratch: ReInitialize drops the old copies, then one copy is made
        ''' per native vertex of the mesh shape. If either shape is missing the set stays empty, but
        ''' CheckSimplify and the update event still run.
        ''' </summary>
        Private Sub CreateInstance()
            Dim l_UndoCounter As Integer = Undo.UndoModule.g_UndoManager.LockPush
            Dim objInstance As Instance.BaseObject
            Try
                ProgressDialog.StartProgress()

                ReInitialize()

                If Not Me.m_ShapeMesh Is Nothing Then
                    If Not Me.m_ShapeInstance Is Nothing Then

                        Dim arVertices As Point3D() = New Point3D() {}
                        ' A direct Mesh is tested first here, while the count helpers test
                        ' ICanReturnMesh first.
                        If TypeOf Me.m_ShapeMesh Is BELSAZO.Shape.Mesh Then
                            arVertices = CType(Me.m_ShapeMesh, BELSAZO.Shape.Mesh).GetArrayVerticesNative()
                        ElseIf TypeOf Me.m_ShapeMesh Is BELSAZO.Shape.ICanReturnMesh Then
                            arVertices = CType(Me.m_ShapeMesh, BELSAZO.Shape.ICanReturnMesh).Mesh.GetArrayVerticesNative()
                        End If

                        ' Repeated vertices give copies stacked at the same position. An empty
                        ' vertex array gives no copies.
                        Dim n As Integer = arVertices.Length
                        For i As Integer = 0 To n - 1
                            objInstance = New Instance.BaseObject
                            ' Each channel is Rnd() scaled to the range 0 to 255, so every copy
                            ' gets its own random colour.
                            objInstance.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(CInt(Rnd() * 255), CInt(Rnd() * 255), CInt(Rnd() * 255)))
                            objInstance.SetShapeNoConnection(Me.m_ShapeInstance)
                            objInstance.Scale = Me.m_ScaleInstance
                            objInstance.Position = arVertices(i)
                            ' The key scheme "k" plus index is the one ReInitialize removes by.
                            Me.m_colInstance.SpeedyAdd(objInstance, "k" & CStr(i))

                            If i Mod 100 <> 0 Then
                                ProgressDialog.ProgressValue = (i / n) * 100 * 10
                                Application.DoEvents()
                            End If
                        Next
                    End If
                End If

                ' Simplification depends on the new copy count, so it is re-evaluated after the
                ' rebuild.
                CheckSimplify()

                Me.Fire_UpdateEvent()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            Finally
                ' Progress and the undo lock are released whether or not the rebuild succeeded.
                ProgressDialog.EndProgress()
                Undo.UndoModule.g_UndoManager.UnLockPush(l_UndoCounter)
            End Try
        End Sub

        ''' <summary>
        ''' The node's own geometry is a one-by-one tessellated box sized to the mesh shape's native
        ''' bound. It is rebuilt and all copies are regenerated, because their positions come from
        ''' the changed vertices.
        ''' </summary>
        Private Sub m_ShapeMesh_ShapeUpdated(ByVal sender As Object) Handles m_ShapeMesh.ShapeUpdated
            MyBase.BuildFromMesh(New BELSAZO.Shape.Primitive.Box(New BELSAZO.Shape.UVTessellation(1, 1), Me.m_ShapeMesh.BoundNative.Size))
            Me.CreateInstance()
        End Sub


        ''' <summary>
        ''' When the viewport and m_UseSemplifyShape both allow it, the mesh shape is Phong-shaded
        ''' once with the owning instance, whichever mode was asked for. Otherwise each copy with a
        ''' shape is transformed under the owner and shaded with the chosen mode.
        ''' </summary>
        Private Sub ScanLine( _
                    ByVal v_ScanLine As enumScanLine, _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objCamera As Instance.BaseCamera, _
                    ByRef objViewPort As Viewport, _
                    ByRef colLights() As Instance.Light _
                )
            If objViewPort.UseSemplifyShape Then
                If Me.m_UseSemplifyShape Then
                    Me.m_ShapeMesh.Phong(objInstance, objCamera, objViewPort, colLights)

                    Return
                End If
            End If

            Dim flagChangeMaterial As Boolean = False
            ' The copies take the owning instance's material only when it differs from the last
            ' one pushed, so most frames skip the loop.
            If Me.m_MaterialInstance Is Nothing = False Then
                If Me.m_MaterialInstance.Equals(objInstance.Material) = False Then
                    Me.m_MaterialInstance = objInstance.Material
                    flagChangeMaterial = True
                End If
            Else
                Me.m_MaterialInstance = objInstance.Material
                flagChangeMaterial = True
            End If

            If flagChangeMaterial Then
                For Each objObject As Instance.BaseObject In Me.m_colInstance
                    objObject.SetMaterialNoConnection(Me.m_MaterialInstance)
                Next
            End If

            ' For the length of the pass the collection's Parent is the owning instance's
            ' grandparent; it is reset to Nothing after the loop.
            Me.m_colInstance.Parent = objInstance.Parent.Parent

            For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                If Not objPrimitive.Shape Is Nothing Then
                    ' The copy's transform chain must be rebuilt under the current owner before
                    ' Transform projects it with the camera.
                    Me.Update_TransformationList(objPrimitive, objInstance)
                    objPrimitive.Transform(objCamera)

                    Select Case v_ScanLine
                        Case enumScanLine.Gouraud
                            objPrimitive.Shape.Gouraud(objPrimitive, objCamera, objViewPort, colLights)
                        Case enumScanLine.Phong
                            objPrimitive.Shape.Phong(objPrimitive, objCamera, objViewPort, colLights)

                    End Select
                End If
            Next

            Me.m_colInstance.Parent = Nothing
        End Sub

        ''' <summary>
        ''' Routes to the shared ScanLine loop in Gouraud mode.
        ''' </summary>
        Public Overrides Sub Gouraud( _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objCamera As Instance.BaseCamera, _
                    ByRef objViewPort As Viewport, _
                    ByRef colLights() As Instance.Light _
                )
            ScanLine(enumScanLine.Gouraud, objInstance, objCamera, objViewPort, colLights)
        End Sub

        ''' <summary>
        ''' Routes to the shared ScanLine loop in Phong mode.
        ''' </summary>
        Public Overrides Sub Phong( _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objCamera As Instance.BaseCamera, _
                    ByRef objViewPort As Viewport, _
                    ByRef colLights() As Instance.Light _
                )
            ScanLine(enumScanLine.Phong, objInstance, objCamera, objViewPort, colLights)
        End Sub

        Public Overrides Sub get_PolygonsToRender( _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objCamera As Instance.BaseCamera, _
                    ByRef iCount As Integer, _
                    ByRef dMin As Single, _
                    ByRef dMax As Single, _
                    ByRef arDistance() As Single, _
                    ByRef arSortID() As BELSAZO.Shape.Mesh.tpSortPolygons _
                )
        End Sub

        ''' <summary>
        ''' Same flow as ScanLine without the material sync. With no mesh shape linked, the base
        ''' wireframe of the node's own geometry is drawn instead.
        ''' </summary>
        Public Overrides Sub WireFrame( _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objCamera As Instance.BaseCamera, _
                    ByRef objViewPort As Viewport, _
                    Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing _
                )

            If Not Me.m_ShapeMesh Is Nothing Then
                If objViewPort.UseSemplifyShape Then
                    If Me.m_UseSemplifyShape Then
                        Me.m_ShapeMesh.WireFrame(objInstance, objCamera, objViewPort, GP)

                        Return
                    End If
                End If

                Me.m_colInstance.Parent = objInstance.Parent.Parent

                For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                    If Not objPrimitive.Shape Is Nothing Then
                        Me.Update_TransformationList(objPrimitive, objInstance)
                        objPrimitive.Transform(objCamera)
                        objPrimitive.Shape.WireFrame(objPrimitive, objCamera, objViewPort, GP)
                    End If
                Next

                Me.m_colInstance.Parent = Nothing
            Else
                MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
            End If

        End Sub

        ''' <summary>
        ''' Returns only two points, the minimum and maximum corners of the copies' combined
        ''' transformed bound. It needs both shapes linked and at least one copy; otherwise the
        ''' array is empty.
        ''' </summary>
        Public Overrides Function GetArrayVerticesNative() As Point3D()
            Dim Vertices As Point3D() = New Point3D() {}

            If Not Me.m_ShapeInstance Is Nothing And _
                    Not Me.m_ShapeMesh Is Nothing And _
                    Me.m_colInstance.Count > 0 _
            Then
                Dim bbox As BoundingBox = Me.getBBoxMeshInstance()


                Vertices = New Point3D() {New Point3D(bbox.XMin, bbox.YMin, bbox.ZMin), New Point3D(bbox.XMax, bbox.YMax, bbox.ZMax)}

            End If

            Return Vertices
        End Function

        ''' <summary>
        ''' Picking tests the mesh shape's geometry with the owning instance, not the individual
        ''' copies.
        ''' </summary>
        Public Overrides Function HitTest( _
                    ByVal X As Integer, _
                    ByVal Y As Integer, _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objCamera As Instance.BaseCamera _
                ) As Single
            If Me.m_ShapeMesh Is Nothing = False Then
                Return Me.m_ShapeMesh.HitTest(X, Y, objInstance, objCamera)
            Else
                Return MyBase.HitTest(X, Y, objInstance, objCamera)
            End If
        End Function

        ''' <summary>
        ''' Forwards to the mesh shape when one is linked, otherwise to the base geometry.
        ''' </summary>
        Public Overrides Sub FinishCompute()
            If Me.m_ShapeMesh Is Nothing = False Then
                Me.m_ShapeMesh.FinishCompute()
            Else
                MyBase.FinishCompute()
            End If
        End Sub


        ''' <summary>
        ''' Finds the nearest copy hit. It uses the kd-tree when RTParameters.Kdtree is set, the
        ''' octree when OcTree and RTParameters.Octree are both set, and otherwise tests every copy.
        ''' A hit must be strictly nearer than RT_MaxLenght, so a miss returns a point whose
        ''' Distance is still RT_MaxLenght.
        ''' </summary>
        Public Overrides Function Get_IntersectRay(ByVal objInstance As Instance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
            Dim currIntersetionPoint As New IntersectionPoint(Me)
            Dim markerIntersectionPoint As New IntersectionPoint(Me)

            markerIntersectionPoint.Distance = Scene.RT_MaxLenght

            If RTParameters.Kdtree Then
                markerIntersectionPoint.IntersectionCount = 0
                markerIntersectionPoint.RTParameters = RTParameters
                markerIntersectionPoint.t = Scene.RT_MaxLenght
                markerIntersectionPoint.Distance = Scene.RT_MaxLenght
                ' A fresh dictionary per ray lets Intersects skip copies the tree hands over more
                ' than once.
                markerIntersectionPoint.checked = New Dictionary(Of Integer, Integer)

                ' The tree fills the marker through this class's Intersects callback, which relies
                ' on Precalc having built the tree.
                Me.m_KDTreeScreen.Intersect(v_RTRay, markerIntersectionPoint)
            ElseIf Me.m_bOcTree AndAlso RTParameters.Octree Then
                ' Only the copies in octree cells crossed by the ray origin and direction are
                ' tested.
                For Each objPrimitive As Instance.BaseObject In Me.m_OcTree.Traversal(v_RTRay.O, v_RTRay.D)
                    If Not objPrimitive.Shape Is Nothing Then

                        currIntersetionPoint = objPrimitive.Shape.Get_IntersectRay(objPrimitive, v_RTRay, RTParameters)

                        If currIntersetionPoint.Distance < markerIntersectionPoint.Distance And currIntersetionPoint.Distance < Scene.RT_MaxLenght Then
                            markerIntersectionPoint = currIntersetionPoint
                            ' The result names the copy, not the owner, so later shading uses that
                            ' copy's transform and material.
                            markerIntersectionPoint.Instance = objPrimitive
                        End If
                    End If
                Next
            Else
                For Each objPrimitive As Instance.BaseObject In Me.m_colInstance
                    If Not objPrimitive.Shape Is Nothing Then

                        currIntersetionPoint = objPrimitive.Shape.Get_IntersectRay(objPrimitive, v_RTRay, RTParameters)

                        If currIntersetionPoint.Distance < markerIntersectionPoint.Distance And currIntersetionPoint.Distance < Scene.RT_MaxLenght Then
                            markerIntersectionPoint = currIntersetionPoint
                            markerIntersectionPoint.Instance = objPrimitive
                        End If
                    End If
                Next
            End If

            Return markerIntersectionPoint
        End Function

        ''' <summary>
        ''' Stores on the owning instance the union of all copies' transformed bounds, grown by its
        ''' diagonal times IncrementTollerance. An empty set leaves BoundingBox.Default before the
        ''' growth.
        ''' </summary>
        Private Sub PrecalTransformedBox(ByVal CurrentInstance As Instance.BaseInstance)
            Dim bbox As BoundingBox = BoundingBox.Default

            For Each objInstnce As Instance.BaseInstance In Me.m_colInstance
                With objInstnce
                    bbox += .TransformedBoundBox
                End With
            Next

            bbox.Increment(bbox.Diagonal * BoundingBox.IncrementTollerance)
            CurrentInstance.Set_TransformedBoundBox(bbox)
        End Sub

        ''' <summary>
        ''' Disposes any previous octree, then builds a new one rooted at the copies' combined
        ''' bound. Depth and minimum element count come from RTParameters, and Release runs only
        ''' after every copy has been added.
        ''' </summary>
        Private Sub CreateOctree(ByVal objCamera As Instance.BaseCamera, ByVal RTParameters As Scene.RT_Parameters, ByVal CurrentInstance As Instance.BaseInstance)
            If Not Me.m_OcTree Is Nothing Then Me.m_OcTree.Dispose()
            Me.m_OcTree = New BELSAZO.Octree.OctreeScene()

            Me.m_OcTree.MaxDepth = RTParameters.Octree_Scene_Depth
            Me.m_OcTree.MinFindElements = RTParameters.Octree_Scene_MinFoundElements

            Dim bbox As BoundingBox = getBBoxMeshInstance()
            Me.m_OcTree.ResetRoot(bbox)

            For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                With objPrimitive
                    Me.m_OcTree.Add(objPrimitive, objPrimitive.TransformedBoundBox)
                End With
            Next

            Me.m_OcTree.Release()
        End Sub

        ''' <summary>
        ''' Kd-tree callback. Indices name candidates in m_Primitives; each is tested at most once
        ''' per ray through the checked dictionary, and every improvement is written straight into
        ''' IntClosestPoint. It returns True if any candidate came nearer.
        ''' </summary>
        Public Function Intersects(ByRef Indices() As Integer, ByVal v_RTRay As Ray, ByRef IntClosestPoint As IntersectionPoint) As Boolean Implements IParentPrimitive.Intersects
            Dim index As Integer


            Dim currIntersetionPoint As New IntersectionPoint(Me)
            Dim markerIntersectionPoint As Boolean = False
            Dim objPrimitive As Instance.BaseInstance
            Dim n As Integer = Indices.Count - 1

            Dim RTParameters As Scene.RT_Parameters = IntClosestPoint.RTParameters
            Dim PrevIntersection As Point3D = IntClosestPoint.P
            Dim PredDistance As Single = IntClosestPoint.Distance

            For i As Integer = 0 To n
                index = Indices(i)

                ' The dictionary is shared across leaves for this ray, so a copy spanning several
                ' leaves is skipped after its first test.
                If IntClosestPoint.checked.Count > 0 Then
                    If IntClosestPoint.checked.ContainsKey(index) Then
                        Continue For
                    End If
                End If
                IntClosestPoint.checked.Add(index, index)

                objPrimitive = Me.m_Primitives(index)

                ' Each test is given the best point and distance found so far through the ray.
                v_RTRay.PrevIntersection = PrevIntersection
                v_RTRay.PrevIntersectDistance = PredDistance

                currIntersetionPoint = objPrimitive.Shape.Get_IntersectRay(objPrimitive, v_RTRay, RTParameters)

                If currIntersetionPoint.Distance < IntClosestPoint.Distance And currIntersetionPoint.Distance < Scene.RT_MaxLenght Then
                    markerIntersectionPoint = True

                    IntClosestPoint.Distance = currIntersetionPoint.Distance

                    PredDistance = currIntersetionPoint.Distance
                    PrevIntersection = currIntersetionPoint.P

                    IntClosestPoint.t = currIntersetionPoint.t
                    IntClosestPoint.N = currIntersetionPoint.N
                    IntClosestPoint.P = currIntersetionPoint.P

                    IntClosestPoint.IntersectionCount = currIntersetionPoint.IntersectionCount
                    IntClosestPoint.SubIndex = currIntersetionPoint.SubIndex
                    IntClosestPoint.UV = currIntersetionPoint.UV
                    IntClosestPoint.Instance = objPrimitive


                    ' For shadow rays, an opaque hit within ShadowCheckLength ends the search; a
                    ' copy without a material counts as opaque. A transparent hit lets the loop
                    ' continue.
                    If currIntersetionPoint.Distance <= v_RTRay.ShadowCheckLength Then
                        Dim TrasparentMaterial As Boolean = False
                        If Not objPrimitive.Material Is Nothing Then
                            TrasparentMaterial = objPrimitive.Material.Trasparent
                        End If

                        If TrasparentMaterial = False Then
                            Exit For
                        End If
                    End If
                End If
            Next

            Return markerIntersectionPoint
        End Function

        ''' <summary>
        ''' Collects the visible, renderable, scanline-capable copies that have a shape and are not
        ''' the camera, then builds a fresh kd-tree over their transformed boxes. Me is passed so
        ''' the tree calls back into Intersects.
        ''' </summary>
        Private Sub CreateKdtree(ByVal objCamera As Instance.BaseCamera, ByVal RTParameters As Scene.RT_Parameters)
            Dim ArrVerticiesCount As Integer = -1
            Dim arPrimitives() As Instance.BaseInstance = New Instance.BaseInstance() {}
            Dim arBboxes As BoundingBox() = New BoundingBox() {}

            For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                With objPrimitive
                    If .Visible Then
                        If Not .Shape Is Nothing Then
                            If Not .Equals(objCamera) Then
                                If .CanRender Then
                                    If .CanRenderScanline Then

                                        Dim currPrimBounds As BoundingBox = .TransformedBoundBox()
                                        ArrVerticiesCount = ArrVerticiesCount + 1

                                        ' The arrays grow by doubling the upper bound. Copies at
                                        ' index 0, 1 and 3 resize them to lengths 1, 3 and 7.
                                        If arBboxes.Length < ArrVerticiesCount + 1 Then
                                            ReDim Preserve arBboxes(ArrVerticiesCount * 2)
                                            ReDim Preserve arPrimitives(ArrVerticiesCount * 2)
                                        End If

                                        arBboxes(ArrVerticiesCount) = currPrimBounds
                                        arPrimitives(ArrVerticiesCount) = objPrimitive
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next

            ' Trims to the used length. With no candidates the upper bound is −1, which gives
            ' empty arrays.
            ReDim Preserve arBboxes(ArrVerticiesCount)
            ReDim Preserve arPrimitives(ArrVerticiesCount)

            ' Kept alongside the tree so that an index in a tree leaf finds the same copy whose
            ' box was passed at that index.
            Me.m_Primitives = arPrimitives
            Dim iMaxDepth As Integer = 80
            Dim iMinPrims As Integer = 1
            Dim fIsectCost As Single = 0.5
            Dim iTraversalCost As Integer = 1
            Dim iMaxPrims As Integer = -1

            If Me.m_KDTreeScreen Is Nothing = False Then
                Me.m_KDTreeScreen.Dispose()
            End If
            Me.m_KDTreeScreen = New KDTree.KdTreeAccel(Me, arBboxes, iMaxDepth, iMinPrims, fIsectCost, iTraversalCost, iMaxPrims)
        End Sub

        ''' <summary>
        ''' Grows a box by the two corners of each copy's transformed bound, with no tolerance
        ''' added. An empty set returns BoundingBox.Default.
        ''' </summary>
        Private Function getBBoxMeshInstance() As BoundingBox
            Dim BBox As BoundingBox = BoundingBox.Default

            For Each objInstance As Instance.BaseInstance In Me.m_colInstance
                With objInstance
                    BBox.AddPoint(.TransformedBoundBox.XMax, .TransformedBoundBox.YMax, .TransformedBoundBox.ZMax)
                    BBox.AddPoint(.TransformedBoundBox.XMin, .TransformedBoundBox.YMin, .TransformedBoundBox.ZMin)
                End With
            Next

            Return BBox
        End Function

        ''' <summary>
        ''' Syncs the material, then transforms every copy under CurrentInstance with the viewport
        ''' camera and precalcs its shape. After that it builds the kd-tree, or else the octree, and
        ''' finally stores the combined box on CurrentInstance.
        ''' </summary>
        Public Overrides Sub Precalc(ByVal RTParameters As Scene.RT_Parameters, ByVal CurrentInstance As Instance.BaseInstance)

            Dim v_ProgressCount As Integer = Me.m_colInstance.Count
            Dim v_Index As Integer = 0
            Dim currPerc As Integer = 0

            Dim flagChangeMaterial As Boolean = False
            If Me.m_MaterialInstance Is Nothing = False Then
                If Me.m_MaterialInstance.Equals(CurrentInstance.Material) = False Then
                    Me.m_MaterialInstance = CurrentInstance.Material
                    flagChangeMaterial = True
                End If
            Else
                Me.m_MaterialInstance = CurrentInstance.Material
                flagChangeMaterial = True
            End If

            If flagChangeMaterial Then
                For Each objObject As Instance.BaseObject In Me.m_colInstance
                    objObject.SetMaterialNoConnection(Me.m_MaterialInstance)
                Next
            End If


            For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                Me.Update_TransformationList(objPrimitive, CurrentInstance)
                With objPrimitive
                    .Transform(RTParameters.ViewPort.Camera)

                    If Not .PrecalcShape Is Nothing Then
                        .PrecalcShape.Precalc(RTParameters)
                    End If
                End With

                v_Index = v_Index + 1

                ' CInt rounds half to even. With 200 copies, copy 1 gives 0.5, which rounds to 0,
                ' so no event fires; copy 2 raises 1 and copy 3 raises 2. An empty set never
                ' enters the loop, so the division is never reached.
                If CInt((v_Index / v_ProgressCount) * 100) > currPerc Then
                    currPerc = CInt((v_Index / v_ProgressCount) * 100)

                    RaiseEvent onPrecalcRaytracing(currPerc)
                End If
            Next

            ' The kd-tree wins when both flags are set. With neither flag set, only the box is
            ' updated.
            If RTParameters.Kdtree Then
                CreateKdtree(RTParameters.ViewPort.Camera, RTParameters)
            ElseIf RTParameters.Octree Then
                CreateOctree(RTParameters.ViewPort.Camera, RTParameters, CurrentInstance)
            End If

            PrecalTransformedBox(CurrentInstance)
        End Sub

        ''' <summary>
        ''' Gives a copy the owner's full transform chain plus its own transform as the last item.
        ''' That item's scales are divided by the owner's last item, so a copy scale of 0.05 under
        ''' an owner ScaleX of 2 is stored as 0.025. The owner's chain must hold at least one item.
        ''' </summary>
        Private Sub Update_TransformationList( _
                    ByRef objInstance As Instance.BaseInstance, _
                    ByRef objInstanceFather As Instance.BaseInstance _
                )
            Dim new_TrasformList() As TrasformList
            Dim scaleOffset As TrasformList

            new_TrasformList = objInstanceFather.Get_TrasformItem()

            scaleOffset = new_TrasformList(new_TrasformList.Length - 1)

            ' The upper bound becomes the old length, which adds exactly one slot for the copy's
            ' own transform.
            ReDim Preserve new_TrasformList(new_TrasformList.Length - 1 + 1)
            new_TrasformList(new_TrasformList.Length - 1) = objInstance.get_TransformList()

            new_TrasformList(new_TrasformList.Length - 1).ScaleX /= scaleOffset.ScaleX
            new_TrasformList(new_TrasformList.Length - 1).ScaleY /= scaleOffset.ScaleY
            new_TrasformList(new_TrasformList.Length - 1).ScaleZ /= scaleOffset.ScaleZ
            new_TrasformList(new_TrasformList.Length - 1).Scale /= scaleOffset.Scale

            objInstance.Refresh_Trasform(new_TrasformList)
        End Sub

        ''' <summary>
        ''' A link whose node is not a BaseShape is ignored entirely. Otherwise the new shape, or
        ''' Nothing on unlink, is compared with the current one. A changed shape with a mesh present
        ''' is swapped into the existing copies; a first shape with a mesh present triggers
        ''' CreateInstance; with no mesh present the shape is only stored.
        ''' </summary>
        Private Sub m_ConnShapeInstance_onLinked(ByVal Source As BaseConnection) Handles m_ConnShapeInstance.onLinked
            Dim objNewNodeShape As BELSAZO.Shape.BaseShape = Nothing

            If Source.LinkedConnection Is Nothing = False Then
                If Not TypeOf Source.LinkedConnection.Node Is BELSAZO.Shape.BaseShape Then Return

                objNewNodeShape = CType(Source.LinkedConnection.Node, BELSAZO.Shape.BaseShape)
            End If

            If Not objNewNodeShape Is Nothing Then
                If Not Me.m_ShapeInstance Is Nothing Then
                    If Me.m_ShapeInstance.Equals(objNewNodeShape) = False Then
                        ' The helper object releases the old shape before it is rebound to the new
                        ' one.
                        m_AppoInstance.SetShapeNoConnection(Nothing)
                    End If
                End If

                ' The helper is rebound even when the shape is unchanged.
                m_AppoInstance.SetShapeNoConnection(objNewNodeShape)
            End If


            If Not Me.m_ShapeInstance Is Nothing Then
                If Me.m_ShapeInstance.Equals(objNewNodeShape) = False Then
                    If Not Me.m_ShapeMesh Is Nothing Then
                        If objNewNodeShape Is Nothing Then
                            'Deve rimuovere gli oggetti legati allo shape instance altrimenti viene ridisegnato tutto 
                            Try

                                ProgressDialog.StartProgress()

                                ' Progress counts from 1 so the ratio reaches the full copy count
                                ' on the last item.
                                Dim m As Integer = 1
                                Dim Mtot As Integer = Me.m_colInstance.Count
                                For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                                    objPrimitive.SetShapeNoConnection(Nothing)
                                    If m Mod 100 <> 0 Then
                                        ProgressDialog.ProgressValue = (m / Mtot) * 100 * 10
                                        Application.DoEvents()
                                    End If
                                    m = m + 1
                                Next

                            Catch ex As System.Exception
                                Throw New BELSAZO.Exception.Exception(ex)
                            Finally
                                ProgressDialog.EndProgress()
                            End Try

                            ' The old shape is disposed only after no copy references it any
                            ' longer. The copies themselves stay in the set without a shape, and
                            ' the draw loops skip them.
                            Me.m_ShapeInstance.Dispose()
                            Me.m_ShapeInstance = Nothing
                        Else

                            Try

                                ProgressDialog.StartProgress()

                                Dim m As Integer = 1
                                Dim Mtot As Integer = Me.m_colInstance.Count
                                For Each objPrimitive As Instance.BaseInstance In Me.m_colInstance
                                    ' Positions, scale and colours are kept; only the shared shape
                                    ' is swapped, so no rebuild is needed.
                                    objPrimitive.SetShapeNoConnection(objNewNodeShape)

                                    If m Mod 100 <> 0 Then
                                        ProgressDialog.ProgressValue = (m / Mtot) * 100 * 10
                                        Application.DoEvents()
                                    End If
                                    m = m + 1
                                Next

                            Catch ex As System.Exception
                                Throw New BELSAZO.Exception.Exception(ex)
                            Finally
                                ProgressDialog.EndProgress()
                            End Try

                            Me.m_ShapeInstance.Dispose()
                            Me.m_ShapeInstance = Nothing
                            Me.m_ShapeInstance = objNewNodeShape

                            ' The new shape's polygon count can change whether simplification
                            ' applies.
                            CheckSimplify()

                            Me.Fire_UpdateEvent()
                        End If
                    Else
                        Me.m_ShapeInstance = objNewNodeShape
                    End If
                End If
            Else
                If Not Me.m_ShapeMesh Is Nothing Then
                    If Not objNewNodeShape Is Nothing Then
                        ' With no copies yet and a mesh already present, this is when the set is
                        ' first built.
                        Me.m_ShapeInstance = objNewNodeShape

                        Me.CreateInstance()
                    End If
                Else
                    Me.m_ShapeInstance = objNewNodeShape
                End If
            End If
        End Sub

        ''' <summary>
        ''' CheckSimplify reads the instance shape's polygon counts, so any change to that shape
        ''' re-evaluates it before redraw.
        ''' </summary>
        Private Sub m_ShapeInstance_ShapeUpdated(ByVal sender As Object) Handles m_ShapeInstance.ShapeUpdated
            CheckSimplify()
            Me.Fire_UpdateEvent()
        End Sub

        ''' <summary>
        ''' Accepts a Mesh or an ICanReturnMesh node and returns without change for any other node
        ''' type; an unlink yields Nothing. A different previous mesh shape is disposed before the
        ''' new one is stored.
        ''' </summary>
        Private Sub m_ConnShapeMesh_onLinked(ByVal Source As BaseConnection) Handles m_ConnShapeMesh.onLinked
            Dim objNewNodeShape As BELSAZO.Shape.BaseShape = Nothing

            If Source.LinkedConnection Is Nothing = False Then
                If TypeOf Source.LinkedConnection.Node Is BELSAZO.Shape.Mesh Then
                    objNewNodeShape = CType(Source.LinkedConnection.Node, BELSAZO.Shape.Mesh)
                ElseIf TypeOf Source.LinkedConnection.Node Is BELSAZO.Shape.ICanReturnMesh Then
                    objNewNodeShape = CType(Source.LinkedConnection.Node, BELSAZO.Shape.BaseShape)
                Else
                    Return
                End If
            End If

            If Not Me.m_ShapeMesh Is Nothing Then
                If Me.m_ShapeMesh.Equals(objNewNodeShape) = False Then
                    Me.m_ShapeMesh.Dispose()
                    Me.m_ShapeMesh = Nothing
                End If
            End If
            Me.m_ShapeMesh = objNewNodeShape

            ' A mesh linked as a scene loads is not built until its AfterReadXml: its default bound
            ' would make a box 2e7 across, and the instance would clamp its scale to it. The node
            ' stays empty until the mesh's ShapeUpdated builds the box.
            If Not Me.m_ShapeMesh Is Nothing AndAlso Me.m_ShapeMesh.BoundNative <> BoundingBox.Default Then
                MyBase.BuildFromMesh(New BELSAZO.Shape.Primitive.Box(New BELSAZO.Shape.UVTessellation(1, 1), Me.m_ShapeMesh.BoundNative.Size))
            Else
                ' The name is saved and restored around the base Clear, so the node keeps its name
                ' while it has no box.
                Dim savName As String = Me.m_Name
                MyBase.Clear()
                Me.m_Name = savName
            End If

            ' Runs on every accepted link or unlink, so unlinking the mesh leaves an empty set.
            Me.CreateInstance()
        End Sub

        ''' <summary>
        ''' Registers the current 1.2 schema, loaded through resource managers, followed by the
        ''' obsolete 1.0 schema with no resource manager. Each carries the same five inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim NewSchemaType As XML.SchemaType

            'Versione 1.2
            NewSchemaType = New XML.SchemaType("BELSAZO.PrimitivesLib.Shape.MeshInstance", _
                                                "PlugIns/Schemas/BELSAZO.PrimitivesLib.Shape.MeshInstance.v1.2.xsd", _
                                                BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, _
                                                1.2F, _
                                                "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)()
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Element", _
                    "Schemas/BELSAZO.Element.xsd", _
                    BELSAZO.Resources.Schemas.ResourceManager, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Node.BaseNode", _
                    "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
                    BELSAZO.Resources.Schemas.ResourceManager, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Node.Connection.Shape", _
                    "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", _
                    BELSAZO.Resources.Schemas.ResourceManager, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Node.Connections", _
                    "Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
                    BELSAZO.Resources.Schemas.ResourceManager, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Shape.BaseShape", _
                    "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", _
                    BELSAZO.Resources.Schemas.ResourceManager, _
                    1.0F, _
                    ""))
            ' The current schema is added before the obsolete one.
            Schemas.Add(NewSchemaType)

            '---- Aggiunti schemi vesioni obsolete ----

            'Versione 1.0
            NewSchemaType = New XML.SchemaType("BELSAZO.PrimitivesLib.Shape.MeshInstance", _
                                                "PlugIns/Schemas/BELSAZO.PrimitivesLib.Shape.MeshInstance.v1.0.xsd", _
                                                Nothing, _
                                                1.0F, _
                                                "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)()
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Element", _
                    "Schemas/BELSAZO.Element.xsd", _
                    Nothing, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Node.BaseNode", _
                    "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", _
                    Nothing, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Node.Connection.Shape", _
                    "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", _
                    Nothing, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Node.Connections", _
                    "Schemas/BELSAZO.Node.Connections.v1.0.xsd", _
                    Nothing, _
                    1.0F, _
                    ""))
            NewSchemaType.InnerSchemas.Add( _
                New XML.SchemaType( _
                    "BELSAZO.Shape.BaseShape", _
                    "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", _
                    Nothing, _
                    1.0F, _
                    ""))
            Schemas.Add(NewSchemaType)

        End Sub

        ''' <summary>
        ''' The base attributes are written first, then the copy scale as its ToString text.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New XML.Attribute("scale_instance", Me.m_ScaleInstance.ToString))
        End Sub

        ''' <summary>
        ''' The scale is read before the base attributes. A missing or null attribute leaves the
        ''' current scale unchanged.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            If Attributes.Contains("scale_instance") Then
                Dim strAttribute As String = Attributes.Read("scale_instance", False)

                If strAttribute Is Nothing = False Then
                    ' Assigning through ScaleInstance rather than the field also rescales any
                    ' copies that already exist.
                    Me.ScaleInstance = Me.m_ScaleInstance.Parse(strAttribute)
                End If
            End If


            MyBase.ReadAttributes(Attributes)
        End Sub

    End Class

End Namespace
