Imports BELSAZO.Color
Imports BELSAZO.Engine.Render.MultiplexedMLT

Namespace BRDF

    ''' <summary>
    ''' Tabulated isotropic or anisotropic reflectance read from a .bsdf tensor file. The angles
    ''' of the tables: theta_i, phi_i of the outgoing direction, and the microfacet normal mapped
    ''' to the unit square (see theta2u, phi2u).
    ''' </summary>
    Public Class MeasuredBxDFData
        ''' <summary>
        ''' These are copied directly from the file's wavelengths field and also form the third
        ''' parameter axis of spectra.
        ''' </summary>
        Public wavelengths As Single()
        Public spectra As PiecewiseLinear2D 'Parameters phi_i, theta_i, wavelength
        ''' <summary>
        ''' ndf and sigma have no parameter axes. Scale reads ndf at the mapped microfacet normal
        ''' and sigma at the mapped outgoing direction.
        ''' </summary>
        Public ndf As PiecewiseLinear2D
        Public vndf As PiecewiseLinear2D 'Parameters phi_i, theta_i
        Public sigma As PiecewiseLinear2D
        ''' <summary>
        ''' This is set when phi_i has at most two entries. Measured then stores the microfacet
        ''' azimuth relative to wo's.
        ''' </summary>
        Public isotropic As Boolean
        Public luminance As PiecewiseLinear2D 'Parameters phi_i, theta_i

        ''' <summary>
        ''' shape holds the extents in file order, and data holds all values flattened, with a
        ''' length equal to their product.
        ''' </summary>
        Private Structure TensorField
            Public shape As Long()
            Public data As Single()
        End Structure

        ''' <summary>
        ''' Loads the tables of a .bsdf file.
        ''' </summary>
        Public Shared Function Create(ByVal filename As String) As MeasuredBxDFData
            ' All eight fields must exist and be Float32. A missing one makes the dictionary
            ' lookup throw.
            Dim tf As Dictionary(Of String, TensorField) = ReadTensorFile(filename)
            Dim theta_i As TensorField = tf("theta_i"), phi_i As TensorField = tf("phi_i")
            Dim ndf As TensorField = tf("ndf"), sigma As TensorField = tf("sigma"), vndf As TensorField = tf("vndf")
            Dim spectra As TensorField = tf("spectra"), luminance As TensorField = tf("luminance"), wavelengths As TensorField = tf("wavelengths")

            Dim brdf As New MeasuredBxDFData
            brdf.isotropic = phi_i.shape(0) <= 2
            brdf.wavelengths = wavelengths.data
            ' The 2D grid of each table comes from the last two dimensions, and the last one is
            ' passed first.
            brdf.ndf = New PiecewiseLinear2D(0, ndf.data, CInt(ndf.shape(1)), CInt(ndf.shape(0)), Nothing, Nothing, False, False)
            brdf.sigma = New PiecewiseLinear2D(0, sigma.data, CInt(sigma.shape(1)), CInt(sigma.shape(0)), Nothing, Nothing, False, False)
            ' This is the parameter axes shared by vndf and luminance: phi_i first, then theta_i,
            ' the same order in which Sample, Evaluate and Invert receive phi_o and theta_o.
            Dim res As Integer() = {CInt(phi_i.shape(0)), CInt(theta_i.shape(0))}
            Dim values As Single()() = {phi_i.data, theta_i.data}
            brdf.vndf = New PiecewiseLinear2D(2, vndf.data, CInt(vndf.shape(3)), CInt(vndf.shape(2)), res, values)
            brdf.luminance = New PiecewiseLinear2D(2, luminance.data, CInt(luminance.shape(3)), CInt(luminance.shape(2)), res, values)
            ' spectra adds wavelength as a third axis, so its grid sits in dimensions 4 and 3.
            brdf.spectra = New PiecewiseLinear2D(3, spectra.data, CInt(spectra.shape(4)), CInt(spectra.shape(3)),
                                                 New Integer() {res(0), res(1), CInt(wavelengths.shape(0))},
                                                 New Single()() {phi_i.data, theta_i.data, wavelengths.data}, False, False)
            Return brdf
        End Function

        ''' <summary>
        ''' Tensor file, little endian: "tensor_file" and a zero byte, version (2 bytes), field
        ''' count (UInt32), then per field its name (UInt16 length and chars), dimension count
        ''' (UInt16), data type (byte), data offset (UInt64) and the extents (UInt64 each). Only
        ''' Float32 fields (type 10) are kept.
        ''' </summary>
        Private Shared Function ReadTensorFile(ByVal filename As String) As Dictionary(Of String, TensorField)
            Dim fields As New Dictionary(Of String, TensorField)
            Using br As New System.IO.BinaryReader(System.IO.File.OpenRead(filename))
                ' The header is 12 bytes, and any other content throws InvalidDataException.
                If System.Text.Encoding.ASCII.GetString(br.ReadBytes(12)) <> "tensor_file" & vbNullChar Then
                    Throw New System.IO.InvalidDataException(filename & ": not a tensor file")
                End If
                ' The version is skipped without any check.
                br.ReadBytes(2)
                Dim nFields As UInteger = br.ReadUInt32()
                For i As Integer = 1 To CInt(nFields)
                    Dim name As String = System.Text.Encoding.ASCII.GetString(br.ReadBytes(br.ReadUInt16()))
                    ' Declaring shape(n - 1) gives n entries. A dimension count of 0 leaves shape
                    ' empty, and count stays 1.
                    Dim shape(br.ReadUInt16() - 1) As Long
                    Dim dtype As Byte = br.ReadByte()
                    ' The offset is absolute from the start of the file, because it is assigned
                    ' straight to Position.
                    Dim offset As Long = CLng(br.ReadUInt64())
                    Dim count As Long = 1
                    For j As Integer = 0 To shape.Length - 1
                        shape(j) = CLng(br.ReadUInt64())
                        count *= shape(j)
                    Next
                    If dtype = 10 Then
                        ' Saving and restoring the position lets the next field header be read
                        ' where this one ended, while the data block can lie anywhere.
                        Dim position As Long = br.BaseStream.Position
                        br.BaseStream.Position = offset
                        Dim data(CInt(count) - 1) As Single
                        ' BlockCopy reinterprets the bytes in the machine's byte order. count * 4
                        ' must stay within Integer range.
                        System.Buffer.BlockCopy(br.ReadBytes(CInt(count) * 4), 0, data, 0, CInt(count) * 4)
                        br.BaseStream.Position = position
                        ' A repeated name replaces the earlier entry. Fields of any other data
                        ' type are skipped.
                        fields(name) = New TensorField With {.shape = shape, .data = data}
                    End If
                Next
            End Using
            Return fields
        End Function
    End Class

    ''' <summary>
    ''' Reflectance measured on a real material (MeasuredBxDFData), evaluated at the sampled
    ''' wavelengths. Without wavelengths it is evaluated at red, green and blue ones.
    ''' </summary>
    Public Structure Measured
        Implements BxDF_Type
        ''' <summary>
        ''' MeasuredBxDFData is a class, so copies of this structure share one set of tables.
        ''' </summary>
        Dim data As MeasuredBxDFData
        ''' <summary>
        ''' When this is Nothing, Spectrum uses the three RGBWavelengths and a three-channel ColorF.
        ''' </summary>
        Dim lambda As SampledWavelengths

        Private Shared ReadOnly RGBWavelengths As Single() = {630.0F, 532.0F, 465.0F}

        Private m_rendersession As RenderSession
        Public Sub New(ByVal _renderSession As RenderSession,
                       ByVal _brdf As MeasuredBxDFData,
                       ByVal _lambda As SampledWavelengths)
            m_rendersession = _renderSession
            data = _brdf
            lambda = _lambda
        End Sub

        Private Shared Function u2theta(ByVal u As Single) As Single
            Return CSng(Sqr(u) * (Math.PI / 2))
        End Function

        ''' <summary>
        ''' u2phi maps [0, 1] to [-π, π], and phi2u undoes it, so phi = 0 maps to u = 0.5.
        ''' </summary>
        Private Shared Function u2phi(ByVal u As Single) As Single
            Return CSng((2 * u - 1) * Math.PI)
        End Function

        ''' <summary>
        ''' The square root crowds the table near the normal. For example, θ = π/32 maps to u =
        ''' 0.25.
        ''' </summary>
        Private Shared Function theta2u(ByVal theta As Single) As Single
            Return CSng(Math.Sqrt(theta * (2 / Math.PI)))
        End Function

        Private Shared Function phi2u(ByVal phi As Single) As Single
            Return CSng((phi + Math.PI) / (2 * Math.PI))
        End Function

        ''' <summary>
        ''' Tabulated spectrum at the warped sample, one value per wavelength.
        ''' </summary>
        Private Function Spectrum(ByVal sample As PointF2D, ByVal phi_o As Single, ByVal theta_o As Single) As ColorF
            Dim wl As Single() = If(lambda Is Nothing, RGBWavelengths, lambda.lambda)
            ' When spectral, four channels are filled, one per entry of lambda.lambda, so that
            ' array must not exceed the ColorF's channel count.
            Dim fr As ColorF = If(lambda Is Nothing, New ColorF(0.0F, 0.0F, 0.0F), New ColorF(0.0F, 0.0F, 0.0F, 0.0F))
            For i As Integer = 0 To wl.Length - 1
                ' Interpolation can give negative values, which are clamped to 0.
                fr(i) = Math.Max(0, data.spectra.Evaluate(sample, phi_o, theta_o, wl(i)))
            Next
            Return fr
        End Function

        ''' <summary>
        ''' ndf / (4 sigma cos_i), the factor that turns the spectrum into the BRDF.
        ''' </summary>
        Private Function Scale(ByVal u_wm As PointF2D, ByVal phi_o As Single, ByVal theta_o As Single, ByVal wi As Point3D) As Single
            ' sigma is indexed with theta as X and phi as Y, the same layout HalfVectorToUnit uses
            ' for the normal.
            Return data.ndf.Evaluate(u_wm) / (4 * data.sigma.Evaluate(New PointF2D(theta2u(theta_o), phi2u(phi_o))) * Point3D.AbsCosTheta(wi))
        End Function

        ''' <summary>
        ''' Half vector wm of wo and wi mapped to the unit square; for isotropic data its azimuth is
        ''' taken relative to wo's.
        ''' </summary>
        Private Function HalfVectorToUnit(ByVal wo As Point3D, ByVal wi As Point3D, ByVal phi_o As Single, ByRef wm As Point3D) As PointF2D
            ' wm is handed back so that Pdf can reuse it for the Jacobian.
            wm = (wi + wo).NormalizeFun()
            Dim phi_m As Single = CSng(Math.Atan2(wm.Y, wm.X))
            Dim u_wm As New PointF2D(theta2u(wm.SphericalThetaPBRT()), phi2u(If(data.isotropic, phi_m - phi_o, phi_m)))
            ' This wraps Y into [0, 1). A relative azimuth of 3π/2 gives 1.25, which wraps to
            ' 0.25, the same as -π/2.
            u_wm.Y -= CSng(Math.Floor(u_wm.Y))
            Return u_wm
        End Function

        ''' <summary>
        ''' This evaluates f at the session's view and light and scales it by |N·L|, the same as
        ''' Diffuse.BRDF.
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
            ' With no file loaded the material reflects nothing.
            If data Is Nothing Or (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then Return ColorF.Zero
            ' The tables cover only the upper hemisphere, so wo below it is mirrored up, and wi is
            ' mirrored back at the end.
            Dim flipWi As Boolean = wo.Z <= 0
            If flipWi Then wo = -wo
            ' The angles of wo select the table slices used by every lookup below.
            Dim theta_o As Single = wo.SphericalThetaPBRT(), phi_o As Single = CSng(Math.Atan2(wo.Y, wo.X))

            ' Warp the sample by the luminance, then by the visible normals
            Dim s As PiecewiseLinear2D.PLSample = data.luminance.Sample(New PointF2D(u.Y, u.X), phi_o, theta_o)
            ' The two sample components are passed in swapped order.
            Dim sample As PointF2D = s.p
            Dim lum_pdf As Single = s.pdf
            ' The luminance-warped sample feeds vndf and is also where spectra are read. f reaches
            ' the same point by inverting vndf.
            s = data.vndf.Sample(sample, phi_o, theta_o)
            ' X of u_wm maps to the normal's theta, and Y maps to its phi.
            Dim u_wm As PointF2D = s.p

            ' Microfacet normal, and the incident direction mirrored about it
            Dim phi_m As Single = u2phi(u_wm.Y), theta_m As Single = u2theta(u_wm.X)
            ' Isotropic tables store the azimuth relative to wo, so phi_o is added back, undoing
            ' HalfVectorToUnit.
            If data.isotropic Then phi_m += phi_o
            Dim sinTheta_m As Single = CSng(Math.Sin(theta_m))
            Dim wm As Point3D = Point3D.SphericalDirection(sinTheta_m, CSng(Math.Cos(theta_m)), phi_m)
            wi = Reflect(wo, wm)
            ' On this path pdf and flags are left unset.
            If wi.Z <= 0 Then Return ColorF.Zero

            Dim fr As ColorF = Spectrum(sample, phi_o, theta_o) * Scale(u_wm, phi_o, theta_o, wi)
            ' The Jacobian chains two steps. dΩ = sinθ dθ dφ, with dθ = πu du and dφ = 2π dv,
            ' gives 2π²·u·sinθ from square to normal, and 4(wo·wm) carries the half vector to wi.
            ' The 1e-6 floor avoids zero at the pole.
            Dim jacobian As Single = CSng(4 * wo.DOT(wm) * Math.Max(2 * Math.PI * Math.PI * u_wm.X * sinTheta_m, 0.000001))
            ' Dividing the two warp densities by the Jacobian gives a density over wi, the same
            ' value Pdf rebuilds from wo and wi.
            pdf = s.pdf * lum_pdf / jacobian
            If flipWi Then wi = -wi
            flags = BxDFFlags.GlossyReflection
            Return fr
        End Function

        Public Function f(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode) As ColorF Implements BxDF_Type.f
            If data Is Nothing OrElse Not Point3D.SameHemisphere(wo, wi) Then Return ColorF.Zero
            ' Both directions are flipped, so the pair stays on one side and wo matches the
            ' upper-hemisphere tables, as in Sample_f.
            If wo.Z < 0 Then
                wo = -wo
                wi = -wi
            End If
            Dim theta_o As Single = wo.SphericalThetaPBRT(), phi_o As Single = CSng(Math.Atan2(wo.Y, wo.X))
            Dim wm As Point3D
            Dim u_wm As PointF2D = HalfVectorToUnit(wo, wi, phi_o, wm)
            ' Inverse of the visible-normal warp gives the sample the spectra are stored at
            Dim ui As PiecewiseLinear2D.PLSample = data.vndf.Invert(u_wm, phi_o, theta_o)
            ' ui.p is the luminance-warped sample that Sample_f would have read the spectrum at.
            Return Spectrum(ui.p, phi_o, theta_o) * Scale(u_wm, phi_o, theta_o, wi)
        End Function

        Public Function Pdf(ByVal wo As Point3D, ByVal wi As Point3D, ByVal mode As TransportMode,
            Optional ByVal sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single Implements BxDF_Type.Pdf
            If data Is Nothing Or (sampleFlags And BxDFReflTransFlags.Reflection) = 0 Then Return 0.0F
            If Not Point3D.SameHemisphere(wo, wi) Then Return 0.0F
            If wo.Z < 0 Then
                wo = -wo
                wi = -wi
            End If
            Dim theta_o As Single = wo.SphericalThetaPBRT(), phi_o As Single = CSng(Math.Atan2(wo.Y, wo.X))
            Dim wm As Point3D
            Dim u_wm As PointF2D = HalfVectorToUnit(wo, wi, phi_o, wm)
            Dim ui As PiecewiseLinear2D.PLSample = data.vndf.Invert(u_wm, phi_o, theta_o)
            ' This is the luminance density at that sample, the counterpart of lum_pdf in
            ' Sample_f.
            Dim lum_pdf As Single = data.luminance.Evaluate(ui.p, phi_o, theta_o)
            ' For unit wm, the length of its XY part equals the sinθ that Sample_f took from
            ' theta_m.
            Dim sinTheta_m As Single = CSng(Math.Sqrt(Sqr(wm.X) + Sqr(wm.Y)))
            ' Because wm is the half vector of the pair, wi·wm equals the wo·wm used in Sample_f.
            Dim jacobian As Single = CSng(4 * wi.DOT(wm) * Math.Max(2 * Math.PI * Math.PI * u_wm.X * sinTheta_m, 0.000001))
            Return ui.pdf * lum_pdf / jacobian
        End Function

        Public Function flags() As BxDFFlags Implements BxDF_Type.flags
            ' GlossyReflection is reported even when no data is loaded.
            Return BxDFFlags.GlossyReflection
        End Function

        Public Function get_type() As Ray.RayType Implements BxDF_Type.get_type
            Return Ray.RayType.Reflect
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
