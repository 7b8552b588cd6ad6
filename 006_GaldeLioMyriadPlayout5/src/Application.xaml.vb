Imports System.Windows

Imports GaldeLio.Common5
Imports GaldeLio.Common5.TimeSpecifics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.Publishing5
Imports GaldeLio.Directory5
Imports GaldeLio.Directory5.DirectoryDatabaseLib
Imports GaldeLio.Licensing5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayout5.Layouts
Imports GaldeLio.MyriadPlayout5.Splitters
Imports GaldeLio.Smx5
Imports DevComponents.WPF.Controls
Imports Newtonsoft.Json
Imports System.Threading

Partial Public Class Application : Inherits Windows.Application : Implements IAppCallback, ComponentModel.INotifyPropertyChanged

#Region "Delegates"

	'Methods that can be called that exist in the GUI only (inherited by controls in the GUI so we don't need to require "My.Application."
	Public MediaPlayerPlayPauseToggleCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerPlayPauseToggle)
	''' <summary>
	''' These commands are built without a can-execute delegate, so Prism reports them as always
	''' executable. The target player arrives as the command parameter.
	''' </summary>
	Public MediaPlayerPlayCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerPlay)
	Public MediaPlayerPauseCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerPause)
	Public MediaPlayerReCueCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerReCue)
	Public MediaPlayerCloseCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerClose)

#End Region

#Region "Private Variables"

	'Tracks the launch and/or exit of the application
	Private _IsStarting As Boolean = True
	Private Const LICENSE_PARAMETERS As String = "<AuthenticatedLicenseParameters>  <EncryptedLicenseParameters>    <ProductName>Myriad Playout v5</ProductName>    <RSAKeyValue>      <Modulus>YOUR_LICENSE_RSA_MODULUS</Modulus>      <Exponent>AQAB</Exponent>    </RSAKeyValue>    <DesignSignature>YOUR_LICENSE_DESIGN_SIGNATURE</DesignSignature>    <RuntimeSignature>YOUR_LICENSE_RUNTIME_SIGNATURE</RuntimeSignature>    <KeyStrength>7</KeyStrength>    <TextEncoding>Base32</TextEncoding>  </EncryptedLicenseParameters>  <BlockTerminalServices>False</BlockTerminalServices>  <DisableExpiredLicenses>True</DisableExpiredLicenses>  <AuthenticationServerURL>https://portal.licensing.example/Licensingv5/AuthenticationService.asmx</AuthenticationServerURL>  <ServerRSAKeyValue>    <Modulus>YOUR_SERVER_RSA_MODULUS</Modulus>    <Exponent>AQAB</Exponent>  </ServerRSAKeyValue></AuthenticatedLicenseParameters>"
	Private WithEvents _LicenseManager As Licensing5.LicenseManager
	Public Const MYRIADPLAYOUT_DIRECTORY_APPNAME As String = "Myriad Playout v5"
	Friend Const LICENSE_PRODUCTID As Integer = 10105
	''' <summary>
	''' This is filled at construction from the assembly information, so the product id and title
	''' are fixed for the life of the application.
	''' </summary>
	Public ReadOnly LicensedAppDetails As New LicensedAppDetails With {.AppProductId = LICENSE_PRODUCTID, .ApplicationTitle = My.Application.Info.Title, .AppAssemblyName = My.Application.Info.AssemblyName}

#End Region

#Region "Shared Variables (Public, Functions without ""My.App.Application"")"

	''' <summary>
	''' Tracks the status of the app's start up progression
	''' </summary>
	''' <value>True during app start up; otherwise, False when completed.</value>
	''' <returns>Boolean True if the application is starting</returns>
	''' <remarks>Thread-safe</remarks>
	Public Property IsStarting() As Boolean
		Get
			Return _IsStarting
		End Get
		Private Set(ByVal value As Boolean)
			' The equality check keeps bound controls from receiving a change notification when
			' the value is unchanged.
			If Not _IsStarting.Equals(value) Then
				_IsStarting = value
				NotifyPropertyChanged("IsStarting")
			End If
		End Set
	End Property

#End Region

#Region "Shared Functions (NO ""My.App.Application"")"

	Private Sub _LicenseManager_BackgroundReauthenticationFailed(
		ByVal licenseProvider As AuthenticatedLicenseProvider, ByVal e As BackgroundReauthenticationFailedEventArgs) _
		Handles _LicenseManager.BackgroundReauthenticationFailed

		' This handler may run off the UI thread. Posting to a dispatcher that is shutting down
		' would never run, so the handler leaves early instead.
		If Current.Dispatcher Is Nothing OrElse Current.Dispatcher.HasShutdownStarted Then
			Exit Sub
		End If

		'Return to the UI thread to post a message
		Current.Dispatcher.InvokeAsync(Sub()
			'If we get here, authentication could not be re-established within the grace period (default 2 days)
			'In this case alert the user, give them the opportunity to save their work and then shut down
			Dim msg As String
			msg = "Myriad could not automatically Renew your Authenticated License." & vbNewLine & vbNewLine &
				  "Your current session will continue until the current License expires."
			MessageBox.Show(msg, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)

		End Sub)

	End Sub

	Private Sub _LicenseManager_EvaluationLicenseRunExpired(ByVal sender As Licensing5.LicenseManager,
		ByVal e As Licensing5.LicenseManager.EvaluationLicenseRunExpiredParams) Handles _LicenseManager.EvaluationLicenseRunExpired

		If Current?.Dispatcher Is Nothing OrElse Current.Dispatcher.HasShutdownStarted Then
			Exit Sub
		End If

		'Return to the UI thread to post a message
		Current.Dispatcher.InvokeAsync(Sub()

			' MessageBox.Show blocks this dispatched callback, so ExitInProgress and Shutdown
			' below run only after the user presses OK.
			MessageBox.Show(New Text.StringBuilder(String.Format("Your Evaluation time has expired and {0} will now close.",
				My.Application.Info.ProductName)).ToString, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

			'Mark the app for exit - this ensures that some event handlers do not vetoe (Closing)
			My.Application.ExitInProgress = True

			'OK - Just shutdown - we don't have time to wait for the user to save their work
			Current.Shutdown()

		End Sub)

	End Sub

	Private Sub _LicenseManager_LicenseExpiryPeriodicUpdate(ByVal sender As Object,
		ByVal e As Licensing5.LicenseManager.LicenseExpiryPeriodicUpdateEventArgs) Handles _LicenseManager.LicenseExpiryPeriodicUpdate

		If e Is Nothing Then Exit Sub

		' Site licences return here before any day count is worked out, so they never raise an
		' expiry warning whatever TimeLeft holds.
		Select Case e.LicenseType
			Case LicenseTypeEnum.SiteLicense
				'We are auto-extending Site Licenses - no expiry warning is shown for them
				Exit Sub
		End Select

		Dim WarnText As String = Nothing
		Dim WarnImageType As MessageBoxImage = MessageBoxImage.Exclamation

		' Floor truncates towards the earlier whole day, so 7.9 days left gives 7 and lands in the
		' "< 8" band. A TimeLeft already past zero gives a negative count and falls into "< 2".
		Dim DaysUntilExpiry As Integer = CInt(Math.Floor(e.TimeLeft.TotalDays))

		' The first matching Case wins, so these thresholds must stay in ascending order. Bands
		' are 0-1 (or negative), 2-7 and 8-14 days; 15 days or more leaves WarnText unset and
		' shows nothing.
		Select Case DaysUntilExpiry
			Case < 2
				WarnText = "Warning! Your current License will expire imminently and Myriad has not been able to automatically renew it!" & vbLf & vbLf &
						"You should contact your System Administrator or GaldeLio as soon as possible"
			Case < 8
				WarnText = String.Format("Warning! Your current License will expire within the next {0} days and Myriad has not " &
					"been able to automatically renew it", DaysUntilExpiry) & vbLf & vbLf &
					"You should contact your System Administrator or GaldeLio as soon as possible"
			Case < 15
				WarnText = String.Format("Your current License will expire within the next {0} days. Myriad will continue to try and " &
					"automatically renew it in the background.", DaysUntilExpiry) & vbLf & vbLf &
					"Please contact your System Administrator or GaldeLio for more information"
				WarnImageType = MessageBoxImage.Information
		End Select

		' This is true only when a Case above set a message, because VB string comparison treats a
		' Nothing string as empty.
		If WarnText > "" Then

			' The message is posted rather than shown inline, so the licence manager's callback
			' returns without waiting for the user to press OK.
			Me.Dispatcher.InvokeAsync(Sub()
				MessageBox.Show(WarnText, My.Application.Info.Title, MessageBoxButton.OK, WarnImageType)
			End Sub)

		End If

	End Sub

	Private Sub RequestFeaturesCodeFeaturesHandler(sender As Object, e As RequestFeaturesEventArgs)
		With e
			' now populate the License type
			Dim LicType As String = ""
			' Only the first character of FeaturesCode picks the licence type. An empty code falls
			' to Case Else.
			Select Case Left(.FeaturesCode, 1)
				Case "F"
					LicType = "Myriad Playout 'Full' License"
				Case "A"
					LicType = "Myriad Playout 'Admin' License"
				Case "L"
					LicType = "Myriad Playout 'Lite' License"
				' A code with an unknown first letter on a non-evaluation licence leaves LicType
				' empty.
				Case Else 'includes the EVAL licence
					If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
						LicType = "Myriad Playout 'Full' Evaluation License "
					End If
			End Select
			.LicenseTypeInfo = LicType


			' This repeats the first-letter dispatch used for LicenseTypeInfo above; a new licence
			' letter must be added to both Select blocks.
			Select Case Left(.FeaturesCode, 1)
				Case "F"

					Dim QCount As Integer = 1
					Dim SCount As Integer = 0
					' Tokens are comma separated and matched without regard to case. Substring(7)
					' skips the 7 characters of "qcount=" or "scount=". A repeated key keeps its
					' last value. A token that fails to parse sets the count to 0, because
					' TryParse zeroes its output on failure.
					For Each FeatureCodeValue As String In .FeaturesCode.Split(","c)
						If FeatureCodeValue.StartsWith("qcount=", StringComparison.InvariantCultureIgnoreCase) Then
							Integer.TryParse(FeatureCodeValue.Substring(7), QCount)
						ElseIf FeatureCodeValue.StartsWith("scount=", StringComparison.InvariantCultureIgnoreCase) Then
							Integer.TryParse(FeatureCodeValue.Substring(7), SCount)
						End If
					Next

					Dim ECount As String = ""
					' For example, "F,qcount=2,scount=1" gives " (2 Station Playback, 1 Split
					' Playback)". QCount 1 with SCount 0 adds nothing, so a single-station licence
					' shows no bracket.
					If QCount > 1 Or SCount > 0 Then
						ECount += String.Format(" ({0} Station Playback", QCount)
						If SCount > 0 Then
							ECount += String.Format(", {0} Split Playback", SCount)
						End If
						ECount += ")"
					End If

					' {1} is vbNewLine, so each feature after a comma starts on its own line.
					.Features = String.Format("Log Editing and Playback{0},{1}On-Air Control,{1}Segue Editor,{1}Smart-Info,{1}Service-Host (for remote interaction)", ECount, vbNewLine)


				Case "A"

					.Features = "Log Editing (no playback)," & vbNewLine & "Segue Editor," & vbNewLine & "Smart-Info," & vbNewLine & "Service-Host (for remote interaction)"

				Case "L"

					.Features = "Smart-Info," & vbNewLine & "Service-Host (for remote interaction)," & vbNewLine & vbNewLine & "Does not include Log Editing or playback"

				Case Else

					If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
						.Features = "Evaluation License" & vbNewLine & "All licensed features enabled"
					Else
						.Features = "No License found" & vbNewLine & "All licensed features disabled"
					End If

			End Select


		End With
	End Sub

	''' <summary>
	''' This builds a value such as "Database:Main; Station:Breakfast;". Only the first active
	''' station is named.
	''' </summary>
	Friend Sub UpdateLicenseManagerAppData()
		Dim AppDataString As String = ""
		Try
			If Not MyriadDatabase Is Nothing Then
				AppDataString += String.Format(" Database:{0};", MyriadDatabase.DatabaseName)
			End If
			' HasItems guards FirstOrDefault, so Value is never read from an empty dictionary.
			If ActiveStations.HasItems Then
				AppDataString += String.Format(" Station:{0};", ActiveStations.FirstOrDefault.Value.StationInfo.StationName)
			End If

			' Trim removes the leading space added before the first entry. If anything above
			' throws, this assignment is skipped and the previous application data stays in place.
			LicenseManager.LicenseApplicationData = AppDataString.Trim

		Catch ex As Exception
			'Ignore errors here

		End Try

	End Sub

	''' <summary>
	''' Access to the common license manager
	''' </summary>
	''' <value>LicenseManager</value>
	''' <returns>As defined for the Shared/App License Manager</returns>
	Friend ReadOnly Property LicenseManager As Licensing5.LicenseManager
		Get
			Return _LicenseManager
		End Get
	End Property

	Public Function RequestDockedProgressBar(ByVal sender As Object, ByVal style As IAppCallback.RequestProgressBarStyleEnum) As ProgressClass Implements IAppCallback.RequestDockedProgressBar

		' Dispatcher.Invoke runs synchronously, so the caller on any thread waits until the UI
		' thread has created the ProgressClass and then receives it.
		Return My.Application.Dispatcher.Invoke(Function() As ProgressClass

			Return New ProgressClass With {.MultiLine = (style = IAppCallback.RequestProgressBarStyleEnum.MultiLine)}

		End Function)

	End Function

	Public Sub DisplayDockedProgressBar(ByVal sender As Object, ByVal progress As Common5.ProgressClass) Implements IAppCallback.DisplayDockedProgressBar
		If progress Is Nothing Then Exit Sub

		' Shown at the foot of the main window, a line for each of its actions; the work may add
		' actions from other threads.
		MainPlayoutWindow.Dispatcher.Invoke(Sub()
			BindingOperations.EnableCollectionSynchronization(progress.Actions, progress.Actions)
			MainPlayoutWindow.DockedProgressBarsHost.Items.Add(progress)
		End Sub)

	End Sub

	Public Sub ReleaseDockedProgressBar(ByVal sender As Object, ByVal progress As Common5.ProgressClass) Implements IAppCallback.ReleaseDockedProgressBar
		If progress Is Nothing Then Exit Sub

		MainPlayoutWindow.Dispatcher.Invoke(Sub()
			MainPlayoutWindow.DockedProgressBarsHost.Items.Remove(progress)
		End Sub)

	End Sub

#End Region

#Region "Shared Variables (Public, additional functions)"

#Region "Application Settings"

	Private _PlayoutSettings As PlayoutSettings
	''' <summary>
	''' Application Settings stored in the registry
	''' </summary>
	''' <value>Settings as they apply to this application</value>
	''' <returns>PlayoutSettings</returns>
	Public Property PlayoutSettings() As PlayoutSettings
		Get
			Return _PlayoutSettings
		End Get
		Private Set(value As PlayoutSettings)
			' The value is assigned and the change notified whenever the current value is Nothing,
			' even if the new value is also Nothing.
			If _PlayoutSettings Is Nothing OrElse Not _PlayoutSettings.Equals(value) Then
				_PlayoutSettings = value
				NotifyPropertyChanged("PlayoutSettings")
			End If
		End Set
	End Property
	Friend Property CommandProcessor As Commands.Processor

	Friend Property HardwareManager() As Hardware.HardwareManager

	Public Sub LoadHardwareManager()
		___BRDebug.EnterMethod2(DebugMode.Normal, "", "LoadHardwareManager", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\Application.xaml.vb", 434)

		If HardwareManager Is Nothing Then
			' The manager is created once and takes the MediaEngine current at that moment. A
			' later MediaEngine replacement is not passed on here.
			HardwareManager = New Hardware.HardwareManager With {.MediaEngine = MediaEngine}
		End If

		' A running manager is stopped first so the restart below picks up the current device
		' connections and line assignments.
		If HardwareManager.IsRunning Then
			___BRDebug.Append("Calling StopHardwareManager", DebugMode.Normal, DebugIndent.None)
			HardwareManager.StopHardwareManager()
		End If

		With PlayoutSettings
			___BRDebug.Append("Calling StartHardareManager", DebugMode.Normal, DebugIndent.None)
			' The title takes the form "<machine> - <product> v<version> (<database description>)
			' [<settings guid>]". The database part is left out when no database is loaded.
			Dim title As New Text.StringBuilder(Environment.MachineName)
			title.Append(String.Format(" - {0} v{1}", My.Application.Info.ProductName, My.Application.Info.Version.ToString))
			If My.Application.MyriadDatabase IsNot Nothing Then
				title.Append(String.Format(" ({0})", My.Application.MyriadDatabase.DatabaseDescription.Description))
			End If
			title.Append(String.Format(" [{0}]", My.Application.PlayoutSettings.Guid.ToString))
			' This starts the manager asynchronously, so this method can return before the
			' hardware is running.
			HardwareManager.StartHardwareManagerAsync(.HardwareDeviceConnections, .HardwareLineAssignments, title.ToString, CmdLineSilent)
		End With

		___BRDebug.ExitMethod2(DebugMode.Normal, "Success", "LoadHardwareManager", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\Application.xaml.vb", 463)

	End Sub

	''' <summary>
	''' Xkeys playout control class
	''' </summary>
	''' <value>XkeysConnection</value>
	''' <returns>As defined in XkeysConnection with Key Mapping specific to dps playout5</returns>
	''' <remarks>XKeysConnection Class is sufficiently UI agnostic to be re-usable for the NOC</remarks>
	Friend ReadOnly Property XKeysHandler() As XkeysConnection

	Private _SharedPlayoutServiceHost As PlayoutSvcHost
	''' <summary>
	''' This instance is available to other applications via named pipe interprocess communications
	''' </summary>
	''' <value>PlayoutService Object</value>
	''' <returns>Current Interface to the Playout Service available to other applications</returns>
	''' <remarks>This gets updated when a GUI is available, via the playout service manager</remarks>
	Public Property SharedPlayoutServiceHost As PlayoutSvcHost
		Get
			Return _SharedPlayoutServiceHost
		End Get
		Set(value As PlayoutSvcHost)
			'Do not dispose here just replace the value
			_SharedPlayoutServiceHost = value
		End Set
	End Property

	''' <summary>
	''' Mandatory shared Mixer Interface into the playout engine
	''' </summary>
	''' <value>MixerInterface Object</value>
	''' <returns>Defined in the core library and used across applications</returns>
	''' <remarks>Intended to be an interface into potentially different types of mixers - however it will assume that the mixer is driven by a DirectSound Playback device.</remarks>
	Public Property MixerInterface As MixerInterface
#End Region

#Region "Show Smart-Info"

#End Region

#End Region

#Region "Application Media Engine"

	Private WithEvents _MediaEngine As MediaEngine

	Public Property MediaEngine() As MediaEngine
		Get
			Return _MediaEngine
		End Get
		Private Set(value As MediaEngine)
			' Unlike the other setters, replacing the engine raises no property change
			' notification.
			If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
				_MediaEngine = value
			End If
		End Set
	End Property

	Private _EngineType As MediaEngine.PlayerTypeEnum
	''' <summary>
	''' One Playout GUI can be an interface into multiple player engines (running as expressions of the Engine GUI within the Engine Application running as a Windows Service)
	''' </summary>
	''' <value>MediaEngine.PlayerTypeEnum</value>
	''' <returns>The type of Player instance (or Recorder) that is onsole for the current display window</returns>
	''' <remarks></remarks>
	Public Property EngineType() As MediaEngine.PlayerTypeEnum
		Get
			Return _EngineType
		End Get
		Set(value As MediaEngine.PlayerTypeEnum)
			' The notification is raised only on an actual change, so bindings do not refresh for
			' a repeated value.
			If Not _EngineType.Equals(value) Then
				_EngineType = value
				NotifyPropertyChanged("EngineType")
			End If
		End Set
	End Property

#End Region

#Region "Event/Command functions available for binding in the GUI (Therefore do not use prefix of ""My.App.Application"")"

	Private _LogViewJumpHomeCommand As New Prism.Commands.DelegateCommand(AddressOf LogViewJumpHome)
	Private _RecordIntoPersonalRangeCommand As New Prism.Commands.DelegateCommand(AddressOf RecordIntoPersonalRange)

	Private _SmartInfoEngines As SmartInfoEngines
	Private _Favourites As FavouritesModel

#End Region

#Region "Shared Variables (Public, No UI Functions)"

	'Consider all public properties here are ReadOnly

	Private IsFirstRun As Boolean = False

	''' <summary>
	''' Tracks whether a shut down has already been initiated
	''' </summary>
	''' <value>True if a shutdown has been started</value>
	''' <returns>Boolean</returns>
	''' <remarks></remarks>
	Private _IsShutdown As Boolean

#End Region

#Region "Shared Functions (No UI Functions)"

	Friend LiveScriptWindowLastPosition As Windows.Rect

	'Some rudimentary performance and Statistics functions
	Private _TimeSinceLastStatisticsStopwatch As Stopwatch
	Private _LastDebugCleanupDateUtc As Date

	Private WithEvents _AppTimer As Timers.Timer
	Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)
	Private _SendStatsInProgress As Boolean = False
#End Region

#Region "Shared Variables (No UI Functions)"

	Private Shared _Skin As SkinEnum

#End Region

#Region "Public Variables and Properties"

	Friend CmdLineSilent As Boolean = False 'if set to TRUE then suppress all UI during App launch
	Friend SuppressApplicationMessageBoxes As Boolean = False

	'Statistics class is common to all DPT5 applications
	Friend AppMetrics As New Metrics(Me, False)

	'Splash screen object instance
	Friend MainSplash As Common5.SplashScreen
	Friend SplashIsTopMost As Boolean = True

#End Region

#Region "Private variables"

	Private _SharedSettings As SharedSettings

	Private _ExitInProgress As Boolean = False

	Private _AllowedFeatures As New AllowedFeaturesClass()

	Private WithEvents _MyriadDatabase As MyriadDatabase

	Private _ActiveStations As New ObservableDictionary(Of Integer, ActiveStationInfo)


	Private _IsSelectingStationProcessActive As Boolean

	Private _LayoutManager As LayoutManager

	Private _MainPlayoutWindow As MainWindow
	Private ReadOnly _AllMainWindows As New List(Of IMainWindowBasic)
	Private ReadOnly _ActiveTiles As New List(Of IViewTile)

	''' <summary>
	''' Instance of the Directory Database - pre-populated from universal entries during app startup
	''' </summary>
	Private _DirectoryDatabase As DirectoryDatabase

#End Region

#Region "DPS Specific Public Classes and Settings"

	Private _CurrentUser As MyriadUser

	Private _IsLoginProcessActive As Boolean

#End Region

	Private _PadMediaListPlayer As MediaListPlayer

	Private _MediaReportWindowPreferences As MediaLibraryTilePreferences
	Friend SegueEditorWindowLastPosition As Windows.Rect

#Region "Primary DB / Settings collection"

	''' <summary>
	''' Class Event Object and instance for the Common WPF TimeLine control - instance MUST be stationInfo specific because all events interact with the DB for updates
	''' </summary>

#End Region

End Class
