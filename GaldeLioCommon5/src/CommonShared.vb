''' <summary>
''' Settings the Common5 library shares with the applications that use it.
''' </summary>
Public Class CommonShared

    ''' <summary>
    ''' Sets the library's debug log level; prefix names the caller in the log.
    ''' </summary>
    Public Shared Sub SetDebugMode(prefix As String, mode As DebugMode)
        ___BRDebug.DebugMode = mode
        ___BRDebug.Append($"{prefix}Common5 debug mode {mode}", DebugMode.Normal)
    End Sub

End Class
