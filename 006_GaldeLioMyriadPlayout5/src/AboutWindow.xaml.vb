''' <summary>
''' The Help menu's About: the program's title and version. OK closes it.
''' </summary>
Public Class AboutWindow

    Public Sub New()
        InitializeComponent()
        TitleTextBlock.Text = GetApplicationTitle()
        VersionTextBlock.Text = $"Version {My.Application.Info.Version}"
    End Sub

End Class
