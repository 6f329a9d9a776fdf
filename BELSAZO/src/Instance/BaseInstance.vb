' Places a shape in 3D space as a node of the scene graph and keeps the transforms, undo records
' and XML for it. Position, rotation, scale, size, father, shape and material arrive through node
' connections. Their handlers record an undo action, update the fields and call Refresh_Trasform,
' which rebuilds this level's entry in m_arTrasformList, calls Refresh_Matrix and then recurses
' into the children. Transform then joins the hierarchy matrices with a camera to build the point,
' normal and texture matrices that the Get_ functions read. PushUndo stores a value, or the XML of
' a shape or child, as a string, and PopUndo parses it back through the same properties.
Option Compare Text

#Region " Imports "

Imports BELSAZO.Undo.UndoModule

#End Region

Namespace Instance

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Class base for the transformation of space and objects.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <XML.FileSchema("BELSAZO.XML.Instance")>
    Public MustInherit Class BaseInstance
        Inherits Node.BaseNode
        Implements Undo.IUndo(Of UndoAction), Material.IHasMaterial, IHasShape


#Region " Declarations "

        ' Data member variables

        Protected WithEvents m_Shape As Shape.BaseShape
        ''' <summary>
        ''' Per-instance precomputed data produced by the shape's GetPrecalcInstance. It is rebuilt
        ''' each time m_Shape raises ShapeUpdated, and it is disposed and cleared when the shape is
        ''' replaced or removed in SetShapeNoConnection.
        ''' </summary>
        Private m_PrecalcShape As Shape.Precalc.BasePrecalc

        ''' <summary>
        ''' Collection this instance was inserted into directly. When it is Nothing, the Parent
        ''' getter works out the collection from the father's Children through SearchTrueParent
        ''' instead.
        ''' </summary>
        Protected m_Parent As Instances

        Private m_bSelected As Boolean
        ''' <summary>
        ''' Rendering order. Zero is the default set in Initialize.
        ''' </summary>
        Protected m_ZOrder As Byte
        Private m_bVisible As Boolean

        Protected m_CanSelect As Boolean
        Protected m_CanRender As Boolean
        Protected m_CanRenderWireframe As Boolean
        Protected m_CanRenderScanline As Boolean
        Protected m_CanFireEventsMouse As Boolean
        Protected m_CanAnimate As Boolean
        ''' <summary>
        ''' False means the shape or the bounds may have changed since the last FinishCompute.
        ''' Transform tests it and runs FinishCompute first. SetShapeNoConnection clears it.
        ''' </summary>
        Private m_bFinishCompute As Boolean

        ''' <summary>
        ''' One entry per hierarchy level. The ancestor entries come first, copied from the father's
        ''' list together with the matrices the father's Refresh_Matrix stored in them, and this
        ''' instance's own entry sits at m_ObjectTrasformIndex.
        ''' </summary>
        Private m_arTrasformList() As TrasformList
        ''' <summary>
        ''' Local bounds: the shape's native bounds multiplied by m_Scale per axis and padded by a
        ''' tolerance percentage, rebuilt in Refresh_BoundingBox.
        ''' </summary>
        Private m_Bound As BoundingBox
        Private m_TransformedBoundBox As BoundingBox


        ''' <summary>
        ''' Camera passed to the last Transform call. It is set to Nothing when that camera raises
        ''' Changed, so get_PerspectiveCenter throws until Transform runs again with a camera.
        ''' </summary>
        Protected WithEvents m_CameraRender As BaseCamera

        ''' <summary>
        ''' Product of the inverse hierarchy transform and the inverse camera transform.
        ''' Get_OriginPoint uses it to take camera-space points back into the instance's local
        ''' space.
        ''' </summary>
        Private m_PointOriginMatrix As Matrix4
        ''' <summary>
        ''' Bundle of hierarchy matrices filled by Refresh_Matrix: total, ancestors-only,
        ''' rotation-only, rotation-and-scale, their inverses and the adjoint transposes.
        ''' </summary>
        Private m_HierarchyTransform As typeTransform
        Private m_NormalOriginMatrix As Matrix4
        Private m_NormalTransformMatrix As Matrix4
        ''' <summary>
        ''' Local-to-camera matrix, equal to the camera transform times the hierarchy transform.
        ''' Get_TransformPoint, get_PerspectiveCenter and TransformedSize are derived from it.
        ''' </summary>
        Private m_TransformMatrix As Matrix4
        Private m_RotationTransformMatrix As Matrix4

        ''' <summary>
        ''' Starts as identity and is multiplied into every local matrix by Build_TransformMatrix.
        ''' RotateMatrixByAxis and MatrixByLookAt multiply onto it, and WriteAttributes saves it
        ''' only when it differs from identity.
        ''' </summary>
        Protected m_ExtraMatrix As Matrix4
        Protected m_EditorMatrix As Matrix4
        ''' <summary>
        ''' Quaternion matrix from the last Build_TransformMatrix call that used quaternions;
        ''' CopyAttributes copies it between instances.
        ''' </summary>
        Protected m_MatrixQuaternion As Matrix4
        Protected m_Quaternion As Quaternion
        ''' <summary>
        ''' Rotation stored in hundredths of a degree, made non-negative by the rotation link
        ''' handler: -90 degrees becomes (360 - 90) * 100 = 27000. Refresh_Trasform passes these
        ''' integer hundredths to N3DSin and N3DCos.
        ''' </summary>
        Protected m_Rotation As Point3D
        ''' <summary>
        ''' Rotation in degrees exactly as last received from the rotation link, negative values
        ''' included. The Rotation getter returns this, and the rotation undo record stores it.
        ''' </summary>
        Private m_RotationAppo As Point3D
        Protected m_Position As Point3D
        Protected m_Scale As Point3D

        ''' <summary>
        ''' Size link created with no owner node and never added to the in or out connection
        ''' collections. Its handler and the scale link's handler derive each one from the other
        ''' through the native shape extent.
        ''' </summary>
        Private WithEvents m_SizeLink As New Node.Connection.Point3D(Nothing)

        ''' <summary>
        ''' Index of this instance's own entry in m_arTrasformList, equal to the number of ancestor
        ''' levels: 0 directly under the scene, 1 under one instance, and so on.
        ''' </summary>
        Private m_ObjectTrasformIndex As Integer
        Private m_ObjectMatrix As Matrix4
        Private m_ObjectTextureMatrix As Matrix4
        ''' <summary>
        ''' Camera space to texture space: m_ObjectTextureMatrix times m_PointOriginMatrix, rebuilt
        ''' in Transform and used by Get_WorldToTextureSpace.
        ''' </summary>
        Private m_PointToTextureMatrix As Matrix4

        ''' <summary>
        ''' Length of the diagonal of m_Bound, recomputed at the end of Refresh_BoundingBox.
        ''' </summary>
        Private m_MaxSectionObject As Single

        ''' <summary>
        ''' Extents and origin after Transform: size per axis of the native box as measured in
        ''' camera space, the mapped origin, and the unit direction of local +Z together with its
        ''' opposite.
        ''' </summary>
        Protected m_TransformedSize As Point3D
        Protected m_TransformedPosition As Point3D
        Protected m_TransformedRotation As Point3D
        Protected m_InverseTransformedRotation As Point3D

        ''' <summary>
        ''' When True, this level's matrix with its scale removed (arMatrixNoScale) is passed to
        ''' descendants, so a child inherits the position and rotation of this level but not its
        ''' scale.
        ''' </summary>
        Protected m_NoScaleToChild As Boolean

        Private m_Constraints As Constraint.Instance.Constraints


        Protected m_Color As Color.ColorF


        ''' <summary>
        ''' Father in the hierarchy, set only by the father connection handler. It differs from
        ''' m_Parent, which is the collection holding the instance.
        ''' </summary>
        Private m_Father As BaseInstance

        Private WithEvents m_Children As Children


        Private m_onRemovingInstance As Boolean


        Protected WithEvents m_Material As Material.BaseMaterial

        ''' <summary>
        ''' Bounds for an extent times a scale factor on one axis. The scale handler, the size
        ''' handler and Build_TextureMatrix clamp into [cstMinSize, cstMaxSize].
        ''' </summary>
        Private Const cstMaxSize As Integer = 2000000
        Private Const cstMinSize As Single = 0.00000000000001!


        ' IN/OUT Connection.
        Private WithEvents m_ConnFather As Node.Connection.BaseInstance
        ''' <summary>
        ''' The Shape, Material and Father setters only relink these connections. The fields change
        ''' in the matching onLinked handlers, so both the property and a wire drawn in the node
        ''' editor take the same path.
        ''' </summary>
        Private WithEvents m_ConnShape As Node.Connection.BaseShape
        Private WithEvents m_ConnMaterial As Node.Connection.BaseMaterial

        ' IN Connection.
        Private WithEvents m_RotationLink As Angle
        ''' <summary>
        ''' Animatable inputs. The Position, Rotation and Scale setters write to these links instead
        ''' of the fields, and each link's onValueChanged handler clamps or normalises the value,
        ''' records undo and refreshes the transform.
        ''' </summary>
        Private WithEvents m_PositionLink As Node.Connection.Point3D
        Private WithEvents m_ScaleLink As Node.Connection.Point3D


        ' OUT Connection.
        Private m_ConnInstance As Node.Connection.BaseInstance


        ' EVENTS

        Public Event Changed()
        ''' <summary>
        ''' A handler can set bCancel to True to veto the change. The Scale, Size, Position,
        ''' Rotation, ExtraMatrix, EditorMatrix and QuaternionTransform setters and
        ''' CopyTransformation raise it; values arriving straight through the links do not.
        ''' </summary>
        Public Event BeforeTransformationChange(ByRef bCancel As Boolean)

        'Selection event
        Public Event onSelection(sender As Object, e As Viewport.ViewportEventArgs)
        ''' <summary>
        ''' Raised at the start of Selection, before the CanSelect check, so it fires even for
        ''' instances that cannot be selected.
        ''' </summary>
        Public Event onBeforeSelection()

        'Mouse events
        Public Event MouseEnter(sender As Object, e As Viewport.ViewportEventArgs)
        Public Event MouseMove(sender As Object, e As Viewport.ViewportEventArgs)
        Public Event MouseLeave(sender As Object, e As Viewport.ViewportEventArgs)
        Public Event MouseDown(sender As Object, e As Viewport.ViewportEventArgs)
        Public Event MouseUp(sender As Object, e As Viewport.ViewportEventArgs)
        Public Event MouseClick(sender As Object, e As Viewport.ViewportEventArgs)
        Public Event MouseDoubleClick(sender As Object, e As Viewport.ViewportEventArgs)

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The base node is built with False, and Initialize then creates the connections,
        ''' collections and default matrices that every other member relies on.
        ''' </summary>
        Public Sub New()
            MyBase.New(False)

            ' Inizializzo tutto
            Initialize()

        End Sub

        ''' <summary>
        ''' Shared by the constructor and Clear, so each step first releases what an earlier call
        ''' may have left. Connections are removed by key before they are re-added, shape and
        ''' material give up this instance as a client, and constraints and children are replaced by
        ''' new empty collections.
        ''' </summary>
        Private Sub Initialize()

            Try

                ' Shape
                If Not m_Shape Is Nothing Then
                    m_Shape.RemoveInstance(Me)
                    ' The shape is disposed only when no other instance still uses it, because
                    ' shapes can be shared.
                    If m_Shape.Instances.Count = 0 Then m_Shape.Dispose()
                    m_Shape = Nothing
                End If

                ' Shape precalc
                If Not m_PrecalcShape Is Nothing Then m_PrecalcShape.Dispose()
                m_PrecalcShape = Nothing

                ' Material
                If Not m_Material Is Nothing Then
                    m_Material.RemoveInstance(Me)
                    ' A material is disposed only when it has no clients left and no owning
                    ' parent, so materials kept in a library survive.
                    If (m_Material.ClientCount = 0) And (m_Material.Parent Is Nothing) Then m_Material.Dispose()
                    m_Material = Nothing
                End If

                ' Constraints
                If Not m_Constraints Is Nothing Then m_Constraints.Dispose()
                m_Constraints = New Constraint.Instance.Constraints(Me)

                ' Children
                If Not m_Children Is Nothing Then m_Children.Dispose()
                ' The children collection must exist before Refresh_Trasform is called further
                ' down, because that method loops over m_Children.
                m_Children = New Children(Me)

                m_bVisible = True

                ' Inizializzo la Old Rotation Angle
                m_PointOriginMatrix = Matrix4.GetDefault
                m_HierarchyTransform = typeTransform.GetDefault

                m_NormalOriginMatrix = Matrix4.GetDefault
                m_NormalTransformMatrix = Matrix4.GetDefault
                m_TransformMatrix = Matrix4.GetDefault

                ' Matrici di Extra e Editor
                m_ExtraMatrix = Matrix4.GetIdentity
                m_EditorMatrix = Matrix4.GetIdentity

                ' Matrix Quaternion
                m_MatrixQuaternion = Matrix4.GetIdentity

                m_ObjectMatrix = Matrix4.GetDefault
                m_RotationTransformMatrix = Matrix4.GetDefault
                m_ObjectTextureMatrix = Matrix4.GetDefault
                m_PointToTextureMatrix = Matrix4.GetDefault

                m_Quaternion = Quaternion.Default

                ' Bound
                m_Bound = BoundingBox.Default

                m_bFinishCompute = False

                ' Scale Factor
                m_Scale = New Point3D(1, 1, 1)
                m_NoScaleToChild = False

                ' Imposto il colore di vivcolo di visualizzazione
                m_bSelected = False
                m_Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.White)

                ' Dimension List Trasformation
                m_ObjectTrasformIndex = 0
                ' With no father yet, Refresh_Trasform takes the branch for a scene father: it
                ' fills entry 0 from the default fields and builds the first hierarchy matrices.
                ReDim m_arTrasformList(0)
                Refresh_Trasform()

                ' Back Trasformation
                m_TransformedBoundBox = BoundingBox.Default

                ' By default the ZOrder is 0 telling that the entity is ignored
                m_ZOrder = 0
                m_CanSelect = True
                m_CanRender = True
                m_CanRenderWireframe = True
                m_CanRenderScanline = True
                m_CanFireEventsMouse = True
                m_CanAnimate = True

                ' Father
                m_onRemovingInstance = False
                ' Each key is removed before the new connection is added, so running Initialize
                ' again through Clear does not leave two connections under one key.
                m_colInConnection.Remove("Father")
                m_ConnFather = New Node.Connection.BaseInstance(Me)
                ' The father link is marked CanFlow = False and CanSave = False; its value is
                ' handled by m_ConnFather_onLinked rather than carried as flowing data.
                m_ConnFather.CanFlow = False
                m_ConnFather.CanSave = False
                m_colInConnection.Add(m_ConnFather, "Father")

                ' Shape
                m_colInConnection.Remove("Shape")
                m_ConnShape = New Node.Connection.BaseShape(Me)
                m_colInConnection.Add(m_ConnShape, "Shape")

                ' Material
                m_colInConnection.Remove("Material")
                m_ConnMaterial = New Node.Connection.BaseMaterial(Me)
                m_colInConnection.Add(m_ConnMaterial, "Material")


                ' Instance
                m_colOutConnection.Remove("Instance")
                m_ConnInstance = New Node.Connection.BaseInstance(Me)
                ' The out connection carries the instance itself. The Father setter of another
                ' instance links its father connection to this one.
                m_ConnInstance.SetValue(Me)
                m_colOutConnection.Add(m_ConnInstance, "Instance")


                ' Position
                m_colInConnection.Remove("Position")
                m_PositionLink = New Node.Connection.Point3D(Me)
                m_colInConnection.Add(m_PositionLink, "Position")
                ' Animatable by default. The CanAnimate property turns this flag on or off for the
                ' position, rotation and scale links together.
                m_PositionLink.CanAnimate = True

                ' Rotation
                m_colInConnection.Remove("Rotation")
                m_RotationLink = New Angle(Me)
                m_colInConnection.Add(m_RotationLink, "Rotation")
                m_RotationLink.CanAnimate = True

                ' Scale
                m_colInConnection.Remove("Scale")
                m_ScaleLink = New Node.Connection.Point3D(Me)
                m_colInConnection.Add(m_ScaleLink, "Scale")
                m_ScaleLink.CanAnimate = True

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

        ''' <summary>
        ''' Clear
        ''' </summary>
        Public Overrides Sub Clear()

            Try

                ' The base is cleared first and Initialize then rebuilds the instance state,
                ' including the connections the base clear may have removed.
                MyBase.Clear()

                Initialize()

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

        ''' <summary>
        ''' m_Disposed is set at once so that nested Dispose calls, such as those coming from
        ''' children or shapes, return immediately. The release work is split between two undo push
        ''' locks.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not m_Disposed Then

                ' Aggiorno subito il flag che impedirà ricorsività
                m_Disposed = True

                ' "disposing" indicates if Dispose was called from the Finalize or directly
                ' by the users code.
                If disposing Then

                    ' Undo recording is locked while the parent is notified and shape, material
                    ' and children are released, so these teardown steps do not add entries to the
                    ' undo stack.
                    Dim UndoHandle As Integer = g_UndoManager.LockPush

                    Try

                        ' The owning collection is told before anything is released, while the
                        ' instance is still whole.
                        If Not m_Parent Is Nothing Then m_Parent.onInstanceBeforeDispose(Me)

                        ' Shape
                        If Not m_ConnShape Is Nothing Then
                            ' Only the connection is unlinked and disposed here; the shape is
                            ' released by the link machinery and by the field clearing at the end.
                            m_ConnShape.LinkedConnection = Nothing
                            m_ConnShape.Dispose()
                            m_ConnShape = Nothing
                        End If

                        ' Material
                        If Not m_Material Is Nothing Then
                            Dim objMaterial As Material.BaseMaterial = m_Material
                            ' The material connection is unlinked first, and the material is
                            ' disposed only when it has no clients and no parent, the same rule
                            ' Initialize applies.
                            Me.m_ConnMaterial.LinkedConnection = Nothing
                            If Not objMaterial Is Nothing Then
                                If (objMaterial.ClientCount = 0) And (objMaterial.Parent Is Nothing) Then
                                    objMaterial.Dispose()
                                End If
                                objMaterial = Nothing
                            End If
                        End If

                        ' Children
                        If Not m_Children Is Nothing AndAlso m_Children.Count > 0 Then
                            ' Each child is disposed recursively, which releases the shapes,
                            ' materials and constraints of the whole subtree.
                            For Each objInstance As BaseInstance In m_Children
                                objInstance.Dispose()
                            Next
                        End If

                        ' The lock is released before the children collection itself is disposed,
                        ' and a new lock is taken for constraints and the father cleanup.
                        g_UndoManager.UnLockPush(UndoHandle)

                        ' Children
                        If Not m_Children Is Nothing Then m_Children.Dispose()

                        UndoHandle = g_UndoManager.LockPush
                        ' Constraints
                        If Not m_Constraints Is Nothing Then

                            ' Constraints elements
                            If m_Constraints.Count > 0 Then
                                ' Constraint elements are disposed one by one before their
                                ' collection.
                                For Each objElement As Element.BaseElement In m_Constraints
                                    objElement.Dispose()
                                Next
                            End If

                            ' Constraints
                            m_Constraints.Dispose()

                        End If

                        ' Father
                        CleanFather()

                        ' Pulisco l'instance
                        If Not m_arTrasformList Is Nothing Then ReDim m_arTrasformList(-1)

                    Catch ex As System.Exception

                        Throw ex

                    Finally

                        ' The second lock is released in the Finally block, so a failure while
                        ' disposing constraints or the father link cannot leave undo recording
                        ' locked.
                        g_UndoManager.UnLockPush(UndoHandle)

                    End Try

                End If

                ' Shape
                m_Shape = Nothing
                ' These references are cleared whether or not disposing is True, so a finalizer
                ' pass also drops them.
                m_PrecalcShape = Nothing

                ' Material
                m_Material = Nothing

                m_arTrasformList = Nothing

                m_Children = Nothing
                m_Constraints = Nothing

                ' The flag is cleared before MyBase.Dispose and set again after it, so the base
                ' call sees the instance as not yet disposed.
                m_Disposed = False

            End If

            ' Call MyBase.Dispose to dispose of objects the base object directly owns
            MyBase.Dispose(disposing)

            m_Disposed = True

        End Sub

#End Region


        Friend Property onRemovingInstance As Boolean
            Get
                Return m_onRemovingInstance
            End Get
            Set(value As Boolean)
                m_onRemovingInstance = value
            End Set
        End Property


        Friend ReadOnly Property TransformedPosition() As Point3D
            Get
                Return m_TransformedPosition
            End Get
        End Property

        Friend ReadOnly Property TransformedRotation() As Point3D
            Get
                Return m_TransformedRotation
            End Get
        End Property

        Friend ReadOnly Property CameraRender() As BaseCamera
            Get
                Return m_CameraRender
            End Get
        End Property

#Region " Functions to handle Trasformation Matrix and rotation "

        <ComponentModel.Browsable(False)>
        Public ReadOnly Property TransformedSize() As Point3D
            Get
                Return m_TransformedSize
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy of the array, not the field, so a child calling this in Refresh_Trasform
        ''' can grow and edit its own list without touching the father's entries.
        ''' </summary>
        Public Function Get_TrasformItem() As TrasformList()

            If m_arTrasformList Is Nothing Then Return Nothing

            Return DirectCast(m_arTrasformList.Clone, TrasformList())

        End Function

        ''' <summary>
        ''' Sets the trasform.
        ''' </summary>
        ''' <param name="arItem">The ar item.</param>
        Public Sub Set_TrasformItem(ByRef arItem() As TrasformList)

            ' Only stores a clone of the list. The index is not updated and no matrix is rebuilt;
            ' Refresh_Trasform with a list argument is the path that does both.
            m_arTrasformList = DirectCast(arItem.Clone, TrasformList())

        End Sub

        ''' <summary>
        ''' Sets the transformed bound box.
        ''' </summary>
        ''' <param name="Value">The value.</param>
        Public Sub Set_TransformedBoundBox(ByVal Value As BoundingBox)

            m_TransformedBoundBox = Value

        End Sub

        ' Absolute Space
        Public Function Get_AbsolutePosition() As Point3D

            ' Maps the local origin through the hierarchy transform alone, giving the world
            ' position without any camera.
            Return m_HierarchyTransform.Transform.VertexMultiply(Point3D.Zero)

        End Function

        ''' <summary>
        ''' Base transform for the world
        ''' </summary>
        Public Overridable Sub Transform(ByVal objCamera As BaseCamera)

            ' Needs a camera and valid hierarchy matrices from Refresh_Trasform. It builds the
            ' camera-dependent matrices: points back to local, normals back and forward, total
            ' transform and texture mapping, and it derives the transformed origin, facing and
            ' size. FinishCompute runs before the camera check when m_bFinishCompute is False.
            Try

                ' Ricalcolo l'Oggetto se è cambiato qualcosa
                If Not m_bFinishCompute Then
                    FinishCompute()
                End If

                If objCamera Is Nothing Then
                    ' Thrown after FinishCompute may already have run, so bounds can be refreshed
                    ' even when the call then fails.
                    Throw New Exception.ScreenBufferNothingException
                End If

                ' Assegno la camera sulla quale viene viualizzato
                m_CameraRender = objCamera

                ' Copio le Trasformazioni dell'oggetto
                Dim CameraTransform As typeTransform = m_CameraRender.CameraTransform

                ' Build point transform matrix
                m_PointOriginMatrix = m_HierarchyTransform.InverseTransform * CameraTransform.InverseTransform

                ' Build point transform matrix
                m_NormalOriginMatrix = m_HierarchyTransform.InverseRotationScale * CameraTransform.InverseTranspose

                ' Calcola la matrice delle Normali
                m_NormalTransformMatrix = Matrix4.Transpose_adjoint(CameraTransform.Transform) * Matrix4.Transpose_adjoint(m_HierarchyTransform.Transform)

                ' Refresh the total trasformation matrix
                m_TransformMatrix = CameraTransform.Transform * m_HierarchyTransform.Transform

                ' Build Texture Matrix
                m_ObjectTextureMatrix = Build_TextureMatrix()
                ' The texture matrix maps local points into texture space. Chaining it after
                ' m_PointOriginMatrix lets Get_WorldToTextureSpace take camera-space points
                ' directly.
                m_PointToTextureMatrix = m_ObjectTextureMatrix * m_PointOriginMatrix

                ' Trasform points of instance and build Bounding Box
                m_TransformedPosition = m_TransformMatrix.VertexMultiply(New Point3D(0, 0, 0))

                ' Refresh Rotazione delle Normali
                m_RotationTransformMatrix = CameraTransform.Transpose * m_HierarchyTransform.Rotation
                ' Local +Z is sent through the camera and hierarchy rotation, with no translation
                ' or scale, and normalised to give the facing direction.
                m_TransformedRotation = m_RotationTransformMatrix.VertexMultiply(New Point3D(0, 0, 1))
                m_TransformedRotation.Normalize()

                ' Refresh Inverse Rotazione delle Normali
                m_InverseTransformedRotation = m_TransformedRotation
                ' Copied before inverting, so m_TransformedRotation keeps the forward direction
                ' and m_InverseTransformedRotation holds the opposite one.
                m_InverseTransformedRotation.Invert()

                If Not m_Shape Is Nothing Then

                    ' Each native box extent is mapped as a vector from the mapped origin, and its
                    ' length becomes the size on that axis. Example: native X from -1 to 1 (extent
                    ' 2) under a uniform scale of 3 gives (6, 0, 0) minus the origin, so size X =
                    ' 6.
                    Dim init As Point3D = m_TransformMatrix.VertexMultiply(New Point3D(0, 0, 0))

                    ' Transform the Point 
                    Dim inc As New Point3D(m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin, _
                                           m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin, _
                                           m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)

                    ' Transform the Point 
                    m_TransformedSize = New Point3D((m_TransformMatrix.VertexMultiply(New Point3D(inc.X, 0, 0)) - init).Length, _
                                                    (m_TransformMatrix.VertexMultiply(New Point3D(0, inc.Y, 0)) - init).Length, _
                                                    (m_TransformMatrix.VertexMultiply(New Point3D(0, 0, inc.Z)) - init).Length)

                Else
                    ' Without a shape there is nothing to measure, so the size is zero.
                    m_TransformedSize = Point3D.Zero
                End If

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try


        End Sub

        ''' <summary>
        ''' Refresh the total and partial trasformation matrix
        ''' </summary>
        ''' <param name="v_arTrasformList">List of the fathers rotation expressed in absoluts angle (each element is 100 times greater)</param>
        Public Overridable Sub Refresh_Trasform(Optional ByRef v_arTrasformList() As TrasformList = Nothing)

            ' Rebuilds this level's entry and then all hierarchy matrices, recurses into the
            ' children and raises Changed. With no argument, the ancestor entries are copied from
            ' the father and the own entry is filled from the fields. With a list, that list is
            ' adopted as given and its last entry is converted from degrees to hundredths.
            Try

                ' Build Matrix Trasform
                If v_arTrasformList Is Nothing Then
                    ' Refresh the trasformation list
                    If Not m_Father Is Nothing Then
                        ' Instance's Father exist
                        If Not TypeOf m_Father Is Scene Then
                            ' Il padre non è la scena (è un'istanza)


                            m_arTrasformList = m_Father.Get_TrasformItem()

                            ' A father whose list is Nothing makes the method return at once. The
                            ' matrices are not rebuilt, the children are not visited and Changed
                            ' is not raised.
                            If m_arTrasformList Is Nothing Then
                                Exit Sub
                            End If

                            ' One slot is appended for this level. Example: a father directly
                            ' under the scene returns a one-entry list, so the child's list has
                            ' two entries and its own index is 1.
                            ReDim Preserve m_arTrasformList(m_arTrasformList.Length - 1 + 1)
                            m_ObjectTrasformIndex = m_arTrasformList.Length - 1
                        Else
                            ' The father is the scene, so reset Trasformation List
                            ReDim m_arTrasformList(0)
                            ' Directly under the scene, or with no father, the list is cut back to
                            ' a single default entry, so there are no ancestor matrices.
                            m_arTrasformList(0) = TrasformList.Default
                            m_ObjectTrasformIndex = 0
                        End If
                    Else
                        ' The father is the scene, so reset Trasformation List
                        ReDim m_arTrasformList(0)
                        m_arTrasformList(0) = TrasformList.Default
                        m_ObjectTrasformIndex = 0
                    End If


                    ' The own entry is filled from the fields: position, angles in hundredths of a
                    ' degree, their sines and cosines, per-axis scale, the NoScaleToChild flag,
                    ' and the quaternion, extra and editor matrices.
                    With m_arTrasformList(m_ObjectTrasformIndex)

                        .PosX = m_Position.X
                        .PosY = m_Position.Y
                        .PosZ = m_Position.Z

                        .AngX = m_Rotation.X
                        .AngY = m_Rotation.Y
                        .AngZ = m_Rotation.Z
                        ' CInt rounds the hundredths to the nearest integer: 4550.4 becomes 4550,
                        ' and 4550.5 rounds to the even value 4550.
                        .Sin_RotX = N3DSin(CInt(m_Rotation.X))
                        .Sin_RotY = N3DSin(CInt(m_Rotation.Y))
                        .Sin_RotZ = N3DSin(CInt(m_Rotation.Z))
                        .Cos_RotX = N3DCos(CInt(m_Rotation.X))
                        .Cos_RotY = N3DCos(CInt(m_Rotation.Y))
                        .Cos_RotZ = N3DCos(CInt(m_Rotation.Z))

                        .ScaleX = m_Scale.X
                        .ScaleY = m_Scale.Y
                        .ScaleZ = m_Scale.Z
                        ' Scale 1 means the per-axis values are used unchanged. Only the path that
                        ' adopts a supplied list multiplies the axes by .Scale.
                        .Scale = 1

                        .NoScaleToChild = m_NoScaleToChild
                        .Quaternion = m_Quaternion
                        .ExtraMatrix = m_ExtraMatrix
                        .EditorMatrix = m_EditorMatrix

                    End With

                Else
                    ' Set the new trasformation list given in input
                    m_arTrasformList = v_arTrasformList
                    ' The supplied list is taken as it is, not copied, and its last entry becomes
                    ' this instance's own level. Its angles are expected in degrees, the form
                    ' get_TransformList produces.
                    m_ObjectTrasformIndex = m_arTrasformList.Length - 1

                    With m_arTrasformList(m_arTrasformList.Length - 1)

                        ' Degrees are turned into the hundredths used everywhere else: 45 becomes
                        ' 4500, which then feeds N3DSin and N3DCos.
                        .AngX *= 100
                        .AngY *= 100
                        .AngZ *= 100
                        .Sin_RotX = N3DSin(CInt(.AngX))
                        .Sin_RotY = N3DSin(CInt(.AngY))
                        .Sin_RotZ = N3DSin(CInt(.AngZ))
                        .Cos_RotX = N3DCos(CInt(.AngX))
                        .Cos_RotY = N3DCos(CInt(.AngY))
                        .Cos_RotZ = N3DCos(CInt(.AngZ))

                        ' The uniform factor is folded into each axis, for example ScaleX 2 with
                        ' Scale 3 gives ScaleX 6.
                        .ScaleX *= .Scale
                        .ScaleY *= .Scale
                        .ScaleZ *= .Scale

                    End With

                End If

                ' Refresh the local trasformation matrix
                Refresh_Matrix()

                ' Process the children
                For Each objInstance As BaseInstance In m_Children
                    ' Children rebuild from this instance's freshly refreshed list, which includes
                    ' the matrices Refresh_Matrix just stored. A parent is therefore always
                    ' finished before its descendants copy it.
                    objInstance.Refresh_Trasform()
                Next

                ' Raised only after the whole subtree has been refreshed.
                RaiseEvent Changed()

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

        ''' <summary>
        ''' Builds a fresh entry for this level with angles back in degrees and Scale 1, the form
        ''' Refresh_Trasform expects when a list is passed in. No sines, cosines or matrices are
        ''' filled.
        ''' </summary>
        Public Function get_TransformList() As TrasformList

            Dim v_TrasformList As TrasformList = TrasformList.Default

            With v_TrasformList

                .PosX = m_Position.X
                .PosY = m_Position.Y
                .PosZ = m_Position.Z
                ' Hundredths back to degrees: a stored 27000 gives AngX = 270.
                .AngX = m_Rotation.X / 100
                .AngY = m_Rotation.Y / 100
                .AngZ = m_Rotation.Z / 100

                .ScaleX = m_Scale.X
                .ScaleY = m_Scale.Y
                .ScaleZ = m_Scale.Z
                .Scale = 1

                .Quaternion = m_Quaternion
                .ExtraMatrix = m_ExtraMatrix
                .EditorMatrix = m_EditorMatrix

            End With

            Return v_TrasformList

        End Function

#End Region

#Region " Properties "

        <ComponentModel.Category("Instance")> _
        Public Overridable Property Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal Value As Boolean)

                ' Visibility is bracketed by an undo action but does not touch any transform.
                Dim UndoHandling As Integer = PushActionStart(UndoAction.visible)

                m_bVisible = Value

                PushActionEnd(UndoHandling)

            End Set
        End Property

        <ComponentModel.Category("Instance")>
        <ComponentModel.DefaultValue(CObj(Nothing))>
        Public Overridable Property Shape() As Shape.BaseShape Implements IHasShape.Shape
            Get
                Return m_Shape
            End Get
            Set(value As Shape.BaseShape)
                ' Relinks the shape connection to the shape's "Shape" output. m_ConnShape_onLinked
                ' then does the actual assignment and records undo.
                If value IsNot Nothing Then
                    m_ConnShape.LinkedConnection = value.OutConnections("Shape")
                Else
                    m_ConnShape.LinkedConnection = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the link shape
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property ShapeLink() As Node.Connection.BaseShape
            Get
                Return m_ConnShape
            End Get
        End Property

        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property PrecalcShape() As Shape.Precalc.BasePrecalc
            Get
                Return m_PrecalcShape
            End Get
        End Property

        ''' <summary>
        ''' Gets the TransformedBoundBox.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property TransformedBoundBox() As BoundingBox
            Get
                Return m_TransformedBoundBox
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the Material assigned to the object.
        ''' </summary>
        <ComponentModel.Category("Instance")>
        <ComponentModel.DefaultValue(CObj(Nothing))>
        Public Overridable Property Material() As Material.BaseMaterial Implements Material.IHasMaterial.Material
            Get
                Return m_Material
            End Get
            Set(ByVal Value As Material.BaseMaterial)
                If Value Is Nothing Then
                    m_ConnMaterial.LinkedConnection = Nothing
                Else
                    ' Same pattern as Shape: only the connection is relinked, and
                    ' m_ConnMaterial_onLinked assigns the material and records undo.
                    m_ConnMaterial.LinkedConnection = Value.OutConnections("Material")
                End If
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public ReadOnly Property MaterialLink() As Node.Connection.BaseMaterial
            Get
                Return m_ConnMaterial
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the father of the current Instance.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable Property Father() As BaseInstance
            Get
                Return m_Father
            End Get
            Set(ByVal Value As BaseInstance)

                ' Linking to the father's "Instance" output starts m_ConnFather_onLinked, which
                ' checks for cycles, moves the instance between children collections and refreshes
                ' the transform.
                If Value Is Nothing Then
                    m_ConnFather.LinkedConnection = Nothing
                Else
                    m_ConnFather.LinkedConnection = Value.OutConnections("Instance")
                End If

            End Set
        End Property
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property FatherLink() As Node.Connection.BaseInstance
            Get
                Return m_ConnFather
            End Get
        End Property

        ''' <summary>
        ''' Gets or Sets the parent Instances collection of owner of current Instance.
        ''' </summary>
        ''' <remarks>If the father is the Scene then it represent the All Instances of that Scene.
        ''' If the father is an Instance then if the Children contained it represent the current parent Instances collector.
        ''' If the current Instance is been inserting inside Instances collector of a parent asignment to the property is ignore.
        ''' If the current Instance is inserting inside Children of a parent asignment to the property is ignore.</remarks>
        <ComponentModel.Browsable(False)>
        Public Overridable Overloads Property Parent() As Instances
            Get
                ' TypeOf is False for Nothing, so an unset m_Parent falls through to the branch
                ' that resolves the collection through the father.
                If TypeOf m_Parent Is Instances Then
                    Return m_Parent
                ElseIf Not m_Father Is Nothing Then
                    ' The collection comes from the father's Children. For a father that is an
                    ' instance, this resolves to the collection that holds the top ancestor.
                    Return SearchTrueParent(m_Father.Children)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As Instances)
                Try

                    ' Parent
                    m_Parent = Value

                    ' Key
                    If m_Parent Is Nothing Then m_strKey = ""

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Walks up the children collections until it reaches an Instances collection. A Children
        ''' collection leads to its owning instance: a Scene gives its AllInstances, any other
        ''' instance repeats the search on that instance's Parent. A collection of any other kind
        ''' gives Nothing.
        ''' </summary>
        Public Shared Function SearchTrueParent(objInstances As BaseInstances) As Instances

            If TypeOf objInstances Is Children Then
                Dim objInstance As BaseInstance = DirectCast(objInstances, Children).InstanceFather

                ' Se` il padre è la scena allora ritroverò tutte le instances
                ' altrimenti se è un Instance allora il ritorno sarà la cartella dei figli
                If TypeOf objInstance Is Scene Then
                    Return DirectCast(objInstance, Scene).AllInstances
                Else
                    ' Example: a grandchild's Children leads to its father, which is not a Scene,
                    ' so the search continues with the father's Parent, eventually reaching the
                    ' scene's AllInstances or the collection holding the top ancestor.
                    Return SearchTrueParent(objInstance.Parent)
                End If

            ElseIf TypeOf objInstances Is Instances Then

                Return DirectCast(objInstances, Instances)

            Else

                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Gets the Instance Collection as Children if that instance is depending by an other instance
        ''' </summary>
        <ComponentModel.Category("Instance"), ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property Children() As BaseInstances
            Get
                Return m_Children
            End Get
        End Property

        ''' <summary>
        ''' Gets or Sets the order for rendering the current Instance.
        ''' </summary>
        ''' <value>By default the ZOrder is 0 telling that the current Instance is ignored</value>
        <ComponentModel.Browsable(False)>
        Public Overridable Property ZOrder() As Byte
            Get
                Return m_ZOrder
            End Get
            Set(ByVal Value As Byte)
                m_ZOrder = Value
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Property NoScaleToChild() As Boolean
            Get
                Return m_NoScaleToChild
            End Get
            Set(ByVal Value As Boolean)
                m_NoScaleToChild = Value
            End Set
        End Property

#End Region

#Region " Scale Factor and Translation "

        ''' <summary>
        ''' Gets or sets the Scaling Factor of the object.
        ''' </summary>
        <ComponentModel.Category("Instance")>
        Public Overridable Property Scale() As Point3D
            Get
                Return m_Scale
            End Get
            Set(ByVal Value As Point3D)
                Try

                    ' A veto leaves everything unchanged. Otherwise the value goes to the scale
                    ' link, whose handler clamps it, updates the size and refreshes the transform.
                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    m_ScaleLink.SetValue(Value)

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Size of the object.
        ''' </summary>
        <ComponentModel.Category("Instance")>
        Public Overridable Property Size As Point3D
            Get
                ' Size is whatever the size link currently holds. The scale handler keeps it equal
                ' to native extent times scale, after clamping.
                Return m_SizeLink.GetValue()
            End Get
            Set(ByVal Value As Point3D)
                Try

                    ' Writing the size link starts m_SizeLink_onValueChanged, which turns the size
                    ' back into a scale per axis.
                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    m_SizeLink.SetValue(Value)

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Position.
        ''' </summary>
        <ComponentModel.Category("Instance")>
        Public Overridable Property Position() As Point3D
            Get
                Return m_Position
            End Get
            Set(ByVal Value As Point3D)
                Try

                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    m_PositionLink.SetValue(Value)

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try


            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Rotation Angle expressed in degree
        ''' </summary>
        <ComponentModel.Category("Instance")>
        Public Overridable Property Rotation() As Point3D
            Get
                ' Returns degrees as last received, not the normalised hundredths in m_Rotation,
                ' so a -90 written here reads back as -90.
                Return m_RotationAppo
            End Get
            Set(ByVal Value As Point3D)
                Try

                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    m_RotationLink.SetValue(Value)

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Extra Trasformation Matrix
        ''' </summary>
        Public Overridable Property ExtraMatrix() As Matrix4
            Get
                Return m_ExtraMatrix
            End Get
            Set(ByVal Value As Matrix4)
                Try

                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    ' The extra matrix is stored without an undo record, and Refresh_Trasform then
                    ' passes it into this level's entry and to all descendants.
                    m_ExtraMatrix = Value

                    Refresh_Trasform()

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Editor Trasformation Matrix
        ''' </summary>
        Friend Property EditorMatrix() As Matrix4
            Get
                Return m_EditorMatrix
            End Get
            Set(ByVal Value As Matrix4)
                Try

                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    ' Same as ExtraMatrix, for the editor matrix, which Build_TransformMatrix
                    ' multiplies in last.
                    m_EditorMatrix = Value

                    Refresh_Trasform()

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Overridable Property QuaternionTransform() As Quaternion
            Get
                Return m_Quaternion
            End Get
            Set(ByVal Value As Quaternion)
                Try

                    Dim Cancel As Boolean = False
                    RaiseEvent BeforeTransformationChange(Cancel)
                    If Cancel Then Exit Property

                    ' The quaternion is normalised before it is stored, inside an undo bracket, so
                    ' an undo record holds a unit quaternion.
                    Dim UndoHandling As Integer = PushActionStart(UndoAction.quaternion)

                    m_Quaternion = Value
                    m_Quaternion.Normalize()

                    PushActionEnd(UndoHandling)

                    ' Refresh the total and partial trasformation matrix
                    Refresh_Trasform()

                Catch ex As System.Exception

                    Throw New Exception.Exception(ex)

                End Try
            End Set
        End Property


        ''' <summary>
        ''' Gets the Hierarchy Rotation Matrix
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property HierarchyTransform() As typeTransform
            Get
                Return m_HierarchyTransform
            End Get
        End Property

#End Region

#Region " Color "

        ''' <summary>
        ''' Gets or sets the default color
        ''' </summary>
        <ComponentModel.Category("Instance")>
        Public Overridable Property Color() As Color.ColorF
            Get
                Return m_Color
            End Get
            Set(ByVal Value As Color.ColorF)

                Dim UndoHandling As Integer = PushActionStart(UndoAction.color)

                m_Color = Value

                PushActionEnd(UndoHandling)

            End Set
        End Property

#End Region

#Region " Selection "

        ''' <summary>
        ''' Is True if the object is selected, False otherwise.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable Property Selected() As Boolean
            Get
                Return m_bSelected
            End Get
            Set(ByVal Value As Boolean)

                ' With no resolvable parent collection the setter does nothing. Selection is owned
                ' by the collection's SelectedItem rather than by the instance alone.
                Dim objInstances As Instances = Me.Parent
                If objInstances Is Nothing Then Exit Property

                If Value Then

                    objInstances.SelectedItem = Me

                Else

                    ' Deselecting is applied only when this instance is the collection's current
                    ' selection; deselecting any other instance is ignored.
                    If Not objInstances.SelectedItem Is Nothing AndAlso objInstances.SelectedItem.Equals(Me) Then
                        m_bSelected = False
                        objInstances.SelectedItem = Nothing
                    End If

                End If


            End Set
        End Property

        ''' <summary>
        ''' Sets the selection flag and raises onSelection with no sender or arguments. An instance
        ''' with CanSelect False is forced to unselected and the function returns False, so a caller
        ''' can see that the request was refused.
        ''' </summary>
        Friend Function Selection(value As Boolean) As Boolean

            RaiseEvent onBeforeSelection()

            If Not m_CanSelect Then
                ' This instance is not selectable set it not selected and return
                m_bSelected = False
                Return False
            End If

            ' Swap the selection state
            m_bSelected = value

            ' Launch the Select value event
            RaiseEvent onSelection(Nothing, Nothing)

            ' Returns the requested state, which for a selectable instance is now the stored
            ' state.
            Return value

        End Function

        ''' <summary>
        ''' Object can be selected from the viewport
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable Property CanSelect() As Boolean
            Get
                Return m_CanSelect
            End Get
            Set(ByVal Value As Boolean)
                m_CanSelect = Value
            End Set
        End Property
        ''' <summary>
        ''' Object should rendered or no
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable Property CanRender() As Boolean
            Get
                Return m_CanRender
            End Get
            Set(ByVal Value As Boolean)
                m_CanRender = Value
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Overridable Property CanRenderScanline() As Boolean
            Get
                Return m_CanRenderScanline
            End Get
            Set(ByVal Value As Boolean)
                m_CanRenderScanline = Value
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Overridable Property CanRenderWireframe() As Boolean
            Get
                Return m_CanRenderWireframe
            End Get
            Set(ByVal Value As Boolean)
                m_CanRenderWireframe = Value
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Overridable Property CanFireEventsMouse() As Boolean
            Get
                Return m_CanFireEventsMouse
            End Get
            Set(ByVal Value As Boolean)
                m_CanFireEventsMouse = Value
            End Set
        End Property

        ''' <summary>
        ''' Get or Sets if it the Instance is animable or no.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable Property CanAnimate() As Boolean
            Get
                Return m_CanAnimate
            End Get
            Set(ByVal Value As Boolean)
                m_CanAnimate = Value
                ' The animatable flag of the position, rotation and scale links follows this
                ' property, so disabling it stops all three from animating.
                m_PositionLink.CanAnimate = m_CanAnimate
                m_RotationLink.CanAnimate = m_CanAnimate
                m_ScaleLink.CanAnimate = m_CanAnimate
            End Set
        End Property

#End Region

#Region " Constraints "

        ''' <summary>
        ''' Get or Set a collection of constraints collected in this instance
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property Constraints() As Constraint.Instance.Constraints
            Get
                Return m_Constraints
            End Get
        End Property

#End Region

#Region " Rotation Matrix "
        ''' <summary>
        ''' Get the rotation trasform matrix of the Instance
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property RotationTransformMatrix() As Matrix4
            Get
                Return m_RotationTransformMatrix
            End Get
        End Property

#End Region

#Region " Connection Property "

        ''' <summary>
        ''' Gets the instance out connection of Instance
        ''' </summary>
        ''' <remarks>Non è connettibile a fili, restituisce l'istanza (this)</remarks>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property Out_Instance() As Node.Connection.BaseInstance
            Get
                Return m_ConnInstance
            End Get
        End Property

#End Region

#Region " Build Trasformation Matrix "

        Friend ReadOnly Property NormalTransformMatrix() As Matrix4
            Get
                Return m_NormalTransformMatrix
            End Get
        End Property

        ''' <summary>
        ''' Gets the Trasformation Matrix
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property TransformMatrix() As Matrix4
            Get
                Return m_TransformMatrix
            End Get
        End Property
        Friend ReadOnly Property PointOriginMatrix() As Matrix4
            Get
                Return m_PointOriginMatrix
            End Get
        End Property

        ''' <summary>
        ''' Refresh the local trasformation matrix
        ''' </summary>
        Private Sub Refresh_Matrix()

            ' Faccio il build della matrice di trasformazione per la trasformazione
            m_ObjectMatrix = Build_TransformMatrix(m_arTrasformList(m_ObjectTrasformIndex), True)
            ' The full local matrix for this level is written back into its own entry. Children
            ' read it from there after copying the list, and Refresh_Matrix reads ancestor entries
            ' the same way.
            m_arTrasformList(m_ObjectTrasformIndex).arMatrix = m_ObjectMatrix

            ' Calcolo la matrice di scala
            Dim tScale As Point3D = m_ObjectMatrix.getScale
            ' A pure scale matrix is built from the values getScale returns for the composed
            ' matrix. Multiplying by its inverse gives arMatrixNoScale, which replaces arMatrix
            ' for descendants when NoScaleToChild is set.
            Dim objMatrixScale As Matrix4 = Matrix4.BuildByScale(tScale.X, tScale.Y, tScale.Z)
            m_arTrasformList(m_ObjectTrasformIndex).arScaleMatrix = objMatrixScale
            Dim objMatrixScaleInverse = Matrix4.get_Inverse(objMatrixScale)

            m_arTrasformList(m_ObjectTrasformIndex).arMatrixNoScale = m_ObjectMatrix * objMatrixScaleInverse


            '******************************************************************************************************************
            ' Order1 Matrix Hierarchy 
            '******************************************************************************************************************


            m_HierarchyTransform.TransformOnlyChild.Identity()
            ' Products of the ancestor matrices only. Example: at own index 2, TransformOnlyChild
            ' = M0 * M1 and Transform = M0 * M1 * M2, with M0 replaced by its no-scale form when
            ' level 0 has NoScaleToChild set.
            For i As Integer = 0 To m_ObjectTrasformIndex - 1
                If m_arTrasformList(i).NoScaleToChild Then
                    m_HierarchyTransform.TransformOnlyChild *= m_arTrasformList(i).arMatrixNoScale
                Else
                    m_HierarchyTransform.TransformOnlyChild *= m_arTrasformList(i).arMatrix
                End If
            Next

            ' Inverse Trasformation Matrix of Possible Father
            m_HierarchyTransform.InverseTransformOnlyChild.Inverse(m_HierarchyTransform.TransformOnlyChild)

            ' Build Total Trasformation Matrix
            m_HierarchyTransform.Transform = m_HierarchyTransform.TransformOnlyChild * m_arTrasformList(m_ObjectTrasformIndex).arMatrix

            ' Inverse Trasformation Matrix
            m_HierarchyTransform.InverseTransform.Inverse(m_HierarchyTransform.Transform)

            '******************************************************************************************************************
            ' Order2 Matrix Hierarchy 
            '******************************************************************************************************************

            m_HierarchyTransform.RotationScaleOnlyChild = m_HierarchyTransform.TransformOnlyChild
            ' The ancestors-only matrix with its translation zeroed keeps only the rotation and
            ' scale that ancestors pass down.
            m_HierarchyTransform.RotationScaleOnlyChild.SetTranslate(Point3D.Zero)

            ' Inverse Rotation Matrix of Possible Father
            m_HierarchyTransform.InverseRotationScaleOnlyChild.Inverse(m_HierarchyTransform.RotationScaleOnlyChild)

            '******************************************************************************************************************
            ' Order2 Matrix Hierarchy 
            '******************************************************************************************************************


            ' Build Matrice di ROTAZIONE SENZA TRANSLAZIONE locale dell'ENTITY rispetto al riferimento di LANCIO
            m_arTrasformList(m_ObjectTrasformIndex).arRotationMatrix = m_arTrasformList(m_ObjectTrasformIndex).arMatrixNoScale
            ' This level's own rotation without translation and without scale, taken from the
            ' no-scale matrix; Order3 and Order7 multiply it into the hierarchy products.
            m_arTrasformList(m_ObjectTrasformIndex).arRotationMatrix.SetTranslate(Point3D.Zero)


            '******************************************************************************************************************
            ' Order3 Matrix Hierarchy 
            '******************************************************************************************************************

            ' Build Matrix Rotazione Dad Without Rotation Local
            m_HierarchyTransform.RotationOnlyChild.Identity()
            ' The ancestor rotations are multiplied in the same order as the transforms, leaving
            ' out every scale and translation.
            For i As Integer = 0 To m_ObjectTrasformIndex - 1
                m_HierarchyTransform.RotationOnlyChild *= m_arTrasformList(i).arRotationMatrix
            Next


            '******************************************************************************************************************
            ' Order4 Matrix Hierarchy 
            '******************************************************************************************************************


            ' Build The Totale Matrix Rotazione Dad Without Rotation Local
            m_HierarchyTransform.Rotation = m_HierarchyTransform.RotationOnlyChild * m_arTrasformList(m_ObjectTrasformIndex).arRotationMatrix


            '******************************************************************************************************************
            ' Order5 Matrix Hierarchy 
            '******************************************************************************************************************


            ' NEL CASO DI NoScaleToChild NOI DOBBIAMO OTTERE SOLO LA MATRICE DI ROTAZIONEN INALTERATA
            m_HierarchyTransform.RotationNoQuaternion = Build_TransformMatrix(m_arTrasformList(m_ObjectTrasformIndex), False)
            ' The local matrix is rebuilt without the quaternion, its scale is divided out with
            ' the same inverse scale matrix and its translation dropped, leaving the Euler
            ' rotation of this level alone.
            m_HierarchyTransform.RotationNoQuaternion = m_HierarchyTransform.RotationNoQuaternion * objMatrixScaleInverse
            m_HierarchyTransform.RotationNoQuaternion.SetTranslate(Point3D.Zero)

            '******************************************************************************************************************
            ' Order7 Matrix Hierarchy 
            '******************************************************************************************************************

            m_HierarchyTransform.RotationScale.Identity()
            ' Includes this level: i runs up to the own index. Ancestors with NoScaleToChild
            ' contribute rotation only, while this level always adds its scale. Example: at index
            ' 1 with level 0 flagged, RotationScale = R0 * (R1 * S1).
            For i As Integer = 0 To m_ObjectTrasformIndex

                If m_arTrasformList(i).NoScaleToChild And i < m_ObjectTrasformIndex Then
                    m_HierarchyTransform.RotationScale *= m_arTrasformList(i).arRotationMatrix
                Else
                    m_HierarchyTransform.RotationScale *= m_arTrasformList(i).arRotationMatrix * m_arTrasformList(i).arScaleMatrix
                End If

            Next
            ' Inverse Rotazione Totale delle Matrice Rotazione
            m_HierarchyTransform.InverseRotationScale.Inverse(m_HierarchyTransform.RotationScale)

            '******************************************************************************************************************
            ' Order8 Matrix Hierarchy 
            '******************************************************************************************************************

            m_HierarchyTransform.Transpose = Matrix4.Transpose_adjoint(m_HierarchyTransform.Transform)
            ' Adjoint transposes of the transform and of its inverse, which Transform uses to
            ' carry normals between spaces.
            m_HierarchyTransform.InverseTranspose = Matrix4.Transpose_adjoint(m_HierarchyTransform.InverseTransform)

        End Sub

        ''' <summary>
        ''' Build the local trasformation matrix (the concatenation of World * Extra * Position * Rotation * Scaling * Editor * Camera
        ''' </summary>
        ''' <param name="tpTL">One element of the TrasformList</param>
        Friend Function Build_TransformMatrix(ByRef tpTL As TrasformList, bQuaternion As Boolean) As Matrix4

            ' Composes quaternion * extra * translate * rotate * scale * editor for one entry.
            ' Because tpTL is ByRef, its quaternion is normalised in the caller's list, and
            ' m_MatrixQuaternion is overwritten whenever bQuaternion is True. With bQuaternion
            ' False the quaternion factor stays identity.
            Dim MatrixScale As Matrix4 = Matrix4.BuildByScale(tpTL.ScaleX, tpTL.ScaleY, tpTL.ScaleZ)
            Dim MatrixTranslate As Matrix4 = Matrix4.BuildByTranslate(tpTL.PosX, tpTL.PosY, tpTL.PosZ)
            ' The angles are taken as integer hundredths of a degree, the form the entries hold
            ' after Refresh_Trasform.
            Dim MatrixRotation As Matrix4 = Matrix4.BuildByRotation(CInt(tpTL.AngX), CInt(tpTL.AngY), CInt(tpTL.AngZ))

            Dim MatrixQuaternion As Matrix4 = Matrix4.GetIdentity

            If bQuaternion Then
                tpTL.Quaternion.Normalize()
                m_MatrixQuaternion = tpTL.Quaternion.ConvertTo_Matrix
                MatrixQuaternion = m_MatrixQuaternion
            End If

            ' Compute the concatenate matrix 
            Return MatrixQuaternion * tpTL.ExtraMatrix * MatrixTranslate * MatrixRotation * MatrixScale * tpTL.EditorMatrix

        End Function

        ' Matrix Texture
        Friend Function Build_TextureMatrix() As Matrix4

            ' Calcolo i seguenti valori
            ' Determino un fattore di scala per fare un unico scala a tutti gli oggetti mannten i domini omogenei
            Dim vScaleFactor As Point3D
            ' Maps the shape's native box onto a box centred on zero with a width of one on each
            ' axis. A per-axis factor of 1/extent, clamped by cstMinSize and cstMaxSize, is
            ' combined with a translation by the negated centre. Without a shape both parts are
            ' neutral.
            Dim tLengthVector As Single
            '
            ' v'x = (vx - Dx) * 1 / Rx
            ' v'y = (vy - Dy) * 1 / Ry
            ' v'z = (vz - Dz) * 1 / Rz
            '
            ' L'immagine della texture appare al centro della forma geometrica (e può assumere il Point of View come &origine).
            ' Opzionalmente il progettista può trasferire la Frame della Texture in funzione al Point of View della scena.

            If m_Shape Is Nothing Then
                vScaleFactor = New Point3D(1, 1, 1)
            Else

                ' Trasformo tutto all'interno del dominio [0.0..1.0]
                ' e calcolo il fattore di scala per fare un unica scala per i seguenti oggetti
                ' mantenendo i confini della shape all'interno del dominio [0..1]

                If m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin <> 0 Then
                    ' Example: XMin -1 and XMax 3 give an extent of 4 and a factor of 0.25. An
                    ' axis with zero extent skips this block and keeps the value vScaleFactor had
                    ' when declared.
                    vScaleFactor.X = 1 / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    tLengthVector = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * vScaleFactor.X
                    ' Extent times factor is the width after scaling; it is kept inside the same
                    ' limits the scale and size handlers use.
                    If tLengthVector > cstMaxSize Then
                        vScaleFactor.X = cstMaxSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    ElseIf tLengthVector < cstMinSize Then
                        vScaleFactor.X = cstMinSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    End If
                End If

                If m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin <> 0 Then
                    vScaleFactor.Y = 1 / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    tLengthVector = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * vScaleFactor.Y
                    If tLengthVector > cstMaxSize Then
                        vScaleFactor.Y = cstMaxSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    ElseIf tLengthVector < cstMinSize Then
                        vScaleFactor.Y = cstMinSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    End If
                End If

                If m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin <> 0 Then
                    vScaleFactor.Z = 1 / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    tLengthVector = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * vScaleFactor.Z
                    If tLengthVector > cstMaxSize Then
                        vScaleFactor.Z = cstMaxSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    ElseIf tLengthVector < cstMinSize Then
                        vScaleFactor.Z = cstMinSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    End If
                End If

            End If

            ' Build the SCALE and TRANSLATE MATRIX
            Dim MatrixScale As Matrix4 = Matrix4.BuildByScale(vScaleFactor.X, vScaleFactor.Y, vScaleFactor.Z)
            Dim vTranslate As Point3D
            If m_Shape Is Nothing Then
                vTranslate = New Point3D(0, 0, 0)
            Else
                ' The negated centre of each axis: for X from -1 to 3 the translation is -(−1 + 2)
                ' = -1. Applied before the scale, 3 maps to (3 - 1) * 0.25 = 0.5 and -1 maps to
                ' -0.5.
                vTranslate = New Point3D(-(m_Shape.BoundNative.XMin + ((m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) / 2)), _
                                         -(m_Shape.BoundNative.YMin + ((m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) / 2)), _
                                         -(m_Shape.BoundNative.ZMin + ((m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) / 2)))
            End If
            Dim MatrixTranslate As Matrix4 = Matrix4.BuildByTranslate(vTranslate.X, vTranslate.Y, vTranslate.Z)

            ' Compute the concatenate matrix  
            Return MatrixScale * MatrixTranslate

        End Function

        Public Function get_PerspectiveCenter() As PointF2D

            Try

                ' Requires a Transform call with a camera that has not raised Changed since,
                ' because that event clears m_CameraRender.
                If m_CameraRender Is Nothing Then
                    Throw New Exception.ScreenBufferNothingException
                End If

                ' Trasform points of instance and build Bounding Box
                Dim v3DCenter As Point3D = m_TransformMatrix.VertexMultiply(New Point3D(0, 0, 0))
                Return m_CameraRender.Get_Perspective(v3DCenter)

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Function

        Public Overridable Function Get_TransformNormal(ByVal N As Point3D) As Point3D

            ' Normals go through the adjoint-transpose chain instead of the point matrix, so
            ' non-uniform scale does not tilt them. The result is renormalised.
            Dim NTemp As Point3D = m_NormalTransformMatrix.VertexMultiply(N)
            NTemp.Normalize()
            Return NTemp

        End Function

        Public Function Get_TransformPoint(ByVal P As Point3D) As Point3D

            Return m_TransformMatrix.VertexMultiply(P)

        End Function

        Public Overridable Function Get_OriginNormal(ByVal N As Point3D) As Point3D

            ' Takes a camera-space normal back into local space and renormalises it.
            Dim NTemp As Point3D = m_NormalOriginMatrix.VertexMultiply(N)
            NTemp.Normalize()

            ' Se sono operazioni di booleana conviene arrotondare a 1 o -1 
            If Math.Abs(NTemp.X) >= 0.9999999 Then NTemp.set_Values(1 * Math.Sign(NTemp.X), 0, 0)
            If Math.Abs(NTemp.Y) >= 0.9999999 Then NTemp.set_Values(0, 1 * Math.Sign(NTemp.Y), 0)
            If Math.Abs(NTemp.Z) >= 0.9999999 Then NTemp.set_Values(0, 0, 1 * Math.Sign(NTemp.Z))

            Return NTemp

        End Function

        Public Function Get_WorldToTextureSpace(ByVal P As Point3D) As Point3D

            ' Expects a camera-space point and is valid only after Transform has built
            ' m_PointToTextureMatrix.
            Return m_PointToTextureMatrix.VertexMultiply(P)

        End Function

        Public Function Get_OriginPoint(ByVal P As Point3D) As Point3D

            ' The inverse of Get_TransformPoint: camera space back to the instance's local space.
            Return m_PointOriginMatrix.VertexMultiply(P)

        End Function

#End Region

#Region " Instance Methods "

        Public Overridable Sub CopyTransformation(ByVal objInstance As BaseInstance)

            ' Copies position, rotation, extra matrix, quaternion and father from another
            ' instance, after giving BeforeTransformationChange a chance to veto. The fields are
            ' written directly, so no undo record is made here and Refresh_Trasform runs only
            ' through the father link handler, which returns early when the father is unchanged.
            Dim Cancel As Boolean = False
            RaiseEvent BeforeTransformationChange(Cancel)
            If Cancel Then Exit Sub

            Dim objTempInstance As BaseInstance

            objTempInstance = objInstance

            m_Position = objTempInstance.Position
            ' The source getter returns degrees, while m_Rotation holds hundredths, so the value
            ' is multiplied by 100: 30 degrees becomes 3000.
            m_Rotation = objTempInstance.Rotation * 100
            m_ExtraMatrix = objTempInstance.ExtraMatrix
            m_Quaternion = objTempInstance.QuaternionTransform

            Me.Father = objTempInstance.Father
            objTempInstance = Nothing

        End Sub

        Public Function SearchInChildrenTree(ByVal objInstance As BaseInstance) As Boolean

            ' Depth-first search through the whole subtree. The father handler uses it to refuse a
            ' father that is one of this instance's own descendants.
            If m_Children.Contains(objInstance) Then

                ' Esiste il figlio è stato trovato
                Return True

            Else

                ' Serch fo no instance inside children
                For Each objChild As BaseInstance In m_Children
                    If objChild.SearchInChildrenTree(objInstance) Then Return True
                Next

            End If

            Return False

        End Function

#End Region

#Region " Other Methods "

        Public Sub CopyAttributes(ByVal input As BaseInstance, Optional NoConnection As Boolean = True)

            ' The public setters are used first, so vetoes, link handlers and undo brackets all
            ' run. The cached matrices are then copied straight from the input, so the copy
            ' renders like the source without waiting for Transform.
            Me.Name = input.Name
            Me.Visible = input.Visible
            ' With NoConnection the shape and material are bound directly, leaving the connections
            ' untouched; otherwise they are relinked through the Material and Shape setters.
            If NoConnection Then
                Me.SetShapeNoConnection(input.Shape)
                Me.SetMaterialNoConnection(input.Material)
            Else
                Me.Material = input.Material
                Me.Shape = input.Shape
            End If
            Me.ZOrder = input.ZOrder
            Me.Position = input.Position
            Me.Scale = input.Scale
            Me.Rotation = input.Rotation
            Me.QuaternionTransform = input.QuaternionTransform
            Me.ExtraMatrix = input.ExtraMatrix
            Me.Color = input.Color

            ' Ricalco
            ' Faccio il build del punto sulla coordinata liscia
            m_PointOriginMatrix = input.m_PointOriginMatrix
            ' Copying the hierarchy bundle and camera matrices replaces what the setters above
            ' just rebuilt for this instance's own father chain.
            m_HierarchyTransform = input.m_HierarchyTransform

            ' Faccio il build delle normali sulla coordinata locale
            m_NormalOriginMatrix = input.m_NormalOriginMatrix
            m_NormalTransformMatrix = input.m_NormalTransformMatrix

            ' Build Matrice per le Coordinate del Mondo
            m_TransformMatrix = input.m_TransformMatrix

            ' Corregge l'angolo di rotazione
            m_ExtraMatrix = input.m_ExtraMatrix
            m_MatrixQuaternion = input.m_MatrixQuaternion

            m_ObjectMatrix = input.m_ObjectMatrix
            m_RotationTransformMatrix = input.m_RotationTransformMatrix
            m_ObjectTextureMatrix = input.m_ObjectTextureMatrix
            m_PointToTextureMatrix = input.m_PointToTextureMatrix

        End Sub

        Public Overridable Function Intersect(ByVal RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint

            ' Delegates the ray test to the shape, passing this instance so the shape can use its
            ' matrices. An instance without a shape cannot answer.
            Return m_Shape.Get_IntersectRay(Me, RTRay, RTParameters)

        End Function

#End Region

#Region " Trasform Methods "
        Sub RotateMatrixByAxis(ByVal theta As Single, ByVal axis As Point3D)

            ' Theta is in degrees and is converted with Radians. The rotation is multiplied onto
            ' m_ExtraMatrix without calling Refresh_Trasform, so it takes effect at the next
            ' refresh.
            Dim senT As Single = CSng(Math.Sin(Radians(theta)))
            Dim cosT As Single = CSng(Math.Cos(Radians(theta)))

            ' get the matrix of rotation typeTransform
            Dim RotMat As Matrix4 = Matrix4.MatrixByRotate(senT, cosT, axis)

            ' concatenate the extra transform matrix with the rotation
            m_ExtraMatrix *= RotMat

        End Sub
        ''' <summary>
        ''' Like RotateMatrixByAxis, it multiplies a look-at matrix onto m_ExtraMatrix and leaves
        ''' the refresh to the caller.
        ''' </summary>
        Sub MatrixByLookAt(ByVal pos As Point3D, ByVal look As Point3D, ByVal up As Point3D)

            ' get the matrix of rotation typeTransform
            Dim v_Matrix As Matrix4 = Matrix4.MatrixByLookAt(pos, look, up)

            ' concatenate the extra transform matrix with the rotation
            m_ExtraMatrix *= v_Matrix

        End Sub

#End Region

#Region " Material object "

        ''' <summary>
        ''' Delete the references of the material object in the instance
        ''' </summary>
        ''' <param name="MaterialToRemove">the material object to remove</param>
        Friend Sub RemoveMaterial(ByVal MaterialToRemove As Material.BaseMaterial)

            ' The argument is not used: the instance drops whatever material it holds by unlinking
            ' the material connection.
            Me.Material = Nothing

        End Sub
        Private Sub RemoveMaterial_Interface(ByVal MaterialToRemove As Material.BaseMaterial) Implements Material.IHasMaterial.RemoveMaterial
            RemoveMaterial(MaterialToRemove)
        End Sub

#End Region

#Region " BoundingBox "
        Friend Sub FinishCompute()

            ' The flag is set before the work, so a Transform called from inside the shape's
            ' FinishCompute does not start FinishCompute again.
            m_bFinishCompute = True

            ' Finish the shape compute
            If Not m_Shape Is Nothing Then
                m_Shape.FinishCompute()
            End If

            ' Refresh the bounding box
            Refresh_BoundingBox()

        End Sub
        Friend Sub Refresh_BoundingBox()

            ' Se finisce il compute si può iniziare a trasformare
            For Each objInstance As BaseInstance In m_Children
                ' Children are refreshed first, so the whole subtree gets new bounds even when
                ' this instance has no shape.
                objInstance.Refresh_BoundingBox()
            Next

            If Not m_Shape Is Nothing Then
                Dim objBound As BoundingBox = m_Shape.BoundNative
                With m_Bound
                    ' Native bounds are multiplied by the local scale: X from -1 to 1 at scale 2
                    ' becomes -2 to 2 before the tolerance padding. Without a shape, m_Bound keeps
                    ' its previous value.
                    .XMin = objBound.XMin * m_Scale.X
                    .XMax = objBound.XMax * m_Scale.X
                    .YMin = objBound.YMin * m_Scale.Y
                    .YMax = objBound.YMax * m_Scale.Y
                    .ZMin = objBound.ZMin * m_Scale.Z
                    .ZMax = objBound.ZMax * m_Scale.Z
                    ' moltiplico tutte le dimensioni
                    ' per PermiBoundingBox
                    .IncrementPercentage(BoundingBox.IncrementTollerance)
                End With
            End If

            ' Diagonal of the padded box. Example: extents 3, 4 and 0 give 5.
            m_MaxSectionObject = New Point3D(m_Bound.XMax - m_Bound.XMin, m_Bound.YMax - m_Bound.YMin, m_Bound.ZMax - m_Bound.ZMin).Length

        End Sub

#End Region

#Region " OnChanged Event "

        Friend Sub RaiseEvent_Changed()
            RaiseEvent Changed()
        End Sub

#End Region

#Region " Father Private Methods "

        Private Sub CleanFather()

            ' Removes this instance from the father's Children by key before dropping the
            ' reference. The father connection itself is left linked.
            If m_Father Is Nothing Then Exit Sub

            ' Rimuove dal padre l'istanza corrente
            If m_Father.Children.Contains(Me) Then m_Father.Children.Remove(Me.Key)
            m_Father = Nothing

        End Sub

#End Region

#Region " Mouse Events "

        ''' <summary>
        ''' The Fire_ methods let the viewport raise this instance's mouse and selection events with
        ''' the instance as sender.
        ''' </summary>
        Friend Sub Fire_MouseEnter(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseEnter(Me, e)
        End Sub

        Friend Sub Fire_MouseMove(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseMove(Me, e)
        End Sub

        Friend Sub Fire_MouseLeave(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseLeave(Me, e)
        End Sub

        Friend Sub Fire_MouseDown(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseDown(Me, e)
        End Sub

        Friend Sub Fire_MouseUp(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseUp(Me, e)
        End Sub

        Friend Sub Fire_MouseClick(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseClick(Me, e)
        End Sub

        Friend Sub Fire_MouseDoubleClick(e As Viewport.ViewportEventArgs)
            RaiseEvent MouseDoubleClick(Me, e)
        End Sub

        Friend Sub Fire_onSelection(e As Viewport.ViewportEventArgs)
            RaiseEvent onSelection(Me, e)
        End Sub


#End Region

#Region " Function using modify to project on Action Plane "

        ''' <summary>
        ''' Handles the Changed event of the m_objCameraRender control.
        ''' </summary>
        Private Sub m_objCameraRender_Changed() Handles m_CameraRender.Changed

            ' Notifico la fine dei cambiamenti 

            ' Annullo la camera di rendering
            m_CameraRender = Nothing

        End Sub

#End Region

#Region " Connection Events "


        ''' <summary>
        ''' Gets or sets the position vector or point from connection.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property PositionLink() As Node.Connection.Point3D
            Get
                Return m_PositionLink
            End Get
        End Property
        Private Sub m_PositionLink_onValueChanged() Handles m_PositionLink.onValueChanged
            ' The clamped position is written field by field inside a translation undo bracket,
            ' then Refresh_Trasform carries it to this level's entry and all children.
            Dim Value As Point3D = m_PositionLink.GetValue()

            Dim UndoHandling As Integer = PushActionStart(UndoAction.traslation)

            ' set the value
            With m_Position

                ' Each coordinate goes through NumberInRange with a bound of 2,000,000,000.
                .X = NumberInRange(Value.X, 2000000000.0F)
                .Y = NumberInRange(Value.Y, 2000000000.0F)
                .Z = NumberInRange(Value.Z, 2000000000.0F)

            End With

            PushActionEnd(UndoHandling)

            Refresh_Trasform()

        End Sub

        ''' <summary>
        ''' Gets or sets the rotation angle from connection.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property RotationLink() As Node.Connection.Point3D
            Get
                Return m_RotationLink
            End Get
        End Property
        Private Sub m_RotationLink_onValueChanged() Handles m_RotationLink.onValueChanged
            ' Handles a rotation arriving in degrees. The raw value is kept for the getter, and
            ' m_Rotation stores non-negative hundredths.
            Dim Value As Point3D = m_RotationLink.GetValue()

            Dim UndoHandling As Integer = PushActionStart(UndoAction.rotation)

            m_RotationAppo = Value

            ' Caso 1: Ritornano un Nuovo angolo che sforerà l'asse delle z 
            ' Caso 2: Potrebbe tornare un nuovo angolo < di zero e allora sia trasforma in modo tale da uscirme

            If m_RotationAppo.X < 0 Then
                ' Only one turn is added: -90 becomes 27000, but -400 gives -40 * 100 = -4000,
                ' which stays negative.
                m_Rotation.X = (360 + m_RotationAppo.X) * 100
            Else
                m_Rotation.X = m_RotationAppo.X * 100
            End If

            If m_RotationAppo.Y < 0 Then
                m_Rotation.Y = (360 + m_RotationAppo.Y) * 100
            Else
                m_Rotation.Y = m_RotationAppo.Y * 100
            End If

            If m_RotationAppo.Z < 0 Then
                m_Rotation.Z = (360 + m_RotationAppo.Z) * 100
            Else
                m_Rotation.Z = m_RotationAppo.Z * 100
            End If

            PushActionEnd(UndoHandling)

            ' Called after the undo bracket closes, so the record holds only the rotation, not the
            ' transform refresh.
            Refresh_Trasform()

        End Sub

        ''' <summary>
        ''' Gets or sets the scale vector or point from connection.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property ScaleLink() As Node.Connection.Point3D
            Get
                Return m_ScaleLink
            End Get
        End Property
        Private Sub m_ScaleLink_onValueChanged() Handles m_ScaleLink.onValueChanged

            ' Turns a new scale into a size per axis (native extent times scale) and clamps the
            ' scale when that size leaves [cstMinSize, cstMaxSize]. The size link and the
            ' transform are updated only when the derived size differs from the stored one.
            Dim NewScale As Point3D = m_ScaleLink.GetValue()
            Dim NewSize As Point3D = m_SizeLink.GetValue()

            ' per a modifica
            Dim VectorIncrement As Point3D = Point3D.Zero

            Dim UndoHandling As Integer = PushActionStart(UndoAction.scale)

            m_Scale = NewScale

            ' Per axis: zero extent or zero scale reports the raw extent, a box still holding the
            ' ±MaxSize sentinel reports zero, and anything else is clamped.
            If Not m_Shape Is Nothing Then
                ' set the limit
                If (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * m_Scale.X = 0 Then
                    ' no differance
                    VectorIncrement.X = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                ElseIf m_Shape.BoundNative.XMax = -BoundingBox.MaxSize Or m_Shape.BoundNative.XMin = BoundingBox.MaxSize Then
                    ' for shape with no vertices
                    VectorIncrement.X = 0
                Else
                    ' there is something
                    VectorIncrement.X = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * m_Scale.X
                    ' Example: extent 10 at scale 500000 gives 5,000,000, above the limit, so the
                    ' scale becomes 2,000,000 / 10 = 200000 and the size 2,000,000.
                    If VectorIncrement.X > cstMaxSize Then
                        m_Scale.X = cstMaxSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                        VectorIncrement.X = cstMaxSize
                    ElseIf VectorIncrement.X < cstMinSize Then
                        m_Scale.X = cstMinSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                        VectorIncrement.X = cstMinSize
                    End If
                End If

                If (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * m_Scale.Y = 0 Then
                    VectorIncrement.Y = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                ElseIf m_Shape.BoundNative.YMax = -BoundingBox.MaxSize Or m_Shape.BoundNative.YMin = BoundingBox.MaxSize Then
                    VectorIncrement.Y = 0
                Else
                    VectorIncrement.Y = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * m_Scale.Y
                    If VectorIncrement.Y > cstMaxSize Then
                        m_Scale.Y = cstMaxSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                        VectorIncrement.Y = cstMaxSize
                    ElseIf VectorIncrement.Y < cstMinSize Then
                        m_Scale.Y = cstMinSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                        VectorIncrement.Y = cstMinSize
                    End If
                End If

                If (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * m_Scale.Z = 0 Then
                    VectorIncrement.Z = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                ElseIf m_Shape.BoundNative.ZMax = -BoundingBox.MaxSize Or m_Shape.BoundNative.ZMin = BoundingBox.MaxSize Then
                    VectorIncrement.Z = 0
                Else
                    VectorIncrement.Z = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * m_Scale.Z
                    If VectorIncrement.Z > cstMaxSize Then
                        m_Scale.Z = cstMaxSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                        VectorIncrement.Z = cstMaxSize
                    ElseIf VectorIncrement.Z < cstMinSize Then
                        m_Scale.Z = cstMinSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                        VectorIncrement.Z = cstMinSize
                    End If
                End If
            Else
                ' Comparing a Single with Nothing compares it with zero, so with no shape a zero
                ' scale on any axis is turned into 1.
                If m_Scale.X = Nothing Then m_Scale.X = 1
                If m_Scale.Y = Nothing Then m_Scale.Y = 1
                If m_Scale.Z = Nothing Then m_Scale.Z = 1
            End If

            ' Se la dimenzione è cambiata allora bisogna notificarlo 
            If NewSize <> VectorIncrement Then
                ' The size link is written only when the size changed. The size handler writes the
                ' scale link back only when its derived scale differs, so the two handlers stop
                ' once they agree.
                m_SizeLink.SetValue(VectorIncrement)

                ' Ricalcolo la trasformazione 
                Refresh_Trasform()

                ' Ricalcolo il boundbox
                Refresh_BoundingBox()
            End If

            ' The bracket closes after any refresh, so the scale record covers the whole change.
            PushActionEnd(UndoHandling)

        End Sub


        ''' <summary>
        ''' Gets or sets the size limit for the object box
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Overridable ReadOnly Property SizeLink() As Node.Connection.Point3D
            Get
                Return m_SizeLink
            End Get
        End Property
        Private Sub m_SizeLink_onValueChanged() Handles m_SizeLink.onValueChanged

            ' Turns a requested size into a scale per axis by dividing by the native extent,
            ' clamped with the same limits. An axis with zero extent keeps the scale link's
            ' current value, and an instance with no shape gets unit scale.
            Dim Value As Point3D = m_SizeLink.GetValue()
            Dim ScaleLink As Point3D = m_ScaleLink.GetValue()

            Dim Scale As Point3D = Point3D.One

            Dim UndoHandling As Integer = PushActionStart(UndoAction.scale)

            If Not m_Shape Is Nothing Then
                If m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin <> 0 Then
                    ' Example: extent 4 and a requested size of 10 give a scale of 2.5. A size of
                    ' 1e-20 gives an extent times scale below cstMinSize, so the scale becomes
                    ' cstMinSize / 4.
                    Scale.X = Value.X / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    ' verifico la correttezza della scala e la liscio 
                    Dim tLengthVector As Single = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * Scale.X
                    If tLengthVector > cstMaxSize Then
                        Scale.X = cstMaxSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    ElseIf tLengthVector < cstMinSize Then
                        Scale.X = cstMinSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    End If
                Else
                    ' Forzo a mantenere la scala 
                    Scale.X = m_ScaleLink.Value.X
                End If
                If m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin <> 0 Then
                    Scale.Y = Value.Y / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    ' verifico la correttezza della scala e la liscio 
                    Dim tLengthVector As Single = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * Scale.Y
                    If tLengthVector > cstMaxSize Then
                        Scale.Y = cstMaxSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    ElseIf tLengthVector < cstMinSize Then
                        Scale.Y = cstMinSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    End If
                Else
                    ' Forzo a mantenere la scala 
                    Scale.Y = m_ScaleLink.Value.Y
                End If
                If m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin <> 0 Then
                    Scale.Z = Value.Z / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    ' verifico la correttezza della scala e la liscio 
                    Dim tLengthVector As Single = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * Scale.Z
                    If tLengthVector > cstMaxSize Then
                        Scale.Z = cstMaxSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    ElseIf tLengthVector < cstMinSize Then
                        Scale.Z = cstMinSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    End If
                Else
                    ' Forzo a mantenere la scala 
                    Scale.Z = m_ScaleLink.Value.Z
                End If
            Else
                ' With no shape, size has no meaning, so scale falls back to one on every axis.
                Scale = Point3D.One
            End If

            ' Se la dimenzione è cambiata allora bisogna notificarlo 
            If ScaleLink <> Scale Then
                ' Written back only when the derived scale differs from the link's value. This
                ' keeps the mutual update between scale and size finite.
                m_ScaleLink.SetValue(Scale)

                ' Ricalcolo la trasformazione 
                Refresh_Trasform()

                ' Ricalcolo il boundbox
                Refresh_BoundingBox()
            End If

            PushActionEnd(UndoHandling)

        End Sub

        ''' <summary>
        ''' Runs when the father connection is linked or unlinked. A link to a node that is not an
        ''' instance is ignored. Linking to itself or to the current father returns without
        ''' refreshing, and a descendant is refused with an exception. Otherwise the instance leaves
        ''' the old father's Children, joins the new father's Children under m_strKey, and
        ''' Refresh_Trasform rebuilds its list from the new chain.
        ''' </summary>
        Private Sub m_ConnFather_onLinked(source As Node.Connection.BaseConnection) Handles m_ConnFather.onLinked

            Try

                Dim objInstance As BaseInstance = Nothing
                Dim objElement As Element.BaseElement

                ' A Nothing LinkedConnection means an unlink and leaves objInstance at Nothing,
                ' which leads to CleanFather below.
                If Not source.LinkedConnection Is Nothing Then
                    If TypeOf source.LinkedConnection.Node Is BaseInstance Then
                        objInstance = source.LinkedConnection.Node
                    Else
                        Exit Sub
                    End If
                End If

                ' Pulisco tutti i dati se ha un padre e nonlo trova tra gli Instance

                If Not objInstance Is Nothing Then

                    'carico di nuovo
                    If objInstance.Equals(Me) Then Exit Sub
                    ' Returning here skips Refresh_Trasform, so relinking the same father changes
                    ' nothing.
                    If objInstance.Equals(m_Father) Then Exit Sub
                    ' Adopting a descendant would make the father chain a loop, and
                    ' Refresh_Trasform would then recurse without end.
                    If SearchInChildrenTree(objInstance) Then Throw New Exception.Exception(New System.Exception("Impossible assign an Object to Its Child!"))

                    ' The instance is taken out of the old father's Children by element before the
                    ' new father is set, so it never belongs to two children collections.
                    If Not m_Father Is Nothing Then
                        If Not m_Father.Equals(objInstance) Then
                            objElement = Me
                            m_Father.Children.Remove(objElement)
                        End If
                        m_Father = Nothing
                    End If

                End If

                If objInstance Is Nothing Then

                    CleanFather()

                Else

                    ' Adding to the new father's Children raises that collection's before and
                    ' after events, so the add is recorded as an undo action on the father.
                    m_Father = objInstance
                    If Not m_Father.Children.Contains(Me) Then
                        If Not m_Father.Equals(Me) Then
                            ' There not exist so put inside
                            m_Father.Children.Add(Me, m_strKey)
                        Else
                            Throw New Exception.Exception(New System.Exception("Impossible assign an Object to Its Child!"))
                        End If
                    End If

                End If

                ' Annullo le trasformazioni
                Refresh_Trasform()

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try

        End Sub

#End Region

#Region " Connection.Shape "

        ''' <summary>
        ''' Assigns the shape chosen through the shape connection and records one undo action keyed
        ''' by the shape key: shape on link, removeshape on unlink. m_LockLink makes the nested call
        ''' caused by the relink below return at once.
        ''' </summary>
        Private Sub m_ConnShape_onLinked(source As Node.Connection.BaseConnection) Handles m_ConnShape.onLinked

            ' Operazione di aggiornamento della shape al comando (Lock Command)  
            If m_LockLink Then Exit Sub

            Dim v_ShapeLink As Shape.BaseShape = Nothing
            Dim v_ShapeOldKEY As String

            If Not source.LinkedConnection Is Nothing Then
                If Not TypeOf source.LinkedConnection.Node Is Shape.BaseShape Then Exit Sub
                v_ShapeLink = CType(source.LinkedConnection.Node, Shape.BaseShape)
            End If

            ' An empty key stands for "no shape". Option Compare Text makes the key comparisons
            ' below case-insensitive.
            v_ShapeOldKEY = ""
            If Not m_Shape Is Nothing Then v_ShapeOldKEY = m_Shape.Key

            Dim v_ShapeKEY As String = ""
            If Not v_ShapeLink Is Nothing Then v_ShapeKEY = v_ShapeLink.Key

            ' In this case, or Link & Unlink or Unlink & Link, is necessary ensure a undo merge
            If v_ShapeOldKEY <> "" And v_ShapeKEY <> "" Then

                ' === OK ========================================================================================================================
                ' For the merge is necessary: 
                ' 1) Destroy the old instance
                ' 2) Destroy all instances that is connected to the destroy
                ' 3) Link

                Me.Shape = Nothing

                ' Add a locker on the undo event by not allow the sence of Unliked And Linking event
                m_LockLink = True
                ' The connection is relinked to the new shape while m_LockLink is set, so the
                ' onLinked call it causes returns at once, and this call goes on to record the
                ' undo action for the new shape.
                Try
                    source.LinkedConnection = v_ShapeLink.OutConnections("Shape")
                Catch ex As System.Exception

                Finally
                    m_LockLink = False
                End Try

            End If

            ' On unlink the new key is empty, so the old shape's key is used for the removeshape
            ' record.
            Dim v_HasUnlink As Boolean = False

            ' Se il link è Nulla e la vecchia shape esiste allora si sta rimuovendo la shape
            If v_ShapeKEY = "" Then
                v_HasUnlink = True
                v_ShapeKEY = v_ShapeOldKEY
            End If

            ' PushUndo reads m_Shape when it is called. With no current shape it stores an empty
            ' value, which PopUndo turns into Shape = Nothing; otherwise it stores the shape's
            ' XML.
            Dim UndoHandling As Integer = -1
            If Not v_HasUnlink Then
                UndoHandling = Me.PushActionStart(UndoAction.shape, v_ShapeKEY)
            Else
                UndoHandling = Me.PushActionStart(UndoAction.removeshape, v_ShapeKEY)
            End If

            ' == Use Undo Lock to bypass instance modify message ============================================================================
            Dim UndoLock As Integer = g_UndoManager.LockPush
            Try
                ' Undo pushes are locked while the shape is swapped, so instance changes set off
                ' by the swap are not recorded as separate actions.
                SetShapeNoConnection(v_ShapeLink, True)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(UndoLock)
            End Try

            PushActionEnd(UndoHandling)

        End Sub

        ''' <summary>
        ''' Swaps the shape without touching the shape connection. This instance leaves the old
        ''' shape's client list and joins the new one; an old shape left with no instances is
        ''' disposed together with the precalc data. The compute flag is cleared and the
        ''' shape-updated handler is called directly to rebuild the precalc data and bounds.
        ''' </summary>
        Public Overridable Overloads Sub SetShapeNoConnection(value As Shape.BaseShape, Optional onLink As Boolean = False)

            If m_Shape IsNot Nothing AndAlso Not m_Shape.Equals(value) Then
                ' Unlink instance shape
                m_Shape.RemoveInstance(Me)
            End If

            If value IsNot Nothing Then
                ' Link layer 
                value.AddInstance(Me)
            End If

            ' The old shape is disposed only when no other instance still uses it, the same
            ' sharing rule as in Initialize.
            If Not m_Shape Is Nothing AndAlso Not m_Shape.Equals(value) Then
                'Dispose old shape
                If Me.Shape.Instances.Count = 0 Then
                    m_Shape.Dispose()
                End If
                m_Shape = Nothing
                If Not m_PrecalcShape Is Nothing Then
                    m_PrecalcShape.Dispose()
                    m_PrecalcShape = Nothing
                End If
            End If

            ' Setting Nothing also drops the precalc data, so PrecalcShape never points at data
            ' for a shape that is gone.
            If value Is Nothing Then
                m_Shape = Nothing
                m_PrecalcShape = Nothing
            Else

                ' Assegno la nuova Shape
                m_Shape = value

            End If

            ' Advice the change
            m_bFinishCompute = False

            ' Called directly because a newly assigned shape raises no ShapeUpdated on its own,
            ' and the precalc data and bounds still have to be rebuilt.
            m_Shape_ShapeUpdated(m_Shape)

        End Sub

        ''' <summary>
        ''' Runs when the shape raises ShapeUpdated and when SetShapeNoConnection calls it directly.
        ''' </summary>
        Private Sub m_Shape_ShapeUpdated(sender As Object) Handles m_Shape.ShapeUpdated

            ' Replaces the precalc data for the current shape, writes the current scale back to
            ' the scale link so the size is recomputed from the new native extent, and finishes
            ' the compute of the shape and bounds.
            If Not m_Shape Is Nothing Then
                ' La shape è stata aggiornata
                If Not m_PrecalcShape Is Nothing Then
                    m_PrecalcShape.Dispose()
                    m_PrecalcShape = Nothing
                End If

                ' Creo l'oggetto 
                m_PrecalcShape = m_Shape.GetPrecalcInstance(Me, m_Shape)

            End If

            ' Make sure that No scaling that scale othewisae it part 
            m_ScaleLink.SetValue(m_Scale)

            ' Complete the shape compute
            FinishCompute()

        End Sub

#End Region

#Region " Connection.Material "

        ''' <summary>
        ''' Links to non-material nodes are ignored. Otherwise the material, or Nothing on unlink,
        ''' is assigned inside a material undo bracket.
        ''' </summary>
        Private Sub m_ConnMaterial_onLinked(source As Node.Connection.BaseConnection) Handles m_ConnMaterial.onLinked

            Dim v_Material As Material.BaseMaterial = Nothing
            If Not source.LinkedConnection Is Nothing Then
                If Not TypeOf source.LinkedConnection.Node Is Material.BaseMaterial Then Exit Sub
                v_Material = CType(source.LinkedConnection.Node, Material.BaseMaterial)
            End If

            Dim UndoHandling As Integer = PushActionStart(UndoAction.material)

            Me.SetMaterialNoConnection(v_Material)

            PushActionEnd(UndoHandling)

        End Sub

        ''' <summary>
        ''' Switches the material client registration: the instance leaves the old material and
        ''' joins the new one. Unlike shapes, no material is disposed here.
        ''' </summary>
        Public Overridable Overloads Sub SetMaterialNoConnection(Value As Material.BaseMaterial)

            If Not m_Material Is Nothing AndAlso Not m_Material.Equals(Value) Then
                m_Material.RemoveInstance(Me)
                m_Material = Nothing
            End If

            ' Assign the material
            If Not Value Is Nothing Then
                m_Material = Value

                ' Assign the instances is cointained 
                m_Material.AddInstance(Me)

            Else

                m_Material = Nothing

            End If

        End Sub

#End Region

#Region " Connection.Children "

        ''' <summary>
        ''' The before-add and before-remove handlers open an undo action on this father keyed by
        ''' the child key. The after handlers close it through the shared m_iHandleUndo, so child
        ''' adds and removes must not overlap.
        ''' </summary>
        Private Sub m_Children_onBeforeAddingChild(ByRef objInstance As BaseInstance, ByRef sKey As String) Handles m_Children.onBeforeAddingChild

            m_iHandleUndo = PushActionStart(UndoAction.addchild, sKey)
            m_bNotStopping = True

            ' m_bNotStopping ends up True only when the undo manager is in the Stopping state. In
            ' every other state the child is pushed before the change and again in the after
            ' handler.
            If g_UndoManager.State <> Undo.UndoManager.StateEnum.Stopping Then
                m_bNotStopping = False
                g_UndoManager.PushNullInstanceBefore(objInstance)
            End If

        End Sub
        Private Sub m_Children_onBeforeRemoveChild(ByRef objInstance As BaseInstance, ByRef sKey As String) Handles m_Children.onBeforeRemoveChild
            m_iHandleUndo = PushActionStart(UndoAction.removechild, sKey)
            m_bNotStopping = True

            If g_UndoManager.State <> Undo.UndoManager.StateEnum.Stopping Then
                m_bNotStopping = False
                g_UndoManager.PushInstanceBefore(objInstance)
            End If

        End Sub
        Private Sub m_Children_onAfterAddingChild(ByRef objInstance As BaseInstance, ByRef sKey As String) Handles m_Children.onAfterAddingChild

            ' Closes the action opened in the before handler. The instance push after the change
            ' happens only when the before handler made the first push.
            PushActionEnd(m_iHandleUndo)

            If Not m_bNotStopping Then g_UndoManager.PushInstanceAfter(objInstance)

        End Sub
        ''' <summary>
        ''' A removal has no instance left to record, so the null-instance push closes the pair
        ''' begun in the before handler.
        ''' </summary>
        Private Sub m_Children_onAfterRemoveChild(ByRef sKey As String) Handles m_Children.onAfterRemoveChild

            PushActionEnd(m_iHandleUndo)

            If Not m_bNotStopping Then g_UndoManager.PushNullInstanceAfter()

        End Sub

#End Region


#Region " IUndo Members "


        ' Nuova gestione del comando
        Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            ' Typed entry point for the undo interface; it converts the action to System.Enum and
            ' calls the general overload.
            Return PushActionStart(CType(v_UndoAction, System.Enum))
        End Function

        ''' <summary>
        ''' PushUndo and PopUndo map ActionEnum to these members with CType, so the same numbers
        ''' must be used on both sides. The members count from name = 0 up to removeshape = 9, then
        ''' jump to 20 and 21. Members not handled here go to the base class.
        ''' </summary>
        Public Enum UndoAction

            name

            ' Mofifiche Trasformazioni
            rotation
            traslation
            quaternion
            scale

            ' Atrributes
            visible
            color
            material

            ' Shape
            shape
            removeshape

            ' Connection
            addchild = 20
            removechild = 21

        End Enum

#End Region

#Region " Undo Methods "

        ' Lock Management 
        Private m_LockLink As Boolean = False

        ''' <summary>
        ''' Handle of the open child add or remove action, shared between the before and after
        ''' children handlers.
        ''' </summary>
        Private m_iHandleUndo As Integer = -1
        Private m_bNotStopping As Boolean = True

#End Region

#Region " Pop Action "

        ' Metodi attivati per compiere l'UNDO 
        Private Sub ApplyInstanceUndoByIndex(v_UndoValue As Undo.UndoValue, objInstance As BaseInstance, ByRef v_Index As Integer)
            ' Assigns undo instance slots depth-first with v_Index increased before each
            ' assignment. From -1: the instance goes to slot 0, its shape (for a BaseObject that
            ' is not a BasePrimitive and has one) to slot 1, then each child and its shape in
            ' turn. Example: an object with a shape and one child with a shape fills slots 0, 1, 2
            ' and 3.
            Try

                ' Imposto l'istanza all'array degli undoInstances
                v_Index += 1
                v_UndoValue.UndoInstances.Values(v_Index).Instance = objInstance

                ' Se è un base object allora che si attenda una shape 
                If TypeOf objInstance Is BaseObject And Not TypeOf objInstance Is [Object].BasePrimitive Then
                    ' Only objects with a shape get a slot for it, so an object without a shape
                    ' does not shift the children's slots.
                    If Not objInstance.Shape Is Nothing Then
                        v_Index += 1
                        v_UndoValue.UndoInstances.Values(v_Index).Instance = objInstance.Shape
                    End If
                End If

                ' Analizzo tutti i figli dell'istanza
                For Each objChildInstance As BaseInstance In objInstance.Children
                    ApplyInstanceUndoByIndex(v_UndoValue, objChildInstance, v_Index)
                Next

            Catch ex As System.Exception

                Throw New Exception.Exception(ex)

            End Try
        End Sub

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)

            ' Reverses one recorded action by parsing its string value and assigning it through
            ' the matching property. Shape and child actions rebuild the objects from XML and
            ' rewire the undo instance slots, and actions not handled here go to the base.
            Dim v_UndoAction As UndoAction = CType(r_UndoValue.ActionEnum, UndoAction)

            ' Colori dell'entità
            Select Case v_UndoAction

                Case UndoAction.rotation ' Rotazione
                    ' The record holds degrees, the form the Rotation getter returns, so the value
                    ' is applied through the Rotation setter and goes down the normal link path.
                    Rotation = CType(Nothing, Point3D).Parse(r_UndoValue.Value)

                Case UndoAction.traslation
                    Position = CType(Nothing, Point3D).Parse(r_UndoValue.Value)

                Case UndoAction.quaternion
                    QuaternionTransform = CType(Nothing, Quaternion).Parse(r_UndoValue.Value)

                Case UndoAction.scale
                    Scale = CType(Nothing, Point3D).Parse(r_UndoValue.Value)

                Case UndoAction.visible
                    Visible = Boolean.Parse(r_UndoValue.Value)

                Case UndoAction.color
                    Color = BELSAZO.Color.ColorF.Zero.Parse(r_UndoValue.Value)

                Case UndoAction.material

                    ' An empty value is the record of "no material", written by PushUndo.
                    If r_UndoValue.Value = "" Then
                        Me.Material = Nothing
                    Else
                        ' The material is found by key in the Materials of the parent collection's
                        ' own parent. An unknown key leaves the current material as it is.
                        If Me.Parent.Parent.Materials.Contains(r_UndoValue.Value) Then
                            ' Associa il materiale
                            Me.Material = Me.Parent.Parent.Materials(r_UndoValue.Value)
                        End If
                    End If

                Case UndoAction.shape, UndoAction.removeshape
                    ' A non-empty value holds the XML of the shape to restore; an empty one means
                    ' the shape has to be removed.
                    If r_UndoValue.Value <> "" Then
                        ' Add
                        ' ------------------------------------------------------------------------------------------------
                        ' Legge da stream la trasformazione
                        ' ------------------------------------------------------------------------------------------------
                        Dim objXmlStream As New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))

                        ' Legge la descrizione
                        Dim vClassName As String
                        Dim vAssemblyName As String

                        Dim objElementValidator As New ElementDialog.ElementValidator(GetType(Shape.BaseShape))
                        ' The validator reads the main class name from the XML. A space splits it
                        ' into class name and plugin assembly file name.
                        vClassName = objElementValidator.GetXmlMainClass(objXmlStream)
                        objElementValidator.Dispose()

                        vAssemblyName = ""
                        If vClassName.IndexOf(" ") > 0 Then
                            vAssemblyName = Split(vClassName, " ")(1)
                            vClassName = Split(vClassName, " ")(0)
                        End If

                        ' Carica la descrizione, prima caricando la classe
                        Dim objElement As Element.BaseElement
                        Dim objAssembly As System.Reflection.Assembly
                        Dim objAssemblyInformation As String = ""
                        Try

                            If vAssemblyName = "" Then
                                objAssemblyInformation = "Error loading Assembly for Class " & vClassName
                                objAssembly = System.Reflection.Assembly.GetExecutingAssembly()

                            Else
                                objAssemblyInformation = "Error loading Assembly " & vAssemblyName
                                ' A named assembly is loaded from the PlugIns folder under the
                                ' application startup path; a class without an assembly name is
                                ' created from this assembly.
                                objAssembly = System.Reflection.Assembly.LoadFile(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "PlugIns", vAssemblyName))

                            End If

                        Catch ex As System.Exception

                            Throw New System.Exception(objAssemblyInformation & vbCrLf & ex.Message, ex)

                        End Try
                        ' The class is created by name and then loaded from XML, so it needs a
                        ' public parameterless constructor.
                        objElement = DirectCast(objAssembly.CreateInstance(vClassName), Element.BaseElement)
                        objXmlStream.Close()

                        ' A fresh stream is opened because the validator has already read the
                        ' first one, which is closed.
                        objXmlStream = New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
                        Me.Shape = DirectCast(objElement.Load(objXmlStream, True), Shape.BaseShape)

                        objXmlStream.Close()

                        ' Slot 0 is pointed at the rebuilt shape, so later undo records that refer
                        ' to the old shape resolve to this new object.
                        r_UndoValue.UndoInstances.Values(0).Instance = m_Shape

                    Else
                        ' Setting Shape to Nothing goes through the connection and
                        ' m_ConnShape_onLinked. The slots are cleared because the objects they
                        ' named no longer exist.
                        Me.Shape = Nothing
                        For Each objUndoInstance As Undo.UndoInstance In r_UndoValue.UndoInstances.Values
                            objUndoInstance.Instance = Nothing
                        Next

                    End If

                Case UndoAction.addchild
                    If r_UndoValue.Value <> "" Then

                        ' Add
                        ' ------------------------------------------------------------------------------------------------
                        ' Legge da stream la trasformazione
                        ' ------------------------------------------------------------------------------------------------
                        If Me.Children.Contains(r_UndoValue.Key) Then Me.Children.Remove(r_UndoValue.Key)
                        ' Any child already under the key is removed first, so the rebuilt child
                        ' can be added under the same key.
                        Dim objXmlStream As New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))

                        ' Legge la descrizione
                        Dim objInstance As BaseInstance
                        Dim vSchemaType As String
                        Dim vSchemaClass As String

                        Dim objElementValidator As New ElementDialog.ElementValidator(GetType(BaseInstance))
                        vSchemaType = objElementValidator.GetXmlMainSchemaName(objXmlStream).ToUpper
                        objElementValidator.Dispose()

                        ' The XML schema name picks the class: camera, light or object. Any other
                        ' name is treated as an invalid file.
                        Select Case vSchemaType
                            Case "BELSAZO.XML.CAMERA"
                                vSchemaClass = GetType(Camera).FullName
                            Case "BELSAZO.XML.LIGHT"
                                vSchemaClass = GetType(Light).FullName
                            Case "BELSAZO.XML.OBJECT"
                                vSchemaClass = GetType(BaseObject).FullName
                            Case Else
                                Throw New System.Exception("File format invalid!")
                        End Select

                        ' Carica la descrizione, prima caricando la classe
                        objInstance = DirectCast(System.Reflection.Assembly.GetAssembly(GetType(BaseInstance)).CreateInstance(vSchemaClass), BaseInstance)
                        ' The first stream is closed after the schema read, and the child is
                        ' loaded from a second stream over the same text.
                        objXmlStream.Close()

                        objXmlStream = New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
                        Me.Children.Add(DirectCast(objInstance.Load(objXmlStream, True), BaseInstance), r_UndoValue.Key)

                        objXmlStream.Close()

                        ' After the rebuilt child is added, the slots are refilled depth-first
                        ' from 0, so other undo records refer to the new objects.
                        ApplyInstanceUndoByIndex(r_UndoValue, Me.Children(r_UndoValue.Key), -1)

                    Else

                        ' Remove
                        If Me.Children.Contains(r_UndoValue.Key) Then Me.Children.Remove(r_UndoValue.Key)

                        For Each objUndoInstance As Undo.UndoInstance In r_UndoValue.UndoInstances.Values
                            objUndoInstance.Instance = Nothing
                        Next

                    End If

                Case UndoAction.removechild
                    ' A child under the key means an undo of a removal that was itself redone, so
                    ' it is removed again. Otherwise a stored value rebuilds the child in the same
                    ' way as addchild.
                    If Me.Children.Contains(r_UndoValue.Key) Then
                        Me.Children.Remove(r_UndoValue.Key)

                        For Each objUndoInstance As Undo.UndoInstance In r_UndoValue.UndoInstances.Values
                            objUndoInstance.Instance = Nothing
                        Next

                    ElseIf Not r_UndoValue.Value Is Nothing Then

                        ' Add
                        ' ------------------------------------------------------------------------------------------------
                        ' Legge da stream la trasformazione
                        ' ------------------------------------------------------------------------------------------------
                        Dim objXmlStream As New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))

                        ' Legge la descrizione
                        Dim objInstance As BaseInstance
                        Dim vSchemaType As String
                        Dim vSchemaClass As String

                        Dim objElementValidator As New ElementDialog.ElementValidator(GetType(BaseInstance))
                        vSchemaType = objElementValidator.GetXmlMainSchemaName(objXmlStream).ToUpper
                        objElementValidator.Dispose()

                        Select Case vSchemaType
                            Case "BELSAZO.XML.CAMERA"
                                vSchemaClass = GetType(Camera).FullName
                            Case "BELSAZO.XML.LIGHT"
                                vSchemaClass = GetType(Light).FullName
                            Case "BELSAZO.XML.OBJECT"
                                vSchemaClass = GetType(BaseObject).FullName
                            Case Else
                                Throw New System.Exception("File format invalid!")
                        End Select

                        ' Carica la descrizione, prima caricando la classe
                        objInstance = DirectCast(System.Reflection.Assembly.GetAssembly(GetType(BaseInstance)).CreateInstance(vSchemaClass), BaseInstance)
                        objXmlStream.Close()

                        objXmlStream = New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
                        Me.Children.Add(DirectCast(objInstance.Load(objXmlStream, True), BaseInstance), r_UndoValue.Key)

                        objXmlStream.Close()

                        ApplyInstanceUndoByIndex(r_UndoValue, Me.Children(r_UndoValue.Key), -1)

                    Else

                        ' Andrà sempre a buon fine perchè ReRemove
                        For Each objUndoInstance As Undo.UndoInstance In r_UndoValue.UndoInstances.Values
                            objUndoInstance.Instance = Nothing
                        Next

                    End If

                Case Else

                    MyBase.PopUndo(r_UndoValue)

            End Select

        End Sub

#End Region

#Region " Push Action "

        ''' <summary>
        ''' Captures the current state for one action as a string, plus a description that names the
        ''' instance. Each value is in the form PopUndo parses: Point3D, quaternion and color
        ''' strings, or a material key with an empty string meaning none.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue

            ' Genera
            Dim objUndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)

                Case UndoAction.rotation ' Rotazione
                    ' Degrees from the Rotation getter, not the stored hundredths, matching the
                    ' Rotation setter used in PopUndo.
                    objUndoValue.Value = Rotation.ToString
                    objUndoValue.Description = "Rotation '" & m_Name & "'"

                Case UndoAction.traslation
                    objUndoValue.Value = Position.ToString
                    objUndoValue.Description = "Traslation '" & m_Name & "'"

                Case UndoAction.quaternion
                    objUndoValue.Value = QuaternionTransform.ToString
                    objUndoValue.Description = "Changing Quaternion '" & m_Name & "'"

                Case UndoAction.scale
                    objUndoValue.Value = Scale.ToString
                    objUndoValue.Description = "Scaling '" & m_Name & "'"

                Case UndoAction.visible
                    ' Written with the English culture and in lower case, so Boolean.Parse in
                    ' PopUndo reads it the same way whatever the user's locale.
                    objUndoValue.Value = Visible.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower
                    If m_bVisible Then
                        objUndoValue.Description = "Visible '" & m_Name & "'"
                    Else
                        objUndoValue.Description = "Hide '" & m_Name & "'"
                    End If

                Case UndoAction.color
                    objUndoValue.Value = Color.ToString
                    objUndoValue.Description = "Changing color '" & m_Name & "'"

                Case UndoAction.material
                    If Not m_Material Is Nothing Then
                        ' The key, not the object, is stored, so undo can find the material again
                        ' after it was disposed and reloaded.
                        objUndoValue.Value = m_Material.Key
                    Else
                        objUndoValue.Value = ""
                    End If
                    objUndoValue.Description = "Set material of '" & m_Name & "'"

                Case Else

                    Return MyBase.PushUndo(v_UndoAction)

            End Select

            Return objUndoValue

        End Function

        ''' <summary>
        ''' The keyed actions store whole objects as UTF-8 XML text together with an undo instance
        ''' slot keyed by v_Key. An empty value or an empty slot records that nothing was present.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As Undo.UndoValue

            Dim objUndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            objUndoValue.Key = v_Key

            Select Case CType(v_UndoAction, UndoAction)

                Case UndoAction.shape
                    objUndoValue.Description = "Apply Shape"

                    If m_Shape Is Nothing Then
                        ' With no shape the record holds an empty value and an empty slot, so undo
                        ' removes whatever shape is there by then.
                        objUndoValue.Value = ""
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance())

                    Else

                        objUndoValue.Description &= " '" & m_Name & "'"

                        ' Add shape into stream
                        Dim objXMLStream As New System.IO.MemoryStream

                        ' Save the istance into stream
                        m_Shape.Save(objXMLStream)
                        objXMLStream.Flush()

                        ' The XML bytes are turned into a string, so the record needs no live
                        ' stream or object reference.
                        objUndoValue.Value = Text.Encoding.UTF8.GetString(objXMLStream.ToArray)
                        objXMLStream.Close()


                        ' Set the UndoShape as shape undo 
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance(m_Shape))

                    End If

                Case UndoAction.removeshape
                    objUndoValue.Description = "Remove Shape '" & m_Name & "'"

                    If m_Shape Is Nothing Then
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance())

                    Else

                        ' Add shape into stream
                        Dim objXMLStream As New System.IO.MemoryStream

                        ' Save the istance into stream
                        m_Shape.Save(objXMLStream)
                        objXMLStream.Flush()

                        objUndoValue.Value = Text.Encoding.UTF8.GetString(objXMLStream.ToArray)
                        objXMLStream.Close()


                        ' Set the UndoShape as shape undo 
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance(m_Shape))


                    End If

                Case UndoAction.addchild
                    objUndoValue.Description = "Build Instance"

                    If Not Children.Contains(v_Key) Then
                        ' The key is not yet in Children, so the record says "nothing there" and
                        ' undo removes the child again.
                        objUndoValue.Value = ""
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance())

                    Else

                        ' Carica l'istanza nel vettore
                        Dim objInstance As BaseInstance = Children(v_Key)
                        objUndoValue.Description &= " '" & objInstance.Name & "'"

                        ' Salva l'istanza
                        Dim objXMLStream As New System.IO.MemoryStream

                        ' Salvo sullo stream
                        objInstance.Save(objXMLStream)
                        objXMLStream.Flush()

                        ' Assegno il valore
                        objUndoValue.Value = Text.Encoding.UTF8.GetString(objXMLStream.ToArray)
                        objXMLStream.Close()

                        ' Aggiungo l'istanza
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance(objInstance))

                    End If

                Case UndoAction.removechild
                    objUndoValue.Description = "Delete Instance"

                    ' The key is not in Children, so no XML is stored and the key is used in the
                    ' description in place of a name.
                    If Not Children.Contains(v_Key) Then

                        ' Aggiungo l'istanza
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance())
                        objUndoValue.Description &= " '" & v_Key & "'"
                    Else

                        ' Carica l'istanza nel vettore
                        Dim objInstance As BaseInstance = Children(v_Key)
                        objUndoValue.Description &= " '" & objInstance.Name & "'"

                        ' Salva l'istanza
                        Dim objXMLStream As New System.IO.MemoryStream

                        ' Salvo sullo stream
                        objInstance.Save(objXMLStream)
                        objXMLStream.Flush()

                        ' Assegno il valore
                        objUndoValue.Value = Text.Encoding.UTF8.GetString(objXMLStream.ToArray)
                        objXMLStream.Close()

                        ' Aggiungo l'istanza
                        objUndoValue.UndoInstances.Add(v_Key, New Undo.UndoInstance(objInstance))
                    End If

            End Select

            Return objUndoValue

        End Function

#End Region

#Region " Element Schema "

        ''' <summary>
        ''' File type for this class: the instance schema with the general schema inside it, both
        ''' read from the resource manager.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As BELSAZO.XML.FileType

            Dim schema As XML.SchemaType = New XML.SchemaType("BELSAZO.XML.Instance", "Schemas/BELSAZO.XML.Instance.xsd", BELSAZO.Resources.Schemas.ResourceManager)
            schema.InnerSchemas = New List(Of XML.SchemaType)
            schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", BELSAZO.Resources.Schemas.ResourceManager))

            Return New Xml.FileType(schema, "BELSAZO.Instance.BaseInstance")

        End Function

        Public Overrides Sub SetSchemas(Schemas As List(Of Xml.SchemaType))

            ' Versione
            Dim Schema As XML.SchemaType

            ' Registers four schema versions, newest first. The 3.1 and 3.0 entries read their
            ' schema files from the embedded resources, while 2.0 and 1.0 pass Nothing for the
            ' resource manager.
            Schema = New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1, "ins")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schemas.Add(Schema)

            Schema = New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0, "ins")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Schemas.Add(Schema)

            Schema = New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing))
            Schemas.Add(Schema)

            Schema = New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v1.0.xsd", Nothing, 1.0, "ins")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing))
            Schemas.Add(Schema)

        End Sub

#End Region

#Region " IUndo Members "

        Public Overrides Sub GetClasses(ByVal v_colClass As Collection)

            ' The hash code is used as the collection key, so an instance already collected
            ' returns at once and each instance is visited once per call.
            If v_colClass.Contains(CStr(GetHashCode())) Then Exit Sub

            MyBase.GetClasses(v_colClass)

            For Each objInstance As BaseInstance In m_Children
                objInstance.GetClasses(v_colClass)
            Next

        End Sub

#End Region

#Region " Attribute "

        Public Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)

            ' Same guard as GetClasses. The base is called with bJumpItSelf False so this node is
            ' always listed before its children.
            If NodeList.Contains(CStr(GetHashCode())) Then Exit Sub

            MyBase.GetNodes(NodeList, False)

            For Each objInstance As BaseInstance In m_Children
                objInstance.GetNodes(NodeList)
            Next

        End Sub

        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)

            ' A caller that supplies a namespace is passed through unchanged. Otherwise the
            ' instance is written as a generic node element with fixed tag, prefix, namespace and
            ' type.
            If v_MainElementNS <> "" Then
                MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
                Return
            End If

            ' Set the element
            MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:instance", "nt", True)

        End Sub

        Public Overloads Overrides Sub WriteAttributes(ByRef Attributes As Xml.Attributes)

            ' Save element attributes 
            MyBase.WriteAttributes(Attributes)

            ' Key, name, color and visibility are always written. Visibility is written with the
            ' English culture in lower case so ReadAttributes can parse it with Boolean.Parse.
            With Attributes
                .Add(New Xml.Attribute("key", m_strKey))
                .Add(New Xml.Attribute("name", m_Name))
                .Add(New Xml.Attribute("color", m_Color.ToString))

                .Add(New Xml.Attribute("visible", m_bVisible.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))

                ' Se lo è allora prova a registrarlo
                If m_ExtraMatrix <> Matrix4.GetIdentity Then .Add(New Xml.Attribute("extra_transform", m_ExtraMatrix.ToString))

            End With

        End Sub

        Public Overloads Function Load(ByVal v_FileName As String) As BaseInstance

            ' Loads from a file through the base loader with its flag set to True and casts the
            ' result to BaseInstance.
            Load = DirectCast(MyBase.Load(v_FileName, True), BaseInstance)

        End Function

        Public Overrides Sub ReadAttributes(ByRef Attributes As Xml.Attributes)

            ' Set the element
            Dim v_AttValue As String

            ' Key and name are read with the second argument True and assigned to the fields only
            ' when a value comes back.
            v_AttValue = Attributes.Read("key", True)
            If v_AttValue IsNot Nothing Then m_strKey = v_AttValue

            v_AttValue = Attributes.Read("name", True)
            If v_AttValue IsNot Nothing Then m_Name = v_AttValue

            ' Position, rotation, scale and extra_transform are assigned through their public
            ' setters, so links, vetoes, undo brackets and transform refresh take part. Color and
            ' visibility are written straight to the fields.
            If Not Attributes.Contains("color") Then
                v_AttValue = Attributes.Read("color")
                If v_AttValue IsNot Nothing Then m_Color = m_Color.Parse(v_AttValue)
            End If

            If Not Attributes.Contains("position") Then
                v_AttValue = Attributes.Read("position")
                If v_AttValue IsNot Nothing Then Position = m_Position.Parse(v_AttValue)
            End If

            If Not Attributes.Contains("rotation") Then
                v_AttValue = Attributes.Read("rotation")
                If v_AttValue IsNot Nothing Then Rotation = m_Rotation.Parse(v_AttValue)
            End If

            If Not Attributes.Contains("scale") Then
                v_AttValue = Attributes.Read("scale")
                If v_AttValue IsNot Nothing Then Scale = m_Scale.Parse(v_AttValue)
            End If

            If Not Attributes.Contains("visible") Then
                v_AttValue = Attributes.Read("visible")
                If v_AttValue IsNot Nothing Then m_bVisible = Boolean.Parse(v_AttValue)
            End If

            If Not Attributes.Contains("extra_transform") Then
                v_AttValue = Attributes.Read("extra_transform")
                If v_AttValue IsNot Nothing Then ExtraMatrix = CType(Nothing, Matrix4).Parse(v_AttValue)
            End If

            ' The base attributes are read last, after this class has set its own fields.
            MyBase.ReadAttributes(Attributes)


        End Sub

#End Region

#Region " Material Link "

        ''' <summary>
        ''' A second handler on the same material link event. When the linked material is a Surface,
        ''' its displacement map is passed to the map-change handler so a mesh picks it up right
        ''' away.
        ''' </summary>
        Private Sub m_Material_onLinked() Handles m_ConnMaterial.onLinked
            If TypeOf Me.m_Material Is Material.Surface Then
                Dim objMp As Material.Surface = DirectCast(m_Material, Material.Surface)
                Me.m_Material_onChangeMap(objMp.DisplacementMap)
            End If
        End Sub

#End Region

#Region " Material Event "

        Private Sub m_Material_onChangeMap(map As Map.BaseMap) Handles m_Material.onChangeMap

            ' Only displacement maps change geometry, so every other map change is ignored.
            If Not TypeOf map Is Map.Displacement Then Exit Sub

            If m_Shape Is Nothing Then Exit Sub
            If Not TypeOf m_Shape Is Shape.Mesh Then Exit Sub

            Dim objShapeMesh As Shape.Mesh = DirectCast(m_Shape, Shape.Mesh)
            ' The mesh recomputes its precalc data, then ShapeUpdated is raised so each instance
            ' subscribed to that shape, this one included, rebuilds its own precalc data and
            ' bounds.
            objShapeMesh.RefreshPrecalc()

            m_Shape.RaiseEvent_ShapeUpdated()

        End Sub

#End Region

    End Class

End Namespace
