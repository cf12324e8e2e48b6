' Stand-in for SQL Server: speaks the part of the TDS 7.4 protocol that Form1 uses on 127.0.0.1,1433
' and runs every statement in SQLite. Usage: SqlServerStandIn [script.sql] [database.db]; the database
' file is made from the script when it does not exist yet.
Module SqlServerStandIn
    Private Db As SqliteConnection
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const IntType As Byte = &H26, NVarCharType As Byte = &HE7, DateTimeType As Byte = &H6F, MoneyType As Byte = &H6E
    Private ReadOnly Epoch As New DateTime(1900, 1, 1)

    Sub Main(args As String())
        Dim script = If(args.Length > 0, args(0), "src/Northwind.sql")
        Dim file = If(args.Length > 1, args(1), "Northwind.db")
        Dim isNew = Not IO.File.Exists(file)
        Db = New SqliteConnection("Data Source=" & file)
        Db.Open()
        If isNew Then
            Using cmd = Db.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(script)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1,1433, data in " & file)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Return
                    Dim reply As New MemoryStream()
                    Dim w As New BinaryWriter(reply)
                    SyncLock Db
                        Select Case type
                            Case &H12 ' PRELOGIN: VERSION and ENCRYPTION = not supported
                                w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                            Case &H10 ' LOGIN7: any SQL login is accepted
                                Token(w, &HE3, Sub(t)
                                                   t.Write(CByte(7)) : t.Write(CByte(5)) : t.Write(Collation) : t.Write(CByte(0))
                                               End Sub)
                                Token(w, &HAD, Sub(t)
                                                   t.Write(CByte(1)) : t.Write(New Byte() {&H74, 0, 0, 4})
                                                   BVarChar(t, "SQL Server stand-in") : t.Write(New Byte() {15, 0, 0, 0})
                                               End Sub)
                                Done(w, 0, 0, 0)
                            Case &H1 ' SQL batch
                                Dim start = BitConverter.ToInt32(message, 0)
                                Batch(w, Encoding.Unicode.GetString(message, start, message.Length - start))
                            Case &H3 ' RPC: sp_executesql
                                Rpc(w, New BinaryReader(New MemoryStream(message)))
                            Case Else
                                ' Any other request, such as a transaction manager request, only
                                ' gets an empty DONE here, whereas SQL Server acts on it.
                                Done(w, 0, 0, 0)
                        End Select
                    End SyncLock
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim count = 0
        While count < buffer.Length
            Dim n = stream.Read(buffer, count, buffer.Length - count)
            If n = 0 Then Return False
            count += n
        End While
        Return True
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Dim offset = 0, packet = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packet And 255), 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size : packet += 1
        Loop Until offset = data.Length
    End Sub

    ' SqlCommandBuilder asks for the schema with SET FMTONLY ON / SET NO_BROWSETABLE ON around the query.
    Private Sub Batch(w As BinaryWriter, text As String)
        Using cmd = Db.CreateCommand()
            ' Every SET option turned ON or OFF is stripped from the batch and ignored here, while
            ' SQL Server applies it; only FMTONLY ON changes the reply, to column metadata and
            ' browse info with no rows.
            cmd.CommandText = Regex.Replace(text, "SET\s+\w+\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase)
            Run(w, cmd, Regex.IsMatch(text, "FMTONLY\s+ON", RegexOptions.IgnoreCase))
        End Using
    End Sub

    ' The parameters are @stmt, the declarations, then the values.
    Private Sub Rpc(w As BinaryWriter, r As BinaryReader)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength = r.ReadUInt16()
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2) + 2)
        Using cmd = Db.CreateCommand()
            Dim index = 0
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim value = ReadValue(r)
                If index = 0 Then cmd.CommandText = value
                ' The declarations string (index 1) is skipped and each value is bound by name
                ' with no declared type, so parameter types come only from the wire value.
                If index > 1 Then cmd.Parameters.AddWithValue(name, If(value, DBNull.Value))
                index += 1
            End While
            Run(w, cmd, False)
        End Using
    End Sub

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        If type = NVarCharType Then
            r.ReadBytes(7)
            Dim length = r.ReadUInt16()
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End If
        r.ReadByte()
        Dim size = r.ReadByte()
        If size = 0 Then Return Nothing
        Select Case type
            Case DateTimeType
                Dim days = r.ReadInt32()
                Return Epoch.AddDays(days).AddTicks(r.ReadUInt32() * 100000L \ 3)
            Case MoneyType
                Dim high As Long = r.ReadInt32()
                Return CDec((high << 32) Or r.ReadUInt32()) / 10000D
            Case Else
                Dim bytes = r.ReadBytes(size)
                Return If(size = 1, bytes(0), If(size = 2, BitConverter.ToInt16(bytes, 0), If(size = 4, BitConverter.ToInt32(bytes, 0), BitConverter.ToInt64(bytes, 0))))
        End Select
    End Function

    ' Each column's TDS type follows its declared type: int, n(var)char, datetime or money.
    Private Function TypeOfColumn(declared As String) As Byte
        declared = declared.ToLowerInvariant()
        If declared.Contains("int") Then Return IntType
        If declared.Contains("datetime") Then Return DateTimeType
        If declared.Contains("money") Then Return MoneyType
        Return NVarCharType
    End Function

    Private Sub Run(w As BinaryWriter, cmd As SqliteCommand, schemaOnly As Boolean)
        Try
            Using r = cmd.ExecuteReader()
                If r.FieldCount = 0 Then
                    Done(w, &H10, &HC5, r.RecordsAffected)
                    Return
                End If
                Dim schema = r.GetSchemaTable()
                Dim types(r.FieldCount - 1) As Byte
                w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
                For i = 0 To r.FieldCount - 1
                    Dim column = schema.Rows(i)
                    types(i) = TypeOfColumn(r.GetDataTypeName(i))
                    ' Flags: nullable as in the table, updatability 2 (unknown), which the client takes as writable.
                    w.Write(0) : w.Write(CUShort(If(column("AllowDBNull"), 1, 0) Or 8)) : w.Write(types(i))
                    If types(i) = NVarCharType Then
                        ' Every text column is described as nvarchar of 8000 bytes with one fixed
                        ' collation, whatever the table declares; SQL Server reports each column's
                        ' own length and collation.
                        w.Write(CUShort(8000)) : w.Write(Collation)
                    Else
                        w.Write(CByte(If(types(i) = IntType, 4, 8)))
                    End If
                    BVarChar(w, r.GetName(i))
                Next
                Dim count = 0
                If schemaOnly Then
                    BrowseInfo(w, schema)
                Else
                    While r.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To r.FieldCount - 1
                            WriteValue(w, types(i), r, i)
                        Next
                        count += 1
                    End While
                End If
                Done(w, &H10, &HC1, count)
            End Using
        Catch ex As SqliteException
            Token(w, &HAA, Sub(t)
                               ' Every SQLite failure is sent as error 50000, state 1, severity 16
                               ' with SQLite's message, unlike SQL Server, which gives each error
                               ' its own number and severity.
                               t.Write(50000) : t.Write(CByte(1)) : t.Write(CByte(16))
                               t.Write(CUShort(ex.Message.Length)) : t.Write(Encoding.Unicode.GetBytes(ex.Message))
                               BVarChar(t, "") : BVarChar(t, "") : t.Write(1)
                           End Sub)
            Done(w, 2, 0, 0)
        End Try
    End Sub

    ' TABNAME names the base tables and COLINFO gives each column its table and the key flag.
    Private Sub BrowseInfo(w As BinaryWriter, schema As DataTable)
        Dim tables As New List(Of String)
        For Each column As DataRow In schema.Rows
            If Not IsDBNull(column("BaseTableName")) AndAlso Not tables.Contains(column("BaseTableName")) Then tables.Add(column("BaseTableName"))
        Next
        Token(w, &HA4, Sub(t)
                           For Each table In tables
                               t.Write(CByte(1)) : t.Write(CUShort(table.Length)) : t.Write(Encoding.Unicode.GetBytes(table))
                           Next
                       End Sub)
        Token(w, &HA5, Sub(t)
                           For i = 0 To schema.Rows.Count - 1
                               Dim column = schema.Rows(i)
                               Dim table = If(IsDBNull(column("BaseTableName")), 0, tables.IndexOf(column("BaseTableName")) + 1)
                               t.Write(CByte(i + 1)) : t.Write(CByte(table))
                               t.Write(CByte(If(table = 0, 4, 0) Or If(column("IsKey") IsNot DBNull.Value AndAlso column("IsKey"), 8, 0)))
                           Next
                       End Sub)
    End Sub

    Private Sub WriteValue(w As BinaryWriter, type As Byte, r As SqliteDataReader, i As Integer)
        If r.IsDBNull(i) Then
            If type = NVarCharType Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case IntType
                w.Write(CByte(4)) : w.Write(r.GetInt32(i))
            Case DateTimeType
                Dim value = r.GetDateTime(i)
                w.Write(CByte(8)) : w.Write((value.Date - Epoch).Days) : w.Write(CUInt(value.TimeOfDay.Ticks * 3 \ 100000L))
            Case MoneyType
                Dim value = CLng(r.GetDecimal(i) * 10000D)
                w.Write(CByte(8)) : w.Write(CInt(value >> 32)) : w.Write(CUInt(value And &HFFFFFFFFL))
            Case Else
                Dim bytes = Encoding.Unicode.GetBytes(r.GetString(i))
                w.Write(CUShort(bytes.Length)) : w.Write(bytes)
        End Select
    End Sub

    Private Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim data As New MemoryStream()
        body(New BinaryWriter(data))
        w.Write(type) : w.Write(CUShort(data.Length)) : w.Write(data.ToArray())
    End Sub

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, command As UShort, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(command) : w.Write(count)
    End Sub
End Module
