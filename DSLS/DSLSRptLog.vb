' Parses a DSLS report log into a DataSet of checkout sessions and license denials. The file is
' read line by line. A row number and line text passed by reference let a later call resume after
' the lines an earlier call already took. Each line carrying a grant, detach, timeout-detach or
' no-license phrase is split by splitter and becomes one detail row, and denials also get their
' own row. A second pass pairs each OUT row with the earliest later IN row for the same product,
' user and host to build session rows. Any exception, including an empty result, returns a DataSet
' holding only an Error table.
Option Explicit On

Imports System.IO

''' <summary>
''' Keeps no fields, so every call starts fresh, and the only state carried between calls is the row
''' number and text the caller passes back in.
''' </summary>
Public Class DSLSRptLog
    ''' <summary>
    ''' Returns Sessions, current-use and denial tables, or an Error-only DataSet. With
    ''' bDSLSCompleteLog False, lines are taken only after line DSLSLastRowID, and only if that line
    ''' still reads exactly strDSLSLastRowString. Both ByRef values are rewritten on return.
    ''' bOnlyDenials limits actions to DENY.
    ''' </summary>
    Public Function DataSet_Import_SuppLog(ByVal strFullpath As String, ByVal bDSLSCompleteLog As Boolean, ByRef DSLSLastRowID As Long, ByRef strDSLSLastRowString As String, Optional ByVal bOnlyDenials As Boolean = False) As DataSet

        ' FileShare.ReadWrite lets the log be read while another process still holds it open for
        ' writing.
        Dim fstream As New FileStream(strFullpath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim tstream As New StreamReader(fstream)
        Dim sline As String
        Dim iLineLength As Integer = 0
        Dim cKat As Char

        ' Holds the split fields of the current line; the code reads index 0 as the date, 1 as the
        ' time, 3 as the server and 4 as the product.
        Dim arrResult As Array
        Dim iPosStart As Integer
        Dim iPosOut As Integer
        Dim iPosIn As Integer
        Dim iCounter As Integer = 0
        Dim lDSLSFormat As Long = 0
        Dim dDSLSVersion As Double = 0

        Dim sAction As String
        Dim sDSLSState As String = ""
        Dim sProduct As String = ""
        Dim sDSLSServer As String = ""
        Dim sDSLSUser As String = ""
        Dim sDSLSHost As String = ""


        Dim sDSLSReason As String = ""
        Dim dtDSLSDateAndTime As Date
        Dim sDSLSLicenses As String = ""
        Dim bSwitch As Boolean
        Dim bAppend As Boolean
        Dim bError As Boolean = False

        ' DataSet to be filled. This contains several tables.
        Dim dsDSLS As New DataSet
        Dim dtDSLSDetailed As New DataTable
        Dim dtDSLSDeniedLog As New DataTable
        Dim dtDSLSJTB As New DataTable
        Dim dtDSLSCurrentUsePerUser As New DataTable
        Dim dtDSLSDenials As New DataTable

        Try

            ' Parsing the DSLS Report Log file.
            ' First declare the need DataTables and their Columns.  

            dtDSLSDetailed.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("State", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Why", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("PoolNr", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("User", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Host", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Isv_Def", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Cur_Use", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Cur_Resuse", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Handle", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Share_Handle", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Process_Id", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Project", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Original_Product", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Original_Version", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("Last_Attempt", Type.GetType("System.String")))
            dtDSLSDetailed.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))


            dtDSLSDeniedLog.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Name", Type.GetType("System.String")))  ' = Key
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("PoolNr", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("NrReservations", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Soft_Limit", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("HostId", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Contract", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Customer", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Issuer", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("Line_Item", Type.GetType("System.String")))
            dtDSLSDeniedLog.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            dtDSLSJTB.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("User", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("Host", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("Handle", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("Project", Type.GetType("System.String")))
            dtDSLSJTB.Columns.Add(New DataColumn("DateAndTimeOut", Type.GetType("System.DateTime")))
            dtDSLSJTB.Columns.Add(New DataColumn("DateAndTimeIn", Type.GetType("System.DateTime")))
            dtDSLSJTB.Columns.Add(New DataColumn("Licenses", Type.GetType("System.String")))

            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("Server", Type.GetType("System.String")))
            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("Cur_Use", Type.GetType("System.String")))
            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("Cur_Resuse", Type.GetType("System.String")))
            dtDSLSCurrentUsePerUser.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            dtDSLSDenials.Columns.Add(New DataColumn("Product", Type.GetType("System.String")))
            dtDSLSDenials.Columns.Add(New DataColumn("Version", Type.GetType("System.String")))
            dtDSLSDenials.Columns.Add(New DataColumn("User", Type.GetType("System.String")))
            dtDSLSDenials.Columns.Add(New DataColumn("Host", Type.GetType("System.String")))
            dtDSLSDenials.Columns.Add(New DataColumn("Count", Type.GetType("System.String")))
            dtDSLSDenials.Columns.Add(New DataColumn("DateAndTime", Type.GetType("System.DateTime")))

            ' Set stream to start of file
            tstream.BaseStream.Seek(0, SeekOrigin.Begin)


            ' bAppend is the resume gate: a complete read opens it at once, while a resume keeps
            ' it shut until the saved line is found again.
            bAppend = True
            sAction = ""
            If Not bDSLSCompleteLog Then
                bAppend = False
            End If

            ' Looping through the DSLS Report Log content  and placing it into de datatables.
            Do While tstream.Peek() > -1

                ' iCounter is the 1-based line number and counts empty lines too, so it lines up
                ' with the DSLSLastRowID saved by the previous call.
                iCounter = iCounter + 1
                sline = tstream.ReadLine
                iLineLength = sline.Length

                If Not bAppend Then
                    If Not bDSLSCompleteLog Then

                        If DSLSLastRowID = iCounter Then
                            If strDSLSLastRowString = sline Then
                                bAppend = True
                            End If
                        End If
                    End If
                End If

                bSwitch = (bAppend And (bDSLSCompleteLog Or DSLSLastRowID < iCounter))

                ' Empty lines are skipped but were already counted above, so line numbers stay
                ' true to the file.
                If iLineLength > 0 Then

                    ' Determine the data type of the line.

                    ' First Get the Format character to determine the line type and the DSLS version of
                    ' the line.

                    ' Column 0 ist always 5, because DSLS may split a line into 2 lines.
                    ' Therefore no information is to be derived from Column 0.

                    cKat = sline.Chars(1)

                    ' now depending on the Catagory of the Row we will handle it differently

                    If bSwitch Then

                        ' First - singly.
                        If sline.IndexOf("detached from client") > 0 _
                            Or sline.IndexOf("detached by timeout from client") > 0 _
                            Or sline.IndexOf("granted to client") > 0 _
                            Or sline.IndexOf("no more available license") > 0 Then

                            ' Only a timeout sets a reason, and only a line that passes its
                            ' checks below sets a state, so clear both for every matched line.
                            sDSLSReason = ""
                            ' sAction must be cleared here because, with bOnlyDenials, a grant or
                            ' detach line sets no action and would otherwise reuse the previous
                            ' line's action.
                            sAction = ""
                            sDSLSState = ""

                            If Not bOnlyDenials Then
                                ' IndexOf > 0 ignores a phrase at position 0; "detached by timeout
                                ' from client" does not contain "detached from client", so the two
                                ' detach cases never both fire.
                                If sline.IndexOf("detached from client") > 0 Then sAction = "IN"
                                If sline.IndexOf("detached by timeout from client") > 0 Then sAction = "IN" : sDSLSReason = "TIMEOUT"
                                If sline.IndexOf("granted to client") > 0 Then sAction = "OUT"
                            End If

                            ' Checked last and outside the bOnlyDenials test, so DENY wins over
                            ' any other phrase on the same line and is the only action a
                            ' denials-only read can produce.
                            If sline.IndexOf("no more available license") > 0 Then
                                sAction = "DENY"
                            End If

                            ' Fields must be separated by single spaces for indexes 3 and 4 to
                            ' hold; a doubled space adds an empty field and shifts them.
                            arrResult = splitter(sline)


                            'Version : 9.0
                            'Format : 3
                            'CATEGORY DSLS C0     Server       State                          Reason      Product                       Version     PoolNr   User           Host           Isv Def    Count  Cur-Use  Cur-Resuse  Handle               Share-Handle         Proc_Id    Project                   Original Product Original ersion        



                            ' Switch on action type.
                            Select Case sAction

                                Case "OUT"

                                    ' The host is the text between the first and second "|";
                                    ' iPosOut is measured from just after the first bar, so it is
                                    ' exactly the host length.
                                    iPosStart = sline.IndexOf("|")
                                    iPosOut = sline.Substring(iPosStart + 1).IndexOf("|")
                                    ' Requiring iPosOut > 0 rejects an empty host such as "||",
                                    ' which leaves State empty for this line.
                                    If iPosStart > 0 And iPosOut > 0 Then

                                        sDSLSHost = sline.Substring(iPosStart + 1, iPosOut)

                                        ' The user starts one character after "to client"
                                        ' (skipping the space) and runs to the next space.
                                        ' Example: "to client u1 x" gives remainder "u1 x",
                                        ' IndexOf(" ") = 2, user "u1". With no space after the
                                        ' user, Substring throws and the whole call falls to the
                                        ' Catch.
                                        iPosIn = sline.IndexOf("to client")
                                        iPosOut = sline.Substring(iPosIn + 1 + "to client".Length()).IndexOf(" ")

                                        sDSLSUser = sline.Substring(iPosIn + 1 + "to client".Length(), iPosOut)
                                        sDSLSState = sAction
                                        sProduct = arrResult(4).ToString
                                        sDSLSServer = arrResult(3).ToString
                                        sDSLSLicenses = "1"
                                        ' The time field's characters 0–7 give the clock time and
                                        ' 9–11 the milliseconds, rejoined with ".";
                                        ' Convert.ToDateTime reads the result in the current
                                        ' culture.
                                        dtDSLSDateAndTime = Convert.ToDateTime(arrResult(0).ToString.Replace("/", "-") & " " & _
                                                                  arrResult(1).ToString.Substring(0, 8) & "." & _
                                                                  arrResult(1).ToString.Substring(9, 3))
                                    End If

                                ' Same extraction as OUT but anchored on "from client", which also
                                ' appears in timeout lines, so both detach kinds parse alike.
                                Case "IN"

                                    iPosStart = sline.IndexOf("|")
                                    iPosOut = sline.Substring(iPosStart + 1).IndexOf("|")
                                    If iPosStart > 0 And iPosOut > 0 Then

                                        sDSLSHost = sline.Substring(iPosStart + 1, iPosOut)

                                        iPosIn = sline.IndexOf("from client")
                                        iPosOut = sline.Substring(iPosIn + 1 + "from client".Length()).IndexOf(" ")

                                        sDSLSUser = sline.Substring(iPosIn + 1 + "from client".Length(), iPosOut)
                                        sDSLSState = sAction
                                        sProduct = arrResult(4).ToString
                                        sDSLSServer = arrResult(3).ToString
                                        sDSLSLicenses = "1"
                                        dtDSLSDateAndTime = Convert.ToDateTime(arrResult(0).ToString.Replace("/", "-") & " " & _
                                                                  arrResult(1).ToString.Substring(0, 8) & "." & _
                                                                  arrResult(1).ToString.Substring(9, 3))
                                    End If

                                Case "DENY"

                                    ' The product lies between "LICENSESERV " (12 characters) and
                                    ' "not granted". Example: remainder "ABC not granted" gives
                                    ' iPosOut 4, and length iPosOut - 1 = 3 drops the space,
                                    ' giving "ABC".
                                    iPosStart = sline.IndexOf("LICENSESERV ")
                                    iPosOut = sline.Substring(iPosStart + 12).IndexOf("not granted")
                                    If iPosStart > 0 And iPosOut > 0 Then

                                        sProduct = sline.Substring(iPosStart + 12, iPosOut - 1)

                                        ' Unlike the OUT and IN cases, the host here has no
                                        ' empty-host check.
                                        iPosStart = sline.IndexOf("|")
                                        iPosOut = sline.Substring(iPosStart + 1).IndexOf("|")
                                        sDSLSHost = sline.Substring(iPosStart + 1, iPosOut)

                                        iPosIn = sline.IndexOf("from client")
                                        iPosOut = sline.Substring(iPosIn + 1 + "from client".Length()).IndexOf(" ")


                                        sDSLSUser = sline.Substring(iPosIn + 1 + "from client".Length(), iPosOut)
                                        ' Denial lines take their product from the message text
                                        ' rather than from the split fields, and record no server.
                                        sDSLSServer = ""
                                        sDSLSState = sAction

                                        sDSLSLicenses = "1"

                                        dtDSLSDateAndTime = Convert.ToDateTime(arrResult(0).ToString.Replace("/", "-") & " " & _
                                                                  arrResult(1).ToString.Substring(0, 8) & "." & _
                                                                  arrResult(1).ToString.Substring(9, 3))

                                        ' A denial row gets only product, user, host, count and
                                        ' time; Version stays null.
                                        Dim drDeniedUsers As DataRow
                                        drDeniedUsers = dtDSLSDenials.NewRow
                                        drDeniedUsers.Item("Product") = sProduct
                                        drDeniedUsers.Item("User") = sDSLSUser
                                        drDeniedUsers.Item("Host") = sDSLSHost
                                        drDeniedUsers.Item("Count") = sDSLSLicenses
                                        drDeniedUsers.Item("DateAndTime") = dtDSLSDateAndTime
                                        dtDSLSDenials.Rows.Add(drDeniedUsers)
                                    End If

                            End Select

                            ' Every matched line goes into the detailed table, whatever its
                            ' action; one that failed its checks has an empty State, so the
                            ' pairing pass below, which reads only this table, skips it.
                            Dim drDetailedRow As DataRow = dtDSLSDetailed.NewRow

                            ' Server, Product, User, Host, Count and the time are not reset per
                            ' line, so a row whose checks failed repeats the values of the last
                            ' line that passed.
                            drDetailedRow.Item("Server") = sDSLSServer
                            drDetailedRow.Item("State") = sDSLSState
                            drDetailedRow.Item("Why") = sDSLSReason
                            drDetailedRow.Item("Product") = sProduct
                            drDetailedRow.Item("User") = sDSLSUser
                            drDetailedRow.Item("Host") = sDSLSHost
                            drDetailedRow.Item("Count") = sDSLSLicenses
                            drDetailedRow.Item("DateAndTime") = dtDSLSDateAndTime
                            dtDSLSDetailed.Rows.Add(drDetailedRow)


                        End If

                    End If

                End If
            Loop
            ' The streams are closed before the resume values are written, whatever the outcome of
            ' parsing.
            tstream.Close()
            fstream.Close()

            ' A resume that never found its saved line gets ID 0. Since line numbers start at 1, a
            ' later resume call with these values takes no lines, and only a complete read takes
            ' lines again.
            If bDSLSCompleteLog = False And bAppend = False Then
                DSLSLastRowID = 0
                strDSLSLastRowString = "FENROTOR World Re-read this log"
            Else
                ' The total line count and the last line read, even an empty one, become the
                ' resume point for the next call.
                DSLSLastRowID = iCounter
                strDSLSLastRowString = sline
            End If

            ' Thrown into the Catch below, so an empty result reaches the caller as an Error
            ' table, not as an exception.
            If dtDSLSDetailed.Rows.Count = 0 And dtDSLSDeniedLog.Rows.Count = 0 Then Throw New System.ApplicationException("The 'DSLS Report Log' is empty")

            If Not bOnlyDenials Then
                For Each drDetailed As DataRow In dtDSLSDetailed.Rows
                    If (drDetailed.Item("State") = "IN") Or _
                        (drDetailed.Item("State") = "OUT") Then

                        ' Find OUT rows for the same product, user and host at or before this row,
                        ' sorted by time ascending. Quotes in the values are doubled, and the time
                        ' is written as a #date# literal, which Select reads without regard to the
                        ' culture.
                        Dim drMatchingRows() As DataRow = dtDSLSDetailed.Select("State='OUT' AND Product='" & drDetailed("Product").ToString.Replace("'", "''") & "' AND User='" & drDetailed("User").ToString.Replace("'", "''") & "' AND Host='" & drDetailed("Host").ToString.Replace("'", "''") & "' AND DateAndTime<=#" & CDate(drDetailed("DateAndTime")).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "#", "DateAndTime")
                        ' Every OUT starts a session. An IN starts one only when no OUT for the
                        ' same product, user and host lies at or before it, such as an IN whose
                        ' checkout came before the part of the log that was read.
                        If (drDetailed.Item("State") = "IN" And drMatchingRows.Length = 0) Or _
                            (drDetailed.Item("State") = "OUT") Then

                            Dim drFENROTOR As DataRow = dtDSLSJTB.NewRow
                            drFENROTOR.Item("Server") = drDetailed.Item("Server")
                            drFENROTOR.Item("Product") = drDetailed.Item("Product")
                            drFENROTOR.Item("User") = drDetailed.Item("User")
                            drFENROTOR.Item("Host") = drDetailed.Item("Host")
                            drFENROTOR.Item("Handle") = 0

                            ' For an OUT the session's end is looked up separately; the start time
                            ' is the OUT row's own time.
                            If (drDetailed.Item("State") = "OUT") Then drFENROTOR.Item("DateAndTimeOut") = drDetailed.Item("DateAndTime")
                            If (drDetailed.Item("State") = "OUT") Then
                                ' Sorted by DateAndTime ascending, so row 0 is the earliest IN at
                                ' or after the OUT. An IN is not used up, so two OUTs before the
                                ' same IN both end at its time, and with no later IN,
                                ' DateAndTimeIn stays null.
                                drMatchingRows = dtDSLSDetailed.Select("State='IN' AND Product='" & drFENROTOR("Product").ToString.Replace("'", "''") & "' AND User='" & drFENROTOR("User").ToString.Replace("'", "''") & "' AND Host='" & drFENROTOR("Host").ToString.Replace("'", "''") & "' AND DateAndTime>=#" & CDate(drDetailed("DateAndTime")).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "#", "DateAndTime")
                                If drMatchingRows.Length > 0 Then
                                    drFENROTOR.Item("DateAndTimeIn") = drMatchingRows(0).Item("DateAndTime")
                                End If
                            ElseIf drDetailed.Item("State") = "IN" Then
                                ' An IN-only session has an end time but a null DateAndTimeOut.
                                drFENROTOR.Item("DateAndTimeIn") = drDetailed.Item("DateAndTime")
                            End If
                            ' Count is always "1" for parsed lines, so each session counts one
                            ' license.
                            drFENROTOR.Item("Licenses") = drDetailed.Item("Count")

                            dtDSLSJTB.Rows.Add(drFENROTOR)
                        End If
                    End If
                Next
            End If

            ' The detail table is not returned; only sessions, current use and denials go into the
            ' result.
            dsDSLS.Tables.Add(dtDSLSJTB)

            dsDSLS.Tables.Add(dtDSLSCurrentUsePerUser)
            dsDSLS.Tables.Add(dtDSLSDenials)

            ' Renamed by position after adding, so the session table is named "Detailed", the
            ' current-use table "Log" and the denials table "Denials"; reordering the Add calls
            ' changes which table gets which name.
            dsDSLS.Tables(0).TableName = "Detailed"
            dsDSLS.Tables(1).TableName = "Log"
            dsDSLS.Tables(2).TableName = "Denials"

            If bError Then
                tstream.Close()
                fstream.Close()

                Dim dtErrorTable As DataTable = dsDSLS.Tables.Add("Error")
                dtErrorTable.Columns.Add("ErrorText")
                Dim drErrorRow As DataRow = dtErrorTable.NewRow

                drErrorRow.Item("ErrorText") = "File is not in correct Format or Version," & Chr(13) & Chr(10) & _
                                                "Details are here : " & Chr(13) & Chr(10) & "Format : " & lDSLSFormat.ToString & _
                                            ", " & Chr(13) & Chr(10) & "Version : " & dDSLSVersion.ToString & " ."

                dtErrorTable.Rows.Add(drErrorRow)

            End If


            Return dsDSLS

        Catch ex As Exception    ' Contains the raised error object. 
            tstream.Close()
            fstream.Close()

            ' A fresh DataSet is built so the caller never receives partly filled tables alongside
            ' the error.
            Dim dsError As New DataSet
            Dim dtErrorTable As DataTable = dsError.Tables.Add("Error")

            dtErrorTable.Columns.Add("ErrorText")
            Dim drErrorRow As DataRow = dtErrorTable.NewRow

            drErrorRow.Item("ErrorText") = ex
            dtErrorTable.Rows.Add(drErrorRow)

            Return dsError
        End Try

    End Function

    ''' <summary>
    ''' Walks the line, toggling a flag at each double quote: unquoted spaces become tabs and quotes
    ''' are dropped, then the text is split on tabs. Example: a "b c" d gives "a", "b c", "d"; two
    ''' spaces in a row give an empty field between them.
    ''' </summary>
    Private Function splitter(ByVal StringToSplit As String) As String()
        Dim bQuote As Boolean = False
        Dim cur As Char
        Dim Temp As String
        Temp = ""
        For i = 0 To StringToSplit.Length - 1
            cur = StringToSplit.Chars(i)
            If cur = """" And Not bQuote Then
                'Start the quote
                bQuote = True
            ElseIf cur = """" And bQuote Then
                'End the quote
                bQuote = False
            ElseIf (Not bQuote) And cur = " " Then
                cur = Chr(9)
            End If
            ' Quote characters only switch the flag and are never copied, so a quoted empty value
            ' becomes an empty field.
            If Not cur = """" Then
                Temp = Temp & cur
            End If
        Next
        'Split it!
        Return Temp.Split(Chr(9))

    End Function

End Class
