''' <summary>
''' The log view's rules without WPF: jumping, scrolling across hours, and the segue's timing.
''' </summary>
Public Class LogViewTests

    ''' <summary>
    ''' This is the sequence base for 10:00 UTC on this day; titles and read ranges are written
    ''' relative to it, so 0 is this hour and −1 the hour before.
    ''' </summary>
    Private Shared ReadOnly Hour As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(New Date(2026, 12, 15, 10, 0, 0, DateTimeKind.Utc))

    ''' <summary>
    ''' Each hour has three items, 20 minutes apart, at indexes 0, 5 and 10; reads are counted.
    ''' </summary>
    Private Shared Function NewItems(reads As List(Of String)) As VisibleLogViewItems
        ' The loader logs every inclusive hour range it is asked for, so the tests can count
        ' reads. Each hour gives items 0, 5 and 10 at 0, 20 and 40 minutes past the hour.
        Return New VisibleLogViewItems(
            Function(first, last)
                reads.Add($"{first - Hour}..{last - Hour}")
                Dim items As New LogItems
                For h As Integer = first To last
                    For i As Integer = 0 To 2
                        Dim sequence As New LogItemSequence(h, i * 5)
                        items.Add(New LogItem With {.ItemSequence = sequence, .ItemTitle = $"{h - Hour}.{i}", .ReferenceDateTimeUtc = sequence.HourStartDateTimeUtc.AddMinutes(20 * i)})
                    Next
                Next
                Return Task.FromResult(items)
            End Function) With {.PageSize = 2}
    End Function

    <Fact>
    Public Async Function JumpHighlightsTheItemOrTheNextInItsHour() As Task
        Dim reads As New List(Of String)
        Dim view As VisibleLogViewItems = NewItems(reads)
        ' Hour 0 has no index 6, so the next item in its hour, index 10 (titled "0.2"), is
        ' highlighted.
        Assert.True(Await view.JumpToAsync(New LogItemSequence(Hour, 6), 1))
        Assert.Equal("0.2", view.HighlitItem.ItemTitle)
        Assert.Equal(1, view.FirstVisibleIndex)
        ' 10:30 falls between 0.1 (10:20) and 0.2 (10:40) and highlights 0.2; 10:50 lies after
        ' every item of the hour and still leaves 0.2.
        Assert.True(Await view.JumpToAsync(New Date(2026, 12, 15, 10, 30, 0, DateTimeKind.Utc)))
        Assert.Equal("0.2", view.HighlitItem.ItemTitle)
        Assert.True(Await view.JumpToAsync(New Date(2026, 12, 15, 10, 50, 0, DateTimeKind.Utc)))
        Assert.Equal("0.2", view.HighlitItem.ItemTitle)
        ' All three jumps are served by a single read of hour 0.
        Assert.Equal({"0..0"}, reads)
    End Function

    <Fact>
    Public Async Function ScrollingPastTheEndsReadsTheNextAndPreviousHours() As Task
        Dim reads As New List(Of String)
        Dim view As VisibleLogViewItems = NewItems(reads)
        Await view.JumpToAsync(New LogItemSequence(Hour, 10), 0)
        ' Scrolling one item past 0.2, the last item of hour 0, reads hours 0 to 1 and lands on
        ' 1.0.
        Await view.ScrollItemAsync(1)
        Assert.Equal("1.0", view.HighlitItem.ItemTitle)
        Assert.Equal(2, view.FirstVisibleIndex)
        Await view.JumpToHourStartAsync(-1)
        Assert.Equal("0.0", view.HighlitItem.ItemTitle)
        ' Scrolling back before 0.0 reads hours −1 to 1 and places hour −1's three items first, so
        ' −1.2 sits at index 2.
        Await view.ScrollItemAsync(-1)
        Assert.Equal("-1.2", view.HighlitItem.ItemTitle)
        Assert.Equal(2, view.HighlitIndex)
        ' A page is two items, so paging from −1.2 (index 2) lands on 0.1 (index 4).
        Await view.ScrollPageAsync(1)
        Assert.Equal("0.1", view.HighlitItem.ItemTitle)
        Assert.Equal({"0..0", "0..1", "-1..1"}, reads)
        ' For −1.2 the result is the items on either side of it, −1.1 and 0.0, across the hour
        ' boundary.
        Assert.Equal({"-1.1", "0.0"}, view.GetRelatedItems(view.Items(2)).Select(Function(i) i.ItemTitle))
    End Function

    <Fact>
    Public Sub SegueStartsPreRollBeforeTheExtroOrTheEnd()
        ' Length 200 s, extro at 190 s and pre-roll 5 s: the out item starts at 190 − 5 = 185 s,
        ' and the in item waits 5 s.
        Dim timing As New SegueTiming(TimeSpan.FromSeconds(200), TimeSpan.FromSeconds(190), TimeSpan.FromSeconds(5))
        Assert.Equal(TimeSpan.FromSeconds(185), timing.OutStartPosition)
        Assert.Equal(TimeSpan.FromSeconds(5), timing.InStartDelay)
        ' With no extro and only 3 s of audio, 3 − 5 would be negative, so the start is held at
        ' zero and the delay is cut to the 3 s length.
        timing = New SegueTiming(TimeSpan.FromSeconds(3), TimeSpan.Zero, TimeSpan.FromSeconds(5))
        Assert.Equal(TimeSpan.Zero, timing.OutStartPosition)
        Assert.Equal(TimeSpan.FromSeconds(3), timing.InStartDelay)
    End Sub

End Class
