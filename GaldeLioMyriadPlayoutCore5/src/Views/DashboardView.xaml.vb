Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands

''' <summary>
''' The station's QAE at a glance: its active items, each shown in the Smart Info tiles when
''' pressed.
''' </summary>
Partial Public Class DashboardView
    Implements IViewTileSmartInfoSource

    Public Sub New()
        InitializeComponent()
        ' The command raises DisplaySmartInfo with the pressed item and the tile's current
        ' StationId.
        ShowInSmartInfoCommand = New DelegateCommand(Of QaeLogItemViewModel)(
            Sub(item) RaiseEvent DisplaySmartInfo(Me, New IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs With {.Item = item, .StationId = StationId}))
    End Sub

    Public Event DisplaySmartInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs) Implements IViewTileSmartInfoSource.DisplaySmartInfo
    Public Event DisplayItemInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplayInfoItemEventArgs) Implements IViewTileSmartInfoSource.DisplayItemInfo

    Public ReadOnly Property ViewModel As New DashboardViewModel
    Public ReadOnly Property ShowInSmartInfoCommand As DelegateCommand(Of QaeLogItemViewModel)

    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Dashboard"
        End Get
    End Property

    Protected Overrides Sub OnQaeChanged(oldQae As QnxtAudioEngine, newQae As QnxtAudioEngine)
        ' The handler moves from the old engine to the new one, so only the current engine's list
        ' changes trigger a refresh.
        If oldQae IsNot Nothing Then RemoveHandler oldQae.ActiveItems.ListChanged, AddressOf ActiveItems_ListChanged
        If newQae IsNot Nothing Then AddHandler newQae.ActiveItems.ListChanged, AddressOf ActiveItems_ListChanged
        ' A Nothing engine clears the list.
        ViewModel.Refresh(newQae)
    End Sub

    Private Sub ActiveItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs)
        ' The list can change on another thread, so the refresh is marshalled onto the tile's
        ' thread; it reads the current Qae, not the sender.
        OnTileThread(Sub() ViewModel.Refresh(Qae))
    End Sub

End Class
