''' <summary>
''' Settings shared by the whole GaldeLio.MyriadMediaEngineCore5 library.
''' </summary>
Public NotInheritable Class MediaEngCoreShared

    ''' <summary>
    ''' Who asked for an item to be played: Unknown, not stated; MediaService, the
    ''' playout service; RemoteControl, a remote control through the service; eWeb, the web
    ''' (its position notification).
    ''' </summary>
    Public Enum PlayMediaSourceEnum
        Unknown = 0
        MediaService
        RemoteControl
        eWeb
    End Enum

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
