Imports BELSAZO.Color
Imports BELSAZO.Engine.Render.MultiplexedMLT

Namespace BRDF

    ''' <summary>
    ''' Interface between two dielectrics of relative index eta: Fresnel-weighted reflection and
    ''' refraction, over a Trowbridge-Reitz distribution or perfectly smooth. color is the opacity
    ''' read from the opacity map; the transmitted part is tinted by its complement.
    ''' </summary>
    Public Structure Dielectric
        Implements BxDF_Type
        ''' <summary>
        ''' Relative index. Sample_f, f and Pdf treat eta 1 like the smooth case, and flags then
        ''' drop Reflection.
        ''' </summary>
        Public eta As Single
        ''' <summary>
        ''' Transmittance uses 1 - color, so opacity 0.25 passes 0.75 of the transmitted light.
        ''' Reflected light is never tinted.
        ''' </summary>
        Public color As ColorF 'Opacity, map intensity applied
        Public color_NoIntensity As ColorF 'Opacity colour without the map intensity
        Public intensity As Single 'Opacity map intensity
        Dim mfDistrib As TrowbridgeReitzDistribution

        ''' <summary>
        ''' Only BRDF reads the session.
        ''' </summary>
        Private m_rendersession As RenderSession
        Public Sub New(ByVal _renderSession As RenderSession,
                       ByVal _alphaU As Single,
                       ByVal _alphaV As Single,
                       ByVal _eta As Single,
                       ByVal _color As ColorF,
                       ByVal _color_NoIntensity As ColorF,
                       ByVal _intensity As Single)
            m_rendersession = _renderSession
            mfDistrib = New TrowbridgeReitzDistribution(_alphaU, _alphaV)
            eta = _eta
            color = _color
            color_NoIntensity = _color_NoIntensity
            intensity = _intensity
        End Sub

        Public Shared Function TrowbridgeReitzDistribution_RoughnessToAlpha(ByVal roughness As Single, ByVal customAlpha As Boolean) As Single
            Return TrowbridgeReitzDistribution.RoughnessToAlpha(roughness, customAlpha)
        End Function

        ''' <summary>
        ''' Share of the transmitted light that is not absorbed.
        ''' </summary>
        Private Function Transmittance() As ColorF
            Return ColorF.One - color
        End Function

        ''' <summary>
        ''' Same evaluation as the conductor's. It is zero whenever eta is 1 or the distribution is
        ''' smooth, because f is.
        ''' </summary>
        Public Function BRDF() As ColorF Implements BxDF_Type.BRDF
            Dim NLF As Frame = Frame.FromZ(m_rendersession.N)
            Dim wo As Point3D = NLF.ToLocal(m_rendersession.V)
            Dim wi As Point3D = NLF.ToLocal(m_rendersession.L)
            If wi.Z = 0.0F Then Return ColorF.Zero

            Dim AbsNDotL As Single = Math.Abs(m_rendersession.N.DOT(m_rendersession.L))
            Return f(wo, wi, TransportMode.Radiance) * AbsNDotL
        End Function

        Public Function Sample_f(ByVal wo As Point3D, ByRef wi As Point3D, ByVal uc As Single, ByVal u As PointF2D,
            ByRef pdf As Single, ByVal mode As TransportMode, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As ColorF Implements BxDF_Type.Sample_f
            Dim etap As Single
            ' eta 1 takes this branch whatever the roughness, which matches f and Pdf returning
            ' zero in that case.
            If eta = 1 Or mfDistrib.EffectivelySmooth() Then
                ' Perfect specular interface: reflect or refract in proportion to Fresnel
                Dim R As Single = FrDielectric(Point3D.CosTheta(wo), eta), T As Single = 1 - R
                ' Copies let a masked lobe drop out of the choice while the returned value still
                ' uses the full R or T. Example: R 0.04, T 0.96 reflect when uc < 0.04 with pdf
                ' 0.04. With transmission masked, the ratio is 1, so the sample always reflects
                ' with pdf 1.
                Dim pr As Single = R, pt As Single = T
                If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then pr = 0
                If (sampleFlags And BxDFReflTransFlags.Transmission) = 0 Then pt = 0
                If pr = 0 And pt = 0 Then Return ColorF.Zero
                If uc < pr / (pr + pt) Then
                    wi = New Point3D(-wo.X, -wo.Y, wo.Z)
                    pdf = pr / (pr + pt)
                    flags = BxDFFlags.SpecularReflection
                    ' Reflection is a grey Fresnel value divided by |cos| so the integrator's
                    ' cosine cancels.
                    Return New ColorF(R / Point3D.AbsCosTheta(wi))
                End If
                ' A failed Refract, as in total internal reflection, returns zero rather than
                ' falling back to reflection. On success it sets etap for the radiance scaling.
                If Not Refract(wo, New Point3D(0, 0, 1), eta, etap, wi) Then Return ColorF.Zero
                Dim ft As Single = T / Point3D.AbsCosTheta(wi)
                ' Radiance is compressed by the squared relative index on transmission.
                If mode = TransportMode.Radiance Then ft /= Sqr(etap)
                ' Discrete lobe probability, not a density, as the Specular flag marks.
                pdf = pt / (pr + pt)
                flags = BxDFFlags.SpecularTransmission
                Return Transmittance() * ft
            End If

            ' Rough interface: sample a visible microfacet normal
            Dim wm As Point3D = mfDistrib.Sample_wm(wo, u)
            ' Fresnel at the sampled microfacet decides the lobe odds, exactly as Pdf recomputes
            ' them.
            Dim Rm As Single = FrDielectric(wo.DOT(wm), eta), Tm As Single = 1 - Rm
            Dim prm As Single = Rm, ptm As Single = Tm
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then prm = 0
            If (sampleFlags And BxDFReflTransFlags.Transmission) = 0 Then ptm = 0
            If prm = 0 And ptm = 0 Then Return ColorF.Zero
            If uc < prm / (prm + ptm) Then
                wi = Reflect(wo, wm)
                If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
                ' Visible-normal density, times the reflection Jacobian, times the chance of
                ' picking this lobe.
                pdf = mfDistrib.PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm))) * prm / (prm + ptm)
                flags = BxDFFlags.GlossyReflection
                ' SameHemisphere above ensures both signed cosines have the same sign, so the
                ' denominator is positive.
                Return New ColorF(mfDistrib.D(wm) * mfDistrib.G(wo, wi) * Rm / (4 * Point3D.CosTheta(wi) * Point3D.CosTheta(wo)))
            End If
            ' A transmitted direction must exist, cross to the other side and not graze, or there
            ' is no value.
            If Not Refract(wo, wm, eta, etap, wi) OrElse Point3D.SameHemisphere(wo, wi) Or wi.Z = 0 Then Return ColorF.Zero
            ' Squared generalized half-vector term, shared by the Jacobian and the value below.
            Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap)
            ' Jacobian from microfacet normal to transmitted direction
            Dim dwm_dwi As Single = Math.Abs(wi.DOT(wm)) / denom
            ' Visible-normal density, times the refraction Jacobian, times the transmission lobe's
            ' probability.
            pdf = mfDistrib.PDF(wo, wm) * dwm_dwi * ptm / (prm + ptm)
            Dim ftm As Single = Tm * mfDistrib.D(wm) * mfDistrib.G(wo, wi) * Math.Abs(wi.DOT(wm) * wo.DOT(wm) / (Point3D.CosTheta(wi) * Point3D.CosTheta(wo) * denom))
            ' Radiance scaling only; importance transport skips it.
            If mode = TransportMode.Radiance Then ftm /= Sqr(etap)
            flags = BxDFFlags.GlossyTransmission
            Return Transmittance() * ftm
        End Function

        ''' <summary>
        ''' Generalized half vector of wo and wi, facing +Z. False for grazing or back-facing
        ''' configurations, which have no value and no density.
        ''' </summary>
        Private Function HalfVector(ByVal wo As Point3D, ByVal wi As Point3D, ByRef wm As Point3D, ByRef etap As Single) As Boolean
            ' Signed cosines tell whether wi crosses the surface and from which side wo comes.
            Dim cosTheta_o As Single = Point3D.CosTheta(wo), cosTheta_i As Single = Point3D.CosTheta(wi)
            etap = 1
            ' Crossing from above uses eta, from below 1/eta; a same-side pair keeps etap 1,
            ' giving the plain half vector wi + wo. Example: eta 1.5 with wo above gives wm =
            ' 1.5·wi + wo.
            If cosTheta_i * cosTheta_o <= 0 Then etap = If(cosTheta_o > 0, eta, 1 / eta)
            wm = wi * etap + wo
            ' Zero cosines also pass the test above, so they are rejected here.
            If cosTheta_i = 0 Or cosTheta_o = 0 Or wm.LengthSquared() = 0 Then Return False
            wm = Point3D.FaceForward(wm.NormalizeFun(), New Point3D(0, 0, 1))
            ' Discard backfacing microfacets
            Return Not (wm.DOT(wi) * cosTheta_i < 0 Or wm.DOT(wo) * cosTheta_o < 0)
        End Function

        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            ' Specular lobes are deltas that evaluation cannot hit.
            If eta = 1 Or mfDistrib.EffectivelySmooth() Then Return ColorF.Zero
            Dim wm As Point3D, etap As Single
            ' Invalid or back-facing pairs have no value, matching Pdf.
            If Not HalfVector(wo, wi, wm, etap) Then Return ColorF.Zero
            Dim Fr As Single = FrDielectric(wo.DOT(wm), eta)
            If Point3D.SameHemisphere(wo, wi) Then
                ' Reflection uses |4·cos_i·cos_o| because wo and wi may both lie below the
                ' surface.
                Return New ColorF(mfDistrib.D(wm) * mfDistrib.G(wo, wi) * Fr / Math.Abs(4 * Point3D.CosTheta(wi) * Point3D.CosTheta(wo)))
            End If
            ' Cosines are folded in here, so the transmitted value needs only one division.
            Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap) * Point3D.CosTheta(wi) * Point3D.CosTheta(wo)
            Dim ft As Single = mfDistrib.D(wm) * (1 - Fr) * mfDistrib.G(wo, wi) * Math.Abs(wi.DOT(wm) * wo.DOT(wm) / denom)
            ' Same radiance scaling as the transmission branches of Sample_f.
            If mode = TransportMode.Radiance Then ft /= Sqr(etap)
            Return Transmittance() * ft
        End Function

        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf
            ' Specular lobes carry no density to evaluate, mirroring f.
            If eta = 1 Or mfDistrib.EffectivelySmooth() Then Return 0.0F
            Dim wm As Point3D, etap As Single
            If Not HalfVector(wo, wi, wm, etap) Then Return 0.0F
            ' Same lobe probabilities as Sample_f
            Dim R As Single = FrDielectric(wo.DOT(wm), eta), T As Single = 1 - R
            ' Masking must match Sample_f, or Pdf(wo, wi) would disagree with the density that
            ' produced wi.
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then R = 0
            If (sampleFlags And BxDFReflTransFlags.Transmission) = 0 Then T = 0
            If R = 0 And T = 0 Then Return 0.0F
            If Point3D.SameHemisphere(wo, wi) Then
                ' Reflection half of the density, the same product as in Sample_f.
                Return mfDistrib.PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm))) * R / (R + T)
            End If
            Dim denom As Single = Sqr(wi.DOT(wm) + wo.DOT(wm) / etap)
            ' Transmission half: the same Jacobian as the rough refraction in Sample_f, without
            ' dwm_dwi stored separately.
            Return mfDistrib.PDF(wo, wm) * Math.Abs(wi.DOT(wm)) / denom * T / (R + T)
        End Function

        Public Function flags() As BxDFFlags Implements BxDF_Type.flags
            ' With eta 1 only transmission is reported, because such an interface does not bend or
            ' reflect in these methods.
            Dim result As BxDFFlags = If(eta = 1, BxDFFlags.Transmission, BxDFFlags.Reflection Or BxDFFlags.Transmission)
            Return result Or If(mfDistrib.EffectivelySmooth(), BxDFFlags.Specular, BxDFFlags.Glossy)
        End Function

        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            Return Ray.RayType.Refraction
        End Function

        Public Function GetGlossy() As Single Implements BxDF_Type.GetGlossy
            Return mfDistrib.Glossy()
        End Function

        Public Function GetOpacity() As ColorF Implements BxDF_Type.GetOpacity
            ' Opacity is the map colour with intensity applied, the same value that tints
            ' transmission through Transmittance.
            Return color
        End Function

        Public Sub Regularize() Implements BxDF_Type.Regularize
            mfDistrib.Regularize()
        End Sub
    End Structure

End Namespace
