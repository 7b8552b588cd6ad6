Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The licence servers' protocol, the same for the authentication server and the site licence
''' server: an HTTP POST of a LicenseRequest XML document, answered (HTTP 200) by a LicenseResponse.
''' <code>
''' &lt;LicenseRequest service="Authentication" action="Activate|Reauthenticate"&gt;
'''   &lt;ProductName/&gt; &lt;LicenseKey/&gt; &lt;MachineName/&gt; &lt;ApplicationData/&gt;
''' &lt;LicenseRequest service="SiteLicense" action="Get|Refresh|Release"&gt;
'''   &lt;AppProductId/&gt; &lt;AppAssemblyName/&gt; &lt;MachineName/&gt; &lt;AuthenticationData/&gt;
''' &lt;LicenseResponse result="Granted|Refused|Released"&gt; &lt;Message/&gt;
'''   and, when Granted: &lt;AuthenticationData/&gt; &lt;ExpiryDateUtc/&gt; &lt;AuthenticatedUtc/&gt;
'''   &lt;SuggestedRenewalDateUtc/&gt; (site licences) &lt;Signature/&gt;
''' </code>
''' A grant counts only when its signature verifies (see AuthenticatedLicense.GetSignedText).
''' </summary>
Friend Module LicenseServerClient

    Friend Const RESULT_GRANTED As String = "Granted"

    Private ReadOnly _Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}

    Friend Function NewRequest(service As String, action As String, ParamArray fields() As XElement) As XElement
        Return New XElement("LicenseRequest", New XAttribute("service", service), New XAttribute("action", action), fields)
    End Function

    ''' <summary>
    ''' Posts the request and returns the server's LicenseResponse. Throws when the server can't
    ''' be reached or does not answer with a LicenseResponse.
    ''' </summary>
    Friend Async Function PostAsync(url As String, request As XElement) As Task(Of XElement)
        Dim what As String = $"{request.Attribute("service")?.Value} {request.Attribute("action")?.Value}"
        Append($"Licensing: {what} request to {url}", DebugMode.Normal)
        Using content As New StringContent(request.ToString(SaveOptions.DisableFormatting), Encoding.UTF8, "application/xml")
            Using response As HttpResponseMessage = Await _Http.PostAsync(url, content).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()
                Dim answer As XElement = XElement.Parse(Await response.Content.ReadAsStringAsync().ConfigureAwait(False))
                If answer.Name <> "LicenseResponse" Then Throw New InvalidDataException($"The licence server at {url} did not answer with a licence response.")
                Append($"Licensing: {what} answered {GetResult(answer)} {GetMessage(answer)}", DebugMode.Normal)
                Return answer
            End Using
        End Using
    End Function

    ''' <summary>
    ''' As PostAsync, for the callers that wait: the awaits above don't come back to the caller's
    ''' thread, so a window's thread can wait here.
    ''' </summary>
    Friend Function Post(url As String, request As XElement) As XElement
        Return PostAsync(url, request).GetAwaiter().GetResult()
    End Function

    Friend Function GetResult(answer As XElement) As String
        Return If(answer.Attribute("result")?.Value, "")
    End Function

    Friend Function GetMessage(answer As XElement) As String
        Return ReadXmlValue(answer, "Message", "")
    End Function

    ''' <summary>
    ''' True only when the signature (Base64) is an RSA SHA-256 signature of the text under the
    ''' key given as an &lt;RSAKeyValue&gt; document. A key or signature that can't be read
    ''' verifies nothing.
    ''' </summary>
    Friend Function VerifySignature(signedText As String, signature As String, rsaKeyValue As String) As Boolean
        If String.IsNullOrEmpty(signature) OrElse String.IsNullOrEmpty(rsaKeyValue) Then Return False
        Try
            Using rsa As New RSACryptoServiceProvider
                rsa.FromXmlString(rsaKeyValue)
                Return rsa.VerifyData(Encoding.UTF8.GetBytes(signedText), "SHA256", Convert.FromBase64String(signature))
            End Using
        Catch ex As Exception
            Append($"Licensing: the signature can't be checked: {ex.Message}", DebugMode.Normal)
            Return False
        End Try
    End Function

End Module
