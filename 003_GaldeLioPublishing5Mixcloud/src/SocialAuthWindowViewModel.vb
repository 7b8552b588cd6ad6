''' <summary>
''' What the sign-in window shows: the sign-in under way.
''' </summary>
Public Class SocialAuthWindowViewModel

    Public Sub New(auth As SocialAuth)
        Me.Auth = auth
    End Sub

    Public ReadOnly Property Auth As SocialAuth

End Class
