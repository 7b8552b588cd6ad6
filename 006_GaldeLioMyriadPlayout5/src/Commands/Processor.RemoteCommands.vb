' Carries out remote-triggered commands: a verb string is matched case-insensitively to
' RemoteCommandTypeEnum, then its parameters are checked and the request is performed with a TCP
' message sender, a UdpClient or a WebClient. Every exit returns a PerformResult whose result code
' and message say how it ended, and each return is paired with a debug exit trace. Checks run in a
' fixed order: verb present, at least one parameter, then per-verb count, address or URL, port
' range, and finally message decoding. GetAllRemoteCommands supplies help entries for the same
' three verbs, with the parameter order the branches expect.
Option Strict On
Option Explicit On
Option Infer On

Namespace Commands

    Partial Public Class Processor
        Inherits GaldeLio.MyriadPlayoutCore5.Commands.ProcessorBase

#Region "Remote-Triggered Commands"
        '// Remote Command
        '// SendTCPMessage (ipAddress,ipPort,encodedMessage)
        '// SendUDPMessage (ipAddress,ipPort,encodedMessage)
        '// HttpGet (url)

        Friend Function HandleRemoteCommand(
                                      ByVal objectVerb As String,
                                      ByVal parametersArray() As String,
                                      ByVal commandCaption As String,
                                      ByVal reason As String) As GaldeLio.MyriadPlayoutCore5.Commands.PerformResult
            ' Used only as the timeout of the TCP send; the UDP and HTTP branches have no timeout
            ' of their own here.
            Const DEFAULT_TIMEOUT_SECONDS As Integer = 30
            ' Serves as the upper port bound for both the TCP and the UDP branch.
            Const MAX_UDP_PORT As Integer = 65535

            ' Entry trace; each return below first calls ExitMethod2, so the enter and exit traces
            ' stay balanced on every path.
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 20)

            ' A null, empty or whitespace-only verb is rejected before any parsing is tried.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, no Verb", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 23)
                Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                    GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CommandOrVerbNotSpecified, "No Verb")
            End If

            ' Parsing ignores case, so "httpget" selects HttpGet; the Boolean result of TryParse
            ' is ignored, and a verb that selects none of the three cases falls through to the
            ' invalid-verb result at the end.
            Dim ObjectVerbEnum As RemoteCommandTypeEnum = RemoteCommandTypeEnum.Unknown
            [Enum].TryParse(objectVerb, True, ObjectVerbEnum)

            ' This check runs before dispatch, so an unrecognised verb sent with no parameters
            ' reports missing parameters rather than an invalid verb.
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, no parameters", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 41)
                Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                    GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CommandParametersNotSpecified,
                                 "No parameters")
            End If
            Select Case ObjectVerbEnum
                Case RemoteCommandTypeEnum.SendTCPMessage
                    ' TCP needs address, port and message in that order; any items after the third
                    ' are ignored.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, not enough params", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 51)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CommandParametersNotSpecified,
                                         "parameters required: (ipAddress,ipPort,encodedMessage)")
                    End If

                    Dim RemoteIPAddress As String = parametersArray(0)
                    ' Val reads the leading number and ignores trailing text, so "9000abc" gives
                    ' 9000 and "abc" gives 0, which the range check then rejects. CInt rounds, so
                    ' "80.6" gives 81, and a value beyond the Integer range raises an
                    ' OverflowException here, outside any Try block.
                    Dim RemotePort As Integer = CInt(Val(parametersArray(1)))
                    Dim RemoteMessageToSend As String = parametersArray(2)

                    ' A blank address exits here, before the port is checked.
                    If String.IsNullOrWhiteSpace(RemoteIPAddress) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, no address", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 60)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SubsystemNotSpecified,
                                "the ipAddress was not specified")
                    End If
                    ' Port 0, which is what non-numeric text becomes, fails here, and the result
                    ' uses the same SubsystemNotSpecified code as a missing address.
                    If Not IsInRange(RemotePort, 1, MAX_UDP_PORT) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, invalid port", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 64)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SubsystemNotSpecified,
                            "the ipPort was not in the valid range of 1 to 65535")
                    End If
                    ' In VB a Nothing string compares as empty, so both an empty and a Nothing
                    ' message skip decoding. UrlDecode turns "%0D" into a carriage return and "+"
                    ' into a space, which is why the help notes ask for "%2B": "A+B%0D" is sent as
                    ' "A B" followed by CR. If decoding throws, the error is reported and the
                    ' undecoded text is sent.
                    If RemoteMessageToSend > "" Then
                        Try
                            RemoteMessageToSend = System.Net.WebUtility.UrlDecode(RemoteMessageToSend)
                        Catch ex As Exception
                            ___BRDebug.ReportError("decoding the remote TCP message string to send", ex, True)
                        End Try
                    End If

                    ' The sender takes the current debug mode; the Finally block below shuts it
                    ' down whichever way the Try ends.
                    Dim Sock As New TCPConnectionMessageSender(___BRDebug.DebugMode)

                    Try
                        With Sock
                            ' The terminator is cleared before sending, and the help notes suggest
                            ' putting line endings such as CR into the message itself as "%0D".
                            .TcpConnection.MessageTerminator = ""
                            ' Address, port, decoded message and the 30-second timeout go to
                            ' SendMessage; only a True return counts as success, with a message
                            ' such as "sent to host:9000".
                            If .SendMessage(RemoteIPAddress, RemotePort, RemoteMessageToSend, TimeSpan.FromSeconds(DEFAULT_TIMEOUT_SECONDS), True) = True Then
                                ___BRDebug.ExitMethod2(DebugMode.Normal, $"success", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 84)
                                Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                                    GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteSuccess,
                                    "sent to " & RemoteIPAddress & ":" & CStr(RemotePort))
                            End If
                        End With
                        ' Reached when SendMessage returns anything but True; the result names the
                        ' target so the caller can see where it failed.
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 87)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteFailure,
                            "failed send to " & RemoteIPAddress & ":" & CStr(RemotePort))
                    Catch ex As Exception
                        ' An exception from the send is turned into CompleteFailure with the
                        ' exception text as the message instead of propagating.
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed (exception): " & ex.Message, "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 94)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteFailure,
                            ex.Message)
                    Finally
                        ' Finally runs even after the Return statements above, so the sender is
                        ' shut down on success, on failure and on an exception.
                        Sock.Shutdown()
                        Sock = Nothing
                    End Try


                ' The UDP branch repeats the TCP parameter, address and port checks, so the two
                ' verbs accept the same parameter shapes and give the same error results.
                Case RemoteCommandTypeEnum.SendUDPMessage
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, not enough params", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 105)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CommandParametersNotSpecified,
                                         "parameters required: (ipAddress,ipPort,encodedMessage)")
                    End If

                    Dim RemoteIPAddress As String = parametersArray(0)
                    ' The port is parsed exactly as in the TCP branch: leading digits via Val,
                    ' non-numeric text becomes 0 and is rejected by the range check.
                    Dim RemotePort As Integer = CInt(Val(parametersArray(1)))
                    Dim RemoteMessageToSend As String = parametersArray(2)

                    If String.IsNullOrWhiteSpace(RemoteIPAddress) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, no address", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 114)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SubsystemNotSpecified,
                                "the ipAddress was not specified")
                    End If
                    If Not IsInRange(RemotePort, 1, MAX_UDP_PORT) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, invalid port", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 118)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SubsystemNotSpecified,
                            "the ipPort was not in the valid range of 1 to 65535")
                    End If
                    ' The same URL decoding as the TCP branch; on failure the raw text is sent.
                    If RemoteMessageToSend > "" Then
                        Try
                            RemoteMessageToSend = System.Net.WebUtility.UrlDecode(RemoteMessageToSend)
                        Catch ex As Exception
                            ___BRDebug.ReportError("decoding the remote udp message string to send", ex, True)
                        End Try
                    End If

                    ' This outer Try catches failures while creating the client or setting socket
                    ' options, before the inner Try and its Finally exist.
                    Try
                        'we use udp to send a message simply so (more or less) fire and forget
                        Dim udpClient As New System.Net.Sockets.UdpClient
                        ' Turning off exclusive use and setting ReuseAddress lets the bind below
                        ' share a local port that another socket may already hold.
                        udpClient.ExclusiveAddressUse = False
                        udpClient.Client.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, True)

                        Try
                            ' IPEndPoint with address 0 is the any-address endpoint; the local
                            ' bind uses the same port number as the destination. A bind failure is
                            ' only recorded, and sending goes ahead anyway.
                            Dim udpServerEndpoint As New System.Net.IPEndPoint(0, RemotePort)
                            udpClient.Client.Bind(udpServerEndpoint)
                        Catch ex As Exception
                            ___BRDebug.AppendException2(ex)
                        End Try

                        Try
                            With udpClient
                                ' ASCII encoding replaces each character outside 0 to 127 with
                                ' "?", so "é" goes out as one byte 0x3F, while a decoded "%0D"
                                ' becomes byte 13.
                                Dim b() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(RemoteMessageToSend)
                                ' This Send overload takes a host name or address string plus port
                                ' and returns the number of bytes sent, which appears in the
                                ' success message.
                                Dim bytesSent As Integer = .Send(b, b.Length, RemoteIPAddress, RemotePort)


                                'returns length of message in bytes (there should be an overload that gives just Boolean (True for success?)
                                If bytesSent >= 0 Then
                                    ' The success text includes the byte count, for example "sent
                                    ' 5 to host:9000" for a five-character message.
                                    ___BRDebug.ExitMethod2(DebugMode.Normal, $"success", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 163)
                                    Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                                        GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteSuccess,
                                        $"sent {bytesSent} to {RemoteIPAddress}:{RemotePort}")
                                End If
                            End With
                            ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 166)
                            Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteFailure,
                            $"failed send  to {RemoteIPAddress}:{RemotePort}")
                        Catch ex As Exception
                            ' Failures during resolution or sending end here as CompleteFailure
                            ' with the exception message.
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed (exception): " & ex.Message, "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 172)
                            Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteFailure,
                            ex.Message)
                        Finally
                            ' Closing in Finally releases the socket and its local bind on every
                            ' path out of the inner Try, including the Return statements.
                            udpClient.Close()
                            udpClient = Nothing
                        End Try
                    Catch ex As Exception
                        ' Reached only for exceptions raised before the inner Try, such as while
                        ' creating the client or setting socket options; it returns the same
                        ' CompleteFailure shape.
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed (exception): " & ex.Message, "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 181)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteFailure,
                            ex.Message)
                    End Try

                Case RemoteCommandTypeEnum.HttpGet
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, not enough params", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 189)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CommandParametersNotSpecified,
                                         "parameters required: (url)")
                    End If

                    ' Only the first parameter is used, and unlike the message branches it is
                    ' passed to the request as given, without URL decoding.
                    Dim RemoteUrl As String = parametersArray(0)

                    If String.IsNullOrWhiteSpace(RemoteUrl) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, no url", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 196)
                        Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SubsystemNotSpecified,
                                "the url was not specified")
                    End If
                    ' Using disposes the WebClient even though both paths inside return from the
                    ' method.
                    Using client As New System.Net.WebClient
                        Try
                            'content returned by the URL
                            Dim content As String = client.DownloadString(RemoteUrl)
                            ___BRDebug.ExitMethod2(DebugMode.Normal, $"success", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 203)
                            ' The downloaded body is passed as a third argument, so the caller
                            ' receives the response content as well as the "requested" message.
                            Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteSuccess,
                                                                                "requested " & RemoteUrl,
                                                                                          content)
                        Catch ex As Exception
                            ' Any exception from the download, including a WebException for an
                            ' unreachable host or an error status, becomes CompleteFailure with
                            ' its message.
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed (exception): " & ex.Message, "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 208)
                            Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.CompleteFailure,
                            ex.Message)
                        End Try
                    End Using
            End Select
            ' Reached when the parsed verb matched none of the three cases.
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed, unknown command", "HandleRemoteCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\RemoteCommands.vb", 217)
            Return New GaldeLio.MyriadPlayoutCore5.Commands.PerformResult(
                            GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SubsystemSpecifiedVerbNotUnderstood,
                            "invalid verb:" & objectVerb)

        End Function
#End Region


#Region "Help"
        ''' <summary>
        ''' Builds a new list on each call with one entry per verb handled above; the Verb strings
        ''' match the enum names that HandleRemoteCommand parses, and Parameters gives the
        ''' positional order the branches read.
        ''' </summary>
        Private Shared Function GetAllRemoteCommands() As List(Of GaldeLio.MyriadPlayoutCore5.Commands.CommandDetailsStructure)
            Return New List(Of GaldeLio.MyriadPlayoutCore5.Commands.CommandDetailsStructure) From
                {
                    New GaldeLio.MyriadPlayoutCore5.Commands.CommandDetailsStructure With
                    {
                        .Area = GaldeLio.MyriadPlayoutCore5.Commands.AreaEnum.RemoteCommand,
                        .Verb = "SendTCPMessage",
                        .Description = "Sends a string to a network location using TCP/IP",
                        .Parameters = "ipAddress,ipPort,encodedMessage",
                        .Notes = "Strings can be URL Encoded to enable sending of special characters like CR - %0D - so pluses should be specified as %2B"
                    },
                    New GaldeLio.MyriadPlayoutCore5.Commands.CommandDetailsStructure With
                    {
                        .Area = GaldeLio.MyriadPlayoutCore5.Commands.AreaEnum.RemoteCommand,
                        .Verb = "SendUDPMessage",
                        .Description = "Sends a string to a network location using UDP/IP",
                        .Parameters = "ipAddress,ipPort,encodedMessage",
                        .Notes = "Strings can be URL Encoded to enable sending of special characters like CR - %0D - so pluses should be specified as %2B"
                    },
                    New GaldeLio.MyriadPlayoutCore5.Commands.CommandDetailsStructure With
                    {
                        .Area = GaldeLio.MyriadPlayoutCore5.Commands.AreaEnum.RemoteCommand,
                        .Verb = "HttpGet",
                        .Description = "Call a URL with an HTTP Get",
                        .Parameters = "url",
                        .Notes = "The URL can be Encoded to enable sending of special characters like CR - %0D - so pluses should be specified as %2B"
                    }
            }

        End Function
#End Region

    End Class

End Namespace
