''' <summary>
''' Plug-in callback that receives the file name of a saved render.
''' </summary>
Public Interface iPlugInRender
	Sub onSaveRender(FileName As String)
End Interface
