''' <summary>
''' The audio player's types that travel with its callers: position notifications and errors.
''' </summary>
Public Class AudioPlayer

    ''' <summary>
    ''' The versions of the SMX audio library a player can run on.
    ''' </summary>
    Public Enum SmxVersionEnum
        V4 = 4
        V5 = 5
    End Enum

    ''' <summary>
    ''' The SMX version the players run on: V5 (GaldeLio.Smx5).
    ''' </summary>
    Public Shared ReadOnly Property SMXVersion As SmxVersionEnum = SmxVersionEnum.V5

    ''' <summary>
    ''' A player's played position within its audio, Duration long.
    ''' </summary>
    Public Class PositionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Position As TimeSpan

        Public ReadOnly Property Duration As TimeSpan

        Public Sub New(position As TimeSpan, duration As TimeSpan)
            Me.Position = position
            Me.Duration = duration
        End Sub

    End Class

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
