Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Dispatches the action to the dispatcher of main thread
''' </summary>
Module DispatchService

    ''' <summary>
    ''' Blocks execution! Use only when absolutely necessary
    ''' </summary>
    Public Sub Invoke(ByVal action As Action)
        ' Without a WPF application or dispatcher, the action runs on the calling thread.
        Dim dispatchObject As Dispatcher = Application.Current?.Dispatcher
        If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess Then
            action.Invoke()
        Else
            dispatchObject.Invoke(action)
        End If
    End Sub

    ''' <summary>
    ''' Asynchronously dispatches the action to main thread
    ''' </summary>
    Public Sub InvokeAsync(ByVal action As Action)
        Dim dispatchObject As Dispatcher = Application.Current?.Dispatcher
        ' On the UI thread the action runs at once and synchronously rather than being queued.
        If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess Then
            action.Invoke()
        Else
            ' This is fire-and-forget, so exceptions surface on the dispatcher, not in the caller.
            dispatchObject.InvokeAsync(action)
        End If
    End Sub
End Module
