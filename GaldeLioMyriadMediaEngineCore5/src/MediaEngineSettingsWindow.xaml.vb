Imports System.Windows

''' <summary>
''' Edits a profile's media engine settings: the number of players, the preview device and each
''' player's output. Save writes them to the profile and closes the window with True.
''' </summary>
Partial Public Class MediaEngineSettingsWindow

    ''' <summary>
    ''' Limits and lists an application hands to the window; none are needed by the engine host.
    ''' </summary>
    Public Class SettingsWindowParams
    End Class

    Private ReadOnly _Settings As New MediaEngineSettings

    Public Sub New(appType As MediaEngineSettings.LoadProfileAppTypeEnum, params As SettingsWindowParams, profileName As String, settingsSuffix As String)
        InitializeComponent()
        _Settings.LoadProfile(profileName, settingsSuffix)
        NumberPlayersTextBox.Text = _Settings.NumberPlayers.ToInvariantString()
        DataContext = _Settings
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        Dim numberPlayers As Integer
        If Not Integer.TryParse(NumberPlayersTextBox.Text, numberPlayers) OrElse numberPlayers < 1 Then
            MessageBox.Show("The number of players must be a whole number from 1.", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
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
