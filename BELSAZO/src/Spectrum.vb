' Models a spectrum as a piecewise-linear curve over two parallel arrays: wavelength breakpoints
' and the values at them. Items evaluates the curve at one wavelength by finding the bracketing
' pair of breakpoints and interpolating, giving zero outside the covered range. Sample evaluates
' four wavelengths through Items. FromInterleaved builds a curve from alternating wavelength/value
' numbers and can normalize it. ToString and Parse share a text form of space-separated
' "wavelength value" pairs, and the converter routes string conversion through them with
' FileManager's English culture.
Option Compare Text

Imports System.ComponentModel
Imports BELSAZO.File
Imports BELSAZO.Renderer

'This structure defines a Spectrum as described by 2 arrays of float
<TypeConverter(GetType(PiecewiseLinearSpectrumConverter))>
Public Structure PiecewiseLinearSpectrum
    Implements iSpectrum
    Implements IFormattable
    Implements IParseable(Of PiecewiseLinearSpectrum)

    Dim lambdas() As Single
    Dim values() As Single

    ''' <summary>
    ''' Scales the values array in place; copies of this structure hold the same array reference, so
    ''' they all see the change.
    ''' </summary>
    Public Sub Scale(s As Single)
        For i = 0 To Values.Length - 1
            values(i) *= s
        Next
    End Sub

    Public Function Sample(lambda As SampledWavelengths) As SampledSpectrum Implements iSpectrum.Sample
        Sample = New SampledSpectrum(True)
        ' Each of the four wavelengths is evaluated independently through Items.
        For i = 0 To 3 'NSpectrumSamples
            Sample.Values(i) = Items(lambda.lambda(i))
        Next
    End Function

    Public Function Items(lambda As Single) As Single Implements iSpectrum.items
        ' An empty spectrum evaluates to zero everywhere.
        If Me.Lambdas.Length = 0 Then Return 0

        'Is the value below our sampled range or
        'is the value after our sampled range?
        If lambda < Me.Lambdas(0) Or lambda > Me.Lambdas(Me.Lambdas.Length - 1) Then Return 0

        ' VB forbids using Me inside a lambda in a structure, so the predicate reads from this
        ' local copy of the breakpoints.
        Dim LambdaFirstIsLower(Me.Lambdas.Count - 1) As Single
        Array.Copy(Me.Lambdas, LambdaFirstIsLower, LambdaFirstIsLower.Length)

        Dim k As Integer

        ' The predicate holds for every breakpoint at or below lambda; k is then used as the left
        ' end of the bracketing pair k, k+1.
        k = FindInterval(Me.Lambdas.Length, Function(i As Integer) As Boolean
                                                Return LambdaFirstIsLower(i) <= lambda
                                            End Function)

        Dim lambda0 As Single = Me.Lambdas(k)
        Dim lambda1 As Single = Me.Lambdas(k + 1)
        ' Example: breakpoints {400, 500} with values {1, 3} and lambda 450 give a fraction of
        ' (450-400)/(500-400) = 0.5, which goes to Lerp with values 1 and 3.
        Return modNow3D.Lerp((lambda - lambda0) / (lambda1 - lambda0),
                                          Me.Values(k), Me.Values(k + 1))
    End Function

    ''' <summary>
    ''' The flag is ignored; this only gives both arrays zero length so Items returns 0.
    ''' </summary>
    Public Sub New(ByVal [default] As Boolean)
        lambdas = New Single() {}
        values = New Single() {}
    End Sub

    ''' <summary>
    ''' The arrays are stored by reference, not copied, and must have equal length.
    ''' </summary>
    Public Sub New(l() As Single, v() As Single)
        Lambdas = l
        Values = v
    End Sub

    Public Shared Function FromInterleaved(ByVal samples() As Single, ByVal normalize As Boolean) As PiecewiseLinearSpectrum
        ' The input alternates wavelength and value, so n is the number of pairs.
        Dim n As Int32 = samples.Length / 2
        Dim lam(-1) As Single
        Dim val(-1) As Single

        ' If the data starts above 360, a point at 359 with the first value is prepended, so the
        ' curve stays flat down to 359 instead of dropping to zero.
        If samples(0) > 360 Then
            ReDim Preserve lam(lam.Length)
            lam(lam.Length - 1) = 359
            ReDim Preserve val(val.Length)
            val(val.Length - 1) = samples(1)
        End If

        For i = 0 To n - 1
            ReDim Preserve lam(lam.Length)
            lam(lam.Length - 1) = samples(2 * i)
            ReDim Preserve val(val.Length)
            val(val.Length - 1) = samples(2 * i + 1)
        Next

        ' The same padding at the top end: a point at 831 repeats the last value. Example: {400,
        ' 0.5, 700, 0.8} becomes wavelengths {359, 400, 700, 831} with values {0.5, 0.5, 0.8,
        ' 0.8}.
        If (lam(lam.Length - 1) < 830) Then
            ReDim Preserve lam(lam.Length)
            lam(lam.Length - 1) = 831
            ReDim Preserve val(val.Length)
            val(val.Length - 1) = val(val.Length - 2)
        End If
        FromInterleaved = New PiecewiseLinearSpectrum(lam, val)

        ' Scales every value by CIE_Y_integral divided by the spectrum's inner product with the y
        ' curve.
        If (normalize) Then FromInterleaved.Scale(modSpectrum.CIE_Y_integral / modSpectrum.InnerProduct(FromInterleaved, Spectra.modInnerSpectrum.y))
    End Function

    ''' <summary>
    ''' Two spectra are equal only when both the wavelength arrays and the value arrays match.
    ''' </summary>
    Public Shared Operator =(ByVal A As PiecewiseLinearSpectrum, ByVal B As PiecewiseLinearSpectrum) As Boolean
        If Not modCommons.AreArraysEqualSingle(A.Lambdas, B.Lambdas) Then Return False
        If Not modCommons.AreArraysEqualSingle(A.Values, B.Values) Then Return False

        Return True
    End Operator


    Public Shared Operator <>(ByVal A As PiecewiseLinearSpectrum, ByVal B As PiecewiseLinearSpectrum) As Boolean
        If Not modCommons.AreArraysEqualSingle(A.Lambdas, B.Lambdas) Then Return True
        If Not modCommons.AreArraysEqualSingle(A.Values, B.Values) Then Return True

        Return False
    End Operator

    ''' <summary>
    ''' The format string is ignored. Example: breakpoints {400, 500} with values {1, 3} give "400 1
    ''' 500 3", and an empty spectrum gives "".
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String,
                                       formatProvider As IFormatProvider) As String Implements IFormattable.ToString
        Dim result As String = ""

        For i = 0 To Me.Lambdas.Length - 1
            result += Me.Lambdas(i).ToString(formatProvider) & " " &
                            Me.Values(i).ToString(formatProvider) & " "
        Next
        If result <> "" Then result = RTrim(result)
        Return result
    End Function

    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString("", FileManager.EngCultureInfo)
    End Function

    Public Overloads Overrides Function ToString() As String
        Return ToString("")
    End Function

    Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

    Public Function Parse(Value As String,
                                  ByVal formatProvider As IFormatProvider) As PiecewiseLinearSpectrum Implements IParseable(Of PiecewiseLinearSpectrum).Parse
        Try
            ' Repeated spaces produce no empty tokens, so any spacing is accepted.
            Dim args As String() = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If args.Length Mod 2 = 0 Then
                ' This also overwrites the arrays of the instance it is called on, and the
                ' returned spectrum shares them.
                Me.Lambdas = New Single(CInt(args.Length / 2) - 1) {}
                Me.Values = New Single(CInt(args.Length / 2) - 1) {}

                Dim j As Int32 = -1
                For i = 0 To args.Length - 1 Step 2
                    j += 1
                    Me.Lambdas(j) = Single.Parse(args(i), formatProvider)
                    Me.Values(j) = Single.Parse(args(i + 1), formatProvider)
                Next
                Return New PiecewiseLinearSpectrum(Lambdas, Values)
            Else
                Throw New System.Exception("Wrong spectrum format")
            End If
        Catch ex As System.Exception
            ' Both an odd token count and a number that fails to parse arrive here, wrapped with
            ' the original exception.
            Throw New System.Exception("Spectrum type mismatch", ex)
        End Try
    End Function

    Public Function Parse(Value As String) As PiecewiseLinearSpectrum
        Return Parse(Value, FileManager.EngCultureInfo)
    End Function

End Structure

Friend Class PiecewiseLinearSpectrumConverter
    Inherits TypeConverter
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function


    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' The culture argument is ignored, so string parsing always uses the English culture.
        Return (New PiecewiseLinearSpectrum(True)).Parse(CType(value, String), FileManager.EngCultureInfo)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(System.String) AndAlso TypeOf value Is PiecewiseLinearSpectrum Then
            ' The spectrum is replaced by its text, and the base converter then returns that text
            ' for a string target.
            value = CType(value, PiecewiseLinearSpectrum).ToString()
        End If
        If destinationType Is GetType(PiecewiseLinearSpectrum) AndAlso TypeOf value Is PiecewiseLinearSpectrum Then
            Return value
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(PiecewiseLinearSpectrum) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class
