Imports System.Globalization

''' <summary>
''' What a licence was found to be when it was last checked against the licence parameters.
''' </summary>
Public Enum AuthenticatedLicenseStatus
    ''' <summary>
    ''' Not checked yet.
    ''' </summary>
    Unknown = 0
    ''' <summary>
    ''' The licence server's signature verifies and the licence has not expired.
    ''' </summary>
    ValidLicense = 1
    ''' <summary>
    ''' The signature is missing or does not verify against the key the licence is checked with.
    ''' </summary>
    InvalidLicense = 2
    ''' <summary>
    ''' The signature verifies but the expiry date has passed.
    ''' </summary>
    ExpiredLicense = 3
End Enum

''' <summary>
''' A licence as the licence server granted it: the licence key, the authentication data (XML with
''' the licence's psquid, licenseName and features), its dates, and the server's signature over
''' them and this machine's name. A licence is only valid when that signature verifies against
''' the server's public key, so a licence can't be written by hand or moved to another machine.
''' </summary>
Public Class AuthenticatedLicense

    Public Property LicenseKey As String = ""

    Public Property AuthenticationData As String

    Public Property ExpiryDateUtc As Date?

    Private _LastAuthenticationDate As Date
    ''' <summary>
    ''' When the licence server last vouched for the licence (UTC).
    ''' </summary>
    Public Property LastAuthenticationDate As Date
        Get
            Return _LastAuthenticationDate
        End Get
        Friend Set(value As Date)
            _LastAuthenticationDate = value
        End Set
    End Property

    Private _Signature As String
    ''' <summary>
    ''' The licence server's RSA (SHA-256) signature, in Base64, over GetSignedText.
    ''' </summary>
    Public Property Signature As String
        Get
            Return _Signature
        End Get
        Friend Set(value As String)
            _Signature = value
        End Set
    End Property

    Private _Status As AuthenticatedLicenseStatus
    ''' <summary>
    ''' Set by the licence's provider when it checks the licence; IsValid checks it again.
    ''' </summary>
    Public Property Status As AuthenticatedLicenseStatus
        Get
            Return _Status
        End Get
        Friend Set(value As AuthenticatedLicenseStatus)
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' The text the licence server signs: one line each for the key, the authentication data,
    ''' the dates (round-trip format, empty for none) and this machine's name.
    ''' </summary>
    Friend Function GetSignedText() As String
        Return String.Join(vbLf, LicenseKey, If(AuthenticationData, ""), If(ExpiryDateUtc.HasValue, ExpiryDateUtc.Value.ToString("o", CultureInfo.InvariantCulture), ""),
                           LastAuthenticationDate.ToString("o", CultureInfo.InvariantCulture), Environment.MachineName)
    End Function

    ''' <summary>
    ''' Takes what a licence server's "Granted" answer holds. The caller checks the signature.
    ''' </summary>
    Friend Sub ReadGrant(answer As XElement)
        AuthenticationData = ReadXmlValue(answer, "AuthenticationData", "")
        ExpiryDateUtc = ReadUtc(answer, "ExpiryDateUtc")
        LastAuthenticationDate = If(ReadUtc(answer, "AuthenticatedUtc"), Date.MinValue)
        Signature = ReadXmlValue(answer, "Signature", "")
    End Sub

    Friend Shared Function ReadUtc(parent As XElement, name As String) As Date?
        Dim text As String = ReadXmlValue(parent, name, "")
        If text = "" Then Return Nothing
        Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
    End Function

    ''' <summary>
    ''' The licence file's form: &lt;AuthenticatedLicense&gt; with one element per property.
    ''' </summary>
    Friend Function ToXml() As XElement
        Return New XElement("AuthenticatedLicense",
                            New XElement("LicenseKey", LicenseKey),
                            ToXElementCData(AuthenticationData, "AuthenticationData"),
                            New XElement("ExpiryDateUtc", If(ExpiryDateUtc.HasValue, ExpiryDateUtc.Value.ToString("o", CultureInfo.InvariantCulture), "")),
                            New XElement("AuthenticatedUtc", LastAuthenticationDate.ToString("o", CultureInfo.InvariantCulture)),
                            New XElement("Signature", If(Signature, "")))
    End Function

    ''' <summary>
    ''' A licence from its file's form, unchecked (Status Unknown).
    ''' </summary>
    Friend Shared Function FromXml(element As XElement) As AuthenticatedLicense
        Dim license As New AuthenticatedLicense With {.LicenseKey = ReadXmlValue(element, "LicenseKey", "")}
        license.ReadGrant(element)
        Return license
    End Function

End Class
