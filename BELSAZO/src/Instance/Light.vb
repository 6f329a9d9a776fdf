' Models a scene light: point, spot or directional. It also runs an optional shadow test that
' renders the scene from a hidden camera placed at the light. During shading, Get_SurfaceLight
' works out the direction and strength of the light for each surface point. When CastShadow is on,
' that strength is multiplied by the m_ShadowColor that Get_ShadowScanLine left for the same
' point. The shadow path needs this order: CastShadow builds the light camera and viewport,
' UpdateCameraTransformation caches the light's view matrix, the light viewport's depth buffers
' are filled, then Get_ShadowScanLine runs before Get_SurfaceLight for each point.
Imports System.ComponentModel

Namespace Instance
	Public Class Light
		Inherits BaseLight

        ''' <summary>
        ''' Infinity lights use m_InverseTransformedRotation as a fixed direction for every point,
        ''' so they have no position falloff.
        ''' </summary>
        Public Enum LightType
            Point = 0
            SpotUniform = 1
            SpotCone = 2
            Infinity = 3
        End Enum
        ''' <summary>
        ''' Sets which branch Get_SurfaceLight takes for direction, attenuation and spot falloff.
        ''' </summary>
        Private m_Type As LightType
        Private m_SpotExponent As Single
        Private m_SpotConeAngle As Single
        ''' <summary>
        ''' Kept in step with m_SpotConeAngle by the SpotConeAngle setter, because SpotCone compares
        ''' it with a Math.Acos result, which is in radians.
        ''' </summary>
        Private m_SpotConeAngleRad As Single
        Private m_CastShadow As Boolean
        Private m_ShadowDetail As Integer
        Private m_Visible As Boolean
        Private m_DistanceAttenuation As Boolean

        Private m_bRealSimulation As Boolean
        ''' <summary>
        ''' Per-point shadow factor, either ColorF.Zero or ColorF.One, written by Get_ShadowScanLine
        ''' and multiplied into the light by Get_SurfaceLight.
        ''' </summary>
        Private m_ShadowColor As BELSAZO.Color.ColorF

        ''' <summary>
        ''' Hidden camera and viewport at the light's position, created by the CastShadow setter;
        ''' the clip area and screen size below are copied from the viewport when it is built.
        ''' </summary>
        Private m_LightCamera As BaseCamera
		Private m_LCClipArea As ClipArea
		Private m_LCScreenSize As Point2D
		Private m_LCTransform As Matrix4
        Private m_LCViewPort As Viewport
        ''' <summary>
        ''' Cached product of m_Value and cstPreserveEnergy, so the per-pixel shading avoids a
        ''' multiply; for example 0.75 gives about 2.356.
        ''' </summary>
        Private m_ValueEP As Single
		Public Sub New()
			MyBase.New()

            Initialize()
		End Sub

		''' <summary>
		''' Resets every light-specific setting to its defaults and wraps any failure in the
		''' engine's Exception type.
		''' </summary>
		Private Sub Initialize()
			Try
                Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(200, 200, 0))

                m_CanRenderScanline = False

                ' Create Default color of the light
                Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 128, 128))

                ' Use intensite factory (not in vrml)
                m_Value = 3 / 4
                ' m_Value is written directly rather than through the Value property, so the
                ' cached energy value must be refreshed here by hand.
                m_ValueEP = m_Value * cstPreserveEnergy


                ' Creat standard point light source
                m_Type = LightType.Point
                ' Goes through the property so the spot exponent lookup table is built before any
                ' spot shading reads it.
                SpotExponent = 2
                ' Goes through the property so the radian copy of the cone angle is set too.
                SpotConeAngle = 20

                m_ShadowDetail = 256
                m_CastShadow = False

                m_Visible = True
                m_DistanceAttenuation = False
                m_bRealSimulation = False

            Catch ex As System.Exception
                    Throw New Exception.Exception(ex)
			End Try
		End Sub

		''' <summary>
		''' Clears the base state first, then restores this light's defaults.
		''' </summary>
		Public Overrides Sub Clear()
			Try
				MyBase.Clear()

                Initialize()
			Catch ex As System.Exception
				Throw New Exception.Exception(ex)
			End Try
		End Sub

        ''' <summary>
        ''' Disposes the light camera and its viewport only for an explicit dispose, but drops both
        ''' references in either case.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If m_LightCamera IsNot Nothing Then m_LightCamera.Dispose()
                    If m_LCViewPort IsNot Nothing Then m_LCViewPort.Dispose()
                End If

                m_LightCamera = Nothing

                m_LCViewPort = Nothing
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        <Category("Light")>
        Public Overrides Property Value As Single
            Get
                ' The stored intensity, before the energy factor is applied.
                Return m_Value
            End Get
            Set(value As Single)
                m_Value = value
                ' Keeps the cached energy value in step; every write to m_Value elsewhere must do
                ' the same.
                m_ValueEP = m_Value * cstPreserveEnergy
            End Set
        End Property

        <Category("Light")>
        Public Property Type As LightType
            Get
                Return m_Type
            End Get
            Set(ByVal Value As LightType)
                If m_Type <> Value Then
                    m_Type = Value
                End If
            End Set
        End Property

        <Category("Light")>
		Public Property SpotExponent As Single
			Get
				Return m_SpotExponent
			End Get
			Set(ByVal Value As Single)
				' Any change rebuilds the whole 10001-entry falloff table.
				m_SpotExponent = Value

				Refresh_SpotExponent()
			End Set
        End Property

        <Category("Light")>
        Public Property SpotConeAngle As Single
            Get
                Return m_SpotConeAngle
            End Get
            Set(ByVal Value As Single)
                ' The angle is passed through AngleInRange before both the stored value and its
                ' radian copy are set.
                Value = AngleInRange(Value)

                m_SpotConeAngle = Value
                m_SpotConeAngleRad = Radians(Value)
            End Set
        End Property

        <Category("Light")>
        Public Property DistanceAttenuation As Boolean
            Get
                Return m_DistanceAttenuation
            End Get
            Set(value As Boolean)
                m_DistanceAttenuation = value
            End Set
        End Property

        <Category("Light")>
        Public Property CastShadow As Boolean
            Get
                Return m_CastShadow
            End Get
            Set(ByVal Value As Boolean)
                ' Every assignment, even of the same value, throws away the current light camera
                ' and builds a new one when shadows are on.
                m_CastShadow = Value

                If m_LightCamera IsNot Nothing Then
                    m_LightCamera.Dispose()
                    m_LightCamera = Nothing
                End If

                If m_CastShadow Then
                    m_LightCamera = New Camera()

                    ' Create Light Camera
                    With m_LightCamera
                        ' The light camera is hidden from normal rendering, selection, mouse
                        ' events, saving and undo; it is used only for the shadow depth pass.
                        .CanRender = False
                        .CanSelect = False
                        .CanFireEventsMouse = False
                        .HideBehindShapes = False
                        .CanSave = False
                        .EnableUndo = False

                        .Name = "LightCamera"
                    End With
                    If m_LCViewPort IsNot Nothing Then m_LCViewPort.Dispose()
                    m_LCViewPort = New Viewport(m_LightCamera)
                    m_LCViewPort.GetBuffer = False
                    ' The shadow map is a square of ShadowDetail by ShadowDetail pixels.
                    m_LCViewPort.SetScreen(Nothing, m_ShadowDetail, m_ShadowDetail, False, Nothing)
                    ' The clip area and screen size are cached here because Get_ShadowScanLine
                    ' reads them for every shaded point.
                    m_LCClipArea = m_LCViewPort.ClipArea
                    m_LCScreenSize = m_LCViewPort.ScreenSize
                End If
            End Set
        End Property

        <Category("Light")>
        Public Property ShadowDetail As Integer
            Get
                Return m_ShadowDetail
            End Get
            Set(ByVal Value As Integer)
                Dim l_OldValue As Integer = m_ShadowDetail

                ' Held within 32 to 4096; for example 5000 is stored as 4096.
                m_ShadowDetail = Clamp(Value, 32, 4096)

                ' Setting CastShadow again rebuilds the camera and viewport at the new resolution,
                ' and only does so when shadows are on and the clamped size really changed.
                If l_OldValue <> m_ShadowDetail AndAlso m_CastShadow Then CastShadow = True
            End Set
        End Property

        Friend ReadOnly Property LightCamera As BaseCamera
            Get
                Return m_LightCamera
            End Get
        End Property

        Friend ReadOnly Property LightViewPort As Viewport
            Get
                Return m_LCViewPort
            End Get
        End Property

        ''' <summary>
        ''' Returns the visible instances in collection order. The array is sized for all of them,
        ''' then trimmed to the filled count; when none are visible, the index stays at -1 and the
        ''' result is empty. Each visible item is converted to Light on assignment, so the
        ''' collection must hold only lights.
        ''' </summary>
        Public Shared Function ToArray(objInstances As BaseInstances) As Light()
            Dim l_array(objInstances.Count - 1) As Light
            Dim l_Index As Integer = -1

            For Each Instance As BaseInstance In objInstances
                If Instance.Visible Then
                    l_Index += 1
                    l_array(l_Index) = Instance
                End If
            Next

            ReDim Preserve l_array(l_Index)

            Return l_array
        End Function


#Region "Shadow Rendering Management"
        Public Sub Set_ShadowColor(ByVal v_ShadowColor As BELSAZO.Color.ColorF)
            m_ShadowColor = v_ShadowColor
        End Sub

        ''' <summary>
        ''' Works out whether the render session's current point is hidden from the light and stores
        ''' the answer in m_ShadowColor. When CastShadow is off, it leaves m_ShadowColor untouched.
        ''' </summary>
        Public Sub Get_ShadowScanLine(ByRef r_RenderSession As RenderSession)
            If m_CastShadow Then
                With r_RenderSession
                    Dim l_Parent As BaseInstance = .Instance
                    Dim l_Source As Point3D = .P
                    ' Moves the session point through the instance's origin matrix, then its
                    ' hierarchy transform, then the light camera's cached transform. This puts the
                    ' point in light-camera space, with a 2D perspective position for the depth
                    ' lookup.
                    Dim l_Vertex As Point3D = l_Parent.PointOriginMatrix.VertexMultiply(l_Source)
                    ' m_LCTransform must already be set by UpdateCameraTransformation.
                    Dim l_Matrix As Matrix4 = m_LCTransform * l_Parent.HierarchyTransform.Transform
                    Dim l_PointTmp3D As Point3D = l_Matrix.VertexMultiply(l_Vertex)
                    Dim l_PointTmp2D As Point2D = m_LightCamera.Get_Perspective(l_PointTmp3D).ToPoint2D


                    ' Only points that project inside the light viewport's clip area are tested;
                    ' any point outside counts as lit.
                    If l_PointTmp2D.X >= m_LCClipArea.Left And l_PointTmp2D.X <= (m_LCClipArea.Right - 1) And l_PointTmp2D.Y >= m_LCClipArea.Top And l_PointTmp2D.Y <= (m_LCClipArea.Down - 1) Then
                        ' Row-major index into the shadow depth buffer; for example a point at
                        ' (10, 3) in a 256-wide map reads entry 3*256+10 = 778.
                        Dim l_Position As Integer = l_PointTmp2D.Y * m_LCScreenSize.X + l_PointTmp2D.X

                        ' A buffered depth must exceed the point's depth by more than 200 to count
                        ' as occluding. Depths that differ only slightly, such as the surface's
                        ' own depth, therefore do not shadow the point.
                        If m_LCViewPort.ZBuffer(l_Position) - 200 > l_PointTmp3D.Z Then
                            m_ShadowColor = BELSAZO.Color.ColorF.Zero

                            Return

                        ElseIf m_LCViewPort.ZBufferTransparent(l_Position) - 200 > l_PointTmp3D.Z Then
                            m_ShadowColor = BELSAZO.Color.ColorF.Zero

                            Return
                        End If
                    End If
                End With

                ' Reached when the point is outside the map or nothing occludes it.
                m_ShadowColor = BELSAZO.Color.ColorF.One

            End If
        End Sub
        ''' <summary>
        ''' Copies the light's transformation onto its camera and caches the resulting view matrix
        ''' for Get_ShadowScanLine. It needs CastShadow to be on, because the light camera exists
        ''' only then.
        ''' </summary>
        Friend Sub UpdateCameraTransformation()
            m_LightCamera.CopyTransformation(Me)
            m_LCTransform = m_LightCamera.CameraTransform.Transform
        End Sub

#End Region
        ''' <summary>
        ''' Returns this light's colour contribution at the session point and stores the light
        ''' direction in the session's L. Positional lights use the vector from the light to the
        ''' point; Infinity uses the light's fixed direction. Spot types then scale the energy by
        ''' the spot falloff, and the shadow factor is applied last.
        ''' </summary>
        Friend Overrides Function Get_SurfaceLight(ByRef r_RenderSession As RenderSession) As BELSAZO.Color.ColorF
            Dim l_value As Single
            Dim l_Distance As Single
            Dim l_Light As New BELSAZO.Color.ColorF
            Dim l_InteractionDirectionL As Point3D
            ' Stays 1 unless distance attenuation applies, so Infinity lights and lights without
            ' attenuation are never weakened by distance.
            Dim l_AttenuationFactor  = 1F

            If m_Type = LightType.Infinity Then
                l_InteractionDirectionL = m_InverseTransformedRotation
            Else
                l_InteractionDirectionL = r_RenderSession.P - m_TransformedPosition
                If (m_DistanceAttenuation) Then
                    ' Inverse-square falloff taken from the vector before it is normalized; a
                    ' point 2 units away gives 1/(2*2) = 0.25.
                    l_AttenuationFactor = l_InteractionDirectionL.Length
                    l_AttenuationFactor = l_AttenuationFactor * l_AttenuationFactor
                    l_AttenuationFactor = 1 / l_AttenuationFactor
                End If
                ' Normalized so that the dot products below are cosines.
                l_InteractionDirectionL.Normalize()
            End If

            r_RenderSession.L = l_InteractionDirectionL

            Select Case m_Type
                Case LightType.SpotUniform
                    ' Cosine between the light direction and the spot axis; zero or negative means
                    ' the point is at or behind the light's side, and l_value stays 0.
                    l_Distance = l_InteractionDirectionL.X * m_InverseTransformedRotation.X
                    l_Distance = l_Distance + l_InteractionDirectionL.Y * m_InverseTransformedRotation.Y
                    l_Distance = l_Distance + l_InteractionDirectionL.Z * m_InverseTransformedRotation.Z

                    If l_Distance > 0 Then
                        ' the light is inside the cone

                        If l_Distance > 1 Then
                            ' it occurs sometimes due to Float imprecision
                            l_Distance = 1
                        End If

                        ' The cosine picks an entry in the precomputed table; with exponent 2 and
                        ' a cosine of 0.5, entry 5000 holds 0.25.
                        l_value = m_ValueEP * N3DSpotExponent(l_Distance * cstSpotExponentRes)
                    End If

                Case LightType.SpotCone
                    l_Distance = l_InteractionDirectionL.X * m_InverseTransformedRotation.X
                    l_Distance = l_Distance + l_InteractionDirectionL.Y * m_InverseTransformedRotation.Y
                    l_Distance = l_Distance + l_InteractionDirectionL.Z * m_InverseTransformedRotation.Z

                    If l_Distance > 0 Then

                        If l_Distance > 1 Then
                            ' it occurs sometimes due to Float imprecision
                            l_Distance = 1
                        End If

                        ' The point is lit only when its angle from the axis is strictly inside
                        ' the cone; with a 20 degree cone, a cosine of 0.9 gives about 25.8
                        ' degrees, so no light reaches it.
                        If System.Math.Acos(l_Distance) < m_SpotConeAngleRad Then

                            l_value = m_ValueEP * N3DSpotExponent(l_Distance * cstSpotExponentRes)
                        Else
                            ' the pixel is between the cone angle and
                            ' the border, there is no light here
                            l_value = 0
                        End If
                    End If

                Case LightType.Point, LightType.Infinity
                    ' Point and Infinity lights give full energy in every direction.
                    l_value = m_ValueEP
            End Select

            If l_value > 0 Then
                l_Light = (m_ColorLight * l_value) * l_AttenuationFactor
            Else
                ' Points that get no light skip the colour and shadow work.
                Return BELSAZO.Color.ColorF.Zero
            End If

            If m_CastShadow Then
                ' Multiplies by the 0 or 1 factor left by Get_ShadowScanLine, which must have run
                ' for this same point.
                l_Light *= m_ShadowColor
            End If


            Return l_Light
        End Function

#Region "Spot Exponent Management"
        ''' <summary>
        ''' Resolution of the falloff table: cosines in 0 to 1 map to indices 0 to 10000.
        ''' </summary>
        Private Const cstSpotExponentRes As Integer = 10000

        Private N3DSpotExponent() As Single
		''' <summary>
		''' Fills entry i with (i/10000) raised to the spot exponent; for example exponent 2 gives
		''' entry 5000 = 0.25 and entry 10000 = 1.
		''' </summary>
		Private Sub Refresh_SpotExponent()
			Dim i As Integer

			ReDim N3DSpotExponent(cstSpotExponentRes)

			For i = 0 To cstSpotExponentRes
                N3DSpotExponent(i) = (i / cstSpotExponentRes) ^ m_SpotExponent
            Next
        End Sub
#End Region

#Region "XML Management"
        ''' <summary>
        ''' Registers four versions of the Light schema, newest first: 2.2, 2.1, 2.0 and 1.0. Each
        ''' comes with the inner schemas for the matching base versions. The two newest load from
        ''' the schema resources; 2.0 and 1.0 pass Nothing for the resource manager. The 1.0 entry
        ''' lists only the Element, BaseInstance and BaseLight inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim SchemaTmp As New XML.SchemaType("BELSAZO.Instance.Light", "Schemas/BELSAZO.Instance.Light.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, "")
            SchemaTmp.InnerSchemas = New List(Of XML.SchemaType)
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", Resources.Schemas.ResourceManager, 3.1F, "ins"))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v2.2.xsd", Resources.Schemas.ResourceManager, 2.2F, ""))
            Schemas.Add(SchemaTmp)

            SchemaTmp = New XML.SchemaType("BELSAZO.Instance.Light", "Schemas/BELSAZO.Instance.Light.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, "")
            SchemaTmp.InnerSchemas = New List(Of XML.SchemaType)
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", Resources.Schemas.ResourceManager, 3F, "ins"))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1F, ""))
            Schemas.Add(SchemaTmp)

            SchemaTmp = New XML.SchemaType("BELSAZO.Instance.Light", "Schemas/BELSAZO.Instance.Light.v2.0.xsd", Nothing, 2F, "")
            SchemaTmp.InnerSchemas = New List(Of XML.SchemaType)
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2F, "ins"))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v2.0.xsd", Nothing, 2F, ""))
            Schemas.Add(SchemaTmp)

            SchemaTmp = New XML.SchemaType("BELSAZO.Instance.Light", "Schemas/BELSAZO.Instance.Light.v1.0.xsd", Nothing, 1F, "")
            SchemaTmp.InnerSchemas = New List(Of XML.SchemaType)
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1F, ""))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v1.0.xsd", Nothing, 1F, "ins"))
            SchemaTmp.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseLight", "Schemas/BELSAZO.Instance.BaseLight.v1.0.xsd", Nothing, 1F, ""))
            Schemas.Add(SchemaTmp)
        End Sub

        ''' <summary>
        ''' Writes numbers and booleans with the engine's English culture so files read back the
        ''' same on any machine. Booleans are lowercased to "true" or "false", and the light type is
        ''' written as its enum name for Enum.Parse.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New XML.Attribute("lighttype", m_Type.ToString))
            Attributes.Add(New XML.Attribute("spotconeangle", m_SpotConeAngle.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("spotexponent", m_SpotExponent.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("castshadow", m_CastShadow.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))
            Attributes.Add(New XML.Attribute("shadowdetail", m_ShadowDetail.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("distanceattenuation", m_DistanceAttenuation.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))
        End Sub

        ''' <summary>
        ''' Values go through the property setters, so the radian angle, the falloff table and the
        ''' light camera are rebuilt as each attribute is read. A value read as Nothing leaves the
        ''' current setting in place.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim ValueTmp As String

            If Not Attributes.Contains("lighttype") Then m_Type = [Enum].Parse(GetType(LightType), Attributes.Read("lighttype", True))

            If Not Attributes.Contains("spotconeangle") Then
                ValueTmp = Attributes.Read("spotconeangle", False)
                If ValueTmp IsNot Nothing Then SpotConeAngle = Single.Parse(ValueTmp, BELSAZO.File.FileManager.EngCultureInfo)
            End If
            If Not Attributes.Contains("spotexponent") Then
                ValueTmp = Attributes.Read("spotexponent", False)
                If ValueTmp IsNot Nothing Then SpotExponent = Single.Parse(ValueTmp, BELSAZO.File.FileManager.EngCultureInfo)
            End If
            If Not Attributes.Contains("castshadow") Then
                ValueTmp = Attributes.Read("castshadow", False)
                If ValueTmp IsNot Nothing Then CastShadow = Boolean.Parse(ValueTmp)
            End If
            If Not Attributes.Contains("shadowdetail") Then
                ValueTmp = Attributes.Read("shadowdetail", False)
                ' Read after castshadow, so a new resolution with shadows on rebuilds the light
                ' camera a second time.
                If ValueTmp IsNot Nothing Then ShadowDetail = Integer.Parse(ValueTmp)
            End If
            If Not Attributes.Contains("distanceattenuation") Then
                ValueTmp = Attributes.Read("distanceattenuation", False)
                If ValueTmp IsNot Nothing Then DistanceAttenuation = Boolean.Parse(ValueTmp)
            End If

            ' The base attributes are read after this light's own.
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

#Region "Performance Optimisation"

    ''' <summary>
    ''' Pi as a Double; it scales every intensity through m_ValueEP.
    ''' </summary>
    Public Const cstPreserveEnergy As Double = 3.14159265358979

#End Region
    End Class
End Namespace
