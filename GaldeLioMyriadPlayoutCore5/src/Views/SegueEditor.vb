Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' A segue of a station's log as the segue editor auditions it: the outgoing item (OutItem) into
''' the one after it (InItem), played on the editor's media engine (SegueTiming).
''' </summary>
Public Class SegueEditor
    Implements INotifyPropertyChanged

    Public Shared Property PreRoll As TimeSpan = TimeSpan.FromSeconds(5)

    Private ReadOnly _Players As New List(Of MediaPlayerBase)
    Private _Cancel As Threading.CancellationTokenSource

    Public Sub New()
        PrimaryActionCommand = New DelegateCommand(Sub()
                                                       If IsPlaying Then StopPlayback() Else StartPlayback()
                                                   End Sub)
        StartNewVoiceLinkCommand = New DelegateCommand(Sub() StartNewVoiceLinkAsync())
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Database As MyriadDatabase
    Public Property MediaEngine As MediaEngine
    Public Property StationId As Integer = -1
    Public ReadOnly Property OutItem As LogItem
    Public ReadOnly Property InItem As LogItem
    Public ReadOnly Property IsPlaying As Boolean

    ''' <summary>
    ''' Plays the segue when it isn't playing, else stops it.
    ''' </summary>
    Public ReadOnly Property PrimaryActionCommand As DelegateCommand

    ''' <summary>
    ''' StartNewVoiceLinkAsync.
    ''' </summary>
    Public ReadOnly Property StartNewVoiceLinkCommand As DelegateCommand

    ''' <summary>
    ''' The segue from item into the first of relatedItems after it in the log.
    ''' </summary>
    Public Sub SetSegue(item As LogItem, relatedItems As LogItems)
        StopPlayback()
        _OutItem = item
        _InItem = If(item Is Nothing OrElse relatedItems Is Nothing, Nothing, relatedItems.Where(Function(i) i.ItemSequence.Value > item.ItemSequence.Value).OrderBy(Function(i) i.ItemSequence.Value).FirstOrDefault())
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub

    ''' <summary>
    ''' Plays the outgoing item from PreRoll before its segue point, then the incoming one at it.
    ''' </summary>
    Public Async Sub StartPlayback()
        StopPlayback()
        Dim outMedia As MediaItem = ReadMedia(OutItem)
        If outMedia Is Nothing OrElse MediaEngine Is Nothing Then Return
        Dim timing As New SegueTiming(outMedia.TotalLength, If(outMedia.Extro?.Start, TimeSpan.Zero), PreRoll)
        Dim outPlayer As MediaPlayerBase = MediaEngine.MediaPlayers.GetAvailablePlayer(outMedia.ContentType)
        If outPlayer Is Nothing OrElse Not outPlayer.CueItem(outMedia) Then Return
        _Players.Add(outPlayer)
        outPlayer.SeekActualPosition(timing.OutStartPosition)
        outPlayer.Play()
        SetPlaying(True)
        Dim inMedia As MediaItem = ReadMedia(InItem)
        If inMedia Is Nothing Then Return
        Dim cancel As New Threading.CancellationTokenSource
        _Cancel = cancel
        Try
            Await Task.Delay(timing.InStartDelay, cancel.Token)
        Catch ex As TaskCanceledException
            Return
        End Try
        Dim inPlayer As MediaPlayerBase = MediaEngine.MediaPlayers.GetAvailablePlayer(inMedia.ContentType)
        If inPlayer IsNot Nothing AndAlso inPlayer.PlayItem(inMedia) Then _Players.Add(inPlayer)
    End Sub

    Public Sub StopPlayback()
        _Cancel?.Cancel()
        _Cancel = Nothing
        For Each player In _Players
            player.Close()
        Next
        _Players.Clear()
        SetPlaying(False)
    End Sub

    ''' <summary>
    ''' Puts an empty link (a SegueIn item with no media yet) in the log after the outgoing item,
    ''' for a voice link to be recorded into. False when it can't be written.
    ''' </summary>
    Public Async Function StartNewVoiceLinkAsync() As Task(Of Boolean)
        StopPlayback()
        Dim out As LogItem = OutItem
        If out Is Nothing OrElse Database Is Nothing Then Return False
        Return Await VisibleLogViewItems.EditItemHourAsync(TryCast(Database.GetSharedPlayoutLog(StationId, True), MyriadLog), out,
            Sub(items, index) items.Insert(index + 1, New LogItem With {.ItemType = MyriadItemTypes.SegueIn, .ItemStatus = LogItemStatusEnum.NoMedia, .ItemTitle = "Voice link", .ReferenceDateTimeUtc = out.ReferenceDateTimeUtc}),
            "new voice link")
    End Function

    Private Function ReadMedia(item As LogItem) As MediaItem
        If item Is Nothing OrElse item.MediaId <= 0 OrElse Database Is Nothing Then Return Nothing
        Return Database.Media.ReadItem(item.MediaId)
    End Function

    Private Sub SetPlaying(value As Boolean)
        If _IsPlaying = value Then Return
        _IsPlaying = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsPlaying)))
    End Sub

End Class
