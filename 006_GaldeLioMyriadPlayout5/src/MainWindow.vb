' Main-window code that connects application-wide services to the window and handles its menus,
' dialogs and station commands. Most properties just return objects held by My.Application, so the
' window keeps little state of its own: the hardware manager reference, the tab-header size flag,
' the station collections and the command objects. Hardware line events come in through the
' WithEvents hardware manager field and all go to one processing method, which is why Me_Loaded
' assigns that field. The hardware and permission dialogs edit copies or separate permission
' objects, and the live settings are written back, saved and reloaded only when the user confirms.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Media
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports Prism.Events
Imports GaldeLio.Common5
Imports GaldeLio.Common5.StatusBar
Imports GaldeLio.Directory5
Imports GaldeLio.Common5.Authentication
Imports GaldeLio.Common5.External
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayout5.Layouts
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Events
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.Tasks
Imports GaldeLio.SmoothStream5
Imports GaldeLio.MyriadDatabaseCore5.Models
Imports GaldeLio.Publishing5
Imports GaldeLio.MyriadDatabaseCore5.Models.System

Partial Friend Class MainWindow
	Inherits Window

#Region " Region: USER COMPONENT CODE"


	''' <summary>
	''' Opens a contact window owned by the window that contains the sender and centred over the
	''' sender. If the event carries no contact, a new empty Contact is used. InitialiseAsync is
	''' awaited before Show, so the window appears already filled in, and it receives
	''' EditContactsPermissionHandler as its callback for editing permissions.
	''' </summary>
	Private Async Sub OnOpenNewContact(sender As Object, e As DirectoryEventArgs)
		Dim NewContactWindow As New ContactWindow(My.Application.DirectoryDatabase)
		NewContactWindow.Owner = HelperWpf.FindParent(Of Window)(sender)
		HelperWpf.CenterOverElement(NewContactWindow, sender)
		Dim ThisContact As Contact = e.Contact
		If ThisContact Is Nothing Then ThisContact = New Contact
		Await NewContactWindow.InitialiseAsync(ThisContact, AddressOf EditContactsPermissionHandler)
		NewContactWindow.Show()
	End Sub

	''' <summary>
	''' Follows the same steps as OnOpenNewContact: the owner is the sender's window, a new Contact
	''' is used when the event has none, and the window is initialised before it is shown.
	''' </summary>
	Private Async Sub OnCreateNewContact(sender As Object, e As DirectoryEventArgs)
		Dim NewContactWindow As New ContactWindow(My.Application.DirectoryDatabase)
		NewContactWindow.Owner = HelperWpf.FindParent(Of Window)(sender)
		HelperWpf.CenterOverElement(NewContactWindow, sender)
		Dim ThisContact As Contact = e.Contact
		If ThisContact Is Nothing Then ThisContact = New Contact
		Await NewContactWindow.InitialiseAsync(ThisContact, AddressOf EditContactsPermissionHandler)
		NewContactWindow.Show()
	End Sub

	''' <summary>
	''' Builds a directory view and a database view of the same permissions list and lets the user
	''' edit both in a modal dialog. Both are written back into the list only when ShowDialog
	''' returns True. Cancelling, or a Nothing result (which If treats as False), leaves the list
	''' untouched and returns False, so the caller learns whether anything changed.
	''' </summary>
	Public Function EditContactsPermissionHandler(sender As ContactView, permissions As PermissionsList) As Boolean
		Dim DirectoryPermissions As New DirectoryPermissions()
		DirectoryPermissions.SyncFromPermissions(permissions)
		Dim MyriadPermissions As New MyriadDatabaseCore5.MyriadPermissions
		MyriadPermissions.SyncMyriadPermissionsFromPermissions(permissions)
		Dim EditPermissionsWindow As New EditMyriadPermissionsWindow
		With EditPermissionsWindow
			.DirectoryPermissions = DirectoryPermissions
			.MyriadPermissions = MyriadPermissions
			.Owner = HelperWpf.FindParent(Of Window)(sender)
		End With
		If EditPermissionsWindow.ShowDialog Then
			DirectoryPermissions.SyncToPermissions(permissions)
			MyriadPermissions.SyncMyriadPermissionsToPermissions(permissions)
			Return True
		Else
			Return False
		End If
	End Function

#End Region

	''' <summary>
	''' These read-only properties forward to the application-level instances, so bindings on the
	''' window always see the application's current objects. MediaPlayers returns Nothing while no
	''' media engine exists.
	''' </summary>
	Public ReadOnly Property MediaEngine As MediaEngine
		Get
			Return My.Application.MediaEngine
		End Get
	End Property

	Public ReadOnly Property MediaPlayers As MediaPlayers
		Get
			Return My.Application.MediaEngine?.MediaPlayers
		End Get
	End Property

	Public ReadOnly Property AllowedFeatures() As Application.AllowedFeaturesClass
		Get
			Return My.Application.AllowedFeatures
		End Get
	End Property

	Public ReadOnly Property PlayoutSettings() As PlayoutSettings
		Get
			Return My.Application.PlayoutSettings
		End Get
	End Property

	Public ReadOnly Property SharedSettings() As SharedSettings
		Get
			Return My.Application.SharedSettings
		End Get
	End Property

	Public ReadOnly Property CommandProcessor() As Commands.Processor
		Get
			Return My.Application.CommandProcessor
		End Get
	End Property

	Public ReadOnly Property LicenseManager() As GaldeLio.Licensing5.LicenseManager
		Get
			Return My.Application.LicenseManager
		End Get
	End Property

	Public ReadOnly Property ShowTests() As Boolean
		Get
			Dim result As Boolean
			Try
				' Matches case-insensitively anywhere in any argument, not only as a whole
				' argument. For example, "/SHOWTESTS" and "-x/showtestsnow" both turn the flag on.
				' Any failure while reading the arguments gives False.
				result = Environment.GetCommandLineArgs().Any(Function(c) c.IndexOf("/showtests", StringComparison.CurrentCultureIgnoreCase) >= 0)
			Catch ex As Exception
				result = False
			End Try
			Return result
		End Get
	End Property

	Public ReadOnly Property AppPreviewMode As Boolean
		Get
			Return False
		End Get
	End Property

	Private WithEvents _HardwareManager As HardwareManager
	Public Property HardwareManager As HardwareManager
		Get
			' The first read fills the field through the setter rather than directly. This raises
			' the change notification, and because the field is declared WithEvents, it also
			' attaches the LineEvent and OtherDeviceLineEvent handlers.
			If _HardwareManager Is Nothing Then HardwareManager = My.Application.HardwareManager
			Return _HardwareManager
		End Get
		Set(value As HardwareManager)
			' Assigns and notifies only when the instance is different. Reassigning after
			' LoadHardwareManager creates a new manager therefore refreshes bindings and moves the
			' event handlers to the new object.
			If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
				_HardwareManager = value
				NotifyPropertyChanged("HardwareManager")
			End If
		End Set
	End Property

	''' <summary>
	''' Both hardware event paths end in the same method. Each passes the assignment, the on/off
	''' state and a source identifier: here the line index of the address, and in
	''' OtherDeviceLineEvent the event's SourceReference.
	''' </summary>
	Private Sub _HardwareManager_LineEvent(sender As HardwareManager, lineAssignment As HardwareManagerBase.LineAssignment, ev As HardwareEvent) Handles _HardwareManager.LineEvent
		ProcessHwLineAssignmentEventAsync(lineAssignment.Assignment, ev.IsOn, lineAssignment.Address.LineIndex)
	End Sub

	Private Sub _HardwareManager_OtherDeviceLineEvent(sender As HardwareManagerBase, e As GaldeLio.MyriadPlayoutCore5.Hardware.HardwareManager.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
		ProcessHwLineAssignmentEventAsync(e.Assignment, e.IsOn, e.SourceReference)
	End Sub

#Region " Region: Private member variables "

	Private ReadOnly _WindowWatcher As New WindowWatcher(Me)
	Private _FinishedLoading As Boolean

#End Region

#Region " Region: Private functions "

	Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		EnterMethod()

		' WPF elements format dates and numbers with their Language. Setting it from the thread
		' culture makes bindings follow the user's regional settings.
		Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

		' Attaching the hardware manager here wires up its WithEvents handlers, so hardware line
		' events start being forwarded once the window has loaded.
		HardwareManager = My.Application.HardwareManager

		_FinishedLoading = True

		Dim NewTitle As String = DesktopAppShared.GetWindowTitle()
		Title = NewTitle

		' Passes False, so the version history opens only if its file has changed since it was
		' last shown.
		DisplayVersionHistoryInformation(False)

		ExitMethod()
	End Sub

#End Region

#Region " Region: Layout Manager "

	Public ReadOnly Property LayoutManager As LayoutManager
		Get
			Return My.Application.LayoutManager
		End Get
	End Property

	Private Sub InstallLayoutFileMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles InstallLayoutFileMenuItem.Click
		Dim dlg As New OpenFileDialog
		With dlg
			.Filter = "Layout File (*.xml)|*.xml"
			.FilterIndex = 0
			.Title = "Select the Layout File to import:"
			.CheckFileExists = True
			.Multiselect = False
			.DefaultExt = "xml"
			.FileName = ""
		End With

		' Leaves unless the user confirmed the dialog. Cancelling returns False, which fails the
		' comparison with True.
		If Not dlg.ShowDialog = True Then Exit Sub

		' Keeps the first non-blank selected name. LayoutFilename stays Nothing if there is none,
		' and then nothing is imported.
		Dim LayoutFilename As String = dlg.FileNames.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).FirstOrDefault
		If LayoutFilename IsNot Nothing Then

			' A file whose length is not positive, such as an empty file, is rejected before any
			' attempt to parse it.
			If GetFileLength(LayoutFilename) <= 0 Then
				MessageBox.Show(String.Format("The Layout File '{0}' is not valid!", LayoutFilename), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
				Exit Sub
			End If

			Using LayoutWaitCursor As New WaitCursor
				Dim TestLayout As New Layout

				If TestLayout.LoadFromFile(LayoutFilename, True, True) Then
					' Only layouts of version 5 or later are installed. For example, a file that
					' loads with Version 4 gets the incompatibility message instead.
					If TestLayout.Version >= 5 Then
						With LayoutManager
							' The destination keeps only the file name. Importing
							' C:\Temp\Studio.xml therefore targets Studio.xml inside
							' LocalLayoutsPath, which can collide with an existing layout.
							Dim DestPath As String = System.IO.Path.Combine(.LocalLayoutsPath, IO.Path.GetFileName(LayoutFilename))
							If CheckFileExists(DestPath) Then
								' The dialog defaults to No. Answering No leaves the method, and
								' the Using block still disposes the wait cursor.
								If MessageBox.Show(String.Format("There is already a Layout with the filename '{0}', do you want to overwrite it?", IO.Path.GetFileName(LayoutFilename)), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
							End If
							' Copy file
							Try
								Using New WaitCursor
									' Overwrite is passed as True because the user has either
									' confirmed replacing the file or there was no file to
									' replace.
									IO.File.Copy(LayoutFilename, DestPath, True)
									' Reload the list of Layouts
									.LoadLayoutsCommand.Execute()
									' Find the layout file just added and select it
									Dim LayoutInfo = .AllLocalLayoutInfos.Where(Function(l) l.Filename = DestPath).FirstOrDefault
									' The reloaded list is searched by the full destination path,
									' so the layout that was just copied becomes the selected one.
									' If no entry matches, the selection is left alone.
									If LayoutInfo IsNot Nothing Then .SelectLayout(LayoutInfo)
								End Using
							Catch ex As Exception
								ReportError(String.Format("importing the Layout file '{0}'", LayoutFilename), ex, False)
							End Try
						End With

					Else
						LayoutWaitCursor.DisableCursorOverride = True
						MessageBox.Show(String.Format("The Layout File '{0}' is not compatible with this version of Myriad", LayoutFilename), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
					End If
				Else
					LayoutWaitCursor.DisableCursorOverride = True
					MessageBox.Show(String.Format("The file '{0}' is not a valid Myriad Layout File", LayoutFilename), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
				End If
			End Using

		End If
	End Sub

#End Region

	Private _ShowLargeTabHeaders As Boolean
	Public Property ShowLargeTabHeaders As Boolean
		Get
			Return _ShowLargeTabHeaders
		End Get
		Set(value As Boolean)
			' Swaps the shared application resource between the big and small thickness resources,
			' saves the choice in the current user's layout preferences when a user is logged in,
			' and raises a notification only when the value actually changes.
			If Not (_ShowLargeTabHeaders.Equals(value)) Then
				_ShowLargeTabHeaders = value
				If _ShowLargeTabHeaders Then
					My.Application.Resources("MainWindowTabItemHeaderCurrentThickness") = FindResource("MainWindowTabItemHeaderBigThickness")
				Else
					My.Application.Resources("MainWindowTabItemHeaderCurrentThickness") = FindResource("MainWindowTabItemHeaderSmallThickness")
				End If
				If CurrentUser IsNot Nothing Then CurrentUser.Preferences.Layout.ShowLargeTabHeaders = _ShowLargeTabHeaders
				NotifyPropertyChanged("ShowLargeTabHeaders")
			End If
		End Set
	End Property

#Region " Region: Menu Items "

	Private Sub FileExitMenu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles FileExitMenu.Click
		Try
			' An exception while closing is printed in debug builds and otherwise ignored.
			Close()
		Catch ex As Exception
#If DEBUG Then
			Debug.Print(ex.ToString)
#End If
		End Try
	End Sub

	Private Sub HardwareSettingsMenu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles HardwareSettingsMenu.Click
		Dim NewWindow = New HardwareSettingsWindow
		With NewWindow
			.Owner = Me

			' The dialog receives copies of every device connection and every line assignment, so
			' edits made in it do not affect the running configuration until OK is pressed.
			Dim CurrentConnections = CType(My.Application.HardwareManager, HardwareManagerBase).DeviceConnections
			For n = 0 To CurrentConnections.Count - 1
				NewWindow.DeviceConnections.Add(CurrentConnections(n).GetCopy)
			Next

			For n = 0 To My.Application.PlayoutSettings.HardwareLineAssignments.Count - 1
				NewWindow.LineAssignments.Add(HardwareManager.GetCopyOfLineAssignment(My.Application.PlayoutSettings.HardwareLineAssignments(n)))
			Next

			' On OK, an event is logged to the directory when a directory database exists. Then
			' the stored connections are rebuilt with keys 0, 1, 2… in dialog order, and the line
			' assignments are rebuilt in the same order.
			If .ShowDialog Then
				' Display when hardware devices enabled / disabled
				If My.Application.DirectoryDatabase IsNot Nothing Then My.Application.AddEventToDirectoryAsync(New EventItem(DirectoryEventTypeEnum.SystemEvent, 3, "", EventItem.DirectoryEventStatusEnum.OK))

				' Update Hardware Device Connection settings
				My.Application.PlayoutSettings.HardwareDeviceConnections.Clear()
				For n = 0 To NewWindow.DeviceConnections.Count - 1
					My.Application.PlayoutSettings.HardwareDeviceConnections.Add(n, NewWindow.DeviceConnections(n))
				Next
				' Update Line Assignment settings
				My.Application.PlayoutSettings.HardwareLineAssignments.Clear()
				For n = 0 To NewWindow.LineAssignments.Count - 1
					My.Application.PlayoutSettings.HardwareLineAssignments.Add(NewWindow.LineAssignments(n))
				Next
				' The hardware manager is rebuilt, and the new instance is passed to the
				' HardwareManager property, only if the profile saves successfully. If the save
				' fails, the running manager stays as it was.
				If My.Application.PlayoutSettings.SaveProfile Then
					' Now Reload the settings
					My.Application.LoadHardwareManager()
					' And update the Line Assignments Tab
					HardwareManager = My.Application.HardwareManager
				End If
			End If

			' The dialog is closed whether it was confirmed or cancelled.
			.Close()
		End With
	End Sub

	Private Sub DatabaseSettingsMenu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DatabaseSettingsMenu.Click
		' Station settings are reloaded into every active station display only when
		' DisplaySettings returns True.
		If My.Application.MyriadDatabase.DisplaySettings() Then
			' Display when MySQL settings changed event
			If My.Application.DirectoryDatabase IsNot Nothing Then My.Application.AddEventToDirectoryAsync(New EventItem(DirectoryEventTypeEnum.SystemEvent, 51, "", EventItem.DirectoryEventStatusEnum.OK))
			For Each StationDisplay In ActiveStations
				LoadStationSettings(StationDisplay)
			Next
		End If
	End Sub

	Private Sub StationAttributesMenu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles StationAttributesMenu.Click
		With My.Application.MyriadDatabase
			If .DisplayStationAttributes(Me) Then
				' Display when Station Attributes changed event
				If My.Application.DirectoryDatabase IsNot Nothing Then My.Application.AddEventToDirectoryAsync(New EventItem(DirectoryEventTypeEnum.SystemEvent, 52, "", EventItem.DirectoryEventStatusEnum.OK))
				' Reload the station attributes
				Dim ActiveStation = My.Application.ActiveStations.Values.FirstOrDefault
				' Only the first active station's family station ID has its attributes read again.
				' Nothing is reloaded when no station is active.
				If ActiveStation IsNot Nothing Then .ScheduleStorage.ReadAttributes(ActiveStation.StationInfo.FamilyStationId, False)
			End If
		End With
	End Sub

	Private Sub OpenRecycleBinFolderMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OpenRecycleBinFolderMenuItem.Click
		' The Recycle folder sits inside the media file location. Process.Start opens the folder
		' through the shell, and any failure is reported to the user.
		Dim RecyclePath As String = IO.Path.Combine(My.Application.SharedSettings.FileLocations.Media, "Recycle")
		Try
			Process.Start(RecyclePath)
		Catch ex As Exception
			ReportError(String.Format("opening the Recycle folder '{0}'", RecyclePath), ex, False)
		End Try
	End Sub

	Private Sub VersionHistoryMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles VersionHistoryMenuItem.Click
		DisplayVersionHistoryInformation(True)
	End Sub

	Private Sub DisplayVersionHistoryInformation(forceDisplay As Boolean)
		' The path is built by string concatenation under the application directory, and
		' KeyboardShortcutsMenuItem_Click uses the same pattern.
		Dim filePath As String = My.Application.Info.DirectoryPath + "\Docs\MyriadPlayout5VersionHistory.html"
		Try
			Dim VersionFileDate As DateTime = IO.File.GetLastWriteTimeUtc(filePath)
			Dim LastVersionDate As DateTime = DateTime.SpecifyKind(My.Settings.LastVersionInformationDateUtc, DateTimeKind.Utc)
			' A two-second tolerance guards against small timestamp differences. For example, with
			' 10:00:00 stored, a file time of 10:00:01 is not shown but 10:00:03 is. Forcing
			' always shows the file.
			If forceDisplay Or VersionFileDate > LastVersionDate.AddSeconds(2) Then
				Try
					Process.Start(filePath)
				Catch ex As Exception
#If DEBUG Then
					Debug.Print(ex.ToString)
#End If
					' When the file opens on its own at startup, a failure stays silent. Only an
					' explicit menu request reports the error.
					If forceDisplay Then ReportError(String.Format("opening the version history '{0}'", filePath), ex, False)
				End Try
				' The stored time is updated even if opening failed, so a file that cannot be
				' opened is not retried on every launch. Errors while reading times or saving
				' settings are swallowed by the outer Try.
				My.Settings.LastVersionInformationDateUtc = VersionFileDate
				My.Settings.Save()
			End If
		Catch ex As Exception
#If DEBUG Then
			Debug.Print(ex.ToString)
#End If
		End Try
	End Sub

#Region " Region: Help Menu "

	Private Sub CommandProcessorCommandsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles CommandProcessorCommandsMenuItem.Click
		My.Application.DisplayAvailableMacroCommands()
	End Sub

	Private Sub KeyboardShortcutsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles KeyboardShortcutsMenuItem.Click
		Dim filePath As String = My.Application.Info.DirectoryPath + "\Docs\Myriad Playout v5 Keyboard Shortcuts.html"
		' If the document cannot be opened, the exception is discarded without any message.
		Try
			' Open Document
			Process.Start(filePath)
		Catch ex As Exception
		End Try
	End Sub

	Private Sub RestCommandsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles RestCommandsMenuItem.Click
		' The HTTP playout service's help page, which lists its calls, as the playout settings' link opens it.
		Try
			Process.Start(My.Application.PlayoutSettings.Connections.HttpServiceHelpUrl)
		Catch ex As Exception
		End Try
	End Sub

	Private Sub AboutMenu_Click(sender As Object, e As RoutedEventArgs) Handles AboutMenu.Click
		' The About window is modal and owned by this window.
		Call New AboutWindow With {.Owner = Me}.ShowDialog()
	End Sub

#End Region

#End Region

#Region " === UI Panels Service ===================================================== "

#Region " Shell Panel: Active Stations "


	''' <summary>
	''' Holds the station entries that the window works with. DatabaseSettingsMenu_Click walks
	''' ActiveStations, presumably built on this collection, to reload each station's settings.
	''' </summary>
	Private _ActiveStations As New ObservableCollection(Of MainWindowActiveStation)


	Private _LoggedOutActiveStations As New ObservableCollection(Of MainWindowActiveStation)

	''' <summary>
	''' This command takes an ActiveStationInfo parameter, and its CanExecute check decides whether
	''' the close action is offered for that station.
	''' </summary>
	Private _CloseStationCommand As New Prism.Commands.DelegateCommand(Of ActiveStationInfo)(AddressOf ExecuteCloseStation, AddressOf CanExecuteCloseStation)

	Private _DisplayPreferencesCommand As New Prism.Commands.DelegateCommand(AddressOf DisplayPreferences)

	Private _ChangePasswordCommand As New Prism.Commands.DelegateCommand(AddressOf ChangePasswordAsync, AddressOf CanChangePassword)

#End Region

#Region " Playout Panel: Settings Menu "

	Private _ReloadStationSettingsCommand As New Prism.Commands.DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteReloadStationSettings, AddressOf CanExecuteReloadStationSettings)
	Public ReadOnly Property ReloadStationSettingsCommand As Prism.Commands.DelegateCommand(Of MainWindowActiveStation)
		Get
			Return _ReloadStationSettingsCommand
		End Get
	End Property
	''' <summary>
	''' The command is disabled when no station item is given.
	''' </summary>
	Private Function CanExecuteReloadStationSettings(item As MainWindowActiveStation) As Boolean
		Return (item IsNot Nothing)
	End Function
	Private Sub ExecuteReloadStationSettings(activeStation As MainWindowActiveStation)
		' Does nothing if the item or its station info is missing. Otherwise it refreshes that
		' station's settings from the database by station ID and then reloads them into the
		' display, in that order, so the display picks up the refreshed values.
		If activeStation?.ActiveStationInfo IsNot Nothing Then
			MyriadDatabase.RefreshStationSettings(activeStation.ActiveStationInfo.StationInfo.StationId, False)
			LoadStationSettings(activeStation)
		End If
	End Sub


#End Region

#Region " Help Menu Command handlers "


#End Region


#Region " Demo Pack Bar "




#End Region

#Region " Live Read Scripts "


#End Region

#End Region

End Class
