''' <summary>
''' Which location (a playout program: MyriadDatabaseBase.LocationId) controls a station on air,
''' kept in the database ([OnAirControl]) so that every program playing the station sees it. A
''' program that asks for control (RequestOnAirControl) gets it at once when no one has it or the
''' controller's lock level is 0; otherwise its request waits, and the controller, when it
''' releases control, passes it on to the program that asked. The other programs' changes are
''' seen by ReadCurrentController, which runs every second while DatabaseNotificationsEnabled.
''' </summary>
Public Class OnAirControl

    Private ReadOnly _Database As MyriadDatabaseBase
    Private ReadOnly _StationId As Integer
    Private ReadOnly _StateLock As New Object
    Private _Timer As Threading.Timer

    Friend Sub New(database As MyriadDatabaseBase, stationId As Integer)
        _Database = database
        _StationId = stationId
    End Sub

#Region "enums and events"

    ''' <summary>
    ''' released: another location controls the station, or none; requested: this one has asked
    ''' for control; controlled: this one controls it.
    ''' </summary>
    Public Enum StatusEnum
        released
        requested
        controlled
    End Enum

    ''' <summary>
    ''' How the program uses on-air control (it acts on it when it opens a station or its settings
    ''' change): not at all (Off), always in control (On), in control from the start (Exclusive),
    ''' following the controller (ControllerBasedOnControllerOverride), or standing in for a
    ''' studio system that decides (Emulating, DtmfVocon3200).
    ''' </summary>
    Public Enum ControlModeEnum
        Off
        [On]
        Exclusive
        ControllerBasedOnControllerOverride
        Emulating
        DtmfVocon3200
    End Enum

    Public Enum RequestReasonEnum
        ManuallySelected
        Button_on_console
        [Operator]
        RequestedViaCommand
        Pause
    End Enum

    Public Enum ReleaseReasonEnum
        TakenOff
        Button_on_console
        [Operator]
        RequestedViaCommand
        [Resume]
    End Enum

    ''' <summary>
    ''' IsControlRequested has changed.
    ''' </summary>
    Public Event IsControlRequestedChangedEvent(sender As OnAirControl)
    ''' <summary>
    ''' IsController has changed.
    ''' </summary>
    Public Event IsControllerChangedEvent(sender As OnAirControl)
    Public Event StatusChangedEvent(sender As OnAirControl, newStatus As StatusEnum)

#End Region

#Region "properties"

    Public Property ControlMode As ControlModeEnum

    ''' <summary>
    ''' Kept with control while this location has it: at 0 any other location that asks takes
    ''' control at once; above 0 it has to wait for control to be released.
    ''' </summary>
    Public Property LockLevel As Integer

    Public ReadOnly Property Status As StatusEnum

    ''' <summary>
    ''' This location controls the station.
    ''' </summary>
    Public ReadOnly Property IsController As Boolean

    ''' <summary>
    ''' This location controls the station, and another one has asked for control.
    ''' </summary>
    Public ReadOnly Property IsControlRequested As Boolean

    ''' <summary>
    ''' The control is read from the database every second, and its changes told.
    ''' </summary>
    Public Property DatabaseNotificationsEnabled As Boolean
        Get
            Return _Timer IsNot Nothing
        End Get
        Set(value As Boolean)
            If value = (_Timer IsNot Nothing) Then Exit Property
            If value Then
                _Timer = New Threading.Timer(Sub(state) ReadCurrentController(True), Nothing, 0, 1000)
            Else
                _Timer.Dispose()
                _Timer = Nothing
            End If
        End Set
    End Property

#End Region

#Region "methods"

    Public Sub RequestDatabaseNotifications()
        DatabaseNotificationsEnabled = True
    End Sub

    ''' <summary>
    ''' Takes control, or asks for it when another location holds it locked. True when this
    ''' location then controls the station or has asked for it.
    ''' </summary>
    Public Function RequestOnAirControl(reason As RequestReasonEnum, Optional silent As Boolean = False) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, $"station {_StationId}, location {_Database.LocationId}: {reason}")
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction(),
                  command As New SqlCommand("SELECT [ControllerLocationId], [LockLevel] FROM [OnAirControl] WHERE [StationId] = @StationId", connection, transaction)
                command.Parameters.AddWithValue("@StationId", _StationId)
                command.Parameters.AddWithValue("@LocationId", _Database.LocationId)
                command.Parameters.AddWithValue("@LockLevel", LockLevel)
                Dim controller As Integer = -1, controllerLockLevel As Integer
                Using reader As SqlDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        controller = reader.GetInt32(0)
                        controllerLockLevel = reader.GetInt32(1)
                    End If
                End Using
                If controller = -1 Then
                    command.CommandText = "INSERT INTO [OnAirControl] ([StationId], [ControllerLocationId], [RequestedByLocationId], [LockLevel]) VALUES (@StationId, @LocationId, 0, @LockLevel)"
                ElseIf controller = _Database.LocationId Then
                    command.CommandText = "UPDATE [OnAirControl] SET [LockLevel] = @LockLevel WHERE [StationId] = @StationId"
                ElseIf controller = 0 OrElse controllerLockLevel = 0 Then
                    command.CommandText = "UPDATE [OnAirControl] SET [ControllerLocationId] = @LocationId, [RequestedByLocationId] = 0, [LockLevel] = @LockLevel WHERE [StationId] = @StationId"
                Else
                    command.CommandText = "UPDATE [OnAirControl] SET [RequestedByLocationId] = @LocationId WHERE [StationId] = @StationId"
                End If
                command.ExecuteNonQuery()
                transaction.Commit()
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"requesting on-air control of station {_StationId}", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        ReadCurrentController(silent)
        ExitMethod2(DbCoreShared.DebugMode, Status.ToString())
        Return Status <> StatusEnum.released
    End Function

    ''' <summary>
    ''' Gives up control, to the location that asked for it if one did (else to none), or takes
    ''' back this location's request.
    ''' </summary>
    Public Sub ReleaseOnAirControl(reason As ReleaseReasonEnum, Optional silent As Boolean = False)
        EnterMethod2(DbCoreShared.DebugMode, $"station {_StationId}, location {_Database.LocationId}: {reason}")
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("UPDATE [OnAirControl] SET [ControllerLocationId] = [RequestedByLocationId], [RequestedByLocationId] = 0 WHERE [StationId] = @StationId AND [ControllerLocationId] = @LocationId; " &
                                            "UPDATE [OnAirControl] SET [RequestedByLocationId] = 0 WHERE [StationId] = @StationId AND [RequestedByLocationId] = @LocationId", connection)
                command.Parameters.AddWithValue("@StationId", _StationId)
                command.Parameters.AddWithValue("@LocationId", _Database.LocationId)
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"releasing on-air control of station {_StationId}", ex, silent)
        End Try
        ReadCurrentController(silent)
        ExitMethod2(DbCoreShared.DebugMode, Status.ToString())
    End Sub

    ''' <summary>
    ''' Reads who controls the station and who asks for it, and tells what changed for this
    ''' location.
    ''' </summary>
    Public Sub ReadCurrentController(silent As Boolean)
        Dim controller, requestedBy As Integer
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [ControllerLocationId], [RequestedByLocationId] FROM [OnAirControl] WHERE [StationId] = @StationId", connection)
                command.Parameters.AddWithValue("@StationId", _StationId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        controller = reader.GetInt32(0)
                        requestedBy = reader.GetInt32(1)
                    End If
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading on-air control of station {_StationId}", ex, silent)
            Exit Sub
        End Try
        Dim isController As Boolean = controller <> 0 AndAlso controller = _Database.LocationId
        Dim isControlRequested As Boolean = isController AndAlso requestedBy <> 0
        Dim status As StatusEnum = If(isController, StatusEnum.controlled, If(requestedBy <> 0 AndAlso requestedBy = _Database.LocationId, StatusEnum.requested, StatusEnum.released))
        Dim controllerChanged, requestedChanged, statusChanged As Boolean
        SyncLock _StateLock
            controllerChanged = isController <> _IsController
            requestedChanged = isControlRequested <> _IsControlRequested
            statusChanged = status <> _Status
            _IsController = isController
            _IsControlRequested = isControlRequested
            _Status = status
        End SyncLock
        If controllerChanged Then RaiseEvent IsControllerChangedEvent(Me)
        If requestedChanged Then RaiseEvent IsControlRequestedChangedEvent(Me)
        If statusChanged Then RaiseEvent StatusChangedEvent(Me, status)
    End Sub

#End Region

End Class
