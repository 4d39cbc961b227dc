' Stand-in for SQL Server, for tests and tries only. It listens on 127.0.0.1, speaks the part of
' SQL Server's wire protocol (TDS 7.4) that SqlClient uses for the library's calls, and hands each
' SQL batch and each sp_executesql call to SQLite on a database file. Any login is taken and
' nothing is encrypted.
'   TdsStub.exe <port> <database file> [SQL file ...]
' runs the SQL files on the database, then serves until it is stopped.
Public Module TdsStub

    Private DatabaseFile As String
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args As String())
        Start(CInt(args(0)), args(1), args.Skip(2).ToArray())
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Runs the SQL files on the database file and starts listening; returns the port, which is
    ''' chosen by the system when Port is 0.
    ''' </summary>
    Public Function Start(ByVal Port As Integer, ByVal DbFile As String, ByVal SqlFiles As String()) As Integer
        DatabaseFile = DbFile
        For Each SqlFile As String In SqlFiles
            Using cn As SqliteConnection = Open(), cmd As New SqliteCommand(File.ReadAllText(SqlFile), cn)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Dim acceptor As New Thread(Sub()
                                       Do
                                           Dim client As TcpClient = listener.AcceptTcpClient()
                                           Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                           worker.Start()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        acceptor.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Function Open() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & DatabaseFile)
        cn.Open()
        Return cn
    End Function

    ' One connection: a message in, a reply out, until the client closes it.
    Private Sub Serve(ByVal client As TcpClient)
        Using cn As SqliteConnection = Open(), s As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim data As Byte() = ReadMessage(s, type)
                    Select Case type
                        Case &H12 : Send(s, PreLoginReply())
                        Case &H10 : Send(s, LoginReply(data))
                        Case &H1
                            Dim headers As Integer = BitConverter.ToInt32(data, 0)
                            Send(s, Execute(New SqliteCommand(Encoding.Unicode.GetString(data, headers, data.Length - headers), cn), False))
                        Case &H3 : Send(s, Execute(RpcCommand(data, cn), True))
                    End Select
                Loop
            Catch ex As IOException
                ' The client has closed the connection.
            End Try
        End Using
    End Sub

    ' Joins the packets of one message; type is the packet type.
    Private Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            ReadFully(s, header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            ReadFully(s, body)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub ReadFully(ByVal s As Stream, ByVal buffer As Byte())
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer = s.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Throw New EndOfStreamException()
            got += n
        End While
    End Sub

    ' Sends a reply in packets of at most 4096 bytes, header included.
    Private Sub Send(ByVal s As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = (offset + size = payload.Length)
            s.Write(New Byte() {4, If(last, 1, 0), (size + 8) \ 256, (size + 8) Mod 256, 0, 0, id Mod 256, 0}, 0, 8)
            s.Write(payload, offset, size)
            offset += size : id += 1
        Loop Until offset = payload.Length
    End Sub

    ' Option headers (token, big-endian offset and length), 0xFF, then VERSION, ENCRYPTION (2: not
    ' supported), INSTOPT, THREADID (empty) and MARS.
    Private Function PreLoginReply() As Byte()
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                           16, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    ' Takes any login and answers with the database that the client asked for.
    Private Function LoginReply(ByVal data As Byte()) As Byte()
        Dim offset As Integer = BitConverter.ToUInt16(data, 68)
        Dim database As String = Encoding.Unicode.GetString(data, offset, BitConverter.ToUInt16(data, 70) * 2)
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        EnvChange(w, 1, database)
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
        EnvChange(w, 4, "4096")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + 2 * "TdsStub".Length)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarChar(w, "TdsStub") : w.Write(New Byte() {1, 0, 0, 0})
        Done(w, &HFD, 0, 0)
        Return m.ToArray()
    End Function

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal value As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 4 * value.Length)) : w.Write(type)
        BVarChar(w, value) : BVarChar(w, value)
    End Sub

    Private Sub BVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal count As Long)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    ' sp_executesql: the statement, its declarations, then the statement's parameters by name.
    Private Function RpcCommand(ByVal data As Byte(), ByVal cn As SqliteConnection) As SqliteCommand
        Dim r As New BinaryReader(New MemoryStream(data))
        ' ALL_HEADERS, then 0xFFFF, the procedure id and the option flags.
        r.BaseStream.Position = r.ReadInt32() + 6
        Dim cmd As New SqliteCommand("", cn)
        While r.BaseStream.Position < data.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim value As Object = ReadValue(r)
            If name <> "" Then
                cmd.Parameters.AddWithValue(name, If(value, DBNull.Value))
            ElseIf cmd.CommandText = "" Then
                cmd.CommandText = value
            End If
        End While
        Return cmd
    End Function

    ' A parameter's TYPE_INFO and value: NVARCHAR, FLTN or INTN; Nothing for NULL.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        If type = &HE7 Then
            Dim max As UShort = r.ReadUInt16()
            r.ReadBytes(5)
            If max < &HFFFF Then
                Dim length As UShort = r.ReadUInt16()
                If length = &HFFFF Then Return Nothing
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            End If
            ' nvarchar(max): total length, then chunks up to one of length 0.
            If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
            Dim text As New MemoryStream
            Dim chunk As Integer = r.ReadInt32()
            While chunk > 0
                text.Write(r.ReadBytes(chunk), 0, chunk)
                chunk = r.ReadInt32()
            End While
            Return Encoding.Unicode.GetString(text.ToArray())
        End If
        r.ReadByte()
        Dim bytes As Byte() = r.ReadBytes(r.ReadByte())
        Select Case bytes.Length
            Case 0 : Return Nothing
            Case 1 : Return bytes(0)
            Case 2 : Return BitConverter.ToInt16(bytes, 0)
            Case 4 : Return If(type = &H6D, CObj(BitConverter.ToSingle(bytes, 0)), BitConverter.ToInt32(bytes, 0))
            Case Else : Return If(type = &H6D, CObj(BitConverter.ToDouble(bytes, 0)), BitConverter.ToInt64(bytes, 0))
        End Select
    End Function

    ' Runs the command on SQLite and writes its result sets, or its error, as TDS tokens.
    Private Function Execute(ByVal cmd As SqliteCommand, ByVal rpc As Boolean) As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        Try
            Using cmd
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then Done(w, doneToken, &H11, WriteResult(w, reader))
                    Loop While reader.NextResult()
                    Done(w, doneToken, If(rpc, &H11, &H10), Math.Max(0, reader.RecordsAffected))
                End Using
            End Using
            If rpc Then w.Write(CByte(&H79)) : w.Write(0) : Done(w, &HFE, 0, 0)
        Catch ex As Exception
            m.SetLength(0)
            Dim server As String = "TdsStub"
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * ex.Message.Length + 2 * server.Length))
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(ex.Message.Length)) : w.Write(Encoding.Unicode.GetBytes(ex.Message))
            BVarChar(w, server) : BVarChar(w, "") : w.Write(1)
            Done(w, If(rpc, &HFE, &HFD), 2, 0)
        End Try
        Return m.ToArray()
    End Function

    ' COLMETADATA and ROWs of one result set; each column's type is chosen from its values:
    ' all whole numbers INTN, all numbers FLTN, else (or all NULL) NVARCHAR. Returns the row count.
    Private Function WriteResult(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim column As Integer = i
            Dim values As List(Of Object) = rows.Select(Function(row) row(column)).Where(Function(v) Not IsDBNull(v)).ToList()
            types(i) = If(values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long), &H26,
                       If(values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &H6D, &HE7))
            w.Write(0) : w.Write(CUShort(1)) : w.Write(types(i))
            If types(i) = &HE7 Then w.Write(CUShort(8000)) : w.Write(Collation) Else w.Write(CByte(8))
            BVarChar(w, reader.GetName(i))
        Next
        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To values.Length - 1
                If types(i) = &HE7 Then
                    If IsDBNull(values(i)) Then w.Write(UShort.MaxValue) : Continue For
                    Dim bytes As Byte() = Encoding.Unicode.GetBytes(values(i).ToString())
                    w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                ElseIf IsDBNull(values(i)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If types(i) = &H26 Then w.Write(CLng(values(i))) Else w.Write(CDbl(values(i)))
                End If
            Next
        Next
        Return rows.Count
    End Function

End Module
