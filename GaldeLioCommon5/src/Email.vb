Namespace Email

    ''' <summary>
    ''' The SMTP server that notification e-mails are sent through.
    ''' </summary>
    Public Class EmailServerDetails

        Public Property Host As String = ""
        Public Property Port As Integer = 25
        Public Property UseSsl As Boolean
        Public Property UserName As String = ""
        Public Property Password As String = ""

        Public Function GetXml() As XElement
            Return <emailServerDetails>
                       <%= XmlFn.ToXElement(Me.Host, "host") %>
                       <%= XmlFn.ToXElement(Me.Port, "port") %>
                       <%= XmlFn.ToXElement(Me.UseSsl, "useSsl") %>
                       <%= XmlFn.ToXElement(Me.UserName, "userName") %>
                       <%= XmlFn.ToXElement(Me.Password, "password") %>
                   </emailServerDetails>
        End Function

        ''' <summary>
        ''' Returns False and keeps the current values when the element is missing.
        ''' </summary>
        Public Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then Return False
            Dim defaults As New EmailServerDetails
            Me.Host = XmlFn.ReadXmlValue(x, "host", defaults.Host)
            Me.Port = XmlFn.ReadXmlValue(x, "port", defaults.Port)
            Me.UseSsl = XmlFn.ReadXmlValue(x, "useSsl", defaults.UseSsl)
            Me.UserName = XmlFn.ReadXmlValue(x, "userName", defaults.UserName)
            Me.Password = XmlFn.ReadXmlValue(x, "password", defaults.Password)
            Return True
        End Function

    End Class

    ''' <summary>
    ''' One e-mail address with the name shown for it.
    ''' </summary>
    Public Class EmailAddress

        Public Property DisplayName As String = ""
        Public Property Address As String = ""

        Public Function GetXml() As XElement
            Return <emailAddress>
                       <%= XmlFn.ToXElement(Me.DisplayName, "displayName") %>
                       <%= XmlFn.ToXElement(Me.Address, "address") %>
                   </emailAddress>
        End Function

        Public Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then Return False
            Me.DisplayName = XmlFn.ReadXmlValue(x, "displayName", "")
            Me.Address = XmlFn.ReadXmlValue(x, "address", "")
            Return True
        End Function

    End Class

    ''' <summary>
    ''' A list of e-mail addresses, such as the recipients of a notification.
    ''' </summary>
    Public Class EmailAddresses
        Inherits List(Of EmailAddress)

        Public Function GetXml() As XElement
            Return <emailAddresses><%= Me.Select(Function(a) a.GetXml()) %></emailAddresses>
        End Function

        ''' <summary>
        ''' Replaces the list with the addresses in the element.
        ''' </summary>
        Public Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then Return False
            Me.Clear()
            For Each xAddress In x.Elements("emailAddress")
                Dim address As New EmailAddress
                address.SetXml(xAddress)
                Me.Add(address)
            Next
            Return True
        End Function

    End Class

End Namespace
