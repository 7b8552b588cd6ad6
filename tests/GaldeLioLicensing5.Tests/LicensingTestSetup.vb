Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

' The tests write the registry and point it at their own stand-in: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the licensing tests share. Under Mono the registry is a file store; HKLM's is put in a
''' folder of this test run (MONO_REGISTRY_PATH, which Mono reads at the process's first registry
''' access), so the tests write HKLM without root and leave the machine's alone. The licence
''' server stand-in is started on a free loopback port and the settings point at it.
''' </summary>
Public Module LicensingTestSetup

    Public Const LICENSING_KEY As String = "SOFTWARE\GaldeLio\Licensing"
    Public Const SITE_LICENSE_KEY As String = "SOFTWARE\GaldeLio\Licensing\SiteLicense"

    Private ReadOnly _RegistryFolder As String = SetRegistryFolder()

    Private Function SetRegistryFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "GaldeLioLicensingTests-registry-" & Guid.NewGuid.ToString("N"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder)
        Return folder
    End Function

    ''' <summary>
    ''' Makes sure that HKLM is this run's own store before a test touches the registry.
    ''' </summary>
    Public Sub UseTestRegistry()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(LICENSING_KEY & "\Tests")
            key.SetValue("Run", _RegistryFolder)
        End Using
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Not Directory.Exists(_RegistryFolder) Then
            Throw New InvalidOperationException($"HKLM is not the test run's own store ({_RegistryFolder}): the registry was used before MONO_REGISTRY_PATH was set.")
        End If
    End Sub

    Public Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Starts the stand-in on a free port and points the settings at it: the site licence server
    ''' (enabled, at 127.0.0.1:port) and the authentication server's URL.
    ''' </summary>
    Public Function StartLicenseServer() As LicenseServerStandIn
        UseTestRegistry()
        Dim server As New LicenseServerStandIn(FreePort())
        server.Start()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SITE_LICENSE_KEY)
            key.SetValue("ServerAddress", $"127.0.0.1:{server.Port}")
            key.SetValue("ServerIsEnabled", 1, RegistryValueKind.DWord)
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(LICENSING_KEY)
            key.SetValue("AuthenticationServerURL", server.Url & "Authentication")
        End Using
        Return server
    End Function

    ''' <summary>
    ''' Sets when an evaluation was first used (and last seen), as its monitor keeps it.
    ''' </summary>
    Public Sub SetEvaluationUse(evaluationName As String, firstUseUtc As String, Optional lastUseUtc As String = Nothing)
        UseTestRegistry()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(LICENSING_KEY & "\Evaluations\" & evaluationName)
            key.SetValue("FirstUseUtc", firstUseUtc)
            If lastUseUtc IsNot Nothing Then key.SetValue("LastUseUtc", lastUseUtc)
        End Using
    End Sub

    Public Function ToRoundTrip(value As Date) As String
        Return value.ToString("o", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
