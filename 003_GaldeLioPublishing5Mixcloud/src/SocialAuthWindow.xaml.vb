''' <summary>
''' The sign-in window: a browser that shows the service's sign-in page and tells, through
''' Navigating, every address it goes to, so that the caller can pick the code out of the
''' redirect and close the window with a DialogResult.
''' </summary>
Public Class SocialAuthWindow

    Private _ViewModel As SocialAuthWindowViewModel

    Public Event Navigating(sender As Object, e As CefSharp.FrameLoadStartEventArgs)

    Public Property ViewModel As SocialAuthWindowViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As SocialAuthWindowViewModel)
            _ViewModel = value
            Me.DataContext = value
        End Set
    End Property

    Public Sub Navigate(uri As Uri)
        Browser.Address = uri.AbsoluteUri
    End Sub

    Private Sub Browser_FrameLoadStart(sender As Object, e As CefSharp.FrameLoadStartEventArgs)
        If Me.ViewModel IsNot Nothing Then Me.ViewModel.Auth.Url = e.Url
        RaiseEvent Navigating(Me, e)
    End Sub

End Class
