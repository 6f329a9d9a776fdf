Imports System.IO
Imports Xunit

''' <summary> BELSAZO.ShadersLib: the shader nodes, picked in the connection editor's dialog, linked into maps, and what each computes. </summary>
Public Class ShadersTests
    ' The program is started before a test's body, which names the part's types, is compiled.
    Private ReadOnly form As App.MainForm = StartProgram()
    ''' <summary>
    ''' Every test gets a fresh instance of the class, so each one starts its own program and gets
    ''' its own folder; the images written below go there, and the save-and-load test also uses it.
    ''' </summary>
    Private ReadOnly folder As String = PlugInProgram.TempFolder()

    ''' <summary> An image of the given width and height, coloured pixel by pixel. </summary>
    Private Function WriteImage(ByVal name As String, ByVal width As Integer, ByVal height As Integer, ByVal colour As Func(Of Integer, Integer, System.Drawing.Color)) As String
        ' The full path is returned so that callers can hand it straight to a node's FileName.
        Dim fileName As String = Path.Combine(folder, name)
        ' Disposing the bitmap at the end of the Using block releases it once the PNG has been
        ' written, before any node reads the file.
        Using image As New System.Drawing.Bitmap(width, height)
            For x As Integer = 0 To width - 1
                For y As Integer = 0 To height - 1
                    ' The callback is called once per pixel with its column and row, so an image
                    ' that depends only on x, such as the ramp, changes from left to right only.
                    image.SetPixel(x, y, colour(x, y))
                Next
            Next
            image.Save(fileName, Imaging.ImageFormat.Png)
        End Using
        Return fileName
    End Function

    ''' <summary> Left half red, right half blue. </summary>
    Private Function WriteHalves() As String
        ' The image is two texels wide and one high: column 0 is red and column 1 is blue. With
        ' nearest sampling, U below 0.5 reads red and U above 0.5 reads blue.
        Return WriteImage("halves.png", 2, 1, Function(x, y) If(x = 0, System.Drawing.Color.Red, System.Drawing.Color.Blue))
    End Function

    ''' <summary> A ray hit as the render engines hand it to the nodes: on an object at the origin, seen by the scene's camera. </summary>
    Private Function Hit(ByVal p As Point3D, ByVal n As Point3D, ByVal v As Point3D) As RenderSession
        ' Each call adds one more sphere to the scene, so the node can reach it through the
        ' session's Instance.
        Dim target As New Instance.Object.Sphere
        form.Scene.AllInstances.Add(CType(target, Instance.BaseInstance), "")
        ' The sphere is transformed against the viewport camera. The tests then read its
        ' object-space points and rotation through Get_OriginPoint and RotationTransformMatrix.
        target.Transform(form.Viewport.Camera)
        ' NOld starts equal to N, and V is the ray direction that the environment, falloff and
        ' ambient nodes read.
        Return New RenderSession With {.Scene = form.Scene, .Camera = form.Viewport.Camera, .Instance = target, .P = p, .N = n, .NOld = n, .V = v}
    End Function

    Private Shared Sub AssertColour(ByVal expected As Color.ColorF, ByVal actual As Color.ColorF)
        ' Only R, G and B are compared, each to three decimal places, which absorbs rounding in
        ' texture reads and trigonometry.
        Assert.Equal(expected.R, actual.R, 3)
        Assert.Equal(expected.G, actual.G, 3)
        Assert.Equal(expected.B, actual.B, 3)
    End Sub

    <Fact>
    Public Sub EachNodePickedInTheConnectionEditorChangesTheRender()
        Dim ball As New Instance.Object.Sphere(16, 7000)
        Dim surface As New Material.BlinnOrenNayar
        ' A specular map that counts but adds nothing, until a node drives it.
        surface.SpecularMap.Intensity = 1
        surface.SpecularMap.NodeValue = 0
        form.Scene.Materials.Add(CType(surface, Material.BaseMaterial), "")
        ball.Material = surface
        form.Scene.AllInstances.Add(CType(ball, Instance.BaseInstance), "")
        ' This render, made with no node linked, is the one image every job below is compared
        ' against.
        Dim baseline As Bitmap = PlugInProgram.Render(form)

        Dim halves As String = WriteHalves()
        ' Each job holds the node's full type name, the map whose input the node is linked to, and
        ' a setup step. Falloff and EnvironmentTest need no setup, so their steps just return.
        Dim jobs As New List(Of Tuple(Of String, Map.BaseMap, Action(Of Object))) From {
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.SurfaceBitmap", surface.ColorMap, Sub(n) CType(n, ShadersLib.SurfaceBitmap).FileName = halves),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.SurfaceNoise3D", surface.ColorMap, Sub(n) CType(n, ShadersLib.SurfaceNoise3D).Type = ShadersLib.Node.Noise3D.NoiseType.Marble),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.BumpBitmap", surface.BumpMap, Sub(n) CType(n, ShadersLib.BumpBitmap).FileName = WriteImage("ramp.png", 8, 8, Function(x, y) System.Drawing.Color.FromArgb(x * 32, x * 32, x * 32))),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.BumpNormalMap", surface.BumpMap, Sub(n) CType(n, ShadersLib.BumpNormalMap).FileName = WriteImage("tilt.png", 4, 4, Function(x, y) System.Drawing.Color.FromArgb(255, 128, 128))),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.Bump3D", surface.BumpMap, Sub(n) CType(n, ShadersLib.Bump3D).Type = ShadersLib.Node.Noise3D.NoiseType.Marble),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.Falloff", surface.SpecularMap, Sub(n) Return),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.EnvironmentBitmap", form.Scene.EnvironmentMap, Sub(n) CType(n, ShadersLib.EnvironmentBitmap).FileName = halves),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.AmbientBitmap", form.Scene.EnvironmentMap, Sub(n) CType(n, ShadersLib.AmbientBitmap).FileName = WriteImage("probe.png", 9, 9, Function(x, y) System.Drawing.Color.Blue)),
            Tuple.Create(Of String, Map.BaseMap, Action(Of Object))("BELSAZO.ShadersLib.EnvironmentTest", form.Scene.EnvironmentMap, Sub(n) Return)}
        ' The jobs run in order on the same scene, so each must undo its link before the next one
        ' starts.
        For Each job As Tuple(Of String, Map.BaseMap, Action(Of Object)) In jobs
            ' What ConnectionEditor.EditValue does for the map's node property.
            Dim picked As Node.Connection.BaseConnection = Assert.IsAssignableFrom(Of Node.Connection.BaseConnection)(PlugInProgram.PickElement(
                New Node.NodeDialog("Shader", GetType(Node.BaseNode), Nothing, job.Item2.InConnection.GetType), job.Item1))
            ' This checks that the dialog returned a connection of the requested node type, not
            ' just any shader.
            Assert.Equal(job.Item1, picked.Node.GetType.FullName)
            ' The setup runs on the picked node before it is linked, so the render already uses
            ' the chosen file or noise type.
            job.Item3.Invoke(picked.Node)
            job.Item2.InConnectionLinked = picked
            ' The render must differ from the baseline in more than five pixels. The type name is
            ' passed as the message so a failure names the node.
            Assert.True(PlugInProgram.ChangedPixels(baseline, PlugInProgram.Render(form)) > 5, job.Item1)
            ' Unlinking restores the map, so the next job is again measured against the unchanged
            ' baseline rather than against the sum of earlier nodes.
            job.Item2.InConnectionLinked = Nothing
        Next
    End Sub

    <Fact>
    Public Sub SurfaceBitmapGivesThePixelUnderTheTextureCoordinate()
        Dim shader As New ShadersLib.SurfaceBitmap With {.FileName = WriteHalves(), .MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV, .Bifilter = False}
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        ' Column 0 covers U from 0 to 0.5, so U 0.25 falls on the red texel and U 0.75 on the blue
        ' one.
        rs.UV = New PointF2D(0.25F, 0.5F)
        AssertColour(New Color.ColorF(1, 0, 0), shader.GetElaboration(rs))
        rs.UV = New PointF2D(0.75F, 0.5F)
        AssertColour(New Color.ColorF(0, 0, 1), shader.GetElaboration(rs))
    End Sub

    <Fact>
    Public Sub Noise3DIsHalfOnItsLatticeAndFollowsItsSeedBetween()
        Dim noise As New ShadersLib.Node.Noise3D
        ' Perlin noise is zero on the lattice (multiples of the pattern, 200), mapped to 0.5 whatever the seed.
        noise.In_P.SetValue(New Point3D(400, -600, 200))
        ' All three coordinates are multiples of 200, so the test expects exactly 0.5, to five
        ' decimals.
        Assert.Equal(0.5F, noise.GetElaboration(Nothing), 5)
        noise.In_P.SetValue(New Point3D(433, -617, 251))
        Dim between As Single = noise.GetElaboration(Nothing)
        Assert.InRange(between, 0.0F, 1.0F)
        ' A point off the lattice must give something other than 0.5, otherwise the seed checks
        ' below would prove nothing.
        Assert.NotEqual(0.5F, between)
        noise.Seed = 7
        ' Changing the seed must change the value at the same point.
        Assert.NotEqual(between, noise.GetElaboration(Nothing))
        noise.Seed = -1515149170
        ' The test expects this seed to give back the value computed before Seed was first set, so
        ' the result depends on the seed alone and not on earlier calls.
        Assert.Equal(between, noise.GetElaboration(Nothing))
    End Sub

    <Fact>
    Public Sub SurfaceNoise3DGreysTheMarbleOfTheObjectPoint()
        Dim shader As New ShadersLib.SurfaceNoise3D With {.Type = ShadersLib.Node.Noise3D.NoiseType.Marble}
        Dim rs As RenderSession = Hit(New Point3D(400, 600, 200), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        ' On the lattice the noise adds nothing: marble is cos(x / (pattern / 5)), mapped to 0..1.
        Dim x As Single = rs.Instance.Get_OriginPoint(rs.P).X
        ' Pattern 200 divided by 5 gives 40. For example, x = 400 would give cos(10) ≈ -0.839, so
        ' grey ≈ 0.080.
        Dim grey As Single = CSng((Math.Cos(x / 40) + 1) / 2)
        AssertColour(New Color.ColorF(grey, grey, grey), shader.GetElaboration(rs))
    End Sub

    <Fact>
    Public Sub FalloffGrowsTowardsTheGrazingAngleOrFollowsFresnel()
        Dim shader As New ShadersLib.Falloff
        ' N·V = 1·(-0.8) = -0.8, so the cosine falloff is 1 - 0.8 = 0.2.
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0.6F, -0.8F))
        ' Cosine falloff: 1 - |N·V|.
        Assert.Equal(0.2F, shader.GetElaboration(rs), 4)
        shader.FalloffPresets = New ShadersLib.Node.Falloff.FalloffPresetsType(ShadersLib.Node.Falloff.FallOffTypeEnum.FresnelDielectric)
        rs.V = New Point3D(0, 0, -1)
        ' The refraction index is read from the preset instead of being written in, so the check
        ' follows whatever default the preset carries.
        Dim n As Single = CType(shader.FalloffPresets.Fresnel, ShadersLib.Node.Falloff.FresnelDielectricPresetsType).RefractionIndex
        ' With V straight against N, Fresnel reduces to ((n-1)/(n+1))²; for example, n = 1.5 gives
        ' 0.04.
        Assert.Equal(CSng(((n - 1) / (n + 1)) ^ 2), shader.GetElaboration(rs), 4)
    End Sub

    <Fact>
    Public Sub EnvironmentTestColoursTheSphericalCoordinatesOfTheRay()
        Dim shader As New ShadersLib.EnvironmentTest
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        ' Red and green are u and v of the direction, repeated five times: a quarter turn moves u by 0.25.
        For Each turn As KeyValuePair(Of Point3D, Single) In New Dictionary(Of Point3D, Single) From {
                {New Point3D(0, 0, -1), 0.25F}, {New Point3D(-1, 0, 0), 0.5F}, {New Point3D(0, 0, 1), 0.75F}}
            rs.V = turn.Key
            ' Every direction here is horizontal, so green, the v coordinate, stays at the middle
            ' value 0.5.
            AssertColour(New Color.ColorF(turn.Value, 0.5F, 0), shader.GetElaboration(rs))
        Next
        rs.V = New Point3D(0, 0.6F, -0.8F)
        ' Only green is checked for a tilted ray. acos(-0.6) ≈ 2.2143 gives v ≈ 3.524, and its
        ' fraction, about 0.524, is the expected green.
        Dim v As Single = CSng(5 * Math.Acos(-0.6) / Math.PI)
        Assert.Equal(v - CSng(Math.Floor(v)), shader.GetElaboration(rs).G, 3)
    End Sub

    <Fact>
    Public Sub EnvironmentBitmapShowsOppositeHalvesInOppositeDirections()
        Dim shader As New ShadersLib.EnvironmentBitmap With {.FileName = WriteHalves(), .Bifilter = False}
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        Dim ahead As Color.ColorF = shader.GetElaboration(rs)
        rs.V = New Point3D(0, 0, 1)
        Dim behind As Color.ColorF = shader.GetElaboration(rs)
        ' Sorting by blue makes the test work whichever half the forward ray lands on: the red
        ' result comes first and the blue second, as long as the two directions read opposite
        ' texels.
        Dim colours As Color.ColorF() = {ahead, behind}.OrderBy(Function(c) c.B).ToArray
        AssertColour(New Color.ColorF(1, 0, 0), colours(0))
        AssertColour(New Color.ColorF(0, 0, 1), colours(1))
    End Sub

    <Fact>
    Public Sub AmbientBitmapGivesTheIrradianceOfAWhiteProbe()
        Dim shader As New ShadersLib.AmbientBitmap With {.FileName = WriteImage("white.png", 65, 65, Function(x, y) System.Drawing.Color.White)}
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        ' Radiance 1 from every direction gives an irradiance of π on any surface.
        For Each direction As Point3D In {New Point3D(0, 0, -1), New Point3D(1, 0, 0), New Point3D(0, 1, 0)}
            rs.V = direction
            ' Integrating a finite image gives only an approximate π, so each direction is allowed
            ' 5% either side.
            Assert.InRange(shader.GetElaboration(rs).R, CSng(Math.PI * 0.95), CSng(Math.PI * 1.05))
        Next
    End Sub

    <Fact>
    Public Sub BumpBitmapTiltsAlongTheSlopeOfTheImage()
        Dim flat As New ShadersLib.BumpBitmap With {.FileName = WriteImage("grey.png", 8, 8, Function(x, y) System.Drawing.Color.Gray), .MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV, .Bifilter = False}
        Dim ramp As New ShadersLib.BumpBitmap With {.FileName = WriteImage("ramp.png", 8, 8, Function(x, y) System.Drawing.Color.FromArgb(x * 32, x * 32, x * 32)), .MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV, .Bifilter = False}
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        rs.UV = New PointF2D(0.5F, 0.5F)
        ' An even grey has no slope, so the tilt must have zero length.
        Assert.Equal(0.0F, flat.GetElaboration(rs).Length, 5)
        Dim tilt As Point3D = ramp.GetElaboration(rs)
        ' One texel either side: two steps of 32 grey levels.
        Assert.Equal(64 / 255.0F, tilt.Length, 2)
        ' The tilt must lie in the surface plane, perpendicular to N.
        Assert.Equal(0.0F, tilt.DOT(rs.N), 5)
        ramp.Invert = True
        ' Invert must flip the sign of the tilt exactly, not change its size.
        Assert.Equal(-tilt, ramp.GetElaboration(rs))
    End Sub

    <Fact>
    Public Sub BumpNormalMapTiltsAsItsColourEncodesTheNormal()
        Dim straight As New ShadersLib.BumpNormalMap With {.FileName = WriteImage("flat.png", 4, 4, Function(x, y) System.Drawing.Color.FromArgb(128, 128, 255)), .MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV}
        Dim sideways As New ShadersLib.BumpNormalMap With {.FileName = WriteImage("tilt.png", 4, 4, Function(x, y) System.Drawing.Color.FromArgb(255, 128, 128)), .MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV}
        Dim rs As RenderSession = Hit(New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        rs.UV = New PointF2D(0.5F, 0.5F)
        ' 128 is the nearest byte to the middle: no tilt but for half a level.
        Assert.InRange(straight.GetElaboration(rs).Length, 0.0F, 0.01F)
        Dim tilt As Point3D = sideways.GetElaboration(rs)
        ' Red 255 is the full x component and blue 128 is about zero, so the encoded normal lies
        ' in the surface plane and the tilt has unit length.
        Assert.Equal(1.0F, tilt.Length, 2)
        Assert.Equal(0.0F, tilt.DOT(rs.N), 4)
        sideways.Invert = True
        ' As with BumpBitmap, Invert must give the exact opposite vector.
        Assert.Equal(-tilt, sideways.GetElaboration(rs))
    End Sub

    <Fact>
    Public Sub Bump3DIsTheStepOfTheNoiseAroundTheObjectPoint()
        Dim shader As New ShadersLib.Bump3D
        Dim rs As RenderSession = Hit(New Point3D(433, 617, 251), New Point3D(0, 0, 1), New Point3D(0, 0, -1))
        ' Forward differences of the same noise, one fifth of the pattern apart, turned as the object.
        Dim noise As New ShadersLib.Node.Noise3D
        ' The noise is sampled at the object-space point, so the expected value moves with the
        ' sphere.
        Dim p As Point3D = rs.Instance.Get_OriginPoint(rs.P)
        ' This fresh Noise3D has default settings, so the expected step holds only if the shader's
        ' own noise uses the same settings.
        Dim at = Function(q As Point3D) As Single
                     noise.In_P.SetValue(q)
                     Return noise.GetElaboration(Nothing)
                 End Function
        Dim h As Single = at(p)
        ' Each axis is stepped by 40, one fifth of the 200 pattern, and the difference vector is
        ' then turned by the instance's rotation.
        Dim expected As Point3D = rs.Instance.RotationTransformMatrix.VertexMultiply(New Point3D(at(p + New Point3D(40, 0, 0)) - h, at(p + New Point3D(0, 40, 0)) - h, at(p + New Point3D(0, 0, 40)) - h))
        Dim bump As Point3D = shader.GetElaboration(rs)
        ' This guards against a trivial pass in which both the expected step and the shader's step
        ' are zero.
        Assert.NotEqual(Point3D.Zero, bump)
        Assert.Equal(expected.X, bump.X, 5)
        Assert.Equal(expected.Y, bump.Y, 5)
        Assert.Equal(expected.Z, bump.Z, 5)
    End Sub

    <Fact>
    Public Sub BumpNormalMapSettingsComeBackWithTheScene()
        Dim ball As New Instance.Object.Sphere
        Dim surface As New Material.BlinnOrenNayar
        form.Scene.Materials.Add(CType(surface, Material.BaseMaterial), "")
        ball.Material = surface
        form.Scene.AllInstances.Add(CType(ball, Instance.BaseInstance), "")
        Dim bump As New ShadersLib.BumpNormalMap With {.FileName = WriteImage("tilt.png", 4, 4, Function(x, y) System.Drawing.Color.FromArgb(255, 128, 128)), .MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV, .Invert = True}
        ' The bump node's point output is linked to the bump map input, so the node is saved as
        ' part of the material.
        surface.BumpMap.InConnectionLinked = bump.Out_Point3D

        ' Single fails if the reloaded scene holds no BlinnOrenNayar material or more than one.
        Dim back As Material.BlinnOrenNayar = PlugInProgram.SaveAndLoad(form.Scene, folder).Materials.OfType(Of Material.BlinnOrenNayar).Single
        Dim loaded As ShadersLib.BumpNormalMap = Assert.IsType(Of ShadersLib.BumpNormalMap)(back.BumpMap.InConnectionLinked.Node)
        ' The loaded node must be a new object, so the checks below test what was written to the
        ' file and not the node kept in memory.
        Assert.NotSame(bump, loaded)
        Assert.True(loaded.Invert)
        Assert.Equal(bump.FileName, loaded.FileName)
        Assert.Equal(BELSAZO.Node.XYZ2UV.MappingEnum.UV, loaded.MappingType)
    End Sub

End Class
