' Stand-in for Microsoft SQL Server, which can't be had here: a small TDS server on 127.0.0.1 that answers
' what Mono's SqlClient sends for this module and hands the SQL to SQLite.
' Usage: SqlServer PORT DATABASE-FILE [SCRIPT ...]; the scripts, split at lines that hold only GO,
' run when the database file is new.
Module SqlServer

    Private db As SqliteConnection

    Sub Main(ByVal args As String())
        Dim isNew As Boolean = Not File.Exists(args(1))
        db = New SqliteConnection("Data Source=" & args(1))
        db.Open()
        If isNew Then
            For Each script In args.Skip(2)
                For Each batch In Regex.Split(File.ReadAllText(script), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim <> "" Then Execute(Nothing, batch, {})
                Next
            Next
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    ' Answers one client's messages until it closes the connection.
    Private Sub Serve(ByVal client As TcpClient)
        Dim stream As Stream = client.GetStream()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                Dim out As New BinaryWriter(New MemoryStream)
                Select Case type
                    Case &H12 ' PRELOGIN: version 16.0, encryption not supported
                        out.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: collation, LOGINACK (TDS 7.4), DONE
                        out.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                        out.Write(CByte(&HAD))
                        out.Write(CShort(10 + 2 * "SqlServer".Length))
                        out.Write(New Byte() {1, &H74, 0, 0, 4})
                        WriteText(out, "SqlServer", 1)
                        out.Write(New Byte() {16, 0, 0, 0})
                        WriteDone(out, 0, 0)
                    Case 1 ' SQL batch: ALL_HEADERS, then the statement
                        Dim headers As Integer = BitConverter.ToInt32(message, 0)
                        Execute(out, Encoding.Unicode.GetString(message, headers, message.Length - headers), {})
                    Case 3 ' RPC sp_executesql: statement, declarations, then the parameters
                        Dim values As List(Of KeyValuePair(Of String, Object)) = ReadRpc(message)
                        Execute(out, CStr(values(0).Value), values.Skip(2))
                End Select
                Dim data As Byte() = CType(out.BaseStream, MemoryStream).ToArray()
                Dim offset As Integer = 0
                Dim last As Boolean
                Do ' tabular result in packets of at most 4096 bytes
                    Dim size As Integer = Math.Min(4088, data.Length - offset)
                    last = offset + size = data.Length
                    stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0})
                    stream.Write(data, offset, size)
                    offset += size
                Loop Until last
            Loop
        Catch ex As IOException
        End Try
        client.Close()
    End Sub

    ' Reads one message: its packets up to the one marked end of message.
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' The parameters of an RPC call, all NVARCHAR, with their names.
    Private Function ReadRpc(ByVal message As Byte()) As List(Of KeyValuePair(Of String, Object))
        Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        Dim values As New List(Of KeyValuePair(Of String, Object))
        reader.ReadBytes(reader.ReadInt32() - 4)
        Dim nameLength As Integer = reader.ReadUInt16()
        reader.ReadBytes(If(nameLength = &HFFFF, 2, 2 * nameLength)) ' procedure id or name
        reader.ReadUInt16() ' option flags
        While reader.BaseStream.Position < message.Length
            Dim name As New String(reader.ReadChars(reader.ReadByte()))
            reader.ReadBytes(2) ' status flags, type NVARCHAR
            Dim maxLength As Integer = reader.ReadUInt16()
            reader.ReadBytes(5) ' collation
            Dim value As Object = DBNull.Value
            If maxLength = &HFFFF Then ' NVARCHAR(MAX): total length, then chunks up to a zero length
                If reader.ReadInt64() <> -1 Then
                    Dim text As New StringBuilder
                    Dim chunk As Integer = reader.ReadInt32()
                    While chunk > 0
                        text.Append(reader.ReadChars(chunk \ 2))
                        chunk = reader.ReadInt32()
                    End While
                    value = text.ToString()
                End If
            Else
                Dim length As Integer = reader.ReadUInt16()
                If length <> &HFFFF Then value = New String(reader.ReadChars(length \ 2))
            End If
            values.Add(New KeyValuePair(Of String, Object)(name, value))
        End While
        Return values
    End Function

    ' Runs one statement on SQLite, after turning the T-SQL forms the module uses into SQLite's, and writes
    ' its columns and rows (all NVARCHAR) or its error, then DONE with the row count.
    Private Sub Execute(ByVal out As BinaryWriter, ByVal sql As String, ByVal parameters As IEnumerable(Of KeyValuePair(Of String, Object)))
        sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "TRUNCATE\s+TABLE", "DELETE FROM", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "int\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)[^,]*?PRIMARY\s+KEY", "INTEGER PRIMARY KEY", RegexOptions.IgnoreCase)
        Dim count As Long = 0
        SyncLock db
            Using command As SqliteCommand = db.CreateCommand()
                command.CommandText = sql
                For Each parameter In parameters
                    command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                Next
                If out Is Nothing Then
                    command.ExecuteNonQuery()
                    Return
                End If
                Try
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        If reader.FieldCount > 0 Then
                            out.Write(CByte(&H81))
                            out.Write(CShort(reader.FieldCount))
                            For i As Integer = 0 To reader.FieldCount - 1
                                out.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                                WriteText(out, reader.GetName(i), 1)
                            Next
                        End If
                        While reader.Read()
                            count += 1
                            out.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then out.Write(&HFFFFUS) Else WriteText(out, reader.GetString(i), 2, 2)
                            Next
                        End While
                        If reader.FieldCount = 0 Then count = Math.Max(0, reader.RecordsAffected)
                    End Using
                    WriteDone(out, &H10, count)
                Catch ex As SqliteException
                    Dim message As String = ex.Message
                    out.Write(CByte(&HAA))
                    out.Write(CShort(14 + 2 * message.Length))
                    out.Write(50000)
                    out.Write(New Byte() {1, 16})
                    WriteText(out, message, 2)
                    out.Write(New Byte() {0, 0, 0, 0, 0, 0})
                    WriteDone(out, 2, 0)
                End Try
            End Using
        End SyncLock
    End Sub

    ' Text in UTF-16 after its length, in characters or, with bytesPerUnit 2, in bytes.
    Private Sub WriteText(ByVal out As BinaryWriter, ByVal text As String, ByVal lengthSize As Integer, Optional ByVal bytesPerUnit As Integer = 1)
        If lengthSize = 1 Then out.Write(CByte(text.Length)) Else out.Write(CUShort(text.Length * bytesPerUnit))
        out.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(ByVal out As BinaryWriter, ByVal status As Short, ByVal count As Long)
        out.Write(CByte(&HFD))
        out.Write(status)
        out.Write(CShort(0))
        out.Write(count)
    End Sub

End Module
