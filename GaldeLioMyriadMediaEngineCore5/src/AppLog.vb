Imports System.Collections.ObjectModel
Imports System.Threading

''' <summary>
''' The application's history log, newest last. Entries added on another thread are posted to
''' the thread that created the log (the UI thread when a window shows it).
''' </summary>
Public Class AppLog
    Inherits ObservableCollection(Of AppLogItemStruct)

    Private ReadOnly _Context As SynchronizationContext = SynchronizationContext.Current

    Public Overloads Sub Add(item As AppLogItemStruct)
        If _Context Is Nothing OrElse _Context Is SynchronizationContext.Current Then
            MyBase.Add(item)
        Else
            _Context.Post(Sub() MyBase.Add(item), Nothing)
        End If
    End Sub

    Public Overloads Sub Add(source As AppLogItemStruct.SourceTypeEnum, reference As String, details As String)
        Add(New AppLogItemStruct(source, reference, details))
    End Sub

End Class
