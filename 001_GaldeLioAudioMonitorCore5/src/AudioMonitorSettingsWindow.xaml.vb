Imports System.Windows
Imports GaldeLio.Common5.Email

''' <summary>
''' The settings dialog: edits a copy of the settings loaded from the XML it is given. The
''' caller reads Settings once ShowDialog returns True.
''' </summary>
Public Class AudioMonitorSettingsWindow

    Public ReadOnly Property Settings As New AudioMonitorSettings

    Public Sub New(settingsXml As XElement, showNotifications As Boolean)
        InitializeComponent()

        Settings.SetXml(settingsXml)
        SourceTypeComboBox.ItemsSource = [Enum].GetValues(GetType(AudioMonitorSource.SourceTypeEnum))
        RecipientsTextBox.Text = String.Join("; ", Settings.Notification.EmailRecipients.Select(Function(a) a.Address))
        NotificationGroupBox.Visibility = If(showNotifications, Visibility.Visible, Visibility.Collapsed)
        DataContext = Settings
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        With Settings.Notification.EmailRecipients
            .Clear()
            For Each address In RecipientsTextBox.Text.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                .Add(New EmailAddress With {.Address = address.Trim()})
            Next
        End With
        DialogResult = True
    End Sub

End Class
