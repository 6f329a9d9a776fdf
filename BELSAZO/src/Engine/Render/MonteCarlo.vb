' Renders by Monte Carlo sampling. It overrides the direct light, reflection, refraction and
' diffusion steps of RayTracing so that each averages many sampled rays, each weighted through a
' BRDF or a light shape. Precalc must run before rendering, because it caches the camera focus
' values for depth of field and builds m_DirectLights, the area lights and environment light that
' every shaded point then samples. Sample counts come from per-channel ChannelAttributes_MC
' objects at depth plus one, and sample points come from shifted Hammersley or Halton sequences.
' The precomputed environment map is kept between renders until its input connection changes or it
' raises onChanged.
Imports System.ComponentModel
Imports BELSAZO.Distribution

Namespace Engine.Render

    ''' <summary>
    ''' Settings live in per-channel ChannelAttributes_MC objects and a few flags; Initialize resets
    ''' all of them, and the XML attribute methods at the end save and load the channel values.
    ''' </summary>
    Public Class MonteCarlo
        Inherits RayTracing

#Region "Declarations"

        ''' <summary>
        ''' Declared with the base type but always built as ChannelAttributes_MC; the diffusion
        ''' sampling and XML code DirectCast it, so any replacement object must stay that subtype.
        ''' </summary>
        Protected m_Diffusion As ChannelAttributes
        ''' <summary>
        ''' When True, reflection and refraction take zero samples for rays whose previous ray was
        ''' diffuse, so those channels return the zero colour after a diffuse bounce.
        ''' </summary>
        Protected m_NoCausticByDiffusion As Boolean
        ''' <summary>
        ''' When True and a channel's Intensity is below 1, the sample count is scaled by Intensity
        ''' before sampling; for example 16 samples at 0.3 become CInt(4.8) = 5.
        ''' </summary>
        Protected m_AdjustSampleByIntensity As Boolean

        ''' <summary>
        ''' Chooses how the BRDF samplers draw two-dimensional points and whether a random shift is
        ''' drawn; Initialize sets Hammersley.
        ''' </summary>
        Protected m_Sampling As Sampling

        <Browsable(False)>
        Public Overridable Property PDFTryDirect As Integer = 100

        ''' <summary>
        ''' Mutual illumination.
        ''' </summary>
        <Browsable(False)>
        Public Overridable Property Mutual As Boolean = True

        ''' <summary>
        ''' Holds the depth of field switch read by ScanRaytracing and the sample count read by
        ''' RT_DistributionDOF.
        ''' </summary>
        Protected m_DepthOfField As ChannelAttributes_MC2

        ''' <summary>
        ''' True while m_EnvMap matches the scene environment. It is cleared by onChanged, by a
        ''' changed connection hash, or when the environment is not used as a light, and a False
        ''' value makes GetDirectLights rebuild the map.
        ''' </summary>
        Private m_EnvMapPrecalc As Boolean = False
        ''' <summary>
        ''' Hash of the linked input connection that the cached m_EnvMap was built from; 0 stands
        ''' for no connection.
        ''' </summary>
        Private m_EnvMapConnHashCode As Integer = 0

        ''' <summary>
        ''' Declared WithEvents so that its onChanged event invalidates the cache through
        ''' m_EnvMap_onChanged. GetDirectLights disposes the instance whenever it rebuilds or drops
        ''' it.
        ''' </summary>
        Friend WithEvents m_EnvMap As Instance.Environment
        ''' <summary>
        ''' When True, GetDirectLights builds or reuses the environment map and adds it as a light
        ''' if its intensity is not negligible.
        ''' </summary>
        <Browsable(False)>
        Public Property EnvironmentHowLight As Boolean = True

        ''' <summary>
        ''' Passed negated to RT_GetLightShadow as its last argument for every shadow ray.
        ''' </summary>
        Private m_bTransmissionShadow As Boolean = True

        ''' <summary>
        ''' Copied from the camera in Precalc and read only by Get_DOFSample; both values stay 0
        ''' until Precalc runs.
        ''' </summary>
        Protected m_sFocalDistance As Single = 0
        Protected m_sLensRadius As Single = 0

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Builds the default channel settings through Initialize, the same routine that Clear
        ''' reuses.
        ''' </summary>
        Public Sub New()

            Me.Initialize()

        End Sub

        ''' <summary>
        ''' Replaces every channel object rather than resetting it, so references taken earlier
        ''' through Diffusion or DepthOfField no longer belong to the engine. Reflection, internal
        ''' reflection, refraction, diffusion and shadows are all created as ChannelAttributes_MC,
        ''' which the DirectCast calls elsewhere depend on.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_Reflection = New ChannelAttributes_MC
                Me.m_ReflectionInternal = New ChannelAttributes_MC
                Me.m_Refraction = New ChannelAttributes_MC(3)
                Me.m_Diffusion = New ChannelAttributes_MC
                Me.m_Shadows = New ChannelAttributes_MC(5)

                Me.m_bTransmissionShadow = True
                Me.m_NoCausticByDiffusion = False
                Me.m_AdjustSampleByIntensity = False
                Me.m_Sampling = Sampling.Hammersley
                Me.m_DepthOfField = New ChannelAttributes_MC2
            Catch ex As System.Exception
                ' Any failure is wrapped in the engine's own exception type.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the base reset first, so the Monte Carlo channel objects created by Initialize
        ''' replace whatever the base clear left in the shared channel fields.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Me.Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub


        ''' <summary>
        ''' Set EnvironmentMap
        ''' </summary>
        Friend Property EnvMap() As Instance.Environment
            Get
                Return Me.m_EnvMap
            End Get
            Set(ByVal value As Instance.Environment)
                ' Resets the cache first, so assigning Nothing leaves no map and forces a rebuild
                ' on the next GetDirectLights.
                Me.m_EnvMapConnHashCode = 0
                Me.m_EnvMapPrecalc = False
                Me.m_EnvMap = Nothing
                ' A supplied map is adopted as already precomputed, and its own connection hash is
                ' copied, so GetDirectLights reuses it for as long as the scene's connection hash
                ' still matches.
                If Not value Is Nothing Then
                    Me.m_EnvMap = value
                    Me.m_EnvMapPrecalc = True
                    Me.m_EnvMapConnHashCode = value.m_EnvMapConnHashCode
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Exposes the live diffusion channel object; callers edit its fields in place.
        ''' </summary>
        <Browsable(True)>
        Public Overridable ReadOnly Property Diffusion() As ChannelAttributes
            Get
                Return Me.m_Diffusion
            End Get
        End Property

        <Browsable(True)>
        Public Overridable ReadOnly Property DepthOfField() As ChannelAttributes_MC2
            Get
                Return Me.m_DepthOfField
            End Get
        End Property

        <Browsable(False)>
        Public Overridable Property TransmissionShadow() As Boolean
            Get
                Return Me.m_bTransmissionShadow
            End Get
            Set(ByVal value As Boolean)
                Me.m_bTransmissionShadow = value
            End Set
        End Property


        <Browsable(False)>
        Public Overridable Property NoCausticByDiffusion() As Boolean
            Get
                Return Me.m_NoCausticByDiffusion
            End Get
            Set(ByVal value As Boolean)
                Me.m_NoCausticByDiffusion = value
            End Set
        End Property

        <Browsable(False)>
        Public Overridable Property AdjustSampleByIntensity() As Boolean
            Get
                Return Me.m_AdjustSampleByIntensity
            End Get
            Set(ByVal value As Boolean)
                Me.m_AdjustSampleByIntensity = value
            End Set
        End Property

#Region "Precalc"

        ''' <summary>
        ''' The base precalculation runs first. Then the camera's focal distance and lens radius are
        ''' cached for depth of field, and the direct light list is rebuilt. This must come before
        ''' rendering, since RT_GetDirectLight walks m_DirectLights at every shaded point.
        ''' </summary>
        Public Overrides Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
            MyBase.Precalc(v_RTParameters)

            Me.m_sFocalDistance = v_RTParameters.ViewPort.Camera.FocalDistance
            Me.m_sLensRadius = v_RTParameters.ViewPort.Camera.LensRadius

            Me.m_DirectLights = GetDirectLights(v_RTParameters)
        End Sub

#End Region

#Region "Raytracing"

        ''' <summary>
        ''' Builds the camera ray for image point X, Y and normalizes its direction. With depth of
        ''' field off it traces that single screen ray at depth 0; otherwise RT_DistributionDOF
        ''' averages several lens rays.
        ''' </summary>
        Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As Color.RTColor
            Try

                Dim P As Point3D, D As Point3D

                Call v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, D, P)
                Call D.Normalize()
                Dim objColor As Color.RTColor = Color.RTColor.Null
                If Not Me.m_DepthOfField.Enable Then
                    Dim R As New Ray(P, D, Ray.RayType.Screen)
                    objColor = Me.RayTrace(v_RTParameters, R, 0, Sampler)
                Else
                    objColor = Me.RT_DistributionDOF(v_RTParameters, P, D, Sampler)
                End If
                Return objColor

            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As System.Threading.ThreadInterruptedException
                Throw ex
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function

#Region "DOF"

        ''' <summary>
        ''' Builds a frame around the unit direction v_D, with DPdV taken from W * V normalized and
        ''' DPdU from V * DPdV. It then turns a sample in the unit square into a lens point and a
        ''' ray aimed at the focus point.
        ''' </summary>
        Protected Function Get_DOFSample(ByVal v_D As Point3D, ByVal Sample As PointF2D) As Ray

            Dim V As Point3D = v_D

            Dim W As Point3D
            W.X = 0.0#
            W.Y = 0.0#
            W.Z = 1.0#
            Dim DPdV As Point3D = W * V
            Call DPdV.Normalize()
            Dim DPdU As Point3D = V * DPdV

            Dim focusPoint As Point3D = Nothing
            focusPoint.X = 0
            focusPoint.Y = 0
            ' The focus point lies on the local third axis at the focal distance divided by |D.Z|;
            ' with focal distance 10 and D.Z = -0.5 it sits at 20 units.
            focusPoint.Z = Me.m_sFocalDistance / Math.Abs(v_D.Z)

            Dim pu, pv As Single
            ' Maps each sample coordinate from [0,1] to [-1,1], so 0.25 becomes 0.5 and 0.75
            ' becomes -0.5.
            pu = 1.0# - 2.0# * Sample.X
            pv = 1.0# - 2.0# * Sample.Y

            ' Lens point drawn by GetSampleDisk from pu and pv with radius m_sLensRadius.
            Dim LensU As Point3D = Point3D.GetSampleDisk(pu, pv, False, Me.m_sLensRadius)

            ' The ray origin is the lens point carried into world axes through the frame built
            ' above.
            Dim NewOrigin As Point3D = Point3D.LocalToWorld(LensU, DPdU, DPdV, V)

            ' The direction runs from the lens point to the focus point in local axes and is then
            ' taken to world axes and normalized, so every lens sample aims at the same focus
            ' point.
            Dim ud As Point3D = focusPoint - LensU
            ud = Point3D.LocalToWorld(ud, DPdU, DPdV, V)
            Call ud.Normalize()
            Return New Ray(NewOrigin, ud, Ray.RayType.Screen)


        End Function

        ''' <summary>
        ''' Averages Samples lens rays for one pixel. One random shift per call varies the
        ''' Hammersley pattern between pixels while keeping the points spread evenly within the
        ''' pixel.
        ''' </summary>
        Private Function RT_DistributionDOF(ByVal v_RTParameters As Scene.RT_Parameters, ByVal O As Point3D, ByVal D As Point3D, Optional ByRef Sampler As Sampler = Nothing) As Color.RTColor
            Dim Samples As Integer = Me.m_DepthOfField.Samples

            Dim jitter As Single() = New Single(1) {}

            Dim m_CustomU As Single = modCommons.RandFrom(0.0, 1.0)
            Dim m_CustomV As Single = modCommons.RandFrom(0.0, 1.0)

            Dim objSTColor As Color.RTColor
            Dim objColor As Color.RTColor = Nothing
            For k As Integer = 0 To Samples - 1
                Me.Hammersley2(jitter, k, Samples, m_CustomU, m_CustomV)
                Dim R As Ray = Me.Get_DOFSample(D, New PointF2D(jitter(0), jitter(1)))
                objSTColor = Me.RayTrace(v_RTParameters, R, 0, Sampler)
                objColor += objSTColor
            Next

            ' With zero samples the loop never runs, and the default colour is returned without
            ' dividing.
            If Samples > 0 Then
                Return objColor * (1.0# / Samples)
            Else
                Return objColor
            End If

        End Function

#End Region

#Region "Direct Lighting"

        ''' <summary>
        ''' Separates area lights sampled on a shape from the environment light sampled by
        ''' direction.
        ''' </summary>
        Friend Enum DirectLightType As Integer
            Shape
            Environment
        End Enum

        ''' <summary>
        ''' One entry of m_DirectLights. Shape lights fill all four fields; the environment light
        ''' uses only the instance and the type, leaving material and shape empty.
        ''' </summary>
        Friend Structure DirectLight
            Public objInstance As Instance.BaseInstance
            Public objLightMaterial As Material.ILightMaterial
            Public objShape As Shape.BaseShape
            Public LightType As DirectLightType

            Public Sub New(v_objInstance As Instance.BaseInstance, v_objLightMaterial As Material.ILightMaterial, v_objShape As Shape.BaseShape, v_LightType As DirectLightType)
                objInstance = v_objInstance
                objLightMaterial = v_objLightMaterial
                objShape = v_objShape
                LightType = v_LightType
            End Sub


            Public Sub New(v_objInstance As Instance.BaseInstance, v_LightType As DirectLightType)
                objInstance = v_objInstance
                LightType = v_LightType
            End Sub
        End Structure

        ''' <summary>
        ''' Rebuilt by Precalc through GetDirectLights and read by RT_GetDirectLight for every
        ''' shaded point.
        ''' </summary>
        Friend m_DirectLights As DirectLight()
        Private m_lightDistribution As Distribution.Distribution1D

        ''' <summary>
        ''' Collects each visible, renderable object whose shape can be sampled and whose material
        ''' is an area light. Other objects use the material at an intersection point built from the
        ''' object. The environment map is appended last when enabled and bright enough.
        ''' </summary>
        Friend Function GetDirectLights(v_RTParameters As Scene.RT_Parameters) As DirectLight()
            Dim DLs As New List(Of DirectLight)
            For Each obj As Instance.BaseInstance In v_RTParameters.Scene.Objects
                With obj
                    If .Visible AndAlso .CanRender AndAlso .CanRenderScanline AndAlso Not .Shape Is Nothing AndAlso .Shape.CanSample Then
                        Dim Mat As Material.BaseMaterial = Nothing
                        If TypeOf .Shape Is Shape.Mesh Then
                            Dim M = CType(.Shape, Shape.Mesh)
                            If M.MeshGroups.Count > 0 Then
                                For Each MG As Shape.MeshGroup In M.MeshGroups
                                    Mat = MG.Material
                                    ' Only groups whose material is an area light become lights.
                                    If Mat.isAreaLight Then
                                        'Creo una nuova instanza temporanea per ogni meshroup
                                        Dim NI As New Instance.BaseObject
                                        ' The temporary object copies the source object's
                                        ' attributes and gets a shape wrapping just this group.
                                        ' Shape and material are attached without connections, and
                                        ' the shape is precalculated so it can be sampled like any
                                        ' other instance.
                                        NI.CopyAttributes(obj, True)
                                        Dim NS As New Shape.MeshGroup2Mesh(MG)
                                        NI.SetShapeNoConnection(NS, False)
                                        NI.SetMaterialNoConnection(Mat)
                                        NI.PrecalcShape.Precalc(v_RTParameters)
                                        ' Light and Surface materials both go into the entry as
                                        ' its light material, each cast to its own type.
                                        If TypeOf Mat Is Material.Light Then
                                            DLs.Add(New DirectLight(NI, CType(Mat, Material.Light), NI.Shape, DirectLightType.Shape))
                                        Else
                                            DLs.Add(New DirectLight(NI, CType(Mat, Material.Surface), NI.Shape, DirectLightType.Shape))
                                        End If

                                    End If
                                Next

                                ' Skips the whole-shape material check below for any mesh that has
                                ' groups, even when none of its groups emit.
                                Continue For
                            End If

                        End If
                        ' Non-mesh shapes and meshes without groups take the material at an
                        ' intersection point created from the object; a Nothing material adds no
                        ' light.
                        Mat = .Shape.Material(New IntersectionPoint(obj))
                        If Not Mat Is Nothing AndAlso Mat.isAreaLight Then
                            If TypeOf Mat Is Material.Light Then
                                DLs.Add(New DirectLight(obj, CType(Mat, Material.Light), obj.Shape, DirectLightType.Shape))
                            Else
                                DLs.Add(New DirectLight(obj, CType(Mat, Material.Surface), obj.Shape, DirectLightType.Shape))
                            End If
                        End If

                    End If
                End With
            Next

            ' An environment map marked stale is disposed here, before anything else reads it.
            If Me.m_EnvMapPrecalc = False AndAlso Not Me.m_EnvMap Is Nothing Then
                Me.m_EnvMap.Dispose()
                Me.m_EnvMap = Nothing
            End If
            If EnvironmentHowLight Then


                ' The cache key is the hash of the environment map's linked input connection. A
                ' different hash marks the cache stale and is stored; a missing connection clears
                ' both the hash and the flag.
                If Not v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                    If Me.m_EnvMapConnHashCode <> v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection.GetHashCode Then
                        Me.m_EnvMapPrecalc = False
                        Me.m_EnvMapConnHashCode = v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection.GetHashCode
                    End If
                Else
                    Me.m_EnvMapConnHashCode = 0
                    Me.m_EnvMapPrecalc = False
                End If


                ' On a rebuild, undo pushes are locked between LockPush and UnLockPush, which must
                ' stay paired. The old map is disposed, and PrecalcRaytracing is called with 0
                ' before and 100 after a new Environment is built from the scene's environment
                ' map.
                If Me.m_EnvMapPrecalc = False Then
                    Me.m_EnvMapPrecalc = True

                    Dim LockResult As Integer = Undo.UndoModule.g_UndoManager.LockPush
                    If Not Me.m_EnvMap Is Nothing Then
                        Me.m_EnvMap.Dispose()
                        Me.m_EnvMap = Nothing
                    End If
                    v_RTParameters.Scene.PrecalcRaytracing(0, "EnvironmentMap", -1, False)
                    Me.m_EnvMap = New Instance.Environment(v_RTParameters.Scene.EnvironmentMap, 1024, False)

                    v_RTParameters.Scene.PrecalcRaytracing(100.0, "EnvironmentMap", -1, False)

                    Call Undo.UndoModule.g_UndoManager.UnLockPush(LockResult)
                End If
                ' The environment becomes a light only when its intensity exceeds 1E-9, so a dark
                ' environment adds no sampling work.
                If Me.m_EnvMap.Intensity > 0.000000001F Then DLs.Add(New DirectLight(Me.m_EnvMap, DirectLightType.Environment))
            Else
                ' Disabled environment lighting marks the cache stale, so enabling it again
                ' rebuilds the map.
                Me.m_EnvMapPrecalc = False
            End If
            Return DLs.ToArray
        End Function

        ''' <summary>
        ''' Direct illumination
        ''' </summary>
        Protected Overrides Function RT_GetDirectLight(ByRef r_RenderSession As RenderSession, ByVal objMatSurf As Material.BaseMaterial) As Color.ColorF
            ' Adds the averaged contribution of each light in m_DirectLights without averaging
            ' across lights, so two equal lights give twice the light of one.
            Dim objColor As Color.ColorF = Color.ColorF.Zero
            For Each DL In Me.m_DirectLights
                objColor += Me.RT_DistributionDirect(r_RenderSession, DL)
            Next
            Return objColor
        End Function
        ''' <summary>
        ''' Direct illumination
        ''' </summary>
        Private Function RT_DistributionDirect(ByRef r_RenderSession As RenderSession, ByVal objDirectLight As DirectLight) As Color.ColorF
            ' Estimates one light's direct contribution at the session point. Each sample gives a
            ' point on the light, and a shadow ray tests transmission to it. The surviving
            ' transmission is scaled by the cosine at the light, by the surface BRDF over the
            ' sample PDF, by a fixed factor and by the light colour. The sum is divided by the
            ' number of samples with a positive PDF.
            Dim objColor As Color.ColorF = Nothing
            Dim objInstance As Instance.BaseInstance = objDirectLight.objInstance
            Dim objLightMaterial As Material.ILightMaterial = objDirectLight.objLightMaterial

            'Set how many samples have to be taken...
            Dim Samples As Integer = DirectCast(Me.m_Shadows, ChannelAttributes_MC).GetSamplesNumber(r_RenderSession.Depth + 1)

            ' The clone, given a Direct ray, supplies only the point for shape sampling. Shadow
            ' rays, shading and BRDF evaluation still use the original session, whose L is
            ' overwritten below.
            Dim lRenderSession As RenderSession = r_RenderSession.Clone()
            lRenderSession.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Direct)

            Dim ShapeSamples As Shape.RTSamples = New Shape.RTSamples(Samples)

            Dim jitter As Single() = New Single(1) {}

            Dim m_CustomU As Single
            Dim m_CustomV As Single
            ' The random shift is drawn only in Hammersley mode; in Custom mode it stays 0, and
            ' the Halton points are used unshifted.
            If Me.m_Sampling = Sampling.Hammersley Then
                m_CustomU = modCommons.RandUnit
                m_CustomV = modCommons.RandUnit
            End If

            ' The sample container decides the final count, so the loop uses SampleNumber rather
            ' than the channel's request.
            Samples = ShapeSamples.SampleNumber

            'Put all together!!!
            Dim Sampled As Integer = 0
            Dim sLightColor As Color.ColorF
            Dim TransmissionColor As Color.ColorF
            Dim l_Ld As Point3D
            Dim EnvPDF As Single
            Dim SamplePoint As Point3D
            For s As Integer = 0 To Samples - 1
                ' For an environment sample, Sample_Li returns radiance, direction and PDF. The
                ' direction's axes are remapped as (X, Z, -Y) and passed through the camera's
                ' normal transform. It is then stored with a point 2E+9 units along it, and the
                ' direction itself in the normal slot.
                If objDirectLight.LightType = DirectLightType.Environment Then
                    Dim objEnvMap As Instance.Environment = DirectCast(objInstance, Instance.Environment)
                    Dim RS As PointF2D = New PointF2D(modCommons.RandUnit, modCommons.RandUnit)
                    sLightColor = objEnvMap.Sample_Li(RS, l_Ld, EnvPDF)
                    l_Ld = New Point3D(l_Ld.X, l_Ld.Z, -l_Ld.Y)
                    l_Ld = r_RenderSession.Camera.Get_TransformNormal(l_Ld)
                    ShapeSamples.Samples(s) = New Shape.SampleType(l_Ld * 2.0E+9F, l_Ld, EnvPDF)
                Else

                    ' For a shape sample, Halton values with bases 2 and 3 are shifted by the
                    ' per-call offset, and values above 1 wrap by subtracting 1; a coordinate of
                    ' 0.5 with shift 0.7 becomes 1.2 and wraps to 0.2.
                    jitter(0) = Halton(s, 2, 0)
                    jitter(1) = Halton(s, 3, 0)
                    jitter(0) += m_CustomU
                    If jitter(0) > 1.0# Then jitter(0) -= 1.0#
                    jitter(1) += m_CustomV
                    If jitter(1) > 1.0# Then jitter(1) -= 1.0#

                    Dim ShapePoint, ShapeNormal As Point3D
                    Dim ShapePDF As Single
                    ' The shape is sampled in object space from the shading point mapped by
                    ' Get_OriginPoint. A sample is kept only if its normal faces that point, and
                    ' is then moved to world space; a sample facing away leaves its slot as the
                    ' container created it.
                    Dim ObjOrigin = objInstance.Get_OriginPoint(lRenderSession.P)
                    objInstance.Shape.Sample(ObjOrigin, New PointF2D(jitter(0), jitter(1)), ShapeNormal, ShapePoint, ShapePDF, objInstance, Nothing)
                    Dim ToPoint As Point3D = ObjOrigin - ShapePoint
                    Dim ld As Point3D = ToPoint.NormalizeFun
                    If ShapeNormal.DOT(ld) > 0 Then

                        ShapePoint = objInstance.Get_TransformPoint(ShapePoint)
                        ShapeNormal = objInstance.Get_TransformNormal(ShapeNormal)
                        ShapeSamples.Samples(s) = New Shape.SampleType(ShapePoint, ShapeNormal, ShapePDF)
                    End If

                End If
                SamplePoint = ShapeSamples.Samples(s).Sample
                ' Only slots with a positive PDF count toward Sampled and the final average.
                If ShapeSamples.Samples(s).PDF > 0 Then
                    Sampled += 1

                    Dim R As Ray
                    Dim dLength As Single = 0
                    ' Environment shadow rays start at the shading point along the stored
                    ' direction, with length 2E+9. Shape shadow rays come from GetRayDirectLight,
                    ' which also returns their length through dLength.
                    If objDirectLight.LightType = DirectLightType.Environment Then
                        R = Ray.GetRayByNewDirection(r_RenderSession.P, ShapeSamples.Samples(s).N, Ray.RayType.Direct)
                        dLength = 2.0E+9F
                    Else
                        R = Ray.GetRayDirectLight(r_RenderSession, SamplePoint, dLength, Ray.RayType.Direct)
                    End If

                    Dim S_Ld As Point3D = R.D
                    ' A blocked path yields zero transmission; the sample then adds nothing but
                    ' still counts in Sampled.
                    TransmissionColor = Me.RT_GetLightShadow(r_RenderSession, objInstance, R, dLength, r_RenderSession.Depth + 1, Not Me.m_bTransmissionShadow)
                    If TransmissionColor <> Color.ColorF.Zero Then


                        ' For shape lights, the emitted colour is read from the light map in a new
                        ' session at the light point, with the light's normal, instance and
                        ' material. Environment samples keep the radiance from Sample_Li.
                        If objDirectLight.LightType <> DirectLightType.Environment Then
                            Dim N_RenderSession As RenderSession = New RenderSession(SamplePoint, ShapeSamples.Samples(s).N, r_RenderSession.N, r_RenderSession.V, r_RenderSession.Depth + 1, r_RenderSession.Viewport, r_RenderSession.Camera, r_RenderSession.Scene, objInstance, objLightMaterial, r_RenderSession.Ray, r_RenderSession.Sampler)
                            sLightColor = objLightMaterial.LightMap.Get_Value(N_RenderSession)
                        End If

                        If sLightColor <> Color.ColorF.Zero Then
                            'Apply Lambert law
                            TransmissionColor = TransmissionColor * Math.Abs(ShapeSamples.Samples(s).N.DOT(R.D))
                            ' L is set to the reversed shadow ray direction before the surface
                            ' BRDF is queried, and stays set on the caller's session afterwards.
                            r_RenderSession.L = S_Ld
                            r_RenderSession.L.Invert()

                            Dim sSurfaceBRDF As Color.ColorF, sSurfaceBTDF As Color.ColorF
                            ' The session material must be a Surface for this cast to succeed.
                            DirectCast(r_RenderSession.Material, Material.Surface).Get_SurfaceBRDF(r_RenderSession, sSurfaceBRDF, sSurfaceBTDF)
                            ' For example, a BRDF of 0.5 and a PDF of 2 give 0.25, which is then
                            ' multiplied by the fixed factor 0.31830987 and by the light colour.
                            TransmissionColor *= sSurfaceBRDF / ShapeSamples.Samples(s).PDF
                            TransmissionColor *= 0.31830987F
                            TransmissionColor *= sLightColor
                        Else
                            TransmissionColor = Color.ColorF.Zero
                        End If
                    End If
                    objColor += TransmissionColor
                End If
            Next


            ' Dividing by Sampled means rejected samples lower the count rather than darken the
            ' result; with 8 requested and 6 kept, the sum is divided by 6.
            If Sampled > 0 Then
                Return objColor * (1.0# / Sampled)
            Else
                Return objColor
            End If
        End Function

#End Region

#Region "Reflect"

        ''' <summary>
        ''' Reflection
        ''' </summary>
        Protected Overrides Function RT_GetReflect(ByVal Intensity As Single, ByVal v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, ByVal RRay As Ray, ByVal objMatSurf As Material.Surface) As Color.ColorF
            ' Glossy reflection by BRDF sampling, used only when the specular BRDF can sample;
            ' otherwise the base tracer's own reflection runs.
            If objMatSurf.BRDFS.CanSample = False Then Return MyBase.RT_GetReflect(Intensity, v_RTParameters, r_RenderSession, RRay, objMatSurf)

            'Set how many samples have to be taken...
            Dim Samples As Integer
            ' Rays inside an object use the internal reflection channel's sample count, and other
            ' rays use the outer reflection channel, both at depth plus one.
            If r_RenderSession.Ray.Inside Then
                Samples = DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).GetSamplesNumber(r_RenderSession.Depth + 1)
            Else
                Samples = DirectCast(Me.m_Reflection, ChannelAttributes_MC).GetSamplesNumber(r_RenderSession.Depth + 1)
            End If

            If Intensity < 1.0# And Me.m_AdjustSampleByIntensity Then Samples = CInt(Samples * Intensity)

            ' A sample count of zero skips the loop, and the default colour is returned.
            If RRay.Previous.Type = Ray.RayType.Diffuse And Me.m_NoCausticByDiffusion Then Samples = 0

            Dim objColor As Color.ColorF = Nothing, objSRColor As Color.ColorF

            Dim N_Ray As Ray

            ' Get_BrdfSamples reads N and V from this clone and writes its wo, so the caller's
            ' session keeps its own wo during sampling.
            Dim lRenderSession As RenderSession = r_RenderSession.Clone()
            lRenderSession.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Reflect)

            Dim BrdfSamples As Material.Surface.RTBrdfSamples = New Material.Surface.RTBrdfSamples(Samples, r_RenderSession.N)

            'Try to get some samples
            Me.Get_BrdfSamples(lRenderSession, objMatSurf.BRDFS, BrdfSamples)

            'Put all togheter!!!

            Dim Sampled As Integer = 0

            Dim ReflPoint As Point3D
            For s As Integer = 0 To Samples - 1
                ReflPoint = BrdfSamples.Samples(s).Sample

                ' After Get_BrdfSamples, each slot's PDF field holds the sample weight, BRDF times
                ' cosine over PDF, and Sample holds the world direction; a weight of zero marks a
                ' rejected sample.
                If BrdfSamples.Samples(s).PDF > 0 Then
                    Sampled += 1

                    ' The reflected ray starts from the caller's session, not the clone.
                    N_Ray = Ray.GetRayByNewDirection(r_RenderSession, ReflPoint, Ray.RayType.Reflect)

                    Dim CheckedNRay As IntersectionPoint = r_RenderSession.Scene.CheckIntersection(N_Ray)
                    ' When the ray hits geometry, or the reflect map has no linked input, the
                    ' traced colour times the map intensity is used. Only a miss with a linked map
                    ' reads the map instead, at the direction reflected about the normal.
                    If Not CheckedNRay.Instance Is Nothing Or objMatSurf.ReflectMap.InConnectionLinked Is Nothing Then
                        objSRColor = Me.RayTrace(v_RTParameters, N_Ray, r_RenderSession.Depth + 1, CheckedNRay, r_RenderSession.Sampler).ToColorF * objMatSurf.ReflectMap.Intensity

                    Else
                        Dim N_RenderSession As RenderSession = r_RenderSession.Clone
                        N_RenderSession.P = Point3D.GetVectorReflected(N_Ray.D, r_RenderSession.N)
                        N_RenderSession.V = N_Ray.D
                        objSRColor = objMatSurf.ReflectMap.Get_Value(N_RenderSession)
                    End If
                    objColor += objSRColor * BrdfSamples.Samples(s).PDF
                End If
            Next

            ' Dividing by the requested count rather than Sampled makes rejected samples count as
            ' zero; 4 requested and 3 kept give the sum of the 3 over 4.
            If Samples > 0 Then
                Return objColor * (1.0# / Samples)
            Else
                Return objColor
            End If
        End Function

#End Region

#Region "Refraction"

        ''' <summary>
        ''' Refraction
        ''' </summary>
        Protected Overrides Function RT_GetRefraction(ByVal Intensity As Single, ByVal v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, ByVal TRay As Ray, ByVal objMatSurf As Material.Surface) As Color.RTColor
            ' Sampled refraction runs only when the specular BRDF can sample and the ray is
            ' outside; otherwise the base refraction runs. The directions themselves come from the
            ' BTDF.
            If objMatSurf.BRDFS.CanSample = False Or r_RenderSession.Ray.Inside Then Return MyBase.RT_GetRefraction(Intensity, v_RTParameters, r_RenderSession, TRay, objMatSurf)

            'Set how many samples have to be taken...
            Dim Samples As Integer = DirectCast(Me.m_Refraction, ChannelAttributes_MC).GetSamplesNumber(r_RenderSession.Depth + 1)

            If Intensity < 1.0# And Me.m_AdjustSampleByIntensity Then Samples = CInt(Samples * Intensity)

            If TRay.Previous.Type = Ray.RayType.Diffuse And Me.m_NoCausticByDiffusion Then Samples = 0

            Dim objColor As Color.RTColor = Nothing, objSRColor As Color.RTColor

            Dim N_Ray As Ray

            Dim lRenderSession As RenderSession = r_RenderSession.Clone()
            ' For an outside ray, the local view and normal are both set to the reversed
            ' transmitted direction, so the BTDF sampling frame is centred on the refracted ray
            ' rather than on the surface normal.
            If lRenderSession.Ray.Inside = False Then
                lRenderSession.V = -TRay.D
                lRenderSession.N = -TRay.D
            End If
            lRenderSession.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Refraction)

            ' Built around the local normal set just above.
            Dim BrdfSamples As New Material.Surface.RTBrdfSamples(Samples, lRenderSession.N)

            'Try to get some samples
            Me.Get_BrdfSamples(lRenderSession, objMatSurf.BTDF, BrdfSamples)

            'Put all together!!!
            Dim Sampled As Integer = 0

            Dim RefrPoint As Point3D
            For s As Integer = 0 To Samples - 1
                RefrPoint = BrdfSamples.Samples(s).Sample

                If BrdfSamples.Samples(s).PDF > 0 Then
                    Sampled += 1

                    N_Ray = Ray.GetRayByNewDirection(lRenderSession, RefrPoint, Ray.RayType.Refraction)
                    Dim CheckedNRay As IntersectionPoint = lRenderSession.Scene.CheckIntersection(N_Ray)


                    ' The traced colour is weighted directly, with no map lookup on a miss and no
                    ' intensity factor, unlike reflection.
                    objSRColor = Me.RayTrace(v_RTParameters, N_Ray, lRenderSession.Depth + 1, CheckedNRay, r_RenderSession.Sampler)
                    objColor += objSRColor * BrdfSamples.Samples(s).PDF

                End If
            Next

            ' Normalized by the requested count, as in reflection.
            If Samples > 0 Then
                Return objColor * (1.0# / Samples)
            Else
                Return objColor
            End If
        End Function

#End Region

#Region "Diffusion"

        ''' <summary>
        ''' Diffusion
        ''' </summary>
        Protected Overrides Function RT_GetDiffusion(ByVal Intensity As Single, ByVal v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, ByVal DRay As Ray, ByVal objMatSurf As Material.Surface) As Color.ColorF
            ' Indirect diffuse light by sampling the diffuse BRDF, used when it can sample.
            ' NoCausticByDiffusion is not checked here; it affects only reflection and refraction.
            If Not objMatSurf.BRDFD.CanSample Then Return MyBase.RT_GetDiffusion(Intensity, v_RTParameters, r_RenderSession, DRay, objMatSurf)

            'Set how many samples have to be taken...
            Dim Samples As Integer = DirectCast(Me.m_Diffusion, ChannelAttributes_MC).GetSamplesNumber(r_RenderSession.Depth + 1)

            If Intensity < 1.0# And Me.m_AdjustSampleByIntensity Then Samples = CInt(Samples * Intensity)

            Dim objColor As Color.ColorF = Nothing, objSRColor As Color.ColorF

            Dim N_Ray As Ray

            ' The local session starts at the diffuse ray's origin, looks back along the ray and
            ' carries a Diffuse ray type; Get_BrdfDSamples reads it.
            Dim lRenderSession As RenderSession = r_RenderSession.Clone()
            lRenderSession.P = DRay.O
            lRenderSession.V = -DRay.D
            lRenderSession.Ray = New Ray(Point3D.Zero, Point3D.Zero, Ray.RayType.Diffuse)

            Dim BrdfSamples As New Material.Surface.RTBrdfSamples(Samples, lRenderSession.N)

            'Try to get some samples
            Me.Get_BrdfDSamples(lRenderSession, objMatSurf.BRDFD, BrdfSamples)

            'Put all together!!!

            Dim Sampled As Integer = 0

            Dim DiffPoint As Point3D
            For s As Integer = 0 To Samples - 1
                DiffPoint = BrdfSamples.Samples(s).Sample
                If BrdfSamples.Samples(s).PDF > 0 Then
                    Sampled += 1
                    N_Ray = Ray.GetRayByNewDirection(lRenderSession, DiffPoint, Ray.RayType.Diffuse)
                    Dim CheckedNRay As IntersectionPoint = lRenderSession.Scene.CheckIntersection(N_Ray)
                    ' A hit, or an ambient map with no linked input, traces the ray and scales by
                    ' the ambient map intensity. A miss with a linked ambient map reads that map
                    ' at the ray point and direction.
                    If Not CheckedNRay.Instance Is Nothing Or objMatSurf.AmbientMap.InConnectionLinked Is Nothing Then
                        objSRColor = Me.RayTrace(v_RTParameters, N_Ray, lRenderSession.Depth + 1, CheckedNRay, r_RenderSession.Sampler).ToColorF * objMatSurf.AmbientMap.Intensity
                        ' With Mutual on and a hit, the colour is further scaled by the average
                        ' diffuse BRDF of the hit surface. It is evaluated with the caller's N, V
                        ' and L set to the hit normal and ray direction and restored straight
                        ' after. Materials that are not Surface skip this scaling.
                        If Me.Mutual AndAlso Not CheckedNRay.Instance Is Nothing Then
                            Dim objAdjustMatScene As Material.Surface = TryCast(CheckedNRay.Shape.Material(CheckedNRay), Material.Surface)
                            If Not objAdjustMatScene Is Nothing Then
                                Dim tmpN As Point3D = r_RenderSession.N
                                r_RenderSession.N = CheckedNRay.N
                                r_RenderSession.N.Normalize()
                                Dim tmpV As Point3D = r_RenderSession.V
                                r_RenderSession.V = N_Ray.D
                                Dim tmpL As Point3D = r_RenderSession.L
                                r_RenderSession.L = N_Ray.D
                                Dim sRef As Single = objAdjustMatScene.BRDFD.BRDFS(r_RenderSession).Average
                                r_RenderSession.V = tmpV
                                r_RenderSession.L = tmpL
                                r_RenderSession.N = tmpN
                                objSRColor *= sRef
                            End If
                        End If
                    Else
                        Dim N_RenderSession As RenderSession = lRenderSession.Clone
                        N_RenderSession.P = N_Ray.P
                        N_RenderSession.V = N_Ray.D
                        objSRColor = objMatSurf.AmbientMap.Get_Value(N_RenderSession)
                    End If

                    objColor += objSRColor * BrdfSamples.Samples(s).PDF
                Else

                    objColor = objColor
                End If
            Next


            ' Normalized by the requested count, like the other channels.
            If Samples > 0 Then
                Return objColor * (1.0# / Samples)
            Else
                Return objColor
            End If
        End Function

#End Region

#Region "Samples"

        ''' <summary>
        ''' Hammersley uses Hammersley2 points with a random shift per call; Custom asks
        ''' CustomRandom for each coordinate.
        ''' </summary>
        Protected Enum Sampling As Integer
            Hammersley
            Custom
        End Enum

        ''' <summary>
        ''' Fills ShapeSamples with points on the light's shape as seen from Origin. It uses the
        ''' same shifted Halton pattern and facing test as the shape branch of
        ''' RT_DistributionDirect, and leaves rejected slots untouched.
        ''' </summary>
        Protected Overridable Sub Get_DirectLightSamples(ByRef r_RenderSession As RenderSession, Origin As Point3D, ByVal objLightInstance As Instance.BaseInstance, ByRef ShapeSamples As Shape.RTSamples)

            'Put all together!!!
            Dim jitter As Single() = New Single(1) {}

            Dim m_CustomU As Single
            Dim m_CustomV As Single
            If Me.m_Sampling = Sampling.Hammersley Then
                m_CustomU = modCommons.RandUnit
                m_CustomV = modCommons.RandUnit
            End If

            Dim Samples As Integer = ShapeSamples.SampleNumber
            ' Origin is mapped once by the light instance before the loop, and sampling happens in
            ' that object space; kept points and normals go back to world space.
            Dim LightOrigin = objLightInstance.Get_OriginPoint(Origin)
            For s As Integer = 0 To Samples - 1

                jitter(0) = Halton(s, 2, 0)
                jitter(1) = Halton(s, 3, 0)
                jitter(0) += m_CustomU
                If jitter(0) > 1.0# Then jitter(0) -= 1.0#
                jitter(1) += m_CustomV
                If jitter(1) > 1.0# Then jitter(1) -= 1.0#

                Dim ShapePoint, ShapeNormal As Point3D
                Dim ShapePDF As Single
                objLightInstance.Shape.Sample(LightOrigin, New PointF2D(jitter(0), jitter(1)), ShapeNormal, ShapePoint, ShapePDF, objLightInstance, Nothing)
                Dim ToPoint As Point3D = LightOrigin - ShapePoint
                Dim ld As Point3D = ToPoint.NormalizeFun
                If ShapeNormal.DOT(ld) > 0 Then
                    ShapePoint = objLightInstance.Get_TransformPoint(ShapePoint)
                    ShapeNormal = objLightInstance.Get_TransformNormal(ShapeNormal)
                    ShapeSamples.Samples(s) = New Shape.SampleType(ShapePoint, ShapeNormal, ShapePDF)
                End If
            Next


        End Sub

        ''' <summary>
        ''' Fills BrdfSamples with world directions from the BRDF and replaces each PDF with the
        ''' weight the callers multiply by: the BRDF average for that direction times |cos| with the
        ''' normal, divided by the PDF. For example, an average of 0.4, a cosine of 0.5 and a PDF of
        ''' 0.8 give 0.25. Slots with a PDF of zero or less are set to exactly zero.
        ''' </summary>
        Protected Overridable Sub Get_BrdfSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.iBRDFS, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

            'Put all together!!!
            Dim jitter As Single() = New Single(1) {}

            Dim m_CustomU As Single
            Dim m_CustomV As Single
            If Me.m_Sampling = Sampling.Hammersley Then
                m_CustomU = modCommons.RandUnit
                m_CustomV = modCommons.RandUnit
            End If

            ' x is the normal and KDir comes from the BRDF; YDir = x * KDir completes the local
            ' frame. The view vector, in that frame, is stored in r_RenderSession.wo before any
            ' BRDFSSample call and stays set afterwards.
            Dim x As Point3D = r_RenderSession.N
            Dim v = r_RenderSession.V

            Dim Samples As Integer = BrdfSamples.SampleNumber

            Dim Sample1 As Point3D
            Dim KDir As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim YDir As Point3D = x * KDir

            r_RenderSession.wo = Point3D.WorldToLocal(v, KDir, YDir, x)

            For s As Integer = 0 To Samples - 1
                ' Hammersley mode uses point s of Samples with the shift drawn above; Custom mode
                ' takes two CustomRandom values per sample.
                If Me.m_Sampling = Sampling.Hammersley Then
                    Hammersley2(jitter, s, Samples, m_CustomU, m_CustomV)
                Else
                    jitter(0) = CustomRandom(r_RenderSession)
                    jitter(1) = CustomRandom(r_RenderSession)
                End If
                ' Sample1 only carries the two coordinates into the PointF2D.
                Sample1.Y = jitter(0)
                Sample1.Z = jitter(1)

                BrdfSamples.Samples(s) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Sample1.Y, Sample1.Z))

                With BrdfSamples.Samples(s)
                    If .PDF > 0 Then

                        ' The sampled direction is moved from the local frame to world axes before
                        ' the cosine is taken.
                        .Sample = Point3D.LocalToWorld(.Sample, KDir, YDir, x)
                        Dim cosi As Single = x.DOT(.Sample)
                        'Apply Lambert law
                        Dim tmpV As Point3D = r_RenderSession.V
                        ' V and L are set for the BRDF query and restored immediately, so only wo
                        ' is left changed on the session.
                        r_RenderSession.V = v
                        Dim tmpL As Point3D = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1
                        Dim sRef As Single = v_BRDFS.BRDFS(r_RenderSession).Average
                        r_RenderSession.V = tmpV
                        r_RenderSession.L = tmpL
                        .PDF = sRef * Math.Abs(cosi) / .PDF
                    Else
                        .PDF = 0
                    End If
                End With
            Next

        End Sub

        ''' <summary>
        ''' Diffuse counterpart of Get_BrdfSamples. The frame's view is the reversed session V, each
        ''' world direction is negated, and the weight is the BRDF average divided by |cos| without
        ''' the PDF; an average of 0.3 and a cosine of 0.6 give 0.5.
        ''' </summary>
        Protected Overridable Sub Get_BrdfDSamples(ByRef r_RenderSession As RenderSession, ByVal v_BRDFS As BRDF.BaseBRDFD, ByRef BrdfSamples As Material.Surface.RTBrdfSamples)

            Dim jitter As Single() = New Single(1) {}

            Dim m_CustomU As Single
            Dim m_CustomV As Single
            If Me.m_Sampling = Sampling.Hammersley Then
                m_CustomU = modCommons.RandUnit
                m_CustomV = modCommons.RandUnit
            End If

            Dim x As Point3D = r_RenderSession.N
            Dim v As Point3D = -r_RenderSession.V
            ' Captured before the loop: the session ray's direction, used as V for every BRDF
            ' query below.
            Dim vo As Point3D = r_RenderSession.Ray.D

            Dim Samples As Integer = BrdfSamples.SampleNumber

            Dim Sample1 As Point3D
            Dim KDir As Point3D = v_BRDFS.GetXDir(r_RenderSession)
            Dim YDir As Point3D = x * KDir

            r_RenderSession.wo = Point3D.WorldToLocal(v, KDir, YDir, x)

            For s As Integer = 0 To Samples - 1
                If Me.m_Sampling = Sampling.Hammersley Then
                    Hammersley2(jitter, s, Samples, m_CustomU, m_CustomV)
                Else
                    jitter(0) = CustomRandom(r_RenderSession)
                    jitter(1) = CustomRandom(r_RenderSession)
                End If
                Sample1.Y = jitter(0)
                Sample1.Z = jitter(1)

                BrdfSamples.Samples(s) = v_BRDFS.BRDFSSample(r_RenderSession, New PointF2D(Sample1.Y, Sample1.Z))

                With BrdfSamples.Samples(s)
                    If .PDF > 0 Then

                        .Sample = Point3D.LocalToWorld(.Sample, KDir, YDir, x)
                        .Sample = -.Sample
                        Dim cosi As Single = x.DOT(.Sample)
                        'Apply Lambert law
                        Dim tmpV As Point3D = r_RenderSession.V
                        r_RenderSession.V = vo
                        Dim tmpL As Point3D = r_RenderSession.L
                        r_RenderSession.L = .Sample * -1
                        Dim sRef As Single = v_BRDFS.BRDFS(r_RenderSession).Average
                        r_RenderSession.V = tmpV
                        r_RenderSession.L = tmpL
                        .PDF = sRef / Math.Abs(cosi)
                    Else
                        .PDF = 0
                    End If
                End With
            Next

        End Sub

        ''' <summary>
        ''' U is the base-2 radical inverse of I, its binary digits mirrored after the point, and V
        ''' is (I + 0.5) / N. For I = 5 (binary 101), U = 0.5 + 0.125 = 0.625, and with N = 8, V =
        ''' 5.5 / 8 = 0.6875; I = 0 gives U = 0.
        ''' </summary>
        Private Sub Hammersley2Distrib(ByVal I As Integer, ByVal N As Integer, ByRef U As Single, ByRef V As Single)
            U = 0.0#
            Dim inc As Single = 1 / 2.0#
            Dim idx As Integer = I
            Do While idx <> 0
                If (idx Mod 2) = 1 Then U += inc
                inc *= (1 / 2.0#)
                idx \= 2
            Loop
            ' The loops calling this run only while N is positive, so N is never 0 here.
            V = CSng((I + 1 / 2.0#) / N)
        End Sub
        ''' <summary>
        ''' Writes the point into the caller's jitter array in place, then shifts both coordinates
        ''' by the offsets and wraps values above 1 by subtracting 1, so 0.6875 with shift 0.5
        ''' becomes 0.1875. The offsets must lie in [0,1] for a single subtraction to bring the
        ''' value back into range.
        ''' </summary>
        Private Sub Hammersley2(ByVal jitter As Single(), ByVal S As Integer, ByVal samples As Integer, ByVal sShiftX As Single, ByVal sShiftY As Single)
            Hammersley2Distrib(S, samples, jitter(0), jitter(1))
            jitter(0) += sShiftX
            If jitter(0) > 1.0# Then jitter(0) -= 1.0#
            jitter(1) += sShiftY
            If jitter(1) > 1.0# Then jitter(1) -= 1.0#
        End Sub
        ''' <summary>
        ''' Hook used for each coordinate in Custom sampling mode; the default returns RandUnit, and
        ''' overrides may use the session.
        ''' </summary>
        Protected Overridable Function CustomRandom(ByRef r_RenderSession As RenderSession) As Single
            Return modCommons.RandUnit
        End Function
#End Region


        ''' <summary>
        ''' Marks the cached environment stale, so the next GetDirectLights disposes and rebuilds
        ''' it.
        ''' </summary>
        Private Sub m_EnvMap_onChanged() Handles m_EnvMap.onChanged
            Me.m_EnvMapPrecalc = False
        End Sub


#End Region

#Region " XML Functions "

        ''' <summary>
        ''' Registers the schemas for this engine's XML, newest first: version 1.3 with its inner
        ''' schemas from the resource manager, then 1.2, 1.1 and 1.0 with no resource manager. Each
        ''' entry lists the base types' inner schemas at the versions paired with that engine
        ''' version.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim Schema As XML.SchemaType
            Schema = New XML.SchemaType(GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name, "Schemas/" & GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name & ".v1.3.xsd", Resources.Schemas.ResourceManager, 1.3, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2, ""))
            Schemas.Add(Schema)

            Schema = New XML.SchemaType(GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name, "Schemas/" & GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name & ".v1.2.xsd", Nothing, 1.2, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(Schema)

            Schema = New XML.SchemaType(GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name, "Schemas/" & GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name & ".v1.1.xsd", Nothing, 1.1, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(Schema)

            Schema = New XML.SchemaType(GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name, "Schemas/" & GetType(MonteCarlo).Namespace & "." & GetType(MonteCarlo).Name & ".v1.0.xsd", Nothing, 1, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)
        End Sub

        ''' <summary>
        ''' After the base attributes, writes minimum samples, maximum samples and bounce quality
        ''' for the reflection, refraction, internal reflection, diffusion and shadow channels, plus
        ''' the diffusion maximum depth. Bounce quality uses the English culture, so the decimal
        ''' separator is the same on every machine and ReadAttributes parses it back with that
        ''' culture.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New XML.Attribute("reflection_minsamples", DirectCast(Me.m_Reflection, ChannelAttributes_MC).MinSamples.ToString))
            Attributes.Add(New XML.Attribute("reflection_maxsamples", DirectCast(Me.m_Reflection, ChannelAttributes_MC).MaxSamples.ToString))
            Attributes.Add(New XML.Attribute("reflection_bouncequality", DirectCast(Me.m_Reflection, ChannelAttributes_MC).BounceQuality.ToString(File.FileManager.EngCultureInfo)))

            Attributes.Add(New XML.Attribute("refraction_minsamples", DirectCast(Me.m_Refraction, ChannelAttributes_MC).MinSamples.ToString))
            Attributes.Add(New XML.Attribute("refraction_maxsamples", DirectCast(Me.m_Refraction, ChannelAttributes_MC).MaxSamples.ToString))
            Attributes.Add(New XML.Attribute("refraction_bouncequality", DirectCast(Me.m_Refraction, ChannelAttributes_MC).BounceQuality.ToString(File.FileManager.EngCultureInfo)))


            Attributes.Add(New XML.Attribute("reflectioninternal_minsamples", DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).MinSamples.ToString))
            Attributes.Add(New XML.Attribute("reflectioninternal_maxsamples", DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).MaxSamples.ToString))
            Attributes.Add(New XML.Attribute("reflectioninternal_bouncequality", DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).BounceQuality.ToString(File.FileManager.EngCultureInfo)))

            Attributes.Add(New XML.Attribute("diffusion_maxdepth", DirectCast(Me.m_Diffusion, ChannelAttributes_MC).MaxDepth.ToString))
            Attributes.Add(New XML.Attribute("diffusion_minsamples", DirectCast(Me.m_Diffusion, ChannelAttributes_MC).MinSamples.ToString))
            Attributes.Add(New XML.Attribute("diffusion_maxsamples", DirectCast(Me.m_Diffusion, ChannelAttributes_MC).MaxSamples.ToString))
            Attributes.Add(New XML.Attribute("diffusion_bouncequality", DirectCast(Me.m_Diffusion, ChannelAttributes_MC).BounceQuality.ToString(File.FileManager.EngCultureInfo)))

            Attributes.Add(New XML.Attribute("shadows_minsamples", DirectCast(Me.m_Shadows, ChannelAttributes_MC).MinSamples.ToString))
            Attributes.Add(New XML.Attribute("shadows_maxsamples", DirectCast(Me.m_Shadows, ChannelAttributes_MC).MaxSamples.ToString))
            Attributes.Add(New XML.Attribute("shadows_bouncequality", DirectCast(Me.m_Shadows, ChannelAttributes_MC).BounceQuality.ToString(File.FileManager.EngCultureInfo)))


        End Sub

        ''' <summary>
        ''' Reads each value only when Attributes.Contains returns False for its name, and keeps the
        ''' current value when Read gives Nothing. Integer.Parse and Single.Parse throw on malformed
        ''' text. The base attributes are read last.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim strValue As String
            If Not Attributes.Contains("reflection_minsamples") Then
                strValue = Attributes.Read("reflection_minsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Reflection, ChannelAttributes_MC).MinSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("reflection_maxsamples") Then
                strValue = Attributes.Read("reflection_maxsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Reflection, ChannelAttributes_MC).MaxSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("reflection_bouncequality") Then
                strValue = Attributes.Read("reflection_bouncequality", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Reflection, ChannelAttributes_MC).BounceQuality = Single.Parse(strValue, File.FileManager.EngCultureInfo)
            End If


            If Not Attributes.Contains("refraction_minsamples") Then
                strValue = Attributes.Read("refraction_minsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Refraction, ChannelAttributes_MC).MinSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("refraction_maxsamples") Then
                strValue = Attributes.Read("refraction_maxsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Refraction, ChannelAttributes_MC).MaxSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("refraction_bouncequality") Then
                strValue = Attributes.Read("refraction_bouncequality", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Refraction, ChannelAttributes_MC).BounceQuality = Single.Parse(strValue, File.FileManager.EngCultureInfo)
            End If


            If Not Attributes.Contains("reflectioninternal_minsamples") Then
                strValue = Attributes.Read("reflectioninternal_minsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).MinSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("reflectioninternal_maxsamples") Then
                strValue = Attributes.Read("reflectioninternal_maxsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).MaxSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("reflectioninternal_bouncequality") Then
                strValue = Attributes.Read("reflectioninternal_bouncequality", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_ReflectionInternal, ChannelAttributes_MC).BounceQuality = Single.Parse(strValue, File.FileManager.EngCultureInfo)
            End If

            ' Diffusion depth is set through the base channel type, and the other values through
            ' the Monte Carlo subtype.
            If Not Attributes.Contains("diffusion_maxdepth") Then
                strValue = Attributes.Read("diffusion_maxdepth", False)
                If Not strValue Is Nothing Then Me.m_Diffusion.MaxDepth = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("diffusion_minsamples") Then
                strValue = Attributes.Read("diffusion_minsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Diffusion, ChannelAttributes_MC).MinSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("diffusion_maxsamples") Then
                strValue = Attributes.Read("diffusion_maxsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Diffusion, ChannelAttributes_MC).MaxSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("diffusion_bouncequality") Then
                strValue = Attributes.Read("diffusion_bouncequality", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Diffusion, ChannelAttributes_MC).BounceQuality = Single.Parse(strValue, File.FileManager.EngCultureInfo)
            End If

            If Not Attributes.Contains("shadows_minsamples") Then
                strValue = Attributes.Read("shadows_minsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Shadows, ChannelAttributes_MC).MinSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("shadows_maxsamples") Then
                strValue = Attributes.Read("shadows_maxsamples", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Shadows, ChannelAttributes_MC).MaxSamples = Integer.Parse(strValue)
            End If
            If Not Attributes.Contains("shadows_bouncequality") Then
                strValue = Attributes.Read("shadows_bouncequality", False)
                If Not strValue Is Nothing Then DirectCast(Me.m_Shadows, ChannelAttributes_MC).BounceQuality = Single.Parse(strValue, File.FileManager.EngCultureInfo)
            End If


            MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

    End Class

End Namespace
