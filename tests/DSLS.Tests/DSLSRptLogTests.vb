Imports System.IO
Imports Xunit

''' <summary>
''' The log rules the three modes rest on, read through DSLSRptLog as DSLSForm calls it.
''' </summary>
Public Class DSLSRptLogTests

    ''' <summary>
    ''' Shared with DatabaseJobTests through its Imports. Each line has date, time with milliseconds
    ''' after a third colon, level, server, product, event text, client name and host between bars.
    ''' </summary>
    Friend Const OutJdoe As String = "2015/01/19 08:00:01:125 I srvlic01 MD2 license granted to client jdoe |PC042| (APP V5)"
    Friend Const InJdoe As String = "2015/01/19 09:10:00:000 I srvlic01 MD2 license detached from client jdoe |PC042| (APP V5)"
    Friend Const OutAsmith As String = "2015/01/19 10:00:00:000 I srvlic01 MD2 license granted to client asmith |PC017| (APP V5)"
    Friend Const Heartbeat As String = "2015/01/19 09:30:00:000 I srvlic01 server heartbeat ok"
    ''' <summary>
    ''' Denials carry both "LICENSESERV" and "not granted"; the test on the bare line shows that a
    ''' line lacking them yields nothing.
    ''' </summary>
    Friend Const DenyKim As String = "2015/01/19 09:15:10:500 W srvlic01 LICENSESERV HD2 not granted, no more available license from client kim |PC007|"
    Friend Const DenyLee As String = "2015/01/19 10:06:00:000 W srvlic01 LICENSESERV HD2 not granted, no more available license from client lee |PC011|"

    ''' <summary>
    ''' Writes the lines to LicenseServer.log in a new random temp folder and reads it as DSLSForm
    ''' does. lastRow and lastRowString are ByRef, so incremental tests see the position the reader
    ''' saves.
    ''' </summary>
    Private Shared Function Read(ByVal lines As String(), ByVal firstRead As Boolean, ByRef lastRow As Long, ByRef lastRowString As String, ByVal onlyDenials As Boolean) As DataSet
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        File.WriteAllLines(Path.Combine(dir, "LicenseServer.log"), lines)
        Return New DSLSRptLog().DataSet_Import_SuppLog(Path.Combine(dir, "LicenseServer.log"), firstRead, lastRow, lastRowString, onlyDenials)
    End Function

    Private Shared Function Read(ByVal lines As String(), ByVal onlyDenials As Boolean) As DataSet
        ' Full read from the start. The literals passed ByRef mean the updated position is thrown
        ' away.
        Return Read(lines, True, 0, "", onlyDenials)
    End Function

    ''' <summary>
    ''' A DBNull marks the missing side of a session and becomes "-". Other values keep
    ''' milliseconds, so "08:00:01:125" in the log must come back as "08:00:01.125".
    ''' </summary>
    Private Shared Function Times(ByVal value As Object) As String
        If IsDBNull(value) Then Return "-"
        Return CDate(value).ToString("HH:mm:ss.fff")
    End Function

    ' One text per session: user, product, host, checkout and check-in.
    Private Shared Function Sessions(ByVal ds As DataSet) As String()
        ' Rows keep the Detailed table's order, so the assertions also fix the order in which
        ' sessions are listed.
        Return ds.Tables("Detailed").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("User") & " " & r("Product") & " " & r("Host") & " " & Times(r("DateAndTimeOut")) & " " & Times(r("DateAndTimeIn")))).ToArray()
    End Function

    Private Shared Function Denials(ByVal ds As DataSet) As String()
        Return ds.Tables("Denials").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("User") & " " & r("Product") & " " & r("Host") & " " & Times(r("DateAndTime")))).ToArray()
    End Function

    <Fact>
    Public Sub CheckoutsPairWithTheirCheckInOrTimeoutPerProductUserAndHost()
        ' Pairing is by product, user and host together. jdoe's MD2 on PC099 does not take InJdoe
        ' (PC042), a timeout detach closes the HD2 session, and bwong's check-in with no checkout
        ' gives "-" for out.
        Dim ds As DataSet = Read({OutJdoe,
            "2015/01/19 08:05:12:300 I srvlic01 MD2 license granted to client asmith |PC017| (APP V5)",
            "2015/01/19 08:30:45:010 I srvlic01 HD2 license granted to client jdoe |PC042| (APP V5)",
            "2015/01/19 08:40:00:000 I srvlic01 MD2 license granted to client jdoe |PC099| (APP V5)",
            InJdoe,
            "2015/01/19 09:20:33:250 I srvlic01 HD2 license detached by timeout from client jdoe |PC042| (APP V5)",
            "2015/01/19 09:40:02:777 I srvlic01 MD2 license detached from client bwong |PC099| (APP V5)"}, False)

        Assert.Equal({"jdoe MD2 PC042 08:00:01.125 09:10:00.000",
                      "asmith MD2 PC017 08:05:12.300 -",
                      "jdoe HD2 PC042 08:30:45.010 09:20:33.250",
                      "jdoe MD2 PC099 08:40:00.000 -",
                      "bwong MD2 PC099 - 09:40:02.777"}, Sessions(ds))
        ' Server comes from the token after the level letter.
        Assert.Equal("srvlic01", ds.Tables("Detailed").Rows(0)("Server"))
    End Sub

    <Fact>
    Public Sub DenialsAreListedOnceAndAreNoSessions()
        Dim lines As String() = {OutJdoe, DenyKim, InJdoe, DenyLee, OutAsmith}

        ' Full read (SERVICE): a denial after a checkout or a check-in is neither.
        Dim ds As DataSet = Read(lines, False)
        ' The denial between OutJdoe and InJdoe leaves that pair intact, and asmith's later
        ' checkout stays open.
        Assert.Equal({"jdoe MD2 PC042 08:00:01.125 09:10:00.000", "asmith MD2 PC017 10:00:00.000 -"}, Sessions(ds))
        Assert.Equal({"kim HD2 PC007 09:15:10.500", "lee HD2 PC011 10:06:00.000"}, Denials(ds))

        ' Denials only (IMPORT, SERVICEDENIALS): later checkouts and check-ins add no denial.
        ds = Read(lines, True)
        ' With onlyDenials the Detailed table still exists, but it stays empty.
        Assert.Empty(ds.Tables("Detailed").Rows)
        Assert.Equal({"kim HD2 PC007 09:15:10.500", "lee HD2 PC011 10:06:00.000"}, Denials(ds))
    End Sub

    <Fact>
    Public Sub ADenialLineWithoutItsMarkersIsNeitherADenialNorASession()
        Dim bare As String = "2015/01/19 09:00:00:000 W srvlic01 MD2 no more available license from client kim |PC007|"

        ' A line with neither marker between a checkout and its check-in does not break the
        ' pairing.
        Assert.Equal({"jdoe MD2 PC042 08:00:01.125 09:10:00.000"}, Sessions(Read({OutJdoe, bare, InJdoe}, False)))
        Assert.Equal({"kim HD2 PC007 09:15:10.500"}, Denials(Read({DenyKim, bare}, True)))
    End Sub

    <Fact>
    Public Sub ANameWithAQuoteIsPairedLikeAnyOther()
        Dim ds As DataSet = Read({"2015/01/19 08:05:12:300 I srvlic01 MD2 license granted to client o'neil |PC017| (APP V5)",
                                  "2015/01/19 09:40:02:777 I srvlic01 MD2 license detached from client o'neil |PC017| (APP V5)"}, False)
        ' An apostrophe in the user name must not stop the checkout and check-in from matching.
        Assert.Equal({"o'neil MD2 PC017 08:05:12.300 09:40:02.777"}, Sessions(ds))
    End Sub

    <Fact>
    Public Sub AnIncrementalReadStartsAfterTheSavedRowOrAsksForARereadWhenItIsGone()
        ' The empty line still counts as a row, so Heartbeat is row 3.
        Dim lines As String() = {OutJdoe, "", Heartbeat, InJdoe, OutAsmith}
        Dim lastRow As Long = 3
        Dim lastRowString As String = Heartbeat

        ' Reading resumes at row 4, so InJdoe arrives without its checkout ("-" out) and OutAsmith
        ' opens a session. The position then moves to row 5 and that row's text.
        Dim ds As DataSet = Read(lines, False, lastRow, lastRowString, False)
        Assert.Equal({"jdoe MD2 PC042 - 09:10:00.000", "asmith MD2 PC017 10:00:00.000 -"}, Sessions(ds))
        Assert.Equal(5, lastRow)
        Assert.Equal(OutAsmith, lastRowString)

        lastRow = 3
        lastRowString = "a line no longer in the log"
        ds = Read(lines, False, lastRow, lastRowString, False)
        ' When the saved text is not at the saved row, the position resets to 0 and the marker
        ' text asks the caller to read the log again from the start.
        Assert.Equal(0, lastRow)
        Assert.Equal("FENROTOR World Re-read this log", lastRowString)
    End Sub

    <Fact>
    Public Sub ALineThatIsNoEventGivesNoRow()
        Assert.Equal({"jdoe MD2 PC042 08:00:01.125 -"}, Sessions(Read({OutJdoe, Heartbeat}, False)))

        Dim ds As DataSet = Read({Heartbeat}, False)
        ' A log with no event lines returns a DataSet whose first table is named "Error" instead
        ' of the usual tables.
        Assert.Equal("Error", ds.Tables(0).TableName)
    End Sub

End Class
