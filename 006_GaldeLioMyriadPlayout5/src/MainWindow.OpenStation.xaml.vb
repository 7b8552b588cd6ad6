' Handles the main window's Open Station menu item by handing the work to the application-level
' station prompt, so no station-opening logic lives in the window.
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceModel.Description
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.CommandProcessor
Imports GaldeLio.Common5.Database
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.PrismMvvm
Imports GaldeLio.Common5.WpfMvvm
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Auditions
Imports GaldeLio.MyriadPlayoutCore5.ClockEditor
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.MediaBrowser
Imports GaldeLio.MyriadPlayoutCore5.ScheduleEditor
Imports GaldeLio.MyriadPlayoutCore5.Triggers
Imports GaldeLio.SmoothStream5
Imports Itenso.Windows.Input
Imports Prism.Commands
Imports Prism.Events
Imports Prism.Regions


Partial Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Because this is an Async Sub event handler, control goes back to the dispatcher at the first
    ''' unfinished await, which keeps the window responsive. Any exception from the prompt is raised
    ''' on the UI synchronization context instead of reaching a caller.
    ''' </summary>
    Private Async Sub OpenStationMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles OpenStationMenuItem.Click
        ' The reason value marks this request as coming from the main menu.
        Await My.Application.PromptOpenStationAsync(Application.LoginReasonEnum.MainMenuLogin, False)
    End Sub

End Class
