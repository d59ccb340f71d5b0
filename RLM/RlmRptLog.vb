' Parses an RLM report log file into ADO.NET tables. ReadLog reads the file line by line, uses
' splitter to break each line into fields, and uses YearOf to give a year to the month/day dates
' of lines. The header, START, REREAD and PRODUCT lines are read on every call. OUT, IN and DENY
' lines are taken only after the resume point, which the caller keeps between calls in
' RLMLastRowID and strRLMLastRowString. After reading, detail rows are joined into
' checkout/check-in records and usage records through DataTable.Select filters quoted by
' FilterText. Errors raised while reading come back as a DataSet holding a one-row Error table.
Option Explicit On

''' <summary>
''' Keeps no fields. Each ReadLog call builds new tables, and the resume position lives only in the
''' caller's ByRef variables.
''' </summary>
Public Class RlmRptLog

    ''' <summary>
    ''' Returns a DataSet with three tables named "Detailed", "Log" and "Denials", or a DataSet
    ''' whose only table is "Error". With bRLMCompleteLog True, every detail line is used. With
    ''' False, detail lines are used only after the line whose number and text equal RLMLastRowID
    ''' and strRLMLastRowString. On success, both ByRef values are rewritten for the next call. On a
    ''' format error or an exception, they are left as passed.
    ''' </summary>
    Public Function ReadLog(ByVal strFullpath As String, ByVal bRLMCompleteLog As Boolean, ByRef RLMLastRowID As Long, ByRef strRLMLastRowString As String) As DataSet
        ' FileShare.ReadWrite lets the file be opened while another process still has it open for
        ' writing. Because the stream is created before the Try, a missing or locked file throws
        ' to the caller instead of producing an Error table.
        Dim ufsFile As New System.IO.FileStream(strFullpath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim sr As New System.IO.StreamReader(ufsFile)
        ' Counts physical lines from 1, empty lines included, so it can be compared with
        ' RLMLastRowID from an earlier call.
        Dim rowCounter As Integer = 0
        Try
            Dim bFirstRow As Boolean
            Dim bContinue As Boolean
            Dim strRow As String
            Dim chTabulator As Char = Nothing
            Dim strLogLine As String = ""
            Dim strSplitRowProduct, strSplitRowReread, strSplitRowStart, strSplitRowDetailed As Array
            Dim LogCharCount As Integer = 0
            Dim intVersionFormat As Integer = 0
            Dim dblVersion As Double = 0
            ' Holds the date and time of the latest START or REREAD line. It stamps reservation
            ' rows and supplies the date for format 1 detail lines, which carry only a time.
            Dim fileDateTime As DateTime = Nothing
            Dim logDateTime As DateTime
            Dim strServer As String = ""
            ' strYear and intLastMonth are passed ByRef to YearOf, which advances them. Both are
            ' reset by each START line.
            Dim strYear As String = ""
            Dim intLastMonth As Integer = 0
            Dim strState As String = ""
            Dim strWhy As String = ""
            Dim strProduct As String = ""
            Dim strVersion As String = ""
            Dim strPoolNr As String = ""
            Dim strUser As String = ""
            Dim strHost As String = ""
            Dim strIsv_Def As String = ""
            Dim strCount As String = ""
            Dim strCur_Use As String = ""
            Dim strCur_Resuse As String = ""
            Dim strHandle As String = ""
            Dim strShare_Handle As String = ""
            Dim strProcess_Id As String = ""
            Dim strProject As String = ""
            Dim strOriginal_Product As String = ""
            Dim strOriginal_Version As String = ""
            Dim strLast_Attempt As String = ""
            Dim strProductName As String = ""
            Dim strProductVersion As String = ""
            Dim strProductPoolNr As String = ""
            Dim strProductCount As String = ""
            Dim NrReservations As String = ""
            Dim Soft_Limit As String = ""
            Dim HostId As String = ""
            Dim Contract As String = ""
            Dim Customer As String = ""
            Dim Issuer As String = ""
            Dim Line_Item As String = ""
            ' Stays False in incremental mode until the stored resume line is met. After that,
            ' detail lines may be taken.
            Dim bTakeCompleteLog As Boolean
            ' Set when the header names an unsupported format or version. It stops the read loop
            ' and selects the Error-table result.
            Dim bErrorInFile As Boolean = False
            Dim dataRow As System.Data.DataRow
            ' dt_Detailed gets one row per accepted OUT, IN or DENY line, and dt_Reservations gets
            ' one per PRODUCT line. Both are working tables that feed the returned ones but are
            ' not themselves returned.
            Dim dt_Detailed, dt_Log, dt_Reservations As System.Data.DataTable
            Dim dt_Usage, dt_Denials As System.Data.DataTable
            Dim ds_Logs As System.Data.DataSet
            dt_Detailed = New System.Data.DataTable
            dt_Reservations = New System.Data.DataTable
            dt_Log = New System.Data.DataTable
            dt_Usage = New System.Data.DataTable
            dt_Denials = New System.Data.DataTable
            ds_Logs = New System.Data.DataSet
            ' Every column except DateAndTime is typed String, so counts and handles are stored
            ' and compared as text.
            dt_Detailed.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("State", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Why", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("PoolNr", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("User", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Host", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Isv_Def", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Cur_Use", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Cur_Resuse", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Handle", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Share_Handle", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Process_Id", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Project", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Original_Product", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Original_Version", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("Last_Attempt", Type.GetType("System.String")))
            dt_Detailed.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            dt_Reservations.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Name", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("PoolNr", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("NrReservations", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Soft_Limit", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("HostId", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Contract", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Customer", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Issuer", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("Line_Item", Type.GetType("System.String")))
            dt_Reservations.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            ' Gets one row per checkout, holding both out and in times, plus one row per check-in
            ' that has no earlier matching checkout.
            dt_Log.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("User", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("Host", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("Handle", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("Project", Type.GetType("System.String")))
            dt_Log.Columns.Add(New DataColumn("DateAndTimeOut", Type.GetType("System.DateTime")))
            dt_Log.Columns.Add(New DataColumn("DateAndTimeIn", Type.GetType("System.DateTime")))
            dt_Log.Columns.Add(New DataColumn("Licenses", Type.GetType("System.String")))

            ' Gets one usage row per IN or OUT, with the licence count in force at that moment
            ' taken from the reservations.
            dt_Usage.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dt_Usage.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dt_Usage.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dt_Usage.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dt_Usage.Columns.Add(New DataColumn("Cur_Use", Type.GetType("System.String")))
            dt_Usage.Columns.Add(New DataColumn("Cur_Resuse", Type.GetType("System.String")))
            dt_Usage.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            ' Gets one row per DENY line whose field 8 is not "0".
            dt_Denials.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dt_Denials.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dt_Denials.Columns.Add(New DataColumn("User", Type.GetType("System.String")))
            dt_Denials.Columns.Add(New DataColumn("Host", Type.GetType("System.String")))
            dt_Denials.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dt_Denials.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            sr.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            bFirstRow = True
            bTakeCompleteLog = True
            ' In a complete read, detail lines are taken from the start. Otherwise they wait for
            ' the resume line.
            If Not bRLMCompleteLog Then bTakeCompleteLog = False
            Do While sr.Peek() > -1
                rowCounter = rowCounter + 1
                strRow = sr.ReadLine
                LogCharCount = strRow.Length
                strLogLine = strRow
                If Not bTakeCompleteLog AndAlso Not bRLMCompleteLog AndAlso RLMLastRowID = rowCounter AndAlso strRLMLastRowString = strLogLine Then
                    bTakeCompleteLog = True
                End If

                ' Checks only the physical first line, and only when it is non-empty. An empty
                ' first line clears bFirstRow below without the check. The throw lands in the
                ' Catch and becomes an Error table.
                If LogCharCount > 0 AndAlso bFirstRow And Not strLogLine.Contains("RLM Report Log") Then
                    Throw New System.ApplicationException("The first row is expected to contain the text 'RLM Report Log'")
                End If


                bFirstRow = False
                bContinue = bTakeCompleteLog AndAlso (bRLMCompleteLog Or RLMLastRowID < rowCounter)
                If LogCharCount > 0 Then

                    chTabulator = strLogLine.Chars(1)


                    ' Turns tabs into spaces and collapses runs of spaces until no double space
                    ' remains after position 0. A line with "OUT  x" becomes "OUT x", so splitter
                    ' yields no empty fields from repeated blanks. A line without any double space
                    ' keeps its tabs, which splitter also treats as separators.
                    Do While strLogLine.LastIndexOf("  ") > 0
                        strLogLine = strLogLine.Replace(ChrW(9), " ")
                        strLogLine = strLogLine.Replace("  ", " ")
                    Loop

                    ' IndexOf(...) = 0 means the line starts with that word. The header, START,
                    ' REREAD and PRODUCT are tested first and are handled regardless of the resume
                    ' point, so server, year and reservations are always rebuilt from the whole
                    ' file.
                    If strLogLine.IndexOf("RLM") = 0 Then
                        ' Takes the text between "Format" and the first comma as the format
                        ' number. For "Format 2, version 9.4", the text is " 2", which trims to 2.
                        ' If no comma follows "Format", the length is negative and Substring
                        ' throws into the Catch.
                        intVersionFormat = CInt(strLogLine.Substring(strLogLine.IndexOf("Format") + 6, strLogLine.IndexOf(",") - strLogLine.IndexOf("Format") - 6).Trim())
                        ' Reads the four characters after the lowercase word "version" and parses
                        ' them with CDbl under the current culture. " 9.4" gives 9.4, and " 10.1"
                        ' gives "10." and so 10.
                        dblVersion = CDbl(strLogLine.Substring(strLogLine.IndexOf("version") + 7, 4).Trim())
                        ' Accepts only formats 0, 1 and 2 with a version of at least 2.0.
                        ' Otherwise reading stops at this line, and the Error-table branch after
                        ' the loop builds the result.
                        If (intVersionFormat = 0 OrElse intVersionFormat = 1 OrElse intVersionFormat = 2) AndAlso dblVersion >= 2.0 Then
                            'ok
                        Else
                            bErrorInFile = True
                            Exit Do
                        End If
                    ElseIf strLogLine.IndexOf("START") = 0 Then
                        ' Field 2 and field 3 are the date and time of the START, joined by a
                        ' space and parsed by CDate under the current culture.
                        strSplitRowStart = splitter(strLogLine)
                        ' This server name is written into every later reservation and detail row
                        ' until the next START.
                        strServer = strSplitRowStart(1).ToString
                        ' strYear is set here, so REREAD and detail lines take their year from
                        ' the last START line, advanced by YearOf at each year end. Detail dates
                        ' carry only month and day.
                        fileDateTime = CDate(strSplitRowStart(2).ToString & " " & strSplitRowStart(3).ToString)
                        strYear = fileDateTime.Year.ToString
                        ' The next month/day date is compared with this month, so a log started in
                        ' December rolls to the next year at the first January line.
                        intLastMonth = fileDateTime.Month
                    ElseIf strLogLine.IndexOf("REREAD") = 0 Then
                        ' Field 3 is the month/day and field 4 the time. The YearOf call also
                        ' moves strYear and intLastMonth forward, just as detail lines do.
                        strSplitRowReread = splitter(strLogLine)
                        ' Field 3, a "/", and the year of the last START (advanced at a year end),
                        ' followed by field 4 as the time.
                        fileDateTime = CDate(strSplitRowReread(3).ToString & "/" & YearOf(strSplitRowReread(3).ToString, strYear, intLastMonth) & " " & strSplitRowReread(4).ToString)
                    ElseIf strLogLine.IndexOf("PRODUCT") = 0 Then
                        ' Fields 1 to 8 must be present. A shorter PRODUCT line throws on the
                        ' array index, which ends the whole read in the Catch.
                        strSplitRowProduct = splitter(strLogLine)
                        strProductName = strSplitRowProduct(1).ToString
                        strProductVersion = strSplitRowProduct(2).ToString
                        strProductPoolNr = strSplitRowProduct(3).ToString
                        strProductCount = strSplitRowProduct(4).ToString
                        NrReservations = strSplitRowProduct(5).ToString
                        Soft_Limit = strSplitRowProduct(6).ToString
                        HostId = strSplitRowProduct(7).ToString
                        Contract = strSplitRowProduct(8).ToString
                        ' Fields 9 to 11 may be absent. Then the variable is set to "" rather
                        ' than keeping the previous product's value.
                        Try
                            Customer = strSplitRowProduct(9).ToString
                        Catch
                            Customer = ""
                        End Try
                        Try
                            Issuer = strSplitRowProduct(10).ToString
                        Catch
                            Issuer = ""
                        End Try
                        Try
                            Line_Item = strSplitRowProduct(11).ToString
                        Catch
                            Line_Item = ""
                        End Try
                        ' Each reservation row is stamped with the latest START or REREAD time.
                        ' The usage pass later picks the latest reservation at or before a detail
                        ' line's time.
                        dataRow = dt_Reservations.NewRow
                        dataRow.Item("Server") = strServer
                        dataRow.Item("Name") = strProductName
                        dataRow.Item("Version") = strProductVersion
                        dataRow.Item("PoolNr") = strProductPoolNr
                        dataRow.Item("Count") = strProductCount
                        dataRow.Item("NrReservations") = NrReservations
                        dataRow.Item("Soft_Limit") = Soft_Limit
                        dataRow.Item("HostId") = HostId
                        dataRow.Item("Contract") = Contract
                        dataRow.Item("Customer") = Customer
                        dataRow.Item("Issuer") = Issuer
                        dataRow.Item("Line_Item") = Line_Item
                        dataRow.Item("DateAndTime") = fileDateTime
                        dt_Reservations.Rows.Add(dataRow)
                    ElseIf bContinue Then
                        If strLogLine.IndexOf("OUT") = 0 OrElse strLogLine.IndexOf("IN") = 0 OrElse strLogLine.IndexOf("DENY") = 0 Then
                            ' Quoted fields stay whole, so the field numbers below count quoted
                            ' text with spaces as a single field.
                            strSplitRowDetailed = splitter(strLogLine)
                            ' Format 0 and 2 OUT lines carry pool number, usage and original
                            ' product/version. Format 1 lines have fewer fields, and the ones they
                            ' lack are set to Nothing, except those a format 1 IN takes from its OUT.
                            Select Case strSplitRowDetailed(0)
                                Case "OUT"
                                    Select Case intVersionFormat
                                        Case 0, 2
                                            strState = strSplitRowDetailed(0).ToString
                                            strWhy = Nothing
                                            strProduct = strSplitRowDetailed(1).ToString
                                            strVersion = strSplitRowDetailed(2).ToString
                                            strPoolNr = strSplitRowDetailed(3).ToString
                                            strUser = strSplitRowDetailed(4).ToString
                                            strHost = strSplitRowDetailed(5).ToString
                                            strIsv_Def = strSplitRowDetailed(6).ToString
                                            strCount = strSplitRowDetailed(7).ToString
                                            strCur_Use = strSplitRowDetailed(8).ToString
                                            strCur_Resuse = strSplitRowDetailed(9).ToString
                                            strHandle = strSplitRowDetailed(10).ToString
                                            strShare_Handle = strSplitRowDetailed(11).ToString
                                            strProcess_Id = strSplitRowDetailed(12).ToString
                                            strProject = strSplitRowDetailed(13).ToString
                                            strOriginal_Product = strSplitRowDetailed(14).ToString
                                            strOriginal_Version = strSplitRowDetailed(15).ToString
                                            strLast_Attempt = Nothing
                                            ' For formats 0 and 2, field 16 is "MM/DD" and field
                                            ' 17 the time. With strYear "2014" and last month 12,
                                            ' "01/02" and "08:30:00" make YearOf return "2015",
                                            ' giving "2015-01-02 08:30:00".
                                            logDateTime = Convert.ToDateTime(YearOf(strSplitRowDetailed(16).ToString, strYear, intLastMonth) & "-" & strSplitRowDetailed(16).ToString.Replace("/", "-") & " " & strSplitRowDetailed(17).ToString)
                                        Case 1
                                            strState = strSplitRowDetailed(0).ToString
                                            strWhy = Nothing
                                            strProduct = strSplitRowDetailed(1).ToString
                                            strVersion = strSplitRowDetailed(2).ToString
                                            strPoolNr = Nothing
                                            strUser = strSplitRowDetailed(3).ToString
                                            strHost = strSplitRowDetailed(4).ToString
                                            strIsv_Def = strSplitRowDetailed(5).ToString
                                            strCount = strSplitRowDetailed(6).ToString
                                            strCur_Use = Nothing
                                            strCur_Resuse = Nothing
                                            strHandle = strSplitRowDetailed(7).ToString
                                            strShare_Handle = strSplitRowDetailed(8).ToString
                                            strProcess_Id = Nothing
                                            strProject = Nothing
                                            strOriginal_Product = Nothing
                                            strOriginal_Version = Nothing
                                            strLast_Attempt = Nothing
                                            ' Format 1 OUT lines carry only a time in field 9. The
                                            ' date comes from the last START or REREAD and seconds
                                            ' are added, so "14:07" on that date gives 14:07:00.
                                            logDateTime = Convert.ToDateTime(fileDateTime.Date & " " & strSplitRowDetailed(9).ToString & ":00")
                                    End Select
                                Case "IN"
                                    Select Case intVersionFormat
                                        Case 0, 2
                                            strState = strSplitRowDetailed(0).ToString
                                            strWhy = strSplitRowDetailed(1).ToString
                                            strProduct = strSplitRowDetailed(2).ToString
                                            strVersion = strSplitRowDetailed(3).ToString
                                            strPoolNr = Nothing
                                            strUser = strSplitRowDetailed(4).ToString
                                            strHost = strSplitRowDetailed(5).ToString
                                            strIsv_Def = strSplitRowDetailed(6).ToString
                                            strCount = strSplitRowDetailed(7).ToString
                                            strCur_Use = strSplitRowDetailed(8).ToString
                                            strCur_Resuse = strSplitRowDetailed(9).ToString
                                            strHandle = strSplitRowDetailed(10).ToString
                                            strShare_Handle = Nothing
                                            strProcess_Id = Nothing
                                            strProject = Nothing
                                            strOriginal_Product = Nothing
                                            strOriginal_Version = Nothing
                                            strLast_Attempt = Nothing
                                            logDateTime = Convert.ToDateTime(YearOf(strSplitRowDetailed(11).ToString, strYear, intLastMonth) & "-" & strSplitRowDetailed(11).ToString.Replace("/", "-") & " " & strSplitRowDetailed(12).ToString)
                                        Case 1
                                            ' Format 1 IN lines carry no product, version, user or
                                            ' host. They are taken from the last OUT with the same
                                            ' handle, so the check-in pairs with its checkout.
                                            Dim drOut As System.Data.DataRow = dt_Detailed.Select("State='OUT' AND Handle='" & FilterText(strSplitRowDetailed(3)) & "'", "DateAndTime").LastOrDefault
                                            strState = strSplitRowDetailed(0).ToString
                                            strWhy = strSplitRowDetailed(1).ToString
                                            ' When no earlier OUT in this call has the handle, for
                                            ' example because its checkout lies before the resume
                                            ' point, product, version, user and host stay Nothing.
                                            strProduct = If(drOut Is Nothing, Nothing, drOut.Item("Product").ToString)
                                            strVersion = If(drOut Is Nothing, Nothing, drOut.Item("Version").ToString)
                                            strPoolNr = Nothing
                                            strUser = If(drOut Is Nothing, Nothing, drOut.Item("User").ToString)
                                            strHost = If(drOut Is Nothing, Nothing, drOut.Item("Host").ToString)
                                            strIsv_Def = Nothing
                                            strCount = strSplitRowDetailed(2).ToString
                                            strCur_Use = Nothing
                                            strCur_Resuse = Nothing
                                            strHandle = strSplitRowDetailed(3).ToString
                                            strShare_Handle = Nothing
                                            strProcess_Id = Nothing
                                            strProject = Nothing
                                            strOriginal_Product = Nothing
                                            strOriginal_Version = Nothing
                                            strLast_Attempt = Nothing
                                            ' Field 4 is the time. As with format 1 OUT lines, the
                                            ' date is that of the last START or REREAD.
                                            logDateTime = Convert.ToDateTime(fileDateTime.Date & " " & strSplitRowDetailed(4).ToString & ":00")
                                    End Select
                                Case "DENY"
                                    ' A DENY enters the Denials and Detailed tables only when
                                    ' field 8, kept as Last_Attempt, is not "0".
                                    If strSplitRowDetailed(8).ToString <> "0" Then
                                        Select Case intVersionFormat
                                            Case 0, 1, 2
                                                strState = strSplitRowDetailed(0).ToString
                                                strWhy = strSplitRowDetailed(7).ToString
                                                strProduct = strSplitRowDetailed(1).ToString
                                                strVersion = strSplitRowDetailed(2).ToString
                                                strPoolNr = Nothing
                                                strUser = strSplitRowDetailed(3).ToString
                                                strHost = strSplitRowDetailed(4).ToString
                                                strIsv_Def = strSplitRowDetailed(5).ToString
                                                strCount = strSplitRowDetailed(6).ToString
                                                strCur_Use = Nothing
                                                strCur_Resuse = Nothing
                                                strHandle = Nothing
                                                strShare_Handle = Nothing
                                                strProcess_Id = Nothing
                                                strProject = Nothing
                                                strOriginal_Product = Nothing
                                                strOriginal_Version = Nothing
                                                strLast_Attempt = strSplitRowDetailed(8).ToString
                                                ' Field 9 is "MM/DD" and field 10 the time. Going
                                                ' through YearOf here also advances the year for
                                                ' later lines.
                                                logDateTime = Convert.ToDateTime(YearOf(strSplitRowDetailed(9).ToString, strYear, intLastMonth) & "-" & strSplitRowDetailed(9).ToString.Replace("/", "-") & " " & strSplitRowDetailed(10).ToString)
                                        End Select

                                        'Fill Denials table
                                        dataRow = dt_Denials.NewRow
                                        ' Denials get their own row here, and control then falls
                                        ' through to add the same DENY to the Detailed table as
                                        ' well.
                                        dataRow.Item("Product") = strProduct
                                        dataRow.Item("Version") = strVersion
                                        dataRow.Item("User") = strUser
                                        dataRow.Item("Host") = strHost
                                        dataRow.Item("Count") = strCount
                                        dataRow.Item("DateAndTime") = logDateTime
                                        dt_Denials.Rows.Add(dataRow)
                                    Else
                                        ' A DENY with Last_Attempt "0" adds no row to either
                                        ' table.
                                        Continue Do
                                    End If
                                Case Else
                                    ' A line merely prefixed OUT, IN or DENY, such as INUSE, adds
                                    ' no row.
                                    Continue Do
                            End Select
                            'Fill Detailed table
                            dataRow = dt_Detailed.NewRow
                            ' Every branch above assigns all detail variables and logDateTime, so
                            ' no value carries over from the previous line into this row.
                            dataRow.Item("Server") = strServer
                            dataRow.Item("State") = strState
                            dataRow.Item("Why") = strWhy
                            dataRow.Item("Product") = strProduct
                            dataRow.Item("Version") = strVersion
                            dataRow.Item("PoolNr") = strPoolNr
                            dataRow.Item("User") = strUser
                            dataRow.Item("Host") = strHost
                            dataRow.Item("Isv_Def") = strIsv_Def
                            dataRow.Item("Count") = strCount
                            dataRow.Item("Cur_Use") = strCur_Use
                            dataRow.Item("Cur_Resuse") = strCur_Resuse
                            dataRow.Item("Handle") = strHandle
                            dataRow.Item("Share_Handle") = strShare_Handle
                            dataRow.Item("Process_Id") = strProcess_Id
                            dataRow.Item("Project") = strProject
                            dataRow.Item("Original_Product") = strOriginal_Product
                            dataRow.Item("Original_Version") = strOriginal_Version
                            dataRow.Item("Last_Attempt") = strLast_Attempt
                            dataRow.Item("DateAndTime") = logDateTime
                            dt_Detailed.Rows.Add(dataRow)
                        End If
                    End If
                End If
            Loop

            ' The file is closed before the tables are joined, since the rest works only on the
            ' in-memory tables.
            If Not bErrorInFile Then
                sr.Close()
                ufsFile.Close()

                ' Reached when an incremental call never found its stored line. RLMLastRowID 0
                ' matches no line, since counting starts at 1, and a fixed text replaces the
                ' stored string.
                If Not bRLMCompleteLog And Not bTakeCompleteLog Then
                    RLMLastRowID = 0
                    strRLMLastRowString = "FENROTOR World Re-read this log"
                Else
                    ' Stores the number and text of the last line read, so the next incremental
                    ' call picks up after it.
                    RLMLastRowID = rowCounter
                    strRLMLastRowString = strRow
                End If
                ' Counts only the working tables. An incremental call with no new detail lines
                ' still has reservations from PRODUCT lines and does not take this branch. The
                ' throw is turned into an Error table by the Catch.
                If dt_Detailed.Rows.Count = 0 AndAlso dt_Reservations.Rows.Count = 0 Then
                    'No data, end with an error message 
                    Throw New System.ApplicationException("The 'RLM Report Log' is empty")
                Else
                    'Log
                    Dim rows() As System.Data.DataRow
                    ' DENY rows are skipped here, so usage records come only from checkouts and
                    ' check-ins.
                    For Each drDetailed As System.Data.DataRow In dt_Detailed.Rows
                        If drDetailed.Item("State") = "IN" Or drDetailed.Item("State") = "OUT" Then
                            Dim dr As System.Data.DataRow = dt_Usage.NewRow
                            dr.Item("Server") = strServer
                            ' Prefers the original product and version when a checkout recorded
                            ' them. Only format 0 and 2 OUT lines fill these, so IN rows always
                            ' fall back to their own product.
                            If IsDBNull(drDetailed.Item("Original_Product")) OrElse drDetailed.Item("Original_Product") = "" Then
                                dr.Item("Product") = drDetailed.Item("Product")
                            Else
                                dr.Item("Product") = drDetailed.Item("Original_Product")
                            End If
                            If IsDBNull(drDetailed.Item("Original_Version")) OrElse drDetailed.Item("Original_Version") = "" Then
                                dr.Item("Version") = drDetailed.Item("Version")
                            Else
                                dr.Item("Version") = drDetailed.Item("Original_Version")
                            End If
                            ' Finds reservations for the same product name that were in force at
                            ' the row's time, sorted oldest first. The last one gives the count.
                            ' With PRODUCT counts of 5 at 08:00 and 10 at 12:00, an OUT at 10:00
                            ' gets "5".
                            rows = dt_Reservations.Select("Name='" & FilterText(dr.Item("Product")) & "' AND DateAndTime<='" & drDetailed.Item("DateAndTime") & "'", "DateAndTime")
                            If rows.Length > 0 Then
                                ' With no reservation for the product at or before that time,
                                ' Count is stored as an empty string rather than DBNull.
                                dr.Item("Count") = rows(rows.Length - 1).Item("Count")
                            Else
                                dr.Item("Count") = ""
                            End If
                            dr.Item("Cur_Use") = drDetailed.Item("Cur_Use")
                            dr.Item("Cur_Resuse") = drDetailed.Item("Cur_Resuse")
                            dr.Item("DateAndTime") = drDetailed.Item("DateAndTime")
                            dt_Usage.Rows.Add(dr)
                        End If
                    Next
                    ' Builds the Log table from the completed Detailed table, so each check-in can
                    ' be looked up whatever its position in the file.
                    For Each drDetailed As System.Data.DataRow In dt_Detailed.Rows
                        If drDetailed.Item("State") = "IN" Or drDetailed.Item("State") = "OUT" Then
                            ' Looks for checkouts with the same product, version, user, host and
                            ' handle at or before this row. FilterText turns DBNull values into
                            ' "", so such fields match only empty strings.
                            rows = dt_Detailed.Select("State='OUT' AND Product='" & FilterText(drDetailed.Item("Product")) & "' AND Version='" & FilterText(drDetailed.Item("Version")) & "' AND User='" & FilterText(drDetailed.Item("User")) & "' AND Host='" & FilterText(drDetailed.Item("Host")) & "' AND Handle='" & FilterText(drDetailed.Item("Handle")) & "' AND DateAndTime<='" & drDetailed.Item("DateAndTime") & "'", "DateAndTime")
                            ' Every OUT gives a Log row. An IN gives one only when no matching OUT
                            ' precedes it. For example, OUT 09:00 with IN 11:00 gives one row, out
                            ' 09:00 and in 11:00, while a lone IN at 07:00 gives a row with only
                            ' an in time.
                            If (drDetailed.Item("State") = "IN" And rows.Length = 0) Or drDetailed.Item("State") = "OUT" Then
                                Dim drLog As System.Data.DataRow = dt_Log.NewRow
                                drLog.Item("Server") = drDetailed.Item("Server")
                                If IsDBNull(drDetailed.Item("Original_Product")) OrElse drDetailed.Item("Original_Product") = "" Then
                                    drLog.Item("Product") = drDetailed.Item("Product")
                                Else
                                    drLog.Item("Product") = drDetailed.Item("Original_Product")
                                End If
                                If IsDBNull(drDetailed.Item("Original_Version")) OrElse drDetailed.Item("Original_Version") = "" Then
                                    drLog.Item("Version") = drDetailed.Item("Version")
                                Else
                                    drLog.Item("Version") = drDetailed.Item("Original_Version")
                                End If
                                drLog.Item("User") = drDetailed.Item("User")
                                drLog.Item("Host") = drDetailed.Item("Host")
                                drLog.Item("Handle") = drDetailed.Item("Handle")
                                drLog.Item("Project") = drDetailed.Item("Project")
                                ' Orphan check-ins get no out time, so DateAndTimeOut stays DBNull
                                ' for them.
                                If drDetailed.Item("State") = "OUT" Then drLog.Item("DateAndTimeOut") = drDetailed.Item("DateAndTime")
                                If drDetailed.Item("State") = "OUT" Then
                                    ' The check-in time is the earliest matching IN at or after
                                    ' the checkout. IN rows carry the checked-out product and
                                    ' version, not the original ones. With no such IN,
                                    ' DateAndTimeIn stays DBNull.
                                    rows = dt_Detailed.Select("State='IN' AND Product='" & FilterText(drDetailed.Item("Product")) & "' AND Version='" & FilterText(drDetailed.Item("Version")) & "' AND User='" & FilterText(drLog.Item("User")) & "' AND Host='" & FilterText(drLog.Item("Host")) & "' AND Handle='" & FilterText(drLog.Item("Handle")) & "' AND DateAndTime>='" & drDetailed.Item("DateAndTime") & "'", "DateAndTime")
                                    If rows.Length > 0 Then drLog.Item("DateAndTimeIn") = rows(0).Item("DateAndTime")
                                ElseIf drDetailed.Item("State") = "IN" Then
                                    ' An orphan check-in records its own time as the in time.
                                    drLog.Item("DateAndTimeIn") = drDetailed.Item("DateAndTime")
                                End If
                                ' Licenses copies the line's own count field, not the reservation
                                ' count used in the usage table.
                                drLog.Item("Licenses") = drDetailed.Item("Count")
                                dt_Log.Rows.Add(drLog)
                            End If

                        End If
                    Next
                    ' Only these three tables are returned. dt_Detailed and dt_Reservations stay
                    ' internal.
                    ds_Logs.Tables.Add(dt_Log)
                    ds_Logs.Tables.Add(dt_Usage)
                    ds_Logs.Tables.Add(dt_Denials)
                    ' Renames by position, so the check-in/out records are returned as "Detailed",
                    ' the usage records as "Log" and the denials as "Denials". Callers look tables
                    ' up by these names.
                    ds_Logs.Tables(0).TableName = "Detailed"
                    ds_Logs.Tables(1).TableName = "Log"
                    ds_Logs.Tables(2).TableName = "Denials"
                End If
            End If
            ' Here ds_Logs holds no tables yet. It gets a single Error table with one row naming
            ' the format and version read from the header.
            If bErrorInFile Then
                sr.Close()
                ufsFile.Close()
                Dim dtError As System.Data.DataTable
                ' Tables.Add with a name creates and returns the new table. The column added next
                ' defaults to type String.
                dtError = ds_Logs.Tables.Add("Error")
                dtError.Columns.Add("ErrorText")
                Dim drError As System.Data.DataRow
                drError = dtError.NewRow()
                drError("ErrorText") = "File is not in correct Format or Version," & ControlChars.Cr & ControlChars.Lf & "Details are here : " & ControlChars.Cr & ControlChars.Lf & "Format : " & intVersionFormat.ToString & ", " & ControlChars.Cr & ControlChars.Lf & "Version : " & dblVersion.ToString & " ."
                dtError.Rows.Add(drError)
            End If

            ' Assigning to the function name sets the return value. It is either the three data
            ' tables or the format-error table.
            ReadLog = ds_Logs
        Catch ex As Exception
            ' Any exception during parsing or joining ends up here, including the two thrown
            ' above, a field index past the end of a line, and an unparsable date or number. A new
            ' DataSet holding just one Error row is returned.
            Dim ds_Error As New System.Data.DataSet
            Dim dt_Error As System.Data.DataTable = ds_Error.Tables.Add("Error")
            dt_Error.Columns.Add("ErrorText")
            Dim itemRow As System.Data.DataRow = dt_Error.NewRow
            ' The row holds the exception itself in the ErrorText column, not a chosen message.
            itemRow.Item("ErrorText") = ex
            dt_Error.Rows.Add(itemRow)
            ' The file is closed on this path too. In the empty-log case it was already closed
            ' above, before the throw.
            sr.Close()
            ufsFile.Close()
            ReadLog = ds_Error
        End Try

    End Function
    ''' <summary>
    ''' Splits a line into fields on spaces and tabs, keeping quoted text as one field and dropping
    ''' the quote characters. For example, OUT prod "a b" x gives OUT, prod, a b and x, and a pair
    ''' of quotes with nothing inside gives an empty field.
    ''' </summary>
    Private Function splitter(ByVal StringToSplit As String) As String()
        Dim bQuotes As Boolean = False
        Dim chChar As Char
        Dim strSplitted As String = ""

        For i As Integer = 0 To StringToSplit.Length - 1
            chChar = StringToSplit.Chars(i)
            ' Each double quote toggles whether the walk is inside quoted text. The quote itself
            ' is never copied.
            If chChar = """" And bQuotes = False Then
                bQuotes = True
            ElseIf chChar = """" And bQuotes = True Then
                bQuotes = False
            ElseIf bQuotes = False And chChar = " " Then
                ' An unquoted space is turned into a tab so the final Split can use a single
                ' separator. Spaces inside quotes are copied unchanged.
                chChar = ChrW(9)
            End If
            If chChar <> """" Then strSplitted += chChar
        Next
        ' Tabs that were already in the line split fields too, whether they came from the file or
        ' from a space converted above.
        Return strSplitted.Split(ChrW(9))
    End Function
    ''' <summary>
    ''' Returns the year for a "MM/DD" date of a line. The lines are in time order, so a month
    ''' below the last one seen means a new year has begun since, and strYear is advanced first.
    ''' Example: after START 12/31/2014, "01/01" gives 2015.
    ''' </summary>
    Private Function YearOf(ByVal strMonthDay As String, ByRef strYear As String, ByRef intLastMonth As Integer) As String
        ' The month is the text before the first "/". "01/02" gives 1. A non-numeric month throws,
        ' and so does an empty strYear on the next line, which happens when no START line came
        ' first.
        Dim intMonth As Integer = CInt(strMonthDay.Split("/"c)(0))
        ' Only a month lower than the last one moves to the next year, by one. A repeated month
        ' keeps the year.
        If intMonth < intLastMonth Then strYear = (CInt(strYear) + 1).ToString
        ' Stored on every call, so each date is compared with the month of the line just before
        ' it.
        intLastMonth = intMonth
        Return strYear
    End Function
    ''' <summary>
    ''' Quotes a value for a DataTable.Select string literal by doubling single quotes, so O'Neil
    ''' becomes O''Neil. Nothing and DBNull become an empty string.
    ''' </summary>
    Private Function FilterText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString.Replace("'", "''")
    End Function
End Class
