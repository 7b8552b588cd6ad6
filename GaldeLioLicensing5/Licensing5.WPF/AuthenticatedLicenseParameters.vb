''' <summary>
''' What the application's licences are checked with: the product's name. Its keys and
''' signatures stay in the parameters' XML as they are; they are not read here.
''' </summary>
Public Class EncryptedLicenseParameters

    Private _ProductName As String
    Public ReadOnly Property ProductName As String
        Get
            Return _ProductName
        End Get
    End Property

    Protected Sub New(productName As String)
        _ProductName = productName
    End Sub

End Class

''' <summary>
''' The application's licence parameters, read from their XML (the application's LICENSE_PARAMETERS):
''' &lt;AuthenticatedLicenseParameters&gt; with &lt;EncryptedLicenseParameters&gt;&lt;ProductName&gt;,
''' &lt;DisableExpiredLicenses&gt;, &lt;AuthenticationServerURL&gt; and &lt;ServerRSAKeyValue&gt;
''' (&lt;Modulus&gt;, &lt;Exponent&gt;), the public key that licences granted by the server verify
''' against.
''' </summary>
Public Class AuthenticatedLicenseParameters
    Inherits EncryptedLicenseParameters

    Private ReadOnly _AuthenticationServerURL As String
    Private ReadOnly _ServerRSAKeyValue As String
    Private ReadOnly _DisableExpiredLicenses As Boolean

    Private Sub New(productName As String, authenticationServerURL As String, serverRSAKeyValue As String, disableExpiredLicenses As Boolean)
        MyBase.New(productName)
        _AuthenticationServerURL = authenticationServerURL
        _ServerRSAKeyValue = serverRSAKeyValue
        _DisableExpiredLicenses = disableExpiredLicenses
    End Sub

    Public ReadOnly Property AuthenticationServerURL As String
        Get
            Return _AuthenticationServerURL
        End Get
    End Property

    ''' <summary>
    ''' The server's key as an &lt;RSAKeyValue&gt; document.
    ''' </summary>
    Public ReadOnly Property ServerRSAKeyValue As String
        Get
            Return _ServerRSAKeyValue
        End Get
    End Property

    ''' <summary>
    ''' An expired licence is not valid.
    ''' </summary>
    Public ReadOnly Property DisableExpiredLicenses As Boolean
        Get
            Return _DisableExpiredLicenses
        End Get
    End Property

    Public Shared Function FromXml(xmlParameters As String) As AuthenticatedLicenseParameters
        Dim root As XElement = XElement.Parse(xmlParameters)
        Dim serverKey As XElement = root.Element("ServerRSAKeyValue")
        ' Written "True" or "False"; anything else leaves expired licences disabled.
        Dim disableExpired As Boolean = True
        If Not Boolean.TryParse(root.Element("DisableExpiredLicenses")?.Value, disableExpired) Then disableExpired = True
        Return New AuthenticatedLicenseParameters(ReadXmlValue(root.Element("EncryptedLicenseParameters"), "ProductName", ""),
                                                  ReadXmlValue(root, "AuthenticationServerURL", ""),
                                                  If(serverKey Is Nothing, "", New XElement("RSAKeyValue", serverKey.Elements()).ToString(SaveOptions.DisableFormatting)),
                                                  disableExpired)
    End Function

End Class
