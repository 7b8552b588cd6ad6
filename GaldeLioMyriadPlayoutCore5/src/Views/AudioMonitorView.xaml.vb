Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Smx5

''' <summary>
''' The audio monitor tile: the left and right levels of a line input, coloured by the warning
''' and danger thresholds, and a warning while the audio is silent. Its settings are the audio
''' monitor's (AudioMonitorSettings), kept in the layout.
''' </summary>
Public Class AudioMonitorView
    Implements IViewTile

    ''' <summary>
    ''' Filled from the layout by SetXml and from the settings dialog; ApplySettings copies it into
    ''' the monitor and the timer.
    ''' </summary>
    Public ReadOnly Property Settings As New AudioMonitorSettings

    ''' <summary>
    ''' Its thresholds are copied from Settings in ApplySettings before any levels reach it.
    ''' </summary>
    Private WithEvents _Monitor As New AudioLevelMonitor
    Private WithEvents _Timer As New DispatcherTimer
    ''' <summary>
    ''' The player currently being monitored. StartMonitor compares against it to tell whether it
    ''' has been stopped or restarted while awaiting.
    ''' </summary>
    Private _Smx As SmxPlayer

    Public Sub New()
        InitializeComponent()
        _MetricsWatcher = New ViewWatcher(Me)
    End Sub

    ''' <summary>
    ''' Called on every start and on SetXml, so a settings change takes effect without rebuilding
    ''' the tile.
    ''' </summary>
    Private Sub ApplySettings()
        With Settings
            _Monitor.MinimumDisplayLevel = .MinimumDisplayLevel
            _Monitor.MaximumDisplayLevel = .MaximumDisplayLevel
            _Monitor.WarningThreshold = .WarningThreshold
            _Monitor.DangerThreshold = .DangerThreshold
            _Monitor.SilenceThreshold = .SilenceThreshold
            _Monitor.SilenceLengthStart = .SilenceLengthStart
            _Monitor.SilenceLengthEnd = .SilenceLengthEnd
            ' Sets how often the levels are read and the meters updated.
            _Timer.Interval = .LevelUpdateInterval
            CaptionText.Text = .DefaultCaption
        End With
    End Sub

    ''' <summary>
    ''' Opens the settings' line input (its device index, the default one for -1) and reads its levels.
    ''' </summary>
    Private Async Sub StartMonitor()
        ' Stopping first disposes any previous player, so a restart never leaves two inputs open.
        StopMonitor()
        ApplySettings()
        ' Only a local audio device source is monitored; for any other source the meters stay at
        ' the zero that StopMonitor showed.
        If Settings.Source.SourceType <> AudioMonitorSource.SourceTypeEnum.LocalAudioDevice Then Return
        Dim player As SmxPlayer = Nothing
        Try
            Smx.InitialiseLibrary(___BRDebug.DebugMode)
            Dim id = Settings.Source.LineInDeviceId
            ' A negative id picks the default capture device; otherwise the capture device whose
            ' Index matches is used.
            Dim device = If(id < 0, SmxDeviceEnumerator.GetDefaultCaptureDevice(), SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture).FirstOrDefault(Function(d) d.Index = id))
            ' With no matching device the method returns with the meters at zero and nothing
            ' logged.
            If device Is Nothing Then Return
            player = New SmxPlayer(0, "AudioMonitor")
            ' Set before the awaits, so a StopMonitor that runs meanwhile disposes this player and
            ' clears _Smx, and the checks below notice it.
            _Smx = player
            Await player.OpenAsync(device.ID, SmxTypes.AudioSourceTypeEnum.LineIn, SmxDeviceEnumerator.GetDefaultRenderDevice(), SmxTypes.SmxChannelsEnum.Channels01x02, TimeSpan.FromSeconds(5))
            ' The volume is set to 0; the meters read the source levels through GetSourceLevels,
            ' not the output.
            player.Volume = 0
            Await player.PlayAsync()
            ' Not when stopped or started again meanwhile (the player then is disposed already).
            If _Smx Is player Then _Timer.Start()
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            ' Only the failed player's own run is stopped; if a newer start has replaced it, that
            ' one keeps running.
            If _Smx Is player Then StopMonitor()
        End Try
    End Sub

    Private Sub StopMonitor()
        ' The timer is stopped before the player is disposed, so no tick reads a disposed player.
        _Timer.Stop()
        _Smx?.Dispose()
        _Smx = Nothing
        ' The meters drop to empty in the normal colour.
        ShowLevels(0, 0)
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        If _Smx Is Nothing Then Return
        Dim left, right As Single
        _Smx.GetSourceLevels(left, right)
        ' The levels are scaled by 100 into the settings' 0 to 100 range. For example, 0.62
        ' becomes 62, which is red with the default danger threshold of 60.
        ShowLevels(left * 100, right * 100)
        ' Silence is judged on the louder channel, so a single live channel is enough to count as
        ' not silent.
        _Monitor.AddLevel(Math.Max(left, right) * 100, Date.UtcNow)
    End Sub

    Private Sub ShowLevels(left As Double, right As Double)
        ShowMeter(LeftMeter, left)
        ShowMeter(RightMeter, right)
    End Sub

    Private Sub ShowMeter(meter As ProgressBar, level As Double)
        ' The bar receives the fraction (0 to 1), not the level. For example, a level of 70 with
        ' the defaults of 40 to 100 gives 0.5.
        meter.Value = _Monitor.MeterFraction(level)
        ' The brush is indexed by the zone's value: 0 is Normal, 1 Warning, 2 Danger.
        meter.Foreground = {Brushes.LimeGreen, Brushes.Orange, Brushes.Red}(_Monitor.Zone(level))
    End Sub

    Private Sub Monitor_SilenceChanged(sender As AudioLevelMonitor, isSilent As Boolean) Handles _Monitor.SilenceChanged
        SilenceText.Visibility = If(isSilent, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub Settings_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing means the dialog was cancelled; otherwise the new settings replace the old and
        ' the monitor reopens.
        Dim x = AudioMonitorSettings.ShowSettings(Me, Settings.GetXml(False), False)
        If x Is Nothing Then Return
        Settings.SetXml(x)
        ' StartMonitor is Async Sub, so this returns at its first await and errors are logged
        ' inside it.
        StartMonitor()
    End Sub

#Region "IViewTile"

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
    Public ReadOnly Property TileTitle As String = "Audio Monitor" Implements IViewTile.TileTitle
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher

    ''' <summary>
    ''' The monitor holds nothing per user, so logout needs no action.
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub

    Public Sub StartTile() Implements IViewTile.StartTile
        StartMonitor()
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        StartMonitor()
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        StopMonitor()
    End Sub

    ''' <summary>
    ''' This updates the thresholds and caption but does not open the device; StartTile or
    ''' RestartTile does that.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IXMLStorable.SetXml
        Dim result = Settings.SetXml(x)
        ApplySettings()
        Return result
    End Function

    Public Function GetXml() As XElement Implements IXMLStorable.GetXml
        Return Settings.GetXml(False)
    End Function

#End Region

End Class
