' Each test runs the built SynPrice.exe as a user does: under mono with MONO_IOMAP=all, in a folder of its
' own holding cashier.ini, against the SQL Server stand-in (both catalogs on it, named after the test).
Public Class ServerFixture
    Implements IDisposable
    ''' <summary>
    ''' Four levels up from the test binary lies the repository root, and it keeps its trailing
    ''' separator because paths such as "stubs/..." and "sql/price.sql" are appended to it by plain
    ''' concatenation.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../"))
    Public ReadOnly Port As Integer, Server As Process

    Sub New()
        ' Binding to port 0 makes the system pick a free port, and the probe is released at once
        ' so that the server process can bind that same port.
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Port = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
        Server = Process.Start(New ProcessStartInfo("mono", $"{Root}stubs/SqlServer/bin/Debug/net48/SqlServer.exe {Port} {NewFolder()}") With
                               {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading the server's "Listening on" line blocks until its listener has started, so no
        ' test connects too early.
        Server.StandardOutput.ReadLine()
    End Sub

    Shared Function NewFolder() As String
        ' The trailing "/" lets callers append file names such as cashier.ini directly.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)).FullName & "/"
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class

Public Class SynPriceTests
    Implements IClassFixture(Of ServerFixture)
    ''' <summary>
    ''' Each is 32 hex digits, which Item turns into a 16-byte Sklad value, two digits per byte;
    ''' Theirs differs from Ours only in its first 16 digits.
    ''' </summary>
    Const Ours = "0123456789ABCDEF0123456789ABCDEF", Theirs = "FEDCBA98765432100123456789ABCDEF"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own working folder while
    ''' sharing the one server from the class fixture.
    ''' </summary>
    Private ReadOnly Port As Integer, Folder As String = ServerFixture.NewFolder()

    Sub New(Fixture As ServerFixture)
        Port = Fixture.Port
    End Sub

    Function Connection(Catalog As String) As String
        Return $"Data Source=127.0.0.1,{Port};Initial Catalog={Catalog};User ID=sa;Password=sa"
    End Function

    Function Ini(Name As String, Optional Extra As String = "") As String
        Return $"[General]{vbLf}Sklad={Ours}{vbLf}[SynPrice.exe]{vbLf}{Extra}{vbLf}ConnectionString={Connection(Name & "c")}{vbLf}" &
               $"[SQLServer]{vbLf}LocalConnectionString=Provider=SQLOLEDB;{Connection(Name & "l")}{vbLf}"
    End Function

    Function Run(Settings As String, Optional Arguments As String = "") As (Code As Integer, Output As String)
        ' Passing Nothing leaves the folder without cashier.ini if no earlier run wrote one.
        If Settings IsNot Nothing Then File.WriteAllText(Folder & "cashier.ini", Settings)
        Dim Start As New ProcessStartInfo("mono", $"{ServerFixture.Root}src/bin/Debug/net48/SynPrice.exe {Arguments}") With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Folder}
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(Start)
            ' Output is read to the end before waiting, so a child that fills the pipe cannot
            ' block both processes.
            Dim Output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, Output)
        End Using
    End Function

    Sub Exec(Catalog As String, Text As String, ParamArray Values As Object())
        Using c As New SqlConnection(Connection(Catalog)), Command As New SqlCommand(Text, c)
            c.Open()
            For i = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Command.ExecuteNonQuery()
        End Using
    End Sub

    Function Rows(Catalog As String, TableAndWhere As String) As String
        Dim Result As New List(Of String)
        ' Rows come back as Id|ScanCode|Price joined by ";" in Id order, so two tables match
        ' exactly when the strings are equal.
        Using c As New SqlConnection(Connection(Catalog)), Command As New SqlCommand("select Id, ScanCode, Price from " & TableAndWhere & " order by Id", c)
            c.Open()
            Dim Reader = Command.ExecuteReader()
            While Reader.Read
                Result.Add($"{Reader(0)}|{Reader(1)}|{Reader(2)}")
            End While
        End Using
        Return String.Join(";", Result)
    End Function

    Function Central(Name As String) As String
        Return Rows(Name & "c", "price where Sklad = 0x" & Ours)
    End Function

    Sub MakeCatalogs(Name As String)
        Exec(Name & "c", File.ReadAllText(ServerFixture.Root & "sql/price.sql"))
        Exec(Name & "l", File.ReadAllText(ServerFixture.Root & "sql/price.sql"))
    End Sub

    Sub Item(Catalog As String, Id As Long, ScanCode As String, Optional Sklad As String = Ours, Optional Table As String = "price")
        Exec(Catalog, $"insert into {Table} values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)", Id, Id, ScanCode,
             "Item " & Id, Id / 100D, "pcs", 1, 0, 20, Enumerable.Range(0, 16).Select(Function(i) Convert.ToByte(Sklad.Substring(2 * i, 2), 16)).ToArray, 0, 0)
    End Sub

    <Fact> Sub SettingsAreCheckedBeforeAnyConnection()
        Assert.Contains("Не найден cashier.ini", Run(Nothing).Output)
        ' A Sklad of 31 digits and one with a non-hex "G" must both be rejected with exit code 1.
        For Each Sklad In {Ours.Substring(1), "G" & Ours.Substring(1)}
            Dim r = Run(Ini("x").Replace(Ours, Sklad))
            Assert.Equal(1, r.Code)
            Assert.Contains("Некорректный ID склада", r.Output)
        Next
        Dim Disabled = Run(Ini("x", "enable=no"))
        Assert.Equal(1, Disabled.Code)
        Assert.Equal("", Disabled.Output)
        Dim NoCentral = Run(Ini("x").Replace("ConnectionString=Data", "Connection=Data"))
        Assert.Equal(2, NoCentral.Code)
        Assert.Contains("Нет параметра ConnectionString в секции [SynPrice.exe]", NoCentral.Output)
        Assert.Equal(2, Run(Ini("x").Replace("LocalConnectionString", "Local")).Code)
    End Sub

    <Fact> Sub SecondCopyIsRefused()
        ' A copy of sleep named SynPrice stands for an already running instance, so the check must
        ' go by process name.
        File.Copy("/bin/sleep", Folder & "SynPrice")
        Using Other = Process.Start(Folder & "SynPrice", "30")
            Dim r = Run(Ini("x"))
            Other.Kill()
            Assert.Equal(1, r.Code)
            Assert.Contains("Процесс уже запущен", r.Output)
        End Using
    End Sub

    <Fact> Sub FirstRunCopiesOurWarehouse()
        MakeCatalogs("first")
        For Id = 1 To 1100
            Item("firstc", Id, "S" & Id)
        Next
        Item("firstc", 1200, "T1", Theirs)
        Item("firstl", 7, "T2", Theirs)
        Item("firstl", 5000, "S5000", Ours, "upprice")
        ' The local price table must end up holding only our warehouse's central rows, including
        ' all 1100 of ours; Theirs at Id 7 is dropped, and upprice is emptied.
        Assert.Equal(0, Run(Ini("first")).Code)
        Assert.Equal(Central("first"), Rows("firstl", "price"))
        Assert.Equal("", Rows("firstl", "upprice"))
        Assert.True(File.Exists(Folder & "SynPrice.flag"))
    End Sub

    <Fact> Sub UnchangedCentralIsSkipped()
        MakeCatalogs("same")
        Item("samec", 1, "S1")
        Item("samec", 2, "S2")
        Run(Ini("same"))
        Exec("samel", "delete from price where Id = 1")
        ' Central was not written to between the runs, so the local deletion of Id 1 must not be
        ' undone.
        Dim r = Run(Ini("same"))
        Assert.Equal(0, r.Code)
        Assert.Contains("Обновлений таблиц не было", r.Output)
        Assert.Equal(Rows("samec", "price where Id = 2"), Rows("samel", "price"))
    End Sub

    <Fact> Sub NewRowsReplaceTheirScanCode()
        MakeCatalogs("inc")
        For Id = 1 To 3
            Item("incc", Id, "S" & Id)
        Next
        Run(Ini("inc"))
        Exec("incc", "delete from price where Id = 2")
        ' Id 4 reuses the scan code S2 of the deleted Id 2.
        Item("incc", 4, "S2")
        Item("incc", 5, "S5")
        File.Delete(Folder & "SynPrice.flag")
        Assert.Equal(0, Run(Ini("inc")).Code)
        Assert.Equal(Central("inc"), Rows("incl", "price"))
    End Sub

    <Fact> Sub ForceReconcilesTheRange()
        MakeCatalogs("force")
        For Each Id In {100, 600, 1200, 1800, 2400}
            Item("forcec", Id, "S" & Id)
        Next
        Run(Ini("force"))
        Dim Kept = Rows("forcel", "price where Id = 100")
        Exec("forcec", "delete from price where Id in (600, 1800)")
        Exec("forcec", "update price set Price = 9 where Id = 100")
        Item("forcec", 1500, "S1500")
        File.Delete(Folder & "SynPrice.flag")
        ' With the force argument, the deletions at 600 and 1800 and the new Id 1500 must reach
        ' the local catalog, while Id 100 keeps its old price.
        Assert.Equal(0, Run(Ini("force"), "force").Code)
        Assert.Equal(Rows("forcec", "price where Id <> 100"), Rows("forcel", "price where Id <> 100"))
        Assert.Equal(Kept, Rows("forcel", "price where Id = 100"))
    End Sub

    <Fact> Sub LogFileGetsTheMessages()
        MakeCatalogs("log")
        ' With enablelog=yes and [Log] dir=logs/, the log is written under the working folder.
        Run(Ini("log", "enablelog=yes").Replace("[SQLServer]", $"[Log]{vbLf}dir=logs/{vbLf}[SQLServer]"))
        Assert.Contains("Файл конфигурации считан", File.ReadAllText(Folder & "logs/SynPrice.log"))
    End Sub

    <Fact> Sub CentralWithoutCatalogExits3()
        Assert.Equal(3, Run(Ini("x").Replace("Initial Catalog=xc;", "")).Code)
    End Sub

    <Fact> Sub DatabaseErrorIsPrintedAndRetried()
        ' Only the central catalog gets the price table here, so the first run fails on the local
        ' one; the second run, after that table exists, must still copy everything.
        Exec("errc", File.ReadAllText(ServerFixture.Root & "sql/price.sql"))
        Item("errc", 1, "S1")
        Dim r = Run(Ini("err"))
        Assert.Equal(1, r.Code)
        Assert.Contains("no such table: price", r.Output)
        Exec("errl", File.ReadAllText(ServerFixture.Root & "sql/price.sql"))
        Assert.Equal(0, Run(Ini("err")).Code)
        Assert.Equal(Central("err"), Rows("errl", "price"))
    End Sub
End Class
