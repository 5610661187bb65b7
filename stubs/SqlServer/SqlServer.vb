' Stand-in for SQL Server: speaks enough TDS 7.4 on 127.0.0.1 for System.Data.SqlClient to log
' in, run SQL batches and read their results. The login's database is the SQLite file
' <folder>/<database>.db, and each batch's SQL text is run on it as it is. A failing statement
' answers with an ERROR token. No TLS, no RPC (parameterized commands), no transactions.
' Usage: mono SqlServer.exe <port> <folder>
Module SqlServer
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private folder As String

    Sub Main(ByVal args As String())
        folder = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", databases in " & folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Dim net As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim payload As Byte() = ReadMessage(net, type)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                        Send(net, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        ' Only the database name is read from LOGIN7. The user name and password
                        ' the packet also carries are never checked, so any login opens an
                        ' existing .db file. SQL Server, unlike this stub, refuses a SQL login
                        ' whose credentials do not match.
                        Dim name As String = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), 2 * BitConverter.ToUInt16(payload, 70))
                        Dim file As String = Path.Combine(folder, name & ".db")
                        If IO.File.Exists(file) Then
                            db = New SqliteConnection("Data Source=" & file & ";Default Timeout=10")
                            db.Open()
                            Send(net, LoginAck(name))
                        Else
                            Send(net, ErrorReply(4060, "Cannot open database """ & name & """ requested by the login."))
                        End If
                    Case &H1 ' SQL_BATCH: ALL_HEADERS, then the SQL text
                        Dim headers As Integer = BitConverter.ToInt32(payload, 0)
                        Send(net, RunBatch(db, Encoding.Unicode.GetString(payload, headers, payload.Length - headers)))
                    Case Else
                        Send(net, ErrorReply(50000, "The SQL Server stand-in does not take TDS messages of type " & type & "."))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads packets up to the one whose status has bit 0 (end of message) set.
    Private Function ReadMessage(ByVal net As NetworkStream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(net, header) Then Return Nothing
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(net, data) Then Return Nothing
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(ByVal net As NetworkStream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = net.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a reply (type 4) in packets of at most 4096 bytes.
    Private Sub Send(ByVal net As NetworkStream, ByVal reply As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, reply.Length - offset)
            Dim last As Boolean = offset + size = reply.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(reply, offset, packet, 8, size)
            net.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Function LoginAck(ByVal database As String) As Byte()
        Dim tokens As New MemoryStream
        Dim w As New BinaryWriter(tokens)
        Dim program As String = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + 2 * program.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarchar(w, program)
        w.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(CByte(&HE3)) ' ENVCHANGE database
        w.Write(CUShort(1 + 1 + 2 * database.Length + 1))
        w.Write(CByte(1))
        WriteBVarchar(w, database)
        WriteBVarchar(w, "")
        w.Write(CByte(&HE3)) ' ENVCHANGE collation
        w.Write(CUShort(8))
        w.Write(New Byte() {7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        WriteDone(w, 0, 0)
        Return tokens.ToArray()
    End Function

    ' Runs the batch; rows come back as INTN (integer columns) or NVARCHAR(MAX) (all others).
    Private Function RunBatch(ByVal db As SqliteConnection, ByVal sql As String) As Byte()
        Dim tokens As New MemoryStream
        Dim w As New BinaryWriter(tokens)
        Try
            Using cmd As New SqliteCommand(sql, db), reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    ' A statement without result columns gets a single DONE for the whole batch,
                    ' carrying the reader's affected count with negatives raised to zero. SQL
                    ' Server sends a DONE for each statement in a batch.
                    WriteDone(w, &H10, Math.Max(reader.RecordsAffected, 0))
                    Return tokens.ToArray()
                End If
                Dim sizes(reader.FieldCount - 1) As Byte
                w.Write(CByte(&H81))
                w.Write(CUShort(reader.FieldCount))
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim fieldType As Type = reader.GetFieldType(i)
                    sizes(i) = If(fieldType Is GetType(Integer), CByte(4), If(fieldType Is GetType(Long), CByte(8), CByte(0)))
                    w.Write(0UI)
                    w.Write(CUShort(1)) ' nullable
                    If sizes(i) > 0 Then
                        w.Write(New Byte() {&H26, sizes(i)})
                    Else
                        w.Write(New Byte() {&HE7, &HFF, &HFF})
                        w.Write(Collation)
                    End If
                    WriteBVarchar(w, reader.GetName(i))
                Next
                Dim count As Long = 0
                While reader.Read()
                    w.Write(CByte(&HD1))
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim value As Object = reader.GetValue(i)
                        If sizes(i) > 0 Then
                            w.Write(If(IsDBNull(value), CByte(0), sizes(i)))
                            If IsDBNull(value) Then Continue For
                            If sizes(i) = 4 Then w.Write(Convert.ToInt32(value)) Else w.Write(Convert.ToInt64(value))
                        ElseIf IsDBNull(value) Then
                            w.Write(ULong.MaxValue)
                        Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value))
                            w.Write(CULng(text.Length))
                            If text.Length > 0 Then
                                w.Write(text.Length)
                                w.Write(text)
                            End If
                            w.Write(0)
                        End If
                    Next
                    count += 1
                End While
                ' Only the reader's first result set is sent, because NextResult is never called.
                ' SQL Server returns a result set for each SELECT in a batch.
                WriteDone(w, &H10, count)
            End Using
            Return tokens.ToArray()
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is InvalidOperationException
            ' Every failure reports number 50000 with the SQLite message, not SQL Server's own
            ' error numbers and texts.
            Return ErrorReply(50000, ex.Message)
        End Try
    End Function

    ' An ERROR token of class 16 and a DONE with its error bit set: SqlClient raises SqlException.
    Private Function ErrorReply(ByVal number As Integer, ByVal message As String) As Byte()
        Dim tokens As New MemoryStream
        Dim w As New BinaryWriter(tokens)
        Dim server As String = "127.0.0.1"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4))
        w.Write(number)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarchar(w, server)
        WriteBVarchar(w, "")
        w.Write(1)
        WriteDone(w, 2, 0)
        Return tokens.ToArray()
    End Function

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As UShort, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Sub WriteBVarchar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
