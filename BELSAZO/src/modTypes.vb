Imports BELSAZO.BRDF
Imports BELSAZO.Instance
Imports BELSAZO.Material

''' <summary>
''' Per-hit shading state handed between renderer parts. It is filled by the constructor or the
''' Set* methods.
''' </summary>
Public NotInheritable Class RenderSession
	Inherits Node.Connection.ConnectionParameter
	''' <summary>
	''' Stores the normal on the surface to export to output port of node
	''' </summary>
	Public N As Point3D
	Public NOld As Point3D

	''' <summary>
	''' Stores the hit point on the surface to be exported to output port of node
	''' </summary>
	Public P As Point3D

	''' <summary>
	''' Stores the view dependent vector from hit point to the viewer
	''' </summary>
	Public V As Point3D

	Public L As Point3D

	''' <summary>
	''' Stores the scene
	''' </summary>
	Public Scene As Scene


	Public UV As PointF2D

	''' <summary>
	''' Store the current <see cref="Instance.BaseInstance"/>; in a texture evaluation it may be
	''' used to derive information.
	''' </summary>
	Public Instance As Instance.BaseInstance

	''' <summary>
	''' Store the current <see cref="Material.BaseMaterial"/>; in a texture evaluation it may be
	''' used to derive information.
	''' </summary>
	Public Material As Material.BaseMaterial

	Public Intersections As Integer

	''' <summary>
	''' Store the current ray that is being traced.
	''' </summary>
	Public Ray As Ray

	''' <summary>
	''' Stores the number of times a ray is autospawned until it is terminated
	''' </summary>
	Public Depth As Integer

	''' <summary>
	''' Stores the current camera in use from the <see cref="Scene"/>
	''' </summary>
	Public Camera As Instance.BaseCamera

	''' <summary>
	''' Stores the current viewport in use from the <see cref="Scene"/>
	''' </summary>
	Public Viewport As Viewport

	Public wo As Point3D
	Public SubIndex As Integer

	Friend lambda As SampledWavelengths
	Friend sensor As PixelSensor

	Private m_Sampler As Sampler
	Public ReadOnly Property Sampler As [Sampler]
		Get
			Return m_Sampler
		End Get
	End Property

	Private m_BxDF As BSDF
	Public Property BxDF As BSDF
		Get
			Return m_BxDF
		End Get
		Set
			m_BxDF = Value
		End Set
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' L, UV, wo, Intersections, SubIndex, BxDF, lambda and sensor keep their defaults here.
	''' </summary>
	Public Sub New(v_P As Point3D, v_N As Point3D, v_NOld As Point3D, v_V As Point3D, v_Depth As Integer, v_Viewport As Viewport, v_Camera As Instance.BaseCamera, v_Scene As Scene, v_Instance As Instance.BaseInstance, v_Material As Material.BaseMaterial, v_Ray As Ray, v_Sampler As [Sampler])
		MyBase.New()
		With Me
			.P = v_P
			.N = v_N
			.V = v_V
			.NOld = v_NOld
			.Depth = v_Depth
			.Viewport = v_Viewport
			.Camera = v_Camera
			.Scene = v_Scene
			.Instance = v_Instance
			.Material = v_Material
			.Ray = v_Ray
			Call .SetSampler(v_Sampler)
		End With
	End Sub

	Public Function Clone() As RenderSession
		' BxDF, lambda and sensor are not copied, and the copy shares the same Sampler
		' instance.
		Dim copy As New RenderSession()
		With copy
			.Camera = Camera
			.Depth = Depth
			.Instance = Instance
			.Intersections = Intersections
			.L = L
			.Material = Material
			.N = N
			.NOld = NOld
			.P = P
			.Point3DValue = Point3DValue
			.PointF2DValue = PointF2DValue
			.Ray = Ray
			.SetSampler(m_Sampler)
			.Scene = Scene
			.SubIndex = SubIndex
			.V = V
			.Viewport = Viewport
			.wo = wo
			.UV = UV
		End With
		Return copy
	End Function

	''' <summary>
	''' Used to set minimal attributes set for scanline rendering
	''' </summary>
	''' <param name="v_P">The rasterized point on the instance's surface</param>
	''' <param name="v_N">The surface normal at the hit point (need not be normalized)</param>
	Public Sub SetScanLinePoint(v_P As Point3D, v_N As Point3D, v_UV As PointF2D)
		Me.P = v_P
		Me.N = v_N
		' NOld starts equal to N. V becomes the unit direction of P from the coordinate
		' origin.
		Me.NOld = Me.N
		Me.V = Me.P : Me.V.Normalize()
		Me.UV = v_UV
	End Sub

	''' <summary>
	''' Used to set minimal attribues set for scanline rendering
	''' </summary>
	''' <param name="v_Viewport"></param>
	''' <param name="v_Scene"></param>
	''' <param name="v_Instance">The instance to be rasterized</param>
	''' <param name="v_Material">The material that the rasterization will use</param>
	Public Sub SetScanLineAttributes(v_Viewport As Viewport, v_Scene As Scene, v_Instance As Instance.BaseInstance, v_Material As Material.BaseMaterial)
		Me.Instance = v_Instance
		Me.Material = v_Material
		' v_Viewport must not be Nothing, since the camera is read from it.
		Me.Camera = v_Viewport.Camera
		Me.Viewport = v_Viewport
		Me.Scene = v_Scene
		' Scanline rendering traces no ray, so Ray is reset. The sampler is left as it was.
		Me.Ray = Ray.Zero
	End Sub

	Public Sub SetRTAttributes(v_Viewport As Viewport, v_Scene As Scene, v_Instance As Instance.BaseInstance, v_Material As Material.BaseMaterial, v_Ray As Ray, v_Sampler As [Sampler])
		Me.Instance = v_Instance
		Me.Material = v_Material
		Me.Camera = v_Viewport.Camera
		Me.Viewport = v_Viewport
		Me.Scene = v_Scene
		Me.Ray = v_Ray
		' Sets the field directly, which has the same effect as SetSampler.
		m_Sampler = v_Sampler
	End Sub

	Public Sub SetSampler(v_Sampler As [Sampler])
		m_Sampler = v_Sampler
	End Sub
End Class

''' <summary> Base class for samplers. </summary>
Public Class [Sampler]

	Sub New()
	End Sub

	''' <summary>
	''' Overridable so derived samplers can supply values. This base body ignores rayType.
	''' </summary>
	Public Overridable Function valueNext(rayType As Ray.RayType) As Single
		Return CSng(RandUnit())
	End Function

End Class
