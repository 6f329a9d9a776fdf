''' <summary>
''' Named scene plug-in; ExecutePlugIn may replace the scene by reference and reports what needs
''' refreshing.
''' </summary>
Public Interface iPlugInScene
    Enum PlugInActionResult
        None
        RefreshInterface
        RefreshScene
    End Enum

    ReadOnly Property Name As String
	Function ExecutePlugIn(ByRef v_objScene As Scene) As PlugInActionResult
End Interface
