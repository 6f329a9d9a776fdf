''' <summary>
''' Spectrum contract: a value at one wavelength, or values sampled at several wavelengths.
''' </summary>
Friend Interface iSpectrum
	Function items(lambda As Single) As Single
	Function Sample(lambda As SampledWavelengths) As SampledSpectrum
End Interface
