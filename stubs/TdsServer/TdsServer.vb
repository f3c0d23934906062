' A stand-in for SQL Server, which these machines can't have. It listens on 127.0.0.1, speaks the
' part of SQL Server's TDS protocol that Mono's SqlClient uses to call a stored procedure, and hands
' each call on to the PostgreSQL function of the same name (src/App_Data/schema.sql), parameters by
' name, sending back its rows, or PostgreSQL's error as a SQL Server error. Nothing else: no SQL
' batches, no TLS, no sign-in checks.
' Usage: TdsServer [port, 1433 by default] [PostgreSQL connection string]
Module TdsServer
    Dim postgres As String = "Host=127.0.0.1;Username=anm;Password=anm;Database=anm"
    ' SQL_Latin1_General_CP1_CI_AS, sent at sign-in and with every NVARCHAR.
    ReadOnly collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        If args.Length > 1 Then postgres = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("TDS stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Dim stream = client.GetStream()
        Dim packetsize = 4096
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(stream, type)
                Dim reply As New MemoryStream()
                Dim w As New BinaryWriter(reply)
                Select Case type
                    Case &H12 ' PRELOGIN: encryption not supported, so no TLS
                        w.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                    Case &H10 ' LOGIN7: collation, packet size 8000, LOGINACK, DONE
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(collation) : w.Write(CByte(0))
                        w.Write(New Byte() {&HE3, 11, 0, 4, 4}) : w.Write(Encoding.Unicode.GetBytes("8000")) : w.Write(CByte(0))
                        Dim name = Encoding.Unicode.GetBytes("TdsServer")
                        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length)) : w.Write(CByte(1))
                        w.Write(New Byte() {&H74, 0, 0, 4, CByte(name.Length / 2)}) : w.Write(name) : w.Write(1)
                        Done(w, &HFD, 0, 0)
                    Case 3 ' RPC
                        Try
                            Rpc(message, w)
                        Catch ex As Exception
                            reply.SetLength(0)
                            WriteError(w, ex.Message)
                        End Try
                    Case Else
                        WriteError(w, "Only stored procedure calls are served here")
                End Select
                Send(stream, reply.ToArray(), packetsize)
                If type = &H10 Then packetsize = 8000
            Loop
        Catch ex As Exception ' the client went away, or sent what is not served here
        End Try
        client.Close()
    End Sub

    ' A message is the payloads of its packets up to the one marked end-of-message.
    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header(7) As Byte
            stream.ReadExactly(header)
            type = header(0)
            Dim payload((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            stream.ReadExactly(payload)
            message.Write(payload)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Sub Send(stream As Stream, data As Byte(), packetsize As Integer)
        Dim position = 0, id = 1
        Do
            Dim size = Math.Min(packetsize - 8, data.Length - position)
            Dim last = position + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, CByte(id And &HFF), 0})
            stream.Write(data, position, size)
            position += size
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Sub Rpc(message As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim procedure = Identifier(New String(r.ReadChars(r.ReadUInt16())))
        r.ReadUInt16() ' option flags
        Dim command As New NpgsqlCommand()
        Dim arguments As New List(Of String)
        While r.BaseStream.Position < message.Length
            Dim name = Identifier(New String(r.ReadChars(r.ReadByte())).TrimStart("@"c))
            ' The status byte is dropped, so a parameter marked OUTPUT never gets a value back.
            ' SQL Server would send its final value in a RETURNVALUE token.
            r.ReadByte() ' status
            Dim value As Object = DBNull.Value
            Select Case r.ReadByte()
                Case &H26 ' INTN
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case 4 : value = r.ReadInt32()
                        Case 8 : value = r.ReadInt64()
                    End Select
                Case &HE7 ' NVARCHAR, in PLP chunks when its maximum length is FFFF
                    Dim plp = r.ReadUInt16() = &HFFFF
                    r.ReadBytes(5)
                    If plp Then
                        If r.ReadUInt64() <> UInt64.MaxValue Then
                            Dim text As New MemoryStream()
                            Dim chunk = r.ReadInt32()
                            While chunk > 0
                                text.Write(r.ReadBytes(chunk))
                                chunk = r.ReadInt32()
                            End While
                            value = Encoding.Unicode.GetString(text.ToArray())
                        End If
                    Else
                        Dim length = r.ReadUInt16()
                        If length <> &HFFFF Then value = Encoding.Unicode.GetString(r.ReadBytes(length))
                    End If
                Case Else
                    Throw New NotSupportedException("Parameter @" & name & " has a type that is not served here")
            End Select
            arguments.Add(name & " => @" & name)
            command.Parameters.AddWithValue(name, value)
        End While
        command.CommandText = "SELECT * FROM " & procedure & "(" & String.Join(", ", arguments) & ")"

        Using connection As New NpgsqlConnection(postgres)
            connection.Open()
            command.Connection = connection
            Using reader = command.ExecuteReader()
                w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                For i = 0 To reader.FieldCount - 1
                    w.Write(0) : w.Write(CUShort(1)) ' user type, nullable
                    Select Case Type.GetTypeCode(reader.GetFieldType(i))
                        Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                        Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                        Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                        Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                        Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(collation) ' NVARCHAR(MAX)
                    End Select
                    Dim column = Encoding.Unicode.GetBytes(reader.GetName(i))
                    w.Write(CByte(column.Length / 2)) : w.Write(column)
                Next
                Dim rows = 0
                While reader.Read()
                    w.Write(CByte(&HD1))
                    For i = 0 To reader.FieldCount - 1
                        Dim value = reader.GetValue(i)
                        Dim code = Type.GetTypeCode(reader.GetFieldType(i))
                        If IsDBNull(value) Then
                            If code = TypeCode.Int32 Or code = TypeCode.Int64 Or code = TypeCode.Boolean Or code = TypeCode.DateTime Then w.Write(CByte(0)) Else w.Write(UInt64.MaxValue)
                            Continue For
                        End If
                        Select Case code
                            Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(value))
                            Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(value))
                            Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CBool(value))
                            Case TypeCode.DateTime
                                Dim time = CDate(value)
                                w.Write(CByte(8)) : w.Write((time.Date - New Date(1900, 1, 1)).Days)
                                w.Write(CUInt(Math.Floor(time.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
                            Case Else
                                Dim text = Encoding.Unicode.GetBytes(value.ToString())
                                w.Write(CULng(text.Length))
                                If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                                w.Write(0)
                        End Select
                    Next
                    rows += 1
                End While
                Done(w, &HFF, &H11, rows)
            End Using
        End Using
        ' SQL Server sends here the value the procedure returned, not a fixed 0.
        w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
        Done(w, &HFE, 0, 0)
    End Sub

    ' The procedure's and parameters' names go into the SQL text, so they must be plain names.
    Function Identifier(name As String) As String
        If Not RegularExpressions.Regex.IsMatch(name, "^\w+$") Then Throw New ArgumentException("Not a plain name: " & name)
        Return name
    End Function

    Sub Done(w As BinaryWriter, token As Byte, status As Integer, rows As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub

    Sub WriteError(w As BinaryWriter, message As String)
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body)
        Dim text = Encoding.Unicode.GetBytes(message)
        ' Every failure, whatever PostgreSQL's own error code and severity, goes out as number
        ' 50000 at severity 16. SQL Server would send the error's own number and severity.
        b.Write(50000) : b.Write(CByte(1)) : b.Write(CByte(16)) ' number, state, class
        b.Write(CUShort(message.Length)) : b.Write(text)
        Dim server = Encoding.Unicode.GetBytes("TdsServer")
        b.Write(CByte(server.Length / 2)) : b.Write(server)
        b.Write(CByte(0)) : b.Write(1) ' no procedure name, line 1
        w.Write(CByte(&HAA)) : w.Write(CUShort(body.Length)) : w.Write(body.ToArray())
        Done(w, &HFE, 2, 0)
    End Sub
End Module
