' Shows a single status window on demand. ExecuteDisplay reuses any existing
' EngineHostStatusWindow that is found, and otherwise creates one owned by the calling window. It
' then restores the window from minimized and brings it to the front. On load, the window follows
' the thread's culture and takes its title from the product name.
Imports System.ComponentModel
Imports System.Windows
Imports Prism.Commands
Imports GaldeLio.Common5

Public Class EngineHostStatusWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private ReadOnly _WindowWatcher As Object = New Metrics.WindowWatcher(Me)

    Public Shared Property DisplayCommand As New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)
    Public Shared Sub ExecuteDisplay(owner As Window)
        Dim w = GetExistingWindow(Of EngineHostStatusWindow)("")
        If w Is Nothing Then
            ' The owner doubles as DataContext, so the window's bindings resolve against the
            ' owning window.
            w = New EngineHostStatusWindow() With {.Owner = owner, .DataContext = owner}

        End If
        w.Show()
        If w.WindowState = WindowState.Minimized Then w.WindowState = WindowState.Normal
        w.BringIntoView()
        w.Activate()
    End Sub

    Private Sub StatusWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set the default Window language to the locale (Culture) of the calling thread.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        Me.Title = My.Application.Info.ProductName + " Status"
    End Sub
End Class
