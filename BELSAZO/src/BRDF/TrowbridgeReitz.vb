Imports BELSAZO.Color

Namespace BRDF

    ''' <summary>
    ''' Anisotropic Trowbridge-Reitz (GGX) distribution of microfacet normals in the local shading
    ''' frame (+Z is the normal). alpha_x and alpha_y are the roughness along X and Y.
    ''' </summary>
    Public Structure TrowbridgeReitzDistribution
        Public alpha_x As Single
        Public alpha_y As Single

        Public Sub New(ByVal ax As Single, ByVal ay As Single)
            alpha_x = ax
            alpha_y = ay
            ' A rough surface keeps alphas above 1e-4 so D stays finite.
            If Not EffectivelySmooth() Then
                alpha_x = Math.Max(alpha_x, 0.0001F)
                alpha_y = Math.Max(alpha_y, 0.0001F)
            End If
        End Sub

        ''' <summary>
        ''' Below 1e-3 the surface is handled as a perfect mirror or a perfect refractor.
        ''' </summary>
        Public Function EffectivelySmooth() As Boolean
            Return Math.Max(alpha_x, alpha_y) < 0.001F
        End Function

        Public Function D(ByVal wm As Point3D) As Single
            Dim tan2Theta As Single = Point3D.Tan2Theta(wm)
            If Single.IsInfinity(tan2Theta) Then Return 0
            Dim cos4Theta As Single = Sqr(Point3D.Cos2Theta(wm))
            If cos4Theta < 1.0E-16F Then Return 0
            Dim e As Single = tan2Theta * (Sqr(Point3D.CosPhi(wm) / alpha_x) + Sqr(Point3D.SinPhi(wm) / alpha_y))
            Return CSng(1 / (Math.PI * alpha_x * alpha_y * cos4Theta * Sqr(1 + e)))
        End Function

        Public Function Lambda(ByVal w As Point3D) As Single
            Dim tan2Theta As Single = Point3D.Tan2Theta(w)
            If Single.IsInfinity(tan2Theta) Then Return 0
            Dim alpha2 As Single = Sqr(Point3D.CosPhi(w) * alpha_x) + Sqr(Point3D.SinPhi(w) * alpha_y)
            Return CSng((Math.Sqrt(1 + alpha2 * tan2Theta) - 1) / 2)
        End Function

        Public Function G1(ByVal w As Point3D) As Single
            Return 1 / (1 + Lambda(w))
        End Function

        ''' <summary>
        ''' Height-correlated masking-shadowing of the pair wo, wi.
        ''' </summary>
        Public Function G(ByVal wo As Point3D, ByVal wi As Point3D) As Single
            Return 1 / (1 + Lambda(wo) + Lambda(wi))
        End Function

        ''' <summary>
        ''' Distribution of normals visible from w.
        ''' </summary>
        Public Function D(ByVal w As Point3D, ByVal wm As Point3D) As Single
            Return G1(w) / Point3D.AbsCosTheta(w) * D(wm) * Math.Abs(w.DOT(wm))
        End Function

        ''' <summary>
        ''' Density of Sample_wm, over microfacet normals.
        ''' </summary>
        Public Function PDF(ByVal w As Point3D, ByVal wm As Point3D) As Single
            Return D(w, wm)
        End Function

        ''' <summary>
        ''' Samples a normal visible from w.
        ''' </summary>
        Public Function Sample_wm(ByVal w As Point3D, ByVal u As PointF2D) As Point3D
            ' Transform w to the hemispherical configuration
            Dim wh As Point3D = New Point3D(alpha_x * w.X, alpha_y * w.Y, w.Z).NormalizeFun()
            If wh.Z < 0 Then wh = -wh
            ' Orthonormal basis around wh
            Dim T1 As Point3D = If(wh.Z < 0.99999F, (New Point3D(0, 0, 1) * wh).NormalizeFun(), New Point3D(1, 0, 0))
            Dim T2 As Point3D = wh * T1
            ' Uniform point on the disk, warped to the visible part of the hemisphere
            Dim p As PointF2D = PointF2D.SampleUniformDiskPolar(u)
            Dim h As Single = CSng(Math.Sqrt(1 - Sqr(p.X)))
            p.Y = Lerp((1 + wh.Z) / 2, h, p.Y)
            ' Reproject to the hemisphere and back to the ellipsoid configuration
            Dim pz As Single = CSng(Math.Sqrt(Math.Max(0, 1 - p.LengthSquared())))
            Dim nh As Point3D = p.X * T1 + p.Y * T2 + pz * wh
            Return New Point3D(alpha_x * nh.X, alpha_y * nh.Y, Math.Max(0.000001F, nh.Z)).NormalizeFun()
        End Function

        ''' <summary>
        ''' Raises alphas below 0.3 for path regularization, as PathVertex does.
        ''' </summary>
        Public Sub Regularize()
            If alpha_x < 0.3F Then alpha_x = Clamp(2 * alpha_x, 0.1F, 0.3F)
            If alpha_y < 0.3F Then alpha_y = Clamp(2 * alpha_y, 0.1F, 0.3F)
        End Sub

        ''' <summary>
        ''' Glossiness in the scale of PathVertex.TrowbridgeReitzDistribution_RoughnessToAlpha:
        ''' 1 for a mirror, 0 for alpha 1 or more.
        ''' </summary>
        Public Function Glossy() As Single
            Return Sqr(1 - Math.Min(1, Math.Max(alpha_x, alpha_y)))
        End Function

        ''' <summary>
        ''' Maps a roughness in [0, 1] to alpha: sqrt(roughness), or with customAlpha the
        ''' log-polynomial fit of the older remap.
        ''' </summary>
        Public Shared Function RoughnessToAlpha(ByVal roughness As Single, ByVal customAlpha As Boolean) As Single
            If Not customAlpha Then Return CSng(Math.Sqrt(roughness))
            Dim x As Double = Math.Log(Math.Max(roughness, 0.001))
            Return CSng(1.62142 + 0.819955 * x + 0.1734 * x * x + 0.0171201 * x * x * x + 0.000640711 * x * x * x * x)
        End Function

    End Structure

    ''' <summary>
    ''' Fresnel terms and mirror/refraction directions of the local shading frame.
    ''' </summary>
    Friend Module modBxDF

        ''' <summary>
        ''' Mirror of wo about n, both pointing away from the surface.
        ''' </summary>
        Public Function Reflect(ByVal wo As Point3D, ByVal n As Point3D) As Point3D
            Return -wo + 2 * wo.DOT(n) * n
        End Function

        ''' <summary>
        ''' Refracts wi through the normal n with relative index eta (inside over outside). From
        ''' inside (wi·n &lt; 0) the ratio is inverted; etap returns the ratio used. False on
        ''' total internal reflection.
        ''' </summary>
        Public Function Refract(ByVal wi As Point3D, ByVal n As Point3D, ByVal eta As Single, ByRef etap As Single, ByRef wt As Point3D) As Boolean
            Dim cosTheta_i As Single = n.DOT(wi)
            If cosTheta_i < 0 Then
                eta = 1 / eta
                cosTheta_i = -cosTheta_i
                n = -n
            End If
            Dim sin2Theta_t As Single = Math.Max(0, 1 - Sqr(cosTheta_i)) / Sqr(eta)
            If sin2Theta_t >= 1 Then Return False
            Dim cosTheta_t As Single = SafeSqrt(1 - sin2Theta_t)
            wt = -wi / eta + (cosTheta_i / eta - cosTheta_t) * n
            etap = eta
            Return True
        End Function

        ''' <summary>
        ''' Unpolarized Fresnel reflectance of a dielectric interface.
        ''' </summary>
        Public Function FrDielectric(ByVal cosTheta_i As Single, ByVal eta As Single) As Single
            cosTheta_i = Clamp(cosTheta_i, -1, 1)
            If cosTheta_i < 0 Then
                eta = 1 / eta
                cosTheta_i = -cosTheta_i
            End If
            Dim sin2Theta_t As Single = (1 - Sqr(cosTheta_i)) / Sqr(eta)
            If sin2Theta_t >= 1 Then Return 1
            Dim cosTheta_t As Single = SafeSqrt(1 - sin2Theta_t)
            Dim r_parl As Single = (eta * cosTheta_i - cosTheta_t) / (eta * cosTheta_i + cosTheta_t)
            Dim r_perp As Single = (cosTheta_i - eta * cosTheta_t) / (cosTheta_i + eta * cosTheta_t)
            Return (Sqr(r_parl) + Sqr(r_perp)) / 2
        End Function

        ''' <summary>
        ''' Conductor Fresnel per channel from index eta and absorption k, with the formula of
        ''' Material.Conductor.FresnelConductor. The result is spectral when eta is.
        ''' </summary>
        Public Function FrComplex(ByVal cosTheta_i As Single, ByVal eta As ColorF, ByVal k As ColorF) As ColorF
            Dim result As ColorF = eta
            For i As Integer = 0 To If(eta.is_spectrum, 3, 2)
                Dim eta2k2 As Single = eta(i) * eta(i) + k(i) * k(i)
                Dim t0 As Single = 2 * eta(i) * cosTheta_i
                Dim t1 As Single = cosTheta_i * cosTheta_i
                Dim Rs As Single = (eta2k2 * t1 - t0 + 1) / (eta2k2 * t1 + t0 + 1)
                Dim Rp As Single = (eta2k2 - t0 + t1) / (eta2k2 + t0 + t1)
                result(i) = (Rs + Rp) / 2
            Next
            Return result
        End Function

    End Module

End Namespace
