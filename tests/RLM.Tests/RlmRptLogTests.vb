''' <summary>
''' Tests RLM.RlmRptLog.ReadLog on report logs written to new temp files from the constants below. A
''' complete read returns the Detailed, Log and Denials tables, while a bad header, an unsupported
''' format or an empty file returns a single Error table. An incremental read resumes after a row
''' number and row text passed by reference, and both are updated to the last row read. When the
''' saved text no longer matches, both are reset so the caller knows to read the whole log again.
''' Dates in event lines have no year; the year comes from the START line and is carried across a
''' year end.
''' </summary>
Public Class RlmRptLogTests

    ''' <summary>
    ''' Format 0 is the layout most tests use; other tests swap in 1, which is read, and 3, which is
    ''' rejected.
    ''' </summary>
    Private Const Header As String = "RLM Report Log Format 0, version 12.0 authentication flag 0"
    Private Const Start As String = "START srv1 04/15/2015 08:00"
    Private Const Product As String = "PRODUCT prodA 1.0 1 10 0 0 hostid contract"
    ''' <summary>
    ''' Handle 41 and project "proj1" reach the Detailed row. The date "04/15 09:00:00" has no year,
    ''' so it takes 2015 from Start.
    ''' </summary>
    Private Const AliceOut As String = "OUT prodA 1.0 1 alice host1 isv 1 1 0 41 0 1234 ""proj1"" """" """" 04/15 09:00:00"
    Private Const AliceIn As String = "IN 1 prodA 1.0 alice host1 isv 1 0 0 41 04/15 10:00:00"
    ''' <summary>
    ''' The 1 before the date decides whether a DENY counts; the tests with 0 there show it then
    ''' adds no row.
    ''' </summary>
    Private Const CarolDeny As String = "DENY prodB 1.0 carol host3 isv 1 5 1 04/15 10:15:00"
    Private Const BobOut As String = "OUT prodA 1.0 1 bob host2 isv 1 1 0 42 0 1235 """" """" """" 04/15 11:00:00"

    ' Writes the lines into a new temporary folder and returns the file's path.
    Private Shared Function WriteLog(ParamArray lines As String()) As String
        ' With no lines this writes an empty file, which the empty-log test relies on.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "report.log")
        System.IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    Private Shared Function ErrorText(ds As DataSet) As String
        ' Fails unless the DataSet holds exactly one table, named Error, before returning the
        ' first row's text.
        Assert.Equal("Error", Assert.Single(ds.Tables.Cast(Of DataTable)()).TableName)
        Return ds.Tables("Error").Rows(0)("ErrorText").ToString()
    End Function

    <Fact>
    Public Sub CompleteRead_GivesSessionsUsageAndDenials()
        Dim file As String = WriteLog(Header, Start, Product, AliceOut, AliceIn, CarolDeny)
        Dim lastRowId As Long = 0
        Dim lastRowString As String = ""

        Dim ds As DataSet = New RLM.RlmRptLog().ReadLog(file, True, lastRowId, lastRowString)

        Assert.Equal({"Detailed", "Log", "Denials"}, ds.Tables.Cast(Of DataTable)().Select(Function(t) t.TableName))
        Dim session As DataRow = Assert.Single(ds.Tables("Detailed").Rows.Cast(Of DataRow)())
        Assert.Equal({"srv1", "prodA", "1.0", "alice", "host1", "41", "proj1"}, session.ItemArray.Take(7))
        Assert.Equal(#4/15/2015 9:00:00 AM#, session("DateAndTimeOut"))
        Assert.Equal(#4/15/2015 10:00:00 AM#, session("DateAndTimeIn"))
        Assert.Equal("1", session("Licenses"))
        Dim usage As DataTable = ds.Tables("Log")
        ' One Log row per OUT and per IN. Count comes from the PRODUCT line's 10 and Cur_Use goes
        ' 1 then 0.
        Assert.Equal({"10", "10"}, usage.Rows.Cast(Of DataRow)().Select(Function(r) r("Count")))
        Assert.Equal({"1", "0"}, usage.Rows.Cast(Of DataRow)().Select(Function(r) r("Cur_Use")))
        Dim denial As DataRow = Assert.Single(ds.Tables("Denials").Rows.Cast(Of DataRow)())
        Assert.Equal({"prodB", "1.0", "carol", "host3", "1"}, denial.ItemArray.Take(5))
        Assert.Equal(#4/15/2015 10:15:00 AM#, denial("DateAndTime"))
        ' All six lines count, header included, so the saved position is row 6 and its text is the
        ' last line.
        Assert.Equal(6L, lastRowId)
        Assert.Equal(CarolDeny, lastRowString)
    End Sub

    <Fact>
    Public Sub BadHeaderOrFormat_GivesOnlyTheErrorTable()
        Assert.Contains("The first row is expected to contain the text 'RLM Report Log'",
                        ErrorText(New RLM.RlmRptLog().ReadLog(WriteLog("hello", Start), True, 0, "")))
        ' Format 3 is rejected, and the message names the number found.
        Assert.Contains("Format : 3",
                        ErrorText(New RLM.RlmRptLog().ReadLog(WriteLog(Header.Replace("Format 0", "Format 3"), Start), True, 0, "")))
    End Sub

    <Fact>
    Public Sub IncrementalRead_ResumesAfterSavedRowOrAsksForReRead()
        Dim file As String = WriteLog(Header, Start, Product, AliceOut, AliceIn, CarolDeny)
        Dim lastRowId As Long = 0
        Dim lastRowString As String = ""
        Dim rlm As New RLM.RlmRptLog()
        ' The complete read saves row 6 and CarolDeny, so appending BobOut makes it row 7.
        rlm.ReadLog(file, True, lastRowId, lastRowString)
        System.IO.File.AppendAllText(file, BobOut & Environment.NewLine)

        Dim ds As DataSet = rlm.ReadLog(file, False, lastRowId, lastRowString)

        Assert.Equal("bob", Assert.Single(ds.Tables("Detailed").Rows.Cast(Of DataRow)())("User"))
        Assert.Empty(ds.Tables("Denials").Rows)
        Assert.Equal(7L, lastRowId)
        Assert.Equal(BobOut, lastRowString)

        ' A saved row whose text no longer matches collects nothing and asks for a complete read.
        lastRowString = "OUT changed"
        ' Row 7's text now differs from the saved text, so nothing is collected and the position
        ' resets to 0 with the re-read text.
        ds = rlm.ReadLog(file, False, lastRowId, lastRowString)
        Assert.Empty(ds.Tables("Detailed").Rows)
        Assert.Equal(0L, lastRowId)
        Assert.Equal("FENROTOR World Re-read this log", lastRowString)
        ' Another incremental call with the reset values still collects nothing; only a complete
        ' read, with True, brings the sessions back.
        ds = rlm.ReadLog(file, False, lastRowId, lastRowString)
        Assert.Empty(ds.Tables("Detailed").Rows)
    End Sub

    <Fact>
    Public Sub SkippedLines_EmptyUnknownAndDenyWithoutLastAttemptAddNoRows()
        ' An empty line, an unknown keyword and a DENY with 0 add no rows, yet the position still
        ' counts all six lines.
        Dim file As String = WriteLog(Header, Start, Product, "", "SERVER_INFO srv1 up",
                                      "DENY prodB 1.0 carol host3 isv 1 5 0 04/15 10:15:00")
        Dim lastRowId As Long = 0
        Dim lastRowString As String = ""

        Dim ds As DataSet = New RLM.RlmRptLog().ReadLog(file, True, lastRowId, lastRowString)

        Assert.All(ds.Tables.Cast(Of DataTable)(), Sub(t) Assert.Empty(t.Rows))
        Assert.Equal(6L, lastRowId)
    End Sub

    <Fact>
    Public Sub DenyWithoutLastAttemptOrInuseLine_AfterAnEvent_AddsNoCopyOfIt()
        ' A DENY with 0 between a checkout and its check-in, and an INUSE line, leave one session
        ' and only two usage rows.
        Dim file As String = WriteLog(Header, Start, Product, AliceOut, CarolDeny.Replace(" 1 04/15 10:15", " 0 04/15 09:30"), AliceIn,
                                      "INUSE prodA 1.0 1 bob host2 isv 1 1 0 42 0 04/15 11:30:00")

        Dim ds As DataSet = New RLM.RlmRptLog().ReadLog(file, True, 0, "")

        Assert.Single(ds.Tables("Detailed").Rows)
        Assert.Equal({"1", "0"}, ds.Tables("Log").Rows.Cast(Of DataRow)().Select(Function(r) r("Cur_Use")))
    End Sub

    <Fact>
    Public Sub CheckinPairsWithItsCheckout_WithAnOriginalProductOrInFormat1()
        ' The quoted requested product and version replace prodA 1.0 in the session, and the IN
        ' line naming prodA still closes it.
        Dim file As String = WriteLog(Header, Start, Product, "OUT prodA 1.0 1 erin host5 isv 1 1 0 43 0 1236 """" ""reqProd"" ""9.0"" 04/15 10:30:00",
                                      "IN 1 prodA 1.0 erin host5 isv 1 0 0 43 04/15 11:00:00")
        Dim session As DataRow = Assert.Single(New RLM.RlmRptLog().ReadLog(file, True, 0, "").Tables("Detailed").Rows.Cast(Of DataRow)())
        Assert.Equal({"reqProd", "9.0"}, session.ItemArray.Skip(1).Take(2))
        Assert.Equal(#4/15/2015 11:00:00 AM#, session("DateAndTimeIn"))

        ' Format 1 IN lines carry only why, count, handle and time.
        file = WriteLog(Header.Replace("Format 0", "Format 1"), Start, Product, "OUT prodA 1.0 alice host1 isv 1 41 0 09:00", "IN 1 1 41 10:00")
        ' Format 1 lines have fewer fields. The IN line shares only handle 41 with its OUT, yet
        ' both Log rows show prodA.
        Dim ds As DataSet = New RLM.RlmRptLog().ReadLog(file, True, 0, "")
        session = Assert.Single(ds.Tables("Detailed").Rows.Cast(Of DataRow)())
        Assert.Equal(#4/15/2015 10:00:00 AM#, session("DateAndTimeIn"))
        Assert.Equal({"prodA", "prodA"}, ds.Tables("Log").Rows.Cast(Of DataRow)().Select(Function(r) r("Product")))
    End Sub

    <Fact>
    Public Sub YearEndWithoutStart_DatesLaterLinesInTheNewYear()
        ' START sets 12/31/2015. Lines dated 01/01 and later, after the REREAD, fall in 2016 with
        ' no new START line, and the second PRODUCT line raises the count to 20.
        Dim file As String = WriteLog(Header, "START srv1 12/31/2015 08:00", Product,
                                      AliceOut.Replace("04/15 09:00", "12/31 23:00"), "REREAD admin host9 01/01 00:10:00",
                                      Product.Replace(" 10 ", " 20 "), AliceIn.Replace("04/15 10:00", "01/01 00:30"),
                                      BobOut.Replace("04/15", "01/02"), CarolDeny.Replace("04/15", "01/03"))

        Dim ds As DataSet = New RLM.RlmRptLog().ReadLog(file, True, 0, "")

        Dim sessions As DataRowCollection = ds.Tables("Detailed").Rows
        Assert.Equal(#1/1/2016 12:30:00 AM#, sessions(0)("DateAndTimeIn"))
        Assert.Equal(#1/2/2016 11:00:00 AM#, sessions(1)("DateAndTimeOut"))
        ' Alice's checkin and Bob's checkout follow the REREAD, so they take its count.
        Assert.Equal({"10", "20", "20"}, ds.Tables("Log").Rows.Cast(Of DataRow)().Select(Function(r) r("Count")))
        Assert.Equal(#1/3/2016 10:15:00 AM#, Assert.Single(ds.Tables("Denials").Rows.Cast(Of DataRow)())("DateAndTime"))
    End Sub

    <Fact>
    Public Sub EmptyFile_GivesTheEmptyLogError()
        ' An empty file yields the Error table rather than empty result tables.
        Assert.Contains("The 'RLM Report Log' is empty", ErrorText(New RLM.RlmRptLog().ReadLog(WriteLog(), True, 0, "")))
    End Sub

End Class
