''' <summary>
''' Settings shared by the whole GaldeLio.MyriadDatabaseCore5 library.
''' </summary>
Public NotInheritable Class DbCoreShared

    ''' <summary>
    ''' The debug mode at which this library writes to the application's debug log; Off keeps it
    ''' out of the log.
    ''' </summary>
    Public Shared Property DebugMode As DebugMode = DebugMode.Off

    ''' <summary>
    ''' The library writes to the application's debug log (___BRDebug.InitDebug), so it has no
    ''' file of its own for customFilePart to name.
    ''' </summary>
    Public Shared Sub SetDebugMode(customFilePart As String, mode As DebugMode)
        DebugMode = mode
    End Sub

End Class
