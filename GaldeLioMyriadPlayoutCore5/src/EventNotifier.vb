''' <summary>
''' An event of the station or the application for the subscribers of an <see cref="EventNotifier"/>:
''' where it came from, and its message (a notification message: a recording saved, items imported).
''' </summary>
Public Class EventNotificationStructure

    Public Enum SourceEnum
        Local = 0
        App
        Recorders
        QuickRecorder
    End Enum

    Public Sub New(source As SourceEnum, message As Object)
        _Source = source
        _Message = message
    End Sub

    Private ReadOnly _Source As SourceEnum
    Public ReadOnly Property Source As SourceEnum
        Get
            Return _Source
        End Get
    End Property

    Private ReadOnly _Message As Object
    Public ReadOnly Property Message As Object
        Get
            Return _Message
        End Get
    End Property

End Class

''' <summary>
''' Hands each notification sent to it to every subscriber subscribed to it.
''' </summary>
Public Class EventNotifier

    Private ReadOnly _Subscribers As New List(Of EventSubscriber)

    ''' <summary>
    ''' Tells every subscriber of the notification, in the order they subscribed.
    ''' </summary>
    Public Sub SendNotification(notification As EventNotificationStructure)
        EnterMethod2(DebugMode.Maximum, notification?.Source.ToString())
        Dim subscribers As EventSubscriber()
        SyncLock _Subscribers
            subscribers = _Subscribers.ToArray()
        End SyncLock
        For Each subscriber In subscribers
            subscriber.Notify(notification)
        Next
        ExitMethod2(DebugMode.Maximum, $"{subscribers.Length} subscribers")
    End Sub

    ''' <summary>
    ''' Lets every subscriber go; nothing sent afterwards reaches them.
    ''' </summary>
    Public Sub Shutdown()
        EnterMethod2(DebugMode.Normal)
        For Each subscriber In GetSubscribers()
            subscriber.Unsubscribe()
        Next
        ExitMethod2(DebugMode.Normal)
    End Sub

    Friend Sub Add(subscriber As EventSubscriber)
        SyncLock _Subscribers
            If Not _Subscribers.Contains(subscriber) Then _Subscribers.Add(subscriber)
        End SyncLock
    End Sub

    Friend Sub Remove(subscriber As EventSubscriber)
        SyncLock _Subscribers
            _Subscribers.Remove(subscriber)
        End SyncLock
    End Sub

    Private Function GetSubscribers() As EventSubscriber()
        SyncLock _Subscribers
            Return _Subscribers.ToArray()
        End SyncLock
    End Function

End Class

''' <summary>
''' A view's subscription to an <see cref="EventNotifier"/>: NotificationReceived tells of each
''' notification sent while it is subscribed.
''' </summary>
Public Class EventSubscriber

    Public Event NotificationReceived(sender As EventSubscriber, notification As EventNotificationStructure)

    Private _Notifier As EventNotifier

    ''' <summary>
    ''' Subscribes to the notifier, leaving the one subscribed to before.
    ''' </summary>
    Public Sub Subscribe(notifier As EventNotifier)
        Unsubscribe()
        _Notifier = notifier
        _Notifier?.Add(Me)
    End Sub

    Public Sub Unsubscribe()
        _Notifier?.Remove(Me)
        _Notifier = Nothing
    End Sub

    Friend Sub Notify(notification As EventNotificationStructure)
        RaiseEvent NotificationReceived(Me, notification)
    End Sub

End Class

''' <summary>
''' A notification message: a recording was saved as the media item.
''' </summary>
Public Class RecordingSavedNotificationMessage
    Public Sub New(mediaId As Integer)
        Me.MediaId = mediaId
    End Sub

    Public ReadOnly Property MediaId As Integer
End Class

''' <summary>
''' A notification message: files were imported into the media library at once (a Media Pack);
''' each tells its media id and whether it was imported.
''' </summary>
Public Class BulkItemsImportedNotificationMessage
    Public Sub New(items As IEnumerable(Of ImportFileDetailsClass))
        Me.Items = items.ToList()
    End Sub

    Public ReadOnly Property Items As List(Of ImportFileDetailsClass)
End Class
