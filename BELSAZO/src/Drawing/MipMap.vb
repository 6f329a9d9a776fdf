Imports BELSAZO.Color

Namespace Drawing
''' <summary>
''' Holds the source image at level 0 and successively halved, box-filtered copies down to about one
''' texel; the wrap mode fixes how reads past any edge are resolved.
''' </summary>
Public Class MipMap(Of T As New)
    Public Enum ImageWrap
        Repeat = 0
        Black = 1
        Clamp = 2
    End Enum

    Private doTrilinear As Boolean
    Private maxAnisotropy As Single
    Private wrapMode As ImageWrap
    Private resolution As Point2D
    Private pyramid() As HDR

    Public Function IsPowerOf2(ByVal x As Integer) As Boolean
        ' Zero also passes this test, since 0 And -1 is 0.
        Return (x And (x - 1)) = 0
    End Function

    Public Function Log2Int(ByVal x As Integer) As Integer
        ' CInt rounds to nearest rather than down, so 3 gives 2 and 6 gives 3; zero gives negative
        ' infinity, which CInt cannot convert.
        Return CInt(Math.Log(x) / Math.Log(2))
    End Function

    Public Function Log2(ByVal x As Single) As Single
        Return CSng(Math.Log(x) / Math.Log(2))
    End Function

    Private m_Width As Integer = 0
    Private m_Height As Integer = 0

    Public ReadOnly Property Width As Integer
        Get
            Return resolution.X
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return resolution.Y
        End Get
    End Property

    Public ReadOnly Property Levels As Integer
        Get
            Return pyramid.Count
        End Get
    End Property

    Public ReadOnly Property FirstLevel As HDR
        Get
            Return pyramid(0)
        End Get
    End Property

    Public Sub New(ByRef v_HDR As HDR, Optional ByVal v_wrapMode As ImageWrap = ImageWrap.Repeat)
        '============================================================================
        ' Compute array of filtered texture maps for [data].
        '============================================================================

        wrapMode = v_wrapMode
        resolution = New Point2D(v_HDR.Size.Width, v_HDR.Size.Height)

        ' A 512-pixel side gives 1 + 9 = 10 levels; a 640x480 image also gives 10.
        Dim nLevels As Integer = 1 + Log2Int(Math.Max(resolution.X, resolution.Y))

        'Initialize levels of pyramid from original image

        ReDim pyramid(nLevels - 1)

        pyramid(0) = v_HDR
        m_Width = v_HDR.Size.Width
        m_Height = v_HDR.Size.Height

        For iLevel As Integer = 1 To nLevels - 1
            ' Division is floating point and CInt rounds halves to even, so 7 becomes 4 and 5
            ' becomes 2; for odd sizes the 2x2 reads below are held to the last texel.
            Dim newWidth As Integer = CInt(Math.Max(1, pyramid(iLevel - 1).Size.Width / 2))
            Dim newHeight As Integer = CInt(Math.Max(1, pyramid(iLevel - 1).Size.Height / 2))
            Dim lastS As Integer = pyramid(iLevel - 1).Size.Width - 1
            Dim lastT As Integer = pyramid(iLevel - 1).Size.Height - 1

            pyramid(iLevel) = New HDR()
            pyramid(iLevel).ResetBuffer(New Size(newWidth, newHeight), ColorF.Zero)

            For t As Integer = 0 To newHeight - 1
                For s As Integer = 0 To newWidth - 1
                    ' Each texel averages a 2x2 block; reads are held inside the previous level,
                    ' so the wrap mode does not mix in the opposite side or black.
                    pyramid(iLevel).SetValue(s, t, 0.25F * (Texel(iLevel - 1, 2 * s, 2 * t) + Texel(iLevel - 1, Math.Min(2 * s + 1, lastS), 2 * t) + Texel(iLevel - 1, 2 * s, Math.Min(2 * t + 1, lastT)) + Texel(iLevel - 1, Math.Min(2 * s + 1, lastS), Math.Min(2 * t + 1, lastT))))
                Next
            Next
        Next

        If g_bTestEnvMap Then
            Dim strFilePath As String = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath
            strFilePath = IO.Path.GetDirectoryName(strFilePath) & "\test\"
            If Not IO.Directory.Exists(strFilePath) Then IO.Directory.CreateDirectory(strFilePath)

            For i As Integer = 0 To pyramid.Length - 1
                pyramid(i).SavePicture(strFilePath & "Pyramid_" & i & ".hdr")
            Next
        End If
    End Sub


    Public Function Texel(ByVal level As Integer, ByVal s As Integer, ByVal t As Integer) As ColorF
        '============================================================================
        ' Compute [level] of resampled pyramid at discrete point [s, t]
        ' based on wrap mode.
        '============================================================================

        Dim l_level As HDR = pyramid(level)

        Select Case wrapMode
            Case ImageWrap.Repeat
                ' VB Mod keeps the dividend's sign, so -1 Mod 4 is -1 and needs the width added to
                ' become 3.
                s = s Mod l_level.Size.Width
                t = t Mod l_level.Size.Height
                If s < 0 Then s += l_level.Size.Width
                If t < 0 Then t += l_level.Size.Height
            Case ImageWrap.Clamp
                s = Clamp(s, 0, l_level.Size.Width - 1)
                t = Clamp(t, 0, l_level.Size.Height - 1)
            Case ImageWrap.Black
                If s < 0 Or s >= l_level.Size.Width Or t < 0 Or t >= l_level.Size.Height Then Return ColorF.Zero
        End Select
        Return l_level.GetValue(s, t)
    End Function


    Public Function Lookup(ByVal st As PointF2D, Optional ByVal width As Single = 0.0F) As ColorF
        '============================================================================
        ' Return filtered MIP map value given texture coordinates in [0,1]^2 
        ' and differential information about the projected area in texel space.
        '============================================================================

        ' Pick appropriate MIP map level and return interpolated value.
        Dim level As Single = 0.0F
        ' Width is a fraction of the whole texture: with 10 levels, 1/64 selects level 3. Zero is
        ' floored to 1e-8, which selects level 0.
        level = Levels - 1 + Log2(CSng(Math.Max(width, 0.00000001)))

        If level < 0 Then
            Return triangle(0, st)
        ElseIf level >= Levels - 1 Then
            Return Texel(Levels - 1, 0, 0)
        Else
            Dim iLevel As Integer = CType(Math.Floor(level), Integer)

            ' The fractional part blends adjacent levels, so 3.25 mixes levels 3 and 4.
            Return Lerp((level - iLevel), triangle(iLevel, st), triangle(iLevel + 1, st))
        End If
    End Function


    Public Function triangle(ByVal level As Integer, ByVal st As PointF2D) As ColorF
        '============================================================================
        '   Bilinearly interpolate texture value at texture coordinates
        ' [s, t] at given [level] of MIP pyramid.
        '============================================================================

        level = Clamp(level, 0, Levels - 1)

        Dim s As Single = 0.0F
        ' The half-texel shift puts samples on texel centres: with width 4, s = 0.5 gives 1.5,
        ' between texels 1 and 2 equally.
        s = st.X * pyramid(level).Size.Width - 0.5F
        Dim t As Single = st.Y * pyramid(level).Size.Height - 0.5F
        ' Floor, not truncation, so negative positions pick the lower neighbour and the wrap mode
        ' handles it.
        Dim s0 As Integer = CInt(Math.Floor(s))
        Dim t0 As Integer = CInt(Math.Floor(t))
        Dim ds As Single = s - s0
        Dim dt As Single = t - t0

        Return (1 - ds) * (1 - dt) * Texel(level, s0, t0) + (1 - ds) * dt * Texel(level, s0, t0 + 1) + ds * (1 - dt) * Texel(level, s0 + 1, t0) + ds * dt * Texel(level, s0 + 1, t0 + 1)
    End Function
End Class
End Namespace
