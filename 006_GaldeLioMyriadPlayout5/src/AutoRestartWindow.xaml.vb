' Shows a countdown that closes the dialog with a True result once a given delay has passed, or
' sooner when OK is clicked. The constructor records the start and end times and starts a
' repeating 50 ms timer. Each tick recomputes the remaining-seconds text and the percent done, and
' their setters raise PropertyChanged for bindings. The OK path and the Closing handler both stop
' and clear the timer.
Imports System.Windows

Public Class AutoRestartWindow
	Inherits Window
	Implements ComponentModel.INotifyPropertyChanged


#Region "Property Changed"
	Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) _
	Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
	End Sub
#End Region

	Public Property TimeRemainingDesc As String
		Get
			Return _TimeRemainingDesc
		End Get
		Set(value As String)
			' Raises the event only when the text differs; the field starts as an empty string so
			' Equals has an instance on the first set.
			If Not _TimeRemainingDesc.Equals(value) Then
				_TimeRemainingDesc = value
				NotifyPropertyChanged("TimeRemainingDesc")
			End If
		End Set
	End Property

	Public Property PercentDone As Double
		Get
			Return _PercentDone
		End Get
		Set(value As Double)
			If Not _PercentDone.Equals(value) Then
				_PercentDone = value
				NotifyPropertyChanged("PercentDone")
			End If
		End Set
	End Property

	Private Sub okButton_Click(sender As Object, e As RoutedEventArgs) Handles okButton.Click
		' Clearing the field before stopping means the Closing handler, run when DialogResult
		' closes the dialog, finds Nothing and skips a second stop.
		Dim timer As Timers.Timer = _TickTimer
		_TickTimer = Nothing
		If timer IsNot Nothing Then timer.Stop()
		_WindowWatcher.UserClickedOk()
		Me.DialogResult = New Nullable(Of Boolean)(True)
	End Sub

	Private Sub cancelButton_Click(sender As Object, e As RoutedEventArgs) Handles cancelButton.Click
		_WindowWatcher.UserClickedCancel()
	End Sub

	Private ReadOnly _WindowWatcher As Object = New GaldeLio.Common5.Metrics.WindowWatcher(Me)
	Public Sub New(delay As TimeSpan)
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		_StartTime = Now()
		_EndTime = Now() + delay
		Dim secondsTotal As Integer = CInt(Math.Ceiling(delay.TotalSeconds))
		TimeRemainingDesc = secondsTotal.ToString & " second" & IIf(secondsTotal <> 1, "s", "")
		PercentDone = 0

		_TickTimer = New Timers.Timer(50)
		_TickTimer.AutoReset = True
		_TickTimer.Start()
	End Sub

	Private Sub AutoRestartWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		If _TickTimer IsNot Nothing Then
			_TickTimer.Stop()
			_TickTimer = Nothing
		End If
	End Sub

	''' <summary>
	''' Declared WithEvents so the Handles clause follows whatever timer the field holds; assigning
	''' Nothing detaches the handler.
	''' </summary>
	Private WithEvents _TickTimer As Timers.Timer

	''' <summary>
	''' Elapsed runs on a thread-pool thread, so the setters run there and only the dialog result is
	''' marshalled. With a 10 s delay and 2.5 s left, the text becomes "3 seconds" and the percent
	''' is 100 - 100 * 2.5 / 10 = 75.
	''' </summary>
	Private Sub tickTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _TickTimer.Elapsed
		Dim secondsRemaining As Double = (_EndTime - Now).TotalSeconds
		Dim secondsTotal As Integer = CInt(Math.Ceiling(secondsRemaining))
		TimeRemainingDesc = secondsTotal.ToString & " second" & IIf(secondsTotal <> 1, "s", "")
		PercentDone = 100 - 100 * (secondsRemaining / (_EndTime - _StartTime).TotalSeconds)
		If secondsRemaining < 0 Then
			_TickTimer.Stop()
			_TickTimer = Nothing
			Try
				' Invoke waits for the UI thread; any exception raised there is caught and
				' ignored.
				Me.Dispatcher.Invoke(Sub()
										 Me.DialogResult = New Nullable(Of Boolean)(True)
									 End Sub)
			Catch ex As Exception

			End Try
		End If
	End Sub

	Private _StartTime As Date
	Private _EndTime As Date
	Private _TimeRemainingDesc As String = ""
	Private _PercentDone As Double
End Class
