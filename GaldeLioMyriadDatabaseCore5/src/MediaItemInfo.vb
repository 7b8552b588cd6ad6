Imports System.ComponentModel

''' <summary>
''' A piece of information about a media item, as the item editor lists them (in a
''' TrulyObservableCollection, which follows the changes of its items).
''' </summary>
Public Class MediaItemInfo
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
