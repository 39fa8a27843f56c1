Imports System.IO
Imports System.Threading
Imports cash_report
Imports MySqlConnector
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests of cashreport, run in the output folder with MONO_IOMAP=all, so that the
''' program's D:\stk\ is ./D:/stk here. MariaDB and the report server stand-in must be running
''' (stubs/setup.sh); config.json here is stubs/config.json, which points at them.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Written in SQL Server form, as the program builds it; the ADODB class's Open drops Provider
    ''' and the \SQLEXPRESS part before handing it to MySqlConnector.
    ''' </summary>
    Const ConnectionString = "Provider=SQLOLEDB;Data Source=127.0.0.1\SQLEXPRESS;Initial Catalog=cash;User ID=sa;Password=secret"

    ' Mono's File.Exists does not map D:\stk\config.json to ./D:/stk/config.json; a link by
    ' that literal name lets the program find it (as the README's start command does).
    Declare Function symlink Lib "libc" (target As String, linkpath As String) As Integer

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the relative folder D:/stk exists before any
    ''' test writes its config or log there.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory("D:/stk")
    End Sub

    Private Shared Sub UseConfig(json As String)
        File.WriteAllText("D:/stk/config.json", json)
        ' Once the link exists, later calls fail with nonzero, and the result is ignored; the
        ' existing link still points at the rewritten file.
        symlink("D:/stk/config.json", "D:\stk\config.json")
    End Sub

    ''' <summary>
    ''' Goes straight to MySqlConnector rather than the ADODB class, and can run several
    ''' semicolon-separated statements in one command, as OneVault needs.
    ''' </summary>
    Private Shared Sub Sql(text As String)
        Using conn As New MySqlConnection("Server=127.0.0.1;Database=cash;User ID=sa;Password=secret")
            conn.Open()
            Call New MySqlCommand(text, conn).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Makes cash_report hold one vault, its val_i = first + i, named "v" and i.</summary>
    Private Shared Sub OneVault(code As Integer, first As Integer)
        ' For first = 100 this gives "val1 = 101, val1N = 'v1'" through "val26 = 126, val26N =
        ' 'v26'".
        Dim sets = String.Join(", ", Enumerable.Range(1, 26).Select(Function(i) $"val{i} = {first + i}, val{i}N = 'v{i}'"))
        ' The DELETE leaves one row, so the UPDATE with no WHERE sets only that vault.
        Sql($"DELETE FROM cash_report; INSERT INTO cash_report (code_cash, name_cash) VALUES ({code}, 'vault {code}'); UPDATE cash_report SET {sets}")
    End Sub

    ''' <summary>
    ''' Goes through the same ADODB classes the program uses, so GetChangedFields gets the kind of
    ''' recordset it reads in OnTimedEvent.
    ''' </summary>
    Private Shared Function Query(text As String) As ADODB.Recordset
        Dim db As New ADODB.Connection()
        db.Open(ConnectionString)
        Dim rs As New ADODB.Recordset()
        rs.Open(text, db)
        Return rs
    End Function

    ''' <summary>Points the program at the stand-ins and connects its socket.</summary>
    Private Shared Sub Connect()
        UseConfig(File.ReadAllText("config.json"))
        ConnectSocket()
    End Sub

    ''' <summary>
    ''' Polls every 500 ms, up to 40 times (about 20 s). It returns the last log read whether or not
    ''' it matched, so the caller's asserts report the failure.
    ''' </summary>
    Private Shared Function WaitForLog(pattern As String) As String
        Dim log = ""
        For i = 1 To 40
            Thread.Sleep(500)
            log = File.ReadAllText("D:/stk/cashreport.log")
            If Text.RegularExpressions.Regex.IsMatch(log, pattern) Then Exit For
        Next
        Return log
    End Function

    <Fact>
    Public Sub StartReportsTheVaultEachInterval()
        UseConfig(File.ReadAllText("config.json"))
        OneVault(New Random().Next(1000, 100000), 100)
        ' Removing the log lets the waits and asserts see only this run's lines.
        File.Delete("D:/stk/cashreport.log")
        StartReporting()
        Try
            ' Three ticks: the first sends the vault, the next ones find it unchanged.
            Dim log = WaitForLog("(check_and_insert_records[\s\S]*){3}")
            Assert.Matches("Sending: check_and_insert_records\r\n.* Response received: (inserted|exists)\r\n", log)
            Assert.Matches("Sending \(check_cash\).*\r\n.* Response received: inserted\r\n", log)
            Assert.Contains("Response received: updated 26", log)
            ' Only one check_cash send over three ticks shows that later ticks found the vault
            ' unchanged and sent nothing.
            Assert.Single(Text.RegularExpressions.Regex.Matches(log, "Sending \(check_cash\)"))
        Finally
            ' aTimer is a private Shared module field, so reflection reaches it; disposing it
            ' stops ticks from writing into later tests.
            Dim timer = GetType(Module1).GetField("aTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            CType(timer.GetValue(Nothing), Timers.Timer).Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ConfigIsWrittenWhenMissingAndReadWhenPresent()
        ' Both the backslash-named link and the real file go, so the program sees no config and
        ' writes the default.
        File.Delete("D:\stk\config.json")
        File.Delete("D:/stk/config.json")
        Assert.Equal(120000, GetIntervalMs())
        Assert.Contains("120000", File.ReadAllText("D:/stk/config.json"))

        UseConfig("{""intervalMs"":4321}")
        Assert.Equal(4321, GetIntervalMs())
    End Sub

    <Fact>
    Public Sub CustomerFileGivesTheCustomer()
        ' With no .CDT file, get_inf changes nothing, which customerName = "before" shows.
        For Each f In Directory.GetFiles("D:/stk", "*.CDT")
            File.Delete(f)
        Next
        customerName = "before"
        get_inf()
        Assert.Equal("before", customerName)

        Dim rec As New c_data With {.cust = 12, .cname = "Customer", .ph = 34, .coname = "Company", .pc_no = 2, .prg = 7}
        Dim n = FreeFile()
        ' Record length Len(rec) matches the c_data layout, and FilePut writes it as record 1.
        FileOpen(n, "D:/stk/test.CDT", OpenMode.Random, , , Len(rec))
        FilePut(n, rec, 1)
        FileClose(n)
        get_inf()
        Assert.Equal({12, 34, 2, 7}, {customerCode, companyCode, pcNumber, prg})
        Assert.Equal({"Customer", "Company"}, {customerName, companyName})
    End Sub

    <Fact>
    Public Sub GetPassShiftsAndKeepsEvenPositions()
        ' Its comment: a shifted "abcd" gives "bd".
        Assert.Equal("bd", get_pass("xyzbcde").pass_)
    End Sub

    <Fact>
    Public Sub RegistrationAnswers()
        IsConnected = False
        Assert.Equal("Socket not connected", CheckAndInsertRecords(prg, "secret"))

        ' Nothing answers there, so ConnectSocket leaves the socket unconnected.
        UseConfig("{""serverUrl"":""http://127.0.0.1:9/""}")
        ConnectSocket()
        Assert.Equal("Socket not connected", CheckAndInsertRecords(prg, "secret"))

        ' A server that answers the first request 4 s after connecting, then each in turn.
        Dim script = "const io = new (require('socket.io').Server)(3100); io.on('connection', s => { let n = 0, last = new Promise(r => setTimeout(r, 4000));" &
            " s.on('check_and_insert_records', () => { const k = ++n; last = last.then(() => s.emit('check_response', 'answer ' + k)) }) })"
        ' The working directory is relative to the test output folder, so node can load socket.io
        ' from the server project.
        Dim slow = Process.Start(New ProcessStartInfo("node", "-e """ & script & """") With {.WorkingDirectory = "../../../../../stubs/socket-server"})
        Try
            UseConfig("{""serverUrl"":""http://127.0.0.1:3100/""}")
            ConnectSocket()
            Assert.Equal("Timeout waiting for response", CheckAndInsertRecords(prg, "secret"))
            ' The first answer arrives after the first call has timed out, and the second call
            ' must return its own answer, not that late one.
            Assert.Equal("answer 2", CheckAndInsertRecords(prg, "secret"))
        Finally
            ' Killing node frees port 3100 for the next run.
            slow.Kill()
        End Try

        Connect()
        Assert.Contains(CheckAndInsertRecords(prg, "secret"), {"inserted", "exists"})
    End Sub

    <Fact>
    Public Sub OnlyChangedFieldsAreGiven()
        OneVault(6, 0)
        ' The first read reports all 26 fields; the empty second read at 237 shows the values are
        ' remembered between calls.
        Dim first = GetChangedFields(Query("SELECT * FROM cash_report"))
        Assert.Equal(26, first.Count)
        Assert.Equal({"val3", "3", "v3"}, {first(2).Key, first(2).Value.ToString("0"), first(2).Name})
        Assert.Empty(GetChangedFields(Query("SELECT * FROM cash_report")))

        Sql("UPDATE cash_report SET val2 = 50, val5N = 'other', val7 = NULL")
        Dim changed = GetChangedFields(Query("SELECT * FROM cash_report"))
        ' The name change on val5 reports val5 with its unchanged value. NULL in val7 is reported
        ' as 0.
        Assert.Equal({"val2 50 v2", "val5 5 other", "val7 0 v7"}, changed.Select(Function(f) $"{f.Key} {f.Value:0} {f.Name}"))

        ' val1 is unchanged and not reported. The 25 columns the query leaves out come back as
        ' value 0 with an empty name.
        Dim missing = GetChangedFields(Query("SELECT code_cash, val1, val1N FROM cash_report"))
        Assert.Equal(25, missing.Count)
        Assert.All(missing, Sub(f) Assert.Equal("0 ", $"{f.Value:0} {f.Name}"))
    End Sub

    <Fact>
    Public Sub VaultReportReachesTheServer()
        Connect()
        Dim fields As New List(Of FieldData) From {
            New FieldData With {.Key = "val1", .Value = 12.5D, .Name = "cash"},
            New FieldData With {.Key = "val2", .Value = 3D, .Name = "cheques"}}
        Assert.Equal("inserted", CheckCashIS(New Random().Next(1000, 100000), "vault", prg))
        Assert.Equal("updated 2", SendCashRep(fields, 1))
    End Sub

    <Fact>
    Public Sub WriteLogAppendsATimestampedLine()
        ' Non-ASCII text checks the UTF-8 round trip, and the GUID keeps the line unique in a
        ' shared log.
        Dim msg = "✅ سطر " & Guid.NewGuid().ToString()
        write_log(msg)
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d " & msg, File.ReadAllText("D:/stk/cashreport.log"))
    End Sub

    <Fact>
    Public Async Function SocketClientConnectsEmitsAndDisconnects() As Task
        Dim client As New SocketIoLibrary.SocketClient()
        Dim answers As New Concurrent.BlockingCollection(Of String)()
        Await client.ConnectAsync("http://127.0.0.1:3000/")
        client.On("check_response", Sub(answer) answers.Add(answer))
        Dim received As String = Nothing
        ' A fresh record_id makes the server answer "inserted".
        Await client.EmitAsync("check_cash", "{""record_id"":""" & Guid.NewGuid().ToString() & """}")
        Assert.True(answers.TryTake(received, 3000))
        Assert.Equal("inserted", received)

        Await client.DisconnectAsync()
        ' After disconnecting, an emit must bring no answer within one second.
        Await client.EmitAsync("check_cash", "{""record_id"":""after disconnect""}")
        Assert.False(answers.TryTake(received, 1000))
    End Function
End Class
