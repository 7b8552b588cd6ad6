Imports System.Collections.ObjectModel

Namespace Hardware

    ''' <summary>
    ''' A client of the Hardware Service (002's IHardwareServer, net.tcp with callbacks): one
    ''' connection to each service that the device connections name. It subscribes to the lines of
    ''' the assignments that take input and hands on the service's events for them (OnLineEvent),
    ''' and sets the lines of the status assignments. Each connection pings its service and
    ''' connects again when the service has gone.
    ''' </summary>
    Partial Public MustInherit Class HardwareManagerBase

#Region "Types"

        ''' <summary>
        ''' What a line does or shows. The settings name an assignment's element after it.
        ''' </summary>
        Public Enum LineAssignmentTypeEnum
            Player
            Recorder
            MediaItem
            LayoutButton
            Command
            Log
            Segueing
            QAE
            OAC
            Dashboard
            Favourite
            Other
            PlayerStatus
            RecorderStatus
            SegEditorStatus
            FavouriteStatus
            QAEStatus
            Onair
            OCP
            Network
        End Enum

        ''' <summary>
        ''' A line of a device connection: ConnectionReference is the connection's key in
        ''' DeviceConnections, LineIndex the line's index in the service's device.
        ''' </summary>
        Public Class LineAddress

            Public Sub New()
            End Sub

            Public Sub New(connectionReference As Integer, lineIndex As Integer)
                Me.ConnectionReference = connectionReference
                Me.LineIndex = lineIndex
            End Sub

            Public Property ConnectionReference As Integer
            Public Property LineIndex As Integer

            ''' <summary>
            ''' The address as the settings keep it, "connection:line": "0:12" is line 12 of
            ''' device connection 0.
            ''' </summary>
            Public Property AddressString As String
                Get
                    Return $"{ConnectionReference}:{LineIndex}"
                End Get
                Set(value As String)
                    Dim parts As String() = If(value, "").Split(":"c)
                    ConnectionReference = CInt(Val(parts(0)))
                    LineIndex = If(parts.Length > 1, CInt(Val(parts(1))), 0)
                End Set
            End Property

            ''' <summary>
            ''' A number that sorts addresses by connection, then line.
            ''' </summary>
            Public ReadOnly Property LineReference As Integer
                Get
                    Return ConnectionReference * 10000 + LineIndex
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return AddressString
            End Function

        End Class

        ''' <summary>
        ''' An assignment on a line. State is the state the playout last set the line to.
        ''' </summary>
        Public Class LineAssignment

            Public Sub New()
            End Sub

            Public Sub New(assignment As LineAssignmentBase)
                Me.Assignment = assignment
            End Sub

            Public Property Assignment As LineAssignmentBase
            Public Property Address As New LineAddress
            Public Property Description As String = ""
            Public Property State As HardwareLineStateEnum

            ''' <summary>
            ''' The device connection the line is on, as the hardware settings list it (they keep
            ''' only Address.ConnectionReference); Nothing until that list sets it.
            ''' </summary>
            Public Property DeviceConnection As DeviceConnection

            ''' <summary>
            ''' Whether an action or a display has been chosen for the line.
            ''' </summary>
            Public ReadOnly Property IsValid As Boolean
                Get
                    Return Assignment IsNot Nothing
                End Get
            End Property

        End Class

        ''' <summary>
        ''' A device of a Hardware Service: the service's address and port, and the device's
        ''' reference there. ServerConnection is the connection to the service while the manager
        ''' runs.
        ''' </summary>
        Public Class DeviceConnection

            Public Property ServerAddress As String = ""
            Public Property ServerPort As Integer = GaldeLio.HardwareServiceCore5.Hardware.DefaultPort
            Public Property DeviceReference As Integer
            Public Property Description As String = ""
            Public Property ServerConnection As ServerConnection

            ''' <summary>
            ''' The device as the service described it (its lines), when it was chosen from the service.
            ''' </summary>
            Public Property DeviceConfiguration As DeviceBase

            Public Function GetCopy() As DeviceConnection
                Return New DeviceConnection With {.ServerAddress = ServerAddress, .ServerPort = ServerPort, .DeviceReference = DeviceReference, .Description = Description, .DeviceConfiguration = DeviceConfiguration}
            End Function

            Public Overrides Function ToString() As String
                Return $"{Description} (device {DeviceReference} at {ServerAddress}:{ServerPort})"
            End Function

        End Class

#End Region

#Region "Properties"

        Private ReadOnly _ServerConnections As New Dictionary(Of String, ServerConnection)

        Public ReadOnly Property DeviceConnections As New Dictionary(Of Integer, DeviceConnection)
        Public ReadOnly Property LineAssignments As New ObservableCollection(Of LineAssignment)
        Public ReadOnly Property IsRunning As Boolean

#End Region

#Region "Start and stop"

        ''' <summary>
        ''' Connects to the services of the device connections, registered as connectionReference,
        ''' and subscribes to the lines of the assignments that take input. A service that can't be
        ''' reached now is tried again until StopHardwareManager.
        ''' </summary>
        ''' <returns>True when every service was reached.</returns>
        Public Async Function StartHardwareManagerAsync(connections As Dictionary(Of Integer, DeviceConnection), assignments As ObservableCollection(Of LineAssignment),
                                                        connectionReference As String, silentMode As Boolean) As Task(Of Boolean)
            ___BRDebug.EnterMethod2(DebugMode.Normal, connectionReference)
            _DeviceConnections = connections
            _LineAssignments = assignments
            For Each connection In connections.Values
                Dim key As String = $"{connection.ServerAddress}:{connection.ServerPort}"
                If Not _ServerConnections.ContainsKey(key) Then _ServerConnections(key) = New ServerConnection(Me, connection.ServerAddress, connection.ServerPort, connectionReference)
                connection.ServerConnection = _ServerConnections(key)
            Next
            For Each line In assignments.Where(Function(l) TakesInput(l))
                Dim connection As DeviceConnection = Nothing
                If connections.TryGetValue(line.Address.ConnectionReference, connection) Then
                    connection.ServerConnection.Subscriptions.Add(Tuple.Create(connection.DeviceReference, line.Address.LineIndex))
                End If
            Next
            _IsRunning = True
            Dim results As Boolean() = Await Task.WhenAll(_ServerConnections.Values.Select(Function(s) Task.Run(Function() s.Connect(silentMode))))
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"{results.Count(Function(r) r)} of {results.Length} services connected")
            Return results.All(Function(r) r)
        End Function

        ''' <summary>
        ''' Unregisters from the services and drops the connections.
        ''' </summary>
        Public Sub StopHardwareManager()
            ___BRDebug.EnterMethod2(DebugMode.Normal)
            For Each server In _ServerConnections.Values
                server.Close()
            Next
            _ServerConnections.Clear()
            _IsRunning = False
            ___BRDebug.ExitMethod2(DebugMode.Normal)
        End Sub

#End Region

#Region "Lines"

        ''' <summary>
        ''' The line type an assignment type needs: statuses are shown on output lines, the others
        ''' are read from input lines.
        ''' </summary>
        Public Shared Function GetAssignmentTypeRequiresLineType(assignmentType As LineAssignmentTypeEnum) As HardwareLineTypeEnum
            Select Case assignmentType
                Case LineAssignmentTypeEnum.PlayerStatus, LineAssignmentTypeEnum.RecorderStatus, LineAssignmentTypeEnum.SegEditorStatus, LineAssignmentTypeEnum.FavouriteStatus,
                     LineAssignmentTypeEnum.QAEStatus, LineAssignmentTypeEnum.Onair, LineAssignmentTypeEnum.OCP, LineAssignmentTypeEnum.Network
                    Return HardwareLineTypeEnum.Output
                Case Else
                    Return HardwareLineTypeEnum.Input
            End Select
        End Function

        Private Shared Function TakesInput(line As LineAssignment) As Boolean
            Return line.Assignment IsNot Nothing AndAlso GetAssignmentTypeRequiresLineType(line.Assignment.AssignmentType) = HardwareLineTypeEnum.Input
        End Function

        ''' <summary>
        ''' Sets the line (see ServerConnection.SetHardwareLine for the states).
        ''' </summary>
        ''' <returns>False when the line's device connection is unknown or its service is not
        ''' connected, or the service refused.</returns>
        Public Function SetHardwareLine(address As LineAddress, newState As HardwareLineStateEnum, duration As TimeSpan, reason As String) As Boolean
            ___BRDebug.Append($"Hardware line {address} to {newState} ({reason})", DebugMode.Maximum)
            Dim connection As DeviceConnection = Nothing
            If Not DeviceConnections.TryGetValue(address.ConnectionReference, connection) OrElse connection.ServerConnection Is Nothing Then Return False
            Return connection.ServerConnection.SetHardwareLine(connection.DeviceReference, address.LineIndex, newState, duration) = HardwareReturnCodeEnum.OK
        End Function

        ''' <summary>
        ''' The line's state at its service; Invalid when it can't be read.
        ''' </summary>
        Public Function GetHardwareLineState(address As LineAddress) As HardwareLineStateEnum
            Dim connection As DeviceConnection = Nothing
            If Not DeviceConnections.TryGetValue(address.ConnectionReference, connection) OrElse connection.ServerConnection Is Nothing Then Return HardwareLineStateEnum.Invalid
            Return connection.ServerConnection.GetLineState(connection.DeviceReference, address.LineIndex)
        End Function

        ''' <summary>
        ''' The service sends every line's changes: those of lines that input assignments are on
        ''' go to OnLineEvent, once for each such assignment.
        ''' </summary>
        Friend Sub ReceiveEvents(server As ServerConnection, events As List(Of HardwareEvent))
            For Each ev In events
                For Each line In LineAssignments.ToList()
                    Dim connection As DeviceConnection = Nothing
                    If DeviceConnections.TryGetValue(line.Address.ConnectionReference, connection) AndAlso connection.ServerConnection Is server AndAlso
                       connection.DeviceReference = ev.ServiceDeviceIndex AndAlso line.Address.LineIndex = ev.DeviceLineIndex AndAlso TakesInput(line) Then
                        OnLineEvent(line, ev)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' A line of an input assignment has changed.
        ''' </summary>
        Protected MustOverride Sub OnLineEvent(lineAssignment As LineAssignment, ev As HardwareEvent)

#End Region

    End Class

End Namespace
