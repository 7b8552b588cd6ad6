Imports System.Windows

''' <summary>
''' Edits the user's preferences: on OK they become the user's and are saved in the user's
''' folder; Cancel leaves them as they were.
''' </summary>
Partial Public Class CurrentUserPreferencesWindow

    Private ReadOnly _User As MyriadUser
    Private ReadOnly _Preferences As Preferences

    ''' <summary>
    ''' The preferences are the user's own, not the database's, which the window doesn't read.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, user As MyriadUser)
        InitializeComponent()
        _User = user
        Dim serializer As New DataContractSerializer(GetType(Preferences))
        Using buffer As New IO.MemoryStream
            serializer.WriteObject(buffer, user.Preferences)
            buffer.Position = 0
            _Preferences = DirectCast(serializer.ReadObject(buffer), Preferences)
        End Using
        _Preferences.BaseDirectory = user.Preferences.BaseDirectory
        DataContext = _Preferences
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _User.Preferences = _Preferences
        _Preferences.SavePreferences(False)
        DialogResult = True
    End Sub

End Class
