Imports Xunit
Imports BELSAZO.Instance

Public Class MaterialTests

    <Fact>
    Public Sub Experiment()
        Dim form As App.MainForm = StartProgram()
        Dim s As Scene = form.Scene
        Dim ball As New Instance.Object.Sphere(12, 400)
        s.Objects.Add((ball), "")
        Dim m As New Material.Diffuse
        m.ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.Red))
        s.Materials.Add((m), "")
        ball.Material = m
        s.RTParameters.RenderSize = New Point2D(8, 8)
        Dim mlt As New Engine.Render.MultiplexedMLT
        mlt.Quality = New Engine.Render.MultiplexedMLT.QualityPresetsType(Engine.Render.MultiplexedMLT.QualityPresets.Custom, 20, 20)
        mlt.nBootstrap = 1000
        s.RenderEngine = mlt
        Dim sw = Diagnostics.Stopwatch.StartNew
        form.Render()
        Console.WriteLine("time " & sw.ElapsedMilliseconds)
        Dim pic As PictureBox = Find(form)
        Dim bmp As Bitmap = CType(pic.Image, Bitmap)
        For y = 0 To bmp.Height - 1
            Dim line As String = ""
            For x = 0 To bmp.Width - 1
                Dim c = bmp.GetPixel(x, y)
                line &= String.Format("{0:X2}{1:X2}{2:X2} ", c.R, c.G, c.B)
            Next
            Console.WriteLine(line)
        Next
    End Sub
    Private Shared Function Find(c As Control) As PictureBox
        If TypeOf c Is PictureBox Then Return CType(c, PictureBox)
        For Each child As Control In c.Controls
            Dim p = Find(child)
            If p IsNot Nothing Then Return p
        Next
        Return Nothing
    End Function
End Class
