Imports System.Windows

''' <summary>
''' Shows the licence installed and activates a licence key with the authentication server.
''' </summary>
Partial Public Class AuthenticatedLicenseInstallForm

    ''' <summary>
    ''' ShowDialog sets these before the window shows; _License is the licence displayed and
    ''' returned, replaced on each successful activation.
    ''' </summary>
    Private _Provider As AuthenticatedLicenseProvider
    Private _License As AuthenticatedLicense

    ''' <summary>
    ''' Returns the licence activated here, else currentLicense.
    ''' </summary>
    Public Overloads Function ShowDialog(provider As AuthenticatedLicenseProvider, currentLicense As AuthenticatedLicense) As AuthenticatedLicense
        _Provider = provider
        _License = currentLicense
        Title = $"{provider.Parameters.ProductName} Licence"
        ShowLicense()
        ' This blocks until the window closes. If no activation succeeded, the licence returned is
        ' currentLicense unchanged.
        MyBase.ShowDialog()
        Return _License
    End Function

    Private Sub ShowLicense()
        If _License Is Nothing Then
            CurrentLicenseText.Text = "No licence is installed."
            Exit Sub
        End If
        ' Expiry reads "never" when ExpiryDateUtc has no value; both dates are converted from UTC
        ' to local time in the short "g" format.
        CurrentLicenseText.Text = $"Licence key: {_License.LicenseKey}{vbNewLine}Status: {_License.Status}{vbNewLine}" &
            $"Expires: {If(_License.ExpiryDateUtc.HasValue, _License.ExpiryDateUtc.Value.ToLocalTime.ToString("g"), "never")}{vbNewLine}" &
            $"Last authenticated: {_License.LastAuthenticationDate.ToLocalTime:g}"
        LicenseKeyTextBox.Text = _License.LicenseKey
    End Sub

    Private Sub ActivateButton_Click(sender As Object, e As RoutedEventArgs) Handles ActivateButton.Click
        MessageText.Text = ""
        Try
            ' If ActivateLicense throws, _License keeps its previous value, so the licence shown
            ' and returned stays the same, and the exception's message appears in MessageText.
            _License = _Provider.ActivateLicense(LicenseKeyTextBox.Text)
            ShowLicense()
            MessageText.Text = "The licence is activated."
        Catch ex As Exception
            ReportError("activating the licence", ex, True)
            MessageText.Text = ex.Message
        End Try
    End Sub

End Class
