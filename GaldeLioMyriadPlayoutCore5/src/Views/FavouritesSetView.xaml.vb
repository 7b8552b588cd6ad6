Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The application's current favourites set (ViewModel.CurrentSet) as keys: a key plays its
''' favourite.
''' </summary>
Partial Public Class FavouritesSetView

    ''' <summary>
    ''' WithEvents moves the Handles subscriptions to whichever model is assigned.
    ''' </summary>
    Private WithEvents _ViewModel As FavouritesModel

    Public Property ViewModel As FavouritesModel
        Get
            Return _ViewModel
        End Get
        Set(value As FavouritesModel)
            _ViewModel = value
            ' A new model is shown at once, without waiting for its first event.
            ShowSet()
        End Set
    End Property

    Private Sub ShowSet() Handles _ViewModel.CurrentSetChanged, _ViewModel.CurrentSetFavouriteChanged
        ' The model's events can arrive off the UI thread, so the call is re-posted to the
        ' dispatcher.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf ShowSet))
            Return
        End If
        Dim currentSet = _ViewModel?.CurrentSet
        SetTitleText.Text = If(currentSet?.Title, "")
        ' Clearing the source first makes the list rebuild all its keys.
        FavouritesList.ItemsSource = Nothing
        ' The keys are ordered by Index; with no current set the list becomes empty.
        FavouritesList.ItemsSource = currentSet?.FavouritesList.OrderBy(Function(f) f.Index).ToList()
    End Sub

    Private Sub FavouriteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim favourite = TryCast(DirectCast(sender, Button).DataContext, FavouriteItemViewModel)
        ' The favourite plays in the model's current PlayMode; a button whose DataContext is not a
        ' favourite does nothing.
        If favourite IsNot Nothing Then _ViewModel?.PlayFavourite(favourite, _ViewModel.PlayMode, False)
    End Sub

End Class
