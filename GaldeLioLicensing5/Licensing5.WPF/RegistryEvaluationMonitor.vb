Imports System.Globalization
Imports Microsoft.Win32

''' <summary>
''' The days of an evaluation, kept in the registry under HKLM (or, perUser, HKCU)
''' SOFTWARE\GaldeLio\Licensing\Evaluations\&lt;name&gt;: FirstUseUtc, written at the first use,
''' and LastUseUtc, the latest time the evaluation was seen, so that a clock set back gives no
''' days back. A value that can't be read counts as a first use long past.
''' </summary>
Public Class RegistryEvaluationMonitor
    Implements IDisposable

    Public Const EVALUATIONS_REGISTRY_KEY As String = AuthenticatedLicenseProvider.LICENSING_REGISTRY_KEY & "\Evaluations"

    Private ReadOnly _Key As RegistryKey
    Private ReadOnly _FirstUseUtc As Date
    Private ReadOnly _LastUseUtc As Date

    ''' <summary>
    ''' Opens the evaluation, starting it if this is its first use. Throws when the registry
    ''' can't be written; the error is reported first (to the user too unless silentMode).
    ''' </summary>
    Public Sub New(evaluationName As String, perUser As Boolean, silentMode As Boolean)
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(If(perUser, RegistryHive.CurrentUser, RegistryHive.LocalMachine), RegistryView.Default)
                _Key = baseKey.CreateSubKey(EVALUATIONS_REGISTRY_KEY & "\" & evaluationName)
            End Using
            Dim nowUtc As Date = Date.UtcNow
            If _Key.GetValue("FirstUseUtc") Is Nothing Then WriteUtc("FirstUseUtc", nowUtc)
            _FirstUseUtc = ReadUtc("FirstUseUtc")
            _LastUseUtc = {ReadUtc("LastUseUtc"), _FirstUseUtc, nowUtc}.Max
            WriteUtc("LastUseUtc", _LastUseUtc)
        Catch ex As Exception
            ReportError($"opening the evaluation '{evaluationName}' in the registry", ex, silentMode)
            _Key?.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The day of the evaluation: 1 on the day of the first use (whole days of 24 hours since).
    ''' </summary>
    Public ReadOnly Property DaysInUse As Integer
        Get
            Dim latestUtc As Date = If(Date.UtcNow > _LastUseUtc, Date.UtcNow, _LastUseUtc)
            Return CInt(Math.Floor((latestUtc - _FirstUseUtc).TotalDays)) + 1
        End Get
    End Property

    ''' <summary>
    ''' A licence took the evaluation's place: that is noted (LicensedUtc). The days are kept, so
    ''' a later evaluation goes on from the first use; nothing is given back.
    ''' </summary>
    Public Sub Reset(silentMode As Boolean)
        Try
            WriteUtc("LicensedUtc", Date.UtcNow)
        Catch ex As Exception
            ReportError("noting the end of the evaluation in the registry", ex, silentMode)
        End Try
    End Sub

    Private Function ReadUtc(name As String) As Date
        Dim value As Date
        If Date.TryParse(TryCast(_Key.GetValue(name), String), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, value) Then Return value
        Return Date.MinValue
    End Function

    Private Sub WriteUtc(name As String, value As Date)
        _Key.SetValue(name, value.ToString("o", CultureInfo.InvariantCulture), RegistryValueKind.String)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Key?.Dispose()
    End Sub

End Class
