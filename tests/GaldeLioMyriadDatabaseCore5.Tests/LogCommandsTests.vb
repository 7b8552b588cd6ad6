''' <summary>
''' The log commands of the playout program's command processor (Processor.HandleLogCommand:
''' CopyHour, DeleteHour, RemoveAdverts, AutoSchedule) and the services' chain type.
''' </summary>
Public Class LogCommandsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own station database, which Dispose removes.
    ''' </summary>
    Private ReadOnly _Radio As New StationTestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        _Radio.Dispose()
    End Sub

    <Fact>
    Public Async Function HoursAreCopiedTheirAdvertsRemovedAndDeleted() As Task
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Dim log = DirectCast(database.GetSharedPlayoutLog(1, True), MyriadLog)
        ' Scheduling with the same start and end fills just the nine o'clock hour, which serves as
        ' the template to copy.
        Assert.True(New AutoSchedule(database, 1).AutoSchedule(New AutoSchedule.AutoScheduleParams(Me, nine, nine, AutoSchedule.AutoScheduleParams.ReasonEnum.Manual, Nothing) With {.SilentMode = True}))

        ' CopyHour: the items go in a new hour; an hour already there stays.
        Dim items As LogItems = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(nine), MyriadLog.GetSequenceWithLastIndex(nine), LogItem.AdditionalInfoEnum.All, "", True)
        items(1).ItemStatus = LogItemStatusEnum.Ok
        items(1).ItemTitle = "Ad One"
        ' A second advert is inserted with the same reference time as the first, so the copied
        ' break holds two adverts.
        items.Insert(2, New LogItem With {.ItemType = MyriadItemTypes.Advert, .ItemTitle = "Ad Two", .ReferenceDateTimeUtc = items(1).ReferenceDateTimeUtc})
        For Each item As LogItem In items
            ' Clearing the sequences lets AddHour assign new ones. Shifting each reference by
            ' three hours moves the items into the target hour.
            item.ItemSequence = New LogItemSequence
            item.ReferenceDateTimeUtc = item.ReferenceDateTimeUtc.AddHours(3)
        Next
        Assert.True(log.AddHour(nine.AddHours(3), items, True, "Copied", True, True))
        ' The same hour added again, with False as the third argument, returns False.
        Assert.False(log.AddHour(nine.AddHours(3), items, False, "Copied", True, True))
        Assert.True(log.ReadHourStartItem(nine.AddHours(3), True).AdvertsMerged)

        ' RemoveAdverts: the break is one empty slot again, the hour not merged.
        Assert.True(Await log.RemoveAdvertsAsync(nine.AddHours(3), nine.AddHours(3), True, Nothing, True))
        ' Each entry is checked as status and title. An empty title leaves a trailing space after
        ' the status, as in "NoMedia ".
        Dim twelve As LogItems = (Await log.ReadDisplayItemsForHoursAsync(MyriadLog.GetSequenceWithHourStartIndex(nine.AddHours(2)).SequenceBase, MyriadLog.GetSequenceWithHourStartIndex(nine.AddHours(3)).SequenceBase, True, True))
        Assert.Equal({"NoMedia ", $"Ok Song {nine.ToLocalTime().Hour:00}", "NoMedia "}, twelve.Select(Function(i) $"{i.ItemStatus} {i.ItemTitle}"))
        Assert.False(log.ReadHourStartItem(nine.AddHours(3), True).AdvertsMerged)

        ' The services' chain type tells the log's listeners.
        Dim changes As New List(Of String)
        ' Each change is recorded as reference, change type and new value, so exactly one entry is
        ' expected for the single chain-type change.
        AddHandler log.ItemChangedEvent, Sub(s, reference, changeType, newValue) changes.Add($"{reference} {changeType} {newValue}")
        Assert.True(Await log.SetItemChainTypeAsync(twelve(1).ItemSequence, LogItemChainTypeEnum.ChainToOutroSelect, True))
        Assert.Equal($"{twelve(1).Reference} ChainType ChainToOutroSelect", Assert.Single(changes))

        ' DeleteHour.
        Assert.True(Await log.DeleteHourAsync(nine.AddHours(3).AddMinutes(10), True))
        Assert.Null(log.ReadHourStartItem(nine.AddHours(3), True))
        ' After deletion, neither the hour-start item nor any item of the hour can be read.
        Assert.Empty((Await log.ReadDisplayItemsAsync(MyriadLog.GetSequenceWithHourStartIndex(nine.AddHours(3)), MyriadLog.GetSequenceWithLastIndex(nine.AddHours(3)), True)).LogItems)
    End Function

End Class
