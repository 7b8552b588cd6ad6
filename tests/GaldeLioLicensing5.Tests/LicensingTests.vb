Imports System.Net.Http
Imports System.Threading

''' <summary>
''' The licensing libraries against the licence server stand-in, which refuses everything: site
''' licences are refused, activation and reauthentication are refused, and a licence file that
''' the server did not sign is not valid.
''' </summary>
Public Class LicensingTests
    Implements IDisposable

    ' The tests' own parameters: the server's key is a placeholder, and the URL they name is not
    ' served (the registry setting points the provider at the stand-in instead).
    Private Const TEST_PARAMETERS As String =
        "<AuthenticatedLicenseParameters><EncryptedLicenseParameters><ProductName>Licensing Tests</ProductName></EncryptedLicenseParameters>" &
        "<DisableExpiredLicenses>True</DisableExpiredLicenses><AuthenticationServerURL>http://127.0.0.1:1/NotServed</AuthenticationServerURL>" &
        "<ServerRSAKeyValue><Modulus>TEST_PLACEHOLDER_MODULUS</Modulus><Exponent>AQAB</Exponent></ServerRSAKeyValue></AuthenticatedLicenseParameters>"

    Private ReadOnly _Server As LicenseServerStandIn = StartLicenseServer()
    ''' <summary>
    ''' A new temporary folder for each test, so no licence file is there until a test writes one;
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly _Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "LicensingTests-" & Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly _LicenseFile As String = Path.Combine(_Folder, "Tests.lic")

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
        Directory.Delete(_Folder, True)
    End Sub

    Private Function Actions() As String()
        Return _Server.Requests.Select(Function(r) $"{r.Attribute("service")?.Value} {r.Attribute("action")?.Value}").ToArray()
    End Function

    ''' <summary>
    ''' A licence file as the provider writes it, but with no signature of the server's.
    ''' </summary>
    Private Sub WriteUnsignedLicenseFile(authenticatedUtc As Date)
        ' Call is needed because a VB statement cannot start with New. The expiry date is 100 days
        ' ahead, and the authentication time is the caller's, which drives the grace period tests.
        Call New XElement("AuthenticatedLicense",
                          New XElement("LicenseKey", "not-a-licence-key"),
                          New XElement("AuthenticationData", "<auth><licenseName>Nobody</licenseName><features>F</features></auth>"),
                          New XElement("ExpiryDateUtc", ToRoundTrip(Date.UtcNow.AddDays(100))),
                          New XElement("AuthenticatedUtc", ToRoundTrip(authenticatedUtc)),
                          New XElement("Signature", "")).Save(_LicenseFile)
    End Sub

    <Fact>
    Public Sub ParametersAreReadFromTheirXml()
        Dim parameters As AuthenticatedLicenseParameters = AuthenticatedLicenseParameters.FromXml(TEST_PARAMETERS)
        Assert.Equal("Licensing Tests", parameters.ProductName)
        Assert.Equal("http://127.0.0.1:1/NotServed", parameters.AuthenticationServerURL)
        Assert.True(parameters.DisableExpiredLicenses)
        ' The key is read from the ServerRSAKeyValue element and given back as an RSAKeyValue
        ' element with the same children.
        Assert.Equal("<RSAKeyValue><Modulus>TEST_PLACEHOLDER_MODULUS</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", parameters.ServerRSAKeyValue)
        ' The HKLM setting names the server in place of the parameters' URL.
        Assert.Equal(_Server.Url & "Authentication", New AuthenticatedLicenseProvider(parameters, _LicenseFile).AuthenticationServerURL)
    End Sub

    <Fact>
    Public Async Function SiteLicenseServerRefuses() As Task
        Dim license As New SiteLicense(10105, "GaldeLioMyriadPlayout5", $"127.0.0.1:{_Server.Port}")
        ' Both getting and refreshing return False on refusal rather than throwing.
        Assert.False(Await license.GetLicenseAsync())
        Assert.False(Await license.RefreshLicenseAsync())
        ' The refresh attempt time is recorded even though the refresh was refused.
        Assert.True(Date.UtcNow - license.LastRefreshAttemptUtc < TimeSpan.FromMinutes(1))
        Assert.Null(license.AuthenticationData)
        Assert.Null(license.ExpiryDateUtc)
        ' Nothing was lent, so nothing is given back.
        Await license.ReleaseLicenseAsync()

        ' The release sent no request, so only two actions are logged.
        Assert.Equal({"SiteLicense Get", "SiteLicense Refresh"}, Actions())
        ' The constructor's product id and assembly name are sent as elements of the request.
        Assert.Equal("10105", _Server.Requests(0).Element("AppProductId").Value)
        Assert.Equal("GaldeLioMyriadPlayout5", _Server.Requests(0).Element("AppAssemblyName").Value)
    End Function

    <Fact>
    Public Async Function SiteLicenseServerThatDoesNotAnswerThrows() As Task
        ' FreePort starts and stops a listener, so nothing answers on that port. A failed
        ' connection throws HttpRequestException instead of returning False.
        Dim license As New SiteLicense(10105, "GaldeLioMyriadPlayout5", $"127.0.0.1:{FreePort()}")
        Await Assert.ThrowsAsync(Of HttpRequestException)(Function() license.GetLicenseAsync())
    End Function

    <Fact>
    Public Sub ActivationIsRefusedAndNothingIsInstalled()
        Dim provider As New AuthenticatedLicenseProvider(TEST_PARAMETERS, _LicenseFile)
        Dim installed As Boolean
        AddHandler provider.LicenseInstalled, Sub(s, e) installed = True

        Dim ex As UnauthorizedAccessException = Assert.Throws(Of UnauthorizedAccessException)(Function() provider.ActivateLicense("not-a-licence-key"))
        Assert.Contains(LicenseServerStandIn.REFUSAL_MESSAGE, ex.Message)
        Assert.False(installed)
        ' After the refusal, no licence file is written and LicenseInstalled is not raised.
        Assert.False(File.Exists(_LicenseFile))
        ' With no licence file, GetLicense returns Nothing.
        Assert.Null(provider.GetLicense(False, False, False))

        Assert.Equal({"Authentication Activate"}, Actions())
        Assert.Equal("Licensing Tests", _Server.Requests(0).Element("ProductName").Value)
        Assert.Equal("not-a-licence-key", _Server.Requests(0).Element("LicenseKey").Value)
    End Sub

    <Fact>
    Public Sub LicenceFileTheServerDidNotSignIsNotValidAndItsReauthenticationIsRefused()
        WriteUnsignedLicenseFile(Date.UtcNow)
        Dim provider As New AuthenticatedLicenseProvider(TEST_PARAMETERS, _LicenseFile)
        ' With True as its second argument, GetLicense returns Nothing for this file. With False
        ' (next call), it returns the licence marked InvalidLicense.
        Assert.Null(provider.GetLicense(True, True, False))

        Dim license As AuthenticatedLicense = provider.GetLicense(True, False, False)
        Assert.Equal("not-a-licence-key", license.LicenseKey)
        Assert.Equal(AuthenticatedLicenseStatus.InvalidLicense, license.Status)
        Assert.False(provider.IsValid(license))

        ' The file is read before the call to show that a refused reauthentication leaves it byte
        ' for byte unchanged.
        Dim before As String = File.ReadAllText(_LicenseFile)
        Assert.Throws(Of UnauthorizedAccessException)(Function() provider.AtomicReauthenticateAndInstallLicense(license, True))
        Assert.Equal(before, File.ReadAllText(_LicenseFile))
        Assert.Equal({"Authentication Reauthenticate"}, Actions())
    End Sub

    <Fact>
    Public Sub BackgroundReauthenticationRefusedIsRetriedWithinTheGracePeriodAndReportedPastIt()
        ' Within the two days of grace: each refusal is reported as a failed check and retried.
        WriteUnsignedLicenseFile(Date.UtcNow.AddDays(-1))
        Dim provider As New AuthenticatedLicenseProvider(TEST_PARAMETERS, _LicenseFile)
        ' Starting background reauthentication before any licence is loaded throws; GetLicense on
        ' the next line loads one.
        Assert.Throws(Of InvalidOperationException)(Sub() provider.StartBackgroundReauthentication(TimeSpan.FromMilliseconds(10), TimeSpan.FromMilliseconds(10)))
        provider.GetLicense(True, False, False)
        Dim checksFailed As Integer, failed As Boolean
        ' Handlers run on the background thread, so the count uses Interlocked.
        AddHandler provider.BackgroundAuthenticationCheckFailed, Sub(s, e) Interlocked.Increment(checksFailed)
        AddHandler provider.BackgroundReauthenticationFailed, Sub(s, e) failed = True
        provider.StartBackgroundReauthentication(TimeSpan.FromMilliseconds(10), TimeSpan.FromMilliseconds(10))
        Dim waited As Stopwatch = Stopwatch.StartNew
        ' The loop polls for up to 20 s until at least two failed checks show that the refusal was
        ' retried.
        Do While checksFailed < 2 AndAlso waited.Elapsed < TimeSpan.FromSeconds(20)
            Thread.Sleep(20)
        Loop
        ' Stopped before the assertions so that no later check changes what is asserted.
        provider.StopBackgroundReauthentication(True)
        Assert.True(checksFailed >= 2)
        Assert.False(failed)

        ' Last authenticated three days ago: the refusal ends the reauthentication.
        WriteUnsignedLicenseFile(Date.UtcNow.AddDays(-3))
        ' A new provider reads the file that was last authenticated three days ago, past the two
        ' days of grace.
        provider = New AuthenticatedLicenseProvider(TEST_PARAMETERS, _LicenseFile)
        provider.GetLicense(True, False, False)
        Dim reported As New ManualResetEventSlim
        Dim reason As Exception = Nothing
        AddHandler provider.BackgroundReauthenticationFailed, Sub(s, e)
                                                                  reason = e.Exception
                                                                  reported.Set()
                                                              End Sub
        provider.StartBackgroundReauthentication(TimeSpan.FromMilliseconds(10), TimeSpan.FromMilliseconds(10))
        Assert.True(reported.Wait(TimeSpan.FromSeconds(20)))
        Assert.Contains(LicenseServerStandIn.REFUSAL_MESSAGE, reason.Message)
        ' With 10 ms intervals, 300 ms would allow many more attempts. An unchanged request count
        ' shows that reauthentication ended after the reported failure.
        Dim asked As Integer = _Server.Requests.Length
        Thread.Sleep(300)
        Assert.Equal(asked, _Server.Requests.Length)
    End Sub

    <Fact>
    Public Sub EvaluationGivesNoDaysBackToAClockSetBackOrAnUnreadableDate()
        ' A unique name keeps this test clear of evaluation keys left in the store by other tests.
        Dim name As String = "Eval.Tests-" & Guid.NewGuid.ToString("N")
        ' Last seen five days after its first use, which the clock is now before.
        SetEvaluationUse(name, ToRoundTrip(Date.UtcNow.AddDays(-1)), ToRoundTrip(Date.UtcNow.AddDays(4)))
        Using evaluation As New RegistryEvaluationMonitor(name, False, True)
            Assert.Equal(6, evaluation.DaysInUse)
        End Using

        ' No last-use value is passed, so the LastUseUtc written above stays in the key; only the
        ' first-use value becomes unreadable.
        SetEvaluationUse(name, "not a date")
        Using evaluation As New RegistryEvaluationMonitor(name, False, True)
            ' An unreadable first-use date yields more than 1000 days in use rather than a fresh
            ' evaluation.
            Assert.True(evaluation.DaysInUse > 1000)
        End Using
    End Sub

End Class
