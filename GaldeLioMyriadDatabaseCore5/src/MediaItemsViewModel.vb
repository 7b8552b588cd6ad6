Imports System.Collections.ObjectModel

''' <summary>
''' A list of media items, one of which may be selected (SelectedIndex, -1 for none).
''' </summary>
Public Class MediaItemsViewModel
    Inherits ObservableCollection(Of MediaItemViewModel)

    ''' <summary>
    ''' The item selected has changed; selectedItem is Nothing for none.
    ''' </summary>
    Public Event SelectedMediaItemChangedEvent(sender As MediaItemsViewModel, selectedItem As MediaItemViewModel)

    ''' <summary>
    ''' A media item dragged over the list or dropped on it; a handler sets Handled to refuse it.
    ''' </summary>
    Public Class DragDropEventArgs
        Inherits EventArgs

        Public Sub New(mediaItem As MediaItem)
            Me.MediaItem = mediaItem
        End Sub

        Public ReadOnly Property MediaItem As MediaItem

        Public Property Handled As Boolean
    End Class

    ''' <summary>
    ''' A media item is being dropped on the list, before it is added.
    ''' </summary>
    Public Event DragDropPreviewEvent(sender As MediaItemsViewModel, e As DragDropEventArgs)

    ''' <summary>
    ''' A media item is being dragged over the list.
    ''' </summary>
    Public Event DragOverPreviewEvent(sender As MediaItemsViewModel, e As DragDropEventArgs)

    Public Sub New(items As IEnumerable(Of MediaItemViewModel))
        MyBase.New(items)
    End Sub

    Private _SelectedIndex As Integer = -1
    Public Property SelectedIndex As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(value As Integer)
            If value = _SelectedIndex Then Exit Property
            _SelectedIndex = value
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(SelectedIndex)))
            RaiseEvent SelectedMediaItemChangedEvent(Me, If(value >= 0 AndAlso value < Count, Item(value), Nothing))
        End Set
    End Property

End Class
