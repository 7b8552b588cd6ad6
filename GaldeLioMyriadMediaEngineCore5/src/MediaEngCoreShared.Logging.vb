Imports System.IO

''' <summary>
''' What the media engine library shares with its applications: the history log, the logging
''' levels and the profile's local files folder.
''' </summary>
Partial Public Class MediaEngCoreShared

    ''' <summary>
    ''' How much goes to the history log; each level includes those before it. Settings keep
    ''' the level by name. Error, ListenConnections, Minor and Verbose are the playout service's.
    ''' </summary>
    Public Enum LoggingLevelEnum
        Critical = 0
        SeriousError = 1
        [Error] = 2
        ListenConnections = 3
        Normal = 4
        Minor = 5
        Detailed = 6
        Verbose = 7
        FullTrace = 8
    End Enum

    Public Shared ReadOnly Property AppLog As New AppLog

    ''' <summary>
    ''' The folder of the profile's local files (the profile's folder under
    ''' Profiles.ProfilesDirectory), made when missing.
    ''' </summary>
    Public Shared Function GetMyriadLocalFilesDirectory(profileName As String) As String
        Dim folder = Path.Combine(Profiles.ProfilesDirectory, profileName)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Class
