''' <summary>
''' First run: asks where the SQL Server and the data folder are, and saves them as the profile
''' (DesktopAppShared.ProfileName). ShowDialog is True once the server answered and the profile was saved.
''' </summary>
Partial Public Class SetupWizard

    Public Sub New()
        InitializeComponent()
        ConnectionStringTextBox.Text = "Data Source=(local);Integrated Security=True"
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim settings As New SharedSettings With {.ProfileName = DesktopAppShared.ProfileName}
        settings.FileLocations.SqlConnectionSettings = New SqlConnectionSettings(ConnectionStringTextBox.Text.Trim())
        settings.FileLocations.Data = DataFolderTextBox.Text.Trim()
        If settings.FileLocations.SqlConnectionSettings.TestServerConnection(10, False) AndAlso settings.SaveProfile() Then DialogResult = True
    End Sub

End Class
