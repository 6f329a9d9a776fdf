' Defines a recursive ray-tracing render engine and the per-channel depth settings it uses. Camera
' rays built in ScanRaytracing enter RayTrace, which finds the hit, fills a fresh RenderSession
' and hands off to the material; GetSampleColor then casts shadow rays and recursive refraction
' and reflection rays back into RayTrace, each one level deeper, until a channel's MaxDepth is
' reached. RenderSample drives the antialiasing engine per pixel and averages the weighted sample
' colours. A red channel of -1 coming back from a sub-call is passed straight up as an all -1
' colour instead of being shaded.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Design
Imports BELSAZO.Color
Imports BELSAZO.Material
Imports BELSAZO.Instance


Namespace Engine.Render
Public Class RayTracing
    Inherits BaseRenderEngine

    ''' <summary>
    ''' Depth limit for reflection rays cast from the outer side of a surface; compared against
    ''' RenderSession.Depth in GetSampleColor.
    ''' </summary>
    Protected m_Reflection As ChannelAttributes
    ''' <summary>
    ''' Depth limit used instead of m_Reflection when the hit point was found to be inside a partly
    ''' transparent surface.
    ''' </summary>
    Protected m_ReflectionInternal As ChannelAttributes
    ''' <summary>
    ''' Depth limit for refraction rays; Initialize sets it to 3.
    ''' </summary>
    Protected m_Refraction As ChannelAttributes
    ''' <summary>
    ''' For Surface materials, MaxDepth 0 disables shadow rays, and it also caps how many
    ''' transparent occluders RT_GetLightShadow will pass through. Initialize sets it to 5.
    ''' </summary>
    Protected m_Shadows As ChannelAttributes
    ''' <summary>
    ''' When False, GetSampleColor skips the material's direct light step for Surface materials.
    ''' </summary>
    Protected m_CanRenderLightScanline As Boolean

    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Creates new ChannelAttributes objects each time, so anything still holding an object taken
    ''' earlier from Reflection, Refraction and the rest no longer affects this engine after Clear.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_CanRenderLightScanline = True

            m_Reflection = New ChannelAttributes
            m_ReflectionInternal = New ChannelAttributes
            m_Refraction = New ChannelAttributes
            m_Refraction.MaxDepth = 3

            m_Shadows = New ChannelAttributes
            m_Shadows.MaxDepth = 5
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the base engine first and then restores this engine's own defaults: depths 2, 2, 3
    ''' and 5, with light scanline on.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    <Browsable(False)>
    Public Overridable Property CanRenderLightScanline() As Boolean
        Get
            CanRenderLightScanline = m_CanRenderLightScanline
        End Get
        Set(value As Boolean)
            m_CanRenderLightScanline = value
        End Set
    End Property

    <Browsable(True)>
    Public Overridable ReadOnly Property Reflection() As ChannelAttributes
        Get
            Reflection = m_Reflection
        End Get
    End Property

    <Browsable(True)>
    Public Overridable ReadOnly Property ReflectionInternal() As ChannelAttributes
        Get
            ReflectionInternal = m_ReflectionInternal
        End Get
    End Property

    <Browsable(True)>
    Public Overridable ReadOnly Property Refraction() As ChannelAttributes
        Get
            Refraction = m_Refraction
        End Get
    End Property

    <Browsable(True)>
    Public Overridable ReadOnly Property [Shadows]() As ChannelAttributes
        Get
            [Shadows] = m_Shadows
        End Get
    End Property

    ''' <summary>
    ''' Shades one hit. Surface materials go through bump, inside test, shadows, direct lights,
    ''' diffuse, refraction, reflection and emission; any other material only gets shadows, lights
    ''' and its ColorMap. The parts are returned separately in the RTColor, together with coverage
    ''' and alpha.
    ''' </summary>
    Public Overrides Function GetSampleColor(ByVal PreviousRay As Ray, ByVal v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, v_Material As BaseMaterial) As Color.RTColor
        Dim FinalDiffuse As Color.ColorF = ColorF.Zero
        Dim FinalSpecular As Color.ColorF = ColorF.Zero
        Dim FinalEmission As Color.ColorF = ColorF.Zero
        Dim FinalTransparency As Color.ColorF = ColorF.Zero

        Dim FinalCoverage As Color.ColorF = ColorF.One
        Dim FinalAlpha As Single = 1

        Dim AsSurface As Material.Surface = Nothing
        ' AsSurface stays Nothing for non-Surface materials, which selects the simpler Else branch
        ' below.
        If TypeOf v_Material Is Material.Surface Then AsSurface = DirectCast(v_Material, Material.Surface)

        If AsSurface IsNot Nothing Then

            'Normal Pertubation
            Dim bump As BELSAZO.Map.Bump = AsSurface.BumpMap
            ' The bump vector is added to the shading normal and renormalised. NOld was captured
            ' in RayTrace before this, so it keeps the unperturbed normal.
            If bump.Intensity > 0 AndAlso bump.InConnectionLinked IsNot Nothing Then
                Dim Bump_Vector As Point3D = bump.Get_Value(r_RenderSession)
                r_RenderSession.N += Bump_Vector
                r_RenderSession.N.Normalize()
            End If
            bump = Nothing

            'Inside/Outside
            Dim bInside As Boolean = False
            ' The inside test is only run for materials whose opacity intensity is below 1. Fully
            ' opaque surfaces always count as outside.
            If v_Material.OpacityMap.Intensity < 1 Then
                If r_RenderSession.N.DOT(r_RenderSession.Ray.D) > 0 Then
                    bInside = False
                Else
                    ' When the normal faces against the ray, the side is decided by Pair of the
                    ' hit's intersection count.
                    bInside = Not Pair(r_RenderSession.Intersections)
                End If
                r_RenderSession.Ray.Inside = bInside
                ' While inside, the normal is flipped so diffuse and lighting see it facing the
                ' ray; it is flipped back after the diffuse step.
                If bInside Then r_RenderSession.N.Invert()
            End If

            'Calc Shadow
            If m_Shadows.MaxDepth > 0 Then
                ' Sets a shadow colour on every light, which Get_SurfaceLights reads next. With
                ' MaxDepth 0, ResetShadow marks every light as unshadowed instead.
                Get_GetShadow(r_RenderSession, arLights)
            Else
                ResetShadow(arLights)
            End If

            'Calc Lights-Scanline
            If m_CanRenderLightScanline Then
                ' Get_SurfaceLights adds into FinalDiffuse and FinalSpecular, which start at zero.
                v_Material.Get_SurfaceLights(r_RenderSession, arLights, FinalDiffuse, FinalSpecular)
            End If

            Dim Tcolormap As Color.ColorF = ColorF.Null
            Dim Scolormap As Color.ColorF = ColorF.Null
            Dim ETcolormap As Color.ColorF = ColorF.Null
            ' Filled by GetBRDFsCoefficients. ETcolormap receives the ColorMap value and Scolormap
            ' the SpecularColorMap value, which act as filters on diffuse and specular below.
            Dim CoeffD, CoeffS As Single
            Dim CoeffT As Single
            Dim CoeffDonColorMap As Boolean
            Dim CoeffSonColorMap As Boolean
            Dim CoeffTonColorMap As Boolean

            'Get Coefficients
            GetBRDFsCoefficients(AsSurface, r_RenderSession, CoeffD, CoeffS, Tcolormap, CoeffT, CoeffDonColorMap, CoeffSonColorMap, CoeffTonColorMap, Scolormap, ETcolormap)

            'Get Diffuse
            If CoeffD > 0 And CoeffDonColorMap Then
                ' RT_GetDirectLight returns zero here; subclasses override it to add direct
                ' lighting.
                FinalDiffuse += RT_GetDirectLight(r_RenderSession, v_Material)

                If AsSurface.AmbientMap.Intensity > 0 Then
                    ' The diffuse ray points along the inverted normal. The base RT_GetDiffusion
                    ' ignores it and samples the AmbientMap instead.
                    Dim DRay As Ray = Ray.GetRayByNewDirection(r_RenderSession, -r_RenderSession.N, Ray.RayType.Diffuse)
                    Dim Diff As Color.ColorF = RT_GetDiffusion(CoeffD, v_RTParameters, r_RenderSession, DRay, AsSurface)
                    ' A red value of -1 is the abort signal and is passed upward without any
                    ' further shading.
                    If Diff.R = -1 Then
                        Return New Color.RTColor(New Color.ColorF(-1))
                    Else
                        FinalDiffuse += Diff
                    End If
                End If

                'Apply FilterColor and Intensity
                FinalDiffuse *= ETcolormap
                ' Example: a ColorMap of (0.8,0.2,0.2) and CoeffD 0.5 turn a gathered diffuse of 1
                ' into (0.4,0.1,0.1).
                FinalDiffuse *= CoeffD
            Else
                FinalDiffuse = ColorF.Zero
            End If

            ' Restores the normal flipped above, so refraction and reflection work with the
            ' original orientation.
            If bInside Then r_RenderSession.N.Invert()

            'Get Refraction
            Dim AverageTransparency As Single = Tcolormap.Average
            ' The threshold is the largest Single below 1, so any average transparency under 1
            ' counts as partly transparent.
            If AverageTransparency < 0.99999994F Then
                If CoeffTonColorMap Then
                    If r_RenderSession.Depth < m_Refraction.MaxDepth Then
                        Dim IOR As Single = AsSurface.IORMap.Get_Value(r_RenderSession)
                        Dim TRay As Ray = Ray.GetRefractionRay(r_RenderSession, IOR)
                        ' The intensity passed in is the opacity. For example, an average of 0.3
                        ' gives 0.7; the base RT_GetRefraction ignores this value and simply
                        ' traces TRay one level deeper.
                        Dim Refract As Color.RTColor = RT_GetRefraction(1 - AverageTransparency, v_RTParameters, r_RenderSession, TRay, AsSurface)
                        If Refract.DiffuseChannel.R = -1 Then
                            Return New Color.RTColor(New Color.ColorF(-1))
                        Else
                            FinalTransparency = Refract.ToColorF * CoeffT
                            FinalCoverage = Tcolormap
                            ' Alpha is the refracted sample's alpha plus the surface's own
                            ' average, e.g. 0.5 + 0.3 = 0.8.
                            FinalAlpha = Refract.Alpha + AverageTransparency
                        End If
                    End If
                Else
                    ' Reached only when the transparency flag is off. Coverage and alpha then come
                    ' straight from the transparency map, with no refraction ray cast.
                    FinalCoverage = Tcolormap
                    FinalAlpha = AverageTransparency
                End If
            End If

            'Get Reflect
            If CoeffS > 0 And CoeffSonColorMap Then
                If AsSurface.ReflectMap.Intensity > 0 Then
                    Dim Spec As Color.ColorF

                    ' Picks the outer or the internal reflection limit according to the inside
                    ' test made above.
                    If (r_RenderSession.Depth < m_Reflection.MaxDepth And Not bInside) Or (r_RenderSession.Depth < m_ReflectionInternal.MaxDepth And bInside) Then
                        Dim RRay As Ray = Ray.Reflection(r_RenderSession)

                        ' A positive dot product with the unperturbed normal NOld makes the engine
                        ' rebuild the reflection from NOld. N is swapped in only for that call and
                        ' then put back.
                        Dim orizon As Single = RRay.D.DOT(r_RenderSession.NOld)

                        If (orizon) > 0 Then
                            'Reflection Ray under Poly Horizont
                            Dim SAV As Point3D = r_RenderSession.N
                            r_RenderSession.N = r_RenderSession.NOld
                            RRay = Ray.Reflection(r_RenderSession)
                            r_RenderSession.N = SAV
                        End If

                        ' Example: with m_Reflection.MaxDepth 2, the camera hit (depth 0) and its
                        ' first bounce (depth 1) trace real reflection rays; at depth 2 the Else
                        ' branch below samples the ReflectMap instead.
                        Spec = RT_GetReflect(CoeffS, v_RTParameters, r_RenderSession, RRay, AsSurface)
                        If Spec.R = -1 Then
                            Return New Color.RTColor(New Color.ColorF(-1))
                        End If
                    Else
                        ' Past the depth limit, the ReflectMap is sampled with V temporarily set
                        ' to the view vector mirrored about N, so any environment lookup follows
                        ' the reflected direction.
                        Dim SAV As Point3D = r_RenderSession.V
                        r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)
                        Spec = AsSurface.ReflectMap.Get_Value(r_RenderSession)
                        r_RenderSession.V = SAV
                    End If

                    FinalSpecular += Spec
                End If

                'Apply FilterColor and Intensity
                FinalSpecular *= Scolormap
                ' The specular result is filtered by the specular colour map and then scaled by
                ' CoeffS, in that order, just as diffuse is.
                FinalSpecular *= CoeffS
            Else
                FinalSpecular = ColorF.Zero
            End If

            'Get Light
            If AsSurface.LightMap.Intensity > 0 AndAlso r_RenderSession.Ray.Type <> Ray.RayType.Diffuse Then FinalEmission = AsSurface.LightMap.Get_Value(r_RenderSession)
        Else
            ' Non-Surface materials: the ColorMap is multiplied into the lit diffuse result, and
            ' no refraction, reflection or emission is computed.
            Dim tmpDiffuse As ColorF = v_Material.ColorMap.Get_Value(r_RenderSession)

            ' Unlike the Surface branch, this one compares the current depth with the shadow
            ' limit, so deeper hits on these materials get no shadow rays.
            If r_RenderSession.Depth < m_Shadows.MaxDepth Then
                Get_GetShadow(r_RenderSession, arLights)
            Else
                ResetShadow(arLights)
            End If

            v_Material.Get_SurfaceLights(r_RenderSession, arLights, FinalDiffuse, FinalSpecular)

            FinalDiffuse *= tmpDiffuse
        End If

        ' The trailing 0 is passed through unchanged to the RTColor constructor.
        GetSampleColor = New Color.RTColor(FinalDiffuse, FinalSpecular, FinalEmission, FinalTransparency, FinalCoverage, FinalAlpha, 0)
    End Function

    ''' <summary>
    ''' Gets the diffuse, specular and transparency amounts from the surface's energy preserving
    ''' split, then samples the colour maps only for channels with a positive weight. Maps whose
    ''' weight is 0 keep whatever value the caller passed in. In this class CoeffT is always 1 and
    ''' all three flags always True; subclasses can override this to change them.
    ''' </summary>
    Public Overridable Sub GetBRDFsCoefficients(objMatSurface As Material.Surface, r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef CoeffT As Single, ByRef bD As Boolean, ByRef bS As Boolean, ByRef bT As Boolean, ByRef SpecularColorMapValue As Color.ColorF, ByRef ColorMapValue As Color.ColorF)
        Dim tmpA As Single = 0
        Dim tmpB As Single = 0
        Dim tmpC As Single = 0
        Dim tmpD As Single = 0
        Dim tmpE As Single = 0
        Dim tmpColor As Color.ColorF = ColorF.Zero
        ' Only D, S and T are used from this call; the other outputs are discarded.
        objMatSurface.UseEnergyPreserving(r_RenderSession, D, S, T, tmpA, tmpB, tmpC, tmpD, tmpE, tmpColor)
        CoeffT = 1

        bD = True
        bS = True
        bT = True

        'Get Diffuse
        If D > 0 Then ColorMapValue = objMatSurface.ColorMap.Get_Value(r_RenderSession)

        'Get Reflect
        If S > 0 Then SpecularColorMapValue = objMatSurface.SpecularColorMap.Get_Value(r_RenderSession)
    End Sub

    ''' <summary>
    ''' Hook for subclasses; the base engine contributes no extra direct light.
    ''' </summary>
    Protected Overridable Function RT_GetDirectLight(ByRef r_RenderSession As RenderSession, objMatSurf As Material.BaseMaterial) As Color.ColorF
        Return ColorF.Zero
    End Function

    ''' <summary>
    ''' Samples the AmbientMap with V temporarily set to the inverted normal and restores V
    ''' afterward. Intensity, parameters and DRay are not used here.
    ''' </summary>
    Protected Overridable Function RT_GetDiffusion(ByVal Intensity As Single, v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, DRay As Ray, objMatSurf As Material.Surface) As Color.ColorF
        If objMatSurf.AmbientMap.InConnectionLinked IsNot Nothing Then
            Dim tmp As Point3D = r_RenderSession.V
            r_RenderSession.V = -r_RenderSession.N
            RT_GetDiffusion = objMatSurf.AmbientMap.Get_Value(r_RenderSession)
            r_RenderSession.V = tmp
        End If
    End Function

    ''' <summary>
    ''' Recursion point for refraction: the new ray is traced one level deeper with the session's
    ''' sampler.
    ''' </summary>
    Protected Overridable Function RT_GetRefraction(ByVal Intensity As Single, v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, TRay As Ray, objMatSurf As Material.Surface) As Color.RTColor
        RT_GetRefraction = RayTrace(v_RTParameters, TRay, r_RenderSession.Depth + 1, r_RenderSession.Sampler)
    End Function

    ''' <summary>
    ''' Looks for an object along the reflected ray first. If one is hit, or the ReflectMap has no
    ''' linked input, the ray is traced recursively, reusing that intersection. Otherwise the
    ''' ReflectMap is sampled along the mirrored view vector. Only the traced result is scaled by
    ''' ReflectMap.Intensity.
    ''' </summary>
    Protected Overridable Function RT_GetReflect(ByVal Intensity As Single, v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, RRay As Ray, objMatSurf As Material.Surface) As Color.ColorF
        Dim SecondInspect As IntersectionPoint = r_RenderSession.Scene.CheckIntersection(RRay)

        If SecondInspect.Instance IsNot Nothing Or
           objMatSurf.ReflectMap.InConnectionLinked Is Nothing Then
            RT_GetReflect = RayTrace(v_RTParameters, RRay, r_RenderSession.Depth + 1, SecondInspect, r_RenderSession.Sampler).ToColorF * objMatSurf.ReflectMap.Intensity
        Else
            Dim tmp As Point3D = r_RenderSession.V
            r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)
            RT_GetReflect = objMatSurf.ReflectMap.Get_Value(r_RenderSession)
            r_RenderSession.V = tmp
        End If
    End Function

    ''' <summary>
    ''' Marks every light as unshadowed; used when shadow rays are turned off or the depth limit is
    ''' reached.
    ''' </summary>
    Private Sub ResetShadow(ByRef arLights() As Instance.Light)
        For i As Integer = 0 To arLights.Length - 1
            arLights(i).Set_ShadowColor(Color.ColorF.One)
        Next
    End Sub


    ''' <summary>
    ''' Gives each light a shadow colour for the current hit point. One means fully lit, Zero fully
    ''' blocked, and values in between mean light filtered through transparent surfaces.
    ''' </summary>
    Public Sub Get_GetShadow(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light)
        If arLights Is Nothing Then Exit Sub

        Dim i As Integer
        ' Setting every light to One first means lights skipped below are left unshadowed and not
        ' holding a value from a previous shading call.
        For i = 0 To arLights.Length - 1
            arLights(i).Set_ShadowColor(Color.ColorF.One)
        Next

        For i = 0 To arLights.Length - 1
            Dim CurrentLight As Instance.Light = arLights(i)
            ' Lights that are not visible keep the One set above.
            If Not CurrentLight.Visible Then GoTo NextLight
            If Not CurrentLight.CastShadow Then
                CurrentLight.Set_ShadowColor(Color.ColorF.One)
                GoTo NextLight
            End If

            Dim PIntersect As Point3D = r_RenderSession.P
            Dim LPosition As Point3D = CurrentLight.TransformedPosition

            ' The distance to the light is measured before normalising. Only hits closer than that
            ' distance can cast a shadow.
            Dim VersLight As Point3D = LPosition - PIntersect
            Dim sLenRay As Single = VersLight.Length
            VersLight.Normalize()

            ' Starts the shadow ray one scene unit toward the light so it does not hit the surface
            ' it leaves.
            PIntersect += VersLight
            Dim SHRay As New Ray(PIntersect, VersLight, Ray.RayType.Shadow)

            ' Passes Nothing as the light, so the check that skips hits on the light's own
            ' instance never matches here.
            Dim ShadowColor As Color.ColorF = RT_GetLightShadow(r_RenderSession, Nothing, SHRay, sLenRay, 0, False)
            CurrentLight.Set_ShadowColor(ShadowColor)
NextLight:
            CurrentLight = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Traces one shadow segment. A miss, a hit on objLight, or a hit farther away than sLenRay
    ''' returns One. An opaque or non-Surface occluder returns Zero. A transparent Surface occluder
    ''' lets light through scaled by one minus its transparency, multiplied by whatever lies beyond
    ''' it.
    ''' </summary>
    Protected Function RT_GetLightShadow(ByRef r_RenderSession As RenderSession, objLight As Instance.BaseInstance, SHRay As Ray, sLenRay As Single, Depth As Integer, Optional bNoTransmission As Boolean = False) As Color.ColorF
        Dim FirstInspect As IntersectionPoint = r_RenderSession.Scene.CheckIntersection(SHRay)
        If FirstInspect.Instance IsNot Nothing Then
            If Not FirstInspect.Instance.Equals(objLight) Then
                If FirstInspect.Distance <= sLenRay Then
                    Dim objInstance As Instance.BaseInstance = FirstInspect.Instance
                    Dim MaterialSurface As Material.Surface = Nothing
                    If TypeOf objInstance.Material Is Material.Surface Then MaterialSurface = DirectCast(objInstance.Material, Material.Surface)
                    If MaterialSurface IsNot Nothing Then
                        ' Setting bNoTransmission to True treats transparent occluders as opaque.
                        If MaterialSurface.Trasparent And Not bNoTransmission Then
                            Dim FinalCoverage As Color.ColorF = ColorF.One
                            Dim sparD, sparS As Single
                            ' The remaining distance shrinks by the hit distance plus the one unit
                            ' of offset. Example: a light 10 units away and an occluder at 4 leave
                            ' 5 units for the continuing ray.
                            sLenRay -= FirstInspect.Distance + 1
                            If sLenRay > 0 Then
                                If Depth < m_Shadows.MaxDepth Then
                                    ' The next segment starts one unit past the occluder, in the
                                    ' same direction, one depth deeper; m_Shadows.MaxDepth caps
                                    ' how many occluders are chained.
                                    Dim LSHRay As New Ray(FirstInspect.P + SHRay.D, SHRay.D, Ray.RayType.Shadow)
                                    FinalCoverage = FinalCoverage * RT_GetLightShadow(r_RenderSession, objLight, LSHRay, sLenRay, Depth + 1, False)
                                End If
                            End If

                            Dim ar1 As Color.ColorF = ColorF.Null
                            MaterialSurface.UseEnergyPreserving(r_RenderSession, sparD, sparS, ar1)
                            ' Example: a transparency value of 0.25 on every channel and a clear
                            ' path beyond give 0.75 for this light.
                            FinalCoverage *= (Color.ColorF.One - ar1)
                            Return FinalCoverage
                        Else
                            Return Color.ColorF.Zero
                        End If
                    Else
                        Return Color.ColorF.Zero
                    End If
                Else
                    Return Color.ColorF.One
                End If
            Else
                Return Color.ColorF.One
            End If
        Else
            Return Color.ColorF.One
        End If
    End Function

    ''' <summary>
    ''' Fresh stopwatches for the global timing counters are created before each render, and the
    ''' antialiasing engine prepares its samples.
    ''' </summary>
    Public Overrides Sub Precalc(v_RTParameters As Scene.RT_Parameters)
        g_Time_CheckPolyIntersect = New Stopwatch
        g_Time_Traversal = New Stopwatch
        g_Time_Shader = New Stopwatch

        m_AAEngine.PrecalcSamples(v_RTParameters)
    End Sub

    ''' <summary>
    ''' TaskIndex is not used; every task draws from the same antialiasing engine.
    ''' </summary>
    Public Overrides Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As Engine.AA.Sample()
        Return m_AAEngine.getNextSamples(v_RTParameters)
    End Function

    ''' <summary>
    ''' Only the output samples are drawn, through the antialiasing engine held by the parameters'
    ''' render engine.
    ''' </summary>
    Public Overrides Sub DrawSamples(v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As Engine.AA.Sample, ByRef arSamplesOut() As Engine.AA.Sample)
        v_RTParameters.RenderEngine.AAEngine.DrawSamples(v_RTParameters.ViewPort.Multichannel, arSamplesOut)
    End Sub

    ''' <summary>
    ''' Renders one pixel by asking the antialiasing engine for batches of sub-samples until it
    ''' returns an empty batch. Each sub-sample is traced, or reused if not marked Elab, and the
    ''' weighted colours are added up. The sum is then divided by the total weight and written to
    ''' the viewport when bDraw is set.
    ''' </summary>
    Private Function RenderSample(v_RTParameters As Scene.RT_Parameters, Sample As AA.Sample, bDraw As Boolean) As Color.RTColor
        Dim AASamples() As BELSAZO.Engine.AA.Sample = {}
        Dim SampleRes As New BELSAZO.Engine.AA.Sample(Sample.Position, Color.RTColor.Zero, 0)
        Dim SampleColor As Color.RTColor
        Dim FinishAA As Boolean = False

        Dim tot_Samples As Integer = 0
        Dim Samples As Integer = 0
        Dim MaxSamples As Integer = m_AAEngine.GetMaxSamples

        ' The buffer holds the engine's maximum sample count, and batches are appended after
        ' tot_Samples.
        ReDim AASamples(MaxSamples - 1)
        m_AAEngine.ResetPixel()

        Do
            FinishAA = False
            ' Returns how many new samples were written into AASamples starting at tot_Samples.
            Samples = m_AAEngine.GetAASamples(v_RTParameters, SampleRes, AASamples, tot_Samples)

            For il As Integer = tot_Samples To tot_Samples + Samples - 1
                If AASamples(il).Weight > 0 Then
                    ' Samples without Elab are not traced again; their colours from the buffer are
                    ' added as they are.
                    If AASamples(il).Elab Then
                        SampleColor = ScanRaytracing(v_RTParameters, AASamples(il).Position.pX, AASamples(il).Position.pY, Nothing, Nothing)
                        AASamples(il).OriginalColor = SampleColor
                        AASamples(il).Color = SampleColor * AASamples(il).Weight
                    End If

                    SampleRes.Samples += 1
                    SampleRes.OriginalColor += AASamples(il).OriginalColor
                    SampleRes.Color += AASamples(il).Color
                    SampleRes.Weight += AASamples(il).Weight

                End If
                ' Any sample in the batch, even one with zero weight, keeps the loop going, so the
                ' loop ends only when a batch comes back empty.
                FinishAA = True
            Next
            tot_Samples += Samples
        Loop While FinishAA

        ' Records how much of the sample budget was used, e.g. 4 of 16 samples gives 0.25.
        SampleRes.Color.AA = CSng(SampleRes.Samples / MaxSamples)

        If SampleRes.Weight > 0 Then
            ' Divides by the total weight to get a weighted average. With zero total weight, the
            ' colour stays as summed and nothing is drawn.
            SampleRes.Color *= 1 / SampleRes.Weight
            If bDraw Then
                v_RTParameters.ViewPort.Multichannel.SetValue(CInt(SampleRes.Position.X), CInt(SampleRes.Position.Y), SampleRes.Color)
                ' Below 100 percent CPU, the limiter is asked to pause after each drawn pixel.
                If v_RTParameters.CPU < 100 Then
                    v_RTParameters.Limiter.CalculateAndSleep()
                End If
            End If
        End If

        Return SampleRes.Color
    End Function

    ''' <summary>
    ''' Results has one slot per input sample. Slots for samples reached while Rendering is False
    ''' are left unset, and the rest hold the pixel colour with weight 1 without drawing it.
    ''' </summary>
    Public Overrides Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As BELSAZO.Engine.AA.Sample, ByRef Results() As BELSAZO.Engine.AA.Sample)
        ReDim Results(Samples.Length - 1)

        For index As Integer = 0 To Samples.Length - 1
            If v_RTParameters.Rendering Then
                Results(index) = New Engine.AA.Sample(Samples(index).Position, RenderSample(v_RTParameters, Samples(index), False), 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the eye ray for screen position X, Y from the camera and traces it at depth 0. Thread
    ''' abort and interrupt exceptions are rethrown so that stopping a render still works.
    ''' </summary>
    Public Overrides Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal X As Single, ByVal Y As Single, Optional ByRef Sampler As Sampler = Nothing, Optional ByRef Sampler2 As Sampler = Nothing) As Color.RTColor
        Try
            Dim RayV As Point3D, v_Point As Point3D

            v_RTParameters.ViewPort.Camera.RT_GetPerspectiveRay(X, Y, RayV, v_Point)
            RayV.Normalize()

            'Ray Eye
            Dim objRay As New Ray(v_Point, RayV, Ray.RayType.Screen)

            'Standard Ray
            ScanRaytracing = RayTrace(v_RTParameters, objRay, 0, Sampler)
        Catch e As Threading.ThreadAbortException
            Throw e
        Catch e As Threading.ThreadInterruptedException
            Throw e
        Catch e As System.Exception
            Dim objException As New BELSAZO.Exception.Exception(e)
        End Try
    End Function

    ''' <summary>
    ''' Finds the first intersection and shades it. The other overload takes a known intersection so
    ''' callers such as RT_GetReflect do not intersect twice.
    ''' </summary>
    Public Overridable Function RayTrace(v_RTParameters As Scene.RT_Parameters, RTRay As Ray, v_Depth As Integer, Optional ByRef Sampler As Sampler = Nothing) As Color.RTColor
        Dim FirstInspect As IntersectionPoint = v_RTParameters.Scene.CheckIntersection(RTRay)
        Return RayTrace(v_RTParameters, RTRay, v_Depth, FirstInspect, Sampler)
    End Function

    ''' <summary>
    ''' Shades one ray using a new RenderSession. A hit is rendered through its material's
    ''' Get_SurfaceRender; a ray that reaches RT_MaxLenght returns the background or environment as
    ''' emission with alpha 0.
    ''' </summary>
    Public Overridable Function RayTrace(v_RTParameters As Scene.RT_Parameters, RTRay As Ray, v_Depth As Integer, v_IntersectionPoint As IntersectionPoint, Optional ByRef Sampler As Sampler = Nothing) As Color.RTColor
        g_Time_Shader.Start()

        'Check Intersections
        Dim Intersect As IntersectionPoint = v_IntersectionPoint

        'Get Material
        Dim useMaterial As BaseMaterial = Nothing
        If Intersect.Instance IsNot Nothing Then
            ' If the shape gives no material, a shared default material coloured with the instance
            ' colour is used.
            useMaterial = Intersect.Shape.Material(Intersect)
            If useMaterial Is Nothing Then
                ' The default material is shared, so it is locked while its colour is set.
                ' m_LockEvents stops change events from firing during the update.
                SyncLock g_DefaultMaterial
                    g_DefaultMaterial.ColorMap.InConnection.m_LockEvents = True
                    g_DefaultMaterial.ColorMap.InConnection.SetValue(Intersect.Instance.Color)
                    g_DefaultMaterial.ColorMap.InConnection.m_LockEvents = False
                End SyncLock
                useMaterial = g_DefaultMaterial
            End If
        End If

        Dim r_RenderSession As New RenderSession
        r_RenderSession.SetRTAttributes(v_RTParameters.ViewPort, v_RTParameters.Scene, Intersect.Instance, useMaterial, RTRay, Sampler)
        r_RenderSession.Intersections = Intersect.IntersectionCount

        'Get Intersection info
        r_RenderSession.Depth = v_Depth
        r_RenderSession.V = RTRay.D
        r_RenderSession.V.Normalize()

        r_RenderSession.SubIndex = Intersect.SubIndex
        r_RenderSession.UV = Intersect.UV
        ' Counts the ray by its type.
        Ray.AddRay(RTRay.Type)

        ' A distance below RT_MaxLenght means something was hit.
        If Intersect.Distance < Scene.RT_MaxLenght Then
            Dim arLights() As Instance.Light
            ' During a render the light array prepared in the parameters is reused; otherwise it
            ' is rebuilt from the scene's light list.
            If v_RTParameters.Rendering Then
                arLights = v_RTParameters.Lights
            Else
                arLights = Instance.Light.ToArray(v_RTParameters.Scene.Lights)
            End If
            r_RenderSession.N = Intersect.N
            r_RenderSession.N.Normalize()
            ' NOld keeps the geometric normal before any bump or inside flip, for the reflection
            ' check in GetSampleColor.
            r_RenderSession.NOld = r_RenderSession.N
            r_RenderSession.P = Intersect.P

            RTRay.Length = Intersect.Distance

            'Calc Material ColormapValue
            RayTrace = r_RenderSession.Material.Get_SurfaceRender(RTRay, v_RTParameters, r_RenderSession, arLights)
            RayTrace.Depth = Intersect.Distance
        Else
            ' With no environment input linked, the flat background colour is used.
            If v_RTParameters.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                RayTrace = v_RTParameters.BackGroundColor.ToRTColor(Color.RTColor.ChannelType.Emission)
            Else
                RayTrace = v_RTParameters.Scene.EnvironmentMap.Get_Value(r_RenderSession).ToRTColor(Color.RTColor.ChannelType.Emission)
            End If
            ' Missed rays count as empty coverage, and their depth is set to the maximum length.
            RayTrace.Alpha = 0
            RayTrace.Depth = Scene.RT_MaxLenght
        End If

        g_Time_Shader.Stop()
    End Function

    ''' <summary>
    ''' Registers three schema versions, newest first: 1.2 with the schema resource manager, and 1.1
    ''' and 1.0 with none. Each version lists the element, connection, node and base engine schemas
    ''' it depends on.
    ''' </summary>
    Public Overrides Sub SetSchemas(Schemas As List(Of XML.SchemaType))
        With Schemas
            Dim mySchema As XML.SchemaType = New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.2.xsd", Resources.Schemas.ResourceManager, 1.2F, "")
            mySchema.InnerSchemas = New List(Of XML.SchemaType)
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
            .Add(mySchema)

            mySchema = New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.1.xsd", Nothing, 1.1F, "")
            mySchema.InnerSchemas = New List(Of XML.SchemaType)
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))
            .Add(mySchema)

            mySchema = New XML.SchemaType("BELSAZO.Engine.Render.RayTracing", "Schemas/BELSAZO.Engine.Render.RayTracing.v1.0.xsd", Nothing, 1, "")
            mySchema.InnerSchemas = New List(Of XML.SchemaType)
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
            mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1, ""))
            .Add(mySchema)
        End With
    End Sub

    ''' <summary>
    ''' Writes the reflection, refraction and internal reflection depths after the base attributes.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)
        Attributes.Add(New XML.Attribute("reflection_maxdepth", m_Reflection.MaxDepth.ToString))
        Attributes.Add(New XML.Attribute("refraction_maxdepth", m_Refraction.MaxDepth.ToString))
        Attributes.Add(New XML.Attribute("reflectioninternal_maxdepth", m_ReflectionInternal.MaxDepth.ToString))
    End Sub

    ''' <summary>
    ''' Reads the three depth attributes and then lets the base class read its own. Integer.Parse
    ''' throws on a value that is not a number, and the MaxDepth setter limits the result to 0
    ''' through 100.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Dim StrVal As String

        If Attributes.Contains("reflection_maxdepth") = False Then
            StrVal = Attributes.Read("reflection_maxdepth", False)
            If StrVal IsNot Nothing Then
                m_Reflection.MaxDepth = Integer.Parse(StrVal)
            End If
        End If

        If Attributes.Contains("refraction_maxdepth") = False Then
            StrVal = Attributes.Read("refraction_maxdepth", False)
            If StrVal IsNot Nothing Then
                m_Refraction.MaxDepth = Integer.Parse(StrVal)
            End If
        End If

        If Attributes.Contains("reflectioninternal_maxdepth") = False Then
            StrVal = Attributes.Read("reflectioninternal_maxdepth", False)
            If StrVal IsNot Nothing Then
                m_ReflectionInternal.MaxDepth = Integer.Parse(StrVal)
            End If
        End If

        MyBase.ReadAttributes(Attributes)
    End Sub
End Class

''' <summary>
''' Shown in the property grid as an expandable object, so MaxDepth can be edited inside the
''' Reflection, Refraction and other properties.
''' </summary>
<TypeConverter(GetType(ChannelAttributesConverter))>
<Editor(GetType(UITypeEditor), GetType(UITypeEditor))>
Public Class ChannelAttributes
    Public Sub New()
        ' Default depth 2. The engine raises refraction to 3 and shadows to 5 in its Initialize.
        MaxDepth = 2
    End Sub

    Private m_MaxDepth As Integer
    Public Overridable Property MaxDepth() As Integer
        Get
            MaxDepth = m_MaxDepth
        End Get
        Set(value As Integer)
            ' Values are limited to 0 through 100, e.g. 250 is stored as 100 and -1 as 0.
            m_MaxDepth = Clamp(value, 0, 100)
        End Set
    End Property

End Class
''' <summary>
''' Makes ChannelAttributes expandable in the property grid and shows an empty summary text next to
''' it.
''' </summary>
Friend Class ChannelAttributesConverter
    Inherits System.ComponentModel.ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Every conversion, whatever the target type, returns an empty string, and CanConvertTo
        ' always answers True.
        Return ""
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        Return True
    End Function
End Class
End Namespace
