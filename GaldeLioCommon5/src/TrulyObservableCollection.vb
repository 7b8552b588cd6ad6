Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' An ObservableCollection that also tells when a property of one of its items changes: it
''' raises ItemPropertyChangedEvent, and CollectionChanged as a Replace of the item by itself
''' with NotifyCollectionItemPropertyChangedEventArgs.
''' </summary>
Public Class TrulyObservableCollection(Of T As INotifyPropertyChanged)
    Inherits ObservableCollection(Of T)

    ''' <summary>
    ''' The CollectionChanged arguments of a change inside an item.
    ''' </summary>
    Public Class NotifyCollectionItemPropertyChangedEventArgs
        Inherits NotifyCollectionChangedEventArgs

        Public Sub New(item As Object, index As Integer)
            MyBase.New(NotifyCollectionChangedAction.Replace, item, item, index)
        End Sub
    End Class

    ''' <summary>
    ''' Raised with the item as sender.
    ''' </summary>
    Public Event ItemPropertyChangedEvent(sender As Object, e As PropertyChangedEventArgs)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of T))
        For Each item As T In items
            Add(item)
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        RemoveHandler Me(index).PropertyChanged, AddressOf Item_PropertyChanged
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each item As T In Me
            RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        Next
        MyBase.ClearItems()
    End Sub

    Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ItemPropertyChangedEvent(sender, e)
        OnCollectionChanged(New NotifyCollectionItemPropertyChangedEventArgs(sender, IndexOf(DirectCast(sender, T))))
    End Sub

End Class
