''' <summary>
''' The audio player's types that travel with its callers: position notifications and errors.
''' </summary>
Public Class AudioPlayer

    ''' <summary>
    ''' Asks the player to say when its played position reaches Position. The notification is
    ''' given once and carries NotifyReference and UserData back.
    ''' </summary>
    <DataContract>
    Public Class PositionNotification

        <DataMember> Public Property Position As TimeSpan

        <DataMember> Public Property NotifyReference As Long

        <DataMember> Public Property UserData As Long

    End Class

    ''' <summary>
    ''' An error the player met while it was opening or playing its audio.
    ''' </summary>
    Public Class PlayerErrorEventArgs
        Inherits EventArgs

        Public ReadOnly Property Description As String

        Public ReadOnly Property ErrorCode As Integer

        Public Sub New(description As String, errorCode As Integer)
            Me.Description = description
            Me.ErrorCode = errorCode
        End Sub

    End Class

End Class
