''' <summary>
''' A licence lent by a site licence server (a server on the site's network that holds the site's
''' licences): asked for at start, refreshed before it expires and given back at the end. The
''' server is "host" or "host:port" (DEFAULT_PORT when none); requests go to
''' http://host:port/SiteLicense in the protocol of LicenseServerClient.
''' </summary>
Public Class SiteLicense
    Inherits AuthenticatedLicense

    Public Const DEFAULT_PORT As Integer = 8095

    ''' <summary>
    ''' The public key that the grants of site licence servers are signed with. A placeholder
    ''' here, as the keys of the application's licence parameters are, so no grant verifies.
    ''' </summary>
    Private Const SITE_LICENSE_RSA_KEY_VALUE As String = "<RSAKeyValue><Modulus>YOUR_SITE_LICENSE_RSA_MODULUS</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Private ReadOnly _AppProductId As Integer
    Private ReadOnly _AppAssemblyName As String
    Private ReadOnly _ServerAddress As String

    Public Sub New(appProductId As Integer, appAssemblyName As String, serverAddress As String)
        _AppProductId = appProductId
        _AppAssemblyName = appAssemblyName
        _ServerAddress = If(serverAddress, "").Trim
    End Sub

    Public ReadOnly Property AppProductId As Integer
        Get
            Return _AppProductId
        End Get
    End Property

    Public ReadOnly Property AppAssemblyName As String
        Get
            Return _AppAssemblyName
        End Get
    End Property

    ''' <summary>
    ''' When the licence should be refreshed, before it expires; the server suggests it.
    ''' </summary>
    Public Property SuggestedRenewalDateUtc As Date?

    ''' <summary>
    ''' When RefreshLicenseAsync last asked the server (UTC).
    ''' </summary>
    Public Property LastRefreshAttemptUtc As Date

    Private ReadOnly Property ServerUrl As String
        Get
            Dim address As String = _ServerAddress
            If Not address.Contains(":") Then address &= ":" & DEFAULT_PORT
            Return $"http://{address}/SiteLicense"
        End Get
    End Property

    ''' <summary>
    ''' Asks the server for a licence. True when it lends one; False when it refuses. Throws when
    ''' the server can't be reached, or when its grant does not verify.
    ''' </summary>
    Public Function GetLicenseAsync() As Task(Of Boolean)
        Return RequestAsync("Get")
    End Function

    ''' <summary>
    ''' Asks the server to extend the licence held. False when it refuses: the licence is gone.
    ''' </summary>
    Public Function RefreshLicenseAsync() As Task(Of Boolean)
        LastRefreshAttemptUtc = Date.UtcNow
        Return RequestAsync("Refresh")
    End Function

    ''' <summary>
    ''' Gives the licence held back to the server; nothing is asked when none is held.
    ''' </summary>
    Public Async Function ReleaseLicenseAsync() As Task
        If String.IsNullOrEmpty(AuthenticationData) Then Exit Function
        Await LicenseServerClient.PostAsync(ServerUrl, NewRequest("Release")).ConfigureAwait(False)
        Clear()
    End Function

    Private Async Function RequestAsync(action As String) As Task(Of Boolean)
        Dim answer As XElement = Await LicenseServerClient.PostAsync(ServerUrl, NewRequest(action)).ConfigureAwait(False)
        If LicenseServerClient.GetResult(answer) <> LicenseServerClient.RESULT_GRANTED Then
            Clear()
            Return False
        End If
        ReadGrant(answer)
        SuggestedRenewalDateUtc = ReadUtc(answer, "SuggestedRenewalDateUtc")
        If Not LicenseServerClient.VerifySignature(GetSignedText(), Signature, SITE_LICENSE_RSA_KEY_VALUE) Then
            Clear()
            Throw New IO.InvalidDataException($"The site licence server at {_ServerAddress} granted a licence whose signature does not verify.")
        End If
        Status = AuthenticatedLicenseStatus.ValidLicense
        Return True
    End Function

    Private Function NewRequest(action As String) As XElement
        Return LicenseServerClient.NewRequest("SiteLicense", action,
                                              New XElement("AppProductId", _AppProductId),
                                              New XElement("AppAssemblyName", _AppAssemblyName),
                                              New XElement("MachineName", Environment.MachineName),
                                              New XElement("AuthenticationData", If(AuthenticationData, "")))
    End Function

    Private Sub Clear()
        AuthenticationData = Nothing
        ExpiryDateUtc = Nothing
        SuggestedRenewalDateUtc = Nothing
        Signature = Nothing
        Status = AuthenticatedLicenseStatus.InvalidLicense
    End Sub

End Class
