Imports System.Collections.ObjectModel

''' <summary>
''' A list of items a player plays one after the other, identified as a whole by MediaId.
''' </summary>
<DataContract>
Public Class MediaList

    <DataMember> Public Property MediaId As Integer

    <DataMember> Public Property Items As New ObservableCollection(Of MediaItem)

    ''' <summary>
    ''' Whether the player that holds the list follows changes made to it after it was cued.
    ''' </summary>
    <DataMember> Public Property ObserveItemChanges As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A copy of the source list holding the same items.
    ''' </summary>
    Public Sub New(source As MediaList, observeItemChanges As Boolean)
        Me.New()
        MediaId = source.MediaId
        Me.ObserveItemChanges = observeItemChanges
        For Each item In source.Items
            Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Every entry of the list, stop points included.
    ''' </summary>
    Public ReadOnly Property FullCount As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' The length played of all the list's items.
    ''' </summary>
    Public ReadOnly Property TotalLength As TimeSpan
        Get
            Return TimeSpan.FromTicks(Items.Sum(Function(i) If(i.MediaLength Is Nothing, 0L, i.MediaLength.Length.Ticks)))
        End Get
    End Property

    Public Sub AddItem(item As MediaItem)
        Items.Add(item)
    End Sub

    Public Sub ClearItems()
        Items.Clear()
    End Sub

    Public Sub RemoveAllPauses()
        For Each item In Items.Where(Function(i) i.ContentType = MediaItem.ContentTypesEnum.Pause).ToList()
            Items.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' The list as one item: the list's MediaId and the first entry's content type.
    ''' </summary>
    Public Function SummaryMediaItem() As MediaItem
        Return New MediaItem With {.MediaId = MediaId,
                                   .ItemTitle = $"{Items.Count} items",
                                   .ContentType = If(Items.Count = 0, MediaItem.ContentTypesEnum.Audio, Items(0).ContentType)}
    End Function

End Class
