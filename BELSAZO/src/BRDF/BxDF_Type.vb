Imports BELSAZO.Engine.Render

Namespace BRDF
''' <summary>
''' Contract for one reflectance layer. f evaluates the value for a direction pair, Sample_f draws
''' wi and returns value over pdf, and Pdf gives the density for a given pair. Sample_f also reports
''' its result through the ByRef pdf, flags and pdfIsProportional.
''' </summary>
Public Interface BxDF_Type


	''' <summary>
	''' BRDF of the layer
	''' </summary>
	''' <returns>Color of BRDF</returns>
	Function BRDF() As Color.ColorF

	''' <summary>
	''' non_delta_Function f() for the integrators
	''' </summary>
	''' <param name="wo">Outgoing direction of light</param>
	''' <param name="wi">Incoming direction of light</param>
	''' <param name="Mode">Light Path way: from Camera, Light</param>
	''' <returns>BRDF value</returns>
	''' <remarks>wi must be sampled by func_sample_f(). BRDF cannot be found if wi is not derived from the func_sample_f() function.
	''' BxDFFlags.Unset
	''' must be assigned.</remarks>
	Function f(wo As Point3D, wi As Point3D, mode As MultiplexedMLT.TransportMode) As Color.ColorF

	''' <summary>
	''' Sampling of the BRDF function
	''' </summary>
	''' <param name="wo">This is given from the integrator. Some BRDFs can be changed by this value even it is a delta function.</param>
	''' <param name="wi">This value must be outputted.</param>
	''' <param name="uc">Can be used for choosing one of two lobes. If the BRDF is DeltaTransmission, you should return (Color.ColorF.FromArgb(0,0,0), 0.0F) if uc &lt; 0.5F </param>
	''' <param name="u">Sampling point on the surface</param>
	''' <param name="pdf">delta function is 1. If sampling is Cosine sampling, pdf = N dot L / Pi</param>
	''' <param name="mode">Path way: from Camera or Light</param>
	''' <param name="pdfIsProportional">If pdf is proportional to the BRDF, pdfIsProportional = true</param>
	''' <returns>Result of sampled non_delta Function / pdf value</returns>
	Function Sample_f(wo As Point3D, ByRef wi As Point3D, ByVal uc As Single, ByVal u As PointF2D, ByRef pdf As Single,
	mode As MultiplexedMLT.TransportMode, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Color.ColorF

	''' <summary>
	''' If the surface is non parametric, the pdf is the integrated value of the reverse of the BSDF function (cf. PBR p1139). For ex: A full matte object.
	''' </summary>
	''' <param name="wo">Based on local coordinate system</param>
	''' <param name="wi">(Sample_f result)</param>
	''' <param name="mode">Transport mode according to the path way from Camera or Light</param>
	''' <param name="sampleflags">Can be used for choosing one of two lobes (Reflect or Transmit)</param>
	''' <returns>cf. returns of Sample_f function </returns>
	Function Pdf(wo As Point3D, wi As Point3D, mode As MultiplexedMLT.TransportMode, Optional sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As Single

	''' <summary>
	''' Read-only ray type tied to this layer.
	''' </summary>
	Function get_type() As Ray.RayType
	''' <summary>
	''' Returns combined BxDFFlags bits. Test each bit with And rather than comparing for equality.
	''' </summary>
	Function flags() as BxDFFlags

	Function GetGlossy() As Single

	''' <summary>
	''' Opacity is a ColorF, so it can differ per colour channel.
	''' </summary>
	Function GetOpacity() As Color.ColorF

	''' <summary>
	''' Used for R.I.S.
	''' </summary>
	Sub Regularize()

End Interface
End Namespace
