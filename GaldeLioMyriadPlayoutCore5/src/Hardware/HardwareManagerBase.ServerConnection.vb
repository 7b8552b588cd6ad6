Namespace Hardware

    Partial Public MustInherit Class HardwareManagerBase

        ''' <summary>
        ''' The connection to one Hardware Service, at
        ''' net.tcp://address:port/GaldeLio.HardwareService5: registered, subscribed to the lines of
        ''' its devices that the manager reads, and called back with the service's events. It pings
        ''' the service every PingInterval; when the service has stopped or can't be reached it
        ''' connects again at each interval.
        ''' </summary>
        <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
        Public Class ServerConnection
            Implements IHardwareCallback

            ''' <summary>
            ''' The key that the service takes at Register.
            ''' </summary>
            Private Const RegistrationKey As String = "REGISTRATION_KEY_PLACEHOLDER"
            Private Shared ReadOnly PingInterval As TimeSpan = TimeSpan.FromSeconds(5)

            Private ReadOnly _Manager As HardwareManagerBase
            Private ReadOnly _Address As String
            Private ReadOnly _ConnectionReference As String
            Private ReadOnly _IdKey As String = Guid.NewGuid().ToString()
            Private _Factory As DuplexChannelFactory(Of IHardwareServer)
            Private _Channel As IHardwareServer
            Private _Handle As UInteger
            Private _IsConnected As Boolean
            Private _IsClosed As Boolean
            Private WithEvents _PingTimer As New Timers.Timer(PingInterval.TotalMilliseconds) With {.AutoReset = False}

            ''' <summary>
            ''' The lines it subscribes to: device reference and line index.
            ''' </summary>
            Friend ReadOnly Subscriptions As New List(Of Tuple(Of Integer, Integer))

            Friend Sub New(manager As HardwareManagerBase, serverAddress As String, serverPort As Integer, connectionReference As String)
                _Manager = manager
                _Address = $"{GaldeLio.HardwareServiceCore5.Hardware.ServerAddressPrefix}{serverAddress}:{serverPort}{GaldeLio.HardwareServiceCore5.Hardware.ServerAddressSuffix}"
                _ConnectionReference = connectionReference
            End Sub

            ''' <summary>
            ''' Registers with the service and subscribes to the lines; then pings it, or tries
            ''' again, every PingInterval.
            ''' </summary>
            ''' <returns>False when the service can't be reached or refuses the registration.</returns>
            Friend Function Connect(silentMode As Boolean) As Boolean
                ___BRDebug.EnterMethod2(DebugMode.Normal, _Address)
                If _IsClosed Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "closed")
                    Return False
                End If
                Abort()
                Try
                    Dim binding As New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue, .SendTimeout = TimeSpan.FromSeconds(10)}
                    _Factory = New DuplexChannelFactory(Of IHardwareServer)(New InstanceContext(Me), binding, New EndpointAddress(_Address))
                    _Channel = _Factory.CreateChannel()
                    Dim result As HardwareReturnCodeEnum = _Channel.Register(RegistrationKey, _ConnectionReference, _Handle, _IdKey)
                    If result <> HardwareReturnCodeEnum.OK Then Throw New CommunicationException($"the service refused the registration: {result}")
                    For Each line In Subscriptions
                        result = _Channel.Subscribe(_Handle, line.Item1, line.Item2)
                        If result <> HardwareReturnCodeEnum.OK Then ___BRDebug.Append($"Subscribing to device {line.Item1} line {line.Item2} at {_Address}: {result}")
                    Next
                    _IsConnected = True
                Catch ex As Exception
                    ___BRDebug.ReportError($"connecting to the Hardware Service at {_Address}", ex, silentMode)
                    _IsConnected = False
                End Try
                If Not _IsClosed Then _PingTimer.Start()
                ___BRDebug.ExitMethod2(DebugMode.Normal, If(_IsConnected, "connected", "not connected"))
                Return _IsConnected
            End Function

            Private Sub _PingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PingTimer.Elapsed
                If _IsConnected Then
                    Try
                        _IsConnected = _Channel.Ping(_Handle) = HardwareReturnCodeEnum.OK
                    Catch ex As Exception
                        ___BRDebug.ReportError($"pinging the Hardware Service at {_Address}", ex, True)
                        _IsConnected = False
                    End Try
                End If
                If _IsConnected Then
                    If Not _IsClosed Then _PingTimer.Start()
                Else
                    Connect(True)
                End If
            End Sub

            ''' <summary>
            ''' Unregisters and drops the connection for good.
            ''' </summary>
            Friend Sub Close()
                _IsClosed = True
                _PingTimer.Stop()
                If _IsConnected Then
                    Try
                        _Channel.UnRegister(_Handle)
                    Catch ex As Exception
                        ' The service has gone already: there is nothing to unregister from.
                    End Try
                End If
                _IsConnected = False
                Abort()
            End Sub

            ''' <summary>
            ''' Drops the channel (aborted: Mono's WCF doesn't close a duplex channel in time).
            ''' </summary>
            Private Sub Abort()
                If _Channel IsNot Nothing Then DirectCast(_Channel, ICommunicationObject).Abort()
                _Factory?.Abort()
            End Sub

            ''' <summary>
            ''' The devices the service at the address and port has (QueryHardware); Nothing when it can't be reached.
            ''' </summary>
            Public Shared Function QueryDevices(serverAddress As String, serverPort As Integer) As List(Of DeviceBase)
                Dim connection As New ServerConnection(Nothing, serverAddress, serverPort, "")
                Try
                    connection._Factory = New DuplexChannelFactory(Of IHardwareServer)(New InstanceContext(connection), New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue, .SendTimeout = TimeSpan.FromSeconds(10)}, New EndpointAddress(connection._Address))
                    connection._Channel = connection._Factory.CreateChannel()
                    Return connection._Channel.QueryHardware()?.Devices
                Catch ex As Exception
                    ___BRDebug.ReportError($"querying the Hardware Service at {connection._Address}", ex, True)
                    Return Nothing
                Finally
                    connection.Abort()
                End Try
            End Function

#Region "Lines"

            ''' <summary>
            ''' Sets a line of a device of the service. The service sets, clears, pulses (for the
            ''' duration) and flashes lines; the playout's lamp states are set as those: On, IsOn and
            ''' HasAction light the lamp (Set), Error_Flash flashes it, Unconfigured puts it out.
            ''' </summary>
            ''' <returns>CommunicationError while the service is not connected.</returns>
            Public Function SetHardwareLine(deviceReference As Integer, lineIndex As Integer, newState As HardwareLineStateEnum, duration As TimeSpan) As HardwareReturnCodeEnum
                If Not _IsConnected Then Return HardwareReturnCodeEnum.CommunicationError
                Dim state As HardwareLineStateEnum = newState
                Select Case newState
                    Case HardwareLineStateEnum.IsOn, HardwareLineStateEnum.HasAction
                        state = HardwareLineStateEnum.Set
                    Case HardwareLineStateEnum.Error_Flash
                        state = HardwareLineStateEnum.Flash
                    Case HardwareLineStateEnum.Unconfigured
                        state = HardwareLineStateEnum.Clear
                End Select
                Try
                    Return _Channel.SetHardwareLine(_Handle, deviceReference, lineIndex, state, duration)
                Catch ex As Exception
                    ___BRDebug.ReportError($"setting device {deviceReference} line {lineIndex} at {_Address}", ex, True)
                    Return HardwareReturnCodeEnum.CommunicationError
                End Try
            End Function

            ''' <summary>
            ''' A line's state at the service; Invalid while the service is not connected.
            ''' </summary>
            Public Function GetLineState(deviceReference As Integer, lineIndex As Integer) As HardwareLineStateEnum
                If Not _IsConnected Then Return HardwareLineStateEnum.Invalid
                Try
                    Return _Channel.GetLineState(_Handle, deviceReference, lineIndex)
                Catch ex As Exception
                    ___BRDebug.ReportError($"reading device {deviceReference} line {lineIndex} at {_Address}", ex, True)
                    Return HardwareLineStateEnum.Invalid
                End Try
            End Function

#End Region

#Region "Callbacks"

            Public Sub HardwareEvents(clientIdKey As String, events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
                If clientIdKey = _IdKey Then _Manager.ReceiveEvents(Me, events)
            End Sub

            ''' <summary>
            ''' The service is stopping: the next ping interval connects again.
            ''' </summary>
            Public Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating
                ___BRDebug.Append($"The Hardware Service at {_Address} is stopping")
                _IsConnected = False
            End Sub

#End Region

        End Class

    End Class

End Namespace
