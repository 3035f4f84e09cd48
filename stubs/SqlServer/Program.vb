' Stand-in for SQL Server, which can't be had on these machines. It listens on 127.0.0.1 and
' speaks the part of TDS 7.4 that System.Data.SqlClient uses for clsData's calls: pre-login
' without encryption, login, and RPC requests to sp_executesql with the parameter types those
' calls send. The SQL itself runs in SQLite: each database is one file <name>.db in the data
' folder, attached under its own name, and [db].[dbo].[table] is read as [db].[table].
' Arguments: port, data folder, and the schema file that a data folder with no database runs.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module Program
    Private ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    Private DataDir As String
    ' SQL_Latin1_General_CP1_CI_AS, announced at login; string parameters carry it back.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ' Pre-login reply: VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), each given
    ' as token, offset and length, then their values.
    Private ReadOnly PreLogin As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                           16, 0, 0, 0, 0, 0, 2, 0, 0}

    Sub Main(args As String())
        DataDir = Path.GetFullPath(args(1))
        Directory.CreateDirectory(DataDir)
        Db.Open()
        Dim files = Directory.GetFiles(DataDir, "*.db")
        For Each f In files
            Execute("CREATE DATABASE [" & Path.GetFileNameWithoutExtension(f) & "]")
        Next
        If files.Length = 0 Then
            For Each batch In Regex.Split(File.ReadAllText(args(2)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Execute(batch)
            Next
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0) & ", data in " & DataDir)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Execute(sql As String)
        Using cmd = Db.CreateCommand()
            cmd.CommandText = Translate(sql)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' T-SQL to SQLite: a database is a file attached under its name, the dbo schema part of a
    ' name is dropped, and (MAX) lengths go, as SQLite's text has no limit.
    Private Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "CREATE\s+DATABASE\s+\[?(\w+)\]?",
                            Function(m) "ATTACH DATABASE '" & Path.Combine(DataDir, m.Groups(1).Value & ".db").Replace("'", "''") & "' AS [" & m.Groups(1).Value & "]",
                            RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\.\[?dbo\]?\.", ".", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
    End Function

    ' One client connection: each request message gets its reply, until the client closes.
    Private Sub Serve(client As TcpClient)
        Dim s = client.GetStream(), size = 4096, type As Byte
        Try
            Dim msg = ReadMessage(s, type)
            Do Until msg Is Nothing
                Select Case type
                    Case &H12 : Send(s, PreLogin, size)
                    Case &H10 : size = BitConverter.ToInt32(msg, 8) : Send(s, LoginReply(msg, size), size)
                    Case &H3 : Send(s, RpcReply(msg), size)
                End Select
                msg = ReadMessage(s, type)
            Loop
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    ' A message is one or more packets of an 8-byte header and data; the last has status bit 1.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream, header(7) As Byte
        Do
            If s.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body)
            data.Write(body)
            If (header(1) And 1) = 1 Then Return data.ToArray()
        Loop
    End Function

    Private Sub Send(s As Stream, data As Byte(), size As Integer)
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(size - 8, data.Length - pos)
            s.Write(New Byte() {4, If(pos + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And &HFF, 0, 0, id And &HFF, 0})
            s.Write(data, pos, n)
            pos += n : id += 1
        Loop Until pos = data.Length
    End Sub

    Private Function LoginReply(login As Byte(), size As Integer) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        Dim database = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        EnvChange(w, 1, BVarchar(database), BVarchar("master"))
        EnvChange(w, 7, New Byte() {5}.Concat(Collation).ToArray(), New Byte() {0})
        EnvChange(w, 4, BVarchar(size.ToString()), BVarchar("4096"))
        ' LOGINACK: T-SQL interface, TDS 7.4, program name and version 16.0.
        Token(w, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarchar("SQL Server")).Concat(New Byte() {16, 0, 0, 0}).ToArray())
        Done(w, &HFD, 0, 0, 0)
        Return ms.ToArray()
    End Function

    ' RPC to sp_executesql: the statement, the parameter declarations, then the named values.
    Private Function RpcReply(msg As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = BitConverter.ToInt32(msg, 0)
        Dim nameLength = r.ReadUInt16()
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2) + 2)
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        Using cmd = Db.CreateCommand()
            SyncLock Db
                Try
                    Dim sql As String = Nothing
                    Do While r.BaseStream.Position < msg.Length
                        Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                        r.ReadByte()
                        Dim value = ReadValue(r)
                        If sql Is Nothing Then
                            sql = value
                        ElseIf name <> "" Then
                            cmd.Parameters.AddWithValue(name, value)
                        End If
                    Loop
                    cmd.CommandText = Translate(sql)
                    Using rd = cmd.ExecuteReader()
                        Dim rows = If(rd.FieldCount > 0, WriteRows(w, rd), rd.RecordsAffected)
                        Done(w, &HFF, &H11, If(rd.FieldCount > 0, &HC1, &HC3), rows)
                    End Using
                    Done(w, &HFE, 0, &HE0, 0)
                Catch ex As Exception
                    WriteError(w, ex)
                    Done(w, &HFE, 2, &HE0, 0)
                End Try
            End SyncLock
        End Using
        Return ms.ToArray()
    End Function

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7 ' NVARCHAR: max length and collation, then the text, in chunks when MAX
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                If max <> &HFFFF Then
                    Dim n = r.ReadUInt16()
                    Return If(n = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(n)))
                End If
                If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                Dim text As New MemoryStream, chunk = r.ReadInt32()
                Do While chunk > 0
                    text.Write(r.ReadBytes(chunk))
                    chunk = r.ReadInt32()
                Loop
                Return Encoding.Unicode.GetString(text.ToArray())
            Case &H26, &H6F ' INTN, DATETIMN: max length, then length and value
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                If type = &H26 Then Return If(n = 8, CObj(BitConverter.ToInt64(b, 0)), BitConverter.ToInt32(b, 0))
                ' Days since 1900-01-01 and three-hundredths of a second since midnight.
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L \ 3)
            Case &H6A, &H6C ' DECIMALN, NUMERICN: max length, precision, scale, then sign and magnitude
                r.ReadBytes(2)
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim positive = r.ReadByte() = 1, b = r.ReadBytes(n - 1)
                Array.Resize(b, 16)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), Not positive, scale)
        End Select
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported")
    End Function

    ' COLMETADATA, then a ROW token for each row. Declared column types give INT, DATETIME,
    ' DECIMAL(p,s) and, for all else, NVARCHAR(MAX).
    Private Function WriteRows(w As BinaryWriter, rd As SqliteDataReader) As Integer
        Dim types(rd.FieldCount - 1) As Byte, scales(rd.FieldCount - 1) As Byte, schema = rd.GetSchemaTable()
        w.Write(CByte(&H81))
        w.Write(CUShort(rd.FieldCount))
        For i = 0 To rd.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1))
            Dim declared = DeclaredType(schema.Rows(i), rd.GetDataTypeName(i))
            Dim size = Regex.Match(declared, "(\d+)\s*,\s*(\d+)")
            If declared.Contains("INT") Then
                types(i) = &H26 : w.Write(New Byte() {&H26, 4})
            ElseIf declared.Contains("DATE") Then
                types(i) = &H6F : w.Write(New Byte() {&H6F, 8})
            ElseIf declared.Contains("DEC") OrElse declared.Contains("NUM") Then
                types(i) = &H6A : scales(i) = If(size.Success, size.Groups(2).Value, 0)
                w.Write(New Byte() {&H6A, 17, If(size.Success, size.Groups(1).Value, 18), scales(i)})
            Else
                types(i) = &HE7 : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End If
            w.Write(BVarchar(rd.GetName(i)))
        Next
        Dim rows = 0
        Do While rd.Read()
            w.Write(CByte(&HD1))
            For i = 0 To rd.FieldCount - 1
                Dim isNull = rd.IsDBNull(i)
                Select Case types(i)
                    Case &HE7
                        If isNull Then
                            w.Write(ULong.MaxValue)
                            Continue For
                        End If
                        Dim b = Encoding.Unicode.GetBytes(rd.GetString(i))
                        w.Write(CULng(b.Length))
                        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                        w.Write(0)
                    Case Else
                        If isNull Then
                            w.Write(CByte(0))
                        ElseIf types(i) = &H26 Then
                            w.Write(CByte(4)) : w.Write(rd.GetInt32(i))
                        ElseIf types(i) = &H6F Then
                            Dim d = rd.GetDateTime(i)
                            w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CUInt(d.TimeOfDay.Ticks * 3 \ 100000))
                        Else
                            Dim d = rd.GetDecimal(i)
                            Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ scales(i))))
                            w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                            w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                        End If
                End Select
            Next
            rows += 1
        Loop
        Return rows
    End Function

    ' The declared type of a table's column, with the (precision, scale) that the reader's type
    ' name leaves out.
    Private Function DeclaredType(column As DataRow, typeName As String) As String
        Using q = Db.CreateCommand()
            q.CommandText = "SELECT type FROM pragma_table_info(@table, @db) WHERE name = @column"
            q.Parameters.AddWithValue("@table", column("BaseTableName"))
            q.Parameters.AddWithValue("@db", column("BaseCatalogName"))
            q.Parameters.AddWithValue("@column", column("BaseColumnName"))
            Return If(q.ExecuteScalar(), typeName).ToString().ToUpperInvariant()
        End Using
    End Function

    ' A primary-key violation is SQL Server's error 2627; any other failure keeps SQLite's message.
    Private Sub WriteError(w As BinaryWriter, ex As Exception)
        Dim duplicate = TypeOf ex Is SqliteException AndAlso CType(ex, SqliteException).SqliteExtendedErrorCode = 1555
        Dim message = ex.Message
        If duplicate Then
            Dim table = Regex.Match(ex.Message, "failed: (\w+)\.").Groups(1).Value
            message = "Violation of PRIMARY KEY constraint 'PK_" & table & "'. Cannot insert duplicate key in object 'dbo." & table & "'."
        End If
        Dim ms As New MemoryStream, e As New BinaryWriter(ms)
        e.Write(If(duplicate, 2627, 50000)) : e.Write(CByte(1)) : e.Write(CByte(If(duplicate, 14, 16)))
        e.Write(CUShort(message.Length)) : e.Write(Encoding.Unicode.GetBytes(message))
        e.Write(BVarchar("")) : e.Write(BVarchar("")) : e.Write(1)
        Token(w, &HAA, ms.ToArray())
    End Sub

    Private Function BVarchar(s As String) As Byte()
        Return New Byte() {s.Length}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Sub Token(w As BinaryWriter, token As Byte, body As Byte())
        w.Write(token) : w.Write(CUShort(body.Length)) : w.Write(body)
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        Token(w, &HE3, New Byte() {type}.Concat(newValue).Concat(oldValue).ToArray())
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As UShort, command As UShort, rows As Long)
        w.Write(token) : w.Write(status) : w.Write(command) : w.Write(rows)
    End Sub
End Module
