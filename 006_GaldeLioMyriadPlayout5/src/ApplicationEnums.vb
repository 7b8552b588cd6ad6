' Defines the enumerations the application uses: why a login or logout happened, the start-up exit
' codes (OK is 0 and the others count up from 1 in declared order, so UserCancelled is 1), and the
' Regular or Dark skin choice.
Partial Public Class Application
    Inherits System.Windows.Application

    Friend Enum LoginReasonEnum As Integer
        Startup = 0
        PostLogout = 1
        MainMenuLogin = 2
        MainWindowButtonClick = 3
    End Enum

    Friend Enum LogoutReasonEnum As Integer
        Shutdown = 0
        MainMenuLogout = 1
    End Enum

    ''' <summary>
    ''' How the start ended: the program's exit code when it fails (OK = 0).
    ''' </summary>
    Friend Enum ExitCodesEnum As Integer
        OK = 0
        UserCancelled
        InitialSettingsError
        PlayoutSettingsError
        MediaEngineError
        DirectoryAccessError
        NoDatabaseSelected
        DatabaseOpenError
        DatabaseLocationError
    End Enum

    Public Enum SkinEnum As Integer
        Regular = 0
        Dark = 1
    End Enum

End Class
