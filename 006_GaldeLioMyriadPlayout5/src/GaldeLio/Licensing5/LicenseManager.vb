Imports GaldeLio.MyriadPlayout5
Imports System.IO
Imports System.ServiceModel
Imports GaldeLio.Common5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.LicensingCore5

Namespace Global.GaldeLio.Licensing5
''' <summary>
''' Tracks which license the application runs under and publishes the result as change-notifying
''' properties and events. The three sources are a site license from a server, a locally installed
''' authenticated license, and a registry-based evaluation. GetValidLicenseAsync makes the initial
''' choice in that order of preference. A one-shot timer then rechecks the state, refreshing site
''' licenses and raising run-expiry and daily expiry events. Dispose stops the timer and releases
''' licensing.
''' </summary>
Friend Class LicenseManager
    Implements IDisposable, ComponentModel.INotifyPropertyChanged
    Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises the event for one name only. The private setters below also call it for derived
    ''' read-only properties such as LicenseType and EvaluationThisRunExpiryDateUtc, because those
    ''' have no setter of their own to announce a change.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' 24 * 60 * 60 = 86400 seconds; it is passed through TimeSpan.FromSeconds as the normal
    ''' interval between background reauthentications.
    ''' </summary>
    Private Const LICENSE_REAUTH_INTERVAL_SECONDS As Integer = 24 * 60 * 60 '24 hours
    Private Const LICENSE_REAUTH_RETRYINTERVAL_SECONDS As Integer = 5 * 60 '5 minutes
    ''' <summary>
    ''' Full path of the local license file under common application data, fixed in the constructor.
    ''' It is also the base name for the site license cache file.
    ''' </summary>
    Private ReadOnly _LicenseFile As String
    Private ReadOnly _ProductShortName As String
    Friend WithEvents _AuthLicenseProvider As AuthenticatedLicenseProvider
    Private Sub _AuthLicenseProvider_BackgroundAuthenticationCheckFailed(sender As Object, e As EventArgs) Handles _AuthLicenseProvider.BackgroundAuthenticationCheckFailed
    End Sub

    Public Event BackgroundReauthenticationFailed(licenseProvider As AuthenticatedLicenseProvider, e As BackgroundReauthenticationFailedEventArgs)
    ''' <summary>
    ''' Stops the provider's background loop before forwarding the failure. The loop stays stopped
    ''' until StartBackgroundAuthentication or ShowLicensingWindow starts it again.
    ''' </summary>
    Private Sub _AuthLicenseProvider_BackgroundReauthenticationFailed(sender As Object, e As BackgroundReauthenticationFailedEventArgs) Handles _AuthLicenseProvider.BackgroundReauthenticationFailed
        _AuthLicenseProvider.StopBackgroundReauthentication()
        RaiseEvent BackgroundReauthenticationFailed(CType(sender, AuthenticatedLicenseProvider), e)
    End Sub

    ''' <summary>
    ''' A null license only clears HasAuthenticatedLicense; the data properties keep their previous
    ''' values. Any non-null license is marked as held, whatever its status, but only a valid one
    ''' ends the evaluation and resets its registry state.
    ''' </summary>
    Private Sub _AuthLicenseProvider_LicenseInstalled(sender As Object, e As AuthenticatedLicenseProvider.LicenseInstalledEventArgs) Handles _AuthLicenseProvider.LicenseInstalled
        If e?.License Is Nothing Then
            HasAuthenticatedLicense = False
            Exit Sub
        End If
        If (e.License.Status = AuthenticatedLicenseStatus.ValidLicense) Then
            ResetEvaluationLicense()
            IsEvaluationLicense = False
        End If
        ' Assigning AuthenticationData also fills PSQUID, LicenseName and FeaturesCode from its
        ' XML.
        AuthenticationData = e.License.AuthenticationData
        ExpiryDateUtc = e.License.ExpiryDateUtc
        LastAuthenticatedUtc = e.License.LastAuthenticationDate
        HasAuthenticatedLicense = True
        RaiseEvent LicenseInstalled(sender, e)
    End Sub

    Public Event LicenseInstalled As EventHandler(Of AuthenticatedLicenseProvider.LicenseInstalledEventArgs)
    ''' <summary>
    ''' One-shot timer (AutoReset False): the elapsed handler re-arms it only after its awaits
    ''' complete, so ticks never overlap even when a server call is slow.
    ''' </summary>
    Private WithEvents _Timer As Timers.Timer
    ''' <summary>
    ''' Local calendar date of the last daily expiry event, so that event fires at most once per
    ''' day.
    ''' </summary>
    Private _ExpiryLastCheckedDate As Date?

    Public Class LicenseExpiryPeriodicUpdateEventArgs
        Inherits EventArgs
        Public TimeLeft As TimeSpan
        Public LicenseType As LicenseTypeEnum
        ''' <summary>
        ''' The private parameterless constructor forces callers to supply both values; only code in
        ''' this assembly can build the arguments.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Sub New(timeLeft As TimeSpan, licenseType As LicenseTypeEnum)
            Me.TimeLeft = timeLeft
            Me.LicenseType = licenseType
        End Sub
    End Class

    Public Event LicenseExpiryPeriodicUpdate As EventHandler(Of LicenseExpiryPeriodicUpdateEventArgs)
    ''' <summary>
    ''' Set once the run-expiry event has been raised; nothing shown clears it, so that event fires
    ''' at most once per instance.
    ''' </summary>
    Private _EvaluationExpiryNotified As Boolean = False

    ''' <summary>
    ''' The first tick comes after 60000 ms; the handler then shortens every later interval to 30
    ''' seconds.
    ''' </summary>
    Private Sub New()
        _Timer = New Timers.Timer() With {
            .Interval = 1000 * 60, 'run 1 x per minute
            .AutoReset = False
        }
    End Sub

    Public Sub New(licenseParameters As String, productShortName As String, allowSiteLicense As Boolean)
        Me.New()
        ' Site license settings are read from the local machine registry only when allowed.
        ' Otherwise SiteLicenseServerIsEnabled stays False, and every site-license branch in this
        ' class is skipped.
        If (allowSiteLicense) Then
            SiteLicenseServerAddress = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Licensing\SiteLicense", "ServerAddress", "")
            SiteLicenseServerIsEnabled = (BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Licensing\SiteLicense", "ServerIsEnabled", 0) <> 0)
        End If
        ' A blank name is replaced so the license file path below always has a file name.
        If (String.IsNullOrWhiteSpace(productShortName)) Then productShortName = "Unknown.lic"
        _ProductShortName = productShortName
        ' The folder is created before any path inside it is built, so the provider and the site
        ' cache writer can read and write there.
        SharedMethods.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Licenses"), False)
        _LicenseFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Licenses", _ProductShortName & ".lic")
        _AuthLicenseProvider = New LicManAuthenticatedProvider(licenseParameters, _LicenseFile)
        ' The timer is started last because its handler reads the provider and site license state
        ' set up above.
        _Timer.Start()
    End Sub

    ''' <summary>
    ''' Arguments for EvaluationLicenseRunExpired, carrying the UTC time the current evaluation run
    ''' began.
    ''' </summary>
    Public Class EvaluationLicenseRunExpiredParams
        Inherits EventArgs
        Public EvaluationStartedUtc As DateTime
        Private Sub New()
        End Sub

        Friend Sub New(startedUtc As DateTime)
            EvaluationStartedUtc = startedUtc
        End Sub
    End Class

    ''' <summary>
    ''' Stops and drops the timer, then starts ShutdownLicensingAsync without awaiting it, so
    ''' Dispose returns before a site license release finishes.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _Timer IsNot Nothing Then
                    _Timer.Stop()
                    _Timer = Nothing
                End If
                ShutdownLicensingAsync()
            End If
        End If
        ' Marked disposed whether or not disposing is True, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Runs once per tick: first keeps any site license current, then checks evaluation run expiry
    ''' or the daily expiry notice, and finally re-arms the timer.
    ''' </summary>
    Private Async Sub _Timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _Timer.Elapsed
        ' Requires the server to be enabled, an address and an existing SiteLicense object.
        ' GetValidLicenseAsync creates that object, even when the server refuses a license.
        If SiteLicenseServerIsEnabled AndAlso SiteLicenseServerAddress > "" AndAlso _SiteLicense IsNot Nothing Then
            If _IsSiteLicense AndAlso _SiteLicense.ExpiryDateUtc IsNot Nothing Then
                ' A refresh is due once the license has expired or its suggested renewal time has
                ' been reached.
                If DateTime.UtcNow > _SiteLicense.ExpiryDateUtc OrElse
                    (_SiteLicense.SuggestedRenewalDateUtc IsNot Nothing AndAlso DateTime.UtcNow >= _SiteLicense.SuggestedRenewalDateUtc.Value) Then
                    Try
                        ' A successful refresh republishes the license data and rewrites the
                        ' encrypted cache through SetSiteLicense.
                        If Await _SiteLicense.RefreshLicenseAsync() Then
                            Me.IsSiteLicense = True
                            SetSiteLicense(True, True)
                            Me.AuthenticationData = _SiteLicense.AuthenticationData
                            Me.ExpiryDateUtc = _SiteLicense.ExpiryDateUtc
                            Me.LastAuthenticatedUtc = _SiteLicense.LastAuthenticationDate
                            RaiseEvent LicenseInstalled(Me, New AuthenticatedLicenseProvider.LicenseInstalledEventArgs(_SiteLicense))
                        Else
                            ' A refused refresh drops site-license status and reruns the full
                            ' selection silently with forced renewal, which can fall back to a
                            ' local or evaluation license.
                            Me.IsSiteLicense = False
                            Await GetValidLicenseAsync(_SiteLicense.AppProductId, _SiteLicense.AppAssemblyName, True, True)
                        End If
                    Catch ex As Exception
                        ' When the refresh throws, the next attempt is scheduled from the time
                        ' left until expiry.
                        Dim retryTime As TimeSpan = _SiteLicense.ExpiryDateUtc.Value - DateTime.UtcNow
                        Select Case retryTime
                            ' The license has already expired, so the full selection runs again.
                            Case <= TimeSpan.Zero
                                Me.IsSiteLicense = False
                                GetValidLicenseAsync(_SiteLicense.AppProductId, _SiteLicense.AppAssemblyName, True, True)
                            ' With under a minute left, the renewal date is cleared. Only the
                            ' expiry test or the periodic refresh below can then start the next
                            ' try.
                            Case < TimeSpan.FromMinutes(1)
                                _SiteLicense.SuggestedRenewalDateUtc = Nothing
                            Case Else
                                ' Otherwise the next attempt is set halfway to expiry. With 20
                                ' minutes left it comes in 10, then 5 if that also fails, and so
                                ' on.
                                _SiteLicense.SuggestedRenewalDateUtc = DateTime.UtcNow.AddTicks(CLng(retryTime.Ticks / 2))
                        End Select
                    End Try
                ElseIf (DateTime.UtcNow < _SiteLicense.LastRefreshAttemptUtc.AddMinutes(4.9)) Then
                Else
                    ' Reached only when renewal is not yet due and at least 4.9 minutes have
                    ' passed since LastRefreshAttemptUtc. With 30-second ticks this sends a
                    ' refresh about every five minutes, and its result is not used here.
                    Await _SiteLicense.RefreshLicenseAsync()
                End If
            Else
                ' A SiteLicense object exists but is not active or has no expiry, so the full
                ' selection is retried on every tick.
                Await GetValidLicenseAsync(_SiteLicense.AppProductId, _SiteLicense.AppAssemblyName, True, True)
            End If
        End If

        If _IsEvaluationLicense Then
            'Check whether this run has expired
            Dim ExpiryUtc = EvaluationThisRunExpiryDateUtc
            ' EvaluationThisRunExpiryDateUtc returns Nothing when no run start is recorded, so
            ' _EvaluationThisRunStartedUtc has a value whenever this test passes.
            If ExpiryUtc IsNot Nothing AndAlso Not _EvaluationExpiryNotified AndAlso DateTime.UtcNow > ExpiryUtc.Value Then
                _EvaluationExpiryNotified = True
                RaiseEvent EvaluationLicenseRunExpired(Me, New EvaluationLicenseRunExpiredParams(_EvaluationThisRunStartedUtc.Value))
            End If
        ElseIf _ExpiryDateUtc IsNot Nothing Then
            'Notify client every day
            'Check whether it is the next day
            If ((_ExpiryLastCheckedDate Is Nothing) OrElse (Date.Now.Date > _ExpiryLastCheckedDate)) AndAlso Date.Now.TimeOfDay > New TimeSpan(0, 10, 15, 0) Then
                ' Fires on the first tick of a new local day whose time of day is past 10:15. The
                ' time left is measured in UTC.
                _ExpiryLastCheckedDate = Date.Now.Date
                ' The value turns negative once the license has expired; it is passed on as is.
                Dim timeLeft As TimeSpan = _ExpiryDateUtc.Value - Date.UtcNow
                RaiseEvent LicenseExpiryPeriodicUpdate(Me, New LicenseExpiryPeriodicUpdateEventArgs(timeLeft, Me.LicenseType))
            End If
        End If

        ' Every tick after the first is 30 seconds apart.
        _Timer.Interval = 30 * 1000 '30 seconds
        _Timer.Start()
    End Sub

    ''' <summary>
    ''' Reports the first match in a fixed priority order. For example, an invalid local license
    ''' with evaluation chosen has both flags set and reports EvaluationLicense.
    ''' </summary>
    Public ReadOnly Property LicenseType As LicenseTypeEnum
        Get
            If (IsSiteLicense) Then Return LicenseTypeEnum.SiteLicense
            If (IsEvaluationLicense) Then Return LicenseTypeEnum.EvaluationLicense
            If (HasAuthenticatedLicense) Then Return LicenseTypeEnum.LocalLicense
            Return LicenseTypeEnum.None
        End Get
    End Property

    ''' <summary>
    ''' Site licenses are renewed by the timer instead. A failure to start the background loop is
    ''' swallowed, so callers carry on.
    ''' </summary>
    Public Sub StartBackgroundAuthentication()
        If (IsSiteLicense) Then Exit Sub
        Try
            _AuthLicenseProvider.StartBackgroundReauthentication(TimeSpan.FromSeconds(LICENSE_REAUTH_INTERVAL_SECONDS), TimeSpan.FromMinutes(LICENSE_REAUTH_RETRYINTERVAL_SECONDS))
        Catch ex As Exception
        End Try
    End Sub

    Friend Function ShowLicensingWindow() As AuthenticatedLicense
        ' Background reauthentication is paused while the dialog may replace the license. It
        ' restarts only if the dialog returns a valid license.
        _AuthLicenseProvider.StopBackgroundReauthentication(True)

        Dim window As New AuthenticatedLicenseInstallForm()
        Dim currentLicense = _AuthLicenseProvider.GetLicense(True, False, False)
        ' Updated before the dialog opens so that bound UI shows whether a license is currently
        ' installed.
        Me.HasAuthenticatedLicense = (currentLicense IsNot Nothing)
        Dim license As AuthenticatedLicense = window.ShowDialog(_AuthLicenseProvider, currentLicense)

        ' A valid license ends the evaluation, restarts background reauthentication and resets the
        ' evaluation's registry state.
        If (license IsNot Nothing AndAlso license.Status = AuthenticatedLicenseStatus.ValidLicense) Then
            IsEvaluationLicense = False
            Try
                _AuthLicenseProvider.StartBackgroundReauthentication(TimeSpan.FromSeconds(LICENSE_REAUTH_INTERVAL_SECONDS), TimeSpan.FromMinutes(LICENSE_REAUTH_RETRYINTERVAL_SECONDS))
            Catch ex As Exception
            End Try
            ResetEvaluationLicense()
        End If

        ' No license from the dialog clears the license data and flag. LastAuthenticatedUtc keeps
        ' its previous value.
        If (license Is Nothing) Then
            Me.AuthenticationData = Nothing
            Me.ExpiryDateUtc = Nothing
            Me.HasAuthenticatedLicense = False
        End If

        Return license
    End Function

    ''' <summary>
    ''' TrialDays is only shown in the evaluation dialog. ExtendedTrialDays is the limit checked in
    ''' silent mode and shown in EvaluationDaysDescription.
    ''' </summary>
    Public Property TrialDays As Short = 30
    Public Property ExtendedTrialDays As Short = 30
    ''' <summary>
    ''' Number of evaluation days without a per-run time limit; EvaluationLimitedRunDuration is the
    ''' length of each limited run after that.
    ''' </summary>
    Public Property EvaluationFreeRunDays As Short? = 4
    Public Property EvaluationLimitedRunDuration As TimeSpan = TimeSpan.FromMinutes(30)

    Private _IsEvaluationLicense As Boolean
    Public Property IsEvaluationLicense As Boolean
        Get
            Return _IsEvaluationLicense
        End Get
        Private Set(value As Boolean)
            ' Because an unchanged value exits here, setting True again keeps the original run
            ' start time.
            If _IsEvaluationLicense.Equals(value) Then Exit Property

            ' Starting an evaluation stamps the run start in UTC, and ending one clears it.
            ' EvaluationThisRunExpiryDateUtc counts from this stamp.
            If value Then
                _EvaluationThisRunStartedUtc = DateTime.UtcNow
            Else
                _EvaluationThisRunStartedUtc = Nothing
            End If
            _IsEvaluationLicense = value

            NotifyPropertyChanged("IsEvaluationLicense")
            NotifyPropertyChanged("EvaluationDaysDescription")
            NotifyPropertyChanged("EvaluationThisRunExpiryDateUtc")
            NotifyPropertyChanged("LicenseType")
        End Set
    End Property

    ''' <summary>
    ''' Builds a new monitor on every call, and the caller owns it. Returns Nothing when
    ''' construction throws, so callers must check for Nothing.
    ''' </summary>
    Friend Function GetEvaluationLicense(silentMode As Boolean) As RegistryEvaluationMonitor
        Dim evalLicense As RegistryEvaluationMonitor
        Try
            evalLicense = New RegistryEvaluationMonitor("Eval." & _ProductShortName, False, silentMode) ' Use "Eval.<ProductName>" instead of "Eval.Myriad" to allow evaluation of multiple WPF platform apps.  But, the way the design works only one WPF platform app at a time can run.
        Catch ex As Exception
            evalLicense = Nothing
        End Try
        Return evalLicense
    End Function

    ''' <summary>
    ''' Clears the evaluation's registry state once a real or site license takes over. It runs
    ''' silently and does nothing if no monitor can be created.
    ''' </summary>
    Private Sub ResetEvaluationLicense()
        Using EvalLicense = GetEvaluationLicense(True)
            If (EvalLicense IsNot Nothing) Then EvalLicense.Reset(True)
        End Using
    End Sub

    Public Event EvaluationLicenseRunExpired(sender As LicenseManager, e As EvaluationLicenseRunExpiredParams)


    Public ReadOnly Property EvaluationDaysDescription As String
        Get
            If Not IsEvaluationLicense Then Return Nothing
            Dim evalLicense = GetEvaluationLicense(True)
            If (evalLicense Is Nothing) Then
                'This is an error condition from the point of view of the user
                Return Nothing
            End If
            ' For example, DaysInUse 3 and ExtendedTrialDays 30 give "You are on day 3 of your 30
            ' day evaluation."
            Return String.Format("You are on day {0} of your {1} day evaluation.", evalLicense.DaysInUse, ExtendedTrialDays)
        End Get
    End Property

    Private _EvaluationThisRunStartedUtc As Date?
    Public ReadOnly Property EvaluationThisRunExpiryDateUtc As Date?
        Get
            If Not IsEvaluationLicense Then Return Nothing
            If Not _EvaluationThisRunStartedUtc.HasValue Then Return Nothing
            Dim evalLicense = GetEvaluationLicense(True)
            If (evalLicense Is Nothing) Then
                Return Nothing
            End If

            ' With 4 free days and DaysInUse 1, FreeRunDays is 3 and the run expires 3 days plus
            ' 30 minutes after it started. With DaysInUse 6 the result is -2, clamped to 0, so the
            ' run ends 30 minutes after it started.
            If EvaluationFreeRunDays IsNot Nothing Then
                'Do not start the countdown for the first few days

                Dim FreeRunDays As Integer?

                'Calculate the amount of days that we can run with no restrictions
                FreeRunDays = EvaluationFreeRunDays - evalLicense.DaysInUse
                If (FreeRunDays < 0) Then FreeRunDays = 0 'Reset to 0 if < 0

                Return _EvaluationThisRunStartedUtc.Value.AddDays(FreeRunDays.Value) + EvaluationLimitedRunDuration
            Else
                'Start countdown as soon as days in use is more than EvaluationFreeRunDays
                If evalLicense.DaysInUse > EvaluationFreeRunDays Then
                    Return _EvaluationThisRunStartedUtc.Value + EvaluationLimitedRunDuration
                Else
                    Return Nothing
                End If
            End If
        End Get
    End Property

    Private _HasAuthenticatedLicense As Boolean
    ''' <summary>
    ''' Also announces LicenseType, which depends on this flag.
    ''' </summary>
    Public Property HasAuthenticatedLicense As Boolean
        Get
            Return _HasAuthenticatedLicense
        End Get
        Private Set(value As Boolean)
            If (_HasAuthenticatedLicense.Equals(value)) Then Exit Property
            _HasAuthenticatedLicense = value
            NotifyPropertyChanged("HasAuthenticatedLicense")
            NotifyPropertyChanged("LicenseType")
        End Set
    End Property

    Private _LastAuthenticatedUtc As Date?
    Public Property LastAuthenticatedUtc As Date?
        Get
            Return _LastAuthenticatedUtc
        End Get
        Set(value As Date?)
            ' When the stored value is Nothing, assigning Nothing again still raises the
            ' notification.
            If (_LastAuthenticatedUtc.HasValue AndAlso _LastAuthenticatedUtc.Equals(value)) Then Exit Property
            _LastAuthenticatedUtc = value
            NotifyPropertyChanged("LastAuthenticatedUtc")
        End Set
    End Property

    Public Delegate Sub RequestFeaturesFunction(sender As Object, e As RequestFeaturesEventArgs)

    Private _RequestFeaturesDelegate As RequestFeaturesFunction
    Public Property RequestFeaturesDelegate As RequestFeaturesFunction
        Get
            Return _RequestFeaturesDelegate
        End Get
        Set(value As RequestFeaturesFunction)
            _RequestFeaturesDelegate = value
        End Set
    End Property

    Private _SiteLicenseServerIsEnabled As Boolean = False
    Public Property SiteLicenseServerIsEnabled As Boolean
        Get
            Return _SiteLicenseServerIsEnabled
        End Get
        Private Set(value As Boolean)
            If (_SiteLicenseServerIsEnabled.Equals(value)) Then Exit Property
            _SiteLicenseServerIsEnabled = value
            NotifyPropertyChanged("SiteLicenseServerIsEnabled")
        End Set
    End Property

    Private _SiteLicenseServerAddress As String
    Public Property SiteLicenseServerAddress As String
        Get
            Return _SiteLicenseServerAddress
        End Get
        Private Set(value As String)
            ' While the field is Nothing, any assignment, including Nothing, gets past this check
            ' and raises the notification.
            If (_SiteLicenseServerAddress IsNot Nothing AndAlso _SiteLicenseServerAddress.Equals(value)) Then Exit Property
            _SiteLicenseServerAddress = value
            NotifyPropertyChanged("SiteLicenseServerAddress")
        End Set
    End Property

    Private _IsSiteLicense As Boolean
    Public Property IsSiteLicense As Boolean
        Get
            Return _IsSiteLicense
        End Get
        Private Set(value As Boolean)
            If (_IsSiteLicense.Equals(value)) Then Exit Property
            _IsSiteLicense = value
            NotifyPropertyChanged("IsSiteLicense")
            NotifyPropertyChanged("LicenseType")
        End Set
    End Property

    Private _SiteLicenseFailReason As String
    Public Property SiteLicenseFailReason As String
        Get
            Return _SiteLicenseFailReason
        End Get
        Private Set(value As String)
            If (_SiteLicenseFailReason IsNot Nothing AndAlso _SiteLicenseFailReason.Equals(value)) Then Exit Property
            _SiteLicenseFailReason = value
            NotifyPropertyChanged("SiteLicenseFailReason")
        End Set
    End Property

    ''' <summary>
    ''' Created or loaded by GetValidLicenseAsync, refreshed by the timer, and released and set to
    ''' Nothing by ShutdownLicensingAsync.
    ''' </summary>
    Private WithEvents _SiteLicense As SiteLicense

    Private Function GetSiteLicenseCacheFilename() As String
        If (String.IsNullOrEmpty(_LicenseFile)) Then Return ""
        ' For example, a license file Licenses\X.lic gives a cache file Licenses\X-SiteLicense.lic
        ' in the same folder.
        Return IO.Path.Combine(IO.Path.GetDirectoryName(_LicenseFile), Path.GetFileNameWithoutExtension(_LicenseFile) & "-SiteLicense.lic")
    End Function

    ''' <summary>
    ''' IsSiteLicense always mirrors whether _SiteLicense is set. A present license is copied into
    ''' the data properties, ends any evaluation and is announced. Only the authentication data and
    ''' expiry are cached.
    ''' </summary>
    Private Sub SetSiteLicense(writeToCache As Boolean, silentMode As Boolean)
        Me.IsSiteLicense = (_SiteLicense IsNot Nothing)
        If (_SiteLicense Is Nothing) Then Exit Sub
        Me.AuthenticationData = _SiteLicense.AuthenticationData
        Me.ExpiryDateUtc = _SiteLicense.ExpiryDateUtc
        Me.LastAuthenticatedUtc = _SiteLicense.LastAuthenticationDate
        Me.IsEvaluationLicense = False
        ResetEvaluationLicense()
        RaiseEvent LicenseInstalled(Me, New AuthenticatedLicenseProvider.LicenseInstalledEventArgs(_SiteLicense))
        If (writeToCache) Then
            ' The key text includes the sanitised machine name. ReadSiteLicenseFromLocalFile
            ' builds the same text to decrypt the cache.
            Dim crypt As Simple3Des = New Simple3Des("BRLicensing" & SanitiseFilename(Environment.MachineName, "-"))
            ' The expiry element is left out when no expiry is known. The reader then falls back
            ' to DateTime.MinValue and leaves ExpiryDateUtc unset.
            Dim xd = New XElement(XName.Get("siteLicense", ""),
                                  ToXElementCData(Me.AuthenticationData, "authData"),
                                  If(Me.ExpiryDateUtc.HasValue, ToXElement(Me.ExpiryDateUtc.Value, "expiryDateUtc"), Nothing))
            Try
                Dim encr = crypt.EncryptData(xd.ToString)
                File.WriteAllText(GetSiteLicenseCacheFilename(), encr)
            Catch ex As Exception
                ' A failed cache write is only reported; the license stays active in memory.
                ReportError("writing the recieved site license to the file cache", ex, silentMode)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Restores a cached site license when no SiteLicense object exists yet. Any read, decrypt or
    ''' parse error returns False.
    ''' </summary>
    Private Function ReadSiteLicenseFromLocalFile(appProductId As Integer, appAssemblyName As String, silentMode As Boolean) As Boolean
        Dim crypt As Simple3Des = New Simple3Des("BRLicensing" & SanitiseFilename(Environment.MachineName, "-"))
        Try
            Dim encr As String = File.ReadAllText(GetSiteLicenseCacheFilename())
            Dim xd = XElement.Parse(crypt.DecryptData(encr))
            If (xd Is Nothing OrElse Not xd.HasElements) Then Return False
            Dim authData = ReadXmlValue(xd, "authData", "")
            If (authData > "") Then
                Dim sl = New SiteLicense(appProductId, appAssemblyName, _SiteLicenseServerAddress)
                With sl
                    .AuthenticationData = authData
                    Dim expiry = ReadXmlValue(xd, "expiryDateUtc", DateTime.MinValue)
                    If expiry > DateTime.MinValue Then .ExpiryDateUtc = expiry
                    ' An expired cache is rejected before _SiteLicense is assigned, so the caller
                    ' goes on to create a fresh SiteLicense.
                    If (.ExpiryDateUtc IsNot Nothing AndAlso DateTime.UtcNow >= .ExpiryDateUtc) Then Return False
                    _SiteLicense = sl
                    SetSiteLicense(False, silentMode)
                End With
            End If
            ' Success is judged by the manager's current AuthenticationData. If the cache held no
            ' authData, this can still be data from an earlier license.
            Return Me.AuthenticationData > ""
        Catch
            Return False
        End Try
    End Function

    Private _AuthenticationData As String
    Public Property AuthenticationData As String
        Get
            Return _AuthenticationData
        End Get
        Private Set(value As String)
            ' Parsing looks for psquid, licenseName and features elements. A missing element, or
            ' XML that fails to parse, leaves that property's previous value in place. Only a
            ' blank value clears all three.
            If (_AuthenticationData IsNot Nothing AndAlso _AuthenticationData.Equals(value)) Then Exit Property
            _AuthenticationData = value
            If Not String.IsNullOrWhiteSpace(_AuthenticationData) Then
                Try
                    Dim xd As XElement = XElement.Parse(_AuthenticationData)
                    Dim _value = xd?.Elements(XName.Get("psquid", "")).FirstOrDefault
                    If (_value IsNot Nothing) Then Me.PSQUID = _value.Value
                    _value = xd?.Elements(XName.Get("licenseName", "")).FirstOrDefault
                    If (_value IsNot Nothing) Then Me.LicenseName = _value.Value
                    _value = xd?.Elements(XName.Get("features", "")).FirstOrDefault
                    If (_value IsNot Nothing) Then Me.FeaturesCode = _value.Value
                Catch ex As Exception

                End Try
            Else
                Me.PSQUID = Nothing
                Me.LicenseName = Nothing
                Me.FeaturesCode = Nothing
            End If
            NotifyPropertyChanged("AuthenticationData")
        End Set
    End Property

    Private _FeaturesCode As String
    Public Property FeaturesCode As String
        Get
            Return _FeaturesCode
        End Get
        Private Set(value As String)
            If (_FeaturesCode IsNot Nothing AndAlso _FeaturesCode.Equals(value)) Then Exit Property
            _FeaturesCode = value
            NotifyPropertyChanged("FeaturesCode")
        End Set
    End Property

    Private _PSQUID As String
    Public Property PSQUID As String
        Get
            Return _PSQUID
        End Get
        Private Set(value As String)
            If (_PSQUID IsNot Nothing AndAlso _PSQUID.Equals(value)) Then Exit Property
            _PSQUID = value
            NotifyPropertyChanged("PSQUID")
        End Set
    End Property

    Private _LicenseName As String
    Public Property LicenseName As String
        Get
            Return _LicenseName
        End Get
        Private Set(value As String)
            If (_LicenseName IsNot Nothing AndAlso _LicenseName.Equals(value)) Then Exit Property
            _LicenseName = value
            NotifyPropertyChanged("LicenseName")
        End Set
    End Property

    Private _ExpiryDateUtc As Date?
    Public Property ExpiryDateUtc As Date?
        Get
            Return _ExpiryDateUtc
        End Get
        Private Set(value As Date?)
            ' Nullable Equals compares both presence and value, so assigning Nothing over Nothing
            ' raises nothing.
            If (_ExpiryDateUtc.Equals(value)) Then Exit Property
            _ExpiryDateUtc = value
            NotifyPropertyChanged("ExpiryDateUtc")
        End Set
    End Property

    ''' <summary>
    ''' Shared by every instance; LicManAuthenticatedProvider returns it as the application data, so
    ''' it must be set before the provider needs it.
    ''' </summary>
    Friend Shared LicenseApplicationData As String

    Friend Class LicManAuthenticatedProvider
        Inherits AuthenticatedLicenseProvider

        Public Sub New(parameters As AuthenticatedLicenseParameters,
                        licenseFile As String)
            MyBase.New(parameters, licenseFile)
        End Sub
        Public Sub New(xmlParameters As String,
            licenseFile As String)
            MyBase.New(xmlParameters, licenseFile)
        End Sub

        Public Overrides Function GetApplicationData() As String
            Return LicenseManager.LicenseApplicationData
        End Function
    End Class

    ''' <summary>
    ''' Returns True when a site, local or evaluation license lets the application run. It tries the
    ''' site license server first, then the local provider license, then the evaluation flow.
    ''' </summary>
    Friend Async Function GetValidLicenseAsync(appProductId As Integer, appAssemblyName As String, forceRenewal As Boolean, silentMode As Boolean) As Task(Of Boolean)
        If (SiteLicenseServerIsEnabled AndAlso SiteLicenseServerAddress > "") Then
            Try
                ' A cached license is preferred to a blank one, but GetLicenseAsync still contacts
                ' the server in both cases.
                If _SiteLicense Is Nothing Then ReadSiteLicenseFromLocalFile(appProductId, appAssemblyName, silentMode)
                If _SiteLicense Is Nothing Then _SiteLicense = New SiteLicense(appProductId, appAssemblyName, _SiteLicenseServerAddress)
                Dim gotLicense As Boolean = Await _SiteLicense.GetLicenseAsync
                ' Cleared after any request that completes and set to the exception message when
                ' the request throws, so it only describes the last attempt.
                SiteLicenseFailReason = ""
                If gotLicense Then
                    SetSiteLicense(True, silentMode)
                    Return True
                End If
            Catch ex As Exception
                SiteLicenseFailReason = ex.Message
            End Try
        End If
        ' Reached when site licensing is off, was refused, or threw.
        Me.IsSiteLicense = False
        If _AuthLicenseProvider Is Nothing Then Return False
        Dim license = _AuthLicenseProvider.GetLicense(True, True, Not silentMode)
        ' Forced renewal skips a license authenticated within the last 5 seconds. A renewal
        ' failure is reported and the previous license object is kept.
        If (forceRenewal AndAlso license IsNot Nothing AndAlso license.LastAuthenticationDate < DateTime.UtcNow.AddSeconds(-5)) Then
            Try
                license = _AuthLicenseProvider.AtomicReauthenticateAndInstallLicense(license, True)
            Catch ex As Exception
                ReportError("renewing the license against the Licensing Server", ex, silentMode)
            End Try
        End If
        ' The data is copied even when the license is not valid; IsValid decides below whether it
        ' is enough.
        HasAuthenticatedLicense = (license IsNot Nothing)
        If (license IsNot Nothing) Then
            AuthenticationData = license.AuthenticationData
            ExpiryDateUtc = license.ExpiryDateUtc
            LastAuthenticatedUtc = license.LastAuthenticationDate
        End If

        ' The loop only repeats after the user picks Activate and the licensing window returns no
        ' valid license. Silent mode never shows a dialog.
        Do While Not _AuthLicenseProvider.IsValid(license)
            Dim evaluationLicense As RegistryEvaluationMonitor = GetEvaluationLicense(silentMode)
            If (silentMode) Then
                ' Silent evaluation is allowed while DaysInUse is at most ExtendedTrialDays. With
                ' 30, day 30 passes and day 31 returns False.
                If evaluationLicense.DaysInUse > ExtendedTrialDays Then
                    IsEvaluationLicense = False
                    Return False
                End If
                IsEvaluationLicense = True
                Return True
            End If
            Dim dialogResult As EvaluationDialogResult = New EvaluationDialog(evaluationLicense, CType(_AuthLicenseProvider.Parameters, EncryptedLicenseParameters).ProductName) With {
                .TrialDays = CInt(TrialDays),
                .ExtendedTrialDays = CInt(ExtendedTrialDays),
                .EvaluationNotes = "Myriad will run with no restrictions for the first 4 days, and will then run for up to 30 minutes at a time for the remainder of your Evaluation"
            }.ShowDialog()
            Select Case dialogResult
                Case EvaluationDialogResult.UseEvaluation
                    IsEvaluationLicense = True
                    Return True
                Case EvaluationDialogResult.Quit
                    IsEvaluationLicense = False
                    Return False
                Case EvaluationDialogResult.Activate
                    IsEvaluationLicense = False
                    license = ShowLicensingWindow()
            End Select
        Loop

        If _AuthLicenseProvider.IsValid(license) Then
            IsEvaluationLicense = False
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stops background reauthentication, then releases the site license and waits 250 ms.
    ''' _SiteLicense is cleared and site status dropped even if the release throws.
    ''' </summary>
    Friend Async Function ShutdownLicensingAsync() As Task
        If _AuthLicenseProvider IsNot Nothing Then
            Try
                _AuthLicenseProvider.StopBackgroundReauthentication()
            Catch ex As Exception
            End Try
        End If
        If _SiteLicense IsNot Nothing Then
            Try
                Await _SiteLicense.ReleaseLicenseAsync()
                Await Task.Delay(250)
            Catch ex As Exception
            Finally
                _SiteLicense = Nothing
                Me.IsSiteLicense = False
            End Try
        End If
    End Function

    Private disposedValue As Boolean ' To detect redundant calls

End Class
End Namespace
