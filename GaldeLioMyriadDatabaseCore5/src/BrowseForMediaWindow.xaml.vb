Imports System.Windows

''' <summary>
''' Picks a media item from the database's media ([Media]) by its id or title: the text typed
''' keeps the items whose id starts with it or whose title holds it. ShowDialog is True when the
''' user clicks OK (or double-clicks an item) with an item selected.
''' </summary>
Partial Public Class BrowseForMediaWindow

    ''' <summary>
    ''' An item as the list shows it.
    ''' </summary>
    Public Class MediaRow
        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
    End Class

    Private ReadOnly _Rows As New List(Of MediaRow)

    ''' <summary>
    ''' The list starts at the item startMediaId, when there is one.
    ''' </summary>
    Public Sub New(database As MyriadDatabaseBase, startMediaId As Integer)
        InitializeComponent()
        Using connection As SqlConnection = database.GetNewDbConnection(),
              command As New SqlCommand("SELECT [MediaId], [ItemTitle] FROM [Media] ORDER BY [MediaId]", connection),
              reader As SqlDataReader = command.ExecuteReader()
            While reader.Read()
                _Rows.Add(New MediaRow With {.MediaId = reader.GetInt32(0), .ItemTitle = reader.GetString(1)})
            End While
        End Using
        ItemsGrid.ItemsSource = _Rows
        ItemsGrid.SelectedItem = _Rows.FirstOrDefault(Function(r) r.MediaId = startMediaId)
        If ItemsGrid.SelectedItem IsNot Nothing Then ItemsGrid.ScrollIntoView(ItemsGrid.SelectedItem)
        FilterTextBox.Focus()
    End Sub

    ''' <summary>
    ''' The id of the item picked; 0 for none.
    ''' </summary>
    Public ReadOnly Property SelectedMediaId As Integer
        Get
            Dim row = TryCast(ItemsGrid.SelectedItem, MediaRow)
            Return If(row Is Nothing, 0, row.MediaId)
        End Get
    End Property

    Private Sub FilterTextBox_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles FilterTextBox.TextChanged
        Dim text As String = FilterTextBox.Text.Trim()
        ItemsGrid.ItemsSource = _Rows.Where(Function(r) text = "" OrElse r.MediaId.ToString().StartsWith(text) OrElse
                                                        r.ItemTitle.IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If SelectedMediaId > 0 Then DialogResult = True
    End Sub

    Private Sub ItemsGrid_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles ItemsGrid.MouseDoubleClick
        If SelectedMediaId > 0 Then DialogResult = True
    End Sub

End Class
