Imports BELSAZO.Color
Imports BELSAZO.Engine.Render.MultiplexedMLT

Namespace BRDF

    ''' <summary>
    ''' Metal: Torrance-Sparrow reflection over a Trowbridge-Reitz distribution with the complex
    ''' Fresnel term of eta and k, tinted by R. Nearly zero alphas give a perfect mirror.
    ''' </summary>
    Public Structure Conductor
        Implements BxDF_Type
        Public R As ColorF 'Tint of the reflection
        Public eta As ColorF
        Public k As ColorF
        Dim mfDistrib As TrowbridgeReitzDistribution

        Private m_rendersession As RenderSession
        ''' <summary>
        ''' BRDF reads N, V and L from this session. Sample_f, f and Pdf use only the directions
        ''' they are given.
        ''' </summary>
        Public Sub New(ByVal _renderSession As RenderSession,
                       ByVal _R As ColorF,
                       ByVal _alphaU As Single,
                       ByVal _alphaV As Single,
                       ByVal _eta As ColorF,
                       ByVal _k As ColorF)
            m_rendersession = _renderSession
            R = _R
            mfDistrib = New TrowbridgeReitzDistribution(_alphaU, _alphaV)
            eta = _eta
            k = _k
        End Sub

        ''' <summary>
        ''' Forwards to the distribution's conversion, so callers can turn a roughness into the
        ''' alphas this constructor takes.
        ''' </summary>
        Public Shared Function TrowbridgeReitzDistribution_RoughnessToAlpha(ByVal roughness As Single, ByVal customAlpha As Boolean) As Single
            Return TrowbridgeReitzDistribution.RoughnessToAlpha(roughness, customAlpha)
        End Function

        ''' <summary>
        ''' Evaluates f for the session's V and L, both in a local frame built from N, and
        ''' multiplies by |N·L|. A perfect mirror returns zero here because f does, so its light
        ''' only arrives through Sample_f.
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
            ' Only a reflection lobe exists. A transmission-only request returns zero and leaves
            ' wi, pdf and flags untouched.
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then Return ColorF.Zero
            If mfDistrib.EffectivelySmooth() Then
                ' Perfect mirror: the value is divided by |cos| so the integrator's cosine cancels.
                wi = New Point3D(-wo.X, -wo.Y, wo.Z)
                ' For the mirror, pdf 1 is the discrete choice of its single direction, which
                ' SpecularReflection marks, not a density.
                pdf = 1
                flags = BxDFFlags.SpecularReflection
                ' wi mirrors wo, so both have the same cosine. Example: cos 0.5 gives R·F/0.5 =
                ' 2·R·F, and the integrator's 0.5 brings it back to R·F.
                Return R * FrComplex(Point3D.AbsCosTheta(wi), eta, k) / Point3D.AbsCosTheta(wi)
            End If
            ' A grazing wo would make the density below divide by zero.
            If wo.Z = 0 Then Return ColorF.Zero
            ' Sample a visible microfacet normal and reflect about it
            Dim wm As Point3D = mfDistrib.Sample_wm(wo, u)
            wi = Reflect(wo, wm)
            ' Reflecting about a steep microfacet can send wi below the surface, which has no
            ' reflected value.
            If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
            ' Converts the density over microfacet normals into a density over reflected
            ' directions. Example: PDF 2 and wo·wm = 0.5 give 2/(4·0.5) = 1.
            pdf = mfDistrib.PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm)))
            flags = BxDFFlags.GlossyReflection
            Return Microfacet(wo, wi, wm)
        End Function

        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            ' A mirror's delta lobe cannot be hit by an evaluated pair, and a conductor has
            ' nothing between hemispheres.
            If Not Point3D.SameHemisphere(wo, wi) Or mfDistrib.EffectivelySmooth() Then Return ColorF.Zero
            Dim wm As Point3D = wi + wo
            ' When wi = -wo the sum has no direction.
            If wm.LengthSquared() = 0 Then Return ColorF.Zero
            Return Microfacet(wo, wi, wm.NormalizeFun())
        End Function

        ''' <summary>
        ''' D · F · G / (4 cos_i cos_o) for the half vector wm.
        ''' </summary>
        Private Function Microfacet(ByVal wo As Point3D, ByVal wi As Point3D, ByVal wm As Point3D) As ColorF
            Dim cosTheta_o As Single = Point3D.AbsCosTheta(wo)
            Dim cosTheta_i As Single = Point3D.AbsCosTheta(wi)
            If cosTheta_i = 0 Or cosTheta_o = 0 Then Return ColorF.Zero
            ' Fresnel uses the angle to the microfacet normal, not to the surface normal.
            Dim Fr As ColorF = FrComplex(Math.Abs(wo.DOT(wm)), eta, k)
            ' Example: D = 1, G = 0.8, both cosines 0.5 give 0.8/(4·0.25) = 0.8, times R·Fr.
            Return R * Fr * (mfDistrib.D(wm) * mfDistrib.G(wo, wi) / (4 * cosTheta_i * cosTheta_o))
        End Function

        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf
            ' Keeps the same gating as Sample_f, so both agree on which requests have density.
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then Return 0.0F
            If Not Point3D.SameHemisphere(wo, wi) Or mfDistrib.EffectivelySmooth() Then Return 0.0F
            Dim wm As Point3D = wo + wi
            If wm.LengthSquared() = 0 Then Return 0.0F
            ' When wo and wi are both below the surface their sum points down; flipping it onto
            ' the +Z side keeps it in the hemisphere the distribution covers.
            wm = Point3D.FaceForward(wm.NormalizeFun(), New Point3D(0, 0, 1))
            Return mfDistrib.PDF(wo, wm) / (4 * Math.Abs(wo.DOT(wm)))
        End Function

        Public Function flags() As BxDFFlags Implements BxDF_Type.flags
            ' Uses the same smoothness test as Sample_f, f and Pdf.
            Return If(mfDistrib.EffectivelySmooth(), BxDFFlags.SpecularReflection, BxDFFlags.GlossyReflection)
        End Function

        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            Return Ray.RayType.Reflect
        End Function

        Public Function GetGlossy() As Single Implements BxDF_Type.GetGlossy
            Return mfDistrib.Glossy()
        End Function

        Public Function GetOpacity() As ColorF Implements BxDF_Type.GetOpacity
            ' Metal is fully opaque.
            Return Color.ColorF.One
        End Function

        Public Sub Regularize() Implements BxDF_Type.Regularize
            ' Every roughness-dependent method reads mfDistrib, so this single call affects them
            ' all.
            mfDistrib.Regularize()
        End Sub
    End Structure

End Namespace
