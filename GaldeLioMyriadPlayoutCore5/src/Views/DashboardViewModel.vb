Imports System.Collections.ObjectModel

''' <summary>
''' The QAE's active items, in play order, as the dashboard shows them.
''' </summary>
Public Class DashboardViewModel

    Public ReadOnly Property ActiveItemsViewModels As New ObservableCollection(Of QaeLogItemViewModel)

    ''' <summary>
    ''' Shows the engine's active items (none without an engine).
    ''' </summary>
    Public Sub Refresh(qae As QnxtAudioEngine)
        ActiveItemsViewModels.Clear()
        If qae Is Nothing Then Return
        For Each item In qae.ActiveItems.GetAllItems()
            ActiveItemsViewModels.Add(New QaeLogItemViewModel(item))
        Next
    End Sub

End Class
