Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware.HardwareManagerBase

''' <summary>
''' Edits a device connection: the Hardware Service's address and port, and the device chosen from those the service has.
''' </summary>
Public Class HardwareServerDeviceWindow

    Private _DeviceReference As Integer

    Public Property ServerAddress As String
        Get
            Return AddressTextBox.Text.Trim()
        End Get
        Set(value As String)
            AddressTextBox.Text = value
        End Set
    End Property

    Public Property ServerPort As Integer
        Get
            Return CInt(Val(PortTextBox.Text))
        End Get
        Set(value As Integer)
            PortTextBox.Text = value.ToString()
        End Set
    End Property

    Public Property Description As String
        Get
            Return DescriptionTextBox.Text
        End Get
        Set(value As String)
            DescriptionTextBox.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The chosen device's reference at the service; setting it chooses that device in the list.
    ''' </summary>
    Public Property DeviceReference As Integer
        Get
            Return If(GetSelectedDeviceConfiguration()?.DeviceReference, _DeviceReference)
        End Get
        Set(value As Integer)
            _DeviceReference = value
            DevicesComboBox.SelectedItem = TryCast(DevicesComboBox.ItemsSource, List(Of DeviceBase))?.FirstOrDefault(Function(d) d.DeviceReference = value)
        End Set
    End Property

    Public Function GetSelectedDeviceConfiguration() As DeviceBase
        Return TryCast(DevicesComboBox.SelectedItem, DeviceBase)
    End Function

    ''' <summary>
    ''' Lists the devices of the service at ServerAddress:ServerPort, keeping the chosen one.
    ''' </summary>
    Public Sub UpdateDevicesList()
        Dim reference = DeviceReference
        Dim devices As List(Of DeviceBase)
        Using New WaitCursor
            devices = ServerConnection.QueryDevices(ServerAddress, ServerPort)
        End Using
        If devices Is Nothing Then MessageBox.Show($"The Hardware Service at {ServerAddress}:{ServerPort} can't be reached", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        DevicesComboBox.ItemsSource = devices
        DeviceReference = reference
    End Sub

    ''' <summary>
    ''' Clears the chosen device and the list, for a new connection.
    ''' </summary>
    Public Sub ResetDeviceName()
        DevicesComboBox.ItemsSource = Nothing
        _DeviceReference = 0
    End Sub

    Private Sub FindButton_Click(sender As Object, e As RoutedEventArgs)
        UpdateDevicesList()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrEmpty(ServerAddress) OrElse ServerPort <= 0 Then
            MessageBox.Show("Enter the server's address and port", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        DialogResult = True
    End Sub

End Class
