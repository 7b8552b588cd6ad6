' Provides a diagnostic window that shows the media engine's players and recorders, the mixer
' interface and, for each active station, its active queue items. On Loaded, it reads these from
' My.Application into bindable properties and wraps each station in a DebugActiveStationInfo. Each
' wrapper copies the station's current items and then mirrors later ListChanged events onto its
' own collection on the dispatcher thread. DisplayCommand reuses an open instance instead of
' creating a second one. On Closed, every wrapper stops watching and the list is emptied.
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.SmoothStream5
Imports GaldeLio.SmoothStream5.AudioPlayer
Imports Prism.Commands
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading

Partial Public Class DebugStatusWindow
    Implements INotifyPropertyChanged

    Private ReadOnly _WindowWatcher = New WindowWatcher(Me)

    'Needed to enable data binding
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Bindings refresh only when propName exactly matches the property name, which is why each
    ''' setter passes its own name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaPlayers As MediaPlayers
    Public Property MediaPlayers As MediaPlayers
        Get
            Return _MediaPlayers
        End Get

        Set(value As MediaPlayers)
            ' When the stored value is Nothing, the setter always assigns and notifies, even if
            ' the new value is also Nothing. Otherwise it notifies only when Equals reports a
            ' different value.
            If _MediaPlayers Is Nothing OrElse Not _MediaPlayers.Equals(value) Then
                _MediaPlayers = value
                NotifyPropertyChanged("MediaPlayers")
            End If
        End Set
    End Property

    Private _MediaRecorders As MediaDevices
    Public Property MediaRecorders As MediaDevices
        Get
            Return _MediaRecorders
        End Get

        Set(value As MediaDevices)
            If _MediaRecorders Is Nothing OrElse Not _MediaRecorders.Equals(value) Then
                _MediaRecorders = value
                NotifyPropertyChanged("MediaRecorders")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same collection instance lives for the whole window. It is filled in Loaded and emptied
    ''' in Closed, so bindings never need a change notification for it.
    ''' </summary>
    Private ReadOnly _AllStations As New ObservableCollection(Of DebugActiveStationInfo)
    Public ReadOnly Property AllStations As ObservableCollection(Of DebugActiveStationInfo)
        Get
            Return _AllStations
        End Get
    End Property

    Private _MixerInterface As MixerInterface
    Public Property MixerInterface As MixerInterface
        Get
            Return _MixerInterface
        End Get

        Set(value As MixerInterface)
            If _MixerInterface Is Nothing OrElse Not _MixerInterface.Equals(value) Then
                _MixerInterface = value
                NotifyPropertyChanged("MixerInterface")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads AudioPlayer.SMXVersion on every get and raises no PropertyChanged, so a binding shows
    ''' the value as it was when first read.
    ''' </summary>
    Public ReadOnly Property SMXVersion As SmxVersionEnum
        Get
            Return AudioPlayer.SMXVersion
        End Get
    End Property

    Private Sub DebugStatusWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the window language from the thread's culture, so bound numbers and dates are
        ' formatted in that culture instead of the WPF default of en-US.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(Threading.Thread.CurrentThread.CurrentCulture.Name)

        MediaPlayers = My.Application.MediaEngine.MediaPlayers
        MediaRecorders = My.Application.MediaEngine.MediaRecorders

        ' Takes a snapshot of the stations at load time. Stations added later do not appear until
        ' the window is opened again.
        For Each Station In My.Application.ActiveStations.Values
            AllStations.Add(New DebugActiveStationInfo(Station))
        Next

        MixerInterface = My.Application.MixerInterface
    End Sub


    ''' <summary>
    ''' A command taking the owner window that when executed, creates a new window (or focuses on existing window) of this type
    ''' </summary>
    Public Shared Property DisplayCommand As DelegateCommand(Of Window) = New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)
    ''' <summary>
    ''' Owner is applied only when a new window is created. An already-open window keeps its
    ''' original owner.
    ''' </summary>
    Public Shared Sub ExecuteDisplay(owner As Window)
        Dim win As DebugStatusWindow = HelperWpf.GetExistingWindow(Of DebugStatusWindow)("") 'Look for any existing windows of that type
        If win Is Nothing Then 'If not already shown, then create a new one
            win = New DebugStatusWindow With {.Owner = owner}
        End If
        win.Show() 'If a window is already open then this does nothing
        ' Restores a minimised window first, so that BringIntoView and Activate make it visible.
        If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
        win.BringIntoView()
        win.Activate()
    End Sub

    Private Sub DebugStatusWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' StopWatching clears each wrapper's WithEvents field, which detaches its ListChanged
        ' handler so station lists stop sending changes to the closed window.
        For Each StationInfo In AllStations
            StationInfo.StopWatching()
        Next
        AllStations.Clear()
    End Sub


    Public Class DebugActiveStationInfo
        Implements INotifyPropertyChanged

        'Needed to enable data binding
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property ActiveStationInfo As ActiveStationInfo

        ''' <summary>
        ''' Assigning this WithEvents field attaches the ListChanged handler, and setting it to
        ''' Nothing detaches it.
        ''' </summary>
        Private WithEvents _StationQaeItems As QaeItems
        Public ReadOnly Property QaeItems As ObservableCollection(Of QaeBaseItem) = New ObservableCollection(Of QaeBaseItem)
        ''' <summary>
        ''' With a count of 1, only one dispatched change is applied to QaeItems at a time, even
        ''' though each handler awaits.
        ''' </summary>
        Private _QaeActiveItemSemaphore As New SemaphoreSlim(1)

        Public Sub New(station As ActiveStationInfo)
            Me.ActiveStationInfo = station

            ' The items present now are copied first, and the handler is then attached by
            ' assigning the field.
            QaeItems.AddRange(station?.Qae?.ActiveItems.GetAllItems)
            _StationQaeItems = station?.Qae?.ActiveItems
        End Sub

        Friend Sub StopWatching()
            _StationQaeItems = Nothing
        End Sub

        Private Sub _StationQaeItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs) Handles _StationQaeItems.ListChanged
            ' The changes are applied through DispatchService because QaeItems is bound to the UI.
            DispatchService.InvokeAsync(
            Async Sub()
                Await _QaeActiveItemSemaphore.WaitAsync
                Try
                    Select Case e.Action
                        Case Specialized.NotifyCollectionChangedAction.Reset
                            ' Reset only empties the mirror and does not re-read the source items.
                            QaeItems.Clear()
                        Case Specialized.NotifyCollectionChangedAction.Add
                            With QaeItems
                                ' New items go to consecutive positions. For example, two items
                                ' with NewStartingIndex 3 land at indexes 3 and 4.
                                For i = 0 To e.NewItems.Count - 1
                                    .Insert(e.NewStartingIndex + i, e.NewItems(i))
                                Next
                            End With
                        Case Specialized.NotifyCollectionChangedAction.Move
                            With QaeItems
                                ' A move is applied only when both indexes lie inside the current
                                ' mirror. Otherwise the event is ignored.
                                If e.OldStartingIndex < .Count And e.NewStartingIndex < .Count Then
                                    .Move(e.OldStartingIndex, e.NewStartingIndex)
                                End If
                            End With
                        Case Specialized.NotifyCollectionChangedAction.Remove
                            With QaeItems
                                ' Items are removed by matching the item itself, not by its index.
                                For Each Cae In e.OldItems
                                    .Remove(Cae)
                                Next
                            End With
                        Case Specialized.NotifyCollectionChangedAction.Replace
                            With QaeItems
                                If e.NewStartingIndex < .Count Then
                                    ' The replacement is read from the sender at that index rather
                                    ' than from e.NewItems.
                                    .Item(e.NewStartingIndex) = sender.GetItem(e.NewStartingIndex)
                                End If
                            End With
                    End Select
                Catch ex As Exception
                Finally
                    ' The semaphore is released in Finally because any exception is caught and
                    ' dropped, so a failed change still lets the next one run.
                    _QaeActiveItemSemaphore.Release()
                End Try

            End Sub)

        End Sub

    End Class

End Class
