' Stand-in for Microsoft SQL Server, which can't be had here: speaks as much TDS as SqlClient needs and
' runs the T-SQL it gets on SQLite, one file a catalog in the data folder.
' Usage: mono SqlServer.exe <port> <data folder>
Module SqlServer
    Private Folder As String
    ' sys.dm_db_index_usage_stats, kept in memory as SQL Server does: "catalog|table" -> last update.
    Private ReadOnly Updates As New Dictionary(Of String, String)
    ' TYPE_INFO of a result column: bigint, float, nvarchar(4000), varbinary(8000).
    Private ReadOnly TypeInfo As Byte()() = {New Byte() {&H26, 8}, New Byte() {&H6D, 8},
        New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, New Byte() {&HA5, &H40, &H1F}}
    Private Const IC As RegexOptions = RegexOptions.IgnoreCase

    Sub Main(args As String())
        Folder = args(1)
        Directory.CreateDirectory(Folder)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine("Listening on 127.0.0.1," & args(0))
        Do
            Dim Client = Listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(Client)).Start()
        Loop
    End Sub

    Sub Serve(Client As TcpClient)
        Client.NoDelay = True
        Dim Stream = Client.GetStream(), Catalog = "", Db As SqliteConnection = Nothing
        Try
            Do
                Dim Type As Byte, Body = ReadMessage(Stream, Type)
                Dim Reply As New MemoryStream, w As New BinaryWriter(Reply)
                Select Case Type
                    Case &H12 ' PRELOGIN: version, no encryption, instance, thread id, no MARS
                        w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, 255,
                                            15, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7: any user is let in; the catalog is made on first use
                        ' The catalog name is lowercased, and one that does not exist becomes a
                        ' new SQLite file, whereas SQL Server refuses a login whose Initial
                        ' Catalog does not exist.
                        Catalog = Encoding.Unicode.GetString(Body, BitConverter.ToUInt16(Body, 68), BitConverter.ToUInt16(Body, 70) * 2).ToLower
                        If Catalog = "" Then Catalog = "master"
                        Db = New SqliteConnection("Data Source=" & Path.Combine(Folder, Catalog & ".db"))
                        Db.Open()
                        For Each Statement In {"PRAGMA synchronous=OFF", "ATTACH ':memory:' AS sys",
                                               "CREATE TABLE sys.dm_db_index_usage_stats(database_id, object_id, last_user_update)"}
                            Call New SqliteCommand(Statement, Db).ExecuteNonQuery()
                        Next
                        Env(w, 1, Catalog)
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 28, 0, 1, &H74, 0, 0, 4})
                        BVarchar(w, "SqlServer")
                        w.Write(New Byte() {15, 0, 0, 0})
                        Env(w, 4, "8000", "8000")
                        Done(w, 0, 0, 0)
                    Case &H1 ' SQL batch, after its ALL_HEADERS
                        Dim Skip = BitConverter.ToInt32(Body, 0)
                        Execute(Db, Catalog, Encoding.Unicode.GetString(Body, Skip, Body.Length - Skip), New Dictionary(Of String, Object), w)
                    Case &H3 ' RPC sp_executesql: the SQL, its declarations, then the values
                        Dim r As New BinaryReader(New MemoryStream(Body))
                        r.ReadBytes(r.ReadInt32() - 4 + 6)
                        Dim Values As New Dictionary(Of String, Object), Text = "", k = 0
                        While r.BaseStream.Position < Body.Length
                            Dim Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)), Status = r.ReadByte(), Value = ReadValue(r)
                            If (Status And 2) <> 0 Then Value = DBNull.Value
                            If k = 0 Then Text = Value Else If k > 1 Then Values(Name) = Value
                            k += 1
                        End While
                        Execute(Db, Catalog, Text, Values, w)
                End Select
                Send(Stream, Reply.ToArray)
            Loop
        Catch ex As Exception ' the client has gone
        Finally
            If Db IsNot Nothing Then Db.Close()
            Client.Close()
        End Try
    End Sub

    Function ReadMessage(Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream, Header(7) As Byte
        Do
            ReadFull(Stream, Header)
            Dim Part(Header(2) * 256 + Header(3) - 9) As Byte
            ReadFull(Stream, Part)
            Message.Write(Part, 0, Part.Length)
            Type = Header(0)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray
    End Function

    Sub ReadFull(Stream As Stream, Buffer As Byte())
        Dim Count = 0
        While Count < Buffer.Length
            Dim Got = Stream.Read(Buffer, Count, Buffer.Length - Count)
            If Got = 0 Then Throw New EndOfStreamException
            Count += Got
        End While
    End Sub

    Sub Send(Stream As Stream, Data As Byte())
        Dim Position = 0
        Do
            Dim Count = Math.Min(4000, Data.Length - Position)
            Stream.Write(New Byte() {4, If(Position + Count = Data.Length, 1, 0), (Count + 8) >> 8, (Count + 8) And 255, 0, 0, 1, 0}, 0, 8)
            Stream.Write(Data, Position, Count)
            Position += Count
        Loop Until Position = Data.Length
    End Sub

    ' A parameter's TYPE_INFO and value, for the .NET types SqlClient sends.
    Function ReadValue(r As BinaryReader) As Object
        Dim Type = r.ReadByte()
        Select Case Type
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                If Type = &H68 Then Return b(0) <> 0
                If Type = &H6D Then Return If(b.Length = 8, BitConverter.ToDouble(b, 0), BitConverter.ToSingle(b, 0))
                Return If(b.Length = 8, BitConverter.ToInt64(b, 0), BitConverter.ToInt32(b, 0))
            Case &H6C ' DECIMALN: precision, scale; then sign and the unsigned scaled value
                r.ReadBytes(2)
                Dim Scale = r.ReadByte(), Length = r.ReadByte()
                If Length = 0 Then Return DBNull.Value
                Dim Positive = r.ReadByte() = 1, m = r.ReadBytes(Length - 1)
                ReDim Preserve m(15)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), Not Positive, Scale)
            Case &HE7, &HA5, &H63 ' NVARCHAR, BIGVARBINARY, NTEXT
                Dim Max = If(Type = &H63, r.ReadInt32(), r.ReadUInt16()), b As Byte()
                If Type <> &HA5 Then r.ReadBytes(5) ' collation
                If Type = &H63 Then
                    b = r.ReadBytes(r.ReadInt32())
                ElseIf Max = &HFFFF Then ' PLP: total length, then chunks until a zero length
                    If r.ReadInt64() = -1 Then Return DBNull.Value
                    Dim Chunks As New MemoryStream, Count = r.ReadInt32()
                    While Count > 0
                        Chunks.Write(r.ReadBytes(Count), 0, Count)
                        Count = r.ReadInt32()
                    End While
                    b = Chunks.ToArray
                Else
                    Dim Count = r.ReadUInt16()
                    If Count = &HFFFF Then Return DBNull.Value
                    b = r.ReadBytes(Count)
                End If
                Return If(Type = &HA5, b, Encoding.Unicode.GetString(b))
        End Select
        ' Only the parameter types above are read. Any other TDS type, such as datetime or
        ' uniqueidentifier, throws here, and Serve then closes the connection, whereas SQL Server
        ' accepts such parameters.
        Throw New NotSupportedException("TDS type " & Type)
    End Function

    ' Runs a batch statement by statement: a result set or a row count each, and an ERROR at the first failure.
    Sub Execute(Db As SqliteConnection, Catalog As String, Text As String, Values As Dictionary(Of String, Object), w As BinaryWriter)
        Dim Statements = Translate(Text)
        For k = 0 To Statements.Count - 1
            Dim Statement = Statements(k), More = If(k < Statements.Count - 1, 1, 0)
            Try
                Dim Command As New SqliteCommand(Statement, Db)
                For Each Value In Values
                    If Regex.IsMatch(Statement, Value.Key & "\b") Then Command.Parameters.AddWithValue(Value.Key, Value.Value)
                Next
                If Statement.Contains("dm_db_index_usage_stats") Then
                    Call New SqliteCommand("DELETE FROM sys.dm_db_index_usage_stats", Db).ExecuteNonQuery()
                    SyncLock Updates
                        For Each Update In Updates
                            Dim Row As New SqliteCommand("INSERT INTO sys.dm_db_index_usage_stats VALUES (@d, @o, @t)", Db)
                            Dim CatalogAndTable = Update.Key.Split("|"c)
                            Row.Parameters.AddWithValue("@d", CatalogAndTable(0))
                            Row.Parameters.AddWithValue("@o", CatalogAndTable(1))
                            Row.Parameters.AddWithValue("@t", Update.Value)
                            Row.ExecuteNonQuery()
                        Next
                    End SyncLock
                End If
                If Regex.IsMatch(Statement, "^select\b", IC) Then
                    Using Reader = Command.ExecuteReader
                        Done(w, &H10 Or More, &HC1, WriteRows(Reader, w))
                    End Using
                Else
                    Dim Count = Command.ExecuteNonQuery()
                    Dim Target = Regex.Match(Statement, "^(insert\s+into|delete\s+from|update)\s+\[?(\w+)", IC)
                    If Target.Success Then
                        SyncLock Updates
                            Updates(Catalog & "|" & Target.Groups(2).Value.ToLower) = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
                        End SyncLock
                    End If
                    ' A row count is always flagged and sent, even after SET NOCOUNT ON, which
                    ' Translate drops; SQL Server leaves the count out of DONE in that case.
                    Done(w, &H10 Or More, &HC5, Count)
                End If
            Catch ex As Exception
                ' Every error goes out as number 50000, severity 16, with SQLite's own message
                ' text (such as "no such table: price"), and the rest of the batch is not run; SQL
                ' Server sends its own error numbers and messages.
                w.Write(CByte(&HAA))
                w.Write(CShort(14 + 2 * ex.Message.Length))
                w.Write(50000)
                w.Write(New Byte() {1, 16})
                w.Write(CShort(ex.Message.Length))
                w.Write(Encoding.Unicode.GetBytes(ex.Message))
                w.Write(New Byte() {0, 0, 0, 0, 0, 0})
                Done(w, 2, 0, 0)
                Exit For
            End Try
        Next
    End Sub

    ' COLMETADATA and ROWs; each column takes the widest kind of its values: integer, float, string, binary.
    Function WriteRows(Reader As SqliteDataReader, w As BinaryWriter) As Integer
        Dim Rows As New List(Of Object()), Kinds(Reader.FieldCount - 1) As Integer
        While Reader.Read
            Dim Row(Reader.FieldCount - 1) As Object
            Reader.GetValues(Row)
            Rows.Add(Row)
            For i = 0 To Row.Length - 1
                ' Result columns can only be bigint, float, nvarchar or varbinary, so decimal,
                ' int, bit and date columns reach the client as one of these rather than with
                ' their declared SQL Server type.
                Kinds(i) = Math.Max(Kinds(i), If(TypeOf Row(i) Is Byte(), 3, If(TypeOf Row(i) Is String, 2,
                                              If(TypeOf Row(i) Is Double OrElse TypeOf Row(i) Is Decimal OrElse TypeOf Row(i) Is Single, 1, 0))))
            Next
        End While
        w.Write(CByte(&H81))
        w.Write(CShort(Kinds.Length))
        For i = 0 To Kinds.Length - 1
            w.Write(0) ' user type
            w.Write(CShort(1))
            w.Write(TypeInfo(Kinds(i)))
            BVarchar(w, Reader.GetName(i))
        Next
        For Each Row In Rows
            w.Write(CByte(&HD1))
            For i = 0 To Row.Length - 1
                If Kinds(i) > 1 Then
                    Dim b As Byte() = If(IsDBNull(Row(i)), Nothing, If(Kinds(i) = 3, Row(i), Encoding.Unicode.GetBytes(CStr(Row(i)))))
                    w.Write(CUShort(If(b Is Nothing, &HFFFF, b.Length)))
                    If b IsNot Nothing Then w.Write(b)
                ElseIf IsDBNull(Row(i)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If Kinds(i) = 0 Then w.Write(CLng(Row(i))) Else w.Write(CDbl(Row(i)))
                End If
            Next
        Next
        Return Rows.Count
    End Function

    ' T-SQL as SynPrice sends it, turned into SQLite statements; string literals stay as they are.
    Function Translate(Text As String) As List(Of String)
        Dim Parts = Regex.Split(Text, "('(?:[^']|'')*')"), Statements As New List(Of String), Current As New StringBuilder, Depth = 0
        For k = 0 To Parts.Length - 1
            Dim s = Parts(k)
            If k Mod 2 = 1 Then
                Current.Append(s)
                Continue For
            End If
            s = Regex.Replace(s, "\bset\s+nocount\s+on\b|\bwith\s*\(\s*(nolock|rowlock)\s*\)", " ", IC)
            s = Regex.Replace(s, "\b0x([0-9a-f]*)", "X'$1'", IC)
            s = Regex.Replace(s, "\b(var)?binary\s*\(\s*\d+\s*\)", "blob", IC)
            s = Regex.Replace(s, "\bN$", "")
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", IC)
            s = Regex.Replace(s, "\bCONVERT\s*\(\s*date\s*,\s*CURRENT_TIMESTAMP\s*\)", "date('now','localtime')", IC)
            ' Because DB_ID and OBJECT_ID become lower(), database_id and object_id in the
            ' usage-stats view hold lowercase names rather than the integers SQL Server returns,
            ' which matches the catalog|table keys stored in Updates.
            s = Regex.Replace(s, "\b(DB_ID|OBJECT_ID)\s*\(", "lower(", IC)
            ' A new statement starts at a keyword outside parentheses; INSERT ... SELECT stays whole.
            Dim Position = 0
            For Each m As Match In Regex.Matches(s, "[();]|\b(select|insert|delete|update|create|drop)\b", IC)
                Current.Append(s, Position, m.Index - Position)
                Position = m.Index + m.Length
                Depth += If(m.Value = "(", 1, If(m.Value = ")", -1, 0))
                Dim Before = Current.ToString.Trim
                If Depth = 0 AndAlso (m.Value = ";" OrElse m.Groups(1).Success AndAlso Before <> "" AndAlso
                                      Not (m.Value.ToLower = "select" AndAlso Before.ToLower.StartsWith("insert"))) Then
                    Statements.Add(Before)
                    Current.Clear()
                End If
                If m.Value <> ";" Then Current.Append(m.Value)
            Next
            Current.Append(s.Substring(Position))
        Next
        Statements.Add(Current.ToString.Trim)
        Statements.RemoveAll(Function(Statement) Statement = "")
        ' TOP n becomes LIMIT n.
        Return Statements.Select(Function(Statement) Regex.Replace(Statement, "^select\s+top\s+(\d+)\b(.*)$", "select$2 LIMIT $1", IC Or RegexOptions.Singleline)).ToList
    End Function

    Sub BVarchar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Env(w As BinaryWriter, Type As Byte, Value As String, Optional Old As String = "")
        w.Write(CByte(&HE3))
        w.Write(CShort(3 + 2 * (Value.Length + Old.Length)))
        w.Write(Type)
        BVarchar(w, Value)
        BVarchar(w, Old)
    End Sub

    Sub Done(w As BinaryWriter, Status As Integer, Command As Integer, Count As Long)
        w.Write(CByte(&HFD))
        w.Write(CShort(Status))
        w.Write(CShort(Command))
        w.Write(Count)
    End Sub
End Module
