Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' An ObservableCollection that also raises CollectionChanged (as a Replace of the item by
''' itself) when a property of one of its items changes.
''' </summary>
Public Class TrulyObservableCollection(Of T As INotifyPropertyChanged)
    Inherits ObservableCollection(Of T)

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
        Dim index As Integer = IndexOf(DirectCast(sender, T))
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, sender, sender, index))
    End Sub

End Class
