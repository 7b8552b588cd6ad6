Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A player as the players tiles show it: its item, state and times, refreshed on its events.
''' </summary>
Public Class MediaPlayerTileItem
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Raised with an empty property name, which tells WPF bindings that every property of the item
    ''' may have changed, so one event refreshes title, state, times and progress together.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property Player As MediaPlayerBase

    ''' <summary>
    ''' The three handlers make the player hold a reference to this item until Dispose removes them,
    ''' so each item must be disposed when it leaves the list, as Clear does.
    ''' </summary>
    Public Sub New(player As MediaPlayerBase)
        Me.Player = player
        AddHandler player.ActionEvent, AddressOf PlayerChanged
        AddHandler player.PositionChangedEvent, AddressOf PlayerChanged
        AddHandler player.MediaItemChangedEvent, AddressOf PlayerChanged
    End Sub

    Public ReadOnly Property Reference As Integer
        Get
            Return Player.Reference
        End Get
    End Property

    Public ReadOnly Property Status As MediaPlayerState.StatusEnum
        Get
            Return Player.State.Status
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            ' Empty when the player has no media item loaded.
            Return If(Player.State.MediaItem?.ItemTitle, "")
        End Get
    End Property

    Public ReadOnly Property PlayedText As String
        Get
            Return FormatTime(Player.State.PlayedTimeActual)
        End Get
    End Property

    Public ReadOnly Property RemainingText As String
        Get
            ' Shown as a countdown, e.g. 3 minutes 5 seconds left gives "-3:05"; blank while the
            ' player has no content.
            Return If(Player.State.HasContent, "-" & FormatTime(Player.State.RemainingTimeActual), "")
        End Get
    End Property

    Public ReadOnly Property PercentPlayed As Double
        Get
            Return Player.State.OverallPercentPlayedActual
        End Get
    End Property

    ''' <summary>
    ''' The time as m:ss, or h:mm:ss from an hour.
    ''' </summary>
    Public Shared Function FormatTime(t As TimeSpan) As String
        ' One hour or more picks h:mm:ss: 1 h 2 min 3 s gives "1:02:03", while 65 s gives "1:05".
        ' The h specifier takes only the hours part, so whole days are not shown.
        Return t.ToString(If(t.TotalHours >= 1, "h\:mm\:ss", "m\:ss"))
    End Function

    Private Sub PlayerChanged(sender As MediaPlayerBase, e As Object)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub

    ''' <summary>
    ''' Removes the same three handlers added in the constructor; the item stays in Players until
    ''' the caller removes it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Player.ActionEvent, AddressOf PlayerChanged
        RemoveHandler Player.PositionChangedEvent, AddressOf PlayerChanged
        RemoveHandler Player.MediaItemChangedEvent, AddressOf PlayerChanged
    End Sub

End Class

''' <summary>
''' The players of a media engine, by their number; made anew when the engine (re)connects.
''' </summary>
Public Class MediaPlayersTileModel

    ''' <summary>
    ''' One item per engine player, ordered by the key under which the engine keeps it; rebuilt
    ''' whole by Refresh rather than updated in place.
    ''' </summary>
    Public ReadOnly Property Players As New ObservableCollection(Of MediaPlayerTileItem)

    ''' <summary>
    ''' Captured when the model is built: the UI context if it is built on the UI thread, else
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _Context As SynchronizationContext = SynchronizationContext.Current

    ''' <summary>
    ''' WithEvents, so assigning another engine moves the Handles subscription of EngineChanged to
    ''' it.
    ''' </summary>
    Private WithEvents _Engine As MediaEngine
    Public Property Engine As MediaEngine
        Get
            Return _Engine
        End Get
        Set(value As MediaEngine)
            _Engine = value
            ' Rebuilds the list at once; setting Nothing just empties it.
            Refresh()
        End Set
    End Property

    Public Sub Refresh()
        ' Old items are disposed first so they stop listening to their players.
        Clear()
        If _Engine Is Nothing Then Return
        ' Sorted by key, e.g. keys 3, 1, 2 show as tiles 1, 2, 3.
        For Each p In _Engine.MediaPlayers.Players.OrderBy(Function(kv) kv.Key)
            Players.Add(New MediaPlayerTileItem(p.Value))
        Next
    End Sub

    Public Sub Clear()
        For Each item In Players
            item.Dispose()
        Next
        Players.Clear()
    End Sub

    Private Sub EngineChanged(engine As MediaEngine, playerType As MediaEngine.PlayerTypeEnum) Handles _Engine.EngineConnectedEvent, _Engine.EngineDisconnectedEvent
        ' Both connect and disconnect rebuild the list. It is posted to the captured context so
        ' the bound collection changes on its own thread; with no context it is rebuilt on the
        ' raising thread.
        If _Context Is Nothing Then Refresh() Else _Context.Post(Sub() Refresh(), Nothing)
    End Sub

End Class
