' Stand-in for SQL Server: one TDS connection and its PostgreSQL session. Prelogin (no TLS), login, RPC calls
' by procedure name run as PostgreSQL functions, and transaction manager requests.
Public Class TdsSession
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly pg As NpgsqlConnection
    Private packetSize As Integer = 4096
    Private packetId As Integer
    Private nextPacketSize As Integer
    Private reset As Boolean
    Private inTransaction As Boolean
    Private transactionId As Long
    Private Shared ReadOnly Identifier As New Regex("^[A-Za-z_][A-Za-z0-9_]*$")
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)

    Public Sub New(client As TcpClient, postgres As String)
        Me.client = client
        stream = client.GetStream()
        Dim settings As New NpgsqlConnectionStringBuilder(postgres)
        settings.Pooling = False ' a closed TDS connection ends its session, and with it what it left open
        pg = New NpgsqlConnection(settings.ConnectionString)
    End Sub

    Public Sub Run()
        Try
            pg.Open()
            Do
                Dim type As Integer
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim reply As New TokenWriter()
                If reset Then
                    ' On a reset-connection flag, only an open transaction is rolled back. The
                    ' rest of the PostgreSQL session's state is kept, unlike SQL Server's
                    ' connection reset.
                    If inTransaction Then Execute("ROLLBACK") : inTransaction = False
                    reply.EnvChange(18, New Byte() {}, New Byte() {})
                End If
                Select Case type
                    Case &H12 : Send(&H4, PreloginReply()) : Continue Do
                    Case &H10 : Login(message, reply)
                    Case &H3 : Rpc(message, reply)
                    Case &HE : TransactionRequest(message, reply)
                    Case &H6 : reply.Done(&HFD, &H20, 0, 0)
                    ' SQL batches and any other packet type not listed above get this error,
                    ' whereas SQL Server would run a batch.
                    Case Else
                        reply.Error(50000, "The SQL Server stand-in serves stored procedure calls only.", "")
                        reply.Done(&HFD, &H2, 0, 0)
                End Select
                Send(&H4, reply.ToArray())
                If nextPacketSize > 0 Then packetSize = nextPacketSize : nextPacketSize = 0
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is NpgsqlException
            Console.WriteLine("connection ended: " & ex.Message)
        Finally
            pg.Dispose()
            client.Close()
        End Try
    End Sub

    ' One whole message: its packets up to the one marked end of message.
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim body As New MemoryStream()
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            If first Then reset = (header(1) And &H18) <> 0 : first = False
            Dim length As Integer = header(2) * 256 + header(3)
            Dim data As Byte() = ReadExactly(length - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(data, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return data
    End Function

    Private Sub Send(type As Integer, payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size >= payload.Length
            packetId = (packetId + 1) Mod 256
            Dim packet(size + 7) As Byte
            packet(0) = CByte(type) : packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8) : packet(3) = CByte((size + 8) And &HFF)
            packet(6) = CByte(packetId)
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            If last Then Exit Do
        Loop
    End Sub

    ' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID, MARS off.
    Private Function PreloginReply() As Byte()
        Dim w As New TokenWriter()
        Dim options As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 4}, New Integer() {4, 1}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each o As Integer() In options
            w.U8(o(0)) : w.U8(offset >> 8) : w.U8(offset) : w.U8(0) : w.U8(o(1))
            offset += o(1)
        Next
        w.U8(&HFF)
        w.Bytes({16, 0, 7, &HD0, 0, 0}) : w.U8(2) : w.U8(0) : w.I32(0) : w.U8(0)
        Return w.ToArray()
    End Function

    ' Any login is taken. The reply names the database asked for and the packet size asked for.
    Private Sub Login(m As Byte(), reply As TokenWriter)
        Dim asked As Integer = BitConverter.ToInt32(m, 8)
        Dim database As String = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        reply.EnvChange(1, If(database = "", "master", database), "master")
        reply.LoginAck()
        Dim size As Integer = If(asked < 512, 4096, Math.Min(asked, 32767))
        reply.EnvChange(4, size.ToString(), "4096")
        If (m(27) And &H10) <> 0 Then reply.U8(&HAE) : reply.U8(&HFF)
        reply.Done(&HFD, 0, 0, 0)
        nextPacketSize = size
    End Sub

    Private Sub Rpc(m As Byte(), reply As TokenWriter)
        Dim pos As Integer = BitConverter.ToInt32(m, 0) ' ALL_HEADERS
        Dim nameLength As Integer = BitConverter.ToUInt16(m, pos) : pos += 2
        Dim name As String = Encoding.Unicode.GetString(m, pos, nameLength * 2) : pos += nameLength * 2 + 2
        ' The schema and any brackets are dropped from the procedure name, and the function is
        ' looked up only in PostgreSQL's public schema, not in the schema the caller named.
        name = name.Substring(name.LastIndexOf("."c) + 1).Trim("["c, "]"c)
        Dim names As New List(Of String)
        Dim values As New List(Of Object)
        While pos < m.Length AndAlso m(pos) <> &HFF AndAlso m(pos) <> &H80
            Dim length As Integer = m(pos)
            Dim parameter As String = Encoding.Unicode.GetString(m, pos + 1, length * 2).TrimStart("@"c)
            pos += 1 + length * 2
            Dim status As Integer = m(pos) : pos += 1
            Dim value As Object = ReadValue(m, pos)
            ' No output parameter values are ever sent back, whereas SQL Server returns them to
            ' the caller in RETURNVALUE tokens.
            If (status And 2) = 0 AndAlso value IsNot Nothing Then names.Add(parameter) : values.Add(value)
        End While
        Try
            If Not Identifier.IsMatch(name) OrElse Not names.TrueForAll(Function(n) Identifier.IsMatch(n)) Then
                Throw New ArgumentException("Procedure and parameter names must be plain identifiers: " & name)
            End If
            If inTransaction Then Execute("SAVEPOINT tds_call")
            Dim isWrite As Boolean
            Using check As New NpgsqlCommand("SELECT NOT p.proretset AND p.prorettype = 'integer'::regtype FROM pg_proc p WHERE p.proname = lower($1) AND p.pronamespace = 'public'::regnamespace LIMIT 1", pg)
                check.Parameters.Add(New NpgsqlParameter With {.Value = name})
                isWrite = CBool(If(check.ExecuteScalar(), False))
            End Using
            Dim arguments As New List(Of String)
            For i As Integer = 0 To names.Count - 1
                arguments.Add(names(i) & " => $" & (i + 1).ToString())
            Next
            Dim result As New TokenWriter()
            Using command As New NpgsqlCommand("SELECT * FROM " & name & "(" & String.Join(", ", arguments) & ")", pg)
                For Each v As Object In values
                    command.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = v})
                Next
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    If isWrite Then
                        Dim count As Integer = 0
                        If reader.Read() AndAlso Not reader.IsDBNull(0) Then count = reader.GetInt32(0)
                        result.Done(&HFF, &H11, &HC3, count)
                    Else
                        Dim rows As Integer = result.ResultSet(reader)
                        result.Done(&HFF, &H11, &HC1, rows)
                    End If
                End Using
            End Using
            If inTransaction Then Execute("RELEASE SAVEPOINT tds_call")
            reply.Bytes(result.ToArray())
            ' The return status is always 0, whatever the function returned, whereas SQL Server
            ' sends the procedure's own return value.
            reply.ReturnStatus(0)
            reply.Done(&HFE, 0, &HE0, 0)
        Catch ex As Exception When TypeOf ex Is PostgresException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException
            If inTransaction Then Execute("ROLLBACK TO SAVEPOINT tds_call")
            Dim pgError As PostgresException = TryCast(ex, PostgresException)
            reply.Error(50000, If(pgError Is Nothing, ex.Message, pgError.MessageText), name)
            reply.Done(&HFE, &H2, &HE0, 0)
        End Try
    End Sub

    ' One parameter value (TYPE_INFO then the value), as text for PostgreSQL, DBNull for NULL.
    Private Function ReadValue(m As Byte(), ByRef pos As Integer) As Object
        Dim type As Integer = m(pos) : pos += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H24, &H6A, &H6C, &H28, &H2A
                If type = &H6A OrElse type = &H6C Then pos += 3 Else If type = &H2A Then pos += 1 Else If type <> &H28 Then pos += 1
                Dim scale As Integer = If(type = &H6A OrElse type = &H6C OrElse type = &H2A, m(pos - 1), 0)
                Dim length As Integer = m(pos) : pos += 1
                Dim data(length - 1) As Byte
                Array.Copy(m, pos, data, 0, length) : pos += length
                If length = 0 Then Return DBNull.Value
                Return FixedText(type, data, scale)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim maxLength As Integer = BitConverter.ToUInt16(m, pos) : pos += 2
                Dim isText As Boolean = type <> &HA5 AndAlso type <> &HAD
                If isText Then pos += 5
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(m, pos)
                Else
                    Dim length As Integer = BitConverter.ToUInt16(m, pos) : pos += 2
                    If length = &HFFFF Then data = Nothing Else data = m.Skip(pos).Take(length).ToArray() : pos += length
                End If
                If data Is Nothing Then Return DBNull.Value
                If Not isText Then Return "\x" & Convert.ToHexString(data)
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Latin1.GetString(data))
            Case &H63, &H23
                pos += 4 + 5
                Dim length As Integer = BitConverter.ToInt32(m, pos) : pos += 4
                If length = -1 Then Return DBNull.Value
                Dim data As Byte() = m.Skip(pos).Take(length).ToArray() : pos += length
                Return If(type = &H63, Encoding.Unicode.GetString(data), Latin1.GetString(data))
            Case Else
                ' A parameter type not listed here raises IOException. Run treats that as a lost
                ' connection and closes the socket, where SQL Server would accept the type.
                Throw New IOException("parameter type not served by the stand-in: 0x" & type.ToString("X2"))
        End Select
    End Function

    Private Shared Function ReadPlp(m As Byte(), ByRef pos As Integer) As Byte()
        Dim total As ULong = BitConverter.ToUInt64(m, pos) : pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = BitConverter.ToInt32(m, pos) : pos += 4
            If chunk = 0 Then Exit Do
            data.Write(m, pos, chunk) : pos += chunk
        Loop
        Return data.ToArray()
    End Function

    Private Shared Function FixedText(type As Integer, d As Byte(), scale As Integer) As String
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Select Case type
            Case &H26
                Select Case d.Length
                    Case 1 : Return d(0).ToString(inv)
                    Case 2 : Return BitConverter.ToInt16(d, 0).ToString(inv)
                    Case 4 : Return BitConverter.ToInt32(d, 0).ToString(inv)
                    Case Else : Return BitConverter.ToInt64(d, 0).ToString(inv)
                End Select
            Case &H68 : Return If(d(0) <> 0, "1", "0")
            Case &H6D : Return If(d.Length = 4, BitConverter.ToSingle(d, 0).ToString("R", inv), BitConverter.ToDouble(d, 0).ToString("R", inv))
            Case &H24 : Return New Guid(d).ToString()
            Case &H6F
                Dim at As Date
                If d.Length = 4 Then
                    at = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                Else
                    at = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) / 0.3))
                End If
                Return at.ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
            Case &H28 : Return Date.MinValue.AddDays(d(0) + d(1) * 256 + d(2) * 65536).ToString("yyyy-MM-dd", inv)
            Case &H2A
                Dim timeBytes As Byte() = d.Take(d.Length - 3).Concat(New Byte(8 - (d.Length - 3) - 1) {}).ToArray()
                Dim ticks As Long = BitConverter.ToInt64(timeBytes, 0) * CLng(Math.Pow(10, 7 - scale))
                Dim days As Integer = d(d.Length - 3) + d(d.Length - 2) * 256 + d(d.Length - 1) * 65536
                Return Date.MinValue.AddDays(days).AddTicks(ticks).ToString("yyyy-MM-dd HH:mm:ss.fffffff", inv)
            Case Else
                Dim magnitude As New BigInteger(d.Skip(1).Concat({CByte(0)}).ToArray())
                Dim text As String = magnitude.ToString(inv).PadLeft(scale + 1, "0"c)
                If scale > 0 Then text = text.Insert(text.Length - scale, ".")
                Return If(d(0) = 0, "-", "") & text
        End Select
    End Function

    ' Begin, commit and rollback of this session's transaction.
    Private Sub TransactionRequest(m As Byte(), reply As TokenWriter)
        Dim pos As Integer = BitConverter.ToInt32(m, 0)
        Dim request As Integer = BitConverter.ToUInt16(m, pos)
        Dim descriptor As Byte() = BitConverter.GetBytes(transactionId)
        Select Case request
            Case 5
                Execute("BEGIN") : inTransaction = True
                transactionId += 1
                reply.EnvChange(8, BitConverter.GetBytes(transactionId), New Byte() {})
            Case 7
                Execute("COMMIT") : inTransaction = False
                reply.EnvChange(9, New Byte() {}, descriptor)
            Case 8
                Execute("ROLLBACK") : inTransaction = False
                reply.EnvChange(10, New Byte() {}, descriptor)
        End Select
        ' Transaction manager requests other than begin, commit and rollback only get this DONE
        ' with nothing done, where SQL Server acts on them.
        reply.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Execute(sql As String)
        Using command As New NpgsqlCommand(sql, pg)
            command.ExecuteNonQuery()
        End Using
    End Sub
End Class
