Imports System.Windows

''' <summary>
''' Edits a profile's media engine settings: the number of players, the preview device and each
''' player's output. Save writes them to the profile and closes the window with True.
''' </summary>
Partial Public Class MediaEngineSettingsWindow

    ''' <summary>
    ''' Limits an application hands to the window; the engine host gives none.
    ''' </summary>
    Public Class SettingsWindowParams
        Public Property MinimumNumberPlayers As Integer = 1
        Public Property MaximumNumberPlayers As Integer = Integer.MaxValue
        ''' <summary>
        ''' A remote engine's players and player orders, shown instead of the profile's.
        ''' </summary>
        Public Property RemotePlayers As List(Of MediaEngineSettings.PlayerOutput)
        Public Property RemotePlayerOrders As Dictionary(Of MediaItem.ContentTypesEnum, List(Of Integer))
    End Class

    Private ReadOnly _Params As SettingsWindowParams

    Private ReadOnly _Settings As New MediaEngineSettings

    Public Sub New(appType As MediaEngineSettings.LoadProfileAppTypeEnum, params As SettingsWindowParams, profileName As String, settingsSuffix As String)
        InitializeComponent()
        _Params = If(params, New SettingsWindowParams)
        _Settings.LoadProfile(profileName, settingsSuffix, Math.Max(MediaEngineSettings.DefaultNumberPlayers, _Params.MinimumNumberPlayers), _Params.MaximumNumberPlayers)
        If _Params.RemotePlayers IsNot Nothing Then _Settings.Players = _Params.RemotePlayers
        If _Params.RemotePlayerOrders IsNot Nothing Then _Settings.PlayerOrders = _Params.RemotePlayerOrders
        NumberPlayersTextBox.Text = _Settings.NumberPlayers.ToInvariantString()
        DataContext = _Settings
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        Dim numberPlayers As Integer
        If Not Integer.TryParse(NumberPlayersTextBox.Text, numberPlayers) OrElse numberPlayers < _Params.MinimumNumberPlayers OrElse numberPlayers > _Params.MaximumNumberPlayers Then
            MessageBox.Show($"The number of players must be a whole number from {_Params.MinimumNumberPlayers} to {_Params.MaximumNumberPlayers}.", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        PlayersGrid.CommitEdit()
        _Settings.NumberPlayers = numberPlayers
        Do While _Settings.Players.Count < numberPlayers
            _Settings.Players.Add(New MediaEngineSettings.PlayerOutput)
        Loop
        _Settings.SaveProfile()
        DialogResult = True
    End Sub

End Class
