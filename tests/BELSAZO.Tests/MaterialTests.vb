Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' The materials as the program uses them: added to Scene.Materials, set on an object of the main window's
''' scene and rendered with Render. The scene's ray tracer lights them with the program's point light; the
''' BxDF materials are also rendered with MultiplexedMLT, the engine that builds their BxDFs, under a sky.
''' </summary>
Public Class MaterialTests

    Private Shared ReadOnly Red As New Color.ColorF(0.9F, 0.1F, 0.1F)
    Private Shared ReadOnly Blue As New Color.ColorF(0.1F, 0.1F, 0.9F)

    Private Shared Function Diffuse(ByVal colour As Color.ColorF) As Material.Diffuse
        Dim m As New Material.Diffuse
        m.ColorMap.InConnection.SetValue(colour)
        Return m
    End Function

    <Fact>
    Public Sub DiffuseRendersItsColourMap()
        Dim red As Double() = Ball(RenderBall(Diffuse(MaterialTests.Red)))
        Dim blue As Double() = Ball(RenderBall(Diffuse(MaterialTests.Blue)))
        Assert.True(red(0) > 3 * red(2) AndAlso red(0) > 3 * red(1), Describe(red))
        Assert.True(blue(2) > 3 * blue(0) AndAlso blue(2) > 3 * blue(1), Describe(blue))
    End Sub

    ''' <summary> The ray tracer's materials: a colour map tints the light they take; Simple takes the object's colour. </summary>
    <Fact>
    Public Sub SurfaceMaterialsShowTheirColourMap()
        For Each m As Material.Surface In New Material.Surface() {New Material.Phong, New Material.Ashikhmin, New Material.BlinnOrenNayar, New Material.Glass}
            m.ColorMap.InConnection.SetValue(Red)
            Dim c As Double() = Ball(RenderBall(m, black:=True))
            Assert.True(c(0) > 2 * c(1) AndAlso c(0) > 2 * c(2), m.GetType.Name & " " & Describe(c))
        Next
        Dim simple As New Material.Simple
        Dim form As App.MainForm = StartProgram()
        Dim s As Double() = Ball(RenderBall(simple, form:=form, colour:=System.Drawing.Color.Red))
        Assert.True(s(0) > 3 * s(1) AndAlso s(0) > 3 * s(2), "Simple " & Describe(s))
    End Sub

    ''' <summary> A bare Surface is a mirror: it shows what is around it, here the background, whatever its colour. </summary>
    <Fact>
    Public Sub SurfaceMirrorsTheBackground()
        Dim c As Double() = Ball(RenderBall(New Material.Surface, background:=New Color.ColorF(0.2F, 0.8F, 0.3F)))
        Assert.InRange(c(1), 190, 215)
        Assert.True(c(1) > 3 * c(0), Describe(c))
    End Sub

    <Fact>
    Public Sub MixShowsTheMaterialItsAmountPicks()
        For Each amount As Single In {0, 1}
            Dim mix As New Material.Mix With {.Material1 = Diffuse(Red), .Material2 = Diffuse(Blue)}
            mix.AmountMap.Intensity = amount
            Dim c As Double() = Ball(RenderBall(mix))
            If amount = 0 Then Assert.True(c(0) > 3 * c(2), "amount 0 " & Describe(c))
            If amount = 1 Then Assert.True(c(2) > 3 * c(0), "amount 1 " & Describe(c))
        Next
    End Sub

    ''' <summary> A conductor shows the sky it reflects, bluish here, tinted by its metal: gold turns it warm. </summary>
    <Fact>
    Public Sub ConductorReflectsTheSkyTintedByItsPreset()
        Dim silverImage As Bitmap = RenderBall(New Material.Conductor, physical:=True)
        Dim silver As Double() = Ball(silverImage), sky As Double() = Background(silverImage)
        Assert.True(Sum(silver) > 0.5 * Sum(sky), Describe(silver) & " sky " & Describe(sky))
        Assert.True(silver(2) > 1.3 * silver(0), Describe(silver))
        Dim gold As Double() = Ball(RenderBall(New Material.Conductor With {.ConductorPresets = New Material.ConductorPresetsType(Material.Conductor.ConductorPresetsEnum.Gold)}, physical:=True))
        Assert.True(gold(0) / gold(2) > 1.5 * silver(0) / silver(2), Describe(gold) & " silver " & Describe(silver))
        Dim black As Double() = Ball(RenderBall(Diffuse(Color.ColorF.Zero), physical:=True))
        Assert.True(Sum(black) < 0.05 * Sum(sky), Describe(black))
    End Sub

    ''' <summary>
    ''' An eta typed over a preset's values is kept, and the preset follows the values: Custom, which saves them,
    ''' while any of the preset's own values is changed.
    ''' </summary>
    <Fact>
    Public Sub AnEditedEtaIsKeptAndTheMaterialTurnsCustom()
        StartProgram()
        Dim metal As New Material.Conductor With {.ConductorPresets = New Material.ConductorPresetsType(Material.Conductor.ConductorPresetsEnum.Gold)}
        metal.ConductorPresets.Presets = Material.Conductor.ConductorPresetsEnum.Custom
        Dim edited As New Color.ColorF(1, 1, 1)
        metal.eta = edited
        Assert.True(metal.eta = edited, "eta " & metal.eta.ToString)
        Assert.Equal(Material.Conductor.ConductorPresetsEnum.Custom, metal.ConductorPresets.Presets)
        Dim glass As New Material.Dielectric With {.DielectricPresets = New Material.DielectricPresetsType(Material.Dielectric.DielectricPresetsEnum.Diamond)}
        glass.eta = 1.329F
        Assert.Equal(1.329F, glass.eta)
        Assert.Equal(Material.Dielectric.DielectricPresetsEnum.Custom, glass.DielectricPresets.Presets)
    End Sub

    ''' <summary> Dielectrics let the sky behind them through; their opacity map stops it, and Air bends nothing. </summary>
    <Fact>
    Public Sub DielectricLetsTheSkyThroughUnlessOpaque()
        Dim image As Bitmap = RenderBall(New Material.Dielectric, physical:=True)
        Dim glass As Double() = Ball(image), sky As Double() = Background(image)
        Assert.True(Sum(glass) > 0.4 * Sum(sky), Describe(glass) & " sky " & Describe(sky))
        Assert.True(glass(2) > glass(0), Describe(glass))
        Dim opaque As New Material.Dielectric
        opaque.OpacityMap.Intensity = 1
        Assert.True(Sum(Ball(RenderBall(opaque, physical:=True))) < 0.15 * Sum(sky))
        image = RenderBall(New Material.Dielectric With {.DielectricPresets = New Material.DielectricPresetsType(Material.Dielectric.DielectricPresetsEnum.Air)}, physical:=True)
        Assert.InRange(Sum(Ball(image)) / Sum(Background(image)), 0.7, 1.4)
        image = RenderBall(New Material.ThinDielectric, physical:=True)
        Assert.True(Sum(Ball(image)) > 0.6 * Sum(Background(image)), "ThinDielectric " & Describe(Ball(image)))
    End Sub

    ''' <summary> The coated materials show their base under the clear coat: the diffuse colour, the metal's tint. </summary>
    <Fact>
    Public Sub CoatedMaterialsShowTheirBase()
        Dim red As New Material.CoatedDiffuse
        red.ColorMap.InConnection.SetValue(MaterialTests.Red)
        Dim blue As New Material.CoatedDiffuse
        blue.ColorMap.InConnection.SetValue(MaterialTests.Blue)
        Dim r As Double() = Ball(RenderBall(red, physical:=True)), b As Double() = Ball(RenderBall(blue, physical:=True))
        Assert.True(r(0) / r(2) > 2 * b(0) / b(2), Describe(r) & " blue base " & Describe(b))
        Dim image As Bitmap = RenderBall(New Material.CoatedConductor With {.ConductorPresets = New Material.ConductorPresetsType(Material.Conductor.ConductorPresetsEnum.Gold)}, physical:=True)
        Dim gold As Double() = Ball(image), sky As Double() = Background(image)
        Assert.True(gold(0) / gold(2) > 1.5 * sky(0) / sky(2), Describe(gold) & " sky " & Describe(sky))
    End Sub

    ''' <summary> Diffuse transmission lets the sky through the ball as its transmittance map says. </summary>
    <Fact>
    Public Sub DiffuseTransmissionPassesItsTransmittance()
        Dim translucent As New Material.DiffuseTransmission
        translucent.ColorMap.Intensity = 0
        translucent.TransmittanceMap.InConnection.SetValue(New Color.ColorF(1, 0, 0))
        translucent.TransmittanceMap.Intensity = 1
        Dim c As Double() = Ball(RenderBall(translucent, physical:=True))
        Assert.True(c(0) > 3 * c(2) AndAlso c(0) > 3 * c(1), Describe(c))
        Dim closed As New Material.DiffuseTransmission
        closed.ColorMap.Intensity = 0
        closed.TransmittanceMap.Intensity = 0
        Assert.True(Sum(Ball(RenderBall(closed, physical:=True))) < 0.1 * Sum(c))
    End Sub

    ''' <summary> A measured material reflects the spectra of its .bsdf file: a file that reflects long waves gives red. </summary>
    <Fact>
    Public Sub MeasuredReflectsTheSpectraOfItsFile()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belsazo-materials-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim red As New Material.Measured With {.Filename = WriteBsdf(Path.Combine(folder, "red.bsdf"), {0.05F, 0.05F, 0.9F, 0.9F})}
            Dim c As Double() = Ball(RenderBall(red, physical:=True))
            Assert.True(c(0) > 2 * c(2) AndAlso c(0) > 2 * c(1), Describe(c))
            Dim blue As New Material.Measured With {.Filename = WriteBsdf(Path.Combine(folder, "blue.bsdf"), {0.9F, 0.9F, 0.05F, 0.05F})}
            c = Ball(RenderBall(blue, physical:=True))
            Assert.True(c(2) > 2 * c(0), Describe(c))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes an isotropic tensor file as MeasuredBxDFData.Create reads it: flat microfacet tables, and a
    ''' reflectance spectrum with the given values at 360, 560, 600 and 830 nm.
    ''' </summary>
    Private Shared Function WriteBsdf(ByVal fileName As String, ByVal spectrum As Single()) As String
        Dim fields As New List(Of Tuple(Of String, Long(), Single()))
        Dim flat = Function(count As Integer) Enumerable.Repeat(1.0F, count).ToArray
        fields.Add(Tuple.Create("theta_i", New Long() {2}, New Single() {0, CSng(Math.PI / 2)}))
        fields.Add(Tuple.Create("phi_i", New Long() {2}, New Single() {CSng(-Math.PI), CSng(Math.PI)}))
        fields.Add(Tuple.Create("wavelengths", New Long() {4}, New Single() {360, 560, 600, 830}))
        fields.Add(Tuple.Create("ndf", New Long() {2, 2}, flat(4)))
        fields.Add(Tuple.Create("sigma", New Long() {2, 2}, flat(4)))
        fields.Add(Tuple.Create("vndf", New Long() {2, 2, 2, 2}, flat(16)))
        fields.Add(Tuple.Create("luminance", New Long() {2, 2, 2, 2}, flat(16)))
        fields.Add(Tuple.Create("spectra", New Long() {2, 2, 4, 2, 2}, Enumerable.Range(0, 64).Select(Function(i) spectrum((i \ 4) Mod 4)).ToArray))
        Dim headerSize As Long = 12 + 2 + 4 + fields.Sum(Function(f) 2 + f.Item1.Length + 2 + 1 + 8 + 8 * f.Item2.Length)
        Using w As New BinaryWriter(IO.File.Create(fileName))
            w.Write(Text.Encoding.ASCII.GetBytes("tensor_file" & vbNullChar))
            w.Write(New Byte() {1, 0})
            w.Write(CUInt(fields.Count))
            Dim offset As Long = headerSize
            For Each f In fields
                w.Write(CUShort(f.Item1.Length))
                w.Write(Text.Encoding.ASCII.GetBytes(f.Item1))
                w.Write(CUShort(f.Item2.Length))
                w.Write(CByte(10))
                w.Write(CULng(offset))
                For Each extent As Long In f.Item2
                    w.Write(CULng(extent))
                Next
                offset += 4 * f.Item3.Length
            Next
            For Each f In fields
                For Each v As Single In f.Item3
                    w.Write(v)
                Next
            Next
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' An RGB colour made a spectrum by the sRGB table (RGBIlluminantSpectrum: the table's sigmoid under the
    ''' colour space's illuminant) and brought back through the CIE curves and the colour space stays itself.
    ''' RGBColorSpace.ToRGB hands the colour back blue first, as its one caller, ColorF.FromSensorColorFun, reads it.
    ''' </summary>
    <Fact>
    Public Sub RgbSurvivesTheSpectrumRoundTrip()
        StartProgram()
        Dim core As Assembly = GetType(Scene).Assembly
        Dim colourSpaceType As Type = core.GetType("BELSAZO.RGBColorSpace")
        Dim sRGB As Object = colourSpaceType.GetField("sRGB").GetValue(Nothing)
        Dim spectrumType As Type = core.GetType("BELSAZO.RGBIlluminantSpectrum")
        Dim toXYZ As MethodInfo = core.GetType("BELSAZO.modSpectrum").GetMethod("SpectrumToXYZ")
        Dim toRGB As MethodInfo = colourSpaceType.GetMethod("ToRGB")
        For Each rgb As Color.ColorF In {New Color.ColorF(0.8F, 0.2F, 0.1F), New Color.ColorF(0.1F, 0.6F, 0.3F), New Color.ColorF(0.2F, 0.3F, 0.9F), New Color.ColorF(0.5F, 0.5F, 0.5F)}
            Dim spectrum As Object = Activator.CreateInstance(spectrumType, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance, Nothing, New Object() {sRGB, rgb}, Nothing)
            Dim bgr As Color.ColorF = CType(toRGB.Invoke(sRGB, New Object() {toXYZ.Invoke(Nothing, New Object() {spectrum})}), Color.ColorF)
            Assert.True(Math.Abs(bgr.B - rgb.R) < 0.02 AndAlso Math.Abs(bgr.G - rgb.G) < 0.02 AndAlso Math.Abs(bgr.R - rgb.B) < 0.02,
                        rgb.ToString & " came back as " & bgr.ToString & " (blue first)")
        Next
    End Sub

    Private Shared Function Sum(ByVal c As Double()) As Double
        Return c(0) + c(1) + c(2)
    End Function

    Private Shared Function Describe(ByVal c As Double()) As String
        Return String.Format("({0:0},{1:0},{2:0})", c(0), c(1), c(2))
    End Function
End Class

''' <summary>
''' Renders a ball with a material through the main window, as Render does: the program's camera and point
''' light, a 16 x 16 image. The physical renders use MultiplexedMLT (the engine that builds the BxDFs) under a
''' bluish sky; engine and sky stay the same between renders, so the engine keeps its sky's precalculation.
''' </summary>
Friend Module BallRender
    Private m_Engine As Engine.Render.MultiplexedMLT
    Private m_Sky As Node.BlendTwoColors

    Friend Function PhysicalEngine() As Engine.Render.MultiplexedMLT
        If m_Engine Is Nothing Then
            m_Engine = New Engine.Render.MultiplexedMLT
            m_Engine.MaxDepth = 5
            m_Engine.nBootstrap = 1000000
            m_Engine.Quality = New Engine.Render.MultiplexedMLT.QualityPresetsType(Engine.Render.MultiplexedMLT.QualityPresets.Custom, 100, 200)
            m_Sky = New Node.BlendTwoColors
            m_Sky.In_Color1.SetValue(New Color.ColorF(0.35F, 0.5F, 0.7F))
            m_Sky.In_Color2.SetValue(New Color.ColorF(0.35F, 0.5F, 0.7F))
        End If
        Return m_Engine
    End Function

    Friend Function RenderBall(ByVal material As Material.BaseMaterial, Optional ByVal physical As Boolean = False, Optional ByVal black As Boolean = False,
                               Optional ByVal form As App.MainForm = Nothing, Optional ByVal colour As System.Drawing.Color = Nothing,
                               Optional ByVal background As Color.ColorF = Nothing) As Bitmap
        If form Is Nothing Then form = StartProgram()
        Dim s As Scene = form.Scene
        Dim ball As New Instance.Object.Sphere(16, 5000)
        If Not colour.IsEmpty Then ball.Color = Color.ColorF.BuildByColor(colour)
        s.Objects.Add((ball), "")
        s.Materials.Add((material), "")
        ball.Material = material
        s.RTParameters.RenderSize = New Point2D(16, 16)
        If black Then s.RTParameters.BackGroundColor = Color.ColorF.Zero
        If background.Average > 0 Then s.RTParameters.BackGroundColor = background
        If physical Then
            s.RenderEngine = PhysicalEngine()
            s.EnvironmentMap.InConnectionLinked = m_Sky.OutConnections("Color")
        End If
        form.Render()
        Return New Bitmap(Picture(form).Image)
    End Function

    Friend Function Picture(ByVal c As Control) As PictureBox
        If TypeOf c Is PictureBox Then Return CType(c, PictureBox)
        For Each child As Control In c.Controls
            Dim p As PictureBox = Picture(child)
            If p IsNot Nothing Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary> Mean colour of the ball's middle (the 6 x 6 pixels at the centre). </summary>
    Friend Function Ball(ByVal image As Bitmap) As Double()
        Return Mean(image, 5, 5, 6, 6)
    End Function

    ''' <summary> Mean colour of the background above the ball (rows 1 and 2, inside the image's border). </summary>
    Friend Function Background(ByVal image As Bitmap) As Double()
        Return Mean(image, 1, 1, 14, 2)
    End Function

    Friend Function Mean(ByVal image As Bitmap, ByVal x0 As Integer, ByVal y0 As Integer, ByVal w As Integer, ByVal h As Integer) As Double()
        Dim sum(2) As Double
        For y As Integer = y0 To y0 + h - 1
            For x As Integer = x0 To x0 + w - 1
                Dim c As System.Drawing.Color = image.GetPixel(x, y)
                sum(0) += c.R : sum(1) += c.G : sum(2) += c.B
            Next
        Next
        Return sum.Select(Function(v) v / (w * h)).ToArray
    End Function
End Module
