''' <summary>
''' Provides the film side of spectral rendering. BaseFilm decides how wavelengths are sampled, and
''' by default it samples the visible range. RGBFilm adds nothing beyond that default. PixelSensor
''' turns a sampled radiance spectrum into sensor RGB using three densely sampled matching curves,
''' which Create looks up by one fixed name prefix.
''' </summary>
Public MustInherit Class BaseFilm

    Protected Sub New()
    End Sub

    Friend Overridable Function SampleWavelengths(ByVal u As Single) As SampledWavelengths
        Return SampledWavelengths.SampleVisible(u)
    End Function

End Class


Public Class RGBFilm
    Inherits BaseFilm

    Public Sub New()
        MyBase.New()
    End Sub

End Class

Friend Class PixelSensor
    Public r_bar, g_bar, b_bar As DenselySampledSpectrum

    Public Sub New(ByVal r As iSpectrum, ByVal g As iSpectrum, ByVal b As iSpectrum)
        r_bar = New DenselySampledSpectrum(r)
        g_bar = New DenselySampledSpectrum(g)
        b_bar = New DenselySampledSpectrum(b)
    End Sub

    Public Function ToSensorRGB(ByVal L As SampledSpectrum, ByVal lambda As SampledWavelengths) As BELSAZO.Color.ColorF
        ' Dividing by the wavelength PDF before averaging curve times L over the samples makes
        ' each channel a Monte Carlo estimate of the integral of the curve times L.
        L = SafeDiv(L, lambda.ToPDF())
        Return New BELSAZO.Color.ColorF((r_bar.Sample(lambda) * L).Average(), (g_bar.Sample(lambda) * L).Average(), (b_bar.Sample(lambda) * L).Average())
    End Function

    Public Shared Function Create() As PixelSensor
        Dim name As String = "canon_eos_100d"
        Dim r As iSpectrum = GetNamedSpectrum(name + "_r")
        Dim g As iSpectrum = GetNamedSpectrum(name + "_g")
        Dim b As iSpectrum = GetNamedSpectrum(name + "_b")
        Return New PixelSensor(r, g, b)
    End Function
End Class
