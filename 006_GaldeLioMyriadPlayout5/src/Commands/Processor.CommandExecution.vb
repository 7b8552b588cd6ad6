Imports System.Collections.ObjectModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Xml
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Entities
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
Partial Public Class Processor
  Inherits ProcessorBase

  '------------------------------------------------------------------------------
  Friend ReadOnly MetricsWatcher As New Metrics.ObjectWatcher(Me)

#Region "Serial"
  '------------------------------------------------------------------------------
  Private WithEvents _TcpListenerHost As TCPListenerHost

  ''' <summary>
  ''' Received from a TCP client
  ''' </summary>
  Private Sub _TcpListenerHost_ClientConnected(sender As TCPListenerHost, e As TCPListenerHost.ClientConnectedEventArgs) _
      Handles _TcpListenerHost.ClientConnected

  End Sub

  ''' <summary>
  ''' Received from a TCP client
  ''' </summary>
  Private Sub _TcpListenerHost_ClientDisconnected(sender As TCPListenerHost, e As TCPListenerHost.ClientConnectedEventArgs) _
      Handles _TcpListenerHost.ClientDisconnected

  End Sub

  '------------------------------------------------------------------------------
  Private WithEvents _SerialPort As IO.Ports.SerialPort
  ''' <summary>
  ''' Holds text received after the last carriage return, so a command split across several
  ''' DataReceived events is joined before it is run.
  ''' </summary>
  Private _SerialBuffer As String = ""

  ''' <summary>
  ''' Received from the serial port
  ''' </summary>
  Private Sub _SerialPort_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) _
      Handles _SerialPort.DataReceived
    ' DataReceived is raised on a background thread, not the UI thread, so this handler must not
    ' touch UI-bound collections directly.
    Dim Tmp = _SerialPort.ReadExisting
    ' Remove control characters
    Tmp = Replace(Tmp, Chr(&H15), "")
    ' Convert cr's & lf's into just a cr
    Tmp = Replace(Tmp, vbCrLf, vbCr)
    ' CrLf must be replaced before Lf; in the other order each CrLf would become two crs. A CrLf
    ' split across two reads still gives an extra cr, which is dropped as a blank line below.
    Tmp = Replace(Tmp, vbLf, vbCr)
    ' Save on our buffer
    _SerialBuffer &= Tmp

    ' All complete lines from one read are sent as a single batch, joined by CrLf in the order
    ' they arrived.
    Dim Commands As New List(Of String)
    ' Look for next cr
    Dim CrPos = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
    ' Only text ending in a cr is taken; any trailing partial line stays in the buffer for the
    ' next event.
    Do While CrPos >= 0
      ' extract the complete line
      Dim Line = _SerialBuffer.Substring(0, CrPos)
      ' And remove it from the buffer
      _SerialBuffer = _SerialBuffer.Substring(CrPos + 1)
      ' Unless it is blank (ie. multiple crs)
      If Line > "" Then
        ' Check for Help commands
        Select Case Line.ToLower
          ' Help is answered straight back on the port, before any commands from the same read are
          ' run, and matching ignores case.
          Case "?", "help"
            ' Send help back
            _SerialPort.WriteLine(GetAvailableCommandsText)
          Case Else
            ' Perform the command
            Commands.Add(Line)
        End Select
      End If
      ' Look for next cr
      CrPos = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
    Loop

    ' If we have commands, combine them and process them
    If Commands.Count > 0 Then
      DoSerialCommandAsync(_SerialPort, String.Join(vbCrLf, Commands))
    End If
  End Sub

  '------------------------------------------------------------------------------
  Public Function StartSerialConnection(
    ByVal portName As String
  ) As Boolean
    Const EnterExitDebugMode = DebugMode.Normal
    ___BRDebug.EnterMethod2(EnterExitDebugMode, "", NameOf(StartSerialConnection),
                            "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 260)

    ' Recorded even when portName is empty and the method then fails.
    MetricsWatcher.TrackEvent(NameOf(StartSerialConnection),
                              Metrics.GetPropertiesFromPairsArray(
                                  NameOf(portName), portName
                              ), Nothing
    )

    ' This check runs before StopSerialConnection, so an empty name leaves any current port open.
    If String.IsNullOrEmpty(portName) Then
      ___BRDebug.ExitMethod("No portName")
      Return False
    End If

    ' stop anything we're currently running
    StopSerialConnection()

    ' Define a new serial port
    _SerialPort = New IO.Ports.SerialPort
    With _SerialPort
      ' A threshold of 1 can fire for single bytes; partial lines are handled by the buffer.
      .ReceivedBytesThreshold = 1 ' Fire a message when a any characters are received
      ' The sending device must also use 9600 baud, 8 data bits, no parity, one stop bit and no
      ' handshake.
      .BaudRate = 9600
      .Parity = IO.Ports.Parity.None
      .DataBits = 8
      .StopBits = IO.Ports.StopBits.One
      .ReadBufferSize = 4096
      .WriteBufferSize = 4096
      .Handshake = IO.Ports.Handshake.None

      Try
        ' If this or Open fails, the new unopened port stays in _SerialPort; StopSerialConnection
        ' copes with that because it checks IsOpen first.
        .PortName = portName
      Catch ex As Exception
        ___BRDebug.ReportError(Nothing, $"setting the Command Processor Serial Port to use {portName}", ex, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      End Try

      ' ArgumentOutOfRangeException inherits from ArgumentException, so it must be caught first or
      ' its message would never be reported.
      Try
        .Open()
      Catch ex As UnauthorizedAccessException
        ___BRDebug.ReportError(Nothing, "opening the Command Processor Serial Port because the connection is already in use by another application", ex, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      Catch ex As ArgumentOutOfRangeException
        ___BRDebug.ReportError(Nothing, "opening the Command Processor Serial Port because the configuration is not valid", ex, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      Catch ex As ArgumentException
        ___BRDebug.ReportError(Nothing, "opening the Command Processor Serial Port because the COM Port specified cannot be found", ex, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      Catch ex As Exception
        ___BRDebug.ReportError(Nothing, "opening the Command Processor Serial Port", ex, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      End Try
    End With

    ___BRDebug.ExitMethod("Success")
    Return True
  End Function

  '------------------------------------------------------------------------------
  Public Sub StopSerialConnection()
    If _SerialPort IsNot Nothing Then
      ' Close and Dispose errors are ignored so the reference is still cleared and a new port can
      ' be made.
      Try
        If _SerialPort.IsOpen Then
          _SerialPort.Close()
        End If
        _SerialPort.Dispose()
      Catch ex As Exception
      End Try
      Try
        _SerialPort = Nothing
      Catch ex As Exception
      End Try
    End If
  End Sub

#End Region

  '------------------------------------------------------------------------------
  Public Sub New()
    ' get current "min worker threads" value
    Dim TpMinWorkerThreads As Integer
    Dim TpMinCompletionPorts As Integer
    ' The completion port minimum is read only so it can be passed back unchanged; only worker
    ' threads are altered.
    System.Threading.ThreadPool.GetMinThreads(TpMinWorkerThreads, TpMinCompletionPorts)
    ' see if this is too low
    Dim Rv = BRRegistry.ReadDWord(
      BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE,
      "SOFTWARE\GaldeLio",
      "MyriadPlayout.ThreadPool.MinimumWorkerThreads",
      12)

    ' This only ever raises the minimum, and a registry value of 0 turns it off. With 12 as the
    ' default and a current minimum of 4, the minimum becomes 12. Commands run on the thread pool,
    ' which adds threads above the minimum only slowly.
    If (Rv > 0) And (TpMinWorkerThreads < Rv) Then
      ' set the minimum number of worker threads to the new value
      System.Threading.ThreadPool.SetMinThreads(Rv, TpMinCompletionPorts)
    End If
  End Sub

#Region "Currently running commands"

  '------------------------------------------------------------------------------
  Private ReadOnly _VisibleRunningCommands As New ObservableCollection(Of RunningCommandInfo)

  '------------------------------------------------------------------------------
  Public ReadOnly Property VisibleRunningCommands As ObservableCollection(Of RunningCommandInfo)
    Get
      Return _VisibleRunningCommands
    End Get
  End Property
  ''' <summary>
  ''' Use this to see if a command list control needs to be displayed
  ''' </summary>
  Private ReadOnly _RunningCommands As New ObservableCollection(Of RunningCommandInfo)

  '------------------------------------------------------------------------------
  Private Sub ExecutionerStatusChangeHandler(sender As Executioner, e As ExecutionerBase.StatusEventArgs)
    ' if it is not completed ...
    Select Case e.Status
      ' Only a final status goes on to logging and removal.
      Case ExecutionerBase.StatusEnum.Queued, ExecutionerBase.StatusEnum.Running
        ' ignore this change
        Exit Sub
    End Select

    ' find the corresponding CommandInfo
    Dim CmdInfo = (From X In _RunningCommands Where X.Executioner Is sender).FirstOrDefault

    ' now that this command is no longer running, remove it from the list of running commands
    If CmdInfo Is Nothing Then Exit Sub

    Try
      With CmdInfo
        ' if is never started running (ie it was completed immediatly), set the start time to "now"
        If .StartDateTimeUtc = Date.MinValue Then
          ' Stops the played duration being worked out from Date.MinValue.
          .StartDateTimeUtc = Date.UtcNow
        End If
        ' as long as it has started, set the end time as "now"
        .EndDateTimeUtc = Date.UtcNow

        ' Log any completed media items
        If (CmdInfo.MediaItem IsNot Nothing) AndAlso (My.Application.MediaEngine IsNot Nothing) Then
          ' create a new play log entry
          Dim PlayLogItem As New PlayLogItem(.MediaItem) With {
            .StartDateTimeUtc = CmdInfo.StartDateTimeUtc,
            .PlayedDuration = CmdInfo.EndDateTimeUtc - CmdInfo.StartDateTimeUtc
          }
          ' add a log type reference, if appropriate
          If .Source = CommandSourceEnum.Log Then PlayLogItem.LogReference = .SourceReference

          ' set the type of entry
          PlayLogItem.ContentType = MediaItem.ContentTypesEnum.Command
          ' and write the entry to the log
          My.Application.MediaEngine.AddLocalPlayLog(PlayLogItem)
        End If
      End With

      ' remove from main collection
      If My.Application?.Dispatcher Is Nothing Then
        _RunningCommands.Remove(CmdInfo)
        ' remove from visible collection if required
        If VisibleRunningCommands.Remove(CmdInfo) Then
          ' Raised only if the entry was really in the visible list.
          NotifyPropertyChanged(NameOf(HasVisibleRunningCommands))
        End If
      Else
        ' Invoke is synchronous, so the entry is gone from both collections before this handler
        ' returns. Bound ObservableCollections must be changed on the dispatcher thread.
        My.Application.Dispatcher.Invoke(
          Sub()
            ' remove from main collection
            _RunningCommands.Remove(CmdInfo)
            ' remove from visible collection if required
            If VisibleRunningCommands.Remove(CmdInfo) Then
              NotifyPropertyChanged(NameOf(HasVisibleRunningCommands))
            End If
          End Sub)
      End If
    Catch ex As Exception
    End Try

  End Sub

  '------------------------------------------------------------------------------
  Public ReadOnly Property HasVisibleRunningCommands As Boolean
    Get
      Return _VisibleRunningCommands.Count > 0
    End Get
  End Property

#End Region

  '------------------------------------------------------------------------------
  Public Overrides Function PerformCommand(
      commandText As String,
      commandCaption As String,
      source As CommandSourceEnum, sourceReference As Integer
  ) As ExecutionerBase
    Const EnterExitDebugMode = DebugMode.Maximum
    ___BRDebug.EnterMethod2(EnterExitDebugMode,
                            $"commandText: {If(commandText, "")}, commandCaption:{If(commandCaption, "")}, source:{source.ToString}, sourceReference:{sourceReference.ToString} ",
                            NameOf(PerformCommand),
                            "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 485)

    ' A blank command gets an Executioner that is already Completed with CommandNotFound. It is
    ' never added to the collections and never raises StatusChanged.
    If String.IsNullOrWhiteSpace(commandText) Then
      Dim Exec As New Executioner(Me) With {
        .Result = New PerformResult(PerformResult.ResultEnum.CommandNotFound),
        .Status = ExecutionerBase.StatusEnum.Completed
      }
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "Returning completed empty Executioner",
                             NameOf(PerformCommand),
                             "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 494)
      Return Exec
    End If

    ' create a new monitor class to track this command
    Dim CmdInfo As New RunningCommandInfo

    Dim HasMultipleLines As Boolean
    ' if it has a caption or more than 1 line of text, then we want it to be visible
    If commandCaption > "" OrElse Split(commandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf).Count > 1 Then
      HasMultipleLines = True
    End If

    With CmdInfo
      .CommandText = commandText
      .CommandCaption = commandCaption
      .Source = source
      .SourceReference = sourceReference
    End With

    ' add to collections if needed
    Dim Rv = PerformCommandInternal(CmdInfo, HasMultipleLines)

    ___BRDebug.ExitMethod2(DebugMode.Maximum, "",
                           NameOf(PerformCommand),
                           "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 517)
    Return Rv
  End Function

  '------------------------------------------------------------------------------
  Private Function PerformCommandInternal(newCommandInfo As RunningCommandInfo, addToVisible As Boolean) As ExecutionerBase
    Const EnterExitDebugMode = DebugMode.Maximum
    ___BRDebug.EnterMethod2(EnterExitDebugMode, "", NameOf(PerformCommandInternal),
                            "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 522)

    ' add to collections if needed
    With newCommandInfo
      ' Set before queueing, so the logged duration includes any wait before the command starts.
      .StartDateTimeUtc = Date.UtcNow
      Try
        ' Without a dispatcher the collections are changed on the calling thread.
        If My.Application?.Dispatcher Is Nothing Then
          ___BRDebug.Append("Adding to UI (direct)", DebugMode.Maximum, DebugIndent.None)
          _RunningCommands.Add(newCommandInfo)
          If addToVisible Then
            VisibleRunningCommands.Add(newCommandInfo)
            NotifyPropertyChanged(NameOf(HasVisibleRunningCommands))
          End If
        Else
          ___BRDebug.Append("Adding to UI (via dispatcher)", DebugMode.Maximum, DebugIndent.None)
          My.Application.Dispatcher.Invoke(
          Sub()
            _RunningCommands.Add(newCommandInfo)
            If addToVisible Then
              VisibleRunningCommands.Add(newCommandInfo)
              NotifyPropertyChanged(NameOf(HasVisibleRunningCommands))
            End If
          End Sub)
        End If
      Catch
      End Try

      ' create executioner to contain this command
      .Executioner = New Executioner(Me)
      ' The entry is already in _RunningCommands and the handler is attached before the task
      ' starts, so a quick completion is still found and removed.
      AddHandler .Executioner.StatusChanged, AddressOf ExecutionerStatusChangeHandler
      ___BRDebug.Append("Creating internal command task", DebugMode.Maximum, DebugIndent.None)

      ' Runs on the thread pool and does not wait; callers follow progress through the returned
      ' Executioner.
      Task.Run(
      Sub()
        ' activate the new command
        .Executioner.DoCommand(False, .CommandText,
                               .Source, .SourceReference)
      End Sub)

      ___BRDebug.ExitMethod2(DebugMode.Maximum, "",
                             NameOf(PerformCommandInternal),
                             "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 564)
      Return .Executioner
    End With
  End Function

  '------------------------------------------------------------------------------
  Public Overrides Function PerformMediaItemCommand(item As MediaItem, Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As ExecutionerBase
    Const EnterExitDebugMode = DebugMode.Maximum
    ___BRDebug.EnterMethod2(EnterExitDebugMode, $"commandText: {If(item?.ToString, "")}, source:{source.ToString}, sourceReference:{sourceReference.ToString} ",
                            NameOf(PerformMediaItemCommand),
                            "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 598)

    ' A missing item or blank CommandText gives a completed CommandNotFound Executioner, so
    ' nothing is logged.
    If (item Is Nothing) OrElse String.IsNullOrWhiteSpace(item.CommandText) Then
      Dim Exec As New Executioner(Me) With {
        .Result = New PerformResult(PerformResult.ResultEnum.CommandNotFound),
        .Status = ExecutionerBase.StatusEnum.Completed
      }
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "Returning completed empty Executioner",
                             NameOf(PerformMediaItemCommand),
                             "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 607)
      Return Exec
    End If

    ' create a new monitor class to track this command
    Dim CmdInfo As New RunningCommandInfo

    Dim HasMultipleLines As Boolean
    With CmdInfo
      ' The caption is never empty, so media item commands are always added to the visible list.
      ' For example, MediaId 1234 gives "Media Id: 1234".
      .CommandCaption = "Media Id: " & item.MediaId
      .CommandText = item.CommandText
      .MediaItem = item
      ' if it has a caption or more than 1 line of text, then we want it to be visible
      If .CommandCaption > "" OrElse Split(.CommandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf).Count > 1 Then
        HasMultipleLines = True
      End If
      .Source = source
      .SourceReference = sourceReference
    End With

    ' add to collections if needed
    Dim Rv = PerformCommandInternal(CmdInfo, HasMultipleLines)
    ___BRDebug.ExitMethod2(DebugMode.Maximum, "",
                           NameOf(PerformMediaItemCommand),
                           "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 630)
    Return Rv
  End Function

  '------------------------------------------------------------------------------
  Public Shared Function GetAllCommands() As List(Of CommandDetailsStructure)
    ' The list order follows these calls, and duplicates are not removed.
    Dim Rv As New List(Of CommandDetailsStructure)
    With Rv
      .AddRange(GetAllPlayersCommands())
      .AddRange(GetAllRecordersCommands())
      .AddRange(GetAllMediaCommands())
      .AddRange(GetAllFavouritesCommands())
      .AddRange(GetAllStationCommands())
      .AddRange(GetAllLogViewCommands())
      .AddRange(GetAllSegEditViewCommands())
      .AddRange(GetAllMediaItemInfoViewCommands())
      .AddRange(GetAllOnAirCommands())
      .AddRange(GetAllSplitsCommands())
      .AddRange(GetAllLogCommands())
      .AddRange(GetAllQaeCommands())
      .AddRange(GetAllHardwareCommands())
      .AddRange(GetAllExternalCommands())
      .AddRange(GetAllRemoteCommands())
      .AddRange(GetAllSystemCommands())
      .AddRange(GetAllNumberCommands())
      .AddRange(GetAllCommandsCommands())
    End With
    Return Rv
  End Function

End Class

End Namespace
