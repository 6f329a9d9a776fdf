Imports System.IO
Imports System.Reflection
Imports BELSAZO.Instance
Imports Xunit

''' <summary>
''' The render engines as the program runs them: MainForm.Render sizes a viewport from RTParameters.RenderSize
''' and hands it to Scene.Rendering with the scene's engine; Render > Stop ends it; Viewport.Save writes the file.
''' </summary>
Public Class RenderTests

    ''' <summary>
    ''' The program's scene, seen through a 30 degree lens at 32 x 32: a backdrop and a ball in front of it, lit
    ''' from the right by the program's point light (for the ray tracers) and by a small glowing ball beside it
    ''' (the light the path tracers sample). The ball's shadow falls on the backdrop left of it; the background
    ''' and the environment are black.
    ''' </summary>
    Private Shared Function StartWithScene(ByVal material As Material.BaseMaterial) As App.MainForm
        ' Everything later is read against this setup. The black background and zero environment
        ' intensity keep rows 0 to 3 near black, which is the baseline the lit checks must beat by
        ' 20 grey levels. The 32 x 32 size is the image size every render test asserts.
        Dim form As App.MainForm = StartProgram()
        Dim s As Scene = form.Scene
        s.RTParameters.BackGroundColor = New BELSAZO.Color.ColorF(System.Drawing.Color.Black)
        s.EnvironmentMap.Intensity = 0
        s.RTParameters.RenderSize = New Point2D(32, 32)
        ' The cast to Camera throws if the viewport's camera is of another type; FOV is not
        ' reachable through the camera as the viewport returns it.
        CType(form.Viewport.Camera, Camera).FOV = 30
        Dim backdrop As New [Object].Plane(New PointF2D(4000, 4000))
        backdrop.Rotation = New Point3D(-90, 0, 0)
        backdrop.Position = New Point3D(0, 0, -1000)
        Dim ball As New [Object].Sphere(16, 800)
        ball.Position = New Point3D(700, 0, 0)
        ' The material is registered before it is assigned, and the backdrop and the ball share
        ' this single instance.
        s.Materials.Add(material, "")
        For Each o As BaseInstance In {backdrop, ball}
            s.Objects.Add(o, "")
            o.Material = material
        Next
        Dim lamp As New [Object].Sphere(8, 300)
        lamp.Position = New Point3D(4300, 0, 4300)
        Dim glow As New Material.Phong
        glow.LightMap.Intensity = 1500
        ' The parentheses pass the value of glow, not the variable, so a ByRef parameter of Add
        ' cannot write back into the local of the narrower type.
        s.Materials.Add((glow), "")
        s.Objects.Add((lamp), "")
        lamp.Material = glow
        ' Index 1 is the first light, the one the program starts with. CastShadow is what darkens
        ' the backdrop region the shadow checks read.
        Dim light As Light = CType(s.Lights(1), Light)
        light.Position = New Point3D(4000, 0, 4000)
        light.CastShadow = True
        Return form
    End Function

    ''' <summary>
    ''' Metropolis and MultiplexedMLT get custom quality presets and a MaxDepth of 3. MonteCarlo
    ''' keeps its defaults. Every other name, "RayTracing" included, gives the ray tracer.
    ''' </summary>
    Private Shared Function MakeEngine(ByVal name As String) As Engine.Render.BaseRenderEngine
        Select Case name
            Case "Metropolis"
                Dim metropolis As New Engine.Render.Metropolis
                metropolis.Quality = New Engine.Render.Metropolis.HaltonPresetsType(Engine.Render.Metropolis.HaltonPresets.Custom, 4)
                metropolis.MaxDepth = 3
                Return metropolis
            Case "MultiplexedMLT"
                Dim mlt As New Engine.Render.MultiplexedMLT
                mlt.Quality = New Engine.Render.MultiplexedMLT.QualityPresetsType(Engine.Render.MultiplexedMLT.QualityPresets.Custom, 20, 20)
                mlt.MaxDepth = 3
                Return mlt
            Case "MonteCarlo"
                Return New Engine.Render.MonteCarlo
            Case Else
                Return New Engine.Render.RayTracing
        End Select
    End Function

    Private Shared Function MakeSampler(ByVal name As String) As Engine.AA.BaseAAEngine
        Select Case name
            Case "Simple"
                Return New Engine.AA.Simple
            Case "Sampling"
                Dim sampling As New Engine.AA.Sampling
                sampling.Quality = New Engine.AA.Sampling.HaltonPresetsType(Engine.AA.Sampling.HaltonPresets.Custom, 4)
                Return sampling
            Case "HaltonAdaptive"
                Dim halton As New Engine.AA.HaltonAdaptive
                halton.Quality = New Engine.AA.HaltonAdaptive.HaltonPresetsType(Engine.AA.HaltonAdaptive.HaltonPresets.Custom, 2, 4)
                Return halton
            Case Else
                Return New Engine.AA.Pixel
        End Select
    End Function

    ''' <summary> What the program shows after Render: the picture box's image. </summary>
    Private Shared Function Shown(ByVal form As App.MainForm) As Bitmap
        ' Throws InvalidCastException if the viewport's event control is not a PictureBox or its
        ' image is not a Bitmap.
        Return CType(CType(form.Viewport.EventControl, PictureBox).Image, Bitmap)
    End Function

    ''' <summary> The viewport MainForm.Render made (what File > Save render saves). </summary>
    Private Shared Function RenderViewport(ByVal form As App.MainForm) As Viewport
        ' Reads a non-public instance property by name. If it is renamed, GetProperty returns
        ' Nothing and the call fails with a NullReferenceException.
        Return CType(GetType(App.MainForm).GetProperty("m_RenderViewport", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Viewport)
    End Function

    ''' <summary>
    ''' Bounds are inclusive. Rows 0 to 3 over all 32 columns average 32 x 4 = 128 pixels. The
    ''' result is the mean of (R+G+B)/3 in 0..255.
    ''' </summary>
    Private Shared Function Brightness(ByVal image As Bitmap, ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As Double
        Dim sum As Double = 0
        For y As Integer = top To bottom
            For x As Integer = left To right
                Dim c As System.Drawing.Color = image.GetPixel(x, y)
                ' CInt makes the sum Integer arithmetic; three Byte channels added as Byte would
                ' overflow past 255, as 255+255+255 = 765 does.
                sum += (CInt(c.R) + c.G + c.B) / 3.0
            Next
        Next
        Return sum / ((right - left + 1) * (bottom - top + 1))
    End Function

    ''' <summary>
    ''' The regions are fixed to the scene above: rows 0 to 3 are background, x 6 to 13 by y 7 to 10
    ''' is lit backdrop, and x 9 to 15 by y 13 to 18 is the ball's shadow. For example, a lit mean
    ''' of 120 needs a background below 100 and a shadow below 60.
    ''' </summary>
    <Theory>
    <InlineData("RayTracing", "Pixel")>
    <InlineData("RayTracing", "Simple")>
    <InlineData("RayTracing", "Sampling")>
    <InlineData("RayTracing", "HaltonAdaptive")>
    <InlineData("MonteCarlo", "Pixel")>
    <InlineData("Metropolis", "")>
    <InlineData("MultiplexedMLT", "")>
    Public Sub EachEngineRendersTheLitSceneAndItsShadow(ByVal engine As String, ByVal aa As String)
        ' Metropolis traces Surface materials (Phong); MultiplexedMLT is the engine of the BxDF materials.
        Dim form As App.MainForm = StartWithScene(If(engine = "MultiplexedMLT", CType(New Material.Diffuse, Material.BaseMaterial), New Material.Phong))
        Dim renderEngine As Engine.Render.BaseRenderEngine = MakeEngine(engine)
        ' Without an AA name the engine keeps whatever AAEngine it was created with.
        If aa <> "" Then renderEngine.AAEngine = MakeSampler(aa)
        form.Scene.RenderEngine = renderEngine
        Dim precalc, progress As Integer
        ' Both handlers leave cancel as it came, so the render runs on. The counters are captured
        ' locals, read only after form.Render returns, so the test depends on Render finishing
        ' before it returns.
        AddHandler form.Scene.onPrecalcRaytracing, Sub(percentage As Single, stepDescription As String, nodes As Integer, ByRef cancel As Boolean) precalc += 1
        AddHandler form.Scene.onRaytracing, Sub(p As Scene.RT_Parameters, percentage As Single, ByRef cancel As Boolean) progress += 1

        form.Render()

        Dim image As Bitmap = Shown(form)
        Assert.Equal(New Size(32, 32), image.Size)
        Assert.True(precalc > 0 AndAlso progress > 0, "precalc and render progress are reported")
        Dim background As Double = Brightness(image, 0, 0, 31, 3)
        Dim lit As Double = Brightness(image, 6, 7, 13, 10)
        Dim shadow As Double = Brightness(image, 9, 13, 15, 18)
        Assert.True(lit > background + 20, $"lit backdrop {lit:0} is brighter than the background {background:0}")
        Assert.True(shadow < lit / 2, $"the ball's shadow {shadow:0} is darker than the lit backdrop {lit:0}")
    End Sub

    <Fact>
    Public Sub MultiplexedMltFromTheRenderMenuIsLitByAnObjectWithTheLightMaterial()
        Dim form As App.MainForm = StartWithScene(New Material.Diffuse)
        ' The glowing ball takes the Light material in place of its Phong.
        Dim glow As New Material.Light
        glow.LightMap.Intensity = 1500
        form.Scene.Materials.Add((glow), "")
        ' The last object is the lamp, added last in StartWithScene; it must be cast to BaseObject
        ' to set its material. The Phong glow stays in the material list unused.
        CType(form.Scene.Objects.Cast(Of BaseInstance).Last, BaseObject).Material = glow
        form.Scene.RenderEngine = MakeEngine("MultiplexedMLT")

        ' The click goes through the menu's handler rather than calling form.Render, so it also
        ' covers the menu's wiring.
        MenuItem(form, "Render", "Render").PerformClick()

        Dim image As Bitmap = Shown(form)
        Assert.Equal(New Size(32, 32), image.Size)
        Dim background As Double = Brightness(image, 0, 0, 31, 3)
        Dim lit As Double = Brightness(image, 6, 7, 13, 10)
        Assert.True(lit > background + 20, $"lit backdrop {lit:0} is brighter than the background {background:0}")
    End Sub

    <Fact>
    Public Sub MultiplexedMltCancelledInItsBootstrapRunsNoMetropolisPhase()
        ' A handler that cancels the bootstrap's progress report ends the render there: the
        ' Metropolis phase, which reports render progress, does not start on the partial weights.
        Dim form As App.MainForm = StartWithScene(New Material.Diffuse)
        form.Scene.RenderEngine = MakeEngine("MultiplexedMLT")
        Dim cancelled As Boolean
        Dim progress As Integer
        AddHandler form.Scene.onPrecalcRaytracing, Sub(percentage As Single, stepDescription As String, nodes As Integer, ByRef cancel As Boolean)
                                                       ' The first report, at 0 percent, is let through, so
                                                       ' the bootstrap has begun before the cancel arrives.
                                                       If stepDescription = "Bootstrap" AndAlso percentage > 0 Then
                                                           cancel = True
                                                           cancelled = True
                                                       End If
                                                   End Sub
        AddHandler form.Scene.onRaytracing, Sub(p As Scene.RT_Parameters, percentage As Single, ByRef cancel As Boolean) progress += 1

        form.Render()

        Assert.True(cancelled)
        ' Zero means onRaytracing was never raised.
        Assert.Equal(0, progress)
    End Sub

    <Fact>
    Public Sub StopEndsTheRenderEarly()
        Dim form As App.MainForm = StartWithScene(New Material.Phong)
        form.Scene.RenderEngine = New Engine.Render.MonteCarlo
        Dim stopItem As ToolStripMenuItem = MenuItem(form, "Render", "Stop")
        Dim progress As Integer
        Dim ended As Boolean
        ' Stop is clicked from inside the first progress report, so it acts while the render is
        ' running. The later assertion of exactly one report shows no report follows it.
        AddHandler form.Scene.onRaytracing, Sub(p As Scene.RT_Parameters, percentage As Single, ByRef cancel As Boolean)
                                                progress += 1
                                                If progress = 1 Then stopItem.PerformClick()
                                            End Sub
        AddHandler form.Scene.onEndRaytracing, Sub() ended = True

        form.Render()

        Assert.True(ended)
        Assert.Equal(1, progress)
        ' Rows still being traced when Stop came are dropped: most of the lit backdrop stays black.
        Dim image As Bitmap = Shown(form)
        ' A row counts as drawn when its 32-pixel mean exceeds 5 grey levels; fewer than 10 of the
        ' 32 rows may pass.
        Dim litRows As Integer = Enumerable.Range(0, 32).Count(Function(y) Brightness(image, 0, y, 31, y) > 5)
        Assert.True(litRows < 10, $"{litRows} rows were drawn after Stop")
    End Sub

    <Fact>
    Public Sub TheCpuLimiterMeasuresAndSleepsBelowFullUse()
        Dim form As App.MainForm = StartProgram()
        ' The setter must keep 50 as given; the assertion reads it straight back.
        form.Scene.RTParameters.CPU = 50
        Assert.Equal(50, form.Scene.RTParameters.CPU)
        ' Thread time against system time since the process started: the first calls neither overflow nor sleep long.
        Dim watch As Stopwatch = Stopwatch.StartNew
        For i As Integer = 1 To 3
            form.Scene.RTParameters.Limiter.CalculateAndSleep()
        Next
        ' Three calls in a row must together stay well under 5 seconds.
        Assert.True(watch.ElapsedMilliseconds < 5000)
    End Sub

    ''' <summary> Renders the scene with the ray tracer and saves it as File > Save render does. </summary>
    Private Shared Function RenderAndSave(ByVal extension As String, ByRef form As App.MainForm) As String
        ' form is ByRef so the caller can reach the shown image and the render viewport after the
        ' save. The Guid in "N" format gives a folder of its own per call. The handler checks that
        ' onSaveRender reports exactly the path passed to Save.
        form = StartWithScene(New Material.Phong)
        form.Scene.RenderEngine = New Engine.Render.RayTracing
        form.Render()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "RenderTests" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim fileName As String = Path.Combine(folder, "render" & extension)
        Dim saved As String = Nothing
        Dim vp As Viewport = RenderViewport(form)
        AddHandler vp.onSaveRender, Sub(name As String) saved = name
        vp.Save(fileName)
        Assert.Equal(fileName, saved)
        Return fileName
    End Function

    <Fact>
    Public Sub SaveWritesARadianceHdrFile()
        Dim form As App.MainForm = Nothing
        Dim fileName As String = RenderAndSave(".hdr", form)
        Try
            Dim bytes() As Byte = System.IO.File.ReadAllBytes(fileName)
            ' Header lines up to the empty line, then the resolution line.
            Dim pos As Integer = 0
            Dim lines As New List(Of String)
            Do
                ' Each header line ends at the next byte 10 (line feed), which is excluded from
                ' the text. The loop stops once the line before the last is empty. For
                ' "#?RADIANCE", "FORMAT=...", "", "-Y 32 +X 32" it stops after the fourth line,
                ' with pos at the first scanline byte.
                Dim lineEnd As Integer = Array.IndexOf(bytes, CByte(10), pos)
                lines.Add(Text.Encoding.ASCII.GetString(bytes, pos, lineEnd - pos))
                pos = lineEnd + 1
            Loop Until lines.Count > 1 AndAlso lines(lines.Count - 2) = ""
            Assert.Equal("#?RADIANCE", lines(0))
            Assert.Contains("FORMAT=32-bit_rle_rgbe", lines)
            ' In the Radiance format, "-Y 32 +X 32" means 32 rows stored top to bottom, each 32
            ' pixels from left to right.
            Assert.Equal("-Y 32 +X 32", lines.Last)

            ' Each scanline: 2 2 and the width, then R, G, B and E each run-length coded.
            Dim rgbe(31, 31, 3) As Byte
            For y As Integer = 0 To 31
                ' The new-style run-length scanline header: bytes 2 and 2, then the width as a
                ' high byte 0 and a low byte 32.
                Assert.Equal({2, 2, 0, 32}, {bytes(pos), bytes(pos + 1), bytes(pos + 2), bytes(pos + 3)})
                pos += 4
                For component As Integer = 0 To 3
                    Dim x As Integer = 0
                    While x < 32
                        Dim count As Integer = bytes(pos)
                        pos += 1
                        ' A count above 128 is a run: the single next byte repeats count - 128
                        ' times. Otherwise count literal bytes follow. For example, 130 then 7
                        ' gives two values of 7 and moves pos by 2, while 3 copies the next 3
                        ' bytes.
                        If count > 128 Then
                            For i As Integer = 1 To count - 128
                                rgbe(x, y, component) = bytes(pos)
                                x += 1
                            Next
                            pos += 1
                        Else
                            For i As Integer = 1 To count
                                rgbe(x, y, component) = bytes(pos)
                                x += 1
                                pos += 1
                            Next
                        End If
                    End While
                    ' A component that decodes past 32 values throws on rgbe's bounds before this
                    ' check; one that ends early fails here.
                    Assert.Equal(32, x)
                Next
            Next
            ' No bytes may follow the last scanline.
            Assert.Equal(bytes.Length, pos)

            ' The pixels are the render's: black background, bright lit backdrop, dark shadow.
            Dim value = Function(x As Integer, y As Integer) If(rgbe(x, y, 3) = 0, 0, (CInt(rgbe(x, y, 0)) + rgbe(x, y, 1) + rgbe(x, y, 2)) / 3 * Math.Pow(2, rgbe(x, y, 3) - 136))
            Dim channel As Drawing.HDR = RenderViewport(form).Multichannel.BufferChannel
            Assert.Equal(0, value(0, 0))
            ' The decoded pixel must match the render's own HDR buffer at (8, 8) to 2 decimal
            ' places.
            Assert.Equal(channel.GetValue(8, 8).Average, value(8, 8), 2)
            Assert.True(value(8, 8) > 0.2)
            ' Pixel (12, 16) lies inside the shadow region the theory reads.
            Assert.True(value(12, 16) < value(8, 8) / 2)
        Finally
            Directory.Delete(Path.GetDirectoryName(fileName), True)
        End Try
    End Sub

    <Fact>
    Public Sub SaveWritesABmpFileOfTheRender()
        Dim form As App.MainForm = Nothing
        Dim fileName As String = RenderAndSave(".bmp", form)
        Try
            Dim shownImage As Bitmap = Shown(form)
            Using saved As New Bitmap(fileName)
                Assert.Equal(shownImage.Size, saved.Size)
                For y As Integer = 0 To 31
                    For x As Integer = 0 To 31
                        ' The saved BMP must match the shown image in every pixel's ARGB value,
                        ' not just in size.
                        Assert.Equal(shownImage.GetPixel(x, y).ToArgb, saved.GetPixel(x, y).ToArgb)
                    Next
                Next
            End Using
            Assert.True(Brightness(shownImage, 6, 7, 13, 10) > 20)
        Finally
            Directory.Delete(Path.GetDirectoryName(fileName), True)
        End Try
    End Sub

    <Fact>
    Public Sub ACancelDuringThePrecalcEndsTheRender()
        Dim form As App.MainForm = StartWithScene(New Material.Phong)
        form.Scene.RenderEngine = New Engine.Render.RayTracing
        Dim ended As Boolean
        ' The first precalc report cancels. onEndRaytracing must still be raised and Rendering
        ' must end false.
        AddHandler form.Scene.onPrecalcRaytracing, Sub(percentage As Single, stepDescription As String, nodes As Integer, ByRef cancel As Boolean) cancel = True
        AddHandler form.Scene.onEndRaytracing, Sub() ended = True

        form.Render()

        Assert.True(ended)
        Assert.False(form.Scene.RTParameters.Rendering)
    End Sub

    ''' <summary> A Radiance file written by HDR.SavePicture in the folder: pixel (x, y) is red (1 + x + 8 y) / 64. </summary>
    Private Shared Function SavedHdr(ByVal folder As String, ByVal width As Integer, ByVal height As Integer) As String
        ' Rows always step by 8 whatever the width, so red stays in (0, 1]. The largest value for
        ' 8 x 6 is (1 + 7 + 40) / 64 = 0.75, and for 4 x 3 it is (1 + 3 + 16) / 64 = 20/64.
        Dim image As New Drawing.HDR
        image.ResetBuffer(New Size(width, height), BELSAZO.Color.ColorF.Zero)
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To width - 1
                image.SetValue(x, y, New BELSAZO.Color.ColorF((1 + x + 8 * y) / 64.0F, 0, 0))
            Next
        Next
        Dim fileName As String = Path.Combine(folder, $"{width}x{height}.hdr")
        image.SavePicture(fileName)
        Return fileName
    End Function

    <Fact>
    Public Sub ALoadedHdrReadsBackWhatIsSetOnItAndItsCopyReadsTheSame()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "RenderTests" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' The file's "-Y" resolution line flips its rows for reading.
            Dim loaded As New Drawing.HDR
            loaded.LoadPicture(SavedHdr(folder, 4, 3))
            ' Pixel (1, 0) is overwritten after loading, so the read checks SetValue against the
            ' loaded buffer rather than the file's value.
            loaded.SetValue(1, 0, New BELSAZO.Color.ColorF(0.75F, 0, 0))
            Assert.Equal(0.75F, loaded.GetValue(1, 0).R)
            ' The copy is compared at all 4 x 3 pixels, including the overwritten one.
            Dim copy As New Drawing.HDR(loaded)
            For y As Integer = 0 To 2
                For x As Integer = 0 To 3
                    Assert.Equal(loaded.GetValue(x, y).R, copy.GetValue(x, y).R)
                Next
            Next
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ALargerHdrLoadedAfterToBitmapIsDrawnWhole()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "RenderTests" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim image As New Drawing.HDR
            image.LoadPicture(SavedHdr(folder, 2, 2))
            ' The first ToBitmap happens at 2 x 2. The second, after loading 8 x 6, must give the
            ' full 8 x 6 and not a picture sized by the first call.
            image.ToBitmap(New Point2D(0, 0))
            image.LoadPicture(SavedHdr(folder, 8, 6))
            Dim shown As Drawing.Bitmap = image.ToBitmap(New Point2D(0, 0))
            Assert.Equal(New Size(8, 6), shown.Size)
            ' Stored pixel (7, 5) is red 48 / 64.
            Assert.InRange(shown.GetValue(7, 5).R, 0.74F, 0.76F)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
