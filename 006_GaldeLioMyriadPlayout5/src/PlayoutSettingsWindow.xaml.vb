' Settings dialog that loads one profile's playout settings and shared settings, exposes them for
' binding, and saves both back when OK passes its checks. The constructor loads both objects and
' fills in default data and SQL Server locations. It then reads the stations of the startup
' database into Stations and maps the on-air mode and the DR mixer JSON onto controls and
' properties. Commands open child windows for profiles, the database, the station and per-station
' media engine settings, and picking a database reloads Stations. OkButton_Click checks in a fixed
' order, returns at the first failure, then copies control state back and saves.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Controls
Imports Newtonsoft.Json
Imports Prism.Commands
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Common5

''' <summary>
''' The class is split into two declarations in this file: this one holds the bindable properties
''' and the second, Partial one holds the constructor, the button handlers and the commands.
''' </summary>
Friend Class PlayoutSettingsWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Flags enum whose only member is Normal, with the value zero.
    ''' </summary>
    <Flags()> Public Enum DisplaySettingsFlags
        Normal = 0
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every property here raises change notification through this one method, so bindings refresh
    ''' only when it is called with the matching property name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ReadOnly Property AllowedFeatures As Application.AllowedFeaturesClass
        Get
            Return My.Application.AllowedFeatures
        End Get
    End Property

    ''' <summary>
    ''' Declared as Object, so the UserClickedOk and UserClickedCancel calls on it are bound late,
    ''' at run time.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New Common5.Metrics.WindowWatcher(Me)

    Private _PlayoutSettings As PlayoutSettings
    Public Property PlayoutSettings As PlayoutSettings
        Get
            Return _PlayoutSettings
        End Get
        Set(ByVal value As PlayoutSettings)
            ' Notifies only when the value differs by Equals, or when nothing was set before, so
            ' assigning an equal object triggers no rebinding.
            If _PlayoutSettings Is Nothing OrElse Not _PlayoutSettings.Equals(value) Then
                _PlayoutSettings = value
                NotifyPropertyChanged("PlayoutSettings")
            End If
        End Set
    End Property

    Private WithEvents _SharedSettings As SharedSettings
    Public Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Private Set(ByVal value As SharedSettings)
            If _SharedSettings Is Nothing OrElse Not _SharedSettings.Equals(value) Then
                _SharedSettings = value
                NotifyPropertyChanged("SharedSettings")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Posts the change to the window's dispatcher, so the buttons are updated on the UI thread
    ''' whichever thread raises the event. OK and Cancel stay disabled while a connection test runs.
    ''' </summary>
    Private Sub _SharedSettings_TestingSqlServerConnection(sender As SharedSettings, isTesting As Boolean) _
                                Handles _SharedSettings.TestingSqlServerConnection

        Me.Dispatcher.InvokeAsync(Sub()
                                      OkButton.IsEnabled = Not isTesting
                                      CancelButton.IsEnabled = Not isTesting
                                  End Sub)
    End Sub

    Private _ProfileList As List(Of Common5.ProfileDescription)
    ReadOnly Property ProfileList As List(Of Common5.ProfileDescription)
        Get
            ' The profiles are read only on first access, from the command-line and
            ' application-data locations, and the list is then kept for the life of the window.
            If _ProfileList Is Nothing Then _ProfileList = Common5.Profiles.ReadAllProfiles(GaldeLio.Common5.ProfileDescription.LocationTypeFlags.CommandLine Or
                                                                                             GaldeLio.Common5.ProfileDescription.LocationTypeFlags.MyAppData)
            Return _ProfileList
        End Get
    End Property

    Private _EditProfilesCommand As New DelegateCommand(AddressOf EditProfiles)
    ReadOnly Property EditProfilesCommand As DelegateCommand
        Get
            Return _EditProfilesCommand
        End Get
    End Property


    ''' <summary>
    ''' Opens the shared profile picker as an editor: editing is allowed, it has no OK/Cancel
    ''' buttons and no profile is preselected. Its result is not used here.
    ''' </summary>
    Private Sub EditProfiles()
        Dim Params As New Common5.SelectProfileParams With {
            .AllowEditing = True,
            .ShowOkCancelButtons = False,
            .SelectedProfileName = ""}

        Common5.SelectProfileWindow.Show(Me,
                                 GaldeLio.Common5.ProfileDescription.LocationTypeFlags.CommandLine Or
                                 GaldeLio.Common5.ProfileDescription.LocationTypeFlags.MyAppData,
                                 "Edit Profiles",
                                 Params)
    End Sub

    Private _AvailableSerialPorts As ObservableCollection(Of String)
    ReadOnly Property AvailableSerialPorts As ObservableCollection(Of String)
        Get
            If _AvailableSerialPorts Is Nothing Then
                ' The port names are a snapshot taken on first access. Ports added or removed
                ' later do not appear until a new window is created.
                Dim p() As String = SerialPort.GetPortNames
                _AvailableSerialPorts = New ObservableCollection(Of String)(p.ToList())
            End If
            Return _AvailableSerialPorts
        End Get
    End Property

    ''' <summary>
    ''' Starts as a default instance, so a value exists for binding even when the constructor does
    ''' not replace it (mixer type not DR).
    ''' </summary>
    Private _DRMixerConnectionSettings As New DRAirLite.DRAirLiteMixer.DRConnectionSettings
    Public Property DRMixerConnectionSettings As DRAirLite.DRAirLiteMixer.DRConnectionSettings
        Get
            Return _DRMixerConnectionSettings
        End Get
        Set(ByVal value As DRAirLite.DRAirLiteMixer.DRConnectionSettings)
            If _DRMixerConnectionSettings Is Nothing OrElse Not _DRMixerConnectionSettings.Equals(value) Then
                _DRMixerConnectionSettings = value
                NotifyPropertyChanged("DRMixerConnectionSettings")
            End If
        End Set
    End Property


End Class

Partial Class PlayoutSettingsWindow
    ''' <summary>
    ''' The order of steps matters. ReadStations reads both _PlayoutSettings and _SharedSettings, so
    ''' both must be loaded, and the SQL defaults filled in, before it runs.
    ''' </summary>
    Public Sub New(ByVal profileName As String, ByRef flags As DisplaySettingsFlags)
        MyBase.New()
        InitializeComponent()

        Dim NewSettings As New PlayoutSettings
        NewSettings.LoadProfile(profileName, True)
        PlayoutSettings = NewSettings
        ' HttpServiceHelpUrl has no setter and is computed from PlayoutSettings, so it is
        ' announced by hand once the settings exist.
        NotifyPropertyChanged(NameOf(HttpServiceHelpUrl))

        Dim NewSharedSettings As New SharedSettings
        NewSharedSettings.LoadProfile(profileName, True, SharedSettings.LoadProfileReportingLevelFlags.Errors)
        SharedSettings = NewSharedSettings

        With SharedSettings.FileLocations
            ' A blank data location is replaced with the one found by the media engine core, so
            ' the data-path check on OK starts from a proposed value.
            If String.IsNullOrWhiteSpace(.Data) Then .Data = GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared.FindDataLocation(False)
            With .SqlConnectionSettings
                ' With no server set, the settings switch to Advanced mode with the local
                ' SQLExpress instance. UpdateConnectionString is then called so that
                ' ConnectionString is no longer empty, which ReadStations and SelectStation
                ' require.
                If .ServerNameInstance = "" Then
                    .SettingsMode = Common5.SqlConnectionSettings.SettingsModeEnum.Advanced
                    .ServerNameInstance = "localhost\SQLExpress"
                    .UpdateConnectionString()
                End If
            End With
        End With


        ReadStations()

        MultiProfilesEnabledCheckbox.IsChecked = GaldeLio.Common5.Profiles.IsMultiProfilesEnabled
        ' On-air control is kept in the database in every mode but Off.
        OnAirUseDatabaseRadioOption.IsChecked = (_PlayoutSettings.OnAirControl.ControlMode <> OnAirControl.ControlModeEnum.Off)
        OnAirOffRadioOption.IsChecked = Not OnAirUseDatabaseRadioOption.IsChecked

        ' Only the DR mixer keeps its connection as a JSON string in Mixer.Connection. Other mixer
        ' types leave DRMixerConnectionSettings at its default.
        If _PlayoutSettings.Mixer.MixerType = PlayoutSettings.MixerTypeEnum.DR Then
            Dim DRConnectionSettings As DRAirLite.DRAirLiteMixer.DRConnectionSettings = Nothing

            Try
                ' An exception here and a Nothing result are treated alike: the next line falls
                ' back to fresh default settings.
                DRConnectionSettings = JsonConvert.DeserializeObject(Of DRAirLite.DRAirLiteMixer.DRConnectionSettings)(_PlayoutSettings.Mixer.Connection)
            Catch ex As Exception

            End Try

            If DRConnectionSettings Is Nothing Then DRConnectionSettings = New DRAirLite.DRAirLiteMixer.DRConnectionSettings

            DRMixerConnectionSettings = DRConnectionSettings
        End If

    End Sub


    ''' <summary>
    ''' Checks run in this order: remote engine address, startup database, station count, legacy
    ''' paths, SQL connection, data directory, then ValidateSettings. Any failure or "No" answer
    ''' returns with the dialog left open.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim pThis As PlayoutSettings = _PlayoutSettings

        If pThis.MediaEngineConnection.MediaEngineType = GaldeLio.MyriadMediaEngineCore5.MediaEngine.PlayerTypeEnum.RemoteEngineHost And String.IsNullOrWhiteSpace(pThis.MediaEngineConnection.RemoteEngineAddress) Then
            MessageBox.Show("You need to enter the address of the computer that is running the Media Engine Host", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' A startup database is needed when auto-open is on or multi-station mode is on, because
        ' both open it at start.
        If (pThis.Startup.AutoOpenDatabase Or pThis.MultiStationEnabled) And pThis.Startup.InitialDatabase = "" Then
            MessageBox.Show("You need to select which database to automatically open when Myriad starts", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If pThis.MultiStationEnabled Then
            Dim nbrStations As Integer = Stations.Where(Function(s) s.IsSelected).Count
            Select Case nbrStations
                Case 0
                    MessageBox.Show("In Multi-Station mode you need to select at least one Station to automatically open when Myriad starts", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                ' Example: with 3 stations ticked and MaximumNumberQae at 2, the licence message
                ' shows and the save stops. Exactly 2 would pass.
                Case Is > AllowedFeatures.MaximumNumberQae
                    MessageBox.Show($"You have selected {nbrStations} stations to be opened for Playback, but your current License only allows up to {AllowedFeatures.MaximumNumberQae} to be opened.",
                                    ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                Case Else
                    'Nothing to do - continue;
            End Select
        End If

        Dim multiStationSettings As PlayoutSettingsCore.MultiStationModeSettings = pThis.MultiStation
        ' The saved station list is rebuilt from the ticked rows on every OK click and ordered by
        ' StationId. For example, ticked IDs 5 and 2 are stored as 2, 5.
        multiStationSettings.Stations.Clear()
        If Me.Stations.Count > 0 Then
            For Each StationInfo In Stations.OrderBy(Function(s) s.StationInfo.StationId)
                If StationInfo.IsSelected Then multiStationSettings.Stations.Add(StationInfo.Settings)
            Next
        End If

        With _SharedSettings
            ' Item1 of the returned pair is compared with the data location, and Item2 with the
            ' media location and with the first additional media location. All comparisons ignore
            ' case.
            Dim legacyLocations As Tuple(Of String, String) = .GetLegacyMyriadDataLocation(.ProfileName)
            If legacyLocations IsNot Nothing AndAlso String.Equals(legacyLocations.Item1, .FileLocations.Data, StringComparison.InvariantCultureIgnoreCase) Then
                ' Defaults to No, so pressing Enter cancels the save rather than accepting the
                ' legacy path.
                Dim result As MessageBoxResult = MessageBox.Show("WARNING! This data location was used by an older version of Myriad Playout." & vbNewLine & vbNewLine &
                                            "Northwind Audio STRONGLY recommend that you use a new location for Myriad v5 as many of the files and settings can cause conflicts with Myriad v4 data" & vbNewLine & vbNewLine &
                                            "Are you sure you want to continue?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If result = MessageBoxResult.No Then Return
            End If


            If legacyLocations IsNot Nothing AndAlso String.Equals(legacyLocations.Item2, .FileLocations.Media, StringComparison.InvariantCultureIgnoreCase) Then
                Dim result As MessageBoxResult = MessageBox.Show("WARNING! This media location was used by an older version of Myriad Playout for it's AudioWall." & vbNewLine & vbNewLine &
                                            "Northwind Audio STRONGLY recommend that you use a new location for Myriad v5 as many of the files and settings can cause conflicts with Myriad v4 data" & vbNewLine & vbNewLine &
                                            "Are you sure you want to continue?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If result = MessageBoxResult.No Then Return
            End If
            ' Only the first entry of AdditionalMediaLocations is checked against the legacy media
            ' path.
            If .FileLocations.AdditionalMediaLocations.Count > 0 AndAlso legacyLocations IsNot Nothing AndAlso String.Equals(legacyLocations.Item2, .FileLocations.AdditionalMediaLocations.First.Path, StringComparison.InvariantCultureIgnoreCase) Then
                Dim result As MessageBoxResult = MessageBox.Show("WARNING! This media location was used by an older version of Myriad Playout for it's AudioWall." & vbNewLine & vbNewLine &
                                            "Northwind Audio STRONGLY recommend that you use a new location for Myriad v5 as many of the files and settings can cause conflicts with Myriad v4 data" & vbNewLine & vbNewLine &
                                            "Are you sure you want to continue?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If result = MessageBoxResult.No Then Return
            End If

            With .FileLocations
                If Not .SqlConnectionSettings.TestServerConnection(10, False) Then
                    MessageBox.Show($"Myriad could not connect to your SQL Server ('{ .SqlConnectionSettings.Description}')", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If

                ' Empty and badly formed paths stop the save. A well-formed but missing directory
                ' is created if the user agrees, and declining or a failed creation also stops it.
                ' Any other result goes on to validation.
                Select Case ___BRGeneral.CheckDirectoryIsValid(.Data, True, True)

                    Case ___BRGeneral.CheckDirectoryResultsEnum.IsEmpty
                        MessageBox.Show("You must specify a location for your data files", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return

                    Case ___BRGeneral.CheckDirectoryResultsEnum.InvalidPath
                        MessageBox.Show("You must start your data location with either a network path (e.g. '\\MyServer\MyShare') or a drive letter (e.g. 'd:\Myriad')", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return

                    Case ___BRGeneral.CheckDirectoryResultsEnum.ValidButMissing
                        If MessageBox.Show($"The data file location '{ .Data}' does not exist, do you want it to be created for you?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No OrElse
                           Not SharedMethods.CreateDirectory(.Data, False) Then Return
                End Select
            End With

            Dim result2 As SharedSettings.LoadSettingsResultEnum = .ValidateSettings(SharedSettings.LoadProfileReportingLevelFlags.All)
            ' Results at or below ErrorFixed in the enum's order stop the save. Only values above
            ' it let the settings be written.
            If result2 <= SharedSettings.LoadSettingsResultEnum.ErrorFixed Then Return
        End With


        GaldeLio.Common5.Profiles.IsMultiProfilesEnabled = MultiProfilesEnabledCheckbox.IsChecked

        ' Choosing the database turns an Off mode On; a mode that already uses it is kept.
        If OnAirOffRadioOption.IsChecked Then
            pThis.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Off
        ElseIf pThis.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Off Then
            pThis.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.On
        End If

        With pThis.Mixer
            ' Writes the bound DR settings back as JSON only when the mixer type is DR at the
            ' moment OK is pressed.
            If .MixerType = PlayoutSettings.MixerTypeEnum.DR Then .Connection = JsonConvert.SerializeObject(_DRMixerConnectionSettings)
        End With

        ' AndAlso means the shared settings are saved only after the playout settings saved
        ' successfully. Setting DialogResult to True closes the dialog only when both saves
        ' succeeded.
        If pThis.SaveProfile AndAlso _SharedSettings.SaveProfile Then
            _WindowWatcher.UserClickedOk()

            Me.DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    ReadOnly Property SelectDatabaseCommand As New DelegateCommand(AddressOf SelectDatabase)

    ''' <summary>
    ''' An empty result means the picker was left without a choice, and nothing changes.
    ''' </summary>
    Private Sub SelectDatabase()
        Dim params As New SelectDatabaseWindow.SelectDatabaseWindowParams With {
            .SelectedDatabase = _PlayoutSettings.Startup.InitialDatabase,
            .AllowEditing = True}

        Dim result As String = SelectDatabaseWindow.Show(Me, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.Myriad, "Select database", params)
        If result = "" Then Return

        _PlayoutSettings.Startup.InitialDatabase = result

        ' The chosen database is opened once under a wait cursor and closed again if that open
        ' succeeded. ReadStations then reopens it to refresh the station list.
        Using New Common5.WaitCursor
            Dim Database As New MyriadDatabase(Nothing, _SharedSettings.FileLocations)
            If Database.OpenDatabase(_PlayoutSettings.Startup.InitialDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, True, False) Then
                Database.CloseDatabase()
            End If
        End Using
        ReadStations()
    End Sub

    ReadOnly Property SelectStationCommand As New DelegateCommand(AddressOf SelectStation)

    ''' <summary>
    ''' Needs both a connection string and a startup database. Without them only a warning is shown.
    ''' The current InitialStationId is preselected in the picker.
    ''' </summary>
    Private Sub SelectStation()
        Dim newStationId As Integer = _PlayoutSettings.Startup.InitialStationId
        If _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString > "" And _PlayoutSettings.Startup.InitialDatabase > "" Then
            Using WaitCursor As New WaitCursor
                Dim Database As New MyriadDatabase(Nothing, _SharedSettings.FileLocations)
                If Database.OpenDatabase(_PlayoutSettings.Startup.InitialDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, True, False) Then
                    Dim params As New SelectStationWindow.SelectStationParams With {
                        .SelectedStationId = newStationId,
                        .ShowOnAirInformation = (_PlayoutSettings.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Emulating)
                    }
                    ' The wait cursor's override is switched off while the modal picker is open
                    ' and switched back on after it returns.
                    WaitCursor.DisableCursorOverride = True
                    newStationId = SelectStationWindow.Show(Me, Database, StationInfo.StationTypeEnum.QAE, params)
                    ' A negative result is taken as no choice, so InitialStationId and StationName
                    ' stay as they were.
                    If newStationId >= 0 Then
                        _PlayoutSettings.Startup.InitialStationId = newStationId
                        UpdateStationName()
                    End If
                    WaitCursor.DisableCursorOverride = False
                End If
            End Using
        Else
            MessageBox.Show("You must enter a database configuration and select a Database to open!", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    ReadOnly Property Stations As New ObservableCollection(Of SelectedStationInfo)
    ''' <summary>
    ''' Each station in the database becomes one row. A row whose ID already has saved multi-station
    ''' settings takes those settings and starts ticked. Any other row starts unticked, with its
    ''' media engine mode defaulted by ID.
    ''' </summary>
    Private Sub ReadStations()
        Stations.Clear()
        If _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString > "" And _PlayoutSettings.Startup.InitialDatabase > "" Then
            Dim Database As New MyriadDatabase(Nothing, _SharedSettings.FileLocations)
            ' When the connection string or database is missing, or the open fails, control falls
            ' through to the end, which clears the list and sets StationName to an empty string
            ' rather than "(Unknown)".
            If Database.OpenDatabase(_PlayoutSettings.Startup.InitialDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, False, False) Then
                Dim pStations As List(Of StationInfo) = Database.ReadStationInfos(Nothing, True, False)
                If pStations IsNot Nothing Then
                    For Each s In pStations
                        Dim Item As New SelectedStationInfo With {.StationInfo = s}
                        ' The ID is copied into the row's own fresh settings so that an unticked
                        ' row, if ticked later, is saved by OkButton_Click under the right
                        ' station.
                        Item.Settings.StationId = s.StationId

                        Dim Settings As GaldeLio.MyriadPlayoutCore5.MultiStation.MultiStationSettings = PlayoutSettings.MultiStation.Stations.Where(Function(ss) ss.StationId = s.StationId).FirstOrDefault
                        If Settings IsNot Nothing Then
                            Item.Settings = Settings
                            Item.IsSelected = True
                        Else
                            If s.StationId = 0 Then
                                'For Stations with an ID of '0' - under Myriad v4 this was the standard database that was supplied with the software.  Each station
                                '   had its AA stored in numbered directories - StationId 0 was stored in C:\ProgramData\Myriad\Playlists\0 whilst stations 1..n
                                '   were stored in a 'StationID' directory.  To keep compatability - make sure that stations with ID 0 use StationId for their
                                '   AudioAlert directories rather than Myriad 5's default (StationName).
                                Item.Settings.MediaEngineMode = MultiStation.MediaEngineModeEnum.WithStationId
                            Else
                                ' Stations with any ID other than 0 default to name-based media
                                ' engine directories.
                                Item.Settings.MediaEngineMode = MultiStation.MediaEngineModeEnum.UsesName
                            End If
                        End If
                        Stations.Add(Item)
                    Next
                End If

                ' Runs after the list is filled, so the name lookup sees the new stations.
                UpdateStationName()
                Return
            End If
        End If
        Stations.Clear()
        StationName = ""
    End Sub

    ''' <summary>
    ''' Examples: with no stations the name is "(Unknown)". With InitialStationId 7 and no station 7
    ''' in the list it is "(ID:7 not found)". Otherwise it is the matching row's Caption.
    ''' </summary>
    Private Sub UpdateStationName()
        If Stations Is Nothing OrElse Stations.Count = 0 Then
            StationName = "(Unknown)"
        Else
            Dim newStatioId As Integer = _PlayoutSettings.Startup.InitialStationId
            Dim station As SelectedStationInfo = Stations.Where(Function(s) s.StationInfo.StationId = newStatioId).FirstOrDefault
            If station Is Nothing Then
                StationName = $"(ID:{newStatioId} not found)"
            Else
                StationName = station.Caption
            End If
        End If
    End Sub

    Private _StationName As String
    Public Property StationName As String
        Get
            Return _StationName
        End Get
        Set(ByVal value As String)
            ' Like the other setters, this notifies only on a real change. The null check avoids
            ' calling Equals on Nothing the first time.
            If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
                _StationName = value
                NotifyPropertyChanged("StationName")
            End If
        End Set
    End Property

    ReadOnly Property EditStationMediaEngineSettingsCommand As New DelegateCommand(Of SelectedStationInfo)(AddressOf ExecuteEditStationMediaEngineSettings, AddressOf CanExecuteEditStationMediaEngineSettings)
    Private Function CanExecuteEditStationMediaEngineSettings(ByVal item As SelectedStationInfo) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Opens the playout media engine settings for one station, with the player count bounded to 4
    ''' through 12. The per-station suffix selects that station's settings under the shared profile
    ''' name.
    ''' </summary>
    Private Sub ExecuteEditStationMediaEngineSettings(ByVal item As SelectedStationInfo)

        If item Is Nothing Then Return

        Dim MEParams As New MediaEngineSettingsWindow.SettingsWindowParams

        MEParams.MinimumNumberPlayers = 4
        MEParams.MaximumNumberPlayers = 12

        Dim suffix As String = My.Application.GetPerStationFilenameSuffix(item.StationInfo)

        Dim settingsWindow As Window = New MediaEngineSettingsWindow(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, MEParams, SharedSettings.ProfileName, suffix)
        settingsWindow.Title &= " - " & item.StationInfo.ToString
        ' Setting Owner makes the dialog modal to this window, so ShowDialog returns only after it
        ' closes.
        settingsWindow.Owner = Me
        ' Only a True dialog result records a directory event, and only when a directory database
        ' exists. The restart notice follows.
        If settingsWindow.ShowDialog Then
            If Not My.Application.DirectoryDatabase Is Nothing Then
                My.Application.AddEventToDirectoryAsync(New Directory5.EventItem(2001, 2, item.StationInfo.ToString, Directory5.EventItem.DirectoryEventStatusEnum.Information))
            End If
            MessageBox.Show("You may need to restart this application for any changes to take effect", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ReadOnly Property OpenFirewallInfoCommand As New DelegateCommand(AddressOf OpenFirewallInfo)

    Private Sub OpenFirewallInfo()
        PlayoutCoreShared.DisplayHttpServiceInformation(_PlayoutSettings.Connections.ServiceHostHttpPort)
    End Sub

    ''' <summary>
    ''' The help page of the HTTP playout service at the port and path of these settings.
    ''' </summary>
    ReadOnly Property HttpServiceHelpUrl As String
        Get
            ' The null-conditional operator returns Nothing while PlayoutSettings is still unset,
            ' for example while InitializeComponent sets up bindings before the constructor loads
            ' the settings.
            Return _PlayoutSettings?.Connections.HttpServiceHelpUrl
        End Get
    End Property

    ReadOnly Property OpenUrlCommand As New DelegateCommand(Of Object)(AddressOf OpenUrl, AddressOf CanOpenUrl)

    ''' <summary>
    ''' The argument comes in as Object from the command parameter and is passed straight to
    ''' Process.Start, which opens it through the shell. Exceptions are caught and not reported.
    ''' </summary>
    Private Sub OpenUrl(url As Object)
        Try
            Process.Start(url)

        Catch ex As Exception

        End Try
    End Sub

    ReadOnly Property OpenHttpServiceExampleUrlCommand As New DelegateCommand(Of Object)(AddressOf OpenHttpServiceExampleUrl, AddressOf CanOpenUrl)

    Private Function CanOpenUrl(url As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The restart notice is shown on every click, before the URL is opened, because a changed port
    ''' or path only takes effect after a restart.
    ''' </summary>
    Private Sub OpenHttpServiceExampleUrl(url As Object)
        MessageBox.Show("If you have just changed this setting then you need to restart Myriad before you can connect via a web browser",
                        ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Try
            Process.Start(url)
        Catch ex As Exception

        End Try
    End Sub

End Class
