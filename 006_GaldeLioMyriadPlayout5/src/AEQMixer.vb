Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.MixerInterface
Imports GaldeLio.MyriadPlayoutCore5.MixerInterface.ChannelState
Imports DevComponents.WPF.Controls

''' <summary>
''' Channel indexes follow the layout declared below: indexes 0 to 3 are the microphone faders and 4
''' to 7 are the Myriad player faders, so all eight indexes in use are covered by NumberChannels.
''' </summary>
Public Class AEQMixer
    Inherits MixerInterface
    Implements IDisposable


    Public Overrides ReadOnly Property NumberChannels As Short = 8

    Public Overrides ReadOnly Property FirstMicChannel As Short = 0

    Public Overrides ReadOnly Property NumberMicChannels As Short = 4

    Public Overrides ReadOnly Property FirstMyriadChannel As Short = 4

    Public Overrides ReadOnly Property NumberMyriadChannels As Short = 4

    Public Overrides ReadOnly Property MixerType As String = "AEQ"

    ''' <summary>
    ''' Subtracted from the favourite number received over UDP to get the favourites index; at 0 the
    ''' number is used unchanged, so a received favourite 5 fires index 5.
    ''' </summary>
    Private Const FAVOURITES_GPI_BASE As Int32 = 0

    ''' <summary>
    ''' Maps each media player action onto the LED colour of that player's fader. Player Reference 1
    ''' maps to index 4 and Reference 4 to index 7; Reference 5 would give 8, which fails the range
    ''' check and is ignored.
    ''' </summary>
    Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
        With player
            Dim myriadIndex = FirstMyriadChannel + (player.Reference - 1)
            If Not IsInRange(myriadIndex, 0, NumberChannels - 1) Then Return
            ' A pause that happens while the player is closing turns the LED off instead of
            ' falling into the Paused case below. Both operands of And are always evaluated.
            If e.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.Paused And .State.ClosingInProgress Then
                SetLEDColor(myriadIndex, LedColorEnum.Black)
            Else

                Select Case e.Action

                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                        SetLEDColor(myriadIndex, LedColorEnum.Black)

                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued
                        SetLEDColor(myriadIndex, LedColorEnum.Yellow)

                    ' Start and pause only recolour the LED while the player reports it is
                    ' playing, and the colour depends on the section being played. PreIntro leaves
                    ' the previous colour in place.
                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Started, MediaPlayerState.PlayerEventArgs.ActionEnum.Paused
                        If .State.IsPlaying Then
                            Select Case .State.CurrentSection
                                Case MediaPlayerState.CurrentSectionEnum.PreIntro
                                    'Nothing to do;
                                Case MediaPlayerState.CurrentSectionEnum.Extro
                                    SetLEDColor(myriadIndex, LedColorEnum.Orange)
                                Case MediaPlayerState.CurrentSectionEnum.PostIntro
                                    SetLEDColor(myriadIndex, LedColorEnum.Purple)
                                Case MediaPlayerState.CurrentSectionEnum.Intro
                                    SetLEDColor(myriadIndex, LedColorEnum.Cyan)
                                Case Else
                                    'Green
                                    SetLEDColor(myriadIndex, LedColorEnum.Green)
                            End Select
                        End If
                End Select
            End If
        End With
    End Sub


    Private WithEvents _Favourites As FavouritesModel

    Private Sub _Favourites_CurrentSetChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetChangedEventArgs) Handles _Favourites.CurrentSetChanged
        Dim favouriteSet = e.FavouriteSet
    End Sub

    Private Sub _Favourites_CurrentSetFavouriteChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetKeyChangedEventArgs) Handles _Favourites.CurrentSetFavouriteChanged


    End Sub


    Private WithEvents _TcpConnection As TCPConnection

    ''' <summary>
    ''' Raw TCP bytes can arrive split or joined across events, so they are handed to ProcessBytes,
    ''' which buffers them until whole messages are available.
    ''' </summary>
    Private Sub _TcpConnection_RawBytesRecieved(sender As TCPConnection, e As TCPConnection.BytesReceivedEventArgs) Handles _TcpConnection.RawBytesRecieved
        ProcessBytes(e.Bytes)
    End Sub

    ''' <summary>
    ''' Any previous listener is stopped first, so calling this twice never leaves two sockets bound
    ''' to the same port. Port 0 means no listener at all. A bind failure is reported but the
    ''' function still returns True.
    ''' </summary>
    Private Function StartUdpClient(udpPort As Int32) As Boolean
        'Stop any existing Server.

        StopUdpClient()

        If udpPort = 0 Then Return True

        'Create a new clent, and start it listening

        _UDPCancellationTokenSource = New Threading.CancellationTokenSource

        Try
            _UDPClient = New UdpClient(New IPEndPoint(IPAddress.Any, udpPort))
            ' Runs as an Async Sub, so this call returns once the first ReceiveAsync is waiting
            ' and the loop then continues on its own.
            AcceptUdpConnections(_UDPClient, _UDPCancellationTokenSource.Token)
        Catch ex As Exception
            ReportError($"setting up the AEQ UDP Connection to listen for UDP messages on Port {udpPort.ToString}", ex, False)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The token is only checked between datagrams, so cancelling alone does not end a pending
    ''' receive. Closing the client is what makes the waiting ReceiveAsync throw, which ends the
    ''' loop through its Catch.
    ''' </summary>
    Private Function StopUdpClient() As Boolean

        'Stop the listenner and the accept loop
        If _UDPCancellationTokenSource IsNot Nothing Then
            _UDPCancellationTokenSource.Cancel()
            _UDPCancellationTokenSource = Nothing
        End If

        'Close and dipose the client
        If _UDPClient IsNot Nothing Then
            Try
                _UDPClient.Close()
                _UDPClient.Dispose()
            Catch ex As Exception
            End Try
            _UDPClient = Nothing
        End If

        Return True
    End Function

    Private _UDPClient As UdpClient
    Private _UDPCancellationTokenSource As Threading.CancellationTokenSource


    ''' <summary>
    ''' Expects datagrams of the form "AEQ_RUN:" followed by a favourite byte and a manual flag
    ''' byte. For example "AEQ_RUN:" + Chr(5) + Chr(1) fires favourite index 5, while a manual byte
    ''' of 0 is ignored. Any exception, including the one raised when the client is closed, stops
    ''' the loop for good.
    ''' </summary>
    Private Async Sub AcceptUdpConnections(client As UdpClient, ct As Threading.CancellationToken)

        While ct.IsCancellationRequested = False
            Try
                Dim udpConnectionResult = Await client.ReceiveAsync()
                Dim receivedString = Encoding.ASCII.GetString(udpConnectionResult.Buffer)
                If receivedString = vbNullString Then Continue While


                ' The prefix takes 8 characters, so 10 is the shortest length that also holds both
                ' data bytes. The match ignores case.
                If receivedString.Length >= 10 AndAlso receivedString.StartsWith("AEQ_RUN:", StringComparison.CurrentCultureIgnoreCase) Then
                    ' ASCII decoding turns bytes above 127 into "?" (63), which falls outside 1 to
                    ' 20 and so is ignored.
                    Dim favourite As Int16 = Asc(receivedString.Substring(8, 1))
                    Dim manual As Int16 = Asc(receivedString.Substring(9, 1))

                    If manual <> 0 Then
                        Select Case favourite
                            Case 1 To 20 'These are the favourites that we can run from the Jingle Pedal
                                Dim index = favourite - FAVOURITES_GPI_BASE
                                If _Favourites IsNot Nothing Then _Favourites.FireFavouriteByIndex(index)
                        End Select
                    End If
                End If

            Catch ex As Exception
                'Stop listening
                Exit While
            End Try
        End While
    End Sub

#Region "Sending Messages"

    Public Overrides Function StartConnection() As Boolean
        EnterMethod2()

        ' UDP listens on port 2001 for favourite triggers, while mixer traffic uses TCP port 2600
        ' with the stored connection settings.
        StartUdpClient(2001) 'The well-known port

        _TcpConnection = New TCPConnection(___BRDebug.DebugMode)
        ' The task returned by StartConnectionAsync is not awaited here.
        _TcpConnection.StartConnectionAsync(ConnectionSettings, 2600, False)

        'Initialise the LEDs
        For i = FirstMyriadChannel To FirstMyriadChannel + NumberMyriadChannels - 1
            ' Resends each Myriad channel's stored colour. The 100 ms sleep between channels
            ' blocks the caller for about 400 ms over the four channels.
            SendLEDColor(i, ChannelStates(i).LedColor)
            Threading.Thread.Sleep(100)
        Next

        ExitMethod()
        Return True
    End Function

    Private ReadOnly _SendMessageQueue As New Queue(Of String)

    ''' <summary>
    ''' Messages are dropped when there is no TCP connection. Otherwise they are queued and sent one
    ''' per timer tick, so successive messages are spaced at least 100 ms apart.
    ''' </summary>
    Private Sub SendToMixer(sendString As String)
        If _TcpConnection Is Nothing Then Return
        _SendMessageQueue.Enqueue(sendString)
        _SendTimer.Start()
    End Sub

    Private WithEvents _SendTimer As Timers.Timer

    ''' <summary>
    ''' The timer does not repeat, so each tick sends exactly one message. It is restarted only
    ''' while the queue still holds items, which ends the chain once the queue is drained.
    ''' </summary>
    Private Async Sub _SendTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _SendTimer.Elapsed

        Try
            'Dequeu the message, then pass it to the TCP client
            Dim stringToSend = _SendMessageQueue.Dequeue
            Try
                Await _TcpConnection.SendMessageAsync(stringToSend, True, Nothing)
            Catch ex As Exception
                ReportError("sending a string to the AEQ Mixer", ex, True)
            End Try

            ' A failed send is reported and the message is not requeued; the remaining messages
            ' are still sent.
            If _SendMessageQueue.HasItems Then _SendTimer.Start()
        Catch ex As InvalidOperationException
            'The queue was empty
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tears down TCP and UDP, then records every fader as closed with a black LED and no fader
    ''' state received. This leaves the channel model consistent for a later StartConnection.
    ''' </summary>
    Public Overrides Sub StopConnection()
        EnterMethod()

        'Stop and dispose the TCP connection
        If _TcpConnection IsNot Nothing Then
            If _TcpConnection.Status <> TCPConnection.StatusEnum.Disconnected Then
                _TcpConnection.StopConnection()
            End If
            _TcpConnection = Nothing
        End If

        'Stoip the udp client
        StopUdpClient()

        'Turn off all the LEDs
        For i = 0 To NumberChannels - 1
            With ChannelStates(i)
                ' Reporting CLOSED through the normal notification path lets the base class react
                ' as it would to a real fader closing.
                ProcessFaderStateChangeNotification(i, ChannelState.FaderStateFlags.CLOSED)
                .LedColor = LedColorEnum.Black
                .FaderStateRecieved = False
            End With
        Next

        MicLiveActive = False

        ExitMethod()
    End Sub

#End Region

#Region "Processing GPIs"

    ''' <summary>
    ''' Holds bytes not yet parsed as a complete message. It is accessed only under SyncLock in
    ''' ProcessBytes because TCP events may arrive on different threads.
    ''' </summary>
    Private ReadOnly _TcpBuffer As New List(Of Byte)

    Public ReadOnly Property BufferCount As Int32
        Get
            Return _TcpBuffer.Count
        End Get
    End Property

    Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = False

    Protected Overrides ReadOnly Property UseFaderStateAsTrigger As Boolean = False

    ''' <summary>
    ''' Parses as many complete messages as the buffer holds; a partial message stays buffered for
    ''' the next call. A message failing its checksum is still removed, so parsing moves on to the
    ''' next one. An unknown lead byte clears the whole buffer, discarding anything after it, to
    ''' resynchronise.
    ''' </summary>
    Public Sub ProcessBytes(newBytes As Byte())
        SyncLock _TcpBuffer
            _TcpBuffer.AddRange(newBytes)
            'Process any messages
            While _TcpBuffer.Count >= 4
                Select Case _TcpBuffer(0)
                    ' Fixed 4 bytes: type, channel index, state, checksum. For example 46 05 01
                    ' sums to 0x4C, and 0x4C Xor 0xAA = 0xE6, so 46 05 01 E6 opens fader 5.
                    Case &H46 'SPF
                        Dim channel As Byte = _TcpBuffer(1)
                        Dim state As Byte = _TcpBuffer(2)

                        If _TcpBuffer(3) = GetChecksum(_TcpBuffer.GetRange(0, 3).ToArray) AndAlso IsInRange(channel, 0, NumberChannels - 1) Then
                            'We are dealing with the SPF
                            If state <> 0 Then
                                FaderOpened(channel)
                            Else
                                FaderClosed(channel)
                            End If
                        End If
                        _TcpBuffer.RemoveRange(0, 4)

                    ' Variable length: type, ASCII channel name, zero terminator, state, checksum.
                    ' The bytes after the name and the terminator must both have arrived, hence
                    ' the Count check against indexOfZero + 3.
                    Case &H43 'SPC
                        Dim indexOfZero = _TcpBuffer.FindIndex(Function(b) b = 0)

                        If indexOfZero < 0 Then 'The string of bytes is not terminated yet; stop
                            Return
                        End If
                        If _TcpBuffer.Count < indexOfZero + 3 Then Return

                        ' The name lies between the type byte and the terminator; an immediately
                        ' following terminator gives an empty name.
                        Dim stringbytes As Byte() = _TcpBuffer.GetRange(1, indexOfZero - 1).ToArray
                        Dim channelString = ""
                        If stringbytes.Count > 0 Then channelString = Encoding.ASCII.GetString(stringbytes)
                        Dim channelState As Byte = _TcpBuffer(indexOfZero + 1)
                        Dim checksumIndex = indexOfZero + 2
                        'SPC = JAUNE_ON + Chr(texto) + Chr(&H0) + estado + chk + Chr(&HAF)

                        If _TcpBuffer(checksumIndex) = GetChecksum(_TcpBuffer.GetRange(0, checksumIndex).ToArray) Then

                            If channelString.StartsWith("Myr", StringComparison.CurrentCultureIgnoreCase) Then
                                ' Uses the number after the last space: "Myr 2" gives 2, which
                                ' maps to fader index 5 provided the media engine has at least two
                                ' players. A name without a number gives 0 and is rejected.
                                Dim channel = Val(channelString.Split(" ").LastOrDefault)
                                If _MediaEngine IsNot Nothing AndAlso (channel > 0 And channel <= _MediaEngine.MediaPlayers.Players.Count) Then 'This is a player
                                    If channelState <> 0 Then
                                        FaderOpened(FirstMyriadChannel + channel - 1)
                                    Else
                                        FaderClosed(FirstMyriadChannel + channel - 1)
                                    End If
                                End If

                            ElseIf channelString.StartsWith("Mic", StringComparison.CurrentCultureIgnoreCase) OrElse channelString.StartsWith("SMic", StringComparison.CurrentCultureIgnoreCase) Then
                                ' Microphone names map from 1 to fader index 0 onward. For example
                                ' "Mic 3" opens or closes fader index 2, and numbers above
                                ' NumberMicChannels are ignored.
                                Dim channel = Val(channelString.Split(" ").LastOrDefault)
                                If channel > 0 AndAlso channel <= NumberMicChannels Then 'This is a mic (SMic comes as we must not open Myriad 2&3

                                    If channelState <> 0 Then
                                        FaderOpened(FirstMicChannel + channel - 1)
                                    Else
                                        FaderClosed(FirstMicChannel + channel - 1)
                                    End If
                                End If
                            End If
                        End If
                        _TcpBuffer.RemoveRange(0, checksumIndex + 1)

                    ' Like the previous type, but with a channel byte after the type, so the
                    ' terminator search starts at index 2.
                    Case &H53
                        Dim indexOfZero = _TcpBuffer.FindIndex(2, Function(b) b = 0)

                        If indexOfZero < 0 Then 'The string of bytes is not terminated yet; stop
                            Return
                        End If
                        If _TcpBuffer.Count < indexOfZero + 3 Then Return

                        Dim channelNumber As Byte = _TcpBuffer(1)
                        Dim stringbytes As Byte() = _TcpBuffer.GetRange(2, indexOfZero - 1).ToArray
                        Dim channelString = ""
                        If stringbytes.Count > 0 Then channelString = Encoding.ASCII.GetString(stringbytes)
                        Dim channelState As Byte = _TcpBuffer(indexOfZero + 1)
                        Dim checksumIndex = indexOfZero + 2

                        If _TcpBuffer(checksumIndex) = GetChecksum(_TcpBuffer.GetRange(0, checksumIndex).ToArray) Then

                            If channelString.StartsWith("Myr", StringComparison.CurrentCultureIgnoreCase) Then
                                Dim channel = Val(channelString.Split(" ").LastOrDefault)
                                If _MediaEngine IsNot Nothing AndAlso (channel > 0 And channel <= _MediaEngine.MediaPlayers.Players.Count) Then 'This is a player
                                    ' The button press comes after opening and before closing, so
                                    ' in both cases it is reported while the fader is open.
                                    If channelState <> 0 Then
                                        FaderOpened(FirstMyriadChannel + channel - 1)
                                        ChannelButtonPressed(FirstMyriadChannel + channel - 1)
                                    Else
                                        ChannelButtonPressed(FirstMyriadChannel + channel - 1)
                                        FaderClosed(FirstMyriadChannel + channel - 1)
                                    End If
                                End If

                            ElseIf channelString.StartsWith("Mic", StringComparison.CurrentCultureIgnoreCase) OrElse channelString.StartsWith("SMic", StringComparison.CurrentCultureIgnoreCase) Then
                                Dim channel = Val(channelString.Split(" ").LastOrDefault)
                                If channel > 0 AndAlso channel <= NumberMicChannels Then

                                    If channelState <> 0 Then
                                        FaderOpened(FirstMicChannel + channel - 1)
                                    Else
                                        FaderClosed(FirstMicChannel + channel - 1)
                                    End If
                                End If
                                ' After any microphone change, mic-live is recomputed from all
                                ' microphone channels: it stays True while any one of indexes 0 to
                                ' 3 has the OPEN flag.
                                Dim newMicLiveState = False 'first assume all mics are closed
                                For i = 1 To NumberMicChannels 'If we find any mics that are open, then sset it fo c

                                    If ChannelStates(FirstMicChannel + i - 1).FaderState And FaderStateFlags.OPEN Then
                                        newMicLiveState = True
                                        Exit For
                                    End If
                                Next
                                MicLiveActive = newMicLiveState
                            End If
                        End If
                        _TcpBuffer.RemoveRange(0, checksumIndex + 1)

                    ' The trailer follows the checksum but is not consumed by the message cases,
                    ' so it is skipped here as its own one-byte item.
                    Case &HAF 'Trailer byte following the checksum
                        _TcpBuffer.RemoveRange(0, 1)

                    Case Else
                        _TcpBuffer.Clear()
                End Select
            End While

        End SyncLock
    End Sub

    ''' <summary>
    ''' Sums all bytes into an Int32, Xors with 0xAA and keeps the low byte; an empty array yields
    ''' 0. For example 0x46 + 0x05 + 0x01 = 0x4C gives 0xE6.
    ''' </summary>
    Public Function GetChecksum(bytes As Byte()) As Byte
        If bytes.Length = 0 Then Return 0
        Dim checkSum As Int32 = 0
        For Each b As Byte In bytes
            checkSum += b
        Next
        Return ((checkSum Xor &HAA) And &HFF)

    End Function

    Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
    End Sub

    Public Sub New(mediaEngine As MediaEngine, hardwareManager As Hardware.HardwareManager, favourites As FavouritesModel)
        MyBase.New(mediaEngine, hardwareManager)
        _Favourites = favourites
        ' AutoReset False makes each Start produce a single Elapsed event 100 ms later;
        ' _SendTimer_Elapsed relies on this to send one queued message per tick.
        _SendTimer = New Timers.Timer(100) With {.AutoReset = False}

    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call does the work; later calls skip straight to setting the flag again.
        If Not Me.disposedValue Then
            If disposing Then
                If _TcpConnection IsNot Nothing Then
                    If _TcpConnection.Status <> TCPConnection.StatusEnum.Disconnected Then
                        Try
                            ' Exceptions from stopping the connection are swallowed so disposal
                            ' always completes.
                            _TcpConnection.StopConnection()
                        Catch ex As Exception

                        End Try
                    End If
                    _TcpConnection = Nothing
                End If
            End If

        End If
        Me.disposedValue = True


    End Sub

    ''' <summary>
    ''' Calls the disposing overload with True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)

    End Sub

#End Region

End Class
