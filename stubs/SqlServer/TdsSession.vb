' Stands in for Microsoft SQL Server: one client connection speaking TDS 7.4 (PRELOGIN, LOGIN7, SQL batch, RPC, transaction manager, attention).

Imports System.Net.Sockets

''' <summary>
''' Reads the client's TDS messages, answers each with one reply message, and hands the SQL to its <see cref="TSqlSession"/>.
''' The connection stays unencrypted: PRELOGIN answers that the server does not support encryption.
''' </summary>
Friend Class TdsSession

#Region "message types"

    Private Const MessageSqlBatch As Byte = 1
    Private Const MessageRpc As Byte = 3
    Private Const MessageReply As Byte = 4
    Private Const MessageAttention As Byte = 6
    Private Const MessageTransactionManager As Byte = 14
    Private Const MessageLogin7 As Byte = 16
    Private Const MessagePrelogin As Byte = 18

    Private Const StatusEndOfMessage As Byte = &H1
    Private Const StatusResetConnection As Byte = &H8
    Private Const StatusResetConnectionKeepTransaction As Byte = &H10

    ''' <summary>The procedure id that SqlClient sends for sp_executesql.</summary>
    Private Const ProcExecuteSql As Integer = 10

#End Region

    Private ReadOnly _Client As TcpClient
    Private ReadOnly _Stream As NetworkStream
    Private ReadOnly _Sql As TSqlSession
    Private ReadOnly _Spid As Integer
    Private _PacketSize As Integer = 4096

    Public Sub New(client As TcpClient, sql As TSqlSession, spid As Integer)
        _Client = client
        _Stream = client.GetStream()
        _Sql = sql
        _Spid = spid
    End Sub

    ''' <summary>Serves the connection until the client closes it.</summary>
    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim status As Byte
                Dim message As Byte() = ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                If (status And (StatusResetConnection Or StatusResetConnectionKeepTransaction)) <> 0 Then
                    _Sql.Reset((status And StatusResetConnectionKeepTransaction) <> 0)
                End If
                Select Case type
                    Case MessagePrelogin
                        SendMessage(PreloginReply())
                    Case MessageLogin7
                        If Not Login(message) Then Exit Do
                    Case MessageSqlBatch
                        Dim reader As New TdsRequestReader(message)
                        reader.SkipAllHeaders()
                        Dim writer As New TdsTokenWriter
                        _Sql.ExecuteBatch(reader.ReadRemainingText(), New List(Of KeyValuePair(Of String, Object)), writer, False)
                        SendMessage(writer.ToArray())
                    Case MessageRpc
                        SendMessage(ExecuteRpc(message))
                    Case MessageTransactionManager
                        SendMessage(ExecuteTransactionRequest(message))
                    Case MessageAttention
                        ' Every request has had its whole reply already: acknowledge the cancel.
                        Dim writer As New TdsTokenWriter
                        writer.WriteDone(TdsTokenWriter.TokenDone, TdsTokenWriter.DoneAttention, 0, 0)
                        SendMessage(writer.ToArray())
                    Case Else
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
            ' The client went away.
        Catch ex As ObjectDisposedException
        Finally
            _Sql.Close()
            _Client.Close()
        End Try
    End Sub

#Region "packets"

    ''' <summary>One message, put together from its packets; Nothing when the client has closed the connection.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim data As New MemoryStream
        Dim header(7) As Byte
        Dim first As Boolean = True
        Do
            If Not ReadExactly(header) Then Return Nothing
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            data.Write(body, 0, body.Length)
        Loop Until (header(1) And StatusEndOfMessage) <> 0
        Return data.ToArray()
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = _Stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    ''' <summary>Sends a reply message in packets of the agreed size.</summary>
    Private Sub SendMessage(payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(_PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size >= payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = MessageReply
            packet(1) = If(last, StatusEndOfMessage, CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(4) = CByte(_Spid >> 8)
            packet(5) = CByte(_Spid And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Buffer.BlockCopy(payload, offset, packet, 8, size)
            _Stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

#End Region

#Region "login"

    ''' <summary>PRELOGIN reply: version 15.0.2000, no encryption, instance accepted, no MARS.</summary>
    Private Shared Function PreloginReply() As Byte()
        Dim options As Byte()() = {
            New Byte() {15, 0, &H7, &HD0, 0, 0},
            New Byte() {2},
            New Byte() {0},
            New Byte() {0}}
        Dim optionTokens As Byte() = {0, 1, 2, 4}
        Dim reply As New List(Of Byte)
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            reply.AddRange({optionTokens(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        reply.Add(&HFF)
        For Each value As Byte() In options
            reply.AddRange(value)
        Next
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' LOGIN7: any user and password are taken; the database named (Initial Catalog) must exist. Returns False when the
    ''' login failed, after the errors have been sent.
    ''' </summary>
    Private Function Login(message As Byte()) As Boolean
        ' Only the packet size, user name and database name are read from LOGIN7; the requested
        ' TDS version and any feature extensions are ignored and 7.4 is always acknowledged,
        ' whereas SQL Server negotiates the version and answers requested feature extensions with
        ' FEATUREEXTACK.
        Dim requestedPacketSize As Integer = BitConverter.ToInt32(message, 8)
        Dim userName As String = LoginText(message, 40)
        Dim databaseName As String = LoginText(message, 68)
        Dim writer As New TdsTokenWriter
        Try
            _Sql.Login(databaseName)
        Catch ex As TSqlError
            writer.WriteError(ex.Number, ex.Severity, ex.Message)
            writer.WriteError(18456, 14, $"Login failed for user '{userName}'.")
            writer.WriteDone(TdsTokenWriter.TokenDone, TdsTokenWriter.DoneError, 0, 0)
            SendMessage(writer.ToArray())
            Return False
        End Try
        Dim packetSize As Integer = Math.Max(512, Math.Min(32767, requestedPacketSize))
        ' SQL Server also sends a language ENVCHANGE and informational messages about the database
        ' and language changes at login, and this stub sends none of them.
        writer.WriteEnvChange(TdsTokenWriter.EnvDatabase, _Sql.Database, "master")
        writer.WriteEnvChange(TdsTokenWriter.EnvCollation, TdsTokenWriter.Collation, {})
        writer.WriteLoginAck()
        writer.WriteEnvChange(TdsTokenWriter.EnvPacketSize, packetSize.ToString(CultureInfo.InvariantCulture), _PacketSize.ToString(CultureInfo.InvariantCulture))
        writer.WriteDone(TdsTokenWriter.TokenDone, 0, 0, 0)
        SendMessage(writer.ToArray())
        _PacketSize = packetSize
        Return True
    End Function

    ''' <summary>A text field of LOGIN7, from its offset/length pair at <paramref name="at"/>.</summary>
    Private Shared Function LoginText(message As Byte(), at As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, at)
        Dim characters As Integer = BitConverter.ToUInt16(message, at + 2)
        Return Encoding.Unicode.GetString(message, offset, characters * 2)
    End Function

#End Region

#Region "requests"

    ''' <summary>
    ''' RPC: sp_executesql (@stmt, @params, then the parameters with their values) runs the statement with the
    ''' parameters; its reply ends with RETURNSTATUS and DONEPROC. Other procedures are error 2812.
    ''' </summary>
    Private Function ExecuteRpc(message As Byte()) As Byte()
        Dim reader As New TdsRequestReader(message)
        Dim writer As New TdsTokenWriter
        reader.SkipAllHeaders()
        Do
            Dim succeeded As Boolean
            Dim readToEnd As Boolean = False
            Try
                Dim nameLength As Integer = reader.ReadUShort()
                Dim isExecuteSql As Boolean
                Dim procedureName As String
                If nameLength = &HFFFF Then
                    Dim procedureId As Integer = reader.ReadUShort()
                    isExecuteSql = procedureId = ProcExecuteSql
                    procedureName = $"#{procedureId}"
                Else
                    procedureName = reader.ReadUnicode(nameLength)
                    isExecuteSql = String.Equals(procedureName, "sp_executesql", StringComparison.OrdinalIgnoreCase)
                End If
                ' The RPC option flags are read and ignored, so asking for recompilation or for no
                ' metadata changes nothing here, unlike SQL Server, which honours them.
                reader.ReadUShort()
                Dim parameters As New List(Of KeyValuePair(Of String, Object))
                While Not reader.AtEnd AndAlso reader.PeekByte() < &H80
                    Dim name As String = reader.ReadBVarChar()
                    ' The parameter status flags are ignored, so an output parameter never comes
                    ' back in a RETURNVALUE token as it does from SQL Server.
                    reader.ReadByte()
                    Dim info = reader.ReadTypeInfo()
                    parameters.Add(New KeyValuePair(Of String, Object)(name, reader.ReadValue(info)))
                End While
                If Not isExecuteSql Then Throw New TSqlError(2812, 16, $"Could not find stored procedure '{procedureName}'.")
                readToEnd = True
                ' The @params declaration in the second parameter is skipped unread, so each
                ' parameter keeps the type of its own TYPE_INFO, whereas SQL Server declares the
                ' parameters from that text.
                Dim statement As String = CStr(parameters(0).Value)
                succeeded = _Sql.ExecuteBatch(statement, parameters.Skip(2).ToList(), writer, True)
            Catch ex As Exception
                Dim failure As TSqlError = TSqlSession.ToTSqlError(ex)
                writer.WriteError(failure.Number, failure.Severity, failure.Message)
                succeeded = False
            End Try
            ' After a request that could not be read, the rest of the message is left unread.
            Dim more As Boolean = readToEnd AndAlso Not reader.AtEnd AndAlso reader.PeekByte() >= &H80
            writer.WriteReturnStatus(If(succeeded, 0, -6))
            writer.WriteDone(TdsTokenWriter.TokenDoneProc,
                             If(succeeded, 0US, TdsTokenWriter.DoneError) Or If(more, TdsTokenWriter.DoneMore, 0US), 0, 0)
            If Not more Then Exit Do
            reader.ReadByte()
        Loop
        Return writer.ToArray()
    End Function

    ''' <summary>Transaction manager request: begin, commit or roll back the session's transaction.</summary>
    Private Function ExecuteTransactionRequest(message As Byte()) As Byte()
        Dim reader As New TdsRequestReader(message)
        Dim writer As New TdsTokenWriter
        reader.SkipAllHeaders()
        Dim status As UShort = 0
        Try
            Dim part As New TdsTokenWriter
            Select Case reader.ReadUShort()
                Case 5
                    ' The isolation level and transaction name that follow the request type are
                    ' not read, unlike SQL Server, which applies the isolation level to the new
                    ' transaction.
                    _Sql.BeginTransaction(part)
                Case 7
                    ' The transaction name and the flag that asks SQL Server to begin a new
                    ' transaction right after the commit are not read, so no chained transaction
                    ' is started.
                    _Sql.CommitTransaction(part)
                Case 8
                    If reader.ReadBVarChar() > "" Then Throw New TSqlError(50000, 16, "The stand-in has no savepoints.")
                    _Sql.RollbackTransaction(part)
                Case Else
                    Throw New TSqlError(50000, 16, "The stand-in takes only begin, commit and rollback of local transactions.")
            End Select
            writer.WriteBytes(part.ToArray())
        Catch ex As Exception
            Dim failure As TSqlError = TSqlSession.ToTSqlError(ex)
            writer.WriteError(failure.Number, failure.Severity, failure.Message)
            status = TdsTokenWriter.DoneError
        End Try
        writer.WriteDone(TdsTokenWriter.TokenDone, status, 0, 0)
        Return writer.ToArray()
    End Function

#End Region

End Class
