' A WPF dialog for editing one hardware line assignment: the user picks a device, then one of its
' lines, then an assignment type drawn from the types that line supports. Choosing a type swaps in
' a new action object whose settings panel is picked by HWLineAssignmentTypeSelector. The combo
' box handlers edit _LineAssignment in place. _SettingLineAssignment tells the line handler when
' the LineAssignment setter is still raising notifications. OK closes the dialog only when the
' assignment reports itself valid.
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadPlayoutCore5

Friend Class HWLineAssignmentWindow
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Declared As Object, so the calls on it are bound at run time rather than checked at compile
    ''' time.
    ''' </summary>
    ReadOnly _WindowWatcher As Object = New WindowWatcher(Me)
    ''' <summary>
    ''' Every LineAssignmentTypeEnum value, built once in the constructor;
    ''' DeviceLinesCombobox_SelectionChanged filters it into ValidLineAssignments.
    ''' </summary>
    Dim _AllLineAssignments As ObjectModel.ObservableCollection(Of EnumComboItem)

    Dim _ValidLineAssignments As ObjectModel.ObservableCollection(Of EnumComboItem)
    Property ValidLineAssignments As ObjectModel.ObservableCollection(Of EnumComboItem)
        Get
            Return _ValidLineAssignments
        End Get
        Set(value As ObjectModel.ObservableCollection(Of EnumComboItem))
            ' ObservableCollection does not override Equals, so this compares references:
            ' assigning the same instance raises no notification, while any new collection does.
            If _ValidLineAssignments Is Nothing OrElse Not _ValidLineAssignments.Equals(value) Then
                _ValidLineAssignments = value
                NotifyPropertyChanged(NameOf(ValidLineAssignments))
            End If
        End Set
    End Property

    Dim _DeviceConnections As ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.DeviceConnection)
    Property DeviceConnections As ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.DeviceConnection)
        Get
            Return _DeviceConnections
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.DeviceConnection))
            If _DeviceConnections Is Nothing OrElse Not _DeviceConnections.Equals(value) Then
                _DeviceConnections = value
                NotifyPropertyChanged(NameOf(DeviceConnections))
            End If
        End Set
    End Property

    Dim _LineAssignment As Hardware.HardwareManagerBase.LineAssignment

    ''' <summary>
    ''' True only while the LineAssignment setter raises its notifications. It lets the line
    ''' handler, which those bindings may trigger, skip picking a default type.
    ''' </summary>
    Dim _SettingLineAssignment As Boolean = False

    Property LineAssignment As Hardware.HardwareManagerBase.LineAssignment
        Get
            Return _LineAssignment
        End Get
        Set(value As Hardware.HardwareManagerBase.LineAssignment)
            If _LineAssignment Is Nothing OrElse Not _LineAssignment.Equals(value) Then
                _SettingLineAssignment = True
                _LineAssignment = value
                NotifyPropertyChanged(NameOf(LineAssignment))
                NotifyPropertyChanged(NameOf(LineAssignmentType))
                _SettingLineAssignment = False
                ' Runs after the bindings have refreshed the combo boxes. If no type ended up
                ' selected, it selects the first valid one.
                If (AssignmentSubTypeComboBox.SelectedIndex < 0) And (AssignmentSubTypeComboBox.Items.Count > 0) Then
                    AssignmentSubTypeComboBox.SelectedIndex = 0
                End If
            End If
        End Set
    End Property

    Property LineAssignmentType As Hardware.HardwareManagerBase.LineAssignmentTypeEnum
        Get
            Dim lat As Hardware.HardwareManagerBase.LineAssignmentTypeEnum
            If _LineAssignment Is Nothing OrElse _LineAssignment.Assignment Is Nothing Then
                ' Yields -1 instead of throwing when there is no assignment yet.
                lat = -1
            Else
                lat = _LineAssignment.Assignment.AssignmentType
            End If
            Return lat
        End Get
        Set(value As GaldeLio.MyriadPlayoutCore5.Hardware.HardwareManagerBase.LineAssignmentTypeEnum)
            If _LineAssignment IsNot Nothing AndAlso _LineAssignment.Assignment IsNot Nothing Then
                Dim lat As Hardware.HardwareManagerBase.LineAssignmentTypeEnum = _LineAssignment.Assignment.AssignmentType

                ' An unchanged type returns early, so the existing object and its settings are
                ' kept.
                If lat.Equals(value) Then
                    Exit Property
                End If
            End If

            Dim oldAssign As Hardware.LineAssignmentBase = Nothing
            If _LineAssignment IsNot Nothing Then
                oldAssign = _LineAssignment.Assignment
            Else
                _LineAssignment = New Hardware.HardwareManagerBase.LineAssignment
            End If

            ' Replaces the action object with a fresh one for the new type. Copying Xml from the
            ' old object then carries its settings across.
            _LineAssignment.Assignment = Hardware.HardwareManager.GetHardwareActionClass(value)
            If _LineAssignment.Assignment IsNot Nothing AndAlso oldAssign IsNot Nothing Then
                _LineAssignment.Assignment.Xml = oldAssign.Xml
            End If

            NotifyPropertyChanged(NameOf(LineAssignmentType))
            ' Only the Assignment inside the same LineAssignment changed, so the presenter's
            ' binding is refreshed by hand to run the template selector again.
            AssignmentTypeContentPresenter.GetBindingExpression(ContentPresenter.ContentProperty).UpdateTarget()

        End Set
    End Property

    ''' <summary>
    ''' Fills the line list from the selected device, tries to reselect the current LineIndex, and
    ''' otherwise falls back to the first line. Any exception, including one from a null
    ''' _LineAssignment, clears the list.
    ''' </summary>
    Private Sub FillDeviceLines()
        If DevicesCombobox.SelectedIndex < 0 Then
            DeviceLinesCombobox.ItemsSource = Nothing
            Return
        End If
        Try
            Dim device As Hardware.HardwareManagerBase.DeviceConnection = _DeviceConnections.Item(DevicesCombobox.SelectedIndex)
            If device.DeviceConfiguration IsNot Nothing Then

                Dim desidx As Short = _LineAssignment.Address.LineIndex
                DeviceLinesCombobox.ItemsSource = device.DeviceConfiguration.Lines
                Try
                    ' If no line matches, the exception is ignored and SelectedIndex stays -1,
                    ' which the check below handles.
                    DeviceLinesCombobox.SelectedValue = desidx
                Catch ex As Exception

                End Try

                If (DeviceLinesCombobox.SelectedIndex < 0) And (DeviceLinesCombobox.Items.Count > 0) Then
                    DeviceLinesCombobox.SelectedIndex = 0
                End If
            Else
                DeviceLinesCombobox.ItemsSource = Nothing
            End If
        Catch ex As Exception
            DeviceLinesCombobox.ItemsSource = Nothing
        End Try

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Blocks closing until the assignment reports itself valid, leaving the dialog open for
        ' further edits.
        If Not _LineAssignment.IsValid Then
            MessageBox.Show("You have not fully configured this hardware line assignment", Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        _WindowWatcher.UserClickedOk()
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub


    Private Sub DevicesCombobox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles DevicesCombobox.SelectionChanged
        Me.FillDeviceLines()
    End Sub

    Private Sub DeviceLinesCombobox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles DeviceLinesCombobox.SelectionChanged

        If DeviceLinesCombobox.Items.Count < 0 Then
            Return

        ElseIf DeviceLinesCombobox.SelectedItem Is Nothing Then
            ' With no line selected, the index resets to 0 and the type list empties, so no type
            ' can be chosen.
            LineAssignment.Address.LineIndex = 0
            ValidLineAssignments = New ObjectModel.ObservableCollection(Of EnumComboItem)
        Else

            Dim selectedLine As HardwareServiceCore5.Line = DeviceLinesCombobox.SelectedItem

            LineAssignment.Address.LineIndex = selectedLine.LineIndex
            ' Keeps each type whose required line-type bits overlap the line's type through a
            ' bitwise And; a nonzero result counts as True. For example, a line type of 3 with a
            ' required type of 4 gives 0, so that type is excluded.
            ValidLineAssignments = New ObjectModel.ObservableCollection(Of EnumComboItem)((From lineItem In _AllLineAssignments Where (selectedLine.LineType And Hardware.HardwareManager.GetAssignmentTypeRequiresLineType(lineItem.EnumValue))).ToList())

            ' Skipped during the LineAssignment setter, because that setter applies the same
            ' default after its notifications finish.
            If Not _SettingLineAssignment AndAlso ((AssignmentSubTypeComboBox.SelectedIndex < 0) And (AssignmentSubTypeComboBox.Items.Count > 0)) Then
                AssignmentSubTypeComboBox.SelectedIndex = 0
            End If
        End If

    End Sub

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim lats As New ObjectModel.ObservableCollection(Of EnumComboItem)
        ' Wraps each enum value for display in the type combo box.
        For Each lat In [Enum].GetValues(GetType(Hardware.HardwareManagerBase.LineAssignmentTypeEnum))

            lats.Add(New EnumComboItem(lat))
        Next

        ' Sorted by the wrapped items themselves, not by their order in the enum.
        _AllLineAssignments = New ObjectModel.ObservableCollection(Of EnumComboItem)(lats.OrderBy(Function(x) x))

    End Sub


End Class

''' <summary>
''' Picks the settings template from the assignment's type name plus "Template", so a type named Foo
''' looks up the resource "FooTemplate". A missing resource makes FindResource throw, which returns
''' Nothing. So does a container that is not a FrameworkElement, because the TryCast leaves it
''' Nothing.
''' </summary>
Friend Class HWLineAssignmentTypeSelector
    Inherits DataTemplateSelector

    Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As System.Windows.DataTemplate
        Dim hwAssignment As Hardware.LineAssignmentBase = TryCast(item, Hardware.LineAssignmentBase)
        If hwAssignment Is Nothing Then
            Return Nothing
        Else
            Dim frameworkElement As FrameworkElement = TryCast(container, FrameworkElement)
            Try
                Return frameworkElement.FindResource(hwAssignment.AssignmentType.ToString & "Template")
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function
End Class
