' Implements two surface scattering models behind the BxDF_Type interface: a diffuse model that
' splits light between reflection and transmission, and a layered model that stacks two interface
' BxDFs around a slab filled with a scattering medium. Each model's BRDF() reads the normal, view
' and light vectors from the shared RenderSession, moves them into a normal-aligned local frame
' and calls f with the cosine factor. Sample_f, f and Pdf work in that local frame, where Z is the
' cosine with the normal. The layered model estimates f and Pdf with random walks that call the
' interfaces' own Sample_f, f and Pdf, using the Henyey-Greenstein types for scattering inside the
' slab. Its results therefore vary between calls, and nsamples and maxDepth trade noise for time.
Imports BELSAZO.Color
Imports BELSAZO.Engine.Render.MultiplexedMLT

Namespace BRDF

    ''' <summary>
    ''' Lambertian reflection and transmission: f is R/π when wo and wi lie on the same side of the
    ''' surface and T/π otherwise, and sampling picks a side in proportion to the largest channel of
    ''' R and of T.
    ''' </summary>
    Public Structure DiffuseTransmission
        Implements BxDF_Type
        Public R As ColorF 'Reflectivity spectrum
        Public T As ColorF 'Transmissivity spectrum

        ''' <summary>
        ''' Supplies N, V and L for BRDF() only; Sample_f, f and Pdf take local-frame directions
        ''' from the caller.
        ''' </summary>
        Private m_rendersession As RenderSession
        Public Sub New(ByVal _renderSession As RenderSession,
                       ByVal _R As ColorF,
                       ByVal _T As ColorF)
            m_rendersession = _renderSession
            R = _R
            T = _T
        End Sub
        Public Function BRDF() As ColorF Implements BxDF_Type.BRDF

            ' Evaluate shading model for matte surfaces
            Dim NLF As Frame = Frame.FromZ(m_rendersession.N)
            Dim wo As Point3D = NLF.ToLocal(m_rendersession.V)
            Dim wi As Point3D = NLF.ToLocal(m_rendersession.L)
            ' A local Z of zero is a light direction grazing the surface, which yields zero; the
            ' cosine below uses the world-space N·L in absolute value, so light from below still
            ' counts for transmission.
            If wi.Z = 0.0F Then Return ColorF.Zero

            Dim AbsNDotL As Single = Math.Abs(m_rendersession.N.DOT(m_rendersession.L))
            Return f(wo, wi, TransportMode.Radiance) * AbsNDotL

        End Function

        ' MatteMaterial Public Methods
        Public Function Sample_f(ByVal wo As Point3D, ByRef wi As Point3D, ByVal uc As Single, ByVal u As PointF2D,
            ByRef pdf As Single, ByVal mode As TransportMode, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As ColorF Implements BxDF_Type.Sample_f
            ' Choose a side and sample from the cosine-weighted hemisphere
            Dim PReflect As Single = Me.R.MaxComponentValue
            ' Lobe choice weights are the largest channel of each spectrum. Example: R max 0.6 and
            ' T max 0.2 give a reflection probability of 0.6/0.8 = 0.75, so uc = 0.5 reflects and
            ' uc = 0.9 transmits.
            Dim PTransmit As Single = Me.T.MaxComponentValue
            ' Masking a lobe through sampleFlags zeroes its weight so only the other side can be
            ' chosen; with both weights zero the call returns zero and leaves wi, pdf and flags as
            ' the caller set them.
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then PReflect = 0.0F
            If (sampleFlags And BxDFReflTransFlags.Transmission) = 0 Then PTransmit = 0.0F
            If PReflect = 0.0F And PTransmit = 0.0F Then
                Return ColorF.Zero
            End If
            If (uc < PReflect / (PReflect + PTransmit)) Then
                ' The cosine sample lies in the upper hemisphere; flipping Z puts wi on wo's side
                ' for reflection.
                wi = Point3D.SampleCosineHemisphere(u)
                If (wo.Z < 0) Then wi.Z *= -1
                ' The density is the cosine-hemisphere density times the lobe-choice probability,
                ' e.g. 0.75·cosθ/π in the example above; Pdf must return the same value for this
                ' pair.
                pdf = Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi)) * PReflect / (PReflect + PTransmit)
                flags = BxDFFlags.DiffuseReflection
            Else
                wi = Point3D.SampleCosineHemisphere(u)
                ' For transmission, wi is moved to the side opposite wo.
                If (wo.Z > 0) Then wi.Z *= -1
                pdf = Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi)) * PTransmit / (PReflect + PTransmit)
                flags = BxDFFlags.DiffuseTransmission
            End If

            ' The value comes from f, so it reports R/π or T/π according to the side wi actually
            ' ended on.
            Return f(wo, wi, mode)
        End Function
        ''' <summary>
        ''' Depends only on which sides the two directions lie on, not on their angles; mode is not
        ''' used.
        ''' </summary>
        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            If (Not Point3D.SameHemisphere(wo, wi)) Then
                Return Me.T * INV_PI
            Else
                Return Me.R * INV_PI
            End If
        End Function
        ''' <summary>
        ''' Repeats the lobe weights of Sample_f so that sampled directions and their densities
        ''' agree; a change to one must be made to the other.
        ''' </summary>
        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf

            Dim PReflect As Single = Me.R.MaxComponentValue
            Dim PTransmit As Single = Me.T.MaxComponentValue
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then PReflect = 0.0F
            If (sampleFlags And BxDFReflTransFlags.Transmission) = 0 Then PTransmit = 0.0F
            If PReflect = 0.0F And PTransmit = 0.0F Then
                Return 0.0F
            End If

            If (Point3D.SameHemisphere(wo, wi)) Then
                Return PReflect / (PReflect + PTransmit) * Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
            Else
                Return PTransmit / (PReflect + PTransmit) * Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
            End If
        End Function
        ''' <summary>
        ''' Reports only the lobes whose spectra are nonzero: both, one, or Unset when R and T are
        ''' both zero.
        ''' </summary>
        Public Function flags() As BxDFFlags Implements BxDF_Type.flags
            Return CType(If(Me.R <> ColorF.Zero, BxDFFlags.DiffuseReflection, BxDFFlags.Unset) Or
                (If(Me.T <> ColorF.Zero, BxDFFlags.DiffuseTransmission, BxDFFlags.Unset)), BxDFFlags)
        End Function
        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            Return Ray.RayType.Diffuse
        End Function
        ''' <summary>
        ''' Zero glossiness; Layered.GetGlossy takes the maximum over its interfaces, so this
        ''' interface never raises it.
        ''' </summary>
        Public Function GetGlossy() As Single Implements BxDF_Type.GetGlossy
            Return 0
        End Function
        Public Function GetOpacity() As ColorF Implements BxDF_Type.GetOpacity
            Return Color.ColorF.One
        End Function
        ''' <summary>
        ''' Layered.Regularize calls this on each interface; nothing changes here.
        ''' </summary>
        Public Sub Regularize() Implements BxDF_Type.Regularize
            ' Nothing to do
        End Sub
    End Structure

    ''' <summary>
    ''' Result of sampling a phase function: its value p, the sampled direction and that direction's
    ''' density.
    ''' </summary>
    Public Structure PhaseFunctionSample
        Public p As Single
        Public wi As Point3D
        Public pdf As Single
        Public Sub New(ByVal _p As Single, ByVal _wi As Point3D, ByVal _pdf As Single)
            p = _p
            wi = _wi
            pdf = _pdf
        End Sub
    End Structure

    ''' <summary>
    ''' Henyey-Greenstein phase function with asymmetry g, used by Layered for scattering inside the
    ''' slab. The parameterless constructor leaves g at 0, the isotropic case.
    ''' </summary>
    Public Class HGPhaseFunction
        Dim g As Single ' Asymetrie parameter.
        Public Sub New()
            'nothing
        End Sub
        Public Sub New(ByVal _g As Single)
            g = _g
        End Sub
        Public Function p(ByVal wo As Point3D, ByVal wi As Point3D) As Single
            ' Evaluated on the cosine between the two directions, so only their angle matters.
            Return MetroSampler8c.HenyeyGreenstein(wo.DOT(wi), g)
        End Function

        Public Function Sample_p(ByVal wo As Point3D, ByVal u As PointF2D) As PhaseFunctionSample
            Dim pdf As Single
            Dim wi As Point3D = MetroSampler8c.SampleHenyeyGreenstein(wo, g, u, pdf)
            ' p is set equal to pdf, so the ratio p/pdf is exactly 1 and a walk's weight changes
            ' only by the albedo.
            Return New PhaseFunctionSample(pdf, wi, pdf)
        End Function
        Public Function PDF(ByVal wo As Point3D, ByVal wi As Point3D) As Single
            ' Layered uses this as the phase-sampling density in its power-heuristic weights.
            Return Me.p(wo, wi) ' as Phase function is normalized.
        End Function

    End Class

    ''' <summary>
    ''' Two interface BxDFs bounding a slab whose medium has unit extinction, scattering albedo and
    ''' asymmetry g; paths move between the top interface at z = thickness and the bottom one at z =
    ''' 0. With TwoSided set, directions below the surface are mirrored so the top is always the
    ''' entry side.
    ''' </summary>
    Public Structure Layered
        Implements BxDF_Type

        Public top, bottom As BxDF_Type
        Dim TwoSided As Boolean
        Dim thickness As Single
        ''' <summary>
        ''' maxDepth caps the bounces of each walk; nsamples is the number of walks averaged in f
        ''' and Pdf.
        ''' </summary>
        Dim maxDepth As Integer
        Dim nsamples As Integer
        Public albedo As ColorF
        Dim g As Single ' Asymetry parameter.

        Private m_rendersession As RenderSession

        Public Sub New(ByVal _renderSession As RenderSession,
                        ByVal _top As BxDF_Type,
                        ByVal _bottom As BxDF_Type,
                        ByVal _TwoSided As Boolean,
                        ByVal _thickness As Single,
                        ByVal _MaxDepth As Integer,
                        ByVal _nsamples As Integer,
                        ByVal _Albedo As ColorF,
                        ByVal _g As Single)
            m_rendersession = _renderSession
            top = _top
            bottom = _bottom
            TwoSided = _TwoSided
            thickness = _thickness
            maxDepth = _MaxDepth
            nsamples = _nsamples
            ' Outside a running render (Scene present and Rendering false) both are forced to 3
            ' whatever was passed, lowering the cost of each f and Pdf call; a Nothing Scene keeps
            ' the passed values.
            If _renderSession.Scene IsNot Nothing AndAlso Not _renderSession.Scene.RTParameters.Rendering Then
                maxDepth = 3
                nsamples = 3
            End If
            albedo = _Albedo
            g = _g
        End Sub
        Public Function BRDF() As ColorF Implements BxDF_Type.BRDF

            ' Evaluate shading model for matte surfaces
            Dim NLF As Frame = Frame.FromZ(m_rendersession.N)
            Dim wo As Point3D = NLF.ToLocal(m_rendersession.V)
            Dim wi As Point3D = NLF.ToLocal(m_rendersession.L)
            If wi.Z = 0.0F Then Return ColorF.Zero

            Dim NdotL As Single = Math.Abs(m_rendersession.N.DOT(m_rendersession.L))
            ' f runs random walks, so repeated calls with the same vectors return different
            ' estimates.
            Return f(wo, wi, TransportMode.Radiance) * NdotL

        End Function

        ''' <summary>
        ''' Transmittance over vertical depth dz for direction w under unit extinction: exp(-|dz /
        ''' w.Z|). Example: dz = 0.5 and w.Z = 0.5 give exp(-1) ≈ 0.368.
        ''' </summary>
        Private Shared Function Tr(ByVal dz As Single, ByVal w As Point3D) As Single
            If Math.Abs(dz) <= Single.MinValue Then Return 1
            Return Math.Exp(-Math.Abs(dz / w.Z))
        End Function

        ' LayeredBSDF Method Definitions
        Public Function Sample_f(ByVal wo As Point3D, ByRef wi As Point3D, ByVal uc As Single, ByVal u As PointF2D,
            ByRef pdf As Single, ByVal mode As TransportMode, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As ColorF Implements BxDF_Type.Sample_f
            ' For two-sided use, a wo below the surface is mirrored to the top; swapped records
            ' this so the returned wi is mirrored back.
            Dim swapped As Boolean = False
            If (TwoSided And wo.Z < 0) Then
                wo = -wo
                swapped = True
            End If

            ' A one-sided slab is entered through the bottom when wo points below the surface.
            Dim enteredTop As Boolean = TwoSided Or (wo.Z > 0)
            Dim wi_l As Point3D, pdf_l As Single, flags_l As BxDFFlags, specularPath As Boolean, isProportional_l As Boolean
            Dim f_l As ColorF
            If enteredTop Then
                f_l = top.Sample_f(wo, wi_l, uc, u, pdf_l, mode, flags_l, isProportional_l)
            Else
                f_l = bottom.Sample_f(wo, wi_l, uc, u, pdf_l, mode, flags_l, isProportional_l)
            End If
            ' A failed entrance sample ends the whole call with zero.
            If f_l = ColorF.Zero Or pdf_l = 0 Or wi_l.Z = 0 Then
                Return ColorF.Zero
            End If

            ' Reflection at the entrance interface never enters the slab, so that sample is
            ' returned unchanged.
            If BSDF.IsReflective(flags_l) Then
                If (swapped) Then wi_l *= -1
                ' pdf here, as at the later exit, is the product of the densities chosen along
                ' this one path rather than Pdf's value for wo and wi, and the caller is told so
                ' through this flag.
                pdfIsProportional = True
                wi = wi_l
                pdf = pdf_l
                flags = flags_l
                Return f_l
            End If
            Dim wi2 As Point3D = wi_l
            specularPath = BSDF.IsSpecular(flags_l)

            ' Declare state variables for random walk
            Dim f As ColorF = f_l * Point3D.AbsCosTheta(wi_l)
            pdf = pdf_l
            ' z is the depth in the slab, starting at the entered interface.
            Dim z As Single = If(enteredTop, thickness, 0.0F)
            Dim hg As New HGPhaseFunction(g)

            For depth As Integer = 0 To maxDepth - 1

                ' Possibly terminate the layered BSDF random walk with Russian Roulette
                Dim rrBeta As Single = MAX3(f.R, f.G, f.B) / pdf
                If depth > 3 And rrBeta < 0.25F Then
                    Dim q As Single = Math.Max(0, 1 - rrBeta)
                    If (RandUnit() < q) Then
                        Return ColorF.Zero
                    End If
                    pdf *= 1 - q
                End If

                If (wi2.Z = 0) Then Return ColorF.Zero

                If (albedo <> ColorF.Zero) Then
                    ' Sample potential scattering event in layered medium
                    ' Sample medium scattering for layered BSDF
                    Dim sigma_t As Single = 1
                    ' Dividing the rate by |cosθ| turns a distance along the ray into a change of
                    ' depth.
                    Dim dz As Single = MetroSampler8c.SampleExponential(RandUnit(), sigma_t / Point3D.AbsCosTheta(wi2))
                    Dim zp As Single = If(wi2.Z > 0, z + dz, z - dz)
                    ' A zp equal to z means the path made no progress, and it is dropped.
                    If (z = zp) Then
                        Return ColorF.Zero
                    End If
                    ' A depth strictly inside the slab is a medium scattering event; otherwise the
                    ' path has reached an interface and z is clamped onto it.
                    If (0 < zp And zp < thickness) Then
                        ' Sample phase function and update layered path state
                        Dim uPhase As PointF2D = New PointF2D(RandUnit(), RandUnit())
                        Dim di As PhaseFunctionSample = hg.Sample_p(-wi2, uPhase)
                        If (di.pdf = 0 Or di.wi.Z = 0) Then
                            Return ColorF.Zero
                        End If
                        ' Since HG returns p = pdf, f and pdf gain the same factor and the weight
                        ' changes only by the albedo; any medium scattering makes the path
                        ' non-specular.
                        f *= albedo * di.p
                        pdf *= di.pdf
                        specularPath = False
                        wi2 = di.wi
                        z = zp

                        Continue For
                    End If
                    z = Clamp(zp, 0, thickness)
                Else
                    ' Update path state for absorption in clipped medium
                    z = If(z = thickness, 0, thickness)
                    ' With zero albedo the medium does not scatter, so the path crosses straight
                    ' to the opposite interface, attenuated by Tr over the full thickness.
                    f *= Tr(thickness, wi2)
                End If

                ' Sample interface BSDF according to preceding logic
                Dim bs As BxDF_Type = If(z = 0, bottom, top)
                ' uc and u are passed ByVal, so overwriting them with fresh random numbers does
                ' not reach the caller.
                uc = RandUnit()
                u = New PointF2D(RandUnit(), RandUnit())
                ' The interface receives -wi2, the direction back along the arriving path.
                f_l = bs.Sample_f(-wi2, wi_l, uc, u, pdf_l, mode, flags_l, isProportional_l)
                If (f_l = ColorF.Zero Or pdf_l = 0 Or wi_l.Z = 0) Then
                    Return ColorF.Zero
                End If
                f *= f_l
                pdf *= pdf_l
                ' specularPath stays true only if every interface event was specular and no medium
                ' scattering took place.
                specularPath = specularPath And BSDF.IsSpecular(flags_l)

                wi2 = wi_l
                ' Transmission through an interface leaves the slab and ends the walk; reflection
                ' keeps the path inside for the next depth.
                If (BSDF.IsTransmissive(flags_l)) Then
                    ' Account for reflection at transmissive interface
                    ' Return sampled direction and BSDF value
                    Dim newFlags As BxDFFlags = If(Point3D.SameHemisphere(wo, wi2), BxDFFlags.Reflection, BxDFFlags.Transmission)
                    ' The exit is labelled by comparing wi with the (possibly mirrored) wo: the
                    ' same side reads as reflection. It is Specular only for an all-specular path,
                    ' Glossy otherwise.
                    newFlags = newFlags Or (If(specularPath, BxDFFlags.Specular, BxDFFlags.Glossy))
                    If (swapped) Then wi = -wi2 Else wi = wi2
                    pdfIsProportional = True
                    flags = newFlags
                    Return f
                End If
                ' A path reflected back into the slab picks up the cosine of its new direction.
                f *= Point3D.AbsCosTheta(wi_l)
            Next
            ' A walk that uses up maxDepth without leaving the slab yields zero.
            Return ColorF.Zero
        End Function
        ''' <summary>
        ''' Averages nsamples random walks that enter through the interface facing wo and connect to
        ''' wi through the exit interface. At each scattering vertex, next-event terms toward the
        ''' presampled wis direction are added, weighted by the power heuristic against the
        ''' competing sampling strategy.
        ''' </summary>
        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            Dim result As ColorF = ColorF.Zero
            If (TwoSided And wo.Z < 0) Then
                wo = -wo
                wi = -wi
            End If

            Dim enteredTop As Boolean = TwoSided Or (wo.Z > 0)
            ' bc is the interface entered from wo.
            Dim bc As BxDF_Type = If(enteredTop, top, bottom)
            Dim bt As BxDF_Type, bn As BxDF_Type
            ' bt is the interface wi leaves through and bn the other one: reflection from the top
            ' exits through the top, and transmission from the top exits through the bottom.
            If Point3D.SameHemisphere(wo, wi) Xor enteredTop Then
                bt = bottom
                bn = top
            Else
                bt = top
                bn = bottom
            End If

            ' thick is the depth of the exit interface: thickness for the top, 0 for the bottom.
            Dim thick As Single = If(Point3D.SameHemisphere(wo, wi) Xor enteredTop, 0.0F, thickness)
            ' Adding nsamples copies of bc's direct reflection means the final division by
            ' nsamples leaves it counted once.
            If (Point3D.SameHemisphere(wo, wi)) Then result = nsamples * bc.f(wo, wi, mode)

            ' Estimate _LayeredBSDF_ value using random sampling
            For s As Integer = 0 To nsamples - 1

                ' Sample BSDF at top of non-exiting hemisphere
                Dim uc As Single = RandUnit()
                Dim wos As Point3D, pdfo As Single, flags_o As BxDFFlags, specularPathE As Boolean
                Dim fo As ColorF = bc.Sample_f(wo, wos,
                                            uc, New PointF2D(RandUnit(), RandUnit()), pdfo, mode, flags_o, specularPathE, BxDFReflTransFlags.Transmission)
                ' A failed sample skips to the next walk, but it still counts in the final
                ' divisor.
                If (fo = ColorF.Zero Or pdfo = 0 Or wos.Z = 0) Then Continue For

                ' Sample BSDF at bottom of non-exiting hemisphere
                uc = RandUnit()
                Dim wis As Point3D, pdfi As Single, flags_i As BxDFFlags, specularPath2 As Boolean
                ' The exit side is sampled from wi with the transport mode reversed, giving the
                ' direction wis through which walk vertices connect to wi.
                Dim fi As ColorF = bt.Sample_f(wi, wis, uc, New PointF2D(RandUnit(), RandUnit()), pdfi, CType(IIf(mode = TransportMode.Radiance, TransportMode.Importance, TransportMode.Radiance), TransportMode), flags_i, specularPath2, BxDFReflTransFlags.Transmission)
                If (fi = ColorF.Zero Or pdfi = 0 Or wis.Z = 0) Then Continue For

                ' Use BSDF samples to estimate $f_pathTransmitted$
                Dim beta As ColorF = fo * Point3D.AbsCosTheta(wos) / pdfo
                Dim z As Single = If(enteredTop, thickness, 0.0F)
                Dim w As Point3D = wos
                Dim hg As New HGPhaseFunction(g)
                For depth As Integer = 0 To maxDepth - 1
                    ' Possibly terminate layer random walk with Russian roulette
                    If (depth > 3 And MAX3(beta.R, beta.G, beta.B) < 0.25F) Then
                        Dim q As Single = Math.Max(0, 1 - MAX3(beta.R, beta.G, beta.B))
                        If (RandUnit() < q) Then Exit For
                        beta /= 1 - q
                    End If

                    ' Account for media between layers and possibly scatter
                    If (albedo = ColorF.Zero) Then
                        ' Advance to next layer boundary and update path beta for transmittance
                        z = If(z = thickness, 0, thickness)
                        beta *= Tr(thickness, w)
                    Else
                        ' Sample medium scattering for layered BSDF
                        Dim sigma_t As Single = 1
                        Dim dz As Single = MetroSampler8c.SampleExponential(RandUnit(), sigma_t / Math.Abs(w.Z))
                        Dim zp As Single = If(w.Z > 0, z + dz, z - dz)
                        ' Continue For here and below moves to the next depth of the same walk,
                        ' not to the next sample.
                        If (z = zp) Then Continue For
                        If (0 < zp And zp < thickness) Then
                            ' Account for scattering in layered BSDF
                            Dim wt As Single = 1
                            ' Unless bt is specular, the next-event term through wis is weighted
                            ' against the chance that phase sampling itself would have produced
                            ' that direction.
                            If (Not BSDF.IsSpecular(bt.flags())) Then wt = MetroSampler8c.PowerHeuristic(1, pdfi, 1, hg.PDF(-w, -wis))
                            ' Tr(zp - thick, wis) attenuates over the depth between this vertex
                            ' and the exit interface.
                            result += beta * albedo * hg.p(-w, -wis) * wt * Tr(zp - thick, wis) * fi / pdfi

                            ' Sample phase function and update layered path state
                            Dim u As PointF2D = New PointF2D(RandUnit(), RandUnit())
                            Dim ps As PhaseFunctionSample = hg.Sample_p(-w, u)
                            If (ps.pdf = 0 Or ps.wi.Z = 0) Then Continue For
                            ' ps.p / ps.pdf is 1, so beta changes only by the albedo.
                            beta *= albedo * ps.p / ps.pdf
                            w = ps.wi
                            z = zp

                            ' Possibly terminate layered BSDF random walk with Russian roulette
                            If ((z < thick And w.Z > 0) Or (z > thick And w.Z < 0)) And Not BSDF.IsSpecular(bt.flags()) Then
                                Dim fExit As ColorF = bt.f(-w, wi, mode)
                                If (fExit <> ColorF.Zero) Then
                                    Dim exitPDF As Single = bt.Pdf(-w, wi, mode, BxDFReflTransFlags.Transmission)
                                    Dim wt2 As Single = MetroSampler8c.PowerHeuristic(1, ps.pdf, 1, exitPDF)
                                    result += beta * Tr(zp - thick, ps.wi) * fExit * wt2
                                End If
                            End If
                            Continue For
                        Else
                            z = Clamp(zp, 0, thickness)
                        End If
                    End If

                    ' At the exit depth the walk may only reflect back into the slab; leaving is
                    ' covered by the next-event terms.
                    If z = thick Then
                        ' Possibly scatter at the layer interface
                        uc = RandUnit()
                        Dim wir As Point3D, pdfir As Single, flags_ir As BxDFFlags, specularPathR As Boolean
                        Dim fr As ColorF = bt.Sample_f(-w, wir, uc, New PointF2D(RandUnit(), RandUnit()), pdfir, mode, flags_ir, specularPathR, BxDFReflTransFlags.Reflection)
                        ' Exit For abandons only this walk; the outer loop moves on to the next
                        ' sample.
                        If (fr = ColorF.Zero Or pdfir = 0 Or wir.Z = 0) Then Exit For
                        beta *= fr * Point3D.AbsCosTheta(wir) / pdfir
                        w = wir
                    Else
                        ' Account for scattering at appropriate interface
                        If (Not BSDF.IsSpecular(bn.flags())) Then
                            ' Add NEE contribution along presampled _wi_ direction
                            Dim wt As Single = 1
                            ' When bn is not specular, a next-event term joins w to the presampled
                            ' wis through bn, attenuated across the whole thickness, and it is
                            ' MIS-weighted only when bt is not specular either.
                            If (Not BSDF.IsSpecular(bt.flags())) Then wt = MetroSampler8c.PowerHeuristic(1, pdfi, 1, bn.Pdf(-w, -wis, mode, BxDFReflTransFlags.All))
                            result += beta * bn.f(-w, -wis, mode) * Point3D.AbsCosTheta(wis) * wt * Tr(thickness, wis) * fi / pdfi
                        End If

                        ' Sample random direction from BSDF at $pathBeta.z$
                        uc = RandUnit()
                        Dim u As PointF2D = New PointF2D(RandUnit(), RandUnit())
                        Dim wis2 As Point3D, pdfis As Single, flags_is As BxDFFlags, specularPath As Boolean
                        ' Reflection-only sampling at bn turns the path back toward the exit side.
                        Dim fis As ColorF = bn.Sample_f(-w, wis2, uc, u, pdfis, mode, flags_is, specularPath, BxDFReflTransFlags.Reflection)
                        If fis = ColorF.Zero Or pdfis = 0 Or wis2.Z = 0 Then Exit For
                        beta *= fis * Point3D.AbsCosTheta(wis2) / pdfis
                        w = wis2

                        ' Account for NEE direct subsurface scattering contribution
                        If (Not BSDF.IsSpecular(bt.flags())) Then
                            ' A further next-event term tries leaving through bt toward wi,
                            ' attenuated over the full thickness, with an MIS weight only when bn
                            ' is also non-specular.
                            Dim fsExit As ColorF = bt.f(-w, wi, mode)
                            If fsExit <> ColorF.Zero Then
                                Dim wt2 As Single = 1
                                If (Not BSDF.IsSpecular(bn.flags())) Then
                                    Dim exitPDF As Single = bt.Pdf(-w, wi, mode, BxDFReflTransFlags.Transmission)
                                    wt2 = MetroSampler8c.PowerHeuristic(1, pdfis, 1, exitPDF)
                                End If
                                result += beta * Tr(thickness, wis2) * fsExit * wt2
                            End If
                        End If
                    End If
                Next
            Next
            ' Averages over the walks; the nsamples copies of the direct reflection added earlier
            ' reduce to one.
            Return result / (nsamples)
        End Function
        ''' <summary>
        ''' Gives a stochastic estimate of the density Sample_f would have: a reflection term plus,
        ''' for each of nsamples trials, densities from sampled pairs of interface directions.
        ''' Because of RandUnit, repeated calls differ.
        ''' </summary>
        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf
            If (TwoSided And wo.Z < 0) Then
                wo = -wo
                wi = -wi
            End If
            Dim enteredTop As Boolean = TwoSided Or (wo.Z > 0)
            Dim pdfSum As Single = 0

            If (Point3D.SameHemisphere(wo, wi)) Then
                ' nsamples copies are added so that, after averaging, the entered interface's
                ' reflection density counts once.
                pdfSum += If(enteredTop, nsamples * top.Pdf(wo, wi, mode, BxDFReflTransFlags.Reflection), nsamples * bottom.Pdf(wo, wi, mode, BxDFReflTransFlags.Reflection))
            End If

            ' Evaluate sampling PDF of random walk subsurface scattering
            ' Declare common variables for layered BSDF sampling PDF computation

            For s As Integer = 0 To nsamples - 1
                If Point3D.SameHemisphere(wo, wi) Then
                    Dim wos As Point3D, wis As Point3D
                    Dim pdfos As Single
                    Dim pdfis As Single
                    Dim flags_os As BxDFFlags
                    Dim flags_is As BxDFFlags
                    Dim specularPathE As Boolean
                    Dim specularPath2 As Boolean
                    ' Evaluate layered BSDF sampling PDF when exiting the same hemisphere

                    ' Get pointers _enterInterface_ and _nonExitInterface_ for exiting hemisphere
                    Dim enterInterface As BxDF_Type
                    Dim nonExitInterface As BxDF_Type
                    ' In the reflection case, nonExitInterface is the interface facing wo and
                    ' enterInterface is the opposite one.
                    If (enteredTop) Then
                        enterInterface = bottom
                        nonExitInterface = top
                    Else
                        enterInterface = top
                        nonExitInterface = bottom
                    End If

                    ' Sample BRDF and accumulate PDF for non-exiting hemisphere
                    Dim fs As ColorF = nonExitInterface.Sample_f(wo, wis, RandUnit(), New PointF2D(RandUnit(), RandUnit()),
                                                                pdfis, mode, flags_is, specularPath2, BxDFReflTransFlags.Transmission)

                    ' The wi side is sampled with the reversed mode, to pair with the forward
                    ' sample taken from wo.
                    Dim fos As ColorF = nonExitInterface.Sample_f(wi, wos, RandUnit(), New PointF2D(RandUnit(), RandUnit()),
                                                                pdfos, If(mode = TransportMode.Radiance, TransportMode.Importance, TransportMode.Radiance), flags_os, specularPathE, BxDFReflTransFlags.Transmission)
                    If (fs <> ColorF.Zero And pdfis > 0 And fos <> ColorF.Zero And pdfos > 0) Then
                        ' If nonExitInterface has no non-specular part, the density is that of
                        ' enterInterface linking the two transmitted directions.
                        If (Not BSDF.IsNonSpecular(nonExitInterface.flags())) Then
                            ' Return _BxDF_ PDF if non-exit interface is specular
                            pdfSum += enterInterface.Pdf(-wis, -wos, mode)
                        Else
                            ' Return combined PDF if non-exit interface is non-specular
                            Dim wrs As Point3D, pdfrs As Single, flags_rs As BxDFFlags, specularPathR As Boolean
                            Dim rev_o As ColorF = enterInterface.Sample_f(-wis, wrs, RandUnit(), New PointF2D(RandUnit(), RandUnit()),
                                                                pdfrs, mode, flags_rs, specularPathR, BxDFReflTransFlags.All)
                            If (rev_o <> ColorF.Zero And pdfrs > 0) Then
                                If (Not BSDF.IsNonSpecular(enterInterface.flags())) Then
                                    pdfSum += nonExitInterface.Pdf(-wrs, wi, mode)
                                Else
                                    ' Otherwise two estimates are combined with the power
                                    ' heuristic: enterInterface's density between the transmitted
                                    ' directions, and nonExitInterface's density from the
                                    ' reflected direction to wi.
                                    Dim pdfis2 As Single = enterInterface.Pdf(-wis, -wos, mode, BxDFReflTransFlags.All)
                                    Dim w As Single = MetroSampler8c.PowerHeuristic(1, pdfos, 1, pdfis2)
                                    pdfSum += w * pdfis2
                                    Dim pdfos2 As Single = nonExitInterface.Pdf(-wrs, wi, mode, BxDFReflTransFlags.All)
                                    w = MetroSampler8c.PowerHeuristic(1, pdfrs, 1, pdfos2)
                                    pdfSum += w * pdfos2
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Evaluate layered BSDF sampling PDF when exiting the opposite hemisphere

                    ' Get pointers _enterInterface_ and _exitInterface_ for exiting hemisphere
                    Dim enterInterface As BxDF_Type
                    Dim exitInterface As BxDF_Type
                    If enteredTop Then
                        enterInterface = top
                        exitInterface = bottom
                    Else
                        enterInterface = bottom
                        exitInterface = top
                    End If

                    ' Compute PDF for sampling $f$ from $wi$ to $wo$
                    Dim uc As Single = RandUnit()
                    Dim u As PointF2D = New PointF2D(RandUnit(), RandUnit())
                    Dim wos As Point3D
                    Dim pdfos As Single
                    Dim flags_os As BxDFFlags
                    Dim specularPathE As Boolean
                    Dim fos As ColorF = enterInterface.Sample_f(wo, wos,
                                            uc, u, pdfos, mode, flags_os, specularPathE, BxDFReflTransFlags.All)

                    ' A sample that fails or reflects at the entrance adds nothing for this trial.
                    If Not (fos = ColorF.Zero Or pdfos = 0 Or wos.Z = 0 Or BSDF.IsReflective(flags_os)) Then
                        ' Figure out pdf for sampling $f$ from $wo$ to $wi$
                        uc = RandUnit()
                        u = New PointF2D(RandUnit(), RandUnit())
                        Dim wis As Point3D
                        Dim pdfis As Single
                        Dim flags_is As BxDFFlags
                        Dim specularPath2 As Boolean
                        Dim fis As ColorF = exitInterface.Sample_f(wi, wis, uc,
                                                                    u, pdfis, If(mode = TransportMode.Radiance, TransportMode.Importance, TransportMode.Radiance), flags_is, specularPath2, BxDFReflTransFlags.All)

                        If Not (fis = ColorF.Zero Or pdfis = 0 Or wis.Z = 0 Or BSDF.IsReflective(flags_is)) Then
                            ' Add pdf contribution based on $BxDF$ sampling
                            If (BSDF.IsSpecular(enterInterface.flags())) Then
                                pdfSum += exitInterface.Pdf(-wos, wi, mode)
                            ElseIf (BSDF.IsSpecular(exitInterface.flags())) Then
                                pdfSum += enterInterface.Pdf(wo, -wis, mode)
                            Else
                                pdfSum += (enterInterface.Pdf(wo, -wis, mode) + exitInterface.Pdf(-wos, wi, mode)) / 2
                            End If
                        End If
                    End If
                End If
            Next
            ' The averaged estimate is blended with the uniform-sphere density INV_4_PI using
            ' factor 0.9, so the result stays positive for every direction even when all trials
            ' add nothing.
            Return Lerp(0.9F, INV_4_PI, pdfSum / (nsamples))
        End Function
        Public Function GetGlossy() As Single Implements BxDF_Type.GetGlossy
            ' The slab is reported as glossy as its glossier interface.
            Return Math.Max(top.GetGlossy, bottom.GetGlossy)
        End Function
        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            ' Reports Diffuse when the combined flags carry a diffuse bit, and Reflect otherwise.
            If (flags() And BxDFFlags.Diffuse) <> 0 Then
                Return Ray.RayType.Diffuse
            Else
                Return Ray.RayType.Reflect
            End If
        End Function

        ''' <summary>
        ''' Reflection is always set. Specular follows the top interface only; Diffuse is set when
        ''' either interface is diffuse or the albedo is nonzero, and Glossy only when Diffuse is
        ''' not; Transmission needs both interfaces to transmit.
        ''' </summary>
        Public Overloads Function flags() As BxDFFlags Implements BxDF_Type.flags
            Dim f As BxDFFlags = top.flags()
            Dim fb As BxDFFlags = bottom.flags()
            Dim result As BxDFFlags = BxDFFlags.Reflection
            If (BSDF.IsSpecular(f)) Then result = result Or BxDFFlags.Specular
            If ((BSDF.IsDiffuse(f)) Or (BSDF.IsDiffuse(fb)) Or (Me.albedo <> ColorF.Zero)) Then
                result = result Or BxDFFlags.Diffuse
            ElseIf ((BSDF.IsGlossy(f)) Or (BSDF.IsGlossy(fb))) Then
                result = result Or BxDFFlags.Glossy
            End If
            If ((BSDF.IsTransmissive(f)) And (BSDF.IsTransmissive(fb))) Then
                result = result Or BxDFFlags.Transmission
            End If

            Return result
        End Function

        Public Function GetOpacity() As ColorF Implements BxDF_Type.GetOpacity
            Return Color.ColorF.One
        End Function


        Public Sub Regularize() Implements BxDF_Type.Regularize
            ' Forwards to both interfaces; the slab itself has no parameters to change here.
            top.Regularize()
            bottom.Regularize()
        End Sub
    End Structure
End Namespace
