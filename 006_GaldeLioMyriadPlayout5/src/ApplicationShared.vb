Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Directory5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.Licensing5.WPF.Controls
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports DevComponents.WPF.Controls

Partial Public Class Application
	Inherits System.Windows.Application
	Implements IAppCallback
	Implements INotifyPropertyChanged

#Region "Login and Logout"

	Friend Async Function PromptForLoginAsync(reason As LoginReasonEnum, forceLoginUsername As String, silentMode As Boolean) As Task(Of Boolean)
		___BRDebug.EnterMethod2(DebugMode.Normal)
		' Every exit from this function must set this back to False, including the early
		' failure returns.
		Me.IsLoginProcessActive = True	 'Mark the login process as active, this will prevent things like the layout manger trying to draw.
		Me.AppMetrics.TrackEvent("PromptForLogin", Common5.Metrics.GetPropertiesFromPairsArray({"reason", reason.ToString}))
		Dim db As DirectoryDatabase = Me.DirectoryDatabase
		Dim newUserLoggedIn As Boolean = False

		If forceLoginUsername > "" Then
			Try
				Dim c As Contact = Await db.ReadContactAsync(forceLoginUsername, Me.CmdLineSilent)
				If c IsNot Nothing Then
					newUserLoggedIn = db.LoginContact(c, Me.CmdLineSilent)
				End If
			Catch ex As Exception
				If silentMode = False Then
					MessageBox.Show(String.Format("Login failed:{0}{1}{2}", Environment.NewLine, Environment.NewLine, ex.Message), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
				End If
			End Try
		End If

		' The normal login runs when no forced name was given, no contact was found, or the
		' forced login failed or threw.
		If newUserLoggedIn = False Then
			Try
				Dim attemptAutoLogin As Boolean = False
				Dim lastLoginName As String = ""

				If reason = LoginReasonEnum.Startup Then
					attemptAutoLogin = Me.PlayoutSettings.Directory.AttemptAutoLoginOnStartup
				End If
				If Me.PlayoutSettings.Directory.RememberLastLoginName = True Then lastLoginName = My.Settings.LastLoginName

				If Await db.LoginAsync(Me.MainWindow, attemptAutoLogin, lastLoginName, silentMode) = False Then
					Me.IsLoginProcessActive = False	 'Not logged in, so the login process is finished.
					Return False 'Prevent any login.  This is some sort of abstract and custom login, like one provided by a third party update a database to know who is logged in.
				End If

			Catch ex As Exception
				Me.IsLoginProcessActive = False	 'Not logged in due to an execption, so the login process is finished.
				___BRDebug.ExitMethod2(DebugMode.Normal, "Failed", "PromptForLoginAsync")
				Return False
			End Try
		End If

		' The directory's current user is replaced by a new MyriadUser filled from it. That
		' same instance is later handed to the main windows.
		Dim newUser As New MyriadUser
		db.CurrentUser.CloneInto(newUser)
		db.CurrentUser = newUser

		With newUser
			' The name is saved before the preferences load. A failed preferences load still
			' leaves it remembered for the next prompt.
			My.Settings.LastLoginName = .LoginName
			My.Settings.Save()

			'Load User Preferences
			Dim userPreferences As Preferences = Preferences.LoadUserPreferences(.LoginName, Me.SharedSettings.FileLocations.Users, Me.CmdLineSilent)
			If userPreferences Is Nothing Then
				Me.IsLoginProcessActive = False	 'Preferences not available.  Login canceled, so the login process is finished.
				___BRDebug.ExitMethod2(DebugMode.Normal, "failed to Preferences.LoadUserPreferences", "PromptForLoginAsync")
				Return False
			Else
				.Preferences = userPreferences
			End If

			.Preferences.SendPreferenceMetrics()

			.FillMyriadPermissions()		'Read the user's permissions

			'Set the media item home directory if the preference item is zero
			If .Preferences.MediaItems.HomeItemMediaId = 0 Then
				' The home item is filled only when a personal range start above zero exists.
				' Otherwise it stays 0.
				If .MyriadPermissions IsNot Nothing AndAlso .MyriadPermissions.MediaItems IsNot Nothing AndAlso .MyriadPermissions.MediaItems.PersonalMediaRangeStartId > 0 Then .Preferences.MediaItems.HomeItemMediaId = .MyriadPermissions.MediaItems.PersonalMediaRangeStartId
			End If

		End With

		'User Tile Preferences
		Dim otherPrefs As TilePreferencesDictionary = DesktopAppShared.ReadUserTilePreferences(IO.Path.Combine(newUser.Preferences.BaseDirectory, "OtherPreferences.xml"))
		' If the file could not be read, MediaReportWindowPreferences keeps whatever value it
		' already had.
		If otherPrefs IsNot Nothing Then
			Try	 'Report Window's Tile's Preferences
				Const ReportTileName As String = "MediaReportWindow.MediaLibraryView"
				' A missing key or an entry of another type ends in default preferences.
				' DirectCast throws on the wrong type, and the Catch below handles that.
				If otherPrefs.ContainsKey(ReportTileName) Then
					Me.MediaReportWindowPreferences = DirectCast(otherPrefs.Item(ReportTileName), MediaLibraryTilePreferences)
				Else
					Me.MediaReportWindowPreferences = New MediaLibraryTilePreferences
				End If
			Catch ex As Exception
				Me.MediaReportWindowPreferences = New MediaLibraryTilePreferences
			End Try
			Me.MediaReportWindowPreferences.AutoShowSmartInfo = False	'this has to be reset so the info tile is not open when the repot window is opened the first time.
		End If

		' This must be set before the windows are notified, since they read the user from
		' here.
		Me.CurrentUser = newUser

		'Notify main windows that a user logged in, and all windows need to update.
		Me.AllMainWindows.ForEach(Sub(w) w.ProcessUserLogin(Me.CurrentUser))

		' In command-line silent mode, message boxes stay suppressed after login as well.
		If Me.CmdLineSilent = False Then Me.SuppressApplicationMessageBoxes = False	 'Don't supress the message boxes when a user logs in.

		Me.IsLoginProcessActive = False	 'Logged in, the login process is finished.

		___BRDebug.ExitMethod2(DebugMode.Normal, "Completed", "PromptForLoginAsync")
		Return True
	End Function


	Friend Enum CloseStationReasonEnum
		Shutdown = 0
		MainMenuCloseStation = 1
		Command = 2
		ChangingStation = 3
	End Enum
	'
	' Summary:
	'     Run the logout process for the current user
	'
	Friend Async Function LogoutAsync(reason As LogoutReasonEnum, promptForLogin As Boolean) As Task(Of Boolean)
		___BRDebug.EnterMethod2(DebugMode.Normal)
		Me.AppMetrics.TrackEvent("Logout", Common5.Metrics.GetPropertiesFromPairsArray({"reason", reason.ToString}))

		' With nobody logged in there is nothing to undo, so this counts as a successful
		' logout.
		If Me.CurrentUser Is Nothing Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "No user logged in")
			Return True
		End If

		Me.AllMainWindows.ForEach(Sub(w) w.FirstChanceCloseCheck())

		If reason = LogoutReasonEnum.MainMenuLogout Then
			' Application.Windows hands back a copy of the window list, so closing windows
			' inside this loop does not disturb the iteration.
			For Each w As Window In Me.Windows
				If TypeOf w Is SmoothEditWindow Then
					With CType(w, SmoothEditWindow)
						If .CancelHide = True Then
							___BRDebug.ExitMethod2(DebugMode.Normal, "User cancelled via Media Editor")
							' A cancelled logout also returns True. CurrentUser is still set
							' in that case, and that is the only way to tell it apart from a
							' completed logout.
							Return True	'The user cancealed out of the 'Save?' prompt, do not logout.
						Else
							.CloseMe(False)
						End If
					End With
				ElseIf TypeOf w Is ClockAssignmentSetWindow Then
					Dim ews As ClockAssignmentSetWindow = DirectCast(w, ClockAssignmentSetWindow)
					If Await ews.PromptCancelCloseAsync = True Then
						___BRDebug.ExitMethod2(DebugMode.Normal, "User cancelled via ClockAssignmentSetWindow")
						Return True 'The user cancealed out of the 'Save?' prompt, do not logout.
					Else
						Try
							'Prevent action from attempting to undo edits that will fail as the clock is no longer in view
							ews.AssignmentViewModel.ClockAssignmentSet.IsEdited = False

							'Close the editor to free up memory and prevent the editor from being left open when the user re-logins in (#25373)
							ews.Close()
						Catch ex As Exception
							'Silence exceptions when windows are closed, not being able to close a not on invisible window is not a problem
						End Try
					End If
				End If
			Next
		End If

		'Close all PlayList and Report windows
		For Each w As Window In Me.Windows
			If TypeOf w Is SegueEditorWindow Or
			   TypeOf w Is MediaReportWindow Or
			   TypeOf w Is PlayLogsReportWindow Or
			   TypeOf w Is SimpleHtmlWindow Or
			   TypeOf w Is ClockAssignmentSetWindow Or
			   TypeOf w Is EditClockWindow Or
			   TypeOf w Is SmoothEditWindow Then
				Try
					'Close the windows to free up memory and prevent the editor being left open when the user re-logins in (#25373)
					w.Close()
				Catch ex As Exception
					'Silence exceptions when windows are closed, not being able to close a not on invisible window is not a problem
				End Try
			End If
		Next

		'User Tile Preferences
		With Me.CurrentUser.Preferences
			' Tile preferences are written only when the main playout window has an active
			' layout. The user's preferences are saved either way.
			If Me.MainPlayoutWindow?.LayoutManager?.ActiveLayout IsNot Nothing Then
				Me.LayoutManager.WriteUserTilePreferences()	    'This will create a .xml file, but nothing will be in it because the layout manager does not save all the preferences at one time.
				Dim otherPrefs As New TilePreferencesDictionary
				If Me.MediaReportWindowPreferences IsNot Nothing Then otherPrefs.Add("MediaReportWindow.MediaLibraryView", Me.MediaReportWindowPreferences)	    'Report Window's preferences
				DesktopAppShared.WriteUserTilePreferences(IO.Path.Combine(.BaseDirectory, "OtherPreferences.xml"), otherPrefs, False)
			End If
			.SavePreferences(False)
			.SendPreferenceMetrics()	 'Add this just before setting current user to nothing.

		End With

		' The user is cleared before the directory logout. Any failure there is swallowed, so
		' the windows are still told about the logout.
		Me.CurrentUser = Nothing

		If My.Application?.DirectoryDatabase Is Nothing Then
		Else
			Try
				Await Me.DirectoryDatabase.LogoutAsync(Me.CmdLineSilent)
			Catch ex As Exception

			End Try
		End If

		'Notify main windows that a user logged out, and all windows need to be updated.
		Me.AllMainWindows.ForEach(Sub(w) w.ProcessPostLogout())

		' Message boxes stay suppressed until the next login turns them back on.
		Me.SuppressApplicationMessageBoxes = True

		If promptForLogin = True Then
			'Prompt for the Login, but let the user press close app or logout so have priority over it
			Application.Current.Dispatcher.InvokeAsync(Async Function()
														   Await Task.Delay(100) 'need to let the previous dispatch return, as we are currently in it.  Otherwise its a reentrancy issue.
														   ' Nothing as the username skips the forced login,
														   ' because VB compares Nothing as an empty string.
														   ' The user gets the normal login dialog.
														   Await Me.PromptForLoginAsync(Application.LoginReasonEnum.PostLogout, Nothing, False)
													   End Function)
		End If

		___BRDebug.ExitMethod2(DebugMode.Normal)

		Return True
	End Function

#End Region


End Class
