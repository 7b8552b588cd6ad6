' Shows one web page in a browser control and reloads it on a timer. SetXml loads the start
' address and refresh interval, StartTile navigates and arms the timer, StopTile halts it, and
' GetXml writes both settings back. Timer ticks are routed through DispatchService before
' navigating. Any navigation to an address other than the start address is cancelled, so clicked
' links never leave the page. Each navigation attempt records a status line, or the error text if
' it fails.
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows.Navigation
Imports System.Xml.Linq

Imports Prism.Commands

Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5

Partial Public Class HtmlView
	Implements System.ComponentModel.INotifyPropertyChanged, IViewTile

#Region " Properties "

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Private Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
		Get
			Return _CurrentUser
		End Get
		Set(ByVal Value As MyriadUser)
			' A null current user always takes the new value, even if that is also null; otherwise
			' the same user assigned again raises no notification.
			If (_CurrentUser Is Nothing) OrElse (Not _CurrentUser.Equals(Value)) Then
				_CurrentUser = Value
				NotifyPropertyChanged("CurrentUser")
			End If
		End Set
	End Property

	Private _CurrentUser As MyriadUser

	Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
	Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

	Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
		Get
			Return _LayoutEditingActive
		End Get
		Set(ByVal Value As Boolean)
			If Not _LayoutEditingActive.Equals(Value) Then
				_LayoutEditingActive = Value
				NotifyPropertyChanged("LayoutEditingActive")
			End If
		End Set
	End Property

	Private _LayoutEditingActive As Boolean

	Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
		Get
			Return _TileTitle
		End Get
	End Property

	Private _TileTitle As String = "Web Page"

	Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

	Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
		Get
			Return _MetricsWatcher
		End Get
	End Property

	Private _MetricsWatcher As New ViewWatcher(Me)

#End Region

#Region " Standard View Routines "

	Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
	End Sub

	Public Sub StartTile() Implements IViewTile.StartTile
		NavigateToInitialUrl()

		' Stopping first lets a repeated call, as from RestartTile, reapply the current interval
		' before the timer starts again.
		If _AutoRefreshTimer Is Nothing Then _AutoRefreshTimer = New Timers.Timer With {.AutoReset = True}
		_AutoRefreshTimer.Stop()

		' A zero or negative interval leaves auto-refresh off; the default of 60 seconds becomes
		' an Interval of 60000 ms.
		If AutoRefreshInterval > TimeSpan.Zero Then
			_AutoRefreshTimer.Interval = _AutoRefreshInterval.TotalMilliseconds
			_AutoRefreshTimer.Start()
		Else
			_AutoRefreshTimer.Stop()
		End If

	End Sub

	Public Sub RestartTile() Implements IViewTile.RestartTile
		Me.StartTile()
	End Sub

	Public Sub StopTile(ByVal unloading As Boolean) Implements IViewTile.StopTile

		If _AutoRefreshTimer IsNot Nothing Then _AutoRefreshTimer.Stop()
	End Sub

#End Region

#Region " Load/Save Tile Xml Settings "

	Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
		' With no settings element only the address is reset; the interval keeps its current
		' value. Otherwise about:blank and 60 seconds are passed as the fallback values.
		If x Is Nothing Then
			InitialUrl = "about:blank"
		Else
			InitialUrl = XmlFn.ReadXmlValue(Of String)(x, "initialUrl", "about:blank")
			AutoRefreshInterval = XmlFn.ReadXmlValue(Of TimeSpan)(x, "autoRefreshInterval", TimeSpan.FromSeconds(60))
		End If

		Return True
	End Function

	Public Function GetXml() As XElement Implements IViewTile.GetXml
		' Uses the same element names that SetXml reads, so a saved layout loads back into the
		' same settings.
		Dim xViewSettings As New XElement(XName.Get("htmlViewSettings", ""))
		xViewSettings.Add(New XElement(XName.Get("initialUrl", ""), _InitialUrl))
		xViewSettings.Add(XmlFn.ToXElement(_AutoRefreshInterval, "autoRefreshInterval"))
		Return xViewSettings
	End Function

#End Region

#Region " Working Properties / Commands "

	Public Property InitialUrl As String
		Get
			Return _InitialUrl
		End Get
		Set(value As String)
			If _InitialUrl Is Nothing OrElse Not _InitialUrl.Equals(value) Then
				_InitialUrl = value
				NotifyPropertyChanged("InitialUrl")
			End If
		End Set
	End Property

	Private _InitialUrl As String

	Public Property AutoRefreshInterval As TimeSpan
		Get
			Return _AutoRefreshInterval
		End Get
		Set(value As TimeSpan)
			If Not _AutoRefreshInterval.Equals(value) Then
				_AutoRefreshInterval = value
				' A running timer picks up a new positive interval in place. A non-positive value
				' stops it, and setting a positive value later does not restart it; only StartTile
				' starts it again.
				If _AutoRefreshTimer IsNot Nothing Then
					If value > TimeSpan.Zero Then
						_AutoRefreshTimer.Interval = _AutoRefreshInterval.TotalMilliseconds
					Else
						_AutoRefreshTimer.Stop()
					End If
				End If
				NotifyPropertyChanged("AutoRefreshInterval")
			End If
		End Set
	End Property

	Private _AutoRefreshInterval As TimeSpan = TimeSpan.FromSeconds(60)

	Public Property LastUpdatedInformation As String
		Get
			Return _LastUpdatedInformation
		End Get
		Set(value As String)
			If _LastUpdatedInformation Is Nothing OrElse Not _LastUpdatedInformation.Equals(value) Then
				_LastUpdatedInformation = value
				NotifyPropertyChanged("LastUpdatedInformation")
			End If
		End Set
	End Property

	Private _LastUpdatedInformation As String = ""

	Public ReadOnly Property RefreshPageCommand As DelegateCommand
		Get
			Return _RefreshPageCommand
		End Get
	End Property

	Private _RefreshPageCommand As New DelegateCommand(AddressOf ExecuteRefreshPage, AddressOf CanExecuteRefreshPage)

	Private Function CanExecuteRefreshPage() As Boolean
		Return True
	End Function

	Private Sub ExecuteRefreshPage()
		NavigateToInitialUrl()
	End Sub

	Private Sub BrowserControl_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles BrowserControl.Navigating
		' The match is on the address string exactly as written, ignoring case. The tile's own
		' Navigate call passes, but a link or redirect to any other address is cancelled.
		If Not e.Uri.OriginalString.Equals(InitialUrl, StringComparison.InvariantCultureIgnoreCase) Then
			'Cancel if somebody has clicked a link.
			e.Cancel = True
		End If

	End Sub

	Private Sub NavigateToInitialUrl()
		Try
			' The comparison is false for Nothing and for an empty string, so no navigation
			' happens then, yet the status line is still stamped. An exception, such as from a
			' malformed address, puts the time and message into the status line instead.
			If InitialUrl > "" Then BrowserControl.Navigate(InitialUrl)
			LastUpdatedInformation = "Last updated " & DateTime.Now.ToString

		Catch ex As Exception
			LastUpdatedInformation = DateTime.Now.ToString & " - " & ex.Message
		End Try

	End Sub

	Private WithEvents _AutoRefreshTimer As New Timers.Timer

	Private Sub _AutoRefreshTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _AutoRefreshTimer.Elapsed
		' Elapsed is raised off the UI thread, so navigation is passed through DispatchService
		' before the browser control is touched.
		DispatchService.Invoke(Sub() NavigateToInitialUrl())
	End Sub

#End Region

End Class
