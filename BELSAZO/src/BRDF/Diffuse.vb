Imports BELSAZO.Color
Imports BELSAZO.Engine.Render.MultiplexedMLT

Namespace BRDF

    ''' <summary>
    ''' Lambertian reflection: R/π on the side of wo, nothing through the surface.
    ''' </summary>
    Public Structure Diffuse
        Implements BxDF_Type
        ''' <summary>
        ''' Reflectivity per channel. f returns R times INV_PI for any pair of directions on one
        ''' side, so an R of 0.5 gives about 0.159.
        ''' </summary>
        Public R As ColorF 'Reflectivity spectrum

        ''' <summary>
        ''' BRDF reads N, V and L from this session. Sample_f, f and Pdf use only their arguments.
        ''' </summary>
        Private m_rendersession As RenderSession
        Public Sub New(ByVal _renderSession As RenderSession,
                       ByVal _R As ColorF)
            m_rendersession = _renderSession
            R = _R
        End Sub

        Public Function BRDF() As ColorF Implements BxDF_Type.BRDF
            ' The frame built from N puts V and L in local coordinates, where Z is the cosine to
            ' the normal, as f and SameHemisphere expect.
            Dim NLF As Frame = Frame.FromZ(m_rendersession.N)
            Dim wo As Point3D = NLF.ToLocal(m_rendersession.V)
            Dim wi As Point3D = NLF.ToLocal(m_rendersession.L)
            ' A light direction lying in the surface plane gets no contribution.
            If wi.Z = 0.0F Then Return ColorF.Zero

            ' The absolute value lets a light below the surface still scale the result. f then
            ' decides whether V and L share a side.
            Dim AbsNDotL As Single = Math.Abs(m_rendersession.N.DOT(m_rendersession.L))
            Return f(wo, wi, TransportMode.Radiance) * AbsNDotL
        End Function

        Public Function Sample_f(ByVal wo As Point3D, ByRef wi As Point3D, ByVal uc As Single, ByVal u As PointF2D,
            ByRef pdf As Single, ByVal mode As TransportMode, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As ColorF Implements BxDF_Type.Sample_f
            ' Without Reflection in sampleFlags, wi, pdf and flags are left as the caller passed
            ' them.
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then Return ColorF.Zero
            ' Cosine-weighted direction, moved to wo's side of the surface
            wi = Point3D.SampleCosineHemisphere(u)
            ' The flip puts wi on wo's side, so SameHemisphere in f holds. When wo.Z is exactly 0,
            ' no flip happens.
            If (wo.Z < 0) Then wi.Z *= -1
            ' The density uses |cos| of the final wi, so the flip does not change it, and it
            ' equals what Pdf returns for the same pair.
            pdf = Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
            flags = BxDFFlags.DiffuseReflection
            Return f(wo, wi, mode)
        End Function

        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            If Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
            Return Me.R * INV_PI
        End Function

        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf
            ' This mirrors the rejection cases of Sample_f and f, so sampling and evaluation agree
            ' on where the density is zero.
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Or Not Point3D.SameHemisphere(wo, wi) Then Return 0.0F
            Return Point3D.CosineHemispherePdf(Point3D.AbsCosTheta(wi))
        End Function

        Public Function flags() As BxDFFlags Implements BxDF_Type.flags
            ' A black R reports Unset, so callers see no lobe at all.
            Return If(Me.R <> ColorF.Zero, BxDFFlags.DiffuseReflection, BxDFFlags.Unset)
        End Function

        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            Return Ray.RayType.Diffuse
        End Function

        Public Function GetGlossy() As Single Implements BxDF_Type.GetGlossy
            Return 0
        End Function

        Public Function GetOpacity() As ColorF Implements BxDF_Type.GetOpacity
            Return Color.ColorF.One
        End Function

        Public Sub Regularize() Implements BxDF_Type.Regularize
            ' Nothing to do
        End Sub
    End Structure

End Namespace
