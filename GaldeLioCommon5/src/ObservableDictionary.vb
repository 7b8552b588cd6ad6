Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' A Dictionary that tells bindings when entries are added or removed (CollectionChanged as a
''' Reset, and PropertyChanged for Count, Keys and Values).
''' </summary>
Public Class ObservableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements INotifyCollectionChanged, INotifyPropertyChanged

    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Shadows Sub Add(key As TKey, value As TValue)
        MyBase.Add(key, value)
        OnChanged()
    End Sub

    Public Shadows Function Remove(key As TKey) As Boolean
        If Not MyBase.Remove(key) Then Return False
        OnChanged()
        Return True
    End Function

    Private Sub OnChanged()
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        For Each name As String In {"Count", "Keys", "Values"}
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Next
    End Sub

End Class
