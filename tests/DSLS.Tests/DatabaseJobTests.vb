Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports DSLS.Tests.DSLSRptLogTests

''' <summary>
''' Starts the SQL Server stand-in once on the schema, and keeps a copy of DSLS.exe whose
''' FENROTORFlexReport.exe.config points at it.
''' </summary>
Public Class DatabaseJobFixture
    Implements IDisposable

    ''' <summary>
    ''' Fixed port, so the replaced config and the readiness line below both use 14331.
    ''' </summary>
    Public Const Port As Integer = 14331
    ''' <summary>
    ''' Pooling=False means each Rows call opens a fresh connection, so nothing pooled carries over
    ''' between statements.
    ''' </summary>
    Public ReadOnly ConnectionString As String = "Data Source=127.0.0.1," & Port & ";Initial Catalog=FlexReport;User ID=flexreport;Password=flexreport;Pooling=False;MultipleActiveResultSets=False;"
    ''' <summary>
    ''' Holds the DSLS copy, the database file, every registry folder and every log folder; Dispose
    ''' deletes it as a whole.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly standIn As New Process()

    Public Sub New()
        ' The build copies DSLS.exe and its config into the test's bin folder (the runner may load the
        ' assemblies from a shadow copy elsewhere); the repository lies above it.
        Dim binDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Dim repo As String = binDir
        ' Climbs from the bin folder until it finds the folder holding LicenseReporting.slnx,
        ' which is taken as the repository root.
        Do Until File.Exists(Path.Combine(repo, "LicenseReporting.slnx"))
            repo = Path.GetDirectoryName(repo)
        Loop
        Directory.CreateDirectory(Path.Combine(Folder, "dsls"))
        For Each name As String In {"DSLS.exe", "DSLS.exe.config"}
            File.Copy(Path.Combine(binDir, name), Path.Combine(Folder, "dsls", name))
        Next
        File.WriteAllText(Path.Combine(Folder, "dsls", "FENROTORFlexReport.exe.config"),
                          File.ReadAllText(Path.Combine(binDir, "FENROTORFlexReport.exe.config")).Replace("127.0.0.1,1433", "127.0.0.1," & Port))

        ' Uses the name of binDir's parent folder to pick the SqlServerStandIn build output under
        ' the same-named folder.
        Dim standInDll As String = Path.Combine(repo, "stubs", "SqlServerStandIn", "bin", New DirectoryInfo(binDir).Parent.Name, "net10.0", "SqlServerStandIn.dll")
        Dim ready As New Threading.ManualResetEvent(False)
        ' Arguments are the dll, port, database file and schema script, each path quoted so spaces
        ' survive.
        standIn.StartInfo = New ProcessStartInfo("dotnet", String.Format("""{0}"" {1} ""{2}"" ""{3}""", standInDll, Port, Path.Combine(Folder, "flexreport.db"), Path.Combine(repo, "database", "schema.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        AddHandler standIn.OutputDataReceived, Sub(sender, e) If e.Data = "listening on 127.0.0.1:" & Port Then ready.Set()
        standIn.Start()
        ' Without this call OutputDataReceived never fires, and the wait below would always time
        ' out.
        standIn.BeginOutputReadLine()
        If Not ready.WaitOne(60000) Then
            ' A constructor that throws leaves no object for the test framework to dispose, so the
            ' process and folder are cleaned up here first.
            Dispose()
            Throw New TimeoutException("The SQL Server stand-in did not start: " & standInDll)
        End If
    End Sub

    ''' <summary>
    ''' Writes a registry folder for MONO_REGISTRY_PATH with the given DSLSGrid entries; it is also
    ''' DSLS's temp folder.
    ''' </summary>
    Public Function WriteRegistry(ByVal ParamArray grid As String()) As String
        ' Each call makes its own random folder, so tests with different grid entries never share
        ' registry values.
        Dim registry As String = Path.Combine(Folder, Path.GetRandomFileName())
        Dim key As String = Path.Combine(registry, "LocalMachine", "software", "fenrotor world", "fenrotor flexreport core")
        Directory.CreateDirectory(key)
        ' Builds a Mono registry values.xml: DSLSGrid as a string array with one string element
        ' per entry, written without escaping. "temp" points back at this folder with a trailing
        ' slash.
        File.WriteAllText(Path.Combine(key, "values.xml"),
            "<values>" & vbLf &
            "<value name=""DSLSGrid"" type=""string-array"">" & String.Concat(grid.Select(Function(g) "<string>" & g & "</string>")) & "</value>" & vbLf &
            "<value name=""temp"" type=""string"">" & registry & "/</value>" & vbLf &
            "<value name=""DebugLog"" type=""int"">-1</value>" & vbLf &
            "</values>")
        Return registry
    End Function

    ''' <summary>
    ''' Runs DSLS.exe as the README does and waits for it at most 60 s. Its exit code is always 0.
    ''' </summary>
    Public Sub RunDsls(ByVal registry As String, ByVal ParamArray args As String())
        ' Each argument, including the exe path, is wrapped in double quotes before being joined
        ' with spaces.
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(Folder, "dsls", "DSLS.exe")}.Concat(args).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        ' Mono's IOMAP setting makes file lookups ignore case and accept backslash separators.
        ' LANG=C fixes the locale the program runs under.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        start.EnvironmentVariables("LANG") = "C"
        Using dsls As Process = Process.Start(start)
            ' The exit code is never checked, so tests judge each run only by what ends up in the
            ' database.
            If Not dsls.WaitForExit(60000) Then
                dsls.Kill()
                Throw New TimeoutException("DSLS " & String.Join(" ", args) & " did not end")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failed kill still lets the folder be deleted. The
    ''' constructor also calls this method on timeout.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            standIn.Kill()
            standIn.WaitForExit(10000)
        Catch
        End Try
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' DSLS's three jobs, run as DSLS.exe against the stand-in, and the branches they rest on.
''' </summary>
Public Class DatabaseJobTests
    Implements IClassFixture(Of DatabaseJobFixture)

    ''' <summary>
    ''' Shared across all tests of the class, so one server and one database serve them all.
    ''' </summary>
    Private ReadOnly fixture As DatabaseJobFixture

    ' Each test starts on empty tables.
    Public Sub New(ByVal fixture As DatabaseJobFixture)
        Me.fixture = fixture
        ' The test framework builds a new instance for each test, so this clears all seven tables
        ' before every test. Test order cannot leak rows.
        For Each table As String In {"tblDeniedUserLog", "tblUserDetailedLog", "tblUserDetailedLogPrev", "tblUserDetails", "tblHostDetails", "tblAppName", "tblServerNames"}
            Rows("DELETE FROM " & table)
        Next
    End Sub

    ' One text per row, its fields separated by spaces.
    Private Function Rows(ByVal sql As String) As String()
        ' Also used for DELETE and INSERT, which return no rows and give an empty array.
        Dim result As New List(Of String)
        Using conn As New SqlConnection(fixture.ConnectionString), cmd As New SqlCommand(sql, conn)
            conn.Open()
            Using reader As SqlDataReader = cmd.ExecuteReader()
                Do While reader.Read()
                    Dim fields(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        ' Dates are cut to seconds, so a stored "09:15:10.500" prints as
                        ' "09:15:00" only if the time was stored to the minute. A DBNull prints as
                        ' an empty text.
                        fields(i) = If(TypeOf reader(i) Is Date, CDate(reader(i)).ToString("yyyy-MM-dd HH:mm:ss"), reader(i).ToString())
                    Next
                    result.Add(String.Join(" ", fields))
                Loop
            End Using
        End Using
        Return result.ToArray()
    End Function

    ' A folder holding one log with the given lines.
    Private Function LogFolder(ByVal name As String, ByVal ParamArray lines As String()) As String
        Dim dir As String = Path.Combine(fixture.Folder, Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        File.WriteAllLines(Path.Combine(dir, name), lines)
        Return dir
    End Function

    Private Shared Function GridEntry(ByVal dir As String) As String
        ' Tab-separated grid entry: port@server, server, port, "False", then the folder the
        ' SERVICE jobs scan for logs.
        Return "5054@srvlic01" & vbTab & "srvlic01" & vbTab & "5054" & vbTab & "False" & vbTab & dir
    End Function

    Private Function Denials() As String()
        ' Ordered by FirstDenial, so the assertions' order does not depend on insertion order.
        Return Rows("SELECT UserName, HostName, AppName, FirstDenial, LastDenial, [OUT], Denials FROM tblDeniedUserLog ORDER BY FirstDenial")
    End Function

    <Fact>
    Public Sub ImportStoresTheLogsDenialsOnce()
        Dim log As String = Path.Combine(LogFolder("LicenseServer.log", OutJdoe, DenyKim, InJdoe, Heartbeat, DenyLee), "LicenseServer.log")
        Dim registry As String = fixture.WriteRegistry()

        fixture.RunDsls(registry, "IMPORT", log)
        ' A second run over the same log proves that its denials are stored once, not added again.
        fixture.RunDsls(registry, "IMPORT", log)

        ' Times are stored to the minute (09:15:10.500 gives 09:15:00). First and last denial
        ' match, and the count is 1.
        Assert.Equal({"kim PC007 HD2 2015-01-19 09:15:00 2015-01-19 09:15:00 2001-01-01 00:00:00 1",
                      "lee PC011 HD2 2015-01-19 10:06:00 2015-01-19 10:06:00 2001-01-01 00:00:00 1"}, Denials())
        ' IMPORT stores denials only, so the sessions in the same log leave this table empty.
        Assert.Empty(Rows("SELECT * FROM tblUserDetailedLog"))
    End Sub

    <Fact>
    Public Sub ServiceStoresTheNewestLogsSessionsAndNamesOnce()
        Dim dir As String = LogFolder("new.log", OutJdoe, OutAsmith, DenyKim, InJdoe)
        File.WriteAllLines(Path.Combine(dir, "old.log"), {"2015/01/18 09:10:00:000 I srvlic01 XD1 license granted to client bwong |PC099| (APP V5)"})
        ' old.log is dated a day back, so only the newest log should be read and bwong's XD1
        ' checkout must not appear.
        File.SetLastWriteTime(Path.Combine(dir, "old.log"), Date.Now.AddDays(-1))
        Dim registry As String = fixture.WriteRegistry(GridEntry(dir))

        fixture.RunDsls(registry, "SERVICE")
        fixture.RunDsls(registry, "SERVICE")

        ' ServerName is stored as "DSLS", not the log's srvlic01. Only the closed session lands
        ' here; asmith's open one goes to tblUserDetailedLogPrev.
        Assert.Equal({"DSLS jdoe PC042 MD2 2015-01-19 08:00:01 2015-01-19 09:10:00 0 1"},
                     Rows("SELECT ServerName, UserName, UserHost, AppName, CheckedOutDate, DateField, LicHandle, Licenses FROM tblUserDetailedLog"))
        Assert.Equal({"DSLS asmith PC017 MD2 2015-01-19 10:00:00 DSLS"},
                     Rows("SELECT ServerName, UserName, UserHost, AppName, CheckedOutDate, LicenseSystem FROM tblUserDetailedLogPrev"))
        Assert.Equal({"asmith", "jdoe"}, Rows("SELECT UserName FROM tblUserDetails ORDER BY UserName"))
        Assert.Equal({"PC017", "PC042"}, Rows("SELECT HostName FROM tblHostDetails ORDER BY HostName"))
        ' The product is added with NoLog False, once despite two runs.
        Assert.Equal({"MD2 False"}, Rows("SELECT AppName, NoLog FROM tblAppName"))
        Assert.Equal({"DSLS"}, Rows("SELECT ServerName FROM tblServerNames"))
        ' SERVICE stores no denial even though DenyKim is in the log.
        Assert.Empty(Denials())
    End Sub

    <Fact>
    Public Sub ServiceStoresNoSessionOfAnAppMarkedNoLog()
        ' Marking HD2 NoLog beforehand must keep its closed session out, while MD2's session is
        ' still stored.
        Rows("INSERT INTO tblAppName (AppName, NoLog) VALUES ('HD2', 1)")
        Dim registry As String = fixture.WriteRegistry(GridEntry(LogFolder("a.log", OutJdoe,
            "2015/01/19 08:30:45:010 I srvlic01 HD2 license granted to client jdoe |PC042| (APP V5)",
            InJdoe, "2015/01/19 09:20:00:000 I srvlic01 HD2 license detached from client jdoe |PC042| (APP V5)")))

        fixture.RunDsls(registry, "SERVICE")

        Assert.Equal({"MD2"}, Rows("SELECT AppName FROM tblUserDetailedLog"))
    End Sub

    <Fact>
    Public Sub ServiceDenialsStoresTheDenialsOfEachGridEntryOnce()
        ' Two grid entries, each with its own folder, must both be read in one run.
        Dim registry As String = fixture.WriteRegistry(GridEntry(LogFolder("a.log", OutJdoe, DenyKim, InJdoe)),
                                                       GridEntry(LogFolder("b.log", DenyLee, OutAsmith)))

        fixture.RunDsls(registry, "SERVICEDENIALS")
        fixture.RunDsls(registry, "SERVICEDENIALS")

        Assert.Equal({"kim PC007 HD2 2015-01-19 09:15:00 2015-01-19 09:15:00 2001-01-01 00:00:00 1",
                      "lee PC011 HD2 2015-01-19 10:06:00 2015-01-19 10:06:00 2001-01-01 00:00:00 1"}, Denials())
        Assert.Empty(Rows("SELECT * FROM tblUserDetailedLog"))
    End Sub

    <Fact>
    Public Sub ALogThatCannotBeFoundWritesNothingAndTheNextEntryIsStillRead()
        Dim registry As String = fixture.WriteRegistry(GridEntry(LogFolder("notes.txt", DenyKim)),
                                                       GridEntry(LogFolder("b.log", DenyLee)))

        ' A missing IMPORT path writes nothing, and no exception stops the assertion from running.
        fixture.RunDsls(registry, "IMPORT", Path.Combine(fixture.Folder, "missing.log"))
        Assert.Empty(Denials())

        ' The first entry's folder holds no *.log.
        fixture.RunDsls(registry, "SERVICEDENIALS")
        ' The entry whose folder holds only notes.txt yields nothing, yet the second entry is
        ' still read.
        Assert.Equal({"lee PC011 HD2 2015-01-19 10:06:00 2015-01-19 10:06:00 2001-01-01 00:00:00 1"}, Denials())
    End Sub

    <Fact>
    Public Sub ALogWithoutTheSavedRowIsReadAgainInFull()
        ' The row saved after the first entry's log (row 2, InJdoe) is not in the second entry's log,
        ' so its incremental read asks for a re-read, and only that gives its session.
        Dim registry As String = fixture.WriteRegistry(GridEntry(LogFolder("a.log", OutJdoe, InJdoe)),
                                                       GridEntry(LogFolder("b.log",
            "2015/01/19 10:05:00:000 I srvlic01 MD2 license granted to client kim |PC007| (APP V5)",
            "2015/01/19 11:00:00:000 I srvlic01 MD2 license detached from client kim |PC007| (APP V5)")))

        fixture.RunDsls(registry, "SERVICE")

        ' Both closed sessions must be present: jdoe's from the first log, and kim's only through
        ' the full re-read of the second.
        Assert.Equal({"jdoe MD2 2015-01-19 08:00:01 2015-01-19 09:10:00", "kim MD2 2015-01-19 10:05:00 2015-01-19 11:00:00"},
                     Rows("SELECT UserName, AppName, CheckedOutDate, DateField FROM tblUserDetailedLog ORDER BY CheckedOutDate"))
    End Sub

End Class
