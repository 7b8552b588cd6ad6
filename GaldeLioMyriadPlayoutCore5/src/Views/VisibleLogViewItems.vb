Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' What a log view shows: a run of whole hours of the station's log, read as it scrolls, the
''' highlit item and the first row shown (PageSize rows show).
''' </summary>
Public Class VisibleLogViewItems

    Private ReadOnly _ReadHours As Func(Of Integer, Integer, Task(Of LogItems))
    Private _FirstHour As Integer
    Private _LastHour As Integer = -1

    ''' <summary>
    ''' readHours: the items of the hours from one sequence base to another, in log order; Nothing
    ''' when they can't be read.
    ''' </summary>
    Public Sub New(readHours As Func(Of Integer, Integer, Task(Of LogItems)))
        _ReadHours = readHours
    End Sub

    Public Event Changed As EventHandler

    Public ReadOnly Property Items As New LogItems
    Public Property PageSize As Integer = 20
    Public ReadOnly Property HighlitIndex As Integer = -1
    Public ReadOnly Property FirstVisibleIndex As Integer

    Public ReadOnly Property HighlitItem As LogItem
        Get
            Return If(_HighlitIndex >= 0 AndAlso _HighlitIndex < Items.Count, Items(_HighlitIndex), Nothing)
        End Get
    End Property

    Public ReadOnly Property ShownItems As List(Of LogItem)
        Get
            Return Items.Skip(_FirstVisibleIndex).Take(PageSize).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Highlights the item at that place, or the first after it in its hour (else the hour's last),
    ''' with rowsAbove rows shown above it. False when the hour can't be read or has no items.
    ''' </summary>
    Public Async Function JumpToAsync(sequence As LogItemSequence, rowsAbove As Integer) As Task(Of Boolean)
        If Not Await LoadHoursAsync(sequence.SequenceBase, sequence.SequenceBase) Then Return False
        Return HighlightInHour(sequence.SequenceBase, Function(i) i.ItemSequence.Value >= sequence.Value, rowsAbove)
    End Function

    ''' <summary>
    ''' Highlights the first item of time's hour whose time is at or after it (else the hour's last).
    ''' </summary>
    Public Async Function JumpToAsync(time As Date, Optional rowsAbove As Integer = 0) As Task(Of Boolean)
        Dim utc As Date = If(time.Kind = DateTimeKind.Local, time.ToUniversalTime(), time)
        Dim hour As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(utc)
        If Not Await LoadHoursAsync(hour, hour) Then Return False
        Return HighlightInHour(hour, Function(i) i.ReferenceDateTimeUtc >= utc, rowsAbove)
    End Function

    ''' <summary>
    ''' Highlights the start of the hour hours after (before, when below 0) the highlit item's.
    ''' </summary>
    Public Function JumpToHourStartAsync(hours As Integer) As Task(Of Boolean)
        Dim hour As Integer = If(HighlitItem?.ItemSequence.SequenceBase, LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow))
        Return JumpToAsync(New LogItemSequence(hour + hours, 0), 0)
    End Function

    ''' <summary>
    ''' Moves the highlight count items down (up, when below 0), reading the next or previous hour
    ''' at the ends, and scrolls to keep it shown.
    ''' </summary>
    Public Async Function ScrollItemAsync(count As Integer) As Task(Of Boolean)
        If Items.Count = 0 Then Return False
        Dim target As Integer = _HighlitIndex + count
        If target >= Items.Count Then
            Await LoadHoursAsync(_FirstHour, _LastHour + 1)
        ElseIf target < 0 Then
            Dim before As Integer = Items.Count
            If Await LoadHoursAsync(_FirstHour - 1, _LastHour) Then target += Items.Count - before
        End If
        Highlight(Math.Max(0, Math.Min(target, Items.Count - 1)), -1)
        Return True
    End Function

    Public Function ScrollPageAsync(pages As Integer) As Task(Of Boolean)
        Return ScrollItemAsync(pages * PageSize)
    End Function

    ''' <summary>
    ''' Reads the shown hours again, keeping the highlight's place.
    ''' </summary>
    Public Async Function RefreshAsync() As Task(Of Boolean)
        If _LastHour < _FirstHour Then Return False
        Dim items As LogItems = Await _ReadHours(_FirstHour, _LastHour)
        If items Is Nothing Then Return False
        Me.Items.Clear()
        Me.Items.AddRange(items)
        Highlight(Math.Min(_HighlitIndex, Me.Items.Count - 1), -1)
        Return True
    End Function

    ''' <summary>
    ''' The items either side of the item that are shown (the one before, then the one after).
    ''' </summary>
    Public Function GetRelatedItems(item As LogItem) As LogItems
        Dim result As New LogItems
        Dim index As Integer = Items.IndexOf(item)
        If index > 0 Then result.Add(Items(index - 1))
        If index >= 0 AndAlso index < Items.Count - 1 Then result.Add(Items(index + 1))
        Return result
    End Function

    ''' <summary>
    ''' Reads the item's hour from the log, lets edit change it (given the hour's items and the
    ''' item's index) and writes the hour back. False when the item is not in the log, or the hour
    ''' can't be read or written.
    ''' </summary>
    Public Shared Function EditItemHourAsync(log As MyriadLog, item As LogItem, edit As Action(Of LogItems, Integer), reason As String) As Task(Of Boolean)
        If log Is Nothing OrElse item Is Nothing Then Return Task.FromResult(False)
        Dim hour As Date = item.ItemSequence.HourStartDateTimeUtc
        Return Task.Run(Function()
                            Dim items As LogItems = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(hour), MyriadLog.GetSequenceWithLastIndex(hour), LogItem.AdditionalInfoEnum.All, "", True)
                            Dim index As Integer = If(items Is Nothing, -1, items.FindIndex(Function(i) i.Reference = item.Reference))
                            If index < 0 Then Return False
                            edit(items, index)
                            Return log.AddHour(hour, items, True, reason, True, True)
                        End Function)
    End Function

    ''' <summary>
    ''' Reads the hours unless shown; joins them to the shown ones when they meet, else replaces them.
    ''' </summary>
    Private Async Function LoadHoursAsync(firstHour As Integer, lastHour As Integer) As Task(Of Boolean)
        If firstHour >= _FirstHour AndAlso lastHour <= _LastHour Then Return True
        Dim joins As Boolean = _LastHour >= _FirstHour AndAlso firstHour <= _LastHour + 1 AndAlso lastHour >= _FirstHour - 1
        If joins Then
            firstHour = Math.Min(firstHour, _FirstHour)
            lastHour = Math.Max(lastHour, _LastHour)
        End If
        Dim items As LogItems = Await _ReadHours(firstHour, lastHour)
        If items Is Nothing OrElse items.Count = 0 Then Return False
        Dim highlit As LogItem = If(joins, HighlitItem, Nothing)
        Dim shift As Integer = If(joins, Math.Max(0, items.FindIndex(Function(i) i.ItemSequence.SequenceBase >= _FirstHour)), 0)
        Me.Items.Clear()
        Me.Items.AddRange(items)
        _FirstHour = firstHour
        _LastHour = lastHour
        _HighlitIndex = If(highlit Is Nothing, -1, _HighlitIndex + shift)
        _FirstVisibleIndex = If(joins, _FirstVisibleIndex + shift, 0)
        Return True
    End Function

    Private Function HighlightInHour(hour As Integer, isAtOrAfter As Func(Of LogItem, Boolean), rowsAbove As Integer) As Boolean
        Dim index As Integer = Items.FindIndex(Function(i) i.ItemSequence.SequenceBase = hour AndAlso isAtOrAfter(i))
        If index < 0 Then index = Items.FindLastIndex(Function(i) i.ItemSequence.SequenceBase = hour)
        If index < 0 Then Return False
        Highlight(index, rowsAbove)
        Return True
    End Function

    ''' <summary>
    ''' rowsAbove below 0: the first row shown moves only as far as needed to show the item.
    ''' </summary>
    Private Sub Highlight(index As Integer, rowsAbove As Integer)
        _HighlitIndex = index
        If rowsAbove >= 0 Then
            _FirstVisibleIndex = index - rowsAbove
        ElseIf index < _FirstVisibleIndex Then
            _FirstVisibleIndex = index
        ElseIf index >= _FirstVisibleIndex + PageSize Then
            _FirstVisibleIndex = index - PageSize + 1
        End If
        _FirstVisibleIndex = Math.Max(0, _FirstVisibleIndex)
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

End Class
