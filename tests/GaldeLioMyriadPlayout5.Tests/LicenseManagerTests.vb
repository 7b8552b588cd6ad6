Imports System.Text.RegularExpressions

''' <summary>
''' 006's licence manager as 006 uses it, with 006's own licence parameters, against the licence
''' server stand-in (which refuses everything): without a licence the result is the manager's own
''' rule, an evaluation while its days last (ExtendedTrialDays, 30) and a refusal after.
''' </summary>
Public Class LicenseManagerTests
    Implements IDisposable

    ''' <summary>
    ''' This id is sent to the licence server and checked there at 268.
    ''' </summary>
    Private Const LICENSE_PRODUCTID As Integer = 10105
    Private Const APP_ASSEMBLY_NAME As String = "GaldeLioMyriadPlayout5"

    Private ReadOnly _Server As LicenseServerStandIn = StartLicenseServer()
    ' A name of the test's own, so that no licence file or evaluation of another run is found.
    Private ReadOnly _ProductShortName As String = "MyriadPlayout5.Tests-" & Guid.NewGuid.ToString("N")
    ''' <summary>
    ''' The licence file path joins the common application data folder with the test's own product
    ''' name. Dispose deletes this file.
    ''' </summary>
    Private ReadOnly _LicenseFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Licenses", _ProductShortName & ".lic")

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
        File.Delete(_LicenseFile)
    End Sub

    ''' <summary>
    ''' The LICENSE_PARAMETERS constant of 006's Application class, read from its source file
    ''' (Application.xaml.vb is not in the build yet), as it stands.
    ''' </summary>
    Private Shared Function Read006LicenseParameters() As String
        ' The search walks up from the test output folder until it finds the folder holding the
        ' solution file.
        Dim folder As New DirectoryInfo(AppContext.BaseDirectory)
        Do Until File.Exists(Path.Combine(folder.FullName, "GaldeLioMyriad5.slnx"))
            folder = folder.Parent
        Loop
        Dim source As String = File.ReadAllText(Path.Combine(folder.FullName, "006_GaldeLioMyriadPlayout5", "src", "Application.xaml.vb"))
        ' The group captures the literal's content, where a doubled quote stands for one quote.
        ' For example, "a""b" captures a""b.
        Dim found As Match = Regex.Match(source, "Private Const LICENSE_PARAMETERS As String = ""((?:[^""]|"""")*)""")
        Assert.True(found.Success)
        ' Undoubling the quotes turns a""b into a"b, the constant's real value.
        Return found.Groups(1).Value.Replace("""""", """")
    End Function

    Private Function NewLicenseManager() As LicenseManager
        Return New LicenseManager(Read006LicenseParameters(), _ProductShortName, allowSiteLicense:=True)
    End Function

    Private Function Actions() As String()
        ' Each request is reduced to "service action", such as "SiteLicense Get", so the sequence
        ' of calls can be compared.
        Return _Server.Requests.Select(Function(r) $"{r.Attribute("service")?.Value} {r.Attribute("action")?.Value}").ToArray()
    End Function

    <Fact>
    Public Async Function WithoutALicenceTheSiteLicenceServerRefusesAndTheEvaluationRuns() As Task
        Using manager As LicenseManager = NewLicenseManager()
            Assert.True(manager.SiteLicenseServerIsEnabled)
            Assert.Equal($"127.0.0.1:{_Server.Port}", manager.SiteLicenseServerAddress)

            ' The call returns True even though the server refuses, because the evaluation takes
            ' over.
            Assert.True(Await manager.GetValidLicenseAsync(LICENSE_PRODUCTID, APP_ASSEMBLY_NAME, False, silentMode:=True))

            ' The server received exactly one request: the site licence Get.
            Assert.Equal({"SiteLicense Get"}, Actions())
            Assert.Equal(CStr(LICENSE_PRODUCTID), _Server.Requests(0).Element("AppProductId").Value)
            ' The refusal leaves no fail reason, and no licence data or expiry is set.
            Assert.Equal("", manager.SiteLicenseFailReason)
            Assert.False(manager.IsSiteLicense)
            Assert.False(manager.HasAuthenticatedLicense)
            Assert.Null(manager.AuthenticationData)
            Assert.Null(manager.FeaturesCode)
            Assert.Null(manager.ExpiryDateUtc)
            Assert.True(manager.IsEvaluationLicense)
            Assert.Equal(LicenseTypeEnum.EvaluationLicense, manager.LicenseType)
            Assert.Equal("You are on day 1 of your 30 day evaluation.", manager.EvaluationDaysDescription)
            ' The first four days run free: this run ends 3 days and 30 minutes after it started.
            Dim runEndsIn As TimeSpan = manager.EvaluationThisRunExpiryDateUtc.Value - Date.UtcNow
            ' The range allows up to one minute between the start of the run and this measurement.
            Assert.InRange(runEndsIn, TimeSpan.FromDays(3) + TimeSpan.FromMinutes(29), TimeSpan.FromDays(3) + TimeSpan.FromMinutes(30))
        End Using
    End Function

    <Fact>
    Public Async Function OnTheLastEvaluationDayTheEvaluationRunsWithoutTheFreeDays() As Task
        ' Evaluation use started 29.5 days ago, which puts this run on day 30 of 30.
        SetEvaluationUse("Eval." & _ProductShortName, ToRoundTrip(Date.UtcNow.AddDays(-29.5)))
        Using manager As LicenseManager = NewLicenseManager()
            Assert.True(Await manager.GetValidLicenseAsync(LICENSE_PRODUCTID, APP_ASSEMBLY_NAME, False, silentMode:=True))
            Assert.Equal(LicenseTypeEnum.EvaluationLicense, manager.LicenseType)
            Assert.Equal("You are on day 30 of your 30 day evaluation.", manager.EvaluationDaysDescription)
            Dim runEndsIn As TimeSpan = manager.EvaluationThisRunExpiryDateUtc.Value - Date.UtcNow
            ' No free days are left, so only the 30 minutes of this run remain.
            Assert.InRange(runEndsIn, TimeSpan.FromMinutes(29), TimeSpan.FromMinutes(30))
        End Using
    End Function

    <Fact>
    Public Async Function AfterTheEvaluationDaysTheLicenceIsRefused() As Task
        ' Evaluation use started 30.5 days ago, which is past all 30 days, so GetValidLicenseAsync
        ' returns False.
        SetEvaluationUse("Eval." & _ProductShortName, ToRoundTrip(Date.UtcNow.AddDays(-30.5)))
        Using manager As LicenseManager = NewLicenseManager()
            Assert.False(Await manager.GetValidLicenseAsync(LICENSE_PRODUCTID, APP_ASSEMBLY_NAME, False, silentMode:=True))

            Assert.Equal({"SiteLicense Get"}, Actions())
            Assert.False(manager.IsSiteLicense)
            Assert.False(manager.HasAuthenticatedLicense)
            Assert.False(manager.IsEvaluationLicense)
            Assert.Null(manager.FeaturesCode)
            ' With no evaluation left, the licence type falls to None.
            Assert.Equal(LicenseTypeEnum.None, manager.LicenseType)
        End Using
    End Function

    <Fact>
    Public Async Function ALicenceFileTheServerDidNotSignIsNoLicence() As Task
        Using manager As LicenseManager = NewLicenseManager()
            ' The file has a made-up key and an empty signature.
            File.WriteAllText(_LicenseFile,
                "<AuthenticatedLicense><LicenseKey>not-a-licence-key</LicenseKey><AuthenticationData><![CDATA[<auth><features>F</features></auth>]]></AuthenticationData>" &
                "<ExpiryDateUtc></ExpiryDateUtc><AuthenticatedUtc>" & ToRoundTrip(Date.UtcNow) & "</AuthenticatedUtc><Signature></Signature></AuthenticatedLicense>")

            ' The call still succeeds because the unsigned file is ignored and the evaluation runs
            ' instead.
            Assert.True(Await manager.GetValidLicenseAsync(LICENSE_PRODUCTID, APP_ASSEMBLY_NAME, True, silentMode:=True))

            ' Not renewed either: only a valid licence is.
            Assert.Equal({"SiteLicense Get"}, Actions())
            Assert.False(manager.HasAuthenticatedLicense)
            Assert.Null(manager.FeaturesCode)
            Assert.Equal(LicenseTypeEnum.EvaluationLicense, manager.LicenseType)
        End Using
    End Function

End Class
