Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Xceed.Wpf.DataGrid

''' <summary>
''' Searches the library (ViewModel) and lists the items found; several can be selected.
''' </summary>
Partial Public Class MediaLibraryView

    ''' <summary>
    ''' Carries the view model of the item the list had selected when it was double-clicked.
    ''' </summary>
    Public Class MediaItemLeftDoubleClickedArgs
        Inherits EventArgs
        Public ReadOnly Property Item As MediaItemViewModel
        Public Sub New(item As MediaItemViewModel)
            _Item = item
        End Sub
    End Class

    ''' <summary>
    ''' Raised after SelectedItem is updated, with new empty arguments, so handlers read the view's
    ''' selection rather than the arguments.
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs)
    Public Event MediaItemLeftDoubleClicked(sender As Object, e As MediaItemLeftDoubleClickedArgs)

    ''' <summary>
    ''' Counts every selected row, so it holds for a selection of several, not only SelectedItem.
    ''' </summary>
    Public ReadOnly Property HasSelectedItems As Boolean
        Get
            Return SearchResultsGrid.SelectedItems.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The extra columns' visibility is set from ShowExtraFields only here, so a later change shows
    ''' at the next StartTile.
    ''' </summary>
    Public Overrides Sub StartTile()
        MyBase.StartTile()
        Dim extra = If(ViewModel.ShowExtraFields, Visibility.Visible, Visibility.Collapsed)
        LengthColumn.Visibility = extra
        FileColumn.Visibility = extra
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        If ViewModel.SearchMediaCommand.CanExecute() Then ViewModel.SearchMediaCommand.Execute()
    End Sub

    Private Sub SearchResultsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SearchResultsGrid.SelectionChanged
        ' TryCast leaves SelectedItem Nothing when the grid has no selection or its item is not a
        ' MediaItemViewModel.
        SelectedItem = TryCast(SearchResultsGrid.SelectedItem, MediaItemViewModel)
        RaiseEvent SelectionChanged(Me, New DataGridSelectionChangedEventArgs)
    End Sub

    Private Sub SearchResultsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles SearchResultsGrid.MouseDoubleClick
        ' Only a left double-click with a selected item raises the event.
        If e.ChangedButton = MouseButton.Left AndAlso SelectedItem IsNot Nothing Then RaiseEvent MediaItemLeftDoubleClicked(Me, New MediaItemLeftDoubleClickedArgs(SelectedItem))
    End Sub

End Class
