' Stand-in for SQL Server: speaks enough of the TDS 7.4 protocol (MS-TDS) for Mono's
' System.Data.SqlClient, on 127.0.0.1, and hands each request to the SqlEngine. No encryption (the
' connection strings say Encrypt=False), any login, SQL batches, sp_executesql calls, transactions and
' attention.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TdsServer
    Implements IDisposable

    Private ReadOnly m_Listener As TcpListener
    Private ReadOnly m_Engine As New SqlEngine
    Private m_NextSpid As Integer = 51

    ''' <summary>Listens on 127.0.0.1 at the port given; 0 takes a free one (see Port).</summary>
    Public Sub New(port As Integer)
        m_Listener = New TcpListener(IPAddress.Loopback, port)
        m_Listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "TDS accept"}
        acceptThread.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub AcceptLoop()
        Try
            Do
                Dim client = m_Listener.AcceptTcpClient()
                Dim session As New TdsSession(client, m_Engine, Interlocked.Increment(m_NextSpid))
                Dim sessionThread As New Thread(AddressOf session.Run) With {.IsBackground = True, .Name = "TDS session"}
                sessionThread.Start()
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Stop()
    End Sub

End Class

''' <summary>One client connection: reads TDS messages and answers each.</summary>
Friend Class TdsSession
    Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, SQL_BATCH As Byte = 1, RPC As Byte = 3
    Private Const ATTENTION As Byte = 6, TRANSACTION_MANAGER As Byte = &HE, TABULAR_RESULT As Byte = 4
    Private Const DONE_MORE As UShort = 1, DONE_ERROR As UShort = 2, DONE_COUNT As UShort = &H10, DONE_ATTN As UShort = &H20

    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Stream As NetworkStream
    Private ReadOnly m_Engine As SqlEngine
    Private ReadOnly m_Spid As Integer
    Private m_PacketSize As Integer = 4096
    Private m_OwnsTransaction As Boolean

    Public Sub New(client As TcpClient, engine As SqlEngine, spid As Integer)
        m_Client = client
        m_Stream = client.GetStream()
        m_Engine = engine
        m_Spid = spid
    End Sub

    Public Sub Run()
        Try
            Do
                Dim message = ReadMessage()
                If message Is Nothing Then Exit Do
                Select Case message.Item1
                    Case PRELOGIN : SendPreLoginResponse()
                    Case LOGIN7 : SendLoginResponse(message.Item2)
                    Case SQL_BATCH : RunBatch(message.Item2)
                    Case RPC : RunRpc(message.Item2)
                    Case TRANSACTION_MANAGER : RunTransactionRequest(message.Item2)
                    Case ATTENTION
                        Dim w As New TokenWriter
                        w.Done(&HFD, DONE_ATTN, 0, 0)
                        Send(w)
                    Case Else
                        Throw New InvalidDataException("TDS message type " & message.Item1 & " is not supported.")
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidDataException
            ' The client went away or sent what the stand-in does not take.
        Finally
            If m_OwnsTransaction Then
                Try
                    m_Engine.EndTransaction(False)
                Catch
                End Try
            End If
            m_Client.Close()
        End Try
    End Sub

#Region " Packets "

    ''' <summary>A whole message (its packets joined) as (type, data); Nothing when the client has closed.</summary>
    Private Function ReadMessage() As Tuple(Of Byte, Byte())
        Dim data As New MemoryStream
        Dim type As Byte
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body = ReadExactly(length - 8)
            If body Is Nothing Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Exit Do
        Loop
        Return Tuple.Create(type, data.ToArray)
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        Do While read < count
            Dim n = m_Stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        Loop
        Return buffer
    End Function

    ''' <summary>Sends the tokens as a tabular result, in packets of the negotiated size.</summary>
    Private Sub Send(tokens As TokenWriter)
        Dim data = tokens.ToArray
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim chunk = Math.Min(m_PacketSize - 8, data.Length - offset)
            Dim last = offset + chunk >= data.Length
            Dim packet(chunk + 7) As Byte
            packet(0) = TABULAR_RESULT
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((chunk + 8) >> 8) : packet(3) = CByte((chunk + 8) And &HFF)
            packet(4) = CByte(m_Spid >> 8) : packet(5) = CByte(m_Spid And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, chunk)
            m_Stream.Write(packet, 0, packet.Length)
            offset += chunk
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

#End Region

#Region " Login "

    Private Sub SendPreLoginResponse()
        ' Options: VERSION, ENCRYPTION (2: not supported), INSTOPT (0: the instance is right), THREADID, MARS (off).
        Dim options As New List(Of Tuple(Of Byte, Byte())) From {
            Tuple.Create(CByte(0), New Byte() {16, 0, 0, 0, 0, 0}),
            Tuple.Create(CByte(1), New Byte() {2}),
            Tuple.Create(CByte(2), New Byte() {0}),
            Tuple.Create(CByte(3), BitConverter.GetBytes(m_Spid)),
            Tuple.Create(CByte(4), New Byte() {0})}
        Dim w As New TokenWriter
        Dim offset = options.Count * 5 + 1
        For Each o In options
            w.Byte(o.Item1) : w.UShortBigEndian(offset) : w.UShortBigEndian(o.Item2.Length)
            offset += o.Item2.Length
        Next
        w.Byte(&HFF)
        options.ForEach(Sub(o) w.Bytes(o.Item2))
        Send(w)
    End Sub

    Private Sub SendLoginResponse(login As Byte())
        Dim tdsVersion = BitConverter.ToUInt32(login, 4)
        Dim requestedSize = BitConverter.ToInt32(login, 8)
        Dim database = ReadLoginString(login, 68)
        Dim w As New TokenWriter
        ' The requested database is reported as the current one without any check that it exists,
        ' so a name SQL Server would reject at login is accepted here.
        w.EnvChangeString(1, If(String.IsNullOrEmpty(database), "master", database), "master")
        w.Byte(&HE3) : w.UShort(1 + 1 + 5 + 1) : w.Byte(7) : w.Byte(5) : w.Bytes(TokenWriter.Collation) : w.Byte(0)
        w.EnvChangeString(2, "us_english", "")
        ' LOGINACK: interface, the TDS version asked for (sent big-endian), program name and version.
        Dim program = "Microsoft SQL Server"
        w.Byte(&HAD) : w.UShort(1 + 4 + 1 + program.Length * 2 + 4)
        w.Byte(1)
        w.Byte(CByte(tdsVersion >> 24)) : w.Byte(CByte((tdsVersion >> 16) And &HFF)) : w.Byte(CByte((tdsVersion >> 8) And &HFF)) : w.Byte(CByte(tdsVersion And &HFF))
        w.BVarChar(program)
        w.Bytes({16, 0, 0, 0})
        Dim packetSize = If(requestedSize >= 512 AndAlso requestedSize <= 32767, requestedSize, 4096)
        w.EnvChangeString(4, packetSize.ToString, m_PacketSize.ToString)
        w.Done(&HFD, 0, 0, 0)
        Send(w)
        m_PacketSize = packetSize
    End Sub

    Private Shared Function ReadLoginString(login As Byte(), position As Integer) As String
        Dim offset = BitConverter.ToUInt16(login, position)
        Dim length = BitConverter.ToUInt16(login, position + 2)
        Return Encoding.Unicode.GetString(login, offset, length * 2)
    End Function

#End Region

#Region " Requests "

    ''' <summary>Skips the ALL_HEADERS block at the start of a request.</summary>
    Private Shared Function SkipHeaders(data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    Private Sub RunBatch(data As Byte())
        Dim start = SkipHeaders(data)
        Dim sql = Encoding.Unicode.GetString(data, start, data.Length - start)
        Respond(Function() m_Engine.Execute(sql, New Dictionary(Of String, Object)), &HFD)
    End Sub

    ''' <summary>sp_executesql: @stmt, @params, then the declared parameters with their values.</summary>
    Private Sub RunRpc(data As Byte())
        Dim r As New ParameterReader(data, SkipHeaders(data))
        Dim nameLength = r.UShort()
        Dim isExecuteSql As Boolean
        If nameLength = &HFFFF Then
            ' Only procedure ID 10 or the name sp_executesql counts. Any other procedure's
            ' parameters are still parsed, and the request is then answered with error 2812 rather
            ' than run.
            isExecuteSql = r.UShort() = 10
        Else
            isExecuteSql = String.Equals(r.Chars(nameLength), "sp_executesql", StringComparison.OrdinalIgnoreCase)
        End If
        ' The option flags of the request are read and ignored, where SQL Server acts on them.
        r.UShort()
        Dim values As New List(Of Tuple(Of String, Object))
        Do While r.Position < data.Length
            values.Add(r.Parameter())
        Loop
        Respond(Function()
                    If Not isExecuteSql Then Throw New SqlServerError(2812, "The stand-in runs sp_executesql only.")
                    Dim sql = CStr(values(0).Item2)
                    Dim declarations = If(values.Count > 1, CStr(values(1).Item2), "")
                    Dim parameters = values.Skip(2).Where(Function(v) v.Item2 IsNot Nothing).ToDictionary(Function(v) v.Item1, Function(v) v.Item2, StringComparer.OrdinalIgnoreCase)
                    For Each declared In SqlEngine.Tokenize(declarations).Where(Function(t) t.Kind = SqlEngine.TokenKind.Var)
                        If Not parameters.ContainsKey(declared.Text) Then
                            Throw New SqlServerError(8178, "The parameterized query '(" & declarations & ")" & sql & "' expects the parameter '" & declared.Text & "', which was not supplied.")
                        End If
                    Next
                    Return m_Engine.Execute(sql, parameters)
                End Function, &HFF)
    End Sub

    Private Sub RunTransactionRequest(data As Byte())
        Dim start = SkipHeaders(data)
        Dim request = BitConverter.ToUInt16(data, start)
        Dim w As New TokenWriter
        Try
            Select Case request
                Case 5
                    ' The isolation level and transaction name that follow the request type are
                    ' ignored. The transaction descriptor sent back is the session's spid, not a
                    ' descriptor issued by the server.
                    m_Engine.BeginTransaction()
                    m_OwnsTransaction = True
                    w.Byte(&HE3) : w.UShort(1 + 1 + 8 + 1) : w.Byte(8) : w.Byte(8) : w.Bytes(BitConverter.GetBytes(CLng(m_Spid))) : w.Byte(0)
                Case 7, 8
                    m_OwnsTransaction = False
                    ' A begin-transaction flag in a commit or rollback request is ignored, so no
                    ' new transaction starts as it would on SQL Server.
                    m_Engine.EndTransaction(request = 7)
                    w.Byte(&HE3) : w.UShort(1 + 1 + 1 + 8) : w.Byte(If(request = 7, CByte(9), CByte(10))) : w.Byte(0) : w.Byte(8) : w.Bytes(BitConverter.GetBytes(CLng(m_Spid)))
                Case Else
                    Throw New SqlServerError(50000, "Transaction request " & request & " is not supported by the stand-in.")
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As SqlServerError
            w = New TokenWriter
            w.ErrorToken(ex.Number, ex.Message)
            w.Done(&HFD, DONE_ERROR, 0, 0)
        End Try
        Send(w)
    End Sub

    ''' <summary>Sends each statement's result set or row count, or the error that stopped the batch.</summary>
    Private Sub Respond(run As Func(Of List(Of StatementResult)), doneToken As Byte)
        Dim w As New TokenWriter
        Try
            For Each result In run()
                Dim command As UShort = If(result.Columns IsNot Nothing, CUShort(&HC1), If(result.Command = "INSERT", CUShort(&HC3), If(result.Command = "DELETE", CUShort(&HC4), If(result.Command = "UPDATE", CUShort(&HC5), CUShort(0)))))
                If result.Columns IsNot Nothing Then w.ResultSet(result)
                w.Done(doneToken, DONE_MORE Or DONE_COUNT, command, result.RowCount)
            Next
        Catch ex As SqlServerError
            w.ErrorToken(ex.Number, ex.Message)
            w.Done(doneToken, DONE_ERROR Or DONE_MORE, 0, 0)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
            ' The error text is the .NET exception's message with a prefix, not SQL Server's own
            ' wording for error 245.
            w.ErrorToken(245, "Conversion failed: " & ex.Message)
            w.Done(doneToken, DONE_ERROR Or DONE_MORE, 0, 0)
        End Try
        If doneToken = &HFF Then
            w.Byte(&H79) : w.Bytes(BitConverter.GetBytes(0))
            w.Done(&HFE, 0, 0, 0)
        Else
            w.Done(&HFD, 0, 0, 0)
        End If
        Send(w)
    End Sub

#End Region

End Class
