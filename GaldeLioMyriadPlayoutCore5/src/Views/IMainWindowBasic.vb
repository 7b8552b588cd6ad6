Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' What the application asks of each of its main windows. The stations are 006's
''' ActiveStationInfo, passed as Object.
''' </summary>
Public Interface IMainWindowBasic
    ReadOnly Property ContainingPanel As System.Windows.Controls.Panel
    Property MyriadDatabase As MyriadDatabase
    Sub SetupWindow()
    Sub ProcessUserLogin(newUser As MyriadUser)
    Sub ProcessPostLogout()
    ''' <summary>
    ''' Called before a user logs out, so the window can finish what it is editing.
    ''' </summary>
    Sub FirstChanceCloseCheck()
    Sub Application_OnStationOpened(activeStation As Object)
    Sub Application_BeforeStationClosed(activeStation As Object)
    Sub Application_OnStationClosed(activeStation As Object)
    Sub Close()
End Interface
