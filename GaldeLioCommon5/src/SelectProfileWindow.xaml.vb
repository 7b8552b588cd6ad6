Imports System.Windows

''' <summary>
''' How SelectProfileWindow is shown.
''' </summary>
Public Class SelectProfileParams
    ''' <summary>
    ''' The user may add profiles.
    ''' </summary>
    Public Property AllowEditing As Boolean
    ''' <summary>
    ''' OK and Cancel to choose a profile; without them the window only lists (and edits) them.
    ''' </summary>
    Public Property ShowOkCancelButtons As Boolean = True
    ''' <summary>
    ''' The profile chosen at the start, and the one chosen at the end.
    ''' </summary>
    Public Property SelectedProfileName As String = ""
End Class

''' <summary>
''' Lists the profiles found in the locations given, to choose one and, when editing is allowed,
''' to add one (a profile folder with its settings file).
''' </summary>
Partial Public Class SelectProfileWindow

    Private ReadOnly _Locations As ProfileDescription.LocationTypeFlags

    Private Sub New(locations As ProfileDescription.LocationTypeFlags, params As SelectProfileParams)
        InitializeComponent()
        _Locations = locations
        NewProfilePanel.Visibility = If(params.AllowEditing, Visibility.Visible, Visibility.Collapsed)
        If Not params.ShowOkCancelButtons Then
            OkButton.Visibility = Visibility.Collapsed
            CancelButton.Content = "Close"
        End If
        ReadProfiles(params.SelectedProfileName)
    End Sub

    Private Sub ReadProfiles(selectedProfileName As String)
        ProfilesListBox.ItemsSource = Profiles.ReadAllProfiles(_Locations)
        ProfilesListBox.SelectedItem = ProfilesListBox.Items.Cast(Of ProfileDescription).FirstOrDefault(Function(p) String.Equals(p.ProfileName, selectedProfileName, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' The name of the profile chosen (also left in params.SelectedProfileName), or "" when the
    ''' user cancels or closes.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, locations As ProfileDescription.LocationTypeFlags, title As String, params As SelectProfileParams) As String
        params = If(params, New SelectProfileParams)
        Dim selectWindow As New SelectProfileWindow(locations, params) With {.Owner = owner, .Title = title}
        If Not selectWindow.ShowDialog() Then Return ""
        params.SelectedProfileName = DirectCast(selectWindow.ProfilesListBox.SelectedItem, ProfileDescription).ProfileName
        Return params.SelectedProfileName
    End Function

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        Dim name As String = SanitiseFilename(NewProfileTextBox.Text.Trim(), "")
        If name = "" OrElse Not New SharedSettings With {.ProfileName = name}.SaveProfile() Then Return
        NewProfileTextBox.Clear()
        ReadProfiles(name)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If ProfilesListBox.SelectedItem IsNot Nothing Then DialogResult = True
    End Sub

End Class
