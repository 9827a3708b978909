' Copies one store's price rows from a central SQL Server database into a local database, using
' settings read from cashier.ini. Main reads the settings and opens the server connection.
' CheckUpdateTable then compares the central Price table's last update time with the value saved
' in a flag file, and the run ends early if they match. Otherwise Main clears the local staging
' table, GetFromRange appends rows newer than the local maximum Id, and SynPriceRange can
' reconcile older ranges. Every routine shares the module-level connection, command, reader, ADO
' objects and counters, so calls run one after another and each reader is closed before the next
' query.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO

Module Module1
    ''' <summary>
    ''' Starts as the executable's name plus ".log". Main puts the configured log directory in front
    ''' of it only when [Log] dir is set.
    ''' </summary>
    Private LOG_FILENAME As String = System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location) & ".log"
    Private LOG_PATH As String
    Private LOG_ENABLE As Boolean = False
    Private ServerConnection As New SqlConnection
    Private ServerCommand As New SqlCommand
    Private ForcedDelete As Boolean = False
    ''' <summary>
    ''' Holds the last seen update time of the central Price table as "yyyy-MM-dd HH:mm:ss". The
    ''' error path in Main deletes it, so the next run does not treat the data as current.
    ''' </summary>
    Private FullFlagFileName As String = IO.Directory.GetCurrentDirectory() & "\SynPrice.flag"
    ''' <summary>
    ''' These late-bound ADO objects are created in Main, and each Open connects with
    ''' LocalConnectionString.
    ''' </summary>
    Private oRecordsetWrite
    Private oRecordsetRead
    Private Errors
    Private oError
    Private LocalMaxId As Decimal
    Private Sklad As String
    Private ServerConnectionString As String
    Private LocalConnectionString As String
    Private oCommand
    Private ServerDataReader As SqlDataReader
    Private Cnt As Decimal
    Private i As Integer
    ''' <summary>
    ''' Shared loop counter. GetFromRange also uses it as its loop condition, so a full batch of
    ''' 1000 rows means another pass is needed.
    ''' </summary>
    Private j As Integer
    Private sb As StringBuilder
    Private MaxDate As Date
    ''' <summary>
    ''' The Win32 INI reader returns the number of characters copied into the buffer, not counting
    ''' the terminating null. Main relies on that count to detect a missing key (0) or a wrong
    ''' length.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
                                                                         ByVal lpKeyName As String, _
                                                                         ByVal lpDefault As String, _
                                                                         ByVal lpReturnedString As StringBuilder, _
                                                                         ByVal nSize As Integer, _
                                                                         ByVal lpFileName As String) As Integer
    Sub Main()
        Dim FILE_NAME As String = System.IO.Directory.GetCurrentDirectory() & "\Cashier.ini"
        Dim ProgramSection As String = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' No routine that Main calls has its own handler, so a runtime error in any of them also
        ' lands at L0.
        On Error GoTo L0

        ' This runs before logging is configured, so the message goes only to the console.
        If Not File.Exists("cashier.ini") Then
            Log("Не найден cashier.ini. Выход")
            Environment.Exit(1)
        End If

        ' The returned array includes this process, so an upper bound above 0 means at least one
        ' other process with the same name is running.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
            Log("Процесс уже запущен. Выход")
            Environment.Exit(1)
        End If

        ' Only the exact command line "force" turns on the full range check at any hour.
        If Command() = "force" Then ForcedDelete = True

        oRecordsetWrite = CreateObject("ADODB.Recordset")
        oRecordsetRead = CreateObject("ADODB.Recordset")
        oCommand = CreateObject("ADODB.Command")
        sb = New StringBuilder(500)


        ' The store ID must be exactly 32 characters. The regex below then requires hex digits, so
        ' it can be spliced as a 16-byte 0x literal into every query.
        If GetPrivateProfileString("General", "Sklad", "", sb, sb.Capacity, FILE_NAME) <> 32 Then
            Log("Некорректный ID склада! Выход.")
            Environment.Exit(1)
        End If

        Sklad = sb.ToString
        If Not Regex.IsMatch(Sklad, "^[0-9A-Fa-f]{32}$") Then
            Log("Некорректный ID склада! Выход.")
            Environment.Exit(1)
        End If

        ' The key defaults to "yes", and only the literal value "no" stops the run.
        GetPrivateProfileString(ProgramSection, "enable", "yes", sb, sb.Capacity, FILE_NAME)
        If sb.ToString = "no" Then
            Environment.Exit(1)
        End If
        GetPrivateProfileString(ProgramSection, "enablelog", "no", sb, sb.Capacity, FILE_NAME)
        If sb.ToString = "yes" Then
            LOG_ENABLE = True
        End If

        ' A relative directory is resolved against the current directory and created if missing.
        If GetPrivateProfileString("Log", "dir", "", sb, sb.Capacity, FILE_NAME) > 0 Then
            LOG_PATH = System.IO.Path.GetFullPath(sb.ToString)
            If Not System.IO.Directory.Exists(LOG_PATH) Then
                My.Computer.FileSystem.CreateDirectory(LOG_PATH)
            End If
            LOG_FILENAME = LOG_PATH & LOG_FILENAME
        End If

        If GetPrivateProfileString(ProgramSection, "ConnectionString", "", sb, sb.Capacity, FILE_NAME) = 0 Then
            Log("Нет параметра ConnectionString в секции [" & ProgramSection & "]")
            Environment.Exit(2)
        End If
        ServerConnectionString = sb.ToString
        ' This also exits with code 2, but without a log message.
        If GetPrivateProfileString("SQLServer", "LocalConnectionString", "", sb, sb.Capacity, FILE_NAME) = 0 Then
            Environment.Exit(2)
        End If
        LocalConnectionString = sb.ToString

        sb = Nothing
        Log("Файл конфигурации считан")

        ServerConnection.ConnectionString = ServerConnectionString
        ServerConnection.Open()
        ServerCommand.Connection = ServerConnection

        ' True means the Price table is unchanged, so the run exits with code 0 before touching
        ' the local database.
        If CheckUpdateTable() Then
            Log("Обновлений таблиц не было. Выход.")
            Environment.Exit(0)
        End If
        oCommand.ActiveConnection = LocalConnectionString
        ' Removes local rows of other stores and empties the upprice staging table. After this,
        ' later staging batches start empty and the local price table holds only this store.
        oCommand.CommandText = "set nocount on delete from price  with (rowlock) where [Sklad] <> 0x" & Sklad & " delete from upprice with (rowlock) "
        oCommand.Properties.Item("Command Time Out").Value = 120
        oCommand.Execute()

        ' Read before GetFromRange, so the full check below covers only Ids that existed locally
        ' at the start of this run.
        LocalMaxId = GetLocalMaxId()

        GetFromRange(LocalMaxId)

        ' The full range comparison is expensive, so it runs only before 06:00 or when forced.
        If Now.Hour < 6 Or ForcedDelete Then SynPriceRange(0, LocalMaxId)

        oRecordsetWrite = Nothing
        oRecordsetRead = Nothing
        ServerConnection.Close()
        oCommand = Nothing
        Environment.Exit(0)
L0:

        ' Errors are written to the console only, not through Log.
        System.Console.WriteLine(Now & " " & Err.Source & " " & Err.Description & " " & Err.Number)

        ' Resume clears the error state. The cleanup then runs under Resume Next, so a recordset
        ' that never opened does not stop the exit with code 1. The flag is deleted, so the next run
        ' is not skipped as up to date.
        Resume L1
L1:
        On Error Resume Next
        ' Under Resume Next, a recordset that never connected simply yields nothing here.
        ' Otherwise the ADO provider errors are listed.
        Errors = oRecordsetRead.ActiveConnection.Errors
        For Each oError In Errors
            Console.WriteLine(Now & oError.Source & " " & oError.Description & " " & oError.Number)
        Next oError
        ServerConnection.Close()
        System.IO.File.Delete(FullFlagFileName)
        oRecordsetWrite = Nothing
        oRecordsetRead = Nothing
        oCommand = Nothing
        Environment.Exit(1)

    End Sub
    ''' <summary>
    ''' Compares the sum of this store's Ids in (BeginId, EndId] locally and centrally, and does
    ''' nothing when they match. A range wider than 1000 is split at the floored midpoint, for
    ''' example 0..5001 into 0..2500 and 2500..5001. Because the lower bound is exclusive, the
    ''' halves neither overlap nor leave gaps. A narrow range is copied from the server.
    ''' </summary>
    Sub SynPriceRange(ByVal BeginId As Decimal, ByVal EndId As Decimal)
        Dim LocalIdSum As Decimal
        Dim CentralIdSum As Decimal
        LocalIdSum = GetLocalIdSum(BeginId, EndId)
        CentralIdSum = GetCentralIdSum(BeginId, EndId)
        If LocalIdSum <> CentralIdSum Then
            If EndId - BeginId > 1000 Then
                SynPriceRange(BeginId, Math.Floor((BeginId + EndId) / 2))
                SynPriceRange(Math.Floor((BeginId + EndId) / 2), EndId)
            Else
                ServerCommand.CommandText = "select Id,IDNom, " & _
                                            "CAST(ScanCode As char(12)) AS ScanCode, " & _
                                            "CAST(Name As CHAR(100)) AS Name," & _
                                            "CAST(Price As numeric(14,2)) AS Price," & _
                                            "CAST(Meas As CHAR(25)) AS Meas, " & _
                                            "CSN,[Off],NDS,0x" & Sklad & " As Sklad," & _
                                            "Special,Gift " & _
                                            "from price with (nolock) where [Sklad] = 0x" & Sklad & " and [Id] >" & BeginId & " and [Id] <=" & EndId & " order" & _
                                            " by [id]"
                ServerDataReader = ServerCommand.ExecuteReader
                j = 0
                If ServerDataReader.HasRows Then
                    oRecordsetWrite.ActiveConnection = LocalConnectionString
                    oRecordsetWrite.Source = "select * from upprice with (nolock)"
                    ' The constants are adLockBatchOptimistic, adUseClient and adOpenForwardOnly,
                    ' so the added rows are buffered until UpdateBatch.
                    oRecordsetWrite.LockType = 4
                    oRecordsetWrite.CursorLocation = 3
                    oRecordsetWrite.CursorType = 0
                    oRecordsetWrite.CacheSize = 1000
                    oRecordsetWrite.Open()
                    Cnt = ServerDataReader.FieldCount
                    While ServerDataReader.Read() And j < 1000
                        oRecordsetWrite.AddNew()
                        For i = 0 To Cnt - 1
                            ' Fields are copied by position, so the column order of the select
                            ' must match the upprice table.
                            oRecordsetWrite.Fields(i).Value = ServerDataReader.Item(i)
                        Next i
                        j = j + 1
                    End While
                    ' The argument 3 (adAffectAll) sends every pending insert at once.
                    oRecordsetWrite.UpdateBatch(3)
                    ServerDataReader.Close()
                    oRecordsetWrite.Close()

                    oCommand.ActiveConnection = LocalConnectionString
                    ' Within the range, this deletes local rows whose Id the server no longer has.
                    ' It drops staged rows whose Id already exists locally, inserts the remaining
                    ' new ones, then empties the staging table. Existing rows with the same Id are
                    ' kept, not overwritten.
                    oCommand.CommandText = "set nocount on delete from price with (rowlock) where [Id] >" & BeginId & " and [Id] <=" & EndId & " and [Id] not in (select [Id] from upprice with (nolock)) delete from upprice with (rowlock) where [Id] in (select [Id] from price with (nolock) where [Id] >" & BeginId & " and [Id] <=" & EndId & ") insert into price with (rowlock) select * from upprice with (nolock) delete from upprice with (rowlock)"
                    oCommand.Properties.Item("Command Time Out").Value = 500
                    oCommand.Execute()
                Else
                    ServerDataReader.Close()
                    oCommand.ActiveConnection = LocalConnectionString
                    ' The server has no rows in this range, yet the sums differ, so every local
                    ' row in the range is removed. No store filter is needed because Main already
                    ' deleted other stores' rows.
                    oCommand.CommandText = "set nocount on delete from price with (rowlock) where [Id] >" & BeginId & " and [Id] <=" & EndId
                    oCommand.Properties.Item("Command Time Out").Value = 500
                    oCommand.Execute()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Fetches this store's rows with Id above BeginId in batches of 1000 and moves BeginId to the
    ''' last Id read. It keeps going while a batch comes back full. For example, 2300 new rows give
    ''' batches of 1000, 1000 and 300, and the loop stops after the 300. Exactly 1000 rows cost one
    ''' extra, empty query, which sets j to 0.
    ''' </summary>
    Sub GetFromRange(ByVal BeginId As Decimal)
        j = 1000
        While j = 1000

            ServerCommand.CommandText = "select top 1000 Id,IDNom, " & _
                                        "CAST(ScanCode As char(12)) AS ScanCode, " & _
                                        "CAST(Name As CHAR(100)) AS Name," & _
                                        "CAST(Price As numeric(14,2)) AS Price," & _
                                        "CAST(Meas As CHAR(25)) AS Meas, " & _
                                        "CSN,[Off],NDS,CAST(0x" & Sklad & " As Binary(16)) As Sklad," & _
                                        "Special,Gift " & _
                                        "from price with (nolock) where [Sklad] = 0x" & Sklad & " and [Id] >" & BeginId & " order" & _
                                        " by [id]"

            ServerDataReader = ServerCommand.ExecuteReader
            j = 0
            If ServerDataReader.HasRows Then
                oRecordsetWrite.ActiveConnection = LocalConnectionString
                oRecordsetWrite.Source = "select * from upprice with (nolock)"
                oRecordsetWrite.LockType = 4
                oRecordsetWrite.CursorLocation = 3
                oRecordsetWrite.CursorType = 0
                oRecordsetWrite.CacheSize = 1000
                oRecordsetWrite.Open()
                Cnt = ServerDataReader.FieldCount
                ' And evaluates both operands, so Read is called once more at j = 1000. With "top
                ' 1000" it returns False there.
                While ServerDataReader.Read() And j < 1000
                    oRecordsetWrite.AddNew()
                    BeginId = CDec(ServerDataReader(0))
                    For i = 0 To Cnt - 1
                        oRecordsetWrite.Fields(i).Value = ServerDataReader.Item(i)
                    Next i
                    j = j + 1
                End While
                oRecordsetWrite.UpdateBatch(3)
                oRecordsetWrite.Close()

                oCommand.ActiveConnection = LocalConnectionString
                ' Local rows are replaced by ScanCode match, not by Id. Then every staged row is
                ' inserted and the staging table is emptied.
                oCommand.CommandText = "set nocount on delete from price with (rowlock) " & _
                                       "where [ScanCode] in (select [ScanCode] from upprice with (nolock)) insert into price with (rowlock) " & _
                                       "select * from upprice with (nolock) delete from upprice with (rowlock)"
                oCommand.Properties.Item("Command Time Out").Value = 500
                oCommand.Execute()
            End If
            ' Closing here covers both branches, which frees the shared connection for the next
            ' batch query.
            ServerDataReader.Close()
        End While
    End Sub

    ''' <summary>
    ''' Maximum Id over the whole local price table. An empty table gives NULL, which becomes 0, so
    ''' GetFromRange then copies everything.
    ''' </summary>
    Function GetLocalMaxId() As Decimal
        oRecordsetRead.ActiveConnection = LocalConnectionString
        oRecordsetRead.Source = "select max([Id]) from price with (nolock)"

        oRecordsetRead.Open()
        If IsDBNull(oRecordsetRead.Fields(0).Value) Then
            GetLocalMaxId = 0
        Else
            GetLocalMaxId = oRecordsetRead.Fields(0).Value
        End If
        oRecordsetRead.Close()
    End Function

    ''' <summary>
    ''' A range with no rows sums to NULL and is read as 0, so it matches an empty central range.
    ''' </summary>
    Function GetLocalIdSum(ByVal BeginId As Decimal, ByVal EndId As Decimal) As Decimal
        oRecordsetRead.ActiveConnection = LocalConnectionString
        oRecordsetRead.Source = "select sum(Id) from price with (nolock) where [Sklad] = 0x" & Sklad & " and [Id] >" & BeginId & " and [Id] <= " & EndId
        oRecordsetRead.Open()
        If IsDBNull(oRecordsetRead.Fields(0).Value) Then
            GetLocalIdSum = 0
        Else
            GetLocalIdSum = oRecordsetRead.Fields(0).Value
        End If
        oRecordsetRead.Close()
    End Function

    ''' <summary>
    ''' Mirrors GetLocalIdSum on the server connection, with no row or NULL both read as 0.
    ''' </summary>
    Function GetCentralIdSum(ByVal BeginId As Decimal, ByVal EndId As Decimal) As Decimal
        ServerCommand.CommandText = "select sum(Id) from price with (nolock) where [Sklad] = 0x" & Sklad & " and [Id] >" & BeginId & " and [Id] <= " & EndId
        ServerDataReader = ServerCommand.ExecuteReader
        If ServerDataReader.Read Then
            If IsDBNull(ServerDataReader(0)) Then
                GetCentralIdSum = 0
            Else
                GetCentralIdSum = CDec(ServerDataReader(0))
            End If

        Else
            GetCentralIdSum = 0
        End If
        ServerDataReader.Close()
    End Function

    ''' <summary>
    ''' Returns True only when the flag file exists and holds exactly the current update time of the
    ''' central Price table. In every other case it saves the new time and returns False. The time
    ''' comes from index usage statistics and falls back to today's date at midnight when none is
    ''' recorded.
    ''' </summary>
    Function CheckUpdateTable() As Boolean
        Dim SavedMaxDate As String = ""
        Dim PriceUnchanged As Boolean
        Dim DbName As String = ""
        ' For example, "Initial Catalog=Shop;" captures "Shop". Only word characters are captured,
        ' so a name with spaces or dashes is cut short or not found.
        Dim Pattern As String = "Initial\s+Catalog\s*=\s*(\w+);*"
        Dim matches As MatchCollection = Regex.Matches(ServerConnectionString, Pattern)
        If matches.Count = 0 Then
            Console.WriteLine("Нет параметра Initial Catalog, проверьте строку соединения в cashier.ini")
            Environment.Exit(3)
        End If
        If System.IO.File.Exists(FullFlagFileName) Then
            SavedMaxDate = System.IO.File.ReadAllText(FullFlagFileName)
        Else
            PriceUnchanged = False
        End If

        DbName = matches(0).Groups(1).Value

        Console.WriteLine("Database: " & DbName)
        ServerCommand.CommandText = "SELECT ISNULL(MAX(last_user_update),CONVERT(date,CURRENT_TIMESTAMP)) FROM sys.dm_db_index_usage_stats WHERE database_id = DB_ID( '" & DbName & "') AND OBJECT_ID = OBJECT_ID('Price')"
        ServerDataReader = ServerCommand.ExecuteReader

        If ServerDataReader.HasRows Then
            ServerDataReader.Read()
            ' MAX with ISNULL always returns one non-null row, so MaxDate is always assigned here.
            MaxDate = ServerDataReader(0)
        End If
        If SavedMaxDate = "" Then
            PriceUnchanged = False
        ElseIf MaxDate.ToString("yyyy-MM-dd HH:mm:ss") <> SavedMaxDate Then
            PriceUnchanged = False
        Else
            PriceUnchanged = True
        End If
        ' The file is written only on a change. Until the next change, a later run then returns
        ' True.
        If Not PriceUnchanged Then System.IO.File.WriteAllText(FullFlagFileName, MaxDate.ToString("yyyy-MM-dd HH:mm:ss"))
        ServerDataReader.Close()
        Return PriceUnchanged
    End Function

    ''' <summary>
    ''' Always writes to the console. It appends to the file only after enablelog=yes has been read,
    ''' opening and closing the file on each call.
    ''' </summary>
    Public Sub Log(ByVal logMessage As String)
        Console.WriteLine("{0} : {1}", DateTime.Now, logMessage)
        If LOG_ENABLE Then
            Using w As IO.StreamWriter = IO.File.AppendText(LOG_FILENAME)
                w.WriteLine("{0} : {1}", DateTime.Now, logMessage)
            End Using
        End If

    End Sub
End Module
