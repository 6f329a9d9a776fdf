Option Compare Text

Imports System.Configuration
Imports System.IO


Namespace Exception
    ''' <summary>
    ''' BELSAZO generic exception
    ''' </summary>
    Public Class Exception
        Inherits ApplicationException


        ''' <summary>
        ''' Save all the stack of exception calls
        ''' </summary>
        ''' <param name="objException"></param>
        Sub New(ByVal objException As System.Exception)

            ' Only the message is copied and no inner exception is set. The original type and
            ' stack survive only in the log file.
            MyBase.New(objException.Message)

            ' Every construction appends to the log, even if the exception is never thrown. An IO
            ' failure here propagates out of the constructor.
            Exception.ErrorLog(objException)

        End Sub

        ''' <summary>
        ''' File dove salvare l'errore che si verifica
        ''' </summary>
        ''' <param name="objException">Eccezzione che viene generata</param>
        Shared Sub ErrorLog(ByVal objException As System.Exception)

            Dim stErrorLogLocation As String = ""
            ' A missing key returns Nothing, which VB treats as equal to "". So a missing or empty
            ' setting both fall back to the startup folder.
            If ConfigurationManager.AppSettings("LogErrorPath") <> "" Then
                stErrorLogLocation = ConfigurationManager.AppSettings("LogErrorPath") & "\ErrorLog.txt"
            Else
                stErrorLogLocation = Application.StartupPath & "\ErrorLog.txt"
            End If

            ' True means append: the file is created if absent and extended otherwise. It is
            ' closed after each entry.
            ' Render threads log at the same time: one writer at a time.
            SyncLock GetType(Exception)
                Using s As New StreamWriter(stErrorLogLocation, True)
                    ' The timestamp uses the current culture. A message or stack trace that contains
                    ' line breaks spreads one entry over several lines.
                    s.Write(Now.ToString() & " " & objException.Message & " " & objException.StackTrace & vbCrLf)
                End Using
            End SyncLock

        End Sub
    End Class

    ''' <summary>
    ''' Viene gettata quando si tenta di aggiungere un membro a oggetto nothing
    ''' </summary>
    Public Class AddingOjectNullException

        Inherits ApplicationException

        Sub New()

            MyBase.New("Instance Null")

        End Sub
    End Class

    Public Class ScreenBufferNothingException

        Inherits ApplicationException

        Sub New()

            MyBase.New("The Screen buffer has been set to nothing! Use the SetScreen method of the Camera.")

        End Sub

    End Class

    ''' <summary>
    ''' Gettata quando la camera non è inserita in nessuna scena
    ''' </summary>
    Public Class CameraNotInSceneException

        Inherits ApplicationException

        Sub New()

            MyBase.New("The Camera must be associated at a Scene")

        End Sub

    End Class

    ''' <summary>
    ''' Gettata quando la camera è uguale a nothing
    ''' </summary>
    Public Class CameraNothingException

        Inherits ApplicationException

        Sub New()

            MyBase.New("The Camera attribute of the ViewPort has been set to nothing!")

        End Sub

    End Class

    Public Class FileTypeWrongException

        Inherits ApplicationException

        Sub New()

            MyBase.New("File Type Wrong!")

        End Sub

    End Class

    Public Class FileWriteException

        Inherits ApplicationException

        Sub New()

            MyBase.New("File write error!")

        End Sub

    End Class

    Public Class KeyDuplicatedException
        Inherits ApplicationException


        Sub New()

            MyBase.New("Key duplicated!")

        End Sub


    End Class


    Public Class FileNotFoundException
        Inherits ApplicationException

        ''' <summary>
        ''' Costruttore Eccezzione che non trova un file
        ''' </summary>
        ''' <param name="v_FileName">Nome del file che non viene trovato</param>
        ''' <param name="v_InnerException">Eccezzione sulla manipolazione IO che si è generata</param>
        Sub New(ByVal v_FileName As String, ByVal v_InnerException As System.Exception)

            ' Inside this namespace the name refers to this class, not to the System.IO exception
            ' imported above.
            MyBase.New("File not Found! (" & v_FileName & ")", v_InnerException)

        End Sub
    End Class

    Public Class ApproximationException
        Inherits ApplicationException


        Sub New()

            MyBase.New("Possibility of approximation problems!")

        End Sub


    End Class

End Namespace
