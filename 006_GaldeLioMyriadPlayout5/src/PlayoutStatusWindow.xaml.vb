' Shows a WPF status window whose bindable properties pass through the application's database,
' media engine and hardware manager, plus the connections of the first active station. On load it
' sets the language and title and copies the active stations into AllStations, which raises
' PropertyChanged. A shared command reuses any existing status window it finds or creates a new
' one, then brings it to the front.
Imports System.Windows
Imports GaldeLio.Common5.Metrics

Class PlayoutStatusWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Holding the watcher in a field keeps the object built around this window referenced for the
    ''' window's lifetime.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New WindowWatcher(Me)

    Public ReadOnly Property MyriadDatabase As MyriadDatabaseCore5.MyriadDatabase
        Get
            Return My.Application.MyriadDatabase
        End Get
    End Property

    Public ReadOnly Property MediaEngine As MyriadMediaEngineCore5.MediaEngine
        Get
            Return My.Application.MediaEngine
        End Get
    End Property

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1009:DeclareEventHandlersCorrectly")> Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _AllStations As List(Of ActiveStationInfo)
    Public Property AllStations As List(Of ActiveStationInfo)
        Set(value As List(Of ActiveStationInfo))
            ' List does not override Equals, so this compares references: a new list always
            ' notifies, and assigning the same instance again does not.
            If _AllStations Is Nothing OrElse Not _AllStations.Equals(value) Then
                _AllStations = value
                NotifyPropertyChanged("AllStations")
            End If
        End Set
        Get
            Return _AllStations
        End Get
    End Property

    Public ReadOnly Property HardwareManager As MyriadPlayoutCore5.Hardware.HardwareManager
        Get
            Return My.Application.HardwareManager
        End Get
    End Property

    Public ReadOnly Property OcpConnection As OcpConnection
        Get
            ' Uses the first station in the collection's enumeration order, and returns Nothing
            ' when there are no active stations.
            Return My.Application.ActiveStations.Values.FirstOrDefault?.Ocp
        End Get
    End Property

    Public ReadOnly Property MyriadNetworkConnection As MyriadNetConnection
        Get
            Return My.Application.ActiveStations.Values.FirstOrDefault?.Network
        End Get
    End Property

    Private Sub StatusWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name) 'Required to get RightToLeft to work
        Me.Title = My.Application.Info.ProductName & " Status"
        ' Copying into a new list gives the binding a snapshot and, being a new instance, always
        ' passes the setter's check.
        Me.AllStations = New List(Of ActiveStationInfo)(My.Application.ActiveStations.Values.ToList)
    End Sub

    Public Shared Property DisplayCommand As New Prism.Commands.DelegateCommand(Of System.Windows.Window)(AddressOf ExecuteDisplay)

    Public Shared Sub ExecuteDisplay(owner As Window)
        Dim win As PlayoutStatusWindow = HelperWpf.GetExistingWindow(Of PlayoutStatusWindow)("")

        If win Is Nothing Then
            win = New PlayoutStatusWindow
            ' Only a new window gets this owner; a reused window keeps the owner it had.
            win.Owner = owner
        End If

        win.Show()
        ' Show does not restore a minimized window, so it is set back to Normal before it is
        ' activated.
        If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
        win.BringIntoView()
        win.Activate()
    End Sub

End Class
