' Defines the abstract camera instance of a scene. It holds field of view, zoom, exposure, gamma
' and depth-of-field settings, builds the view transform and the projection matrix, and maps
' screen points back into 3D for picking and dragging. FOV flows through the node connection
' m_FOVLink, whose change handler clamps FOV, derives m_Zoom, rebuilds the projection and raises
' Changed. The screen-to-space and normal helpers read m_CameraTransform, which only
' Refresh_CameraMatrix fills, so Refresh_Trasform has to run first. Derived types supply
' CreateProjectionMatrix, Get_Perspective and RT_GetPerspectiveRay, while this class records undo
' entries for FOV, exposure and gamma and registers the XML schema versions used for camera
' attributes.
Imports System.ComponentModel
Imports System.Drawing

Namespace Instance

    ''' <summary>
    ''' The attribute names the same schema id that SetFileTypeSchema builds as its root schema.
    ''' </summary>
    <XML.FileSchema("BELSAZO.XML.Camera")>
    Public MustInherit Class BaseCamera : Inherits SizeLocked
        Implements Undo.IUndo(Of BaseCamera.UndoAction)

        ''' <summary>
        ''' Values 0 to 6 reach the base class through Case Else in PushUndo and PopUndo. The
        ''' camera's own actions start at 100, so exposure is 101 and gamma 102 by implicit
        ''' increment. The zoom action stores and restores the FOV value, not m_Zoom.
        ''' </summary>
        Enum UndoAction
            name = 0
            rotation = 1
            traslation = 2
            quaternion = 3
            scale = 4
            visible = 5
            color = 6
            zoom = 100
            exposure
            gamma
        End Enum

        ''' <summary>
        ''' Node input registered under the key "FOV". WithEvents lets m_FOVLink_onValueChanged
        ''' react to each value it takes, and the FOV setter writes only here, never to m_FOV
        ''' directly.
        ''' </summary>
        Private WithEvents m_FOVLink As Node.Connection.Single
        ''' <summary>
        ''' Field of view in degrees, kept between cstMinZoom and cstMaxZoom by the FOV link
        ''' handler. m_Zoom is derived from it as 1 / tan(FOV / 2), so 90 degrees gives zoom 1.
        ''' </summary>
        Protected m_FOV As Single
        Protected m_Zoom As Single
        ''' <summary>
        ''' Filled only by Refresh_CameraMatrix. It holds the view matrix with its inverse,
        ''' transpose and inverse transpose, which ScreenPointToObjectSpace and the normal helpers
        ''' read.
        ''' </summary>
        Protected m_CameraTransform As typeTransform
        ''' <summary>
        ''' Rebuilt by CreateProjectionMatrix whenever FOV or the screen size changes, so a value
        ''' assigned through ProjectionMatrix lasts only until then.
        ''' </summary>
        Protected m_ProjectionMatrix As Matrix4
        Protected m_HideBehindShapes As Boolean
        Private m_Exposure As Single
        Private m_Gamma As Single
        ''' <summary>
        ''' Depth-of-field defaults set only at declaration. Initialize does not reset them, so
        ''' Clear keeps the current focal distance and lens radius.
        ''' </summary>
        Private m_sFocalDistance As Single = 5000
        Private m_sLensRadius As Single = 100

        ''' <summary>
        ''' Half of m_ScreenSize, rounded by CInt each time the screen size is refreshed.
        ''' </summary>
        Protected m_HalfScreen As Point2D
        Protected m_ScreenSize As Point2D

        Private m_film As BaseFilm

        ''' <summary>
        ''' Used as the clamp range for FOV in degrees, and cstMinZoom also as the lowest value the
        ''' Zoom setter accepts.
        ''' </summary>
        Private Const cstMinZoom As Single = 0.0001!
        Private Const cstMaxZoom As Single = 179.9999!

        ''' <summary>
        ''' Passes a fixed size of 1.5 on each axis to SizeLocked, then applies the camera defaults.
        ''' </summary>
        Sub New()
            MyBase.New(New Point3D(1.5, 1.5, 1.5))

            Initialize()
        End Sub

        ''' <summary>
        ''' Shared by the constructor and Clear, so it must leave a full default state whatever
        ''' state came before. Any failure is rewrapped in the library's own Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' A camera takes no material or shape input, matching the Material property that
                ' rejects writes and the Shape setter that ignores them.
                If MyBase.m_colInConnection.Contains("Material") Then
                    MyBase.m_colInConnection.Remove("Material")
                End If
                If MyBase.m_colInConnection.Contains("Shape") Then
                    MyBase.m_colInConnection.Remove("Shape")
                End If

                ' Gives m_ProjectionMatrix a value before the screen size and FOV below are set;
                ' it is replaced once they are.
                m_ProjectionMatrix = Matrix4.GetDefault

                ' A Shape.Camera is attached without creating a shape connection, since the Shape
                ' input was just removed.
                MyBase.SetShapeNoConnection(New Shape.Camera, False)
                Me.Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 128, 128))
                m_CanRenderScanline = False
                m_HideBehindShapes = True
                m_FOV = 90
                m_Zoom = 1
                m_ScreenSize = New Point2D(200, 200)
                m_HalfScreen = New Point2D(100, 100)

                ' CreateProjectionMatrix is overridden by the derived camera and runs here, before
                ' any derived constructor body, using the 90 degree FOV and 200 by 200 screen just
                ' set.
                m_ProjectionMatrix = CreateProjectionMatrix()

                m_Exposure = 0.0!
                m_Gamma = 1.0!
                ' Removing any existing FOV entry first lets Clear, which calls Initialize again,
                ' put the new link under the same key. Assigning m_FOVLink also moves the
                ' WithEvents handler to the new link.
                MyBase.m_colInConnection.Remove("FOV")
                m_FOVLink = New Node.Connection.Single(Me)
                ' Seeds the link with the 90 degree default before it joins the input connections.
                m_FOVLink.SetValue(m_FOV)
                MyBase.m_colInConnection.Add(m_FOVLink, "FOV", False)
                m_FOVLink.CanAnimate = True

                ' A new RGBFilm replaces any earlier one on every Initialize, so Clear resets the
                ' film too.
                m_film = New RGBFilm
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

#Region "Methode"
        ''' <summary>
        ''' The base state is cleared first, then Initialize rebuilds the camera defaults, the FOV
        ''' link and the film on top of it.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Property"
        ''' <summary>
        ''' Reads the stored, already clamped FOV. Writes go to the FOV link, and m_FOV changes only
        ''' when the link's change handler runs, so a write of 200 reads back as 179.9999.
        ''' </summary>
        <Category("Camera")>
        Public Property FOV As Single
            Get
                Return m_FOV
            End Get
            Set(value As Single)
                m_FOVLink.SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' The setter floors the value at cstMinZoom and turns it into a FOV of 2 * atan(1 / zoom)
        ''' in degrees. The link handler then derives m_Zoom again from the clamped FOV. Zoom 2
        ''' gives about 53.13 degrees, which maps back to zoom 2. Zoom 0 is raised to 0.0001 and
        ''' gives about 179.9885 degrees.
        ''' </summary>
        <Category("Camera")>
        Public Property Zoom As Single
            Get
                Return m_Zoom
            End Get
            Set(value As Single)
                m_Zoom = QuickMax(value, cstMinZoom)
                FOV = Degree(2 * Math.Atan(1 / m_Zoom))
            End Set
        End Property

        ''' <summary>
        ''' Callers may set it, but CreateProjectionMatrix overwrites it on the next FOV change,
        ''' RefreshProjectionMatrix call or HitTest.
        ''' </summary>
        <Browsable(False)>
        Public Property ProjectionMatrix As Matrix4
            Get
                Return m_ProjectionMatrix
            End Get
            Set(ByVal value As Matrix4)
                m_ProjectionMatrix = value
            End Set
        End Property

        <Category("Camera")>
        Public Property HideBehindShapes As Boolean
            Get
                Return m_HideBehindShapes
            End Get
            Set(value As Boolean)
                m_HideBehindShapes = value
            End Set
        End Property

        ''' <summary>
        ''' Holds what Refresh_CameraMatrix last built; nothing else in this class updates it.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property CameraTransform As typeTransform
            Get
                Return m_CameraTransform
            End Get
        End Property

        ''' <summary>
        ''' Each write is bracketed by PushActionStart and PushActionEnd under the exposure action.
        ''' ReadAttributes writes the field directly and so records no undo entry.
        ''' </summary>
        <Category("Camera")>
        Public Property Exposure As Single
            Get
                Return m_Exposure
            End Get
            Set(ByVal value As Single)
                Dim UndoIndex As Integer = PushActionStart(UndoAction.exposure)
                m_Exposure = value
                PushActionEnd(UndoIndex)
            End Set
        End Property

        ''' <summary>
        ''' Same undo bracketing as Exposure, under the gamma action.
        ''' </summary>
        <Category("Camera")>
        Public Property Gamma As Single
            Get
                Return m_Gamma
            End Get
            Set(ByVal value As Single)
                Dim UndoIndex As Integer = PushActionStart(UndoAction.gamma)
                m_Gamma = value
                PushActionEnd(UndoIndex)
            End Set
        End Property

        ''' <summary>
        ''' The setter discards the value, so the camera keeps the shape attached in Initialize.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property Shape As Shape.BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As Shape.BaseShape)
            End Set
        End Property

        ''' <summary>
        ''' A camera reaches its scene through its parent's parent. If either level is missing, this
        ''' throws CameraNotInSceneException instead of returning Nothing.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property Scene As Scene
            Get
                If Not Parent Is Nothing Then
                    If Not Parent.Parent Is Nothing Then
                        Return Parent.Parent
                    End If
                End If
                Throw New Exception.CameraNotInSceneException
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property ScreenSize As Point2D
            Get
                Return m_ScreenSize
            End Get
        End Property

        ''' <summary>
        ''' The base setter decides the stored flag, and the FOV link copies that stored value, so
        ''' FOV animation switches on and off with the camera.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property CanAnimate As Boolean
            Get
                Return m_CanAnimate
            End Get
            Set(value As Boolean)
                MyBase.CanAnimate = value
                m_FOVLink.CanAnimate = m_CanAnimate
            End Set
        End Property

        <Category("Camera")>
        Public Property FocalDistance As Single
            Get
                Return m_sFocalDistance
            End Get
            Set(value As Single)
                m_sFocalDistance = value
            End Set
        End Property

        <Category("Camera")>
        Public Property LensRadius As Single
            Get
                Return m_sLensRadius
            End Get
            Set(value As Single)
                m_sLensRadius = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' A light's spot cone angle is doubled into the FOV, so a cone angle of 30 gives a 60
        ''' degree FOV. The FOV is set before the base copies the rest of the transformation.
        ''' </summary>
        Public Overrides Sub CopyTransformation(objInstance As BaseInstance)
            If TypeOf objInstance Is Light Then
                FOV = CType(objInstance, Light).SpotConeAngle * 2
            End If
            MyBase.CopyTransformation(objInstance)
        End Sub

        Friend ReadOnly Property Film As BaseFilm
            Get
                Return m_film
            End Get
        End Property

        ''' <summary>
        ''' A camera carries no material: reads give Nothing and writes throw NotSupportedException.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property Material As Material.BaseMaterial
            Get
                Return Nothing
            End Get
            Set(value As Material.BaseMaterial)
                Throw New NotSupportedException
            End Set
        End Property

        ''' <summary>
        ''' Builds the projection from the current FOV and screen size. Called from Initialize,
        ''' RefreshProjectionMatrix and the FOV link handler.
        ''' </summary>
        Friend MustOverride Function CreateProjectionMatrix() As Matrix4

        Public MustOverride Sub RT_GetPerspectiveRay(SX As Single, SY As Single, ByRef D As Point3D, ByRef O As Point3D)

        ''' <summary>
        ''' Stores the new screen size and its half, then rebuilds the projection. CInt rounds
        ''' halves to even, so a width of 201 gives 100 and 203 gives 102.
        ''' </summary>
        Friend Sub RefreshProjectionMatrix(ByVal v_ScreenSize As Point2D)
            m_ScreenSize = v_ScreenSize
            m_HalfScreen = New Point2D(CInt(m_ScreenSize.X / 2), CInt(m_ScreenSize.Y / 2))

            m_ProjectionMatrix = CreateProjectionMatrix()
        End Sub

        ''' <summary>
        ''' Turns a screen point back into a 3D point at a given depth. The W of the point (0, 0,
        ''' depth) undoes the perspective divide before the inverse projection is applied. The
        ''' inverse is recomputed on every call.
        ''' </summary>
        Public Overridable Function ScreenTo3D(p2d As Point2D, ZDepth As Single) As Point3D
            Dim DepthValue As Single
            'hack negativo perchè openGL ha OrtoMatrix con negativo
            ZDepth = -ZDepth
            Dim vDepth As Point3D = New Point3D(0, 0, ZDepth)
            ' DepthValue receives the W for the negated depth, the factor the projection divided
            ' screen coordinates by.
            GetProjectionW(vDepth, DepthValue)
            Dim InverseProjection As Matrix4 = Matrix4.GetDefault
            InverseProjection.Inverse(m_ProjectionMatrix)

            ' Multiplying by W undoes the perspective divide. Z starts at zero because the
            ' returned Z is set separately.
            Dim v3 As Point3D = New Point3D(p2d.X * DepthValue, p2d.Y * DepthValue, 0)
            ' The Z from this multiply is overwritten next. Since ZDepth was negated at the start,
            ' -ZDepth gives back the caller's original depth.
            v3 = InverseProjection.VertexMultiply(v3)
            'hack negativo perchè openGL ha OrtoMatrix con negativo
            v3.Z = -ZDepth

            Return v3
        End Function

        ''' <summary>
        ''' Returns the projected 2D point and, through W, the homogeneous divisor. ScreenTo3D and
        ''' ScreenPointToObjectSpace use only W.
        ''' </summary>
        Public Overridable Function GetProjectionW(P As Point3D, ByRef W As Single) As PointF2D
            Return m_ProjectionMatrix.VertexMultiplyW2D(P, W)
        End Function

        ''' <summary>
        ''' Uses the instance's own position as the reference point for depth.
        ''' </summary>
        Public Function ScreenPointToObjectSpace(objInstance As BaseInstance, ScreenPoint As Point2D, LockWorldCoords As Flag3D) As Point3D
            Return ScreenPointToObjectSpace(objInstance, objInstance.Position, ScreenPoint, LockWorldCoords)
        End Function

        ''' <summary>
        ''' Converts a screen position into a displacement in the instance's local space. It finds
        ''' the W of the reference point, unprojects both the screen point and the screen centre at
        ''' that W, and takes their difference. That difference goes from camera orientation to
        ''' world axes, is filtered per axis, then enters the instance's rotation and scale.
        ''' m_CameraTransform must be current.
        ''' </summary>
        Public Function ScreenPointToObjectSpace(objInstance As BaseInstance, InstanceCenter As Point3D, ScreenPoint As Point2D, LockWorldCoords As Flag3D) As Point3D
            'Conversion1
            '----------------------------------------------------------------------------
            Dim NewCenter As Point3D = InstanceCenter
            '----------------------------------------------------------------------------

            'Conversion2
            '----------------------------------------------------------------------------
            'verifico a che altezza vista dalla camera si trova la zona rollover
            'punto nello spazio visto dalla camera
            Dim ZDepth As Single
            'calcolo la profondità effettiva relativa alla perspective divided distance dell'oggetto
            NewCenter = objInstance.HierarchyTransform.TransformOnlyChild.VertexMultiply(NewCenter)
            ' The reference point goes from instance space to world through the hierarchy
            ' transform, then to camera space, so the W below is its perspective depth for this
            ' camera.
            NewCenter = m_CameraTransform.Transform.VertexMultiply(NewCenter)
            GetProjectionW(NewCenter, ZDepth)
            '----------------------------------------------------------------------------

            'ScreenTo3D
            '----------------------------------------------------------------------------
            'trovo la Matrice Inversa della Projection
            Dim VInvProjectionMatrix As Matrix4 = Matrix4.GetDefault
            ' The inverse is computed once here and used for both unprojections below.
            VInvProjectionMatrix.Inverse(m_ProjectionMatrix)

            'costruisco un punto in screen space
            'le coordinate screen space sono tradotte in coordinate openGL
            Dim ScreenSpace As New Point3D(ScreenPoint.X * ZDepth, ScreenPoint.Y * ZDepth, ZDepth)
            ' Unprojects the screen point at the reference point's depth; scaling ScreenPoint by
            ' ZDepth undoes the perspective divide.
            ScreenSpace = VInvProjectionMatrix.VertexMultiply(ScreenSpace)
            '----------------------------------------------------------------------------

            'QueryWorldSpace
            '----------------------------------------------------------------------------
            'calcolo le cordinate relative a worldspace
            Dim WorldSpace As New Point3D(0, 0, ZDepth)
            ' Unprojects the screen centre at the same depth, so the subtraction below leaves only
            ' the offset due to the screen point itself.
            WorldSpace = VInvProjectionMatrix.VertexMultiply(WorldSpace)

            'calcolo la distanza in worldspace tra le due posizioni della camera
            ScreenSpace -= WorldSpace
            '----------------------------------------------------------------------------

            'TransformObjectSpace
            '----------------------------------------------------------------------------
            'tramsformo in objectspace in base all'instanza

            ScreenSpace = m_CameraTransform.InverseTranspose.VertexMultiply(ScreenSpace)

            'blocco eventuali coordinate su world axis
            If LockWorldCoords.X = False Then
                ' An axis whose flag is False is zeroed, so only axes flagged True keep movement.
                ' Flags (True, False, True) keep X and Z and zero Y.
                ScreenSpace = New Point3D(0, ScreenSpace.Y, ScreenSpace.Z)
            End If
            If LockWorldCoords.Y = False Then
                ScreenSpace = New Point3D(ScreenSpace.X, 0, ScreenSpace.Z)
            End If
            If LockWorldCoords.Z = False Then
                ScreenSpace = New Point3D(ScreenSpace.X, ScreenSpace.Y, 0)
            End If

            ' Brings the world-axis offset into the instance's rotation and scale without
            ' translation, since the result is a displacement, not a position.
            ScreenSpace = objInstance.HierarchyTransform.InverseRotationScaleOnlyChild.VertexMultiply(ScreenSpace)
            '----------------------------------------------------------------------------

            'inverto il segno per avere il direction in modo giusto x D3D
            ScreenSpace = -ScreenSpace

            Return ScreenSpace
        End Function

        ''' <summary>
        ''' Applies the transpose of the camera transform and normalizes, giving a unit vector.
        ''' </summary>
        Public Overrides Function Get_TransformNormal(N As Point3D) As Point3D
            Dim v As Point3D = m_CameraTransform.Transpose.VertexMultiply(N)
            v.Normalize()
            Return v
        End Function

        ''' <summary>
        ''' Like Get_TransformNormal but with the inverse transpose. Both read m_CameraTransform, so
        ''' they need Refresh_Trasform to have run.
        ''' </summary>
        Public Function Get_OriginNormalCamera(N As Point3D) As Point3D
            Dim v As Point3D = m_CameraTransform.InverseTranspose.VertexMultiply(N)
            v.Normalize()
            Return v
        End Function

        ''' <summary>
        ''' Picks instances under pixel (X, Y). The projection is rebuilt for ScreenSize first,
        ''' which also replaces the camera's stored screen size. Hits are sorted by distance and
        ''' then by ZOrder. The ZOrder sort runs last and sets the returned order. An empty list
        ''' means nothing was hit.
        ''' </summary>
        Public Function HitTest(X As Integer, Y As Integer, ScreenSize As Point2D) As List(Of InstanceHitted)
            Dim lstHitted As New List(Of InstanceHitted)
            Try
                If Parent Is Nothing Then Throw New Exception.CameraNotInSceneException
                RefreshProjectionMatrix(ScreenSize)
                ' HitTest_Instances returns an untyped ArrayList; OfType keeps the InstanceHitted
                ' entries and builds the typed list.
                lstHitted = HitTest_Instances(X, Y, Parent.Parent.AllInstances).OfType(Of InstanceHitted).ToList
                If lstHitted.Count > 1 Then lstHitted.Sort(New InstanceHitted.InstanceHittedCompar_Distance)
                If lstHitted.Count > 1 Then lstHitted.Sort(New InstanceHitted.InstanceHittedCompar_ZOrder)
                Return lstHitted

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function

        ''' <summary>
        ''' Skips the camera itself and instances that do not accept mouse events. An instance with
        ''' a shape asks the shape for a hit depth. Integer.MinValue as a Single marks a miss, and
        ''' any higher value is recorded with the instance's ZOrder. An instance without a shape is
        ''' only transformed for this camera.
        ''' </summary>
        Private Function HitTest_Instances(X As Integer, Y As Integer, ByRef objInstances As BaseInstances) As ArrayList
            Dim objHitted As New ArrayList
            Dim fPointZ As Single
            For Each objInstance As BaseInstance In objInstances
                If Not objInstance.Equals(Me) AndAlso objInstance.CanFireEventsMouse Then
                    If Not objInstance.Shape Is Nothing Then
                        fPointZ = objInstance.Shape.HitTest(X, Y, objInstance, Me)
                        If fPointZ > -2147483648.0! Then
                            objHitted.Add(New InstanceHitted(fPointZ, objInstance.ZOrder, objInstance))
                        End If
                    Else
                        objInstance.Transform(Me)
                    End If
                End If
            Next
            Return objHitted
        End Function

#Region "Scanline Renderer"
        ''' <summary>
        ''' Projects each vertex through the derived Get_Perspective into the matching slot of
        ''' arListPoint2D, which must be at least as long as arVertices. An empty vertex array
        ''' leaves the output untouched.
        ''' </summary>
        Friend Sub Get_CameraPerspective(ByRef arVertices() As Point3D, ByRef arListPoint2D() As PointF2D)
            Dim N As Integer = arVertices.Length - 1
            Dim i As Integer
            If N >= 0 Then
                For i = 0 To N
                    arListPoint2D(i) = Get_Perspective(arVertices(i))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Projects one point to 2D; each camera type supplies its own projection.
        ''' </summary>
        Friend MustOverride Function Get_Perspective(ByVal P As Point3D) As PointF2D
#End Region

        ''' <summary>
        ''' Order matters: the base refresh runs first so Refresh_CameraMatrix reads the updated
        ''' transform list and position.
        ''' </summary>
        Public Overrides Sub Refresh_Trasform(Optional ByRef v_arTrasformList() As TrasformList = Nothing)
            MyBase.Refresh_Trasform(v_arTrasformList)

            Refresh_CameraMatrix()
        End Sub
        ''' <summary>
        ''' Multiplies the transform list's matrices, all but its last entry, using the no-scale
        ''' matrix where NoScaleToChild is set. It inverts that product and combines the inverse
        ''' with the camera's own view matrix, then derives the transpose forms. The result is
        ''' assigned only at the end, so a failure midway keeps the previous transform.
        ''' </summary>
        Private Sub Refresh_CameraMatrix()
            Dim CameraTypeTransform As typeTransform = typeTransform.GetDefault()
            Dim arCStrasformList() As TrasformList = Get_TrasformItem()
            Dim CameraMatrix As Matrix4 = Build_CameraTransformMatrix()

            ' Starting from identity makes the product hold only the list entries.
            CameraTypeTransform.Transform.Identity()
            For i As Integer = 0 To arCStrasformList.Length - 1 - 1
                If arCStrasformList(i).NoScaleToChild Then
                    CameraTypeTransform.Transform *= arCStrasformList(i).arMatrixNoScale
                Else
                    CameraTypeTransform.Transform *= arCStrasformList(i).arMatrix
                End If
            Next
            ' Only the inverse of the chained matrix is used next. InverseTransform is then reused
            ' for the inverse of the final matrix.
            CameraTypeTransform.InverseTransform.Inverse(CameraTypeTransform.Transform)

            ' The camera matrix is combined with the inverse of the chain, and the final matrix is
            ' inverted again for InverseTransform.
            CameraTypeTransform.Transform = Matrix4.Multiply(CameraMatrix, CameraTypeTransform.InverseTransform)
            CameraTypeTransform.InverseTransform.Inverse(CameraTypeTransform.Transform)

            ' The transpose forms come from the final matrix and its inverse, matching what
            ' Get_TransformNormal and Get_OriginNormalCamera read.
            CameraTypeTransform.Transpose = Matrix4.Transpose_adjoint(CameraTypeTransform.Transform)
            CameraTypeTransform.InverseTranspose = Matrix4.Transpose_adjoint(CameraTypeTransform.InverseTransform)

            m_CameraTransform = CameraTypeTransform
        End Sub
        ''' <summary>
        ''' Builds the camera's own view matrix. It multiplies, in the order shown, a translation by
        ''' the negated position, a rotation from 36000 minus each rounded rotation value, the
        ''' inverse of the extra matrix and the inverse of the quaternion matrix.
        ''' </summary>
        Private Function Build_CameraTransformMatrix() As Matrix4
            Dim MatrixTraslation As Matrix4 = Matrix4.BuildByTranslate(-m_Position.X, -m_Position.Y, -m_Position.Z)
            ' CInt rounds each rotation value to a whole number before the subtraction, so
            ' fractional rotation is lost here.
            Dim MatrixRotation As Matrix4 = Matrix4.BuildByCameraRotation(36000 - CInt(m_Rotation.X),
                                                                          36000 - CInt(m_Rotation.Y),
                                                                          36000 - CInt(m_Rotation.Z))

            ' Side effect: m_Quaternion is normalized in place and m_MatrixQuaternion is
            ' overwritten with the inverse of its matrix, so these shared fields change on every
            ' camera refresh.
            m_Quaternion.Normalize()
            m_MatrixQuaternion = m_Quaternion.ConvertTo_Matrix
            m_MatrixQuaternion.Inverse(m_MatrixQuaternion)

            Dim MatrixTransform As Matrix4 = Matrix4.get_Inverse(m_ExtraMatrix)

            ' Matrix products do not commute; reordering these factors changes the view.
            Dim M As Matrix4 = MatrixRotation * MatrixTraslation * MatrixTransform * m_MatrixQuaternion

            Return M
        End Function

        ''' <summary>
        ''' Exposes the FOV input for node graphs; the FOV property writes through this same link.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Overridable Property FovLink As Node.Connection.Single
            Get
                Return m_FOVLink
            End Get
        End Property

        ''' <summary>
        ''' Runs when the link raises onValueChanged. It clamps FOV to 0.0001..179.9999 degrees,
        ''' derives m_Zoom = 1 / tan(FOV / 2), rebuilds the projection and raises Changed. At the
        ''' upper bound zoom is about 8.7e-7, and at the lower bound about 1.15e6.
        ''' </summary>
        Private Sub m_FOVLink_onValueChanged() Handles m_FOVLink.onValueChanged
            Dim value As Single = m_FOVLink.GetValue(Nothing)

            ' The undo start is pushed before m_FOV changes, so the zoom action is captured with
            ' the old FOV.
            Dim UndoIndex As Integer = PushActionStart(UndoAction.zoom)
            m_FOV = Clamp(value, cstMinZoom, cstMaxZoom)
            ' FOV 90: tan(45 degrees) is 1, so zoom 1. FOV 60: 1 / tan(30 degrees) is about 1.732.
            m_Zoom = 1 / Math.Tan(Radians(m_FOV * 0.5))
            PushActionEnd(UndoIndex)
            'ricalcolo la projection matrix
            m_ProjectionMatrix = CreateProjectionMatrix()
            ' The projection is rebuilt before Changed is raised, so listeners see the new FOV
            ' already applied.
            RaiseEvent_Changed()

        End Sub

        ''' <summary>
        ''' Typed entry point for IUndo. It converts the camera action to Enum and calls the base
        ''' overload, returning the index that PushActionEnd takes.
        ''' </summary>
        Public Overloads Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            Return PushActionStart(CType(v_UndoAction, [Enum]))
        End Function
        ''' <summary>
        ''' Restores the three camera actions by parsing the stored text with EngCultureInfo and
        ''' writing through the properties, so FOV goes through the link handler again. All other
        ''' actions go to the base class.
        ''' </summary>
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.zoom
                    FOV = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
                Case UndoAction.exposure
                    Exposure = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
                Case UndoAction.gamma
                    Gamma = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub
        ''' <summary>
        ''' Records the current value of each camera action as EngCultureInfo text, so PopUndo
        ''' parses it back the same way whatever the user's culture. Other actions are delegated and
        ''' the base result is returned directly. The description names the camera by m_Name.
        ''' </summary>
        Protected Overrides Function PushUndo(v_UndoAction As [Enum]) As Undo.UndoValue
            Dim UndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.zoom
                    UndoValue.Value = FOV.ToString(File.FileManager.EngCultureInfo)
                    UndoValue.Description = "Changing zoom '" & m_Name & "'"
                Case UndoAction.exposure
                    UndoValue.Value = Exposure.ToString(File.FileManager.EngCultureInfo)
                    UndoValue.Description = "Changing exposure '" & m_Name & "'"
                Case UndoAction.gamma
                    UndoValue.Value = Gamma.ToString(File.FileManager.EngCultureInfo)
                    UndoValue.Description = "Changing gamma '" & m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

            Return UndoValue
        End Function


        ''' <summary>
        ''' Root file type: camera schema 1.0 with the general BELSAZO.XML schema as its one inner
        ''' schema, under the type name BELSAZO.Instance.BaseCamera.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As XML.FileType
            Dim st As New XML.SchemaType("BELSAZO.XML.Camera", "Schemas/BELSAZO.XML.Camera.xsd", Resources.Schemas.ResourceManager, 1.0!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            Return New XML.FileType(st, "BELSAZO.Instance.BaseCamera")
        End Function
        ''' <summary>
        ''' Registers nine camera schema versions, newest first: 3.2, 3.1, 3.0, 2.4, 2.3, 2.2, 2.1,
        ''' 2.0 and 1.0. Each nests a BaseInstance schema under the "ins" prefix: 3.2 uses
        ''' BaseInstance 3.1, 3.1 through 2.4 use 3.0, 2.3 through 2.0 use 2.0, and 1.0 uses 1.0.
        ''' Only 3.2 and 3.1 pass the schema resource manager; older entries pass Nothing.
        ''' </summary>
        Public Overrides Sub SetSchemas(Schemas As Generic.List(Of XML.SchemaType))
            Dim st As XML.SchemaType

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v3.2.xsd", Resources.Schemas.ResourceManager, 3.2!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v3.0.xsd", Nothing, 3.0!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Nothing, 3.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.4.xsd", Nothing, 2.4!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Nothing, 3.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.3.xsd", Nothing, 2.3!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.2.xsd", Nothing, 2.2!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.1.xsd", Nothing, 2.1!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(st)

            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.0.xsd", Nothing, 2.0!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0!, "ins"))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(st)

            ' Version 1.0 lists only the Element and BaseInstance inner schemas, without the node
            ' schemas.
            st = New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v1.0.xsd", Nothing, 1.0!, "")
            st.InnerSchemas = New List(Of XML.SchemaType)
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
            st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v1.0.xsd", Nothing, 1.0!, "ins"))
            Schemas.Add(st)
        End Sub
        ''' <summary>
        ''' Writes the base attributes, then exposure, gamma, focal distance and lens radius as
        ''' EngCultureInfo text, so ReadAttributes parses them the same way in any culture.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New XML.Attribute("exposure", m_Exposure.ToString(File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("gamma", m_Gamma.ToString(File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("focaldistance", m_sFocalDistance.ToString(File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("lensradius", m_sLensRadius.ToString(File.FileManager.EngCultureInfo)))
        End Sub
        ''' <summary>
        ''' Reads by the file's schema version: FOV and zoom handling differs before 2.3 and from
        ''' 2.3 up to 3.0. Exposure is read from 2.1 on and gamma from 2.2 on. Focal distance and
        ''' lens radius are read for any version, only when Read returns a string.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)


            If GetVersion() >= 2.3! And GetVersion() < 3.0! Then
                If Not Attributes.Contains("fov") Then
                    Dim str As String = Attributes.Read("fov", True)
                    If Not str Is Nothing Then
                        FOV = Single.Parse(str, File.FileManager.EngCultureInfo)
                    End If
                End If
                ' Zoom is applied after FOV, and the Zoom setter recomputes FOV, so when both are
                ' read the zoom value decides the final FOV.
                If Not Attributes.Contains("zoom") Then
                    Dim str As String = Attributes.Read("zoom", True)
                    If Not str Is Nothing Then
                        Zoom = Single.Parse(str, File.FileManager.EngCultureInfo)
                    End If
                End If
            ElseIf GetVersion() < 2.3! Then
                ' Before 2.3 the "zoom" attribute is parsed as a FOV in degrees.
                If Not Attributes.Contains("zoom") Then
                    FOV = Single.Parse(Attributes.Read("zoom", True), File.FileManager.EngCultureInfo)
                End If
            End If

            ' Exposure and gamma go straight into the fields, bypassing the properties, so loading
            ' pushes no undo entries for them.
            If GetVersion() >= 2.1! Then
                If Not Attributes.Contains("exposure") Then
                    m_Exposure = Single.Parse(Attributes.Read("exposure", True), File.FileManager.EngCultureInfo)
                End If
            End If
            If GetVersion() >= 2.2! Then
                If Not Attributes.Contains("gamma") Then
                    m_Gamma = Single.Parse(Attributes.Read("gamma", True), File.FileManager.EngCultureInfo)
                End If
            End If
            If Not Attributes.Contains("focaldistance") Then
                Dim str As String = Attributes.Read("focaldistance", False)
                If Not str Is Nothing Then m_sFocalDistance = Single.Parse(str, File.FileManager.EngCultureInfo)
            End If
            If Not Attributes.Contains("lensradius") Then
                Dim str As String = Attributes.Read("lensradius", False)
                If Not str Is Nothing Then m_sLensRadius = Single.Parse(str, File.FileManager.EngCultureInfo)
            End If
            ' The base attributes are read after the camera's own.
            MyBase.ReadAttributes(Attributes)
        End Sub

    End Class

End Namespace
