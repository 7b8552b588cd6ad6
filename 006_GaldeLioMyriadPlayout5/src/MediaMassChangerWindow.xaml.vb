Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' Sets the ticked custom fields of every chosen item to one value, and writes the items.
''' </summary>
Public Class MediaMassChangerWindow

    ''' <summary>
    ''' Set once in the constructor; the window only reads this database and never replaces it.
    ''' </summary>
    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _Selected As List(Of MediaItemViewModel)
    ''' <summary>
    ''' Filled by InitialiseAsync and used by ChangeButton_Click, so InitialiseAsync has to finish
    ''' before the Change button is clicked.
    ''' </summary>
    Private _Items As List(Of MediaItem)

    Public ReadOnly Property Fields As New ObjectModel.ObservableCollection(Of MassChangeCustomFieldClass)
    Public ReadOnly Property Caption As String

    Public Sub New(items As List(Of MediaItemViewModel), database As MyriadDatabase)
        InitializeComponent()
        _Selected = items
        _Database = database
        _Caption = $"Change {items.Count} items: tick the fields to set"
    End Sub

    ''' <summary>
    ''' Reads the items whole and lists the database's custom fields with their captions (as the
    ''' media editor does), with the value when all items share it.
    ''' </summary>
    Public Async Function InitialiseAsync() As Task
        Using New WaitCursor
            ' Runs off the UI thread while the wait cursor shows, and keeps the order of the
            ' chosen items; when ReadItem returns Nothing, the item already held by the view model
            ' is used instead.
            _Items = Await Task.Run(Function() _Selected.Select(Function(s) If(_Database.Media.ReadItem(s.MediaId), s.MediaItem)).ToList())
        End Using
        For Each field In _Database.DatabaseSettings.ReadCustomFields().OrderBy(Function(f) f.Key)
            ' A missing field counts as an empty value, so two items holding "A" and one lacking
            ' the field give two distinct values, "A" and "".
            Dim values = _Items.Select(Function(i) If(i.CustomFields.ContainsKey(field.Key), i.CustomFields(field.Key), "")).Distinct().ToList()
            ' The value is filled in only when there is exactly one distinct value; mixed values
            ' show blank, and ticking such a field sets it to blank on every item.
            Fields.Add(New MassChangeCustomFieldClass With {.Item = New SmoothEditCustomFieldClass With {.FieldId = field.Key, .Caption = field.Value, .Value = If(values.Count = 1, values(0), "")}})
        Next
    End Function

    Private Async Sub ChangeButton_Click(sender As Object, e As RoutedEventArgs)
        ' Only ticked fields are applied; unticked ones keep each item's own value.
        Dim changes = Fields.Where(Function(f) f.IsEnabled).Select(Function(f) f.Item).ToList()
        If changes.Count = 0 Then
            MessageBox.Show("Tick at least one field to change", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' Disabling the window stops a second click from starting another write while this one
        ' runs.
        IsEnabled = False
        ' Count walks every item, sets each ticked field on it and then writes it, counting one
        ' failure each time WriteItem returns False; an item whose write fails still holds the new
        ' values in memory.
        Dim failed = Await Task.Run(Function() _Items.AsEnumerable().Count(Function(item)
                                                                changes.ForEach(Sub(c) item.CustomFields(c.FieldId) = c.Value)
                                                                Return Not _Database.Media.WriteItem(item)
                                                            End Function))
        If failed > 0 Then MessageBox.Show($"{failed} of {_Items.Count} items could not be written", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        ' The dialog closes with True even when some writes failed; the count is only shown in the
        ' message.
        DialogResult = True
    End Sub

End Class
