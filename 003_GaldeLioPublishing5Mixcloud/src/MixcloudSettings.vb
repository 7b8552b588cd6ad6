''' <summary>
''' The Mixcloud publisher's settings: the access token of the signed-in account, and where
''' Mixcloud's API and web site are. The host keeps them as JSON.
''' </summary>
Public Class MixcloudSettings
    Inherits PublishSettingsBase

    Private _AccessToken As String = ""

    ''' <summary>
    ''' The OAuth access token; "" when no account is signed in. A change sets IsEdited.
    ''' </summary>
    Public Property AccessToken As String
        Get
            Return _AccessToken
        End Get
        Set(value As String)
            If value = _AccessToken Then Exit Property
            _AccessToken = value
            IsEdited = True
        End Set
    End Property

    ''' <summary>
    ''' The address of Mixcloud's API (the account and upload requests), without a trailing slash.
    ''' </summary>
    Public Property ApiUrl As String = "https://api.mixcloud.com"

    ''' <summary>
    ''' The address of Mixcloud's web site (the OAuth sign-in), without a trailing slash.
    ''' </summary>
    Public Property WebUrl As String = "https://www.mixcloud.com"

End Class
