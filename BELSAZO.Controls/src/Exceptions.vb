''' <summary>
''' Defines application exceptions: one copies a given exception's message and appends a timestamped
''' line with its stack trace to ErrorLog.txt; two carry fixed messages.
''' </summary>
Public Class Exception
    Inherits System.ApplicationException

    Public Sub New(ByVal objException As System.Exception)
        MyBase.New(objException.Message)

        ' Append mode keeps earlier entries; the relative path resolves against the current
        ' directory.
        Dim objWriter As New IO.StreamWriter("ErrorLog.txt", True)
        objWriter.Write(Now.ToString() & " " & _
            objException.Message & " " & _
            objException.StackTrace & _
            vbCrLf)
        objWriter.Close()
    End Sub
End Class

Public Class CameraNotInSceneException
    Inherits System.ApplicationException

    Public Sub New()
        MyBase.New("The Camera must be associated at a Scene")
    End Sub
End Class

Public Class N3DRunTimeJustUsedException
    Inherits System.ApplicationException
    Public Sub New()
        MyBase.New("The Run-Time option is just used from another N3DViewer!")
    End Sub

End Class
