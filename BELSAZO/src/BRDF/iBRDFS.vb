Imports System.ComponentModel
Imports BELSAZO.Engine.Render

Namespace BRDF
''' <summary>
''' Every call takes RenderSession ByRef, so results such as Pdf_Lum are written back into the
''' session. Browsable(False) hides CanSample from property grids.
''' </summary>
Public Interface iBRDFS
    <Browsable(False)> _
    ReadOnly Property CanSample() As Boolean

    Function BRDFS(ByRef r_RenderSession As RenderSession) As Color.ColorF
    Function BRDFSSample(ByRef r_RenderSession As RenderSession, UV As PointF2D) As SampleType
    Function BRDFSF(ByRef r_RenderSession As RenderSession) As Color.ColorF
    ''' <summary>Calcola pdf sulla BRDF e mette il risultato in RenderSession.Pdf_Lum</summary>
	''' <param name="r_RenderSession">Render Session</param>
	''' <returns>Pdf</returns>
	Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single

    Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D
End Interface

End Namespace
