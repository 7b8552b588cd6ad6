' Drives an SRM mixer over a serial port, turning its status lines into fader, line and mic-live
' changes, and lighting its channel LEDs from media player events. StartConnection opens the port
' named in ConnectionSettings after StopConnection has reset every channel, then queues identity
' and status requests and the stored LED colours. Outgoing strings go through SendToMixer into a
' locked queue that a one-shot 100 ms timer drains one message per tick. Incoming bytes gather in
' _SerialBuffer, are split on carriage returns and reach MessageFromMixer one line at a time,
' where they are dispatched on a colon-tagged name or a two-character prefix.
Imports System.IO.Ports
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports DevComponents.WPF.Controls

Partial Public Class SRMMixer
        Inherits MixerInterface
        Implements IDisposable

#Region "*** Properties ***"

        ''' <summary>
        ''' There are nine channels: indices 0 to 3 are microphones and 4 to 7 carry Myriad players,
        ''' and the mixer's status lines are read as one hex digit per channel for all nine.
        ''' </summary>
        Public Overrides ReadOnly Property NumberChannels As Short = 9S
        Public Overrides ReadOnly Property FirstMicChannel As Short = 0S
        Public Overrides ReadOnly Property NumberMicChannels As Short = 4S
        Public Overrides ReadOnly Property FirstMyriadChannel As Short = 4S
        Public Overrides ReadOnly Property NumberMyriadChannels As Short = 4S
        Public Overrides ReadOnly Property MixerType As String = "SRM"

#End Region

#Region "*** Connection ***"

        ''' <summary>
        ''' Maps a media player event onto an LED. Player Reference 1 lands on channel 4 and
        ''' Reference 4 on channel 7; Reference 5 would give 8, which is outside 4 to 7, so that
        ''' event is ignored.
        ''' </summary>
        Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent

            Dim Channel As MediaPlayerBase = player

            Dim VirtualChannel As Integer = FirstMyriadChannel + Channel.Reference - 1

            If ModGeneral.IsInRange(VirtualChannel, FirstMyriadChannel, FirstMyriadChannel + NumberMyriadChannels - 1) Then

                ' A Started event that arrives while the player is closing turns the lamp off
                ' instead of going through the section logic below.
                If e.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.Started And Channel.State.ClosingInProgress = True Then

                    SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_OFF)

                Else
                    'Set the LED state
                    Select Case e.Action

                        Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed

                            'SRM needs no change for the playlist opening or hardware error but is recorded as flashing
                            SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_OFF)

                        Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued

                            'NOTE- and StopState.Completed seems to be being caught by the Closed event
                            SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_YELLOW)

                        ' A player that is not playing keeps its current lamp, and a PreIntro section
                        ' leaves it untouched.
                        Case MediaPlayerState.PlayerEventArgs.ActionEnum.Started, MediaPlayerState.PlayerEventArgs.ActionEnum.Paused

                            'Otherwise it comes down to on or off
                            If Channel.State.IsPlaying = True Then

                                ' The colour follows the playing section: PostIntro flashes
                                ' purple, Intro and Extro use their in-break colours and any other
                                ' section is plain green.
                                Select Case Channel.State.CurrentSection

                                    Case MediaPlayerState.CurrentSectionEnum.PreIntro
                                        'Do nothing as it will be set to whatever the Myriad Playout state is

                                    Case MediaPlayerState.CurrentSectionEnum.PostIntro
                                        SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_PURPLE_FLASH)

                                    Case MediaPlayerState.CurrentSectionEnum.Intro
                                        SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_GREEN_IN_BREAK)

                                    Case MediaPlayerState.CurrentSectionEnum.Extro
                                        SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_ORANGE_IN_BREAK)

                                    Case Else
                                        SetLEDColor(VirtualChannel, MixerInterface.ChannelState.LedColorEnum.LED_GREEN)

                                End Select

                            End If

                    End Select

                End If

            End If

        End Sub

        Private WithEvents _SerialPort As SerialPort

        ''' <summary>
        ''' Runs on the serial port's event thread. CRLF is replaced before a lone LF so that it
        ''' becomes one CR, not two. For example "AB" CR LF "CD" becomes "AB" CR "CD", which
        ''' dispatches "AB" and keeps "CD" until its CR arrives.
        ''' </summary>
        Private Sub _SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles _SerialPort.DataReceived

            Dim NewText As String = _SerialPort.ReadExisting()
            NewText = Replace(NewText, vbNewLine, vbCr)
            NewText = Replace(NewText, vbLf, vbCr)

            _SerialBuffer &= NewText

            'check if we have at least one full message yet
            Dim Ptr As Integer = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
            ' Loops because one read can hold several complete lines, and each line is removed
            ' from the buffer before it is handled.
            Do While Ptr >= 0

                Dim Message As String = _SerialBuffer.Substring(0, Ptr)
                _SerialBuffer = _SerialBuffer.Substring(Ptr + 1)
                MessageFromMixer(Message)

                Ptr = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
            Loop

        End Sub

        ''' <summary>
        ''' Returns False without touching the port when ConnectionSettings is empty, and False when
        ''' setting the port name or opening the port fails, reporting each failure through
        ''' ___BRDebug.
        ''' </summary>
        Public Overrides Function StartConnection() As Boolean

            Const DEBUGLEVEL As DebugMode = DebugMode.Normal

            ___BRDebug.EnterMethod2(DEBUGLEVEL)

            If String.IsNullOrEmpty(ConnectionSettings) Then

                ___BRDebug.ExitMethod("No connection string")
                Return False

            End If

            ' Closing any earlier port first also resets every channel state, so a reconnect
            ' starts from unknown faders and unlit LEDs.
            StopConnection()

            _SerialPort = New SerialPort

            With _SerialPort

                .ReceivedBytesThreshold = 1

                .BaudRate = 115200I
                .Parity = Parity.Even
                .DataBits = 8
                .StopBits = StopBits.One

                .ReadBufferSize = 1024
                .WriteBufferSize = 512

                .Handshake = Handshake.None

                Try
                    .PortName = ConnectionSettings
                Catch ex As Exception
                    ___BRDebug.ReportError(, $"setting the connection to the SRM to use {ConnectionSettings}", ex)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                End Try

                ' ArgumentOutOfRangeException derives from ArgumentException, so its handler must
                ' stay above the ArgumentException one to be reached.
                Try
                    .Open()
                Catch ex As UnauthorizedAccessException
                    ___BRDebug.ReportError(, "opening the connection to the SRM because the connection is already in use by another application", ex)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                Catch ex As ArgumentOutOfRangeException
                    ___BRDebug.ReportError(, "opening the connection to the SRM because the configuration is not valid", ex)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                Catch ex As ArgumentException
                    ___BRDebug.ReportError(, "opening the connection to the SRM because the COM Port specified cannot be found", ex)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                Catch ex As Exception
                    ___BRDebug.ReportError(, "opening the connection to the SRM", ex)
                    ___BRDebug.ExitMethod("failed")
                    Return False
                End Try

            End With

            ___BRDebug.Append("Sending SER,UID,VER Requests", DEBUGLEVEL)
            ' These calls only queue the requests, and the timer writes them about 100 ms apart.
            ' The SER, UID and VER replies come back as colon lines that MessageFromMixer stores.
            SendToMixer("SER:" & vbCr)
            SendToMixer("UID:" & vbCr)
            SendToMixer("VER:" & vbCr)

            ___BRDebug.Append("Requesting extended channel statuses", DEBUGLEVEL)
            SendToMixer("$C0" & vbCr)

            ' Sends the stored colour of channels 4 to 7, which StopConnection has just set to
            ' off, pausing the caller for 100 ms after each one.
            For VirtualChannel As Integer = FirstMyriadChannel To FirstMyriadChannel + NumberMyriadChannels - 1
                SendLEDColor(VirtualChannel, ChannelStates(VirtualChannel).LedColor)
                Threading.Thread.Sleep(100)
            Next VirtualChannel

            ___BRDebug.ExitMethod("Success")
            Return True

        End Function

        ''' <summary>
        ''' Holds received text that has not yet reached a CR, and it carries over between
        ''' DataReceived calls.
        ''' </summary>
        Private _SerialBuffer As String = ""

        ''' <summary>
        ''' SendToMixer and the timer handler run on different threads and share this queue, so
        ''' every access to it is taken under SyncLock on the queue itself.
        ''' </summary>
        Private ReadOnly _SendMessageQueue As New Queue(Of String)
        Private WithEvents _SendTimer As Timers.Timer

        ''' <summary>
        ''' A message is dropped while no port exists. Starting the timer on each call makes sure
        ''' the queue drains even after it had run dry.
        ''' </summary>
        Private Sub SendToMixer(sendString As String)

            If _SerialPort Is Nothing Then Exit Sub

            SyncLock _SendMessageQueue
                _SendMessageQueue.Enqueue(sendString)
            End SyncLock

            _SendTimer.Start()

        End Sub

        ''' <summary>
        ''' Sends one message per tick and restarts the one-shot timer only while more remain, so a
        ''' burst of requests goes out one every 100 ms. WriteLine also appends the port's NewLine,
        ''' a line feed by default, after the CR that each string already carries.
        ''' </summary>
        Private Sub _SendTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _SendTimer.Elapsed

            Try

                Dim MessageToSend As String
                SyncLock _SendMessageQueue
                    MessageToSend = _SendMessageQueue.Dequeue  'If nothing in the queue then go to the catch that catches InvalidOperationException
                End SyncLock

                Try

                    _SerialPort.WriteLine(MessageToSend)

                Catch ex As Exception

                    ' A failed write is reported and the message is not requeued, while the rest
                    ' of the queue keeps draining.
                    ___BRDebug.ReportError("sending a string to the SRM", ex)

                End Try

                SyncLock _SendMessageQueue
                    If _SendMessageQueue.HasItems Then _SendTimer.Start()
                End SyncLock

            Catch ex As InvalidOperationException

                'Nothing left in the queue

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Closes and disposes the port only when it is open, but drops the reference in every
        ''' case. All nine channels then go back to fader state NotSet, LED off and no fader state
        ''' received, and mic live is cleared.
        ''' </summary>
        Public Overrides Sub StopConnection()

            ___BRDebug.EnterMethod()

            If _SerialPort IsNot Nothing Then

                If _SerialPort.IsOpen Then
                    Try
                        _SerialPort.Close()
                        _SerialPort.Dispose()
                    Catch ex As Exception
                    End Try
                End If

                _SerialPort = Nothing

            End If

            'Set all faders to unknown
            For VirtualChannel As Integer = 0 To NumberChannels - 1
                With ChannelStates(VirtualChannel)
                    ProcessFaderStateChangeNotification(VirtualChannel, MixerInterface.ChannelState.FaderStateFlags.NotSet)
                    .LedColor = MixerInterface.ChannelState.LedColorEnum.LED_OFF
                    .FaderStateRecieved = False
                End With
            Next

            MicLiveActive = False

            ___BRDebug.ExitMethod("Success")

        End Sub

        ''' <summary>
        ''' Channel button presses, the #1 lines, act as triggers here, while fader state does not.
        ''' </summary>
        Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = True
        Protected Overrides ReadOnly Property UseFaderStateAsTrigger As Boolean = False

#End Region

#Region "*** Message Handling ***"

        ''' <summary>
        ''' Handles one line without its CR. A line holding a colon is an identity reply and never
        ''' reaches the two-character dispatch below; any other line is split into a prefix such as
        ''' "!C" and the body after it.
        ''' </summary>
        Public Sub MessageFromMixer(recieveString As String)

            If recieveString.Length = 0 Then Exit Sub

            Dim Pos As Integer
            Dim LineBody As String = ""

            If recieveString.Contains(":") = True Then

                ' BeforeToken is the name before the colon and AfterToken is the text from the
                ' position ParseLine leaves in Pos. Names other than SER, UID and VER are ignored.
                Dim BeforeToken As String = ModGeneral.ParseLine(recieveString, 0, ":", Pos)
                Dim AfterToken As String = ""

                If Pos > 0 Then
                    AfterToken = recieveString.Substring(Pos)
                End If

                Select Case BeforeToken.ToUpper()

                    Case "SER"

                        MixerSerialNumber = AfterToken

                    Case "UID"

                        MixerUID = AfterToken

                    Case "VER"

                        MixerFWVersion = AfterToken

                End Select

                Exit Sub

            End If

            If recieveString.Length > 2 Then
                LineBody = recieveString.Substring(2)
            End If

            Select Case Left(recieveString, 2).ToUpper()

                ' The body holds one hex digit per channel, and bit 8 set means the fader is open.
                ' Body "800000000" opens channel 0 and closes channels 1 to 8. A body shorter than
                ' 9 characters or of 18 or more is ignored, and a digit that cannot be read leaves
                ' its channel unchanged.
                Case "!B"  'External pin input used for mic on triggers

                    Const VIRTUAL_CHANNELS = 9
                    Dim Length As Integer = LineBody.Length

                    If Length < 2 * VIRTUAL_CHANNELS AndAlso Length >= VIRTUAL_CHANNELS Then

                        For VirtualChannel As Integer = 0 To NumberChannels - 1

                            Try

                                If (Convert.ToInt32(Mid(LineBody, VirtualChannel + 1, 1), 16) And &H8) Then
                                    FaderOpened(VirtualChannel)
                                Else
                                    FaderClosed(VirtualChannel)
                                End If

                            Catch ex As Exception
                            End Try

                        Next

                    End If

                Case "!C"  'Channel status and LTL

                    If LineBody.Length >= 10 Then

                        Dim VirtualChannel As Integer

                        For VirtualChannel = 0 To NumberChannels - 1

                            Try

                                If (Convert.ToInt32(Mid(LineBody, VirtualChannel + 1, 1), 16) And &H8) Then

                                    FaderLine2(VirtualChannel)

                                Else

                                    FaderLine1(VirtualChannel)

                                End If

                            Catch ex As Exception

                                FaderLine1(VirtualChannel)

                            End Try

                        Next

                        'Channel 10 is the mic live button, should be 0 for inactive or 1 for active, same as the virtual state so don't process as fader, 
                        'just save to send to the Myriad so we can trigger the Myriad event if needed 
                        Try
                            ' Any non-zero tenth digit counts as active, and a digit that is not
                            ' hex clears mic live.
                            MicLiveActive = (Convert.ToInt32(Mid(LineBody, 10, 1), 16) <> 0)
                        Catch
                            MicLiveActive = False
                        End Try

                    End If

                    ' Sent after every !C line, even one too short to parse.
                    SendToMixer("$B0" & vbCr)

                    Exit Sub

                ' The first body character is a 1-based channel digit, so "#13" gives channel 2.
                Case "#1"  'Channel button pressed triggers

                    Dim NewVal As Double = Val(Left(LineBody, 1)) - 1

                    ChannelButtonPressed(NewVal)

                ' "#23" opens fader 2. A non-digit or 0 makes Val give 0, so NewVal is -1, and the
                ' range check drops it.
                Case "#2"  'Mimic channel 1 fader open ON triggers

                    Dim NewVal As Double = Val(Left(LineBody, 1)) - 1

                    If (NewVal >= 0 And NewVal < NumberChannels) Then

                        FaderOpened(NewVal)

                    End If

                Case "#3"  'Mimic channel 1 fader open OFF triggers

                    Dim NewVal As Double = Val(Left(LineBody, 1)) - 1

                    If (NewVal >= 0 And NewVal < NumberChannels) Then

                        FaderClosed(NewVal)

                    End If

                Case "#4"  'Mimic channel 1 LED 1 ON triggers

                    Dim NewVal As Double = Val(Left(LineBody, 1)) - 1

                    If (NewVal >= 0 And NewVal < NumberChannels) Then

                        FaderLine1(NewVal)

                        SendLEDColor(NewVal, ChannelStates(NewVal).LedColor)

                    End If

                Case "#5"  'Mimic channel 1 LED 2 on triggers

                    Dim NewVal As Double = Val(Left(LineBody, 1)) - 1
                    If (NewVal >= 0 And NewVal < NumberChannels) Then

                        FaderLine2(NewVal)

                        SendLEDColor(NewVal, MixerInterface.ChannelState.LedColorEnum.LED_OFF)

                    End If

                ' Here the body digit is not a channel: 1 clears mic live, 2 sets it and any other
                ' value leaves it as it was.
                Case "#6"  'Number 9, 1=MicLive OFF 2=MicLive On

                    Dim NewVal As Double = Val(Left(LineBody, 1))

                    If NewVal = 1 Then

                        MicLiveActive = False

                    ElseIf NewVal = 2 Then

                        MicLiveActive = True

                    End If

            End Select

        End Sub

#End Region

#Region "*** Constructor and Dispose ***"

        ''' <summary>
        ''' Sets the default port to COM1 and builds the one-shot 100 ms send timer. SendToMixer
        ''' needs this timer, and it only queues once StartConnection has created the port.
        ''' </summary>
        Sub New(mediaEngine As MediaEngine, hardwareManager As Hardware.HardwareManager)

            MyBase.New(mediaEngine, hardwareManager)

            ConnectionSettings = "COM1"

            _SendTimer = New Timers.Timer(100) With {
                .AutoReset = False
            }

        End Sub

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' The cleanup runs only on the first call. The port is closed and disposed only when it is
        ''' open, and disposedValue is set even when disposing is False.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(disposing As Boolean)

            If Not disposedValue Then

                If disposing Then

                    If _SerialPort IsNot Nothing Then

                        If _SerialPort.IsOpen Then
                            Try
                                _SerialPort.Close()
                                _SerialPort.Dispose()
                            Catch ex As Exception
                            End Try
                        End If

                        _SerialPort = Nothing

                    End If

                End If

            End If
            disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class
