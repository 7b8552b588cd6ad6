Imports System.Collections.Specialized

''' <summary>
''' The engine's active items in play order: the first is the one playing (or next to play).
''' </summary>
<DataContract>
Public Class QaeItems

    Public Event QaeItemStateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs)
    Public Event ListChanged(sender As QaeItems, e As NotifyCollectionChangedEventArgs)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of QaeBaseItem))
        For Each item In items
            Add(item)
        Next
    End Sub

    <DataMember> Public Property QaeItems As New List(Of QaeBaseItem)

    Public ReadOnly Property ItemsCount As Integer
        Get
            SyncLock QaeItems
                Return QaeItems.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' A copy of the items, safe to walk while the engine changes them.
    ''' </summary>
    Public Function GetAllItems() As List(Of QaeBaseItem)
        SyncLock QaeItems
            Return QaeItems.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' The item at the index; Nothing when there is none there.
    ''' </summary>
    Public Function GetItem(index As Integer) As QaeBaseItem
        SyncLock QaeItems
            Return QaeItems.ElementAtOrDefault(index)
        End SyncLock
    End Function

    Public Sub Add(item As QaeBaseItem)
        SyncLock QaeItems
            QaeItems.Add(item)
        End SyncLock
        AddHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item))
    End Sub

    Public Function Remove(item As QaeBaseItem) As Boolean
        Dim index As Integer
        SyncLock QaeItems
            index = QaeItems.IndexOf(item)
            If index < 0 Then Return False
            QaeItems.RemoveAt(index)
        End SyncLock
        RemoveHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item, index))
        Return True
    End Function

    Public Sub Clear()
        For Each item In GetAllItems()
            Remove(item)
        Next
    End Sub

    Private Sub Item_StateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs)
        RaiseEvent QaeItemStateChangeEvent(sender, e)
    End Sub

End Class
