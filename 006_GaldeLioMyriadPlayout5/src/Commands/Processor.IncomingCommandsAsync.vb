Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.ExternalControl
Imports System.ServiceModel
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.IO.Ports
Imports System.Net.Sockets

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

#Region "Methods"

    ''' <summary>
    ''' Runs when the TCP listener delivers a batch of lines from one client. If any line is "?" or
    ''' "help" in any case, the client gets the command list and the whole batch is dropped,
    ''' including lines already gathered. Otherwise all lines are run together as one command text.
    ''' </summary>
    Private Async Sub _TcpListenerHost_MessageReceived(sender As TCPListenerHost, e As TCPListenerHost.MessagesReceivedEventArgs) _
        Handles _TcpListenerHost.MessagesReceived
        Dim combinedMessageString As String = ""

        For Each message As String In e.Messages
            Select Case message.ToLower()
                Case "?", "help"
                    Await sender.SendMessageAsync(e.Client.GetStream(), GetAvailableCommandsText())
                    Return
                Case Else
                    ' Each line keeps a trailing CRLF, so the lines "A" and "B" become "A" CRLF
                    ' "B" CRLF before they are executed.
                    combinedMessageString &= message & vbCrLf
            End Select
        Next

        ' This call is not awaited, so the handler returns while the command runs. The reply is
        ' written later to the same client stream by DoTcpCommandAsync.
        DoTcpCommandAsync(sender, combinedMessageString, e)
    End Sub

    ''' <summary>
    ''' Runs the joined text with TCPPort as its source and sends the serialized PerformResult back
    ''' to the client that sent the batch.
    ''' </summary>
    Private Async Sub DoTcpCommandAsync(sender As TCPListenerHost, combinedMessageString As String, e As TCPListenerHost.MessagesReceivedEventArgs)

        ' Queue the task and wait for the result.
        Dim result As PerformResult = Await Me.PerformCommandAsync(combinedMessageString, "", CommandSourceEnum.TCPPort, 0)
        Try   ' Added because tcpclient from enduser stopped abruptly
            Await sender.SendMessageAsync(e.Client.GetStream(), JsonConvert.SerializeObject(result))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Receives datagrams until the token is cancelled or a receive throws. Any exception ends the
    ''' loop for good. The token is not passed to ReceiveAsync, so cancellation is only noticed
    ''' after the next datagram arrives. No reply is ever sent back to the sender.
    ''' </summary>
    Private Async Sub AcceptUdpConnectionsAsync(client As UdpClient, ct As Threading.CancellationToken)
        Dim receive As UdpReceiveResult
        Dim tempString As String
        Do While ct.IsCancellationRequested = False
            Try
                receive = Await client.ReceiveAsync
                ' ASCII decoding turns any byte above 127 into a question mark.
                tempString = System.Text.ASCIIEncoding.ASCII.GetString(receive.Buffer)
                ' Under VB string comparison Nothing equals "", so only a non-empty datagram gets
                ' past this test.
                If tempString > "" Then
                    ' The command is tagged with COMPort as its source. The returned task is not
                    ' awaited, so the next receive starts at once and the command's result is
                    ' discarded.
                    PerformCommandAsync(tempString, "", CommandSourceEnum.COMPort, 0)
                End If
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Runs the text as a SerialPort-sourced command. The JSON result is written back to the same
    ''' port as one line, and any write error is ignored.
    ''' </summary>
    Private Async Sub DoSerialCommandAsync(sender As SerialPort, combinedMessageString As String)
        ' Queue the task and wait for the result.
        Dim result As PerformResult = Await Me.PerformCommandAsync(combinedMessageString, "", CommandSourceEnum.SerialPort, 0)
        Try
            sender.WriteLine(JsonConvert.SerializeObject(result))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' PerformCommand runs on a thread-pool thread. That thread then polls the returned executioner
    ''' until its Status is Completed and returns its Result. The loop has no delay, so the pool
    ''' thread stays busy for the whole run of the command. The caller only awaits that task and is
    ''' never blocked by it.
    ''' </summary>
    Public Overrides Async Function PerformCommandAsync(commandText As String, Optional commandCaption As String = "", Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As Task(Of PerformResult)
        Dim returnResult As PerformResult
        Dim tmpMsg As String

        'Start the runner immediately if possible otheriwse queue it

        ' Create a task to check the status.
        ' 2016-05-23 Rev 21134: Changed to allow confirmation of mediaitem deletion
        Dim performCommandTask As Task(Of PerformResult)
        ___BRDebug.EnterMethod2(DebugMode.Maximum, $"commandText: {If(commandText, "")}, commandCaption:{If(commandCaption, "")}, source:{source.ToString()}, sourceReference:{sourceReference.ToString()} ", "PerformCommandAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 464)
        tmpMsg = $"Creating command task"
        ___BRDebug.Append(tmpMsg, DebugMode.Maximum, DebugIndent.None)

        ' Task.Run moves both the synchronous PerformCommand call and the polling loop off the
        ' caller's thread.
        performCommandTask = Task(Of PerformResult).Run(Function()
                                                            Dim tmpExecutioner As ExecutionerBase
                                                            Dim foo As PerformResult

                                                            'Start the runner immediately if possible otheriwse queue it
                                                            tmpExecutioner = Me.PerformCommand(commandText, commandCaption, source, sourceReference)

                                                            ' An executioner of Nothing becomes a Failure result
                                                            ' instead of an exception.
                                                            If (tmpExecutioner Is Nothing) Then
                                                                Dim failMsg As String = "Failed to PerformMediaItemCommand"
                                                                ___BRDebug.Append(failMsg, DebugMode.Maximum, DebugIndent.None)
                                                                foo = New PerformResult(PerformResult.ResultEnum.Failure)
                                                            Else
                                                                ' Wait for the task to complete....
                                                                Do
                                                                Loop While tmpExecutioner.Status <> ExecutionerBase.StatusEnum.Completed
                                                                ' Result is read only after Status reaches
                                                                ' Completed, so the executioner has finished before
                                                                ' its result is taken.
                                                                foo = tmpExecutioner.Result
                                                            End If
                                                            Return foo
                                                        End Function)

        ' Wait for the result.
        returnResult = Await performCommandTask
        ' ToString is called on the result here, so this line expects the awaited task to return a
        ' non-Nothing PerformResult.
        ___BRDebug.ExitMethod2(DebugMode.Maximum, "Result:" & returnResult.ToString(), "PerformCommandAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 481)
        Return returnResult
    End Function

    ''' <summary>
    ''' Follows the same thread-pool-and-poll pattern as PerformCommandAsync, but the executioner
    ''' comes from PerformMediaItemCommand for a single MediaItem. The debug line uses
    ''' item?.ToString, so an item of Nothing is logged as empty text.
    ''' </summary>
    Public Overrides Async Function PerformMediaItemCommandAsync(item As MediaItem, Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As Task(Of PerformResult)
        Dim returnResult As PerformResult
        Dim tmpMsg As String

        'Start the runner immediately if possible otheriwse queue it

        ' Create a task to check the status.
        ' 2016-05-23 Rev 21134: Changed to allow confirmation of mediaitem deletion
        Dim performCommandTask As Task(Of PerformResult)
        ___BRDebug.EnterMethod2(DebugMode.Maximum, $"commandText: {If(item?.ToString(), "")}, source:{source.ToString()}, sourceReference:{sourceReference.ToString()} ", "PerformMediaItemCommandAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 575)
        tmpMsg = $"Creating command task"
        ___BRDebug.Append(tmpMsg, DebugMode.Maximum, DebugIndent.None)

        ' The lambda captures item, source and sourceReference, so the pool thread works with the
        ' values passed to this call.
        performCommandTask = Task(Of PerformResult).Run(Function()
                                                            Dim tmpExecutioner As ExecutionerBase
                                                            Dim foo As PerformResult

                                                            'Start the runner immediately if possible otheriwse queue it
                                                            tmpExecutioner = Me.PerformMediaItemCommand(item, source, sourceReference)

                                                            ' As in PerformCommandAsync, an executioner of
                                                            ' Nothing is reported as a Failure result rather
                                                            ' than raised as an error.
                                                            If (tmpExecutioner Is Nothing) Then
                                                                Dim failMsg As String = "Failed to PerformMediaItemCommand"
                                                                ___BRDebug.Append(failMsg, DebugMode.Maximum, DebugIndent.None)
                                                                foo = New PerformResult(PerformResult.ResultEnum.Failure)
                                                            Else
                                                                ' Wait for the task to complete....
                                                                Do
                                                                Loop While tmpExecutioner.Status <> ExecutionerBase.StatusEnum.Completed
                                                                ' This line is reached only once the polling loop
                                                                ' has seen Completed.
                                                                foo = tmpExecutioner.Result
                                                            End If
                                                            Return foo
                                                        End Function)

        ' Wait for the result.
        returnResult = Await performCommandTask
        ___BRDebug.ExitMethod2(DebugMode.Maximum, "Result:" & returnResult.ToString(), "PerformMediaItemCommandAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\Processor.vb", 592)
        Return returnResult
    End Function

#End Region

End Class
End Namespace
