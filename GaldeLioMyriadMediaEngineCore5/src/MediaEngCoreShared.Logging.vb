Imports System.IO

''' <summary>
''' What the media engine library shares with its applications: the history log, the logging
''' levels and the profile's local files folder.
''' </summary>
Partial Public Class MediaEngCoreShared

    ''' <summary>
    ''' How much goes to the history log; each level includes those before it.
    ''' </summary>
    Public Enum LoggingLevelEnum
        Critical = 0
        SeriousError = 1
        Normal = 2
        Detailed = 3
        FullTrace = 4
    End Enum

    Public Shared ReadOnly Property AppLog As New AppLog

    ''' <summary>
    ''' Sets the media engine library's debug log level; prefix names the caller in the log.
    ''' </summary>
    Public Shared Sub SetDebugMode(prefix As String, mode As DebugMode)
        ___BRDebug.DebugMode = mode
        ___BRDebug.Append($"{prefix}MediaEngineCore5 debug mode {mode}", DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' The folder of the profile's local files (ProgramData\GaldeLio\Profiles\{profile}), made
    ''' when missing.
    ''' </summary>
    Public Shared Function GetMyriadLocalFilesDirectory(profileName As String) As String
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Profiles", profileName)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Class
