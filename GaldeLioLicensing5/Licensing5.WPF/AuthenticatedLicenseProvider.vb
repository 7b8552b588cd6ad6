Imports System.IO
Imports System.Threading

''' <summary>
''' The application's licence: read from its licence file, activated and reauthenticated with the
''' authentication server, which signs what it grants. A licence is valid only when that signature
''' verifies against the server key of the licence parameters (and, with DisableExpiredLicenses,
''' it has not expired). Only a licence that verifies is written to the licence file.
''' </summary>
Public Class AuthenticatedLicenseProvider

    ''' <summary>
    ''' HKLM key of the licensing settings; its string value AUTHENTICATION_SERVER_URL_VALUE, when
    ''' set, is the authentication server's address in place of the parameters' one.
    ''' </summary>
    Public Const LICENSING_REGISTRY_KEY As String = "SOFTWARE\GaldeLio\Licensing"
    Public Const AUTHENTICATION_SERVER_URL_VALUE As String = "AuthenticationServerURL"

    ''' <summary>
    ''' How long after its last authentication a licence may go without one before a failing
    ''' background reauthentication is reported (BackgroundReauthenticationFailed).
    ''' </summary>
    Private Shared ReadOnly REAUTHENTICATION_GRACE_PERIOD As TimeSpan = TimeSpan.FromDays(2)

    Public Class LicenseInstalledEventArgs
        Inherits EventArgs

        Private ReadOnly _License As AuthenticatedLicense

        Public Sub New(license As AuthenticatedLicense)
            _License = license
        End Sub

        Public ReadOnly Property License As AuthenticatedLicense
            Get
                Return _License
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A licence was authenticated and installed.
    ''' </summary>
    Public Event LicenseInstalled As EventHandler(Of LicenseInstalledEventArgs)
    ''' <summary>
    ''' A background reauthentication failed; it is tried again after the retry interval.
    ''' </summary>
    Public Event BackgroundAuthenticationCheckFailed As EventHandler
    ''' <summary>
    ''' A background reauthentication failed after the grace period: it is not tried again.
    ''' </summary>
    Public Event BackgroundReauthenticationFailed As EventHandler(Of BackgroundReauthenticationFailedEventArgs)

    Private ReadOnly _Parameters As AuthenticatedLicenseParameters
    Private ReadOnly _LicenseFile As String
    Private ReadOnly _AuthenticationLock As New Object
    Private _License As AuthenticatedLicense
    Private _ReauthenticationTimer As Timer
    Private _ReauthenticationInterval As TimeSpan
    Private _ReauthenticationRetryInterval As TimeSpan

    Public Sub New(xmlParameters As String, licenseFile As String)
        Me.New(AuthenticatedLicenseParameters.FromXml(xmlParameters), licenseFile)
    End Sub

    Public Sub New(parameters As AuthenticatedLicenseParameters, licenseFile As String)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        _Parameters = parameters
        _LicenseFile = licenseFile
    End Sub

    Public ReadOnly Property Parameters As AuthenticatedLicenseParameters
        Get
            Return _Parameters
        End Get
    End Property

    ''' <summary>
    ''' The authentication server: the HKLM setting when there is one, else the parameters' URL.
    ''' </summary>
    Public ReadOnly Property AuthenticationServerURL As String
        Get
            Dim url As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, LICENSING_REGISTRY_KEY, AUTHENTICATION_SERVER_URL_VALUE, "")
            Return If(String.IsNullOrWhiteSpace(url), _Parameters.AuthenticationServerURL, url.Trim)
        End Get
    End Property

    ''' <summary>
    ''' Sent with each authentication, for the server's records (the application's database and station, say).
    ''' </summary>
    Public Overridable Function GetApplicationData() As String
        Return ""
    End Function

    ''' <summary>
    ''' The licence. readFromFile reads the licence file again (Nothing when there is none);
    ''' otherwise the licence last read or installed is returned. With validate only a valid
    ''' licence is returned. showErrors shows an unreadable file to the user too.
    ''' </summary>
    Public Function GetLicense(readFromFile As Boolean, validate As Boolean, showErrors As Boolean) As AuthenticatedLicense
        If readFromFile Then
            _License = Nothing
            If File.Exists(_LicenseFile) Then
                Try
                    Dim license As AuthenticatedLicense = AuthenticatedLicense.FromXml(XElement.Load(_LicenseFile))
                    license.Status = CheckLicense(license)
                    _License = license
                Catch ex As Exception
                    Dim text As String = ReportError($"reading the licence file '{_LicenseFile}'", ex, True)
                    If showErrors Then ShowError(text)
                End Try
            End If
        End If
        If validate AndAlso Not IsValid(_License) Then Return Nothing
        Return _License
    End Function

    ''' <summary>
    ''' True when the licence's signature verifies against the parameters' server key and, with
    ''' DisableExpiredLicenses, it has not expired.
    ''' </summary>
    Public Function IsValid(license As AuthenticatedLicense) As Boolean
        Return license IsNot Nothing AndAlso CheckLicense(license) = AuthenticatedLicenseStatus.ValidLicense
    End Function

    Private Function CheckLicense(license As AuthenticatedLicense) As AuthenticatedLicenseStatus
        If Not LicenseServerClient.VerifySignature(license.GetSignedText(), license.Signature, _Parameters.ServerRSAKeyValue) Then Return AuthenticatedLicenseStatus.InvalidLicense
        If _Parameters.DisableExpiredLicenses AndAlso license.ExpiryDateUtc.HasValue AndAlso Date.UtcNow >= license.ExpiryDateUtc.Value Then Return AuthenticatedLicenseStatus.ExpiredLicense
        Return AuthenticatedLicenseStatus.ValidLicense
    End Function

    ''' <summary>
    ''' Activates a licence key with the authentication server and installs the licence it grants.
    ''' Throws when the server refuses or can't be reached, or its grant does not verify.
    ''' </summary>
    Public Function ActivateLicense(licenseKey As String) As AuthenticatedLicense
        Return Authenticate("Activate", If(licenseKey, "").Trim, True)
    End Function

    ''' <summary>
    ''' Asks the authentication server to vouch for the licence again and installs what it grants,
    ''' one authentication at a time. Throws as ActivateLicense does.
    ''' </summary>
    Public Function AtomicReauthenticateAndInstallLicense(license As AuthenticatedLicense, raiseLicenseInstalled As Boolean) As AuthenticatedLicense
        If license Is Nothing Then Throw New ArgumentNullException(NameOf(license))
        Return Authenticate("Reauthenticate", license.LicenseKey, raiseLicenseInstalled)
    End Function

    Private Function Authenticate(action As String, licenseKey As String, raiseLicenseInstalled As Boolean) As AuthenticatedLicense
        Dim license As New AuthenticatedLicense With {.LicenseKey = licenseKey}
        SyncLock _AuthenticationLock
            Dim answer As XElement = LicenseServerClient.Post(AuthenticationServerURL,
                LicenseServerClient.NewRequest("Authentication", action,
                                               New XElement("ProductName", _Parameters.ProductName),
                                               New XElement("LicenseKey", licenseKey),
                                               New XElement("MachineName", Environment.MachineName),
                                               New XElement("ApplicationData", If(GetApplicationData(), ""))))
            If LicenseServerClient.GetResult(answer) <> LicenseServerClient.RESULT_GRANTED Then
                Throw New UnauthorizedAccessException($"The licence server refused the licence: {LicenseServerClient.GetMessage(answer)}")
            End If
            license.ReadGrant(answer)
            license.Status = CheckLicense(license)
            If license.Status <> AuthenticatedLicenseStatus.ValidLicense Then
                Throw New InvalidDataException($"The licence the licence server granted is not valid ({license.Status}).")
            End If
            license.ToXml().Save(_LicenseFile)
            _License = license
        End SyncLock
        ___BRDebug.Append($"Licensing: licence installed, expires {license.ExpiryDateUtc}", DebugMode.Normal)
        If raiseLicenseInstalled Then RaiseEvent LicenseInstalled(Me, New LicenseInstalledEventArgs(license))
        Return license
    End Function

    ''' <summary>
    ''' Reauthenticates the licence read or installed every interval, and after a failure every
    ''' retryInterval. Throws when there is no licence.
    ''' </summary>
    Public Sub StartBackgroundReauthentication(interval As TimeSpan, retryInterval As TimeSpan)
        If _License Is Nothing Then Throw New InvalidOperationException("There is no licence to reauthenticate.")
        StopBackgroundReauthentication()
        _ReauthenticationInterval = interval
        _ReauthenticationRetryInterval = retryInterval
        _ReauthenticationTimer = New Timer(AddressOf BackgroundReauthenticate, Nothing, interval, Timeout.InfiniteTimeSpan)
    End Sub

    ''' <summary>
    ''' Stops the background reauthentication; with waitForCompletion, one under way ends first.
    ''' </summary>
    Public Sub StopBackgroundReauthentication(Optional waitForCompletion As Boolean = False)
        Interlocked.Exchange(_ReauthenticationTimer, Nothing)?.Dispose()
        If waitForCompletion Then
            SyncLock _AuthenticationLock
            End SyncLock
        End If
    End Sub

    Private Sub BackgroundReauthenticate(state As Object)
        Dim timer As Timer = _ReauthenticationTimer
        Dim license As AuthenticatedLicense = _License
        If timer Is Nothing OrElse license Is Nothing Then Exit Sub
        Dim nextTime As TimeSpan = _ReauthenticationInterval
        Try
            AtomicReauthenticateAndInstallLicense(license, True)
        Catch ex As Exception
            ReportError("reauthenticating the licence in the background", ex, True)
            RaiseEvent BackgroundAuthenticationCheckFailed(Me, EventArgs.Empty)
            If Date.UtcNow - license.LastAuthenticationDate > REAUTHENTICATION_GRACE_PERIOD Then
                StopBackgroundReauthentication()
                RaiseEvent BackgroundReauthenticationFailed(Me, New BackgroundReauthenticationFailedEventArgs(ex))
                Exit Sub
            End If
            nextTime = _ReauthenticationRetryInterval
        End Try
        Try
            If _ReauthenticationTimer Is timer Then timer.Change(nextTime, Timeout.InfiniteTimeSpan)
        Catch ex As ObjectDisposedException
            ' Stopped meanwhile.
        End Try
    End Sub

    Private Sub ShowError(text As String)
        System.Windows.MessageBox.Show(text, _Parameters.ProductName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
    End Sub

End Class
