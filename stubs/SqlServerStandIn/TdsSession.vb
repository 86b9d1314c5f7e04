' Stand-in for SQL Server (not to be had here): one client connection. It answers prelogin without
' encryption and login with the database name, runs SQL batches, sp_executesql calls and
' begin/commit/rollback requests on a PostgreSQL connection, and answers with column metadata,
' rows, done counts, environment changes and errors.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Reads TDS messages from one client socket, dispatches each by its packet type, and answers with
''' token streams split into packets of the negotiated size. Statements run on a PostgreSQL
''' connection opened at login, inside the transaction that begin, commit and rollback requests
''' manage. Replies to SQL batches and RPCs are built whole in memory before any packet goes out.
''' </summary>
Friend Class TdsSession
    Private Const DONE_FINAL As UShort = 0
    Private Const DONE_MORE As UShort = 1
    Private Const DONE_ERROR As UShort = 2
    Private Const DONE_COUNT As UShort = &H10
    Private Const DONE_ATTN As UShort = &H20
    Private Shared ReadOnly s_Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly s_SqlEpoch As New Date(1900, 1, 1)

    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Stream As NetworkStream
    Private ReadOnly m_PostgreSql As String
    Private m_Connection As NpgsqlConnection
    Private m_Transaction As NpgsqlTransaction
    Private m_TransactionID As Long
    Private m_PacketSize As Integer = 4096
    Private m_PacketID As Byte

    Public Sub New(client As TcpClient, postgreSql As String)
        m_Client = client
        m_Stream = client.GetStream()
        m_PostgreSql = postgreSql
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : SendPrelogin()
                    Case &H10 : If Not Login(message) Then Exit Do
                    Case &H1 : RunSqlBatch(message)
                    Case &H3 : RunRpc(message)
                    Case &HE : RunTransactionRequest(message)
                    ' An attention is acknowledged at once and cancels nothing, since each request
                    ' has run to its end before the next message is read; SQL Server stops the
                    ' request that is running.
                    Case &H6 : Send(Sub(w) WriteDone(w, &HFD, DONE_ATTN, 0, 0))
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            ' A session that fails ends alone; the listener goes on serving the others.
            Console.Error.WriteLine($"stand-in session ended: {ex.Message}")
        Finally
            m_Transaction?.Dispose()
            m_Connection?.Dispose()
            m_Client.Dispose()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header(7) As Byte
            If m_Stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body(length - 9) As Byte
            m_Stream.ReadExactly(body, 0, body.Length)
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send(write As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream
        write(New BinaryWriter(buffer, Encoding.Unicode))
        Dim data = buffer.ToArray()
        Dim offset = 0
        Do
            Dim size = Math.Min(m_PacketSize - 8, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            m_PacketID = CByte((m_PacketID + 1) And &HFF)
            packet(6) = m_PacketID
            Array.Copy(data, offset, packet, 8, size)
            m_Stream.Write(packet, 0, packet.Length)
            offset += size
            If last Then Exit Do
        Loop
    End Sub
#End Region

#Region "Prelogin and login"
    Private Sub SendPrelogin()
        Send(Sub(w)
                 ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator.
                 Dim options = {(CByte(0), New Byte() {15, 0, 7, &HD0, 0, 0}), (CByte(1), New Byte() {2}), (CByte(2), New Byte() {0}), (CByte(3), New Byte() {}), (CByte(4), New Byte() {0})}
                 Dim offset = options.Length * 5 + 1
                 For Each o In options
                     w.Write(o.Item1)
                     WriteBigEndian(w, CUShort(offset))
                     WriteBigEndian(w, CUShort(o.Item2.Length))
                     offset += o.Item2.Length
                 Next
                 w.Write(CByte(&HFF))
                 For Each o In options
                     w.Write(o.Item2)
                 Next
             End Sub)
    End Sub

    ''' <summary>
    ''' Only the packet size and database name are read from the login record; user name and
    ''' password are never checked, whereas SQL Server refuses a failed login.
    ''' </summary>
    Private Function Login(message As Byte()) As Boolean
        Dim requestedPacketSize = BitConverter.ToInt32(message, 8)
        Dim databaseOffset = BitConverter.ToUInt16(message, 68)
        Dim databaseLength = BitConverter.ToUInt16(message, 70)
        Dim database = Encoding.Unicode.GetString(message, databaseOffset, databaseLength * 2)
        Dim pgDatabase = If(String.IsNullOrEmpty(database) OrElse database.Equals("master", StringComparison.OrdinalIgnoreCase), "postgres", database.ToLowerInvariant())
        Try
            m_Connection = New NpgsqlConnection(New NpgsqlConnectionStringBuilder(m_PostgreSql) With {.Database = pgDatabase}.ConnectionString)
            m_Connection.Open()
        Catch ex As PostgresException
            Send(Sub(w)
                     WriteError(w, 4060, $"Cannot open database ""{database}"" requested by the login. {ex.MessageText}")
                     WriteDone(w, &HFD, DONE_ERROR, 0, 0)
                 End Sub)
            Return False
        End Try
        If requestedPacketSize >= 512 AndAlso requestedPacketSize <= 32767 Then m_PacketSize = requestedPacketSize
        Send(Sub(w)
                 WriteEnvChange(w, 1, Encoding.Unicode.GetBytes(If(String.IsNullOrEmpty(database), "master", database)), True, New Byte() {}, True)
                 WriteEnvChange(w, 7, s_Collation, False, New Byte() {}, False)
                 WriteEnvChange(w, 4, Encoding.Unicode.GetBytes(m_PacketSize.ToString(CultureInfo.InvariantCulture)), True, Encoding.Unicode.GetBytes("4096"), True)
                 Dim progName = Encoding.Unicode.GetBytes("Microsoft SQL Server")
                 w.Write(CByte(&HAD))
                 w.Write(CUShort(1 + 4 + 1 + progName.Length + 4))
                 w.Write(CByte(1))
                 w.Write(New Byte() {&H74, 0, 0, 4})
                 w.Write(CByte(progName.Length \ 2))
                 w.Write(progName)
                 w.Write(New Byte() {15, 0, 7, &HD0})
                 WriteDone(w, &HFD, DONE_FINAL, 0, 0)
             End Sub)
        Return True
    End Function
#End Region

#Region "Requests"
    Private Shared Function SkipAllHeaders(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Sub RunSqlBatch(message As Byte())
        Dim start = SkipAllHeaders(message)
        Dim sql = Encoding.Unicode.GetString(message, start, message.Length - start)
        Execute(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
    End Sub

    Private Sub RunRpc(message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.BaseStream.Position = SkipAllHeaders(message)
        Dim nameLength = r.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The parameter status byte is skipped, so output parameters never get values back,
            ' and the return status written later is always 0; SQL Server returns both.
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, TdsValues.ReadValue(r)))
        End While
        If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            Send(Sub(w)
                     WriteError(w, 2812, $"Could not find stored procedure '{procedure}'.")
                     WriteDone(w, &HFE, DONE_ERROR, 0, 0)
                 End Sub)
            Return
        End If
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The first two values, the statement and its parameter declarations, type nothing: every
        ' parameter goes to PostgreSQL as text of unknown type, where SQL Server converts it to
        ' the declared type.
        For Each p In values.Skip(2)
            parameters(p.Key.TrimStart("@"c)) = p.Value
        Next
        Execute(CStr(values(0).Value), parameters, True)
    End Sub

    Private Sub RunTransactionRequest(message As Byte())
        Dim requestType = BitConverter.ToUInt16(message, SkipAllHeaders(message))
        Dim descriptor = BitConverter.GetBytes(m_TransactionID)
        Try
            Select Case requestType
                Case 5
                    m_Transaction = m_Connection.BeginTransaction()
                    m_TransactionID += 1
                    descriptor = BitConverter.GetBytes(m_TransactionID)
                    Send(Sub(w)
                             WriteEnvChange(w, 8, descriptor, False, New Byte() {}, False)
                             WriteDone(w, &HFD, DONE_FINAL, 0, 0)
                         End Sub)
                Case 7, 8
                    If m_Transaction IsNot Nothing Then
                        If requestType = 7 Then m_Transaction.Commit() Else m_Transaction.Rollback()
                        m_Transaction.Dispose()
                        m_Transaction = Nothing
                    End If
                    Send(Sub(w)
                             WriteEnvChange(w, CByte(If(requestType = 7, 9, 10)), New Byte() {}, False, descriptor, False)
                             WriteDone(w, &HFD, DONE_FINAL, 0, 0)
                         End Sub)
                ' Any other transaction-manager request is acknowledged as done without doing
                ' anything, unlike SQL Server.
                Case Else
                    Send(Sub(w) WriteDone(w, &HFD, DONE_FINAL, 0, 0))
            End Select
        Catch ex As NpgsqlException
            m_Transaction?.Dispose()
            m_Transaction = Nothing
            Send(Sub(w)
                     WriteError(w, 3902, ex.Message)
                     WriteDone(w, &HFD, DONE_ERROR, 0, 0)
                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each statement of the batch in turn; the first that fails ends the batch with an error.
    ''' Inside a transaction each statement runs under a savepoint, so that a failed statement
    ''' leaves the transaction usable, as SQL Server does.
    ''' </summary>
    Private Sub Execute(sql As String, parameters As Dictionary(Of String, Object), isRpc As Boolean)
        Dim statements As List(Of RewrittenStatement)
        Dim errorMessage As String = Nothing
        Dim errorNumber = 50000
        Dim buffer As New MemoryStream
        Dim w As New BinaryWriter(buffer, Encoding.Unicode)
        Dim doneToken As Byte = CByte(If(isRpc, &HFF, &HFD))
        Try
            statements = TSqlRewriter.Rewrite(sql)
        Catch ex As Exception
            statements = New List(Of RewrittenStatement)
            errorMessage = ex.Message
        End Try
        For Each statement In statements
            Try
                RunStatement(statement, parameters, w, doneToken)
            Catch ex As PostgresException
                errorMessage = ex.MessageText
                errorNumber = TdsValues.GetErrorNumber(ex.SqlState)
                Exit For
            Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
                errorMessage = ex.Message
                Exit For
            End Try
        Next
        If errorMessage IsNot Nothing Then
            Console.Error.WriteLine($"stand-in error: {errorMessage}{Environment.NewLine}  in: {sql}")
            WriteError(w, errorNumber, errorMessage)
        End If
        Dim status = If(errorMessage Is Nothing, DONE_FINAL, DONE_ERROR)
        If isRpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            WriteDone(w, &HFE, status, 0, 0)
        Else
            WriteDone(w, &HFD, status, 0, 0)
        End If
        Dim data = buffer.ToArray()
        Send(Sub(o) o.Write(data))
    End Sub

    Private Sub RunStatement(statement As RewrittenStatement, parameters As Dictionary(Of String, Object), w As BinaryWriter, doneToken As Byte)
        Dim savepoint = m_Transaction IsNot Nothing AndAlso Not statement.IsTransactionFree
        If savepoint Then Run("SAVEPOINT tds_statement")
        Try
            Using cmd As New NpgsqlCommand(statement.Sql, m_Connection, If(statement.IsTransactionFree, Nothing, m_Transaction))
                For Each name In statement.Parameters
                    Dim value As Object = Nothing
                    If Not parameters.TryGetValue(name, value) Then Throw New InvalidOperationException($"Must declare the scalar variable ""@{name}"".")
                    cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = TdsValues.ToPostgreSqlText(value)})
                Next
                Using reader = cmd.ExecuteReader()
                    If reader.FieldCount > 0 Then
                        Dim columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) New TdsColumn(reader.GetName(i), reader.GetFieldType(i))).ToList()
                        TdsValues.WriteColumnMetadata(w, columns)
                        Dim rows = 0L
                        While reader.Read()
                            w.Write(CByte(&HD1))
                            For i = 0 To columns.Count - 1
                                columns(i).WriteValue(w, If(reader.IsDBNull(i), Nothing, reader.GetValue(i)))
                            Next
                            rows += 1
                        End While
                        WriteDone(w, doneToken, DONE_MORE Or DONE_COUNT, &HC1, rows)
                    ElseIf statement.Command <> 0 Then
                        WriteDone(w, doneToken, DONE_MORE Or DONE_COUNT, statement.Command, reader.RecordsAffected)
                    Else
                        WriteDone(w, doneToken, DONE_MORE, 0, 0)
                    End If
                End Using
            End Using
            If savepoint Then Run("RELEASE SAVEPOINT tds_statement")
        Catch When savepoint AndAlso Rollback()
        End Try
    End Sub

    Private Function Rollback() As Boolean
        Run("ROLLBACK TO SAVEPOINT tds_statement")
        Return False
    End Function

    Private Sub Run(sql As String)
        Using cmd As New NpgsqlCommand(sql, m_Connection, m_Transaction)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Tokens"
    Friend Shared Sub WriteBigEndian(w As BinaryWriter, value As UShort)
        w.Write(CByte(value >> 8))
        w.Write(CByte(value And &HFF))
    End Sub

    Private Shared Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), newIsText As Boolean, oldValue As Byte(), oldIsText As Boolean)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(CByte(If(newIsText, newValue.Length \ 2, newValue.Length)))
        w.Write(newValue)
        w.Write(CByte(If(oldIsText, oldValue.Length \ 2, oldValue.Length)))
        w.Write(oldValue)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, command As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, number As Integer, message As String)
        Dim text = Encoding.Unicode.GetBytes(message)
        Dim server = Encoding.Unicode.GetBytes("SqlServerStandIn")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(message.Length))
        w.Write(text)
        w.Write(CByte(server.Length \ 2))
        w.Write(server)
        w.Write(CByte(0))
        w.Write(1)
    End Sub
#End Region
End Class
