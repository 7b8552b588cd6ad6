Imports System.Windows

''' <summary>
''' Lets the user choose one of the server's databases of a type and, when editing is allowed,
''' create a new one.
''' </summary>
Partial Public Class SelectDatabaseWindow

    Public Class SelectDatabaseWindowParams
        ''' <summary>
        ''' The database chosen at the start.
        ''' </summary>
        Public Property SelectedDatabase As String = ""
        ''' <summary>
        ''' The user may create a database.
        ''' </summary>
        Public Property AllowEditing As Boolean
    End Class

    Private ReadOnly _ConnectionString As String
    Private ReadOnly _DatabaseType As DatabaseDescription.DatabaseTypeEnum

    Private Sub New(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, params As SelectDatabaseWindowParams)
        InitializeComponent()
        _ConnectionString = connectionString
        _DatabaseType = databaseType
        NewDatabasePanel.Visibility = If(params.AllowEditing, Visibility.Visible, Visibility.Collapsed)
        ReadDatabases(params.SelectedDatabase)
    End Sub

    Private Sub ReadDatabases(selectedDatabase As String)
        DatabasesListBox.ItemsSource = Databases.ReadAllDatabaseDescriptions(_ConnectionString, _DatabaseType, 0, False)
        DatabasesListBox.SelectedItem = DatabasesListBox.Items.Cast(Of DatabaseDescription).FirstOrDefault(Function(d) String.Equals(d.DBName, selectedDatabase, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' The name of the database chosen, or "" when the user cancels.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, title As String, params As SelectDatabaseWindowParams) As String
        Dim selectWindow As New SelectDatabaseWindow(connectionString, databaseType, If(params, New SelectDatabaseWindowParams)) With {.Owner = owner, .Title = title}
        If Not selectWindow.ShowDialog() Then Return ""
        Return DirectCast(selectWindow.DatabasesListBox.SelectedItem, DatabaseDescription).DBName
    End Function

    Private Sub CreateButton_Click(sender As Object, e As RoutedEventArgs) Handles CreateButton.Click
        Dim name As String = NewDatabaseTextBox.Text.Trim()
        If name = "" OrElse Not Databases.CreateDatabase(_ConnectionString, name, _DatabaseType, False) Then Return
        NewDatabaseTextBox.Clear()
        ReadDatabases(name)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If DatabasesListBox.SelectedItem IsNot Nothing Then DialogResult = True
    End Sub

End Class
