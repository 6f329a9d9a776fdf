Namespace Color
    ''' <summary>
    ''' Represents Intensities of wavelengths of light
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure Spectrum

        ''' <summary>
        ''' Three samples, one each for R, G and B, matching the 3-by-3 conversion weights.
        ''' </summary>
        Private Const cstCOLOR_SAMPLES As Integer = 3

        Public c() As Single 'Channel color 
        Private xweight() As Single 'X-Weight value for RGB-> XYZ conversion
        Private yweight() As Single 'Y-Weight value for RGB-> XYZ conversion
        Private zweight() As Single 'Z-Weight value for RGB-> XYZ conversion

        ''' <summary>
        ''' Must run before any other member, since New Spectrum leaves every array Nothing.
        ''' GetDefault and both constructors call it. Calling it again resets c to zeros.
        ''' </summary>
        Public Sub Initialize()

            ReDim c(cstCOLOR_SAMPLES - 1)
            ReDim xweight(cstCOLOR_SAMPLES - 1)
            xweight(0) = 0.412453F : xweight(1) = 0.357580F : xweight(2) = 0.180423F
            ReDim yweight(cstCOLOR_SAMPLES - 1)
            ' The y weights sum to exactly 1, so an even spectrum of v has y() = v.
            yweight(0) = 0.212671F : yweight(1) = 0.715160F : yweight(2) = 0.072169F
            ReDim zweight(cstCOLOR_SAMPLES - 1)
            zweight(0) = 0.019334F : zweight(1) = 0.119193F : zweight(2) = 0.950227F

        End Sub

        Public Shared Function GetDefault() As Spectrum
            GetDefault = New Spectrum
            GetDefault.Initialize()
        End Function

        ''' <summary>
        ''' Constuctor with one value for all resovolution values
        ''' </summary>
        ''' <param name="v"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v As Single)
            Initialize()
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                c(i) = v
            Next
        End Sub

        ''' <summary>
        ''' Constrcutor with given resovolution values
        ''' </summary>
        ''' <param name="cs"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal cs() As Single)
            Initialize()
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                ' cs needs at least three entries. Extra entries are ignored.
                c(i) = cs(i)
            Next
        End Sub

        ''' <summary>
        ''' Overloading of simple addition
        ''' </summary>
        ''' <param name="A"></param>
        ''' <param name="B"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator +(ByVal A As Spectrum, ByVal B As Spectrum) As Spectrum
            Dim cs As Spectrum = New Spectrum(A.c)
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                cs.c(i) += B.c(i)
            Next
            Return cs
        End Operator

        ''' <summary>
        ''' overloading of simple multiplication
        ''' </summary>
        ''' <param name="A"></param>
        ''' <param name="B"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator *(ByVal A As Single, ByVal B As Spectrum) As Spectrum
            Dim cs As Spectrum = New Spectrum(B.c)
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                cs.c(i) *= A
            Next
            Return cs
        End Operator

        ''' <summary>
        ''' overloading of simple multiplication
        ''' </summary>
        ''' <param name="B"></param>
        ''' <param name="A"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator *(ByVal B As Spectrum, ByVal A As Single) As Spectrum
            Dim cs As Spectrum = New Spectrum(B.c)
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                cs.c(i) *= A
            Next
            Return cs
        End Operator

        ''' <summary>
        ''' Converts the resolution values into XYZ notation
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <param name="z"></param>
        ''' <remarks></remarks>
        Public Sub ToXYZ(ByRef x As Single, ByRef y As Single, ByRef z As Single)
            ' Example: c = (1, 1, 1) gives x = 0.950456, y = 1, z = 1.088754.
            x = 0 : y = 0 : z = 0
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                x += xweight(i) * c(i)
                y += yweight(i) * c(i)
                z += zweight(i) * c(i)
            Next i
        End Sub

        ''' <summary>
        ''' Converts the spectrum from XYZ notation into RGB
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <param name="z"></param>
        ''' <remarks></remarks>
        Public Sub FromXYZ(ByRef x As Single, ByRef y As Single, ByRef z As Single)
            ' These coefficients invert the weights set in Initialize, so FromXYZ after ToXYZ
            ' restores c up to rounding.
            c(0) = 3.240479 * x + -1.53715 * y + -0.498535 * z
            c(1) = -0.969256 * x + 1.875991 * y + 0.041556 * z
            c(2) = 0.055648 * x + -0.204043 * y + 1.057311 * z
        End Sub

        ''' <summary>
        ''' Same value as the y from ToXYZ, without computing x and z.
        ''' </summary>
        Public Function y() As Single
            y = 0
            For i As Integer = 0 To cstCOLOR_SAMPLES - 1
                y += yweight(i) * c(i)
            Next i
        End Function

        ''' <summary>
        ''' Converts the resolution values from XYZ into a RGB color
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToColorF() As ColorF
            Dim x As Single
            Dim y As Single
            Dim z As Single

            ToXYZ(x, y, z)
            ' Applies the FromXYZ coefficients to the ToXYZ result, so the colour comes back as c
            ' up to rounding.
            Return New ColorF(3.240479 * x + -1.53715 * y + -0.498535 * z, -0.969256 * x + 1.875991 * y + 0.041556 * z, 0.055648 * x + -0.204043 * y + 1.057311 * z)
        End Function

        Public Shared Function BuildByColorF(ByRef v_ColorF As ColorF) As Spectrum
            Dim cs(2) As Single
            cs(0) = v_ColorF.R
            cs(1) = v_ColorF.G
            cs(2) = v_ColorF.B
            BuildByColorF = New Spectrum(cs)
        End Function

    End Structure
End Namespace
