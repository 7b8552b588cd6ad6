''' <summary>
''' Shows a page of HTML, or plain text as it is, under the title of its file.
''' </summary>
Partial Public Class SimpleHtmlWindow

    Public Property FileTitle As String
        Get
            Return FileTitleText.Text
        End Get
        Set(value As String)
            FileTitleText.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the text: as a page when it starts with a tag, otherwise as it is.
    ''' </summary>
    Public Sub SetText(text As String)
        text = If(text, "")
        Browser.NavigateToString(If(text.TrimStart().StartsWith("<"), text, $"<pre>{Net.WebUtility.HtmlEncode(text)}</pre>"))
    End Sub

    ''' <summary>
    ''' Shows the file, with its name as the file title.
    ''' </summary>
    Public Sub LoadFromFile(fileName As String)
        SetText(IO.File.ReadAllText(fileName))
        FileTitle = IO.Path.GetFileNameWithoutExtension(fileName)
    End Sub

End Class
