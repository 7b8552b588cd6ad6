' Provides a modal WPF dialog for editing two lists: hardware device connections and line
' assignments, each held in an ObservableCollection and exposed as a property that raises
' PropertyChanged. Adding or editing opens a child dialog (HardwareServerDeviceWindow or
' HWLineAssignmentWindow) on a copy or a new object. The result is written into the collection
' only when that dialog returns True, so cancelling leaves the lists as they were. Each line
' assignment entering the collection has its DeviceConnection looked up by position in the device
' list, so the devices must be loaded before the lines. Editing and removing lines go through
' Prism DelegateCommands that are re-queried on every selection change.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.Hardware.HardwareManagerBase
Imports Prism.Commands
Imports Prism.Mvvm

Public Class HardwareSettingsWindow
    Implements INotifyPropertyChanged

    'Implementation of INotifyPropertyChanged:
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must match the property name exactly, or bound views will not refresh.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The field is typed As Object, so the UserClickedOk and UserClickedCancel calls are
    ''' late-bound and resolved only at run time.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New WindowWatcher(Me)   ' for the metrics of this window

    Private _DeviceConnections As ObservableCollection(Of DeviceConnection)
    Public Property DeviceConnections() As ObservableCollection(Of DeviceConnection)
        Get
            Return _DeviceConnections
        End Get
        Private Set(value As ObservableCollection(Of DeviceConnection))
            ' Replaces and notifies only when the new value differs by Equals; the first
            ' assignment always goes through because the field starts as Nothing.
            If (_DeviceConnections Is Nothing OrElse Not _DeviceConnections.Equals(value)) Then
                _DeviceConnections = value
                NotifyPropertyChanged("DeviceConnections")
            End If
        End Set
    End Property

    Private _LineAssignments As ObservableCollection(Of LineAssignment)
    Public Property LineAssignments() As ObservableCollection(Of LineAssignment)
        Get
            Return _LineAssignments
        End Get
        Private Set(value As ObservableCollection(Of LineAssignment))
            If (_LineAssignments Is Nothing OrElse Not _LineAssignments.Equals(value)) Then
                _LineAssignments = value
                NotifyPropertyChanged("LineAssignments")
            End If
        End Set
    End Property

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        ' Setting DialogResult to True closes the dialog and makes the caller's ShowDialog return
        ' True.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        DeviceConnections = New ObservableCollection(Of DeviceConnection)
        LineAssignments = New ObservableCollection(Of LineAssignment)
        ' The handler is attached to this particular collection instance, so replacing
        ' LineAssignments later would stop device lookups for new lines.
        AddHandler _LineAssignments.CollectionChanged, AddressOf LineAssignments_CollectionChanged

    End Sub

    Private Sub LineAssignments_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' The list shows each line's device: the connection at the place its ConnectionReference
        ' names.
        For Each line As LineAssignment In If(e.NewItems, New ArrayList)
            ' ElementAtOrDefault gives Nothing for an out-of-range reference, e.g.
            ' ConnectionReference 3 with only two connections; Replace actions also carry
            ' NewItems, so an edited line is looked up again, while Remove and Reset fall back to
            ' the empty ArrayList.
            line.DeviceConnection = _DeviceConnections.ElementAtOrDefault(line.Address.ConnectionReference)
        Next
    End Sub

    Private Sub HardwareSettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded
        ' Sorts the view rather than the collection, so lines show in LineReference order whatever
        ' order they were added in.
        LineAssignmentsListView.Items.SortDescriptions.Add(New SortDescription("Address.LineReference", ListSortDirection.Ascending))
        HelperWpf.RemoveWindowControlBoxes(Me)
    End Sub

#Region "Device Methods"
    Private Sub EditSelectedDevice()
        ' Edits a copy so a cancelled dialog leaves the stored connection untouched; callers check
        ' SelectedIndex >= 0 first.
        Dim copy As DeviceConnection = _DeviceConnections(ListDevices.SelectedIndex).GetCopy

        Dim window = New HardwareServerDeviceWindow
        window.Owner = Me
        window.ServerAddress = copy.ServerAddress
        window.ServerPort = copy.ServerPort
        ' Server address and port are set before the device list is updated, and the device
        ' reference is set only after it.
        window.UpdateDevicesList()
        window.Description = copy.Description
        window.DeviceReference = copy.DeviceReference
        If window.ShowDialog Then
            copy.ServerAddress = window.ServerAddress
            copy.ServerPort = window.ServerPort
            copy.Description = window.Description
            copy.DeviceReference = window.DeviceReference
            copy.DeviceConfiguration = window.GetSelectedDeviceConfiguration
            ' Assigning through the indexer raises a Replace change; SelectedIndex still holds
            ' because the child dialog was modal.
            _DeviceConnections(ListDevices.SelectedIndex) = copy
        End If
        window.Close()
        window = Nothing
    End Sub

    Public Sub AddDevice()
        ' These values only prefill the dialog; on OK every field shown is overwritten with the
        ' dialog's values.
        Dim newConnection As New DeviceConnection() With {
            .ServerAddress = "localhost",
            .ServerPort = 12542,
            .DeviceReference = 0,
            .Description = "Hardware Device on Localhost"
        }
        Dim win As New HardwareServerDeviceWindow
        win.Owner = Me
        win.ServerAddress = newConnection.ServerAddress
        win.ServerPort = newConnection.ServerPort
        win.Description = newConnection.Description
        win.ResetDeviceName()
        If win.ShowDialog Then
            newConnection.ServerAddress = win.ServerAddress
            newConnection.ServerPort = win.ServerPort
            newConnection.Description = win.Description
            newConnection.DeviceReference = win.DeviceReference
            DeviceConnections.Add(newConnection)
            MessageBox.Show("You will need to click OK to close this Hardware Settings Window (to save this new connection) before you can add any Lines that use it", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        win.Close()
        win = Nothing
    End Sub

    Public Sub RemoveSelectedDevice()
        If ListDevices.SelectedIndex >= 0 Then
            ' Removing shifts later connections down one position, so a line whose
            ' ConnectionReference is 2 out of three connections would find Nothing once index 0 is
            ' removed and it is looked up again.
            _DeviceConnections.RemoveAt(ListDevices.SelectedIndex)
        End If
    End Sub

    Private Sub ListDevices_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles ListDevices.MouseDoubleClick
        If ListDevices.SelectedIndex >= 0 Then
            EditSelectedDevice()
        End If
    End Sub

    Private Sub EditDeviceButton_Click(sender As Object, e As RoutedEventArgs) Handles editDeviceButton.Click
        If ListDevices.SelectedIndex >= 0 Then
            EditSelectedDevice()
        End If
    End Sub

    Private Sub AddDeviceButton_Click(sender As Object, e As RoutedEventArgs) Handles addDeviceButton.Click
        AddDevice()
    End Sub

    Private Sub RemoveDeviceButton_Click(sender As Object, e As RoutedEventArgs) Handles removeDeviceButton.Click
        RemoveSelectedDevice()
    End Sub

#End Region


#Region "Line Assignment Methods"

    ''' <summary>
    ''' Enabled only when the command parameter is not Nothing; see CanEditLineAssignment.
    ''' </summary>
    Property EditLineAssignmentCommand As DelegateCommand(Of LineAssignment) = New DelegateCommand(Of LineAssignment)(AddressOf EditLineAssignment, AddressOf CanEditLineAssignment)

    Private Function CanEditLineAssignment(lineAssignment As LineAssignment) As Boolean
        Return lineAssignment IsNot Nothing
    End Function

    Private Sub EditLineAssignment(lineAssignment As LineAssignment)
        If lineAssignment IsNot Nothing Then
            ' IndexOf returns -1 for an item not in the collection, and then nothing happens.
            Dim index As Integer = _LineAssignments.IndexOf(lineAssignment)
            If index >= 0 Then
                ' The dialog works on a clone; on OK the object it returns replaces the original
                ' at the same index, which raises CollectionChanged so its device is looked up
                ' again.
                Dim clone As LineAssignment = HardwareManager.GetCopyOfLineAssignment(lineAssignment)
                Dim window = New HWLineAssignmentWindow
                window.Owner = Me
                ' The child dialog receives this window's device collection so a line can be
                ' pointed at one of these connections.
                window.DeviceConnections = DeviceConnections
                window.LineAssignment = clone
                If window.ShowDialog Then
                    clone = window.LineAssignment
                    _LineAssignments.Item(index) = clone
                End If
                window.Close()
                window = Nothing
            End If
        End If
    End Sub

    Public Sub AddLineAssignment()
        Dim lineAssignment As New LineAssignment()
        Dim window = New HWLineAssignmentWindow
        window.Owner = Me
        window.DeviceConnections = DeviceConnections
        window.LineAssignment = lineAssignment
        If window.ShowDialog Then
            lineAssignment = window.LineAssignment
            ' Adding raises CollectionChanged, which fills in the line's DeviceConnection from its
            ' ConnectionReference.
            LineAssignments.Add(lineAssignment)
        End If
        window.Close()
        window = Nothing
    End Sub

    Property RemoveLineAssignmentCommand As DelegateCommand(Of LineAssignment) = New DelegateCommand(Of LineAssignment)(AddressOf RemoveLineAssignment, AddressOf CanEditLineAssignment)

    Public Sub RemoveLineAssignment(lineAssignment As LineAssignment)
        If lineAssignment IsNot Nothing Then
            ' Remove has no effect if the item is not in the collection.
            _LineAssignments.Remove(lineAssignment)
        End If
    End Sub

    Private Sub AddAssignmentButton_Click(sender As Object, e As RoutedEventArgs) Handles AddAssignmentButton.Click
        AddLineAssignment()
    End Sub

    Private Sub LineAssignmentsListView_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles LineAssignmentsListView.MouseDoubleClick
        ' SelectedItem is Nothing when nothing is selected, and EditLineAssignment then does
        ' nothing.
        EditLineAssignment(LineAssignmentsListView.SelectedItem)
    End Sub

    Private Sub LineAssignmentsListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LineAssignmentsListView.SelectionChanged
        ' DelegateCommand does not re-query on its own, so bound controls re-check
        ' CanEditLineAssignment only when this is raised.
        EditLineAssignmentCommand.RaiseCanExecuteChanged()
        RemoveLineAssignmentCommand.RaiseCanExecuteChanged()
    End Sub

#End Region

End Class
