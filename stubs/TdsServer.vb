' Stand-in for SQL Server, for the tests and the example: not SQL Server. It answers the TDS protocol
' as far as System.Data.SqlClient needs it (login without encryption, SQL batches, RPC calls of
' sp_executesql and of stored procedures) and runs every statement on a SQLite database file.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class TdsServer
    Private Class StoredProcedure
        Public Body As String
        Public ReadOnly Defaults As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private ReadOnly connectionString As String
    Private ReadOnly procedures As New Dictionary(Of String, StoredProcedure)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Makes the database file anew and runs the .sql files on it, batch by batch (GO lines
    ''' part them). A CREATE PROCEDURE batch is kept and run when an RPC names it.</summary>
    Public Sub New(databaseFile As String, sqlFiles As IEnumerable(Of String))
        ' Each start deletes the file and rebuilds the schema from the .sql files, so no data
        ' outlives the process, unlike a SQL Server database.
        If File.Exists(databaseFile) Then File.Delete(databaseFile)
        connectionString = "Data Source=" & databaseFile
        Using cn As New SqliteConnection(connectionString)
            cn.Open()
            For Each sqlFile In sqlFiles
                For Each batch In Regex.Split(File.ReadAllText(sqlFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim proc = Regex.Match(batch, "^\s*(?:--.*\n\s*)*CREATE\s+PROC(?:EDURE)?\s+(\S+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                    If proc.Success Then
                        Dim sp As New StoredProcedure With {.Body = proc.Groups(3).Value}
                        For Each p As Match In Regex.Matches(proc.Groups(2).Value, "(@\w+)\s+\w+(?:\s*\([^)]*\))?(?:\s*=\s*('(?:[^']|'')*'|[^\s,]+))?")
                            Dim def = p.Groups(2).Value
                            ' Defaults are kept as the literal's text with its quotes removed,
                            ' whatever the parameter's declared type, where SQL Server converts
                            ' them to that type.
                            sp.Defaults(p.Groups(1).Value) = If(def = "" OrElse def.ToUpper() = "NULL", DBNull.Value, def.Trim("'"c).Replace("''", "'"))
                        Next
                        ' Procedures live only in this dictionary, keyed by the name without
                        ' schema or brackets, so equal names in two schemas replace each other,
                        ' unlike in SQL Server.
                        procedures(ProcedureName(proc.Groups(1).Value)) = sp
                    ElseIf batch.Trim() <> "" Then
                        Using cmd = cn.CreateCommand()
                            ' Text compares without case, as under SQL Server's default collation.
                            cmd.CommandText = Regex.Replace(batch, "(CHAR\s*\(\s*\d+\s*\))", "$1 COLLATE NOCASE", RegexOptions.IgnoreCase)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            Next
        End Using
    End Sub

    Private Shared Function ProcedureName(name As String) As String
        Return name.Split("."c).Last().Trim("["c, "]"c)
    End Function

    Public Sub Start(port As Integer)
        Listen(port, AddressOf Serve)
    End Sub

    ' One SQLite connection for each client connection, in autocommit.
    Private Sub Serve(client As TcpClient)
        Using cn As New SqliteConnection(connectionString), stream = client.GetStream()
            cn.Open()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    ' A message of any other type, such as an attention, gets no reply here, while
                    ' SQL Server answers it.
                    Select Case type
                        Case &H12 : Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, &H10, 0, 3, &HE8, 0, 0, 2})
                        ' Any login is accepted without checking the user or password, unlike SQL
                        ' Server.
                        Case &H10 : Send(stream, LoginReply())
                        Case &H1 : Send(stream, Execute(cn, Encoding.Unicode.GetString(message.AsSpan(BitConverter.ToInt32(message, 0))), {}, &HFD))
                        Case &H3 : Send(stream, RunRpc(cn, message))
                    End Select
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is EndOfStreamException
            End Try
        End Using
    End Sub

    ' Joins the packets of one message; the last one has status bit 0x01.
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, payload.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + size = payload.Length, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And &HFF
            packet(6) = 1
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
        Loop Until offset = payload.Length
    End Sub

    Private Shared Function LoginReply() As Byte()
        Dim w As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
        Dim program = "TDS stand-in"
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + program.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4, program.Length})
        w.Write(program.ToCharArray())
        w.Write(New Byte() {1, 0, 0, 0})
        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        WriteDone(w, &HFD, 0, 0, 0)
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' An RPC names sp_executesql (ProcID 10: @stmt, @params, then the values) or a kept procedure.
    Private Function RunRpc(cn As SqliteConnection, msg As Byte()) As Byte()
        Dim pos = BitConverter.ToInt32(msg, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(msg, pos)
        pos += 2
        Dim procName As String = Nothing
        If nameLength = &HFFFF Then
            pos += 2
        Else
            procName = ProcedureName(Encoding.Unicode.GetString(msg, pos, nameLength * 2))
            pos += nameLength * 2
        End If
        pos += 2
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Do While pos < msg.Length
            Dim name = Encoding.Unicode.GetString(msg, pos + 1, msg(pos) * 2)
            pos += 1 + msg(pos) * 2 + 1
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(msg, pos)))
        Loop
        If procName Is Nothing Then Return Execute(cn, values(0).Value, values.Skip(2), &HFE)
        Dim sp As StoredProcedure = Nothing
        If Not procedures.TryGetValue(procName, sp) Then Return ErrorReply("Could not find stored procedure '" & procName & "'.", &HFE)
        Dim given = values.ToDictionary(Function(v) v.Key, Function(v) v.Value, StringComparer.OrdinalIgnoreCase)
        Return Execute(cn, sp.Body, sp.Defaults.Select(Function(p) New KeyValuePair(Of String, Object)(p.Key, If(given.ContainsKey(p.Key), given(p.Key), p.Value))), &HFE)
    End Function

    ' TYPE_INFO and value of one string parameter: NVARCHAR (PLP chunks when nvarchar(max)) or NTEXT.
    Private Shared Function ReadValue(msg As Byte(), ByRef pos As Integer) As Object
        Dim type = msg(pos)
        If type = &H63 Then
            Dim length = BitConverter.ToInt32(msg, pos + 10)
            pos += 14 + Math.Max(length, 0)
            Return If(length < 0, DBNull.Value, Encoding.Unicode.GetString(msg, pos - length, length))
        End If
        ' Only NVARCHAR and NTEXT parameters are read; any other type throws here, where SQL
        ' Server accepts every parameter type.
        If type <> &HE7 Then Throw New NotSupportedException("parameter type " & type)
        Dim maxBytes As Integer = BitConverter.ToUInt16(msg, pos + 1)
        pos += 8
        If maxBytes <> &HFFFF Then
            Dim length As Integer = BitConverter.ToUInt16(msg, pos)
            If length = &HFFFF Then pos += 2 : Return DBNull.Value
            pos += 2 + length
            Return Encoding.Unicode.GetString(msg, pos - length, length)
        End If
        If BitConverter.ToInt64(msg, pos) = -1 Then pos += 8 : Return DBNull.Value
        pos += 8
        Dim text As New MemoryStream()
        Do
            Dim chunk = BitConverter.ToInt32(msg, pos)
            text.Write(msg, pos + 4, chunk)
            pos += 4 + chunk
            If chunk = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
        Loop
    End Function

    ' Runs the SQL; each result set goes back with its column types inferred from its values.
    Private Shared Function Execute(cn As SqliteConnection, sql As String, values As IEnumerable(Of KeyValuePair(Of String, Object)), doneToken As Byte) As Byte()
        Dim w As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
        Try
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                For Each v In values
                    cmd.Parameters.AddWithValue(v.Key, v.Value)
                Next
                Using reader = cmd.ExecuteReader()
                    Dim selected As Long = -1
                    Do
                        If reader.FieldCount > 0 Then
                            Dim rows As New List(Of Object())
                            Do While reader.Read()
                                Dim row(reader.FieldCount - 1) As Object
                                reader.GetValues(row)
                                rows.Add(row)
                            Loop
                            WriteResult(w, Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray(), rows)
                            selected = Math.Max(selected, 0) + rows.Count
                        End If
                    Loop While reader.NextResult()
                    If selected >= 0 Then
                        WriteDone(w, doneToken, &H10, &HC1, selected)
                    Else
                        WriteDone(w, doneToken, &H10, &HC5, Math.Max(reader.RecordsAffected, 0))
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return ErrorReply(ex.Message, doneToken)
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Sub WriteResult(w As BinaryWriter, names As String(), rows As List(Of Object()))
        ' 1 = INTN(8), 2 = FLTN(8), 0 = NVARCHAR; a column with no value is NVARCHAR.
        Dim kinds = names.Select(Function(n, i)
                                     Dim present = rows.Select(Function(r) r(i)).Where(Function(v) v IsNot DBNull.Value).ToList()
                                     If present.Count = 0 Then Return 0
                                     ' A column of whole numbers goes out as an 8-byte integer, so
                                     ' SqlClient reads Int64 even where SQL Server would send an
                                     ' int column as Int32.
                                     If present.All(Function(v) TypeOf v Is Long) Then Return 1
                                     Return If(present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), 2, 0)
                                 End Function).ToArray()
        w.Write(CByte(&H81))
        w.Write(CShort(names.Length))
        For i = 0 To names.Length - 1
            w.Write(New Byte() {0, 0, 0, 0, 1, 0})
            w.Write(If(kinds(i) = 1, New Byte() {&H26, 8}, If(kinds(i) = 2, New Byte() {&H6D, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})))
            w.Write(CByte(names(i).Length))
            w.Write(names(i).ToCharArray())
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To names.Length - 1
                If kinds(i) = 0 Then
                    If row(i) Is DBNull.Value Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        Dim text = Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture)
                        w.Write(CUShort(text.Length * 2))
                        w.Write(text.ToCharArray())
                    End If
                ElseIf row(i) Is DBNull.Value Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If kinds(i) = 1 Then w.Write(CLng(row(i))) Else w.Write(CDbl(row(i)))
                End If
            Next
        Next
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Byte, status As Short, command As Short, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    ' An ERROR token of class 16 reaches the caller as SqlException; the connection stays usable.
    Private Shared Function ErrorReply(message As String, doneToken As Byte) As Byte()
        Dim w As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
        w.Write(CByte(&HAA))
        w.Write(CShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4))
        ' Every error carries number 50000, whatever failed, where SQL Server sends each error's
        ' own number.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CShort(message.Length))
        w.Write(message.ToCharArray())
        w.Write(New Byte() {0, 0})
        w.Write(0)
        WriteDone(w, doneToken, 2, 0, 0)
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function
End Class
