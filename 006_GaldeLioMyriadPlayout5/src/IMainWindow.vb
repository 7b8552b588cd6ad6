Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' The playout window the application keeps in AllMainWindows and its layout fills.
''' </summary>
Friend Interface IMainWindow
    Inherits IMainWindowBasic
End Interface

''' <summary>
''' What the application tells its main windows, handed to the window's own handlers.
''' </summary>
Partial Class MainWindow

    Private Sub Application_OnStationOpened(activeStation As Object) Implements IMainWindowBasic.Application_OnStationOpened
        ProcessStationOpened(activeStation)
    End Sub

    Private Sub Application_BeforeStationClosed(activeStation As Object) Implements IMainWindowBasic.Application_BeforeStationClosed
        ProcessStationClosing(activeStation)
    End Sub

    Private Sub Application_OnStationClosed(activeStation As Object) Implements IMainWindowBasic.Application_OnStationClosed
        ProcessStationClosed(DirectCast(activeStation, ActiveStationInfo).StationInfo.StationId)
    End Sub

    Private Sub FirstChanceCloseCheck() Implements IMainWindowBasic.FirstChanceCloseCheck
        ProcessUserLoggingOut(CurrentUser)
    End Sub

    Private Sub ProcessPostLogout() Implements IMainWindowBasic.ProcessPostLogout
        ProcessUserLoggedOut()
    End Sub

    Private Sub CloseWindow() Implements IMainWindowBasic.Close
        Close()
    End Sub

End Class
