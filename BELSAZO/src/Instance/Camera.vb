' Defines the scene camera, which maps 3D points to 2D screen positions and turns screen positions
' back into rays for ray tracing, in one of three modes. CreateProjectionMatrix builds a matrix
' from the screen size and m_FOV. GetProjectionW and Get_Perspective use the stored
' m_ProjectionMatrix to go from 3D to screen, and RT_GetPerspectiveRay inverts that matrix to go
' from screen to ray. The mode in m_CameraType drives all three paths and is also written to and
' read back from XML through the "cameratype" attribute. SetSchemas registers the XSD descriptors
' used for every saved file version.
Imports System.ComponentModel
Imports BELSAZO.Exception

Namespace Instance
''' <summary>
''' The screen size, field of view, m_HalfScreen and m_ProjectionMatrix used below all come from
''' BaseCamera.
''' </summary>
Public Class Camera
  Inherits BaseCamera

#Region "Properties, attributes"

  ''' <summary>
  ''' The members start at 1, so a field left at 0 matches no Select Case branch in
  ''' RT_GetPerspectiveRay.
  ''' </summary>
  Enum CameraType
    '3D to 2D perspective
    Normal = 1
    '3D to 2D panorama
    Panorama = 2
    'Simple transformation - size, direction not changed - only move along 1 direction
    Orthographic = 3
  End Enum
  ''' <summary>
  ''' Read by every projection and ray method, so changing it without rebuilding the matrix leaves
  ''' the two out of step.
  ''' </summary>
  Private m_CameraType As CameraType

  ''' <summary>
  ''' The same factor multiplies W in GetProjectionW and the screen offset in the orthographic ray,
  ''' so one undoes the other.
  ''' </summary>
  Public Const cstOrthographicFactor As Single = 10000!

#End Region


#Region "Construct, Destruct"

  ''' <summary>
  ''' Base construction runs first, then the camera mode is set, so a new camera starts in Normal
  ''' mode.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    Me.Initialize()
  End Sub

  ''' <summary>
  ''' Shared by the constructor and Clear, so both leave the camera in the same default mode.
  ''' </summary>
  Private Sub Initialize()

    Try
      m_CameraType = CameraType.Normal
    Catch ex As System.Exception
      ' Any failure is wrapped in the library's own exception type, as in Clear.
      Throw New BELSAZO.Exception.Exception(ex)
    End Try

  End Sub

  Overrides Sub Clear()

    Try

      ' The base state is reset before the mode, so the camera ends in Normal mode whatever the
      ' base Clear does.
      MyBase.Clear()
      Initialize()

    Catch ex As System.Exception
      Throw New BELSAZO.Exception.Exception(ex)
    End Try

  End Sub

  Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)

    If m_Disposed = False Then

    End If

    MyBase.Dispose(disposing)
    ' Set after the base dispose has run, so the flag marks a finished dispose.
    m_Disposed = True

  End Sub

#End Region


#Region "External functions"

  ''' <summary>
  ''' Groups the property under "Camera" in a System.ComponentModel property grid.
  ''' </summary>
  <Category("Camera")>
  Public Property [Type]() As CameraType
    Get
      Return m_CameraType
    End Get
    Set(ByVal Value As CameraType)
      m_CameraType = Value
      ' The matrix depends on the mode through the orthographic and perspective branches, so it is
      ' rebuilt before listeners are told of the change.
      CreateProjectionMatrix()
      RaiseEvent_Changed()
    End Set
  End Property

  Public Overrides Function GetProjectionW(ByVal P As Point3D, ByRef W As Single) As PointF2D

    ' VertexMultiplyW2D returns the projected x and y and hands back the homogeneous w through the
    ' ByRef parameter.
    Dim res As PointF2D = m_ProjectionMatrix.VertexMultiplyW2D(P, W)

    ' In orthographic mode w grows 10000 times, so Get_Perspective's divide by w shrinks the
    ' offsets by that factor. The orthographic ray multiplies its screen offset by the same factor
    ' to undo this.
    If m_CameraType = CameraType.Orthographic Then
      'this transformation simulate conic transforamtion with infinite distance to camera
      W = W * cstOrthographicFactor
    End If

    Return res

  End Function

  Public Function GenerateRayDifferential(ByRef sample As Object, ByRef rd As RayDifferential) As Single
  End Function

#End Region


#Region "Overriden functions"

  ''' <summary>
  ''' CreateProjectionMatrix
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Overrides Function CreateProjectionMatrix() As Matrix4

    ' Builds the depth and field-of-view matrix first, then a screen-space matrix from the aspect
    ' ratio, and returns their product.
    Dim view_matrix As Matrix4
    Dim projection_matrix As Matrix4

    ' A zero width or height would make the aspect ratio and the screen scale degenerate, so an
    ' empty matrix is returned instead.
    If m_ScreenSize.X = 0 Or m_ScreenSize.Y = 0 Then Return New Matrix4

    ' Get the default view matrix

    view_matrix = Matrix4.GetIdentity

    ' Create the projection matrix

    Dim zNear As Single = 1.0F
    ' The far plane sits 1e8 from the near plane at 1, so q below is about 1e-8.
    Dim zFar As Single = 100000000.0F
    Dim fovy As Single = m_FOV
    Dim width As Single = m_ScreenSize.X
    Dim height As Single = m_ScreenSize.Y
    Dim aspectRatio As Single
    Dim viewOrigin() As Single
    Dim matTransform As Matrix4

    ' Orthographic depth only scales and shifts z and puts nothing into w. The perspective branch
    ' instead routes depth into w.
    If m_CameraType = CameraType.Orthographic Then

      'Build_Orthographic(Matrix4& dest, float zNear, float zFar)

      Dim matScale As Matrix4
      Dim matTranslate As Matrix4

      ' Depth is scaled by 1/(zFar - zNear) and shifted by -zNear. x and y keep unit scale, so
      ' size does not change with distance.
      matScale = Matrix4.BuildByScale(1.0F, 1.0F, 1.0F / (zFar - zNear))
      matTranslate = Matrix4.BuildByTranslate(0, 0, -zNear)
      view_matrix = matScale * matTranslate

    Else

      ' With zNear = 1 and zFar = 1e8, q ≈ 1e-8, M4_22 ≈ 1.00000001 and M4_32 ≈ -1.
      Dim q As Single
      q = 1.0! / (zFar - zNear)
      view_matrix.M4_22 = zFar * q
      ' The 1 here feeds the point's depth into w, which Get_Perspective later divides by to make
      ' far points smaller.
      view_matrix.M4_23 = 1.0!
      view_matrix.M4_32 = -zFar * zNear * q

    End If

    ' Build the scale matrix. This basically scales the
    ' image to achieve the desired fov

    Dim s As Single = CSng((1.0R / Math.Tan(Radians(fovy) / 2.0F)))
    ' s = 1/tan(fov/2). When half the field of view has a tangent of 1, s = 1, and a narrower
    ' field gives a larger s, which zooms in. Only x and y are scaled, and the scale is multiplied
    ' in front of the depth matrix.
    view_matrix = Matrix4.BuildByScale(s, s, 1.0F) * view_matrix


    'Build_Screen_Space_Transform(Matrix4& trans, int width, int height)

    ' Determine window screen aspect

    aspectRatio = width / height

    ' Use this matrix to transform from these coordinates
    ' to final screen coordinates.  We actually do this the opposite
    ' way -- generate a matrix that converts screen coordinates
    ' to the coordinates for unit projection matrix eyespace.

    ReDim viewOrigin(4 - 1)

    ' The longer screen side gets the wider range. For 800×600 the aspect ratio is 1.333, so x
    ' spans ±1.333 and y spans ±1.
    If aspectRatio > 1.0F Then
      viewOrigin(0) = -aspectRatio
      viewOrigin(1) = aspectRatio
      viewOrigin(2) = -1.0F
      viewOrigin(3) = 1.0F
    Else
      ' For a portrait 600×800 screen the aspect ratio is 0.75, so x spans ±1 and y spans ±1.333.
      viewOrigin(0) = -1.0F
      viewOrigin(1) = 1.0F
      viewOrigin(2) = -1.0F / aspectRatio
      viewOrigin(3) = 1.0F / aspectRatio
    End If

    ' Construct matrix

    Dim matScreen As Matrix4
    Dim matProjToView As Matrix4
    Dim matUntrans As Matrix4

    ' Stretches unit ranges to pixel sizes. Width and height are known to be nonzero because of
    ' the earlier guard.
    matScreen = Matrix4.BuildByScale(width, height, 1.0F)
    ' The y term is viewOrigin(2) - viewOrigin(3), which is negative. For 800×600 it is -1 - 1 =
    ' -2, giving a y scale of -0.5 that mirrors Y. The x scale is 1/2.667 = 0.375.
    matProjToView = Matrix4.BuildByScale(1.0F / (viewOrigin(1) - viewOrigin(0)), 1.0F / (viewOrigin(2) - viewOrigin(3)), 1.0F)
    ' Shifts by the low x bound and the high y bound. For 800×600 this is a translation of (1.333,
    ' -1, 0).
    matUntrans = Matrix4.BuildByTranslate(-viewOrigin(0), -viewOrigin(3), 0)

    ' Pixel scale, range normalisation and shift are combined into one screen transform. The
    ' matrix product order follows the Matrix4 conventions.
    matTransform = matScreen * matProjToView * matUntrans


    ' Concatenate

    projection_matrix = view_matrix * matTransform

    Return projection_matrix

  End Function

  ''' <summary>
  ''' Calculate the 3D to 2D position of a point
  ''' The problem is to get a perspective - so eye is shifted of [0, 0, -GetLance from the screen
  ''' </summary>
  ''' <param name="P"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Overrides Function Get_Perspective(ByVal P As Point3D) As PointF2D

    ' The projected point is divided by w and then offset by half the screen, so the centre of the
    ' view lands in the middle of the screen.
    Dim w As Single

    Dim res As PointF2D = GetProjectionW(P, w)

    ' Single division by zero gives infinity rather than an exception. Such values then go to
    ' NumberInRange with the 1e9 bound below.
    Dim ww As Single = 1 / w
    ' For an 800×600 screen with m_HalfScreen at (400, 300), a point whose projected x divided by
    ' w is 0 lands at pixel 400.
    Get_Perspective.X = NumberInRange(res.X * ww, 1000000000.0!) + m_HalfScreen.X
    Get_Perspective.Y = NumberInRange(res.Y * ww, 1000000000.0!) + m_HalfScreen.Y

  End Function


  ''' <summary>
  ''' Returns the ray for screen pixel (SX, SY) through D (direction) and O (origin). A mode with no
  ''' matching case leaves both ByRef values as the caller passed them.
  ''' </summary>
  Public Overrides Sub RT_GetPerspectiveRay(ByVal SX As Single, ByVal SY As Single, ByRef D As Point3D, ByRef O As Point3D)
    Select Case m_CameraType
      Case CameraType.Normal
        ' Perspective rays all start at the eye at the origin.
        O = New Point3D(0, 0, 0)
        Dim inverseProjectionMatrix As Matrix4
        inverseProjectionMatrix = Matrix4.GetDefault
        ' The inverse is rebuilt from m_ProjectionMatrix on each call, so it follows the current
        ' matrix.
        inverseProjectionMatrix.Inverse(m_ProjectionMatrix)
        ' Subtracting m_HalfScreen reverses the centre offset added in Get_Perspective. The point
        ' is placed at z = -1 before un-projecting it to a direction.
        Dim pscr As New Point3D(SX - m_HalfScreen.X, SY - m_HalfScreen.Y, -1)
        D = inverseProjectionMatrix.VertexMultiply(pscr)
      Case CameraType.Panorama
        O = New Point3D(0, 0, 0)
        ' Pixel coordinates are normalised to 0..1 and x is mirrored. Both are then scaled by π,
        ' so SY covers 0..π and SX * 2 covers 0..2π.
        SX /= m_ScreenSize.X
        SX = 1 - SX
        SY /= m_ScreenSize.Y
        ' For the centre column of an 800-wide screen, 400/800 = 0.5, mirrored to 0.5, giving π/2
        ' here and π after the doubling.
        SX *= 3.1415927F
        SY *= 3.1415927F
        D = Point3D.BuildBySphericalDirection(SY, SX * 2)

        ' Swaps Y and Z so the spherical direction matches the scene's axis layout.
        D = New Point3D(D.X, D.Z, D.Y)
      Case CameraType.Orthographic
        'This transformation simulate conic transforamtion with infinite distance to camera

        D = New Point3D(0, 0, -1)
        Dim inverseProjectionMatrix As Matrix4
        inverseProjectionMatrix = Matrix4.GetDefault
        inverseProjectionMatrix.Inverse(m_ProjectionMatrix)
        ' The screen offset is centred like the perspective case but with z = 0. It is then scaled
        ' by cstOrthographicFactor to undo the W scaling in GetProjectionW.
        Dim pscr As New Point3D(SX - m_HalfScreen.X, SY - m_HalfScreen.Y, 0)
        pscr = pscr * cstOrthographicFactor

        ' The un-projected screen point becomes the ray's start, which spreads parallel rays
        ' across the view.
        O = inverseProjectionMatrix.VertexMultiply(pscr)
    End Select

  End Sub


  ''' <summary>
  ''' Appends one descriptor per supported camera file version, from 3.2 down to 1.0. Each
  ''' descriptor lists the schemas it depends on with their own versions, and BaseInstance uses the
  ''' "ins" prefix.
  ''' </summary>
  Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
    Dim st As XML.SchemaType

    ' Only the 3.2 and 3.1 entries pass Resources.Schemas.ResourceManager. The older entries pass
    ' Nothing.
    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v3.2.xsd", Resources.Schemas.ResourceManager, 3.2, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v3.2.xsd", Resources.Schemas.ResourceManager, 3.2, ""))
    Schemas.Add(st)

    ' Differs from 3.2 only in using BaseInstance 3.0 and BaseCamera 3.1.
    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1, ""))
    Schemas.Add(st)

    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v3.0.xsd", Nothing, 3, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Nothing, 3, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v3.0.xsd", Nothing, 3, ""))
    Schemas.Add(st)

    ' Versions 2.4 through 2.0 pair each camera version with the matching BaseCamera version.
    ' BaseInstance drops to 2.0 from 2.3 downward.
    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v2.4.xsd", Nothing, 2.4, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Nothing, 3, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.4.xsd", Nothing, 2.4, ""))
    Schemas.Add(st)

    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v2.3.xsd", Nothing, 2.3, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.3.xsd", Nothing, 2.3, ""))
    Schemas.Add(st)

    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v2.2.xsd", Nothing, 2.2, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.2.xsd", Nothing, 2.2, ""))
    Schemas.Add(st)

    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v2.1.xsd", Nothing, 2.1, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.1.xsd", Nothing, 2.1, ""))
    Schemas.Add(st)

    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v2.0.xsd", Nothing, 2, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v2.0.xsd", Nothing, 2, ""))
    Schemas.Add(st)

    ' The oldest format depends on only three schemas and has no Node connection schemas.
    st = New XML.SchemaType("BELSAZO.Instance.Camera", "Schemas/BELSAZO.Instance.Camera.v1.0.xsd", Nothing, 1, "")
    st.InnerSchemas = New List(Of XML.SchemaType)
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v1.0.xsd", Nothing, 1, "ins"))
    st.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseCamera", "Schemas/BELSAZO.Instance.BaseCamera.v1.0.xsd", Nothing, 1, ""))
    Schemas.Add(st)

  End Sub

  Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
    ' Base attributes are written first, then the mode is added by its enum name, for example
    ' "Orthographic".
    MyBase.WriteAttributes(Attributes)

    Attributes.Add(New XML.Attribute("cameratype", m_CameraType.ToString))
  End Sub

  Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
    ' The stored name is turned back into a CameraType with Enum.Parse, matching the ToString form
    ' that WriteAttributes writes.
    If Not Attributes.Contains("cameratype") Then m_CameraType = [Enum].Parse(GetType(CameraType), Attributes.Read("cameratype", True))
    ' Base attributes are read after the mode has been handled.
    MyBase.ReadAttributes(Attributes)
  End Sub

#End Region

End Class
End Namespace
