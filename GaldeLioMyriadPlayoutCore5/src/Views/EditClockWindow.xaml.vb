Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule

''' <summary>
''' Edits a clock: the items of a station family's schedule for one hour of the day, in order.
''' </summary>
Partial Public Class EditClockWindow

    Private ReadOnly _Database As MyriadDatabaseBase
    Private ReadOnly _StationId As Integer

    Public Sub New(database As MyriadDatabaseBase, station As StationInfo, hourOfDay As Integer)
        InitializeComponent()
        _Database = database
        _StationId = station.FamilyStationId
        Me.HourOfDay = hourOfDay
        Title = $"Clock {hourOfDay:00}:00: {station.StationName}"
        ItemsGrid.ItemsSource = Items
        Read()
    End Sub

    Public ReadOnly Property HourOfDay As Integer
    Public ReadOnly Property Items As New ObservableCollection(Of ScheduleItem)

    Private Function Read() As Boolean
        Items.Clear()
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [ItemType], [MediaId], [ItemTitle], [Minute] FROM [ScheduleItems] WHERE [StationId] = @StationId AND [HourOfDay] = @HourOfDay ORDER BY [Position]", connection)
                command.Parameters.AddWithValue("@StationId", _StationId)
                command.Parameters.AddWithValue("@HourOfDay", HourOfDay)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        Items.Add(New ScheduleItem With {.HourOfDay = HourOfDay, .Position = Items.Count, .ItemType = CType(reader.GetInt32(0), MyriadItemTypes), .MediaId = reader.GetInt32(1), .ItemTitle = reader.GetString(2), .Minute = reader.GetInt32(3)})
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the clock {HourOfDay} of station {_StationId}", ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Puts the items, in their order here, in place of the hour's schedule.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
                Using command As New SqlCommand("DELETE FROM [ScheduleItems] WHERE [StationId] = @StationId AND [HourOfDay] = @HourOfDay", connection, transaction)
                    command.Parameters.AddWithValue("@StationId", _StationId)
                    command.Parameters.AddWithValue("@HourOfDay", HourOfDay)
                    command.ExecuteNonQuery()
                End Using
                For position As Integer = 0 To Items.Count - 1
                    Dim item As ScheduleItem = Items(position)
                    Using command As New SqlCommand("INSERT INTO [ScheduleItems] ([StationId], [HourOfDay], [Position], [ItemType], [MediaId], [ItemTitle], [Minute]) VALUES (@StationId, @HourOfDay, @Position, @ItemType, @MediaId, @ItemTitle, @Minute)", connection, transaction)
                        command.Parameters.AddWithValue("@StationId", _StationId)
                        command.Parameters.AddWithValue("@HourOfDay", HourOfDay)
                        command.Parameters.AddWithValue("@Position", position)
                        command.Parameters.AddWithValue("@ItemType", CInt(item.ItemType))
                        command.Parameters.AddWithValue("@MediaId", item.MediaId)
                        command.Parameters.AddWithValue("@ItemTitle", If(item.ItemTitle, ""))
                        command.Parameters.AddWithValue("@Minute", item.Minute)
                        command.ExecuteNonQuery()
                    End Using
                Next
                transaction.Commit()
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"saving the clock {HourOfDay} of station {_StationId}", ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        ItemsGrid.CommitEdit(Controls.DataGridEditingUnit.Row, True)
        Save()
    End Sub

End Class
