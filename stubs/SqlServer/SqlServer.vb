' Stand-in for SQL Server, which can't be had here: it listens for TDS on 127.0.0.1 and runs what
' SqlClient sends for this site (SQL batches and sp_executesql with NVARCHAR and INT values) on a SQLite
' database file, made from the schema file when the file is missing.
' Arguments: the database file, the schema file, the port.
Module SqlServer
    Dim Database As String
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Database = "Data Source=" & args(0)
        If Not File.Exists(args(0)) Then
            Using connection As New SqliteConnection(Database)
                connection.Open()
                Call New SqliteCommand(File.ReadAllText(args(1)), connection).ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(2)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), connection As New SqliteConnection(Database)
            connection.Open()
            Do
                Dim type As Byte, message = Receive(stream, type)
                If message Is Nothing Then Exit Do
                Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
                Dim reply As New MemoryStream, w As New BinaryWriter(reply, Encoding.Unicode)
                Select Case type
                    Case 18 ' pre-login: VERSION, and ENCRYPTION 2 (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case 16 ' login: the collation, then LOGINACK for TDS 7.4
                        ' The login packet is never parsed: any user name and password get a
                        ' LOGINACK, whereas SQL Server refuses a login it cannot authenticate.
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                        w.Write(New Byte() {&HAD, 12, 0, 1, &H74, 0, 0, 4, 1, AscW("S"), 0, 15, 0, 0, 0})
                        Done(w, 0, 0)
                    Case 1 ' SQL batch
                        r.ReadBytes(r.ReadInt32() - 4)
                        Run(w, New String(r.ReadChars(message.Length)), New List(Of (String, Object)), connection)
                    Case 3 ' sp_executesql: the statement, its declarations, then the values
                        r.ReadBytes(r.ReadInt32() + 2)
                        Dim values As New List(Of (String, Object))
                        Do While r.BaseStream.Position < message.Length
                            Dim name = New String(r.ReadChars(r.ReadByte()))
                            r.ReadByte()
                            ' Only NVARCHAR (0xE7) values are decoded here. Any other type is read
                            ' as a four-byte integer, whereas SQL Server accepts every RPC
                            ' parameter type.
                            If r.ReadByte() = &HE7 Then
                                r.ReadBytes(7)
                                Dim length = r.ReadUInt16()
                                values.Add((name, If(length = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(length)))))
                            Else
                                r.ReadBytes(2)
                                values.Add((name, r.ReadInt32()))
                            End If
                        Loop
                        Run(w, values(0).Item2, values.Skip(2), connection)
                End Select
                Send(stream, If(type = 18, 18, 4), reply.ToArray())
            Loop
        End Using
    End Sub

    Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            stream.ReadExactly(data)
            message.Write(data)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub Send(stream As Stream, type As Byte, data As Byte())
        Dim offset = 0
        Do
            Dim length = Math.Min(4088, data.Length - offset)
            stream.Write(New Byte() {type, If(offset + length = data.Length, 1, 0), (length + 8) >> 8, (length + 8) And 255, 0, 0, 1, 0})
            stream.Write(data, offset, length)
            offset += length
        Loop While offset < data.Length
    End Sub

    Sub Done(w As BinaryWriter, status As Short, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CShort(0)) : w.Write(count)
    End Sub

    ''' <summary>
    ''' Writes the statement's rows, BIT columns as BITN, integer columns as INTN and the rest as
    ''' NVARCHAR, or its error.
    ''' </summary>
    Sub Run(w As BinaryWriter, sql As String, values As IEnumerable(Of (String, Object)), connection As SqliteConnection)
        Try
            Dim command As New SqliteCommand(sql, connection)
            For Each value In values
                command.Parameters.AddWithValue(value.Item1, value.Item2)
            Next
            Using reader = command.ExecuteReader()
                Dim types = Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.GetDataTypeName(i).StartsWith("BIT"), &H68, If(reader.GetDataTypeName(i).StartsWith("INT"), &H26, &HE7))).ToArray()
                Dim count = reader.RecordsAffected
                If types.Length > 0 Then
                    w.Write(CByte(&H81)) : w.Write(CShort(types.Length))
                    For i = 0 To types.Length - 1
                        w.Write(0) : w.Write(CShort(1)) : w.Write(CByte(types(i)))
                        If types(i) = &HE7 Then w.Write(CShort(8000)) : w.Write(Collation) Else w.Write(CByte(If(types(i) = &H68, 1, 8)))
                        w.Write(CByte(reader.GetName(i).Length)) : w.Write(reader.GetName(i).ToCharArray())
                    Next
                    count = 0
                    While reader.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To types.Length - 1
                            If reader.IsDBNull(i) Then
                                If types(i) = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                            ElseIf types(i) = &H68 Then
                                w.Write(CByte(1)) : w.Write(reader.GetBoolean(i))
                            ElseIf types(i) = &H26 Then
                                w.Write(CByte(8)) : w.Write(reader.GetInt64(i))
                            Else
                                w.Write(CShort(reader.GetString(i).Length * 2)) : w.Write(reader.GetString(i).ToCharArray())
                            End If
                        Next
                        count += 1
                    End While
                End If
                Done(w, &H10, count)
            End Using
        Catch e As Exception
            w.BaseStream.SetLength(0)
            ' Every failure is sent as error number 50000 with state 1 and class 16, carrying the
            ' SQLite message. SQL Server instead sends the engine's own number and severity for
            ' each error.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + e.Message.Length * 2)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CShort(e.Message.Length)) : w.Write(e.Message.ToCharArray()) : w.Write(CShort(0)) : w.Write(0)
            Done(w, 2, 0)
        End Try
    End Sub
End Module
