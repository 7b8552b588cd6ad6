Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' Lets the user pick one of the database's enabled stations of a type.
''' </summary>
Public Class SelectStationWindow

    Public Class SelectStationParams
        ''' <summary>
        ''' The station selected at first.
        ''' </summary>
        Public Property SelectedStationId As Integer = -1
        ''' <summary>
        ''' Shows which location controls each station on air.
        ''' </summary>
        Public Property ShowOnAirInformation As Boolean
    End Class

    Private Sub New(stations As List(Of StationInfoViewModel), selectedStationId As Integer)
        InitializeComponent()
        StationsList.ItemsSource = stations
        StationsList.SelectedItem = If(stations.FirstOrDefault(Function(s) s.Model.StationId = selectedStationId), stations.FirstOrDefault())
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        If StationsList.SelectedItem IsNot Nothing Then DialogResult = True
    End Sub

    ''' <summary>
    ''' The StationId chosen; -1 when cancelled or the stations can't be read.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, db As MyriadDatabaseBase, stationType As StationInfo.StationTypeEnum, params As SelectStationParams) As Integer
        Dim infos = db.ReadStationInfos(stationType, False, False)
        If infos Is Nothing Then Return -1
        Dim stations = infos.Where(Function(s) s.IsEnabled).Select(Function(s) New StationInfoViewModel(s) With {
            .OnAirInformation = If(params.ShowOnAirInformation, db.ReadOnAirController(s.StationId, True), Nothing)}).ToList()
        Dim dlg As New SelectStationWindow(stations, params.SelectedStationId)
        If owner IsNot Nothing AndAlso owner.IsLoaded Then dlg.Owner = owner Else dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
        If dlg.ShowDialog() <> True Then Return -1
        Return CType(dlg.StationsList.SelectedItem, StationInfoViewModel).Model.StationId
    End Function

End Class
