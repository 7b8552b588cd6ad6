' Hosts a media engine server in a WPF window that displays its settings, log and playback
' history, and exposes commands for editing settings, closing a player and checking for updates.
' The window takes the server host through its public constructor and publishes the server,
' settings and log through INotifyPropertyChanged for data binding. On load it sets the display
' language, title and history auto-scroll, and opens the version history page once whenever that
' file has changed. Closing asks for confirmation, with extra prompts while players are active or
' recorders busy, records the outcome through the window watcher, and shuts the application down
' once the window has closed.
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports Prism.Commands
Imports Application = System.Windows.Application

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits Window
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Typed as Object, so the TrackEvent calls in the Closing handler are resolved late-bound at
    ''' run time.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for any named property; AttachToEngine and the Loaded handler also
    ''' call it directly to refresh bindings whose values did not pass through a setter.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _EngineHostSettings As EngineHostSettings
    Public Property EngineHostSettings As EngineHostSettings
        Get
            Return _EngineHostSettings
        End Get
        Set(value As EngineHostSettings)
            ' The value is stored when the field is still Nothing or when Equals reports a
            ' difference, so assigning an equal object raises no notification.
            If _EngineHostSettings Is Nothing OrElse Not _EngineHostSettings.Equals(value) Then
                _EngineHostSettings = value
                NotifyPropertyChanged("EngineHostSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only and forwarded from a shared instance, so the Loaded handler notifies it by hand to
    ''' make bindings read it.
    ''' </summary>
    Public ReadOnly Property AppLog As MyriadMediaEngineCore5.AppLog
        Get
            Return MyriadMediaEngineCore5.MediaEngCoreShared.AppLog
        End Get
    End Property


    Private _MediaEngineServer As MediaEngineServerHost
    Public Property MediaEngineServer As MediaEngineServerHost
        Get
            Return _MediaEngineServer
        End Get
        Private Set(value As MediaEngineServerHost)
            If _MediaEngineServer Is Nothing OrElse Not _MediaEngineServer.Equals(value) Then
                _MediaEngineServer = value
                NotifyPropertyChanged("MediaEngineServer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises change notifications for both properties without replacing them, so bound controls
    ''' re-read the current objects even though the setters would skip an equal value.
    ''' </summary>
    Public Sub AttachToEngine()
        NotifyPropertyChanged("MediaEngineServer")
        NotifyPropertyChanged("EngineHostSettings")
    End Sub

    Public Property MediaEngineSettingsCommand As DelegateCommand(Of MainWindow)
    ''' <summary>
    ''' Always allows execution, so the settings command is never disabled.
    ''' </summary>
    Private Function CanExecuteEditMediaEngineSettings() As Boolean
        Dim result As Boolean = True
        Return result
    End Function

    Private Sub ExecuteEditMediaEngineSettings()
        ' Opens the settings editor for the profile the running engine uses, which requires
        ' MediaEngineServer and its engine to be set.
        Dim meseditwin As Window = New MyriadMediaEngineCore5.MediaEngineSettingsWindow(MyriadMediaEngineCore5.MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, Nothing, MediaEngineServer.MediaEngine.Settings.ProfileName, "")
        meseditwin.Owner = Me
        Dim b = meseditwin.ShowDialog()
        ' ShowDialog returns a nullable Boolean, and an If test treats Nothing the same as False,
        ' so the restart notice appears only after an explicit True result.
        If b Then
            MessageBox.Show("You may need to restart this application for any changes to take effect", GeneralMethods.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Sub FileExitMenu_Click(sender As Object, e As RoutedEventArgs) Handles FileExitMenu.Click
        Me.Close()
    End Sub

    Private Sub VersionHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles VersionHistoryMenuItem.Click
        DisplayVersionHistoryInformation(True)
    End Sub

    Private Sub DisplayVersionHistoryInformation(ByVal forceDisplay As Boolean)
        ' The page is looked for in a Docs folder beside the application.
        Dim docPath = My.Application.Info.DirectoryPath & "\Docs\MyriadMediaEngine5VersionHistory.html"
        Try
            Dim fileWriteTimeUtc = IO.File.GetLastWriteTimeUtc(docPath)
            Dim lastDateUtc As DateTime = DateTime.SpecifyKind(My.Settings.LastVersionInformationDateUtc, DateTimeKind.Utc)
            ' The two-second margin covers small differences in stored times. For example, with a
            ' saved time of 10:00:00, a file time of 10:00:01 is not shown and 10:00:03 is, unless
            ' display is forced.
            If forceDisplay Or fileWriteTimeUtc > lastDateUtc.AddSeconds(2.0) Then
                Try
                    ' A failure to open the page is reported only when display was requested,
                    ' and the file time is still saved below, so the page is not offered again
                    ' until the file changes.
                    Process.Start(docPath)
                Catch ex As Exception
                    If forceDisplay Then
                        MessageBox.Show("The version history could not be opened." & vbNewLine & vbNewLine & ex.Message,
                                        GeneralMethods.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                End Try
                ' Saving the file time records that this version of the page has been offered, so
                ' the next automatic check compares against it.
                My.Settings.LastVersionInformationDateUtc = fileWriteTimeUtc
                My.Settings.Save()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Leaves MediaEngineServer unset, although the Loaded handler and the settings command
    ''' dereference it.
    ''' </summary>
    Private Sub New()
        _WindowWatcher = New Common5.Metrics.WindowWatcher(Me)

        MediaEngineSettingsCommand = New DelegateCommand(Of MainWindow)(AddressOf ExecuteEditMediaEngineSettings, AddressOf CanExecuteEditMediaEngineSettings)
        ClosePlayerCommand = New DelegateCommand(Of Integer?)(AddressOf ClosePlayer)
        _CheckForUpdatesCommand = New DelegateCommand(AddressOf ExecuteCheckUpdatesCommandAsync)
        InitializeComponent()

        Me.EngineHostSettings = My.Application.EngineHostSettings
    End Sub

    ''' <summary>
    ''' Command properties are created before InitializeComponent so they already exist when the
    ''' XAML bindings are evaluated.
    ''' </summary>
    Sub New(ByVal engineServerHost As MediaEngineServerHost)
        _WindowWatcher = New Common5.Metrics.WindowWatcher(Me)
        MediaEngineSettingsCommand = New DelegateCommand(Of MainWindow)(AddressOf ExecuteEditMediaEngineSettings, AddressOf CanExecuteEditMediaEngineSettings)
        ClosePlayerCommand = New DelegateCommand(Of Integer?)(AddressOf ClosePlayer)
        _CheckForUpdatesCommand = New DelegateCommand(AddressOf ExecuteCheckUpdatesCommandAsync)
        InitializeComponent()

        ' must be after InitializeComponent() call:
        MediaEngineServer = engineServerHost

        Me.EngineHostSettings = My.Application.EngineHostSettings
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Debug.EnterMethod()
        ' Applies the current thread culture to the window so bound dates and numbers are
        ' formatted in it rather than the WPF default.
        Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' Watches the history list's item collection so each added entry can be scrolled into
        ' view.
        AddHandler CType(HistoryListView.Items, Specialized.INotifyCollectionChanged).CollectionChanged, AddressOf HistoryListView_CollectionChanged
        Me.NotifyPropertyChanged("AppLog")
        ' Puts the engine's profile name in the title, which requires the server and its engine to
        ' be set before the window loads.
        Me.Title = My.Application.Info.Title & String.Format(" (Profile {0})", MediaEngineServer.MediaEngine.ProfileName)
        ' Passing False shows the version history only when its file is newer than the time last
        ' saved.
        DisplayVersionHistoryInformation(False)
        Debug.ExitMethod()
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Shuts down the whole application once the main window has closed, not only this window.
        System.Windows.Application.Current.Shutdown()
    End Sub

    Public Property ClosePlayerCommand As DelegateCommand(Of Integer?)
    Private Sub ClosePlayer(ByVal index As Integer?)
        ' Without a command parameter, the player at index 1 is closed.
        If Not index.HasValue Then index = 1
        _MediaEngineServer.MediaEngine.MediaPlayers.Players(index.Value).Close(MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Playback)
    End Sub

    Private Sub HistoryListView_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action

            Case Specialized.NotifyCollectionChangedAction.Add
                ' Only the first added item is scrolled to; when several items are added in one
                ' change, the others are not scrolled into view.
                HistoryListView.ScrollIntoView(e.NewItems(0))
        End Select
    End Sub

    Public ReadOnly Property CheckForUpdatesCommand As DelegateCommand
    ''' <summary>
    ''' As an Async Sub, exceptions from the awaited check are not returned to the command caller.
    ''' The message appears only when the check reports nothing newer.
    ''' </summary>
    Private Async Sub ExecuteCheckUpdatesCommandAsync()
        Dim checkNewer As Boolean = Await My.Application.AppMetrics.CheckForUpdatesOnHockeyAppAsync(GaldeLio.Common5.Metrics.CheckingReasonEnum.ManualCheck)
        If Not checkNewer Then MessageBox.Show("There are no newer Preview/Beta updates available.",
                                               GeneralMethods.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

    End Sub

    ''' <summary>
    ''' Turns a bare path or address into something Process.Start can open, and returns False for
    ''' empty input or a failed launch instead of throwing.
    ''' </summary>
    Public Shared Function OpenWebpage(ByVal url As String) As Boolean
        If String.IsNullOrWhiteSpace(url) Then Return False
        If url.Contains(":\") Then
            If Not url.StartsWith("file://", StringComparison.InvariantCultureIgnoreCase) Then
                url = "file://" & url.Replace("\", "/")
            End If
        Else
            If Not url.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) Then
                url = "http://" & url
            End If
        End If
        Try
            Process.Start(url)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub MainWindow_Closing(ByVal sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Collects string-valued reasons in metrics and numeric counts in properties for the
        ' tracked closing event.
        Dim metrics As New Dictionary(Of String, String)
        Dim properties As New Dictionary(Of String, Double)
        ' No is the default button, so pressing Enter cancels the close.
        If MessageBox.Show("Are you sure you want to close the Myriad Media Engine Host?",
                                            GeneralMethods.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then

            _WindowWatcher.TrackEvent("windowClosingCancelled", metrics, properties)
            e.Cancel = True
            Exit Sub
        End If
        ' The busy-device checks are skipped when no server or engine is attached, and closing
        ' then proceeds after the first prompt.
        If MediaEngineServer IsNot Nothing AndAlso MediaEngineServer.MediaEngine IsNot Nothing Then
            With MediaEngineServer.MediaEngine
                ' Counts non-idle players. For example, 4 players with 3 idle gives 1, which
                ' triggers the second prompt.
                Dim runningItemsCount As Integer = .MediaPlayers.NumberPlayers - .MediaPlayers.GetAvailablePlayerCount(MyriadMediaEngineCore5.MediaPlayerState.StatusEnum.Idle)
                properties.Add("runningMediaItemsCount", runningItemsCount)
                If runningItemsCount > 0 Then
                    metrics.Add("warningReasonPlaying", "atLeastOneRunningItem")
                    If MessageBox.Show("You have at least one media item in a player" & vbNewLine & vbNewLine & "Are you ABSOLUTELY sure you want to close the Myriad Media Engine Host?",
                                                        GeneralMethods.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then

                        _WindowWatcher.TrackEvent("windowClosingCancelled", metrics, properties)
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
                ' Counts non-idle recorders in the same way, so any busy recorder triggers a third
                ' prompt.
                Dim recordingCount As Integer = .MediaRecorders.NumberDevices - .MediaRecorders.GetAvailableDeviceCount(MyriadMediaEngineCore5.MediaDeviceBase.StatusBaseEnum.Idle)
                properties.Add("recordingMediaItemsCount", recordingCount)
                If recordingCount > 0 Then
                    metrics.Add("warningReasonRecording", "atLeastOneRecordingItem")
                    If MessageBox.Show("You are currently recording!" & vbNewLine & vbNewLine & "Are you ABSOLUTELY sure you want to close the Myriad Media Engine Host?",
                                            GeneralMethods.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then

                        ' Each cancelled close reports whatever reasons and counts were gathered
                        ' up to that prompt.
                        _WindowWatcher.TrackEvent("windowClosingCancelled", metrics, properties)
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
            End With
        End If
        ' Reached only when every prompt was answered Yes, and it is tracked before the Closed
        ' handler shuts the application down.
        _WindowWatcher.TrackEvent("windowClosing", metrics, properties)
    End Sub

End Class
