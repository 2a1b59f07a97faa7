' SQL Server stand-in: not SQL Server, only the part of TDS that Mono's SqlClient uses for this program.
' It listens on 127.0.0.1:1433, answers PRELOGIN, accepts the integrated LOGIN7 as it comes, and runs
' each sp_executesql statement with its parameters on SQLite: one database file per Initial Catalog,
' named <catalog>.db in the folder given as its argument. Rows and SQLite's errors go back as TDS.

Module Program

    Dim folder As String
    Dim collation() As Byte = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args() As String)
        folder = args(0)
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, databases in " & folder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Sub Serve(ByVal client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Dim stream = client.GetStream()
            Do
                Dim type As Byte
                Dim data = ReadMessage(stream, type)
                If data Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Select Case type
                    Case &H12 : reply.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 10, 0, 0, 0, 0, 0, 2, 0}, 0, 24)
                    Case &H10 : db = Login(data, New BinaryWriter(reply))
                    Case 3 : Rpc(data, db, reply)
                    Case Else : Exit Do
                End Select
                Send(stream, reply.ToArray())
            Loop
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        client.Close()
        If db IsNot Nothing Then db.Dispose()
    End Sub

    Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, body) Then Return Nothing
            data.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return data.ToArray()
    End Function

    Function ReadFull(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim count = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim header() As Byte = {4, If(offset + size = data.Length, 1, 0), (size + 8) \ 256, (size + 8) Mod 256, 0, 0, 1, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    ''' <summary>
    ''' Only the database name is read from the login; the user name and password are never checked,
    ''' so no login fails, unlike SQL Server.
    ''' </summary>
    Function Login(ByVal data() As Byte, ByVal w As BinaryWriter) As SqliteConnection
        Dim catalog = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(folder, catalog & ".db"))
        db.Open()
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(collation) : w.Write(CByte(0))
        w.Write(CByte(&HAD)) : w.Write(CShort(22)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteName(w, "SQLite")
        w.Write(New Byte() {10, 0, 0, 0})
        Done(w, &HFD, 0, 0)
        Return db
    End Function

    Sub Rpc(ByVal data() As Byte, ByVal db As SqliteConnection, ByVal reply As MemoryStream)
        Dim r As New BinaryReader(New MemoryStream(data))
        r.ReadBytes(r.ReadInt32() - 4 + 6) ' ALL_HEADERS, then 0xFFFF, the proc id of sp_executesql and the option flags
        Dim name As String = Nothing
        ' The statement runs on SQLite, so it must be SQLite SQL, not T-SQL; the next parameter,
        ' the declarations, is read and dropped.
        Dim cmd As New SqliteCommand(ReadParameter(r, name), db)
        ReadParameter(r, name)
        While r.BaseStream.Position < data.Length
            Dim value = ReadParameter(r, name)
            cmd.Parameters.AddWithValue(name, value)
        End While
        Dim w As New BinaryWriter(reply)
        Try
            Query(cmd, w)
        Catch ex As Exception
            reply.SetLength(0)
            Dim text = Encoding.Unicode.GetBytes(ex.Message)
            ' Every error goes back with one fixed number and SQLite's message, not SQL Server's
            ' own numbers.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + text.Length)) : w.Write(50000) : w.Write(New Byte() {1, 16})
            w.Write(CShort(text.Length \ 2)) : w.Write(text) : w.Write(CShort(0)) : w.Write(1)
            Done(w, &HFE, 2, 0)
        End Try
    End Sub

    Function ReadParameter(ByVal r As BinaryReader, ByRef name As String) As Object
        name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
        r.ReadByte()
        Select Case r.ReadByte()
            Case &HE7
                r.ReadBytes(7)
                Dim size = r.ReadUInt16()
                If size = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(size))
            Case &H6D
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 4 : Return r.ReadSingle()
                    Case Else : Return r.ReadDouble()
                End Select
        End Select
        ' Only two parameter type codes are read; any other throws outside Rpc's Try, so Serve
        ' drops the connection, where SQL Server would accept the type.
        Throw New NotSupportedException("parameter type")
    End Function

    Sub Query(ByVal cmd As SqliteCommand, ByVal w As BinaryWriter)
        Dim rows As New List(Of Object())
        Dim count As Integer
        Using reader = cmd.ExecuteReader()
            count = reader.FieldCount
            If count > 0 Then w.Write(CByte(&H81)) : w.Write(CShort(count))
            While reader.Read()
                Dim values(count - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
            End While
            Dim kinds(count - 1) As Byte
            For i = 0 To count - 1
                Dim column = i
                Dim sample = rows.Select(Function(row) row(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
                ' Column types follow the first non-null value, not a declared type: integers,
                ' reals, else text; an all-null column is sent as text.
                kinds(i) = If(TypeOf sample Is Long OrElse TypeOf sample Is Integer, &H26, If(TypeOf sample Is Double OrElse TypeOf sample Is Decimal, &H6D, &HE7))
                w.Write(0) : w.Write(CShort(1)) : w.Write(kinds(i))
                If kinds(i) = &HE7 Then w.Write(CShort(8000)) : w.Write(collation) Else w.Write(CByte(8))
                WriteName(w, reader.GetName(i))
            Next
            For Each row In rows
                w.Write(CByte(&HD1))
                For i = 0 To count - 1
                    If kinds(i) = &HE7 Then
                        Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(i)))
                        w.Write(If(IsDBNull(row(i)), CShort(-1), CShort(text.Length))) : w.Write(text)
                    ElseIf IsDBNull(row(i)) Then
                        w.Write(CByte(0))
                    ElseIf kinds(i) = &H26 Then
                        w.Write(CByte(8)) : w.Write(Convert.ToInt64(row(i)))
                    Else
                        w.Write(CByte(8)) : w.Write(Convert.ToDouble(row(i)))
                    End If
                Next
            Next
            Done(w, &HFE, &H10, If(count > 0, rows.Count, reader.RecordsAffected))
        End Using
    End Sub

    Sub WriteName(ByVal w As BinaryWriter, ByVal name As String)
        w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Short, ByVal rows As Long)
        w.Write(token) : w.Write(status) : w.Write(CShort(0)) : w.Write(rows)
    End Sub

End Module
