''' <summary>
''' The media engine's players in short: each one's number, time left and progress.
''' </summary>
Public Class MiniMediaPlayersView

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Mini Media Players"
        End Get
    End Property

End Class
