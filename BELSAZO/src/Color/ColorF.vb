' Holds a render color as four single-precision channels. They act as an RGB triple or, when
' is_spectrum is set, as four sampled spectrum values, and the type gives them the arithmetic,
' comparison and conversions used while rendering. The From…Fun helpers turn an RGB color into a
' SampledSpectrum-based ColorF only when wavelengths are supplied, so the same value stays RGB
' when lambda is Nothing. Each binary operator on two colors gives a four-channel result as soon
' as one operand is spectral, and a three-channel one otherwise. Text output and Parse carry only
' R, G and B, and ColorFConverter routes property-grid text through them in the English culture.
Option Compare Text

Namespace Color
''' <summary>
''' The property grid edits this type through AttributeEditors.ColorEditor and converts it to and
''' from text with ColorFConverter below.
''' </summary>
<System.ComponentModel.TypeConverter(GetType(ColorFConverter))> _
<System.ComponentModel.Editor(GetType(AttributeEditors.ColorEditor), _
GetType(System.Drawing.Design.UITypeEditor))> _
Public Structure ColorF
    Implements _
        IFormattable, _
        IParseable(Of ColorF)

#Region "CONSTRUCTOR"
    ''' <summary>
    ''' In RGB mode R, G and B are the color channels and S is normally zero; when is_spectrum is
    ''' True, R, G, B and S hold values 0 to 3 of a SampledSpectrum instead.
    ''' </summary>
    Public R As Single
    Public G As Single
    Public B As Single
    Public S As Single

    ''' <summary>
    ''' Decides whether S takes part in arithmetic, equality, Average and MaxComponentValue; only
    ''' the four-value and SampledSpectrum constructors set it, and copy carries it over.
    ''' </summary>
    Public is_spectrum As Boolean

    ''' <summary>
    ''' These shared values are built with the grey constructor, so none of them is spectral; Null
    ''' fills all four channels with negative infinity, but IsNull tests only R, G and B.
    ''' </summary>
    Public Shared ReadOnly Null As New ColorF(Single.NegativeInfinity)
    Public Shared ReadOnly Zero As New ColorF(0.0!)
    Public Shared ReadOnly One As New ColorF(1.0!)
    Public Shared ReadOnly NegOne As New ColorF(-1.0!)
    Public Shared ReadOnly NearZero As New ColorF(0.00001!)

    ''' <summary>
    ''' Sets S along with R, G and B yet leaves is_spectrum False, so the operators that check the
    ''' flag ignore S.
    ''' </summary>
    Public Sub New(ByVal v_Grey As Single)
        R = v_Grey
        G = v_Grey
        B = v_Grey
        S = v_Grey
    End Sub

    ''' <summary>
    ''' S stays zero and is_spectrum False, giving a plain RGB value.
    ''' </summary>
    Public Sub New(ByVal v_R As Single, ByVal v_G As Single, ByVal v_B As Single)
        R = v_R
        G = v_G
        B = v_B
       
    End Sub

    ''' <summary>
    ''' Without wavelengths the sensor color comes back unchanged; with them it goes through
    ''' ToSampledSpectrum and ToRGB in ColorSpace and returns as a three-channel value, with the
    ''' converted blue placed in R and the converted red in B.
    ''' </summary>
    Friend Shared Function FromSensorColorFun(SensorColor As ColorF, ByVal ColorSpace As RGBColorSpace, ByVal lambda As SampledWavelengths) As ColorF
        If IsNothing(lambda) = False Then
            SensorColor = SensorColor.ToSampledSpectrum.ToRGB(lambda, ColorSpace)
            SensorColor = New ColorF(SensorColor.B, SensorColor.G, SensorColor.R)
        End If
        Return SensorColor
    End Function

    ''' <summary>
    ''' Only an RGB light color is converted: it becomes an illuminant spectrum in ColorSpace, is
    ''' sampled at lambda and scaled by ScaleColorSpace, giving a spectral ColorF. An already
    ''' spectral color, or any color when lambda is Nothing, is returned as given.
    ''' </summary>
    Friend Shared Function FromLightColorFun(LightColor As ColorF, ByVal ColorSpace As RGBColorSpace, _
                                             ByVal ScaleColorSpace As Single, _
                                             ByVal lambda As SampledWavelengths) As ColorF
        If IsNothing(lambda) = False AndAlso Not LightColor.is_spectrum Then
            Dim rgb As RGBIlluminantSpectrum = New RGBIlluminantSpectrum(ColorSpace, LightColor)
            Dim sss As SampledSpectrum = ScaleColorSpace * rgb.Sample(lambda)
            LightColor = New ColorF(sss)
        End If
        Return LightColor
    End Function

    ''' <summary>
    ''' Reads the map's value for the session and, when the session has wavelengths, turns a
    ''' non-zero RGB result into a reflectance spectrum through RGBAlbedoSpectrum in the image's
    ''' color space.
    ''' </summary>
    Friend Shared Function FromColorMapFun(ByVal ColorMap As BELSAZO.Map.Color, ByRef r_RenderSession As RenderSession) As ColorF

        Dim Col As ColorF = ColorMap.Get_Value(r_RenderSession)

        ' Zero stays a three-channel black instead of being sampled, and a spectral value is not
        ' converted twice; the And here evaluates both of its comparisons, unlike the AndAlso
        ' before it.
        If IsNothing(r_RenderSession.lambda) = False AndAlso (Col <> Color.ColorF.Zero) And Not Col.is_spectrum Then
            Dim ColorSpace As RGBColorSpace = ImageMetadata.GetColorSpace
            Dim rgb As RGBAlbedoSpectrum = New RGBAlbedoSpectrum(ColorSpace, Col)
            Dim sss As SampledSpectrum = rgb.Sample(r_RenderSession.lambda)
            Col = New ColorF(sss)
        End If

        Return Col
    End Function

    ''' <summary>
    ''' Same conversion as FromColorMapFun, but it starts from Get_ValueNoIntensity.
    ''' </summary>
    Friend Shared Function FromColorMapNoIntensityFun(ByVal ColorMap As BELSAZO.Map.Color, ByRef r_RenderSession As RenderSession) As ColorF

        Dim Col As ColorF = ColorMap.Get_ValueNoIntensity(r_RenderSession)

        If IsNothing(r_RenderSession.lambda) = False AndAlso (Col <> Color.ColorF.Zero) And Not Col.is_spectrum Then
            Dim ColorSpace As RGBColorSpace = ImageMetadata.GetColorSpace
            Dim rgb As RGBAlbedoSpectrum = New RGBAlbedoSpectrum(ColorSpace, Col)
            Dim sss As SampledSpectrum = rgb.Sample(r_RenderSession.lambda)
            Col = New ColorF(sss)
        End If

        Return Col
    End Function

    ''' <summary>
    ''' Applies the same albedo conversion to a given color instead of a map lookup, working on a
    ''' copy of it.
    ''' </summary>
    Friend Shared Function FromSpecularFun(ByVal this As ColorF, ByRef r_RenderSession As RenderSession) As ColorF

        Dim Col As ColorF = this.copy

        If IsNothing(r_RenderSession.lambda) = False AndAlso (Col <> Color.ColorF.Zero) And Not Col.is_spectrum Then
            Dim ColorSpace As RGBColorSpace = ImageMetadata.GetColorSpace
            Dim rgb As RGBAlbedoSpectrum = New RGBAlbedoSpectrum(ColorSpace, Col)

            Dim sss As SampledSpectrum = rgb.Sample(r_RenderSession.lambda)
            Col = New ColorF(sss)
        End If

        Return Col
    End Function

    ''' <summary>
    ''' Always marks the result spectral, even for a grey or zero input.
    ''' </summary>
    Public Sub New(ByVal v_R As Single, ByVal v_G As Single, ByVal v_B As Single, ByVal v_S As Single)
        R = v_R
        G = v_G
        B = v_B
        S = v_S
        is_spectrum = True
    End Sub

    ''' <summary>
    ''' Reads values 0 to 3, so the spectrum must hold at least four samples.
    ''' </summary>
    Public Sub New(ByVal _ss As SampledSpectrum)
        R = _ss.values(0)
        G = _ss.values(1)
        B = _ss.values(2)
        S = _ss.values(3)
        is_spectrum = True
    End Sub

    ''' <summary>
    ''' Scales each byte by roughly 1/255, so 255 maps to just under 1.0 and 0 to 0; alpha is
    ''' dropped and the result is RGB.
    ''' </summary>
    Public Sub New(ByVal v_Color As System.Drawing.Color)
        R = v_Color.R * 0.003921568!
        G = v_Color.G * 0.003921568!
        B = v_Color.B * 0.003921568!
    End Sub

    ''' <summary>
    ''' Changes only R, G and B; S and is_spectrum keep their values, so a spectral color stays
    ''' spectral with its old S.
    ''' </summary>
    Public Sub set_Values(ByVal v_R As Single, ByVal v_G As Single, ByVal v_B As Single)
        R = v_R
        G = v_G
        B = v_B
    End Sub

    ''' <summary>
    ''' Also writes S, but leaves is_spectrum as it was.
    ''' </summary>
    Public Sub set_Values(ByVal v_Grey As Single)
        R = v_Grey
        G = v_Grey
        B = v_Grey
        S = v_Grey
    End Sub

    ''' <summary>
    ''' Indexes 0, 1 and 2 address R, G and B; every other index, including negative ones and values
    ''' above 3, reads or writes S.
    ''' </summary>
    Default Public Property items(ByVal i As Int32) As Single
        Get
            If i = 0 Then
                Return R
            ElseIf i = 1 Then
                Return G
            ElseIf i = 2 Then
                Return B
            Else
                Return S
            End If
        End Get
        Set(ByVal Value As Single)
            If i = 0 Then
                R = Value
            ElseIf i = 1 Then
                G = Value
            ElseIf i = 2 Then
                B = Value
            Else
                S = Value
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns a value with the same four channels and the same flag.
    ''' </summary>
    Public Function copy() As ColorF

      
            Dim tmp As New ColorF() With
           {
               .B = Me.B,
               .G = Me.G,
               .R = Me.R,
               .S = Me.S,
               .is_spectrum = Me.is_spectrum
           }

            Return tmp
      
    End Function

    ''' <summary>
    ''' Channel-wise sum; if either side is spectral the summed S is kept, otherwise the result's S
    ''' is zero.
    ''' </summary>
    Public Shared Operator +(ByVal A As ColorF, ByVal B As ColorF) As ColorF
        If A.is_spectrum Or B.is_spectrum Then
            Return New ColorF(A.R + B.R, A.G + B.G, A.B + B.B, A.S + B.S)
        Else
            Return New ColorF(A.R + B.R, A.G + B.G, A.B + B.B)
        End If
    End Operator

    ''' <summary>
    ''' Adds k to every channel, and to S only for a spectral color.
    ''' </summary>
    Public Shared Operator +(ByVal A As ColorF, ByVal k As Single) As ColorF
        If A.is_spectrum Then
            Return New ColorF(A.R + k, A.G + k, A.B + k, A.S + k)
        Else
            Return New ColorF(A.R + k, A.G + k, A.B + k)
        End If
    End Operator

    ''' <summary>
    ''' Gives the same result as the + operator; the ByRef arguments are read but not modified.
    ''' </summary>
    Public Shared Function Sum(ByRef A As ColorF, ByRef B As ColorF) As ColorF
        If A.is_spectrum Or B.is_spectrum Then
            Return New ColorF(A.R + B.R, A.G + B.G, A.B + B.B, A.S + B.S)
        Else
            Return New ColorF(A.R + B.R, A.G + B.G, A.B + B.B)
        End If
    End Function

    ''' <summary>
    ''' Scales each channel by k; the result keeps A's spectral state.
    ''' </summary>
    Public Shared Operator *(ByVal k As Single, ByVal A As ColorF) As ColorF
        If A.is_spectrum Then
            Return New ColorF(k * A.R, k * A.G, k * A.B, k * A.S)
        Else
            Return New ColorF(k * A.R, k * A.G, k * A.B)
        End If
    End Operator

    ''' <summary>
    ''' Same as the k * A form, with the operands swapped.
    ''' </summary>
    Public Shared Operator *(ByVal A As ColorF, ByVal k As Single) As ColorF
        If A.is_spectrum Then
            Return New ColorF(k * A.R, k * A.G, k * A.B, k * A.S)
        Else
            Return New ColorF(k * A.R, k * A.G, k * A.B)

        End If
    End Operator

    ''' <summary>
    ''' Multiplies by the reciprocal of k, so k = 0 yields infinite or NaN channels instead of an
    ''' exception, as Single arithmetic does.
    ''' </summary>
    Public Shared Operator /(ByVal A As ColorF, ByVal k As Single) As ColorF
        Dim l As Single = 1.0! / k
        If A.is_spectrum Then
            Return New ColorF(A.R * l, A.G * l, A.B * l, A.S * l)
        Else
            Return New ColorF(A.R * l, A.G * l, A.B * l)
        End If
    End Operator

    ''' <summary>
    ''' Divides k by each channel; a zero channel gives infinity, or NaN when k is also zero. For a
    ''' non-spectral A, S is not divided and stays zero.
    ''' </summary>
    Public Shared Operator /(ByVal k As Single, ByVal A As ColorF) As ColorF
        If A.is_spectrum Then
            Return New ColorF(k / A.R, k / A.G, k / A.B, k / A.S)
        Else
            Return New ColorF(k / A.R, k / A.G, k / A.B)
        End If
    End Operator

    ''' <summary>
    ''' Channel-wise product; S is multiplied only when either operand is spectral, and a
    ''' non-spectral operand then contributes whatever S it holds.
    ''' </summary>
    Public Shared Operator *(ByVal A As ColorF, ByVal B As ColorF) As ColorF
        If A.is_spectrum Or B.is_spectrum Then
            Return New ColorF(A.R * B.R, A.G * B.G, A.B * B.B, A.S * B.S)
        Else
            Return New ColorF(A.R * B.R, A.G * B.G, A.B * B.B)
        End If
    End Operator

    ''' <summary>
    ''' Channel-wise difference, with the same spectral rule as +.
    ''' </summary>
    Public Shared Operator -(ByVal A As ColorF, ByVal B As ColorF) As ColorF
        If A.is_spectrum Or B.is_spectrum Then
            Return New ColorF(A.R - B.R, A.G - B.G, A.B - B.B, A.S - B.S)
        Else
            Return New ColorF(A.R - B.R, A.G - B.G, A.B - B.B)
        End If
    End Operator

    ''' <summary>
    ''' S counts only when one side is spectral, so two RGB colors with different S still compare
    ''' equal; a NaN channel never compares equal.
    ''' </summary>
    Public Shared Operator =(ByVal A As ColorF, ByVal B As ColorF) As Boolean
        If A.R <> B.R Then Return False
        If A.G <> B.G Then Return False
        If A.B <> B.B Then Return False
        If (A.is_spectrum Or B.is_spectrum) AndAlso A.S <> B.S Then Return False

        Return True
    End Operator

    ''' <summary>
    ''' Exact inverse of =, with the same S rule.
    ''' </summary>
    Public Shared Operator <>(ByVal A As ColorF, ByVal B As ColorF) As Boolean
        If A.R <> B.R Then Return True
        If A.G <> B.G Then Return True
        If A.B <> B.B Then Return True
        If (A.is_spectrum Or B.is_spectrum) AndAlso A.S <> B.S Then Return True
        Return False
    End Operator

    ''' <summary>
    ''' True as soon as any one compared channel is smaller; this is neither lexicographic nor
    ''' all-channel, so for A = (0, 2, 0) and B = (1, 1, 0) both A &lt; B and A &gt; B are True.
    ''' </summary>
    Public Shared Operator <(ByVal A As ColorF, ByVal B As ColorF) As Boolean
        If A.R < B.R Then Return True
        If A.G < B.G Then Return True
        If A.B < B.B Then Return True
        If (A.is_spectrum Or B.is_spectrum) AndAlso A.S < B.S Then Return True
        Return False
    End Operator

    ''' <summary>
    ''' Any-channel test, like &lt;.
    ''' </summary>
    Public Shared Operator >(ByVal A As ColorF, ByVal B As ColorF) As Boolean
        If A.R > B.R Then Return True
        If A.G > B.G Then Return True
        If A.B > B.B Then Return True
        If (A.is_spectrum Or B.is_spectrum) AndAlso A.S > B.S Then Return True
        Return False
    End Operator

    ''' <summary>
    ''' Raises each channel to k in Double and narrows back; a negative channel with a fractional k
    ''' gives NaN.
    ''' </summary>
    Public Shared Operator ^(ByVal A As ColorF, ByVal k As Single) As ColorF
        If A.is_spectrum Then
            Return New ColorF(CSng((A.R) ^ k), CSng((A.G) ^ k), CSng((A.B) ^ k), CSng((A.S) ^ k))
        Else
            Return New ColorF(CSng((A.R) ^ k), CSng((A.G) ^ k), CSng((A.B) ^ k))
        End If
    End Operator

    ''' <summary>
    ''' Mean of four channels when spectral, otherwise of R, G and B.
    ''' </summary>
    Public Function Average() As Single
        If is_spectrum Then
            Return (R + G + B + S) / 4
        End If

        Return (R + G + B) * 0.3333333!
    End Function

    ''' <summary>
    ''' Reads only the first three elements, so the array needs at least three; the result is RGB.
    ''' </summary>
    Public Shared Function BuildByArray(ByRef arCol As Single()) As ColorF
        Return New ColorF(arCol(0), arCol(1), arCol(2))
    End Function

    ''' <summary>
    ''' Same scaling as the System.Drawing.Color constructor.
    ''' </summary>
    Public Shared Function BuildByColor(ByRef v_Color As System.Drawing.Color) As ColorF
        Return New ColorF(v_Color.R * 0.003921568!, v_Color.G * 0.003921568!, v_Color.B * 0.003921568!)
    End Function

    ''' <summary>
    ''' Returns a three-element Single array; S is left out.
    ''' </summary>
    Public Function ToArray() As Array
        Dim arCol As Single() = New Single() {R, G, B}
        Return arCol
    End Function

    ''' <summary>
    ''' With bToByte the channels are treated as 0 to 1 and scaled by 255; without it they are taken
    ''' as 0 to 255 already. CInt rounds half to even, so R = 0.5 gives 127.5 and then 128, and the
    ''' clamp to 0..255 follows the conversion, so a value too large for Int32 makes CInt throw
    ''' first.
    ''' </summary>
    Public Function ToColor(ByVal bToByte As Boolean) As System.Drawing.Color
        Dim CR As Integer
        Dim CG As Integer
        Dim CB As Integer

        If bToByte = True Then
            CR = CInt(R * 255)
        Else
            CR = CInt(R)
        End If

        Select Case CR
            Case Is > 255
                CR = 255
            Case Is < 0
                CR = 0
        End Select

        If bToByte = True Then
            CG = CInt(G * 255)
        Else
            CG = CInt(G)
        End If

        Select Case CG
            Case Is > 255
                CG = 255
            Case Is < 0
                CG = 0
        End Select

        If bToByte = True Then
            CB = CInt(B * 255)
        Else
            CB = CInt(B)
        End If

        Select Case CB
            Case Is > 255
                CB = 255
            Case Is < 0
                CB = 0
        End Select

        Return System.Drawing.Color.FromArgb(CR, CG, CB)
    End Function

    ''' <summary>
    ''' Clamps each channel to 0..1 before scaling, so finite values fit in a Byte, and writes blue
    ''' at Offset, then green and red, the byte order of BMP pixel data.
    ''' </summary>
    Public Sub ToBMPBuffer(ByRef Buffer As Byte(), ByVal Offset As Integer)
        Dim BR As Byte
        Dim BG As Byte
        Dim BB As Byte

        Select Case R
            Case Is >= 1
                BR = &HFF
            Case Is < 0
                BR = &H0
            Case Else
                BR = CType(R * 255, Byte)
        End Select

        Select Case G
            Case Is >= 1
                BG = &HFF
            Case Is < 0
                BG = &H0
            Case Else
                BG = CType(G * 255, Byte)
        End Select

        Select Case B
            Case Is >= 1
                BB = &HFF
            Case Is < 0
                BB = &H0
            Case Else
                BB = CType(B * 255, Byte)
        End Select

        Buffer(Offset + 2) = BR
        Buffer(Offset + 1) = BG
        Buffer(Offset + 0) = BB
    End Sub

    ''' <summary>
    ''' Scales by sWeight and the 16-bit range, clamps to 0..65535, and stores blue at Offset, green
    ''' at Offset + 1 and red at Offset + 2; R = 0.5 with sWeight = 1 gives 32767.5, which rounds to
    ''' 32768.
    ''' </summary>
    Public Sub ToABuffer(ByRef ABuffer As UInt16(), ByVal sWeight As Single, ByVal Offset As Integer)
        Dim BR As Integer
        Dim BG As Integer
        Dim BB As Integer

        BR = CType(R * sWeight * 65535, Integer)
        Select Case BR
            Case Is > 65535
                BR = 65535
            Case Is < 0
                BR = 0
        End Select

        BG = CType(G * sWeight * 65535, Integer)
        Select Case BG
            Case Is > 65535
                BG = 65535
            Case Is < 0
                BG = 0
        End Select

        BB = CType(B * sWeight * 65535, Integer)
        Select Case BB
            Case Is > 65535
                BB = 65535
            Case Is < 0
                BB = 0
        End Select

        ABuffer(Offset + 2) = CType(BR, UInt16)
        ABuffer(Offset + 1) = CType(BG, UInt16)
        ABuffer(Offset + 0) = CType(BB, UInt16)
    End Sub

    ''' <summary>
    ''' Copies all four channels, including S when the color is RGB.
    ''' </summary>
    Public Function ToSampledSpectrum() As SampledSpectrum
        Dim sArr(3) As Single
        sArr(0) = R
        sArr(1) = G
        sArr(2) = B
        sArr(3) = S
        Return New SampledSpectrum(sArr)
    End Function

    ''' <summary>
    ''' Per-channel linear mix weighted by Perc: a Perc channel of 1 picks First and 0 picks Second,
    ''' and 0.25 with First 1 and Second 0 gives 0.25. The result is RGB.
    ''' </summary>
    Public Shared Function Blend(ByRef First As ColorF, ByRef Second As ColorF, ByRef Perc As ColorF) As ColorF
        Return New ColorF(First.R * Perc.R + Second.R * (1 - Perc.R), _
                          First.G * Perc.G + Second.G * (1 - Perc.G), _
                          First.B * Perc.B + Second.B * (1 - Perc.B))
    End Function

    ''' <summary>
    ''' All three of R, G and B must be negative infinity; S is not checked.
    ''' </summary>
    Public ReadOnly Property IsNull() As Boolean
        Get
            Return Single.IsNegativeInfinity(R) And Single.IsNegativeInfinity(G) And Single.IsNegativeInfinity(B)
        End Get
    End Property

    Public Function ToRTColor(ByVal v_ColorType As RTColor.ChannelType) As RTColor
        Return New RTColor(Me, v_ColorType)
    End Function

    ''' <summary>
    ''' True when at least one of R, G and B is above zero; S is not checked.
    ''' </summary>
    Public Function CheckPositiveNoZero() As Boolean
        Return R > 0 Or G > 0 Or B > 0
    End Function

    ''' <summary>
    ''' Weighted sum of R, G and B whose weights add up to 1, so a grey g returns g; S is ignored.
    ''' </summary>
    Public Function Luminance() As Single
        Return CSng((((0.2989 * R) + (0.5866 * G)) + (0.1145 * B)))
    End Function

    ''' <summary>
    ''' S is considered only for a spectral color.
    ''' </summary>
    Public Function MaxComponentValue() As Single
        Dim maxRGB As Single = R

        If G > maxRGB Then
            maxRGB = G
        End If

        If B > maxRGB Then
            maxRGB = B
        End If

        If is_spectrum Then
            If S > maxRGB Then
                maxRGB = S
            End If
        End If

        Return maxRGB
    End Function

    ''' <summary>
    ''' Treats the channels as 0 to 255 and clamps R, G and B in place, so the instance keeps the
    ''' clamped values afterwards; alpha is fixed at 255, and CInt rounds each channel before it is
    ''' shifted into place.
    ''' </summary>
    Public Function ToArgb() As Int32

        If R > 255 Then
            R = 255
        ElseIf R < 0 Then
            R = 0
        End If

        If G > 255 Then
            G = 255
        ElseIf G < 0 Then
            G = 0
        End If

        If B > 255 Then
            B = 255
        ElseIf B < 0 Then
            B = 0
        End If

        Return 255 << 24 Or CInt(R) << 16 Or CInt(G) << 8 Or CInt(B)
    End Function

    ''' <summary>
    ''' A negative MIN3 of the channels returns Zero; a MAX3 above 1 multiplies all three by its
    ''' reciprocal, keeping their ratios, so a MAX3 of 2 halves them. Otherwise A comes back
    ''' unchanged with its S and flag, whereas a scaled result is RGB.
    ''' </summary>
    Public Shared Function ToUnit(ByVal A As ColorF) As ColorF

        Dim fMin As Single = MIN3(A.R, A.G, A.B)
        If fMin < 0 Then
            Return Zero
        End If

        Dim fMax As Single = MAX3(A.R, A.G, A.B)
        If fMax > 1 Then
            fMax = 1 / fMax
            Return New ColorF(A.R * fMax, A.G * fMax, A.B * fMax)
        Else
            Return A
        End If

    End Function

    ''' <summary>
    ''' Converts c to HSV and lowers saturation by desaturation percentage points, not below 0,
    ''' after multiplying value by new_brightness. For c = (200, 100, 50), saturation is 1 - 50/200
    ''' = 0.75 and desaturation 25 leaves 0.5; 100 or more gives grey.
    ''' </summary>
    Public Shared Function Greysh(ByVal c As System.Drawing.Color, ByVal desaturation As Integer, Optional ByVal new_brightness As Double = 1.0) As System.Drawing.Color
        Dim h As Double = c.GetHue()
        Dim v As Double = System.Math.Max(c.R, System.Math.Max(c.G, c.B)) / 255.0
        ' A black input has value 0, so saturation is set to 0 instead of dividing by zero.
        Dim s As Double = If(v = 0, 0.0, 1.0 - System.Math.Min(c.R, System.Math.Min(c.G, c.B)) / 255.0 / v)

        v *= new_brightness
        s = System.Math.Max(s - desaturation / 100.0, 0.0)

        Return ColorFromHSV(h, s, v)
    End Function

    ''' <summary>
    ''' hi picks one of six 60-degree hue sectors and f is the position inside it. Hue 30 with
    ''' saturation and value 1 gives hi 0 and f 0.5, and t = 127.5 rounds to 128, so the result is
    ''' (255, 128, 0). A value above 1 is capped at 255.
    ''' </summary>
    Public Shared Function ColorFromHSV(ByVal hue As Double, ByVal saturation As Double, ByVal value As Double) As System.Drawing.Color
        ' For a negative hue, Mod returns a negative number that falls into the last branch; hue
        ' -30 gives hi -1 and f 0.5, the same output as hue 330.
        Dim hi As Integer = System.Convert.ToInt32(System.Math.Floor(hue / 60)) Mod 6
        Dim f As Double = (hue / 60) - System.Math.Floor(hue / 60)

        value = System.Math.Min(value * 255, 255)
        Dim v As Integer = System.Convert.ToInt32(value)
        Dim p As Integer = System.Convert.ToInt32(value * (1 - saturation))
        Dim q As Integer = System.Convert.ToInt32(value * (1 - (f * saturation)))
        Dim t As Integer = System.Convert.ToInt32(value * (1 - ((1 - f) * saturation)))

        If hi = 0 Then
            Return System.Drawing.Color.FromArgb(255, v, t, p)
        ElseIf hi = 1 Then
            Return System.Drawing.Color.FromArgb(255, q, v, p)
        ElseIf hi = 2 Then
            Return System.Drawing.Color.FromArgb(255, p, v, t)
        ElseIf hi = 3 Then
            Return System.Drawing.Color.FromArgb(255, p, q, v)
        ElseIf hi = 4 Then
            Return System.Drawing.Color.FromArgb(255, t, p, v)
        Else
            Return System.Drawing.Color.FromArgb(255, v, p, q)
        End If
    End Function

    ''' <summary>
    ''' format is ignored; the text is R, G and B separated by single spaces in formatProvider's
    ''' number format, so S and is_spectrum are not written and a spectral color parses back as RGB.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String _
     Implements IFormattable.ToString

        Dim Result As String

        Result = R.ToString(formatProvider) & " " & _
                G.ToString(formatProvider) & " " & _
                B.ToString(formatProvider)

        Return Result
    End Function

    ''' <summary>
    ''' Ignores format and always uses FileManager's English culture, so the text does not depend on
    ''' the machine's regional settings.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String) As String

        Return ToString("", File.FileManager.EngCultureInfo)

    End Function

    ''' <summary>
    ''' Default text uses the English culture, matching the one-argument Parse.
    ''' </summary>
    Public Overrides Function ToString() As String

        Return ToString("")

    End Function

    ' IFormattable.ToString method should be called rather 
    ' than ToString(format) just as a matter of style
    Public Overloads Function ToString(ByVal formatProvider As System.IFormatProvider) As String

        Return ToString("", formatProvider)

    End Function

    ''' <summary>
    ''' Splitting on a single space must yield exactly three parts, so doubled, leading or trailing
    ''' spaces fail, and any failure is rethrown as one exception with the original as inner
    ''' exception. The result is RGB, and the instance the method is called on is not read.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As ColorF _
      Implements IParseable(Of ColorF).Parse

        Dim Result As ColorF

        Try
            Dim ValueArr() As String = Split(Value, " ")
            If ValueArr.Length <> 3 Then Throw New System.Exception
            Dim nR As Single = Single.Parse(ValueArr(0), formatProvider)
            Dim nG As Single = Single.Parse(ValueArr(1), formatProvider)
            Dim nB As Single = Single.Parse(ValueArr(2), formatProvider)
            Result = New ColorF(nR, nG, nB)

        Catch Ex As System.Exception
            Throw New System.Exception("ColorF type mismatch", Ex)
        End Try

        Return Result
    End Function


    '   Parse using the English culture
    Public Overloads Function Parse(ByVal Value As String) As ColorF
        Return Parse(Value, File.FileManager.EngCultureInfo)
    End Function

End Structure

''' <summary>
''' Lets the property grid show and enter ColorF as text; string conversion is overridden here, and
''' other types go to ColorConverter.
''' </summary>
Class ColorFConverter
    Inherits System.Drawing.ColorConverter

    Public Overloads Overrides Function CanConvertFrom(ByVal context As ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        Else
            Return MyBase.CanConvertFrom(context, sourceType)
        End If
    End Function

    ''' <summary>
    ''' Parses through a default ColorF in the English culture; the culture argument is not used.
    ''' </summary>
    Public Overloads Overrides Function ConvertFrom(ByVal context As ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

        Dim converted As New ColorF

        Return converted.Parse(CType(value, String))

    End Function

    ''' <summary>
    ''' A ColorF headed for string is first turned into its English text, which the base converter
    ''' then receives in place of the struct.
    ''' </summary>
    Public Overloads Overrides Function ConvertTo(ByVal context As ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object

        If destinationType Is GetType(String) AndAlso TypeOf (value) Is ColorF Then
            value = DirectCast(value, ColorF).ToString
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overloads Overrides Function CanConvertTo(ByVal context As ComponentModel.ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        Else
            Return MyBase.CanConvertTo(context, destinationType)
        End If
    End Function
End Class

End Namespace
