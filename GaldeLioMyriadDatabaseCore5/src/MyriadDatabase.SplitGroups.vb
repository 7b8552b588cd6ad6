Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' The split groups the Myriad Network tells a station of ([SplitGroups]).
''' </summary>
Partial Public Class MyriadDatabase

    ''' <summary>
    ''' Writes the station's split groups, each in place of the one with its id. With
    ''' allGroupsIncluded the groups are all the station has, and the others are removed. False
    ''' when they can't be written.
    ''' </summary>
    Public Function WriteSplitGroupsAsync(stationId As Integer, groupInfos As List(Of SplitGroup), allGroupsIncluded As Boolean, silent As Boolean) As Task(Of Boolean)
        ' Runs the writes on a thread-pool thread, so the caller is not blocked; the task's result
        ' is the success flag.
        Return Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, $"station {stationId}: {groupInfos.Count} groups, all: {allGroupsIncluded}")
                Try
                    ' All deletes and inserts share one transaction, so an error before Commit
                    ' leaves the table as it was, because disposing an uncommitted transaction
                    ' rolls it back.
                    Using connection As SqlConnection = GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
                        ' Clearing every row of the station first means any group missing from
                        ' groupInfos is gone once the new ones are inserted.
                        If allGroupsIncluded Then
                            Using command As New SqlCommand("DELETE FROM [SplitGroups] WHERE [StationId] = @StationId", connection, transaction)
                                command.Parameters.AddWithValue("@StationId", stationId)
                                command.ExecuteNonQuery()
                            End Using
                        End If
                        For Each group As SplitGroup In groupInfos
                            ' Deleting and then inserting replaces the group with this id, or adds
                            ' it when it is new; if groupInfos holds one id twice, the last of
                            ' them is the one kept.
                            Using command As New SqlCommand("DELETE FROM [SplitGroups] WHERE [StationId] = @StationId AND [GroupId] = @GroupId; INSERT INTO [SplitGroups] ([StationId], [GroupId], [GroupTitle], [ShortestLength], [LongestLength], [PriorityLength]) VALUES (@StationId, @GroupId, @GroupTitle, @ShortestLength, @LongestLength, @PriorityLength)", connection, transaction)
                                command.Parameters.AddWithValue("@StationId", stationId)
                                command.Parameters.AddWithValue("@GroupId", group.GroupId)
                                ' A group with no title is stored with an empty one.
                                command.Parameters.AddWithValue("@GroupTitle", If(group.GroupTitle, ""))
                                ' Lengths are stored as tick counts, so 30 seconds is written as
                                ' 300,000,000.
                                command.Parameters.AddWithValue("@ShortestLength", group.ShortestLength.Ticks)
                                command.Parameters.AddWithValue("@LongestLength", group.LongestLength.Ticks)
                                command.Parameters.AddWithValue("@PriorityLength", group.PriorityLength.Ticks)
                                command.ExecuteNonQuery()
                            End Using
                        Next
                        transaction.Commit()
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"writing the split groups of station {stationId}", ex, silent)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                ExitMethod2(DbCoreShared.DebugMode, "written")
                Return True
            End Function)
    End Function

End Class
