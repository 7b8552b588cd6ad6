Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Schedule

    ''' <summary>
    ''' An item of a station's schedule ([ScheduleItems]): what AutoSchedule puts at that position
    ''' of each new log hour of that hour of the (local) day.
    ''' </summary>
    Public Class ScheduleItem
        ''' <summary>
        ''' The local hour of the day, 0 to 23, that the item belongs to: AutoSchedule looks the
        ''' items up by the hour's start converted to local time, so a log hour starting 13:00 UTC
        ''' takes the items of the hour 13 plus the local offset.
        ''' </summary>
        Public Property HourOfDay As Integer
        ''' <summary>
        ''' Only the order matters: Save sorts each hour's items by Position and stores them
        ''' numbered from 0, so positions 3 and 7 for one hour are saved as 0 and 1; equal positions
        ''' keep their order in Items.
        ''' </summary>
        Public Property Position As Integer
        Public Property ItemType As MyriadItemTypes
        ''' <summary>
        ''' 0 makes AutoSchedule write the item as a NoMedia slot instead of an Ok one.
        ''' </summary>
        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
        ''' <summary>
        ''' Minutes after the hour's start: AutoSchedule sets the log item's reference time to the
        ''' hour plus this, so 30 in the 14:00 UTC hour gives 14:30 UTC.
        ''' </summary>
        Public Property Minute As Integer
    End Class

    ''' <summary>
    ''' A station family's schedule as it is edited.
    ''' </summary>
    Public Class ClockAssignmentSet
        ''' <summary>
        ''' Adding, removing or clearing items sets IsEdited through the view model's handler;
        ''' changing an item's properties does not, so the window's CellEditEnding handler sets it
        ''' for those.
        ''' </summary>
        Public ReadOnly Property Items As New ObservableCollection(Of ScheduleItem)
        ''' <summary>
        ''' Changed since it was read or saved.
        ''' </summary>
        Public Property IsEdited As Boolean
    End Class

    ''' <summary>
    ''' Reads and saves the schedule of a station family.
    ''' </summary>
    Public Class ClockAssignmentSetViewModel

        Private ReadOnly _Database As MyriadDatabaseBase
        Private ReadOnly _StationId As Integer

        Friend Sub New(database As MyriadDatabaseBase, stationId As Integer)
            _Database = database
            _StationId = stationId
            ' Fires on Clear and on every Add, so Read and Save set IsEdited back once they are
            ' done.
            AddHandler ClockAssignmentSet.Items.CollectionChanged, Sub(sender, e) ClockAssignmentSet.IsEdited = True
        End Sub

        Public ReadOnly Property ClockAssignmentSet As New ClockAssignmentSet

        Friend Function Read(silent As Boolean) As Boolean
            Try
                ClockAssignmentSet.Items.Clear()
                ' ReadSchedule orders by hour and then position, so the index within each group is
                ' the item's place in its hour, counted from 0.
                For Each hourItems In AutoSchedule.ReadSchedule(_Database, _StationId).GroupBy(Function(s) s.HourOfDay)
                    For Each item In hourItems.Select(Function(s, i) New ScheduleItem With {.HourOfDay = s.HourOfDay, .Position = i, .ItemType = s.ItemType, .MediaId = s.MediaId, .ItemTitle = s.ItemTitle, .Minute = s.Minute})
                        ClockAssignmentSet.Items.Add(item)
                    Next
                Next
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"reading the schedule of station {_StationId}", ex, silent)
                Return False
            End Try
            ' Reading the items raised CollectionChanged, which set IsEdited; only a successful
            ' read sets it back to False.
            ClockAssignmentSet.IsEdited = False
            Return True
        End Function

        ''' <summary>
        ''' Puts the items in place of the station's schedule, each hour's in Position order.
        ''' </summary>
        Friend Function Save(silent As Boolean) As Boolean
            Try
                ' The delete and every insert share one transaction, so an error before Commit
                ' rolls it all back and leaves the stored schedule as it was.
                Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
                    Using command As New SqlCommand("DELETE FROM [ScheduleItems] WHERE [StationId] = @StationId", connection, transaction)
                        command.Parameters.AddWithValue("@StationId", _StationId)
                        command.ExecuteNonQuery()
                    End Using
                    ' Sorting before grouping keeps each hour's items in Position order, so the
                    ' index given by Select becomes the stored position.
                    For Each hourItems In ClockAssignmentSet.Items.OrderBy(Function(s) s.Position).GroupBy(Function(s) s.HourOfDay)
                        For Each item In hourItems.Select(Function(s, i) (Item:=s, Position:=i))
                            Using command As New SqlCommand("INSERT INTO [ScheduleItems] ([StationId], [HourOfDay], [Position], [ItemType], [MediaId], [ItemTitle], [Minute]) VALUES (@StationId, @HourOfDay, @Position, @ItemType, @MediaId, @ItemTitle, @Minute)", connection, transaction)
                                command.Parameters.AddWithValue("@StationId", _StationId)
                                command.Parameters.AddWithValue("@HourOfDay", item.Item.HourOfDay)
                                command.Parameters.AddWithValue("@Position", item.Position)
                                command.Parameters.AddWithValue("@ItemType", CInt(item.Item.ItemType))
                                command.Parameters.AddWithValue("@MediaId", item.Item.MediaId)
                                ' A Nothing title is stored as an empty text.
                                command.Parameters.AddWithValue("@ItemTitle", If(item.Item.ItemTitle, ""))
                                command.Parameters.AddWithValue("@Minute", item.Item.Minute)
                                command.ExecuteNonQuery()
                            End Using
                        Next
                    Next
                    transaction.Commit()
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"saving the schedule of station {_StationId}", ex, silent)
                Return False
            End Try
            ' Set back only on success, so after a failed save closing the window still asks.
            ClockAssignmentSet.IsEdited = False
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Edits the schedule of a station's family: the items that each hour of the day gets.
    ''' </summary>
    Partial Public Class ClockAssignmentSetWindow

        Public Sub New(database As MyriadDatabaseBase, station As StationInfo)
            InitializeComponent()
            Me.Station = station
            Title = $"Clock Assignments: {station.StationName}"
            ' The schedule is read and saved under the family's station id, so every station of
            ' the family shares it.
            AssignmentViewModel = New ClockAssignmentSetViewModel(database, station.FamilyStationId)
            ' Errors are shown to the user; if reading fails, the window still opens.
            AssignmentViewModel.Read(False)
            DataContext = AssignmentViewModel
        End Sub

        Public ReadOnly Property AssignmentViewModel As ClockAssignmentSetViewModel

        ''' <summary>
        ''' The station whose schedule this window edits.
        ''' </summary>
        Public ReadOnly Property Station As StationInfo

        ''' <summary>
        ''' Asks whether to save the edits, when there are any: True when the user cancels (or the
        ''' schedule can't be saved), so the window stays; False when it may close.
        ''' </summary>
        Public Function PromptCancelCloseAsync() As Task(Of Boolean)
            ' Without edits the window closes without asking.
            If Not AssignmentViewModel.ClockAssignmentSet.IsEdited Then Return Task.FromResult(False)
            Select Case MessageBox.Show(Me, "Save the changes to the schedule?", Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                Case MessageBoxResult.Cancel
                    Return Task.FromResult(True)
                Case MessageBoxResult.Yes
                    ' When the save fails this gives True and the window stays open, so the edits
                    ' are not lost.
                    Return Task.FromResult(Not AssignmentViewModel.Save(False))
            End Select
            ' Reached on No: the window closes and the edits are dropped.
            Return Task.FromResult(False)
        End Function

        Private Sub ItemsGrid_CellEditEnding(sender As Object, e As Controls.DataGridCellEditEndingEventArgs) Handles ItemsGrid.CellEditEnding
            ' Only a committed cell edit marks the schedule edited; a cancelled one leaves it
            ' unchanged.
            If e.EditAction = Controls.DataGridEditAction.Commit Then AssignmentViewModel.ClockAssignmentSet.IsEdited = True
        End Sub

        Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
            ' Commits the cell or row still being edited, so the value being typed is in the item
            ' before Save writes it.
            ItemsGrid.CommitEdit(Controls.DataGridEditingUnit.Row, True)
            AssignmentViewModel.Save(False)
        End Sub

        Private Sub ClockAssignmentSetWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
            ' The task is already complete when it is returned, so Result gives its value without
            ' blocking the UI thread.
            e.Cancel = PromptCancelCloseAsync().Result
        End Sub

    End Class

End Namespace
