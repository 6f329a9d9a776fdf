Imports BELSAZO.Color
Imports BELSAZO.Engine.Render.MultiplexedMLT

Namespace BRDF

    ''' <summary>
    ''' Thin dielectric sheet of index eta: specular reflection, summed over the internal
    ''' bounces, and straight transmission without bending. color is the opacity read from the
    ''' opacity map; the transmitted part is tinted by its complement.
    ''' </summary>
    Public Structure ThinDielectric
        Implements BxDF_Type
        Public eta As Single
        Public color As ColorF 'Opacity, map intensity applied
        Public color_NoIntensity As ColorF 'Opacity colour without the map intensity
        Public intensity As Single 'Opacity map intensity

        Private m_rendersession As RenderSession
        Public Sub New(ByVal _renderSession As RenderSession,
                       ByVal _eta As Single,
                       ByVal _color As ColorF,
                       ByVal _color_NoIntensity As ColorF,
                       ByVal _intensity As Single)
            m_rendersession = _renderSession
            eta = _eta
            color = _color
            color_NoIntensity = _color_NoIntensity
            intensity = _intensity
        End Sub

        Public Function BRDF() As ColorF Implements BxDF_Type.BRDF
            ' Both lobes are deltas, so a given light direction is never hit.
            Return ColorF.Zero
        End Function

        Public Function Sample_f(ByVal wo As Point3D, ByRef wi As Point3D, ByVal uc As Single, ByVal u As PointF2D,
            ByRef pdf As Single, ByVal mode As TransportMode, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As ColorF Implements BxDF_Type.Sample_f
            Dim R As Single = FrDielectric(Point3D.AbsCosTheta(wo), eta), T As Single = 1 - R
            ' Add the light that bounces inside the sheet before leaving either side
            If R < 1 Then
                R += Sqr(T) * R / (1 - Sqr(R))
                T = 1 - R
            End If
            Dim pr As Single = R, pt As Single = T
            If (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then pr = 0
            If (sampleFlags And BxDFReflTransFlags.Transmission) = 0 Then pt = 0
            If pr = 0 And pt = 0 Then Return ColorF.Zero
            If uc < pr / (pr + pt) Then
                wi = New Point3D(-wo.X, -wo.Y, wo.Z)
                pdf = pr / (pr + pt)
                flags = BxDFFlags.SpecularReflection
                Return New ColorF(R / Point3D.AbsCosTheta(wi))
            End If
            wi = -wo
            pdf = pt / (pr + pt)
            flags = BxDFFlags.SpecularTransmission
            Return (ColorF.One - color) * (T / Point3D.AbsCosTheta(wi))
        End Function

        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            Return ColorF.Zero
        End Function

        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf
            Return 0.0F
        End Function

        Public Function flags() As BxDFFlags Implements BxDF_Type.flags
            Return BxDFFlags.Reflection Or BxDFFlags.Transmission Or BxDFFlags.Specular
        End Function

        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            Return Ray.RayType.Refraction
        End Function

        Public Function GetGlossy() As Single Implements BxDF_Type.GetGlossy
            Return 1
        End Function

        Public Function GetOpacity() As ColorF Implements BxDF_Type.GetOpacity
            Return color
        End Function

        Public Sub Regularize() Implements BxDF_Type.Regularize
            ' Nothing to do
        End Sub
    End Structure

End Namespace
