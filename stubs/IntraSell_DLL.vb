' Stand-in for the host application's shared library IntraSell_DLL, which is not to be had here:
' only the members this project calls. Errors are logged; the host program would show them to its user.
Namespace IntraSell_DLL
    Public Module ModuleLog
        Private ReadOnly _lock As New Object
        Private ReadOnly _logFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "ModuleLog.log")

        Public Sub WriteLog(text As String)
            SyncLock _lock
                IO.File.AppendAllText(_logFile, Now.ToString("yyyy-MM-dd HH:mm:ss ") & text & Environment.NewLine)
            End SyncLock
        End Sub

        Public Sub WriteLog(ex As Exception)
            WriteLog(ex.ToString())
        End Sub
    End Module

    Public Module ModuleMessages
        Public Sub HandleAppError(ex As Exception)
            ModuleLog.WriteLog(ex)
        End Sub
    End Module
End Namespace
