' Runs as a command-line batch job behind a form. The Load handler reads registry settings and the
' arguments, runs DSLS in IMPORT, SERVICE or SERVICEDENIALS mode, and then calls End, so the form
' is never shown. DSLS uses DSLSRptLog to parse license log files into in-memory tables: rows with
' both DateAndTimeIn and DateAndTimeOut, rows with only one of them, feature usage, and denials.
' It then opens an OleDb (MDB) or SQL Server database, chosen by the default connection string in
' the configuration file. It merges the stored previous rows with the new ones and passes the
' tables to the Append and AddDeniedUserLog helpers before closing the connection. The connection
' fields cnn1 and sqlConn are shared between DSLS and PingHosts, which writes through whichever
' one is set.
Imports System.Data.OleDb

''' <summary>
''' Form whose Load handler does all of the work and ends the process. The fields below carry the
''' command-line log file, port and server into DSLS, and carry the open database connection from
''' DSLS to PingHosts.
''' </summary>
Public Class DSLSForm
    ''' <summary>
    ''' Load sets these from the command-line arguments. In SERVICE and SERVICEDENIALS mode, DSLS
    ''' overwrites sPort for each grid entry with the text before '@' in that entry's first field,
    ''' while sServer keeps its argument or its default.
    ''' </summary>
    Dim sLogFileName, sPort, sServer As String
    ''' <summary>
    ''' DSLS opens at most one of the two connections below, depending on which connection string
    ''' the configuration selected. PingHosts tests cnn1 first, so a set cnn1 takes precedence over
    ''' sqlConn.
    ''' </summary>
    Dim cnn1 As OleDbConnection
    Dim sqlConn As System.Data.SqlClient.SqlConnection


    ''' <summary>
    ''' Reads the configuration, dispatches to DSLS by the mode word and then ends the process with
    ''' End, so a run with no mode or an unknown mode does nothing visible.
    ''' </summary>
    Private Sub DSLSForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' -1 is the value CInt(True) produces, so a stored Boolean True enables debug logging.
            ' Any other value, the default 0 for a missing value, or a failed read leaves it
            ' False.
            bDebugLog = (CInt(My.Computer.Registry.GetValue(sRegLoc, "DebugLog", 0)) = -1)
        Catch
        End Try

        DebugLog(Now & " Debug log (ProcessDSLS) Load start")
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Try
            ' Lowers to BelowNormal the priority of every running process with the given name. Any
            ' failure, such as access to the process being denied, ends the loop silently and Load
            ' carries on.
            Dim processes() As Process = System.Diagnostics.Process.GetProcessesByName("ELMELIA")
            For Each proc In processes
                proc.PriorityClass = System.Diagnostics.ProcessPriorityClass.BelowNormal
            Next
        Catch
        End Try
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Dim Arguments As String() = System.Environment.GetCommandLineArgs()

        ' Arguments(0) is the program's own path, so Length counts it and the loop below logs that
        ' path as well.
        DebugLog(Now & " Debug log (ProcessDSLS) arguments.Length: " & Arguments.Length.ToString)
        For Each argument As String In Arguments
            DebugLog(Now & " Debug log (ProcessDSLS) arguments: " & argument)
        Next

        ' With only the program path present there is no mode argument, so Load skips all of the
        ' work and goes straight to the closing log entry and End.
        If Arguments.Length > 1 Then
            iInterval = 10
            Try
                iInterval = My.Computer.Registry.GetValue(sRegLoc, "Interval", 10)
            Catch ex As Exception
                ' The catch reads the registry a second time only to put the offending raw value
                ' into the log. iInterval keeps the 10 assigned just above.
                ErrLog(Now & " DSLS Error Interval (" & My.Computer.Registry.GetValue(sRegLoc, "Interval", 10).ToString & "): " & ex.Message)
            End Try
            ' A missing value name returns the "" default, so each unset email setting becomes an
            ' empty string rather than Nothing.
            EmailFrom = My.Computer.Registry.GetValue(sRegLoc, "EmailFrom", "").ToString
            EmailTo = My.Computer.Registry.GetValue(sRegLoc, "EmailTo", "").ToString
            EmailSubject = My.Computer.Registry.GetValue(sRegLoc, "EmailSubject", "").ToString
            EmailSubjectUrgent = My.Computer.Registry.GetValue(sRegLoc, "EmailSubjectUrgent", "").ToString
            EmailSMTP = My.Computer.Registry.GetValue(sRegLoc, "EmailSMTP", "").ToString
            EmailSMTPUserName = My.Computer.Registry.GetValue(sRegLoc, "EmailSMTPUserName", "").ToString
            ' The stored password goes through SimpleCrypt. Its character mapping reverses itself,
            ' so the same function both produces and restores the stored form.
            EmailSMTPPW = SimpleCrypt(My.Computer.Registry.GetValue(sRegLoc, "EmailSMTPPW", "").ToString)
            Try
                ' Each numeric setting follows the same pattern: CInt the registry value, and on a
                ' conversion failure log the raw text and fall back to 0.
                EmailSMTPCredentials = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailSMTPCredentials", 0))
            Catch ex As Exception
                ErrLog(Now & " Error EmailSMTPCredentials (" & My.Computer.Registry.GetValue(sRegLoc, "EmailSMTPCredentials", 0).ToString & "): " & ex.Message)
                EmailSMTPCredentials = 0
            End Try
            Try
                ' A conversion failure here falls back to False without writing anything to the
                ' error log.
                EmailSSL = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailSSL", 0))
            Catch ex As Exception
                EmailSSL = False
            End Try
            Try
                iPing = CInt(My.Computer.Registry.GetValue(sRegLoc, "Ping", 0))
            Catch ex As Exception
                ErrLog(Now & " Error Ping (" & My.Computer.Registry.GetValue(sRegLoc, "Ping", 0).ToString & "): " & ex.Message)
                iPing = 0
            End Try
            Try
                EmailSMTPport = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailSMTPport", 0))
            Catch ex As Exception
                ErrLog(Now & " Error EmailSMTPport (" & My.Computer.Registry.GetValue(sRegLoc, "EmailSMTPport", 0).ToString & "): " & ex.Message)
                EmailSMTPport = 0
            End Try
            Try
                EmailInterval = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailInterval", 0))
            Catch ex As Exception
                ' Unlike the settings above, this one is logged only when the stored text is
                ' non-empty, so a blank value resets to 0 silently. The same rule holds for the
                ' next three interval settings and for HostIPday.
                If My.Computer.Registry.GetValue(sRegLoc, "EmailInterval", 0).ToString <> "" Then ErrLog(Now & " Error EmailInterval (" & My.Computer.Registry.GetValue(sRegLoc, "EmailInterval", 0).ToString & "): " & ex.Message)
                EmailInterval = 0
            End Try
            Try
                EmailIntervalEnabled = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalEnabled", 0))
            Catch ex As Exception
                If My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalEnabled", 0).ToString <> "" Then ErrLog(Now & " Error EmailIntervalEnabled (" & My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalEnabled", 0).ToString & "): " & ex.Message)
                EmailIntervalEnabled = 0
            End Try
            Try
                EmailIntervalUrgent = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalUrgent", 0))
            Catch ex As Exception
                If My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalUrgent", 0).ToString <> "" Then ErrLog(Now & " Error EmailIntervalUrgent (" & My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalUrgent", 0).ToString & "): " & ex.Message)
                EmailIntervalUrgent = 0
            End Try
            Try
                EmailIntervalUrgentEnabled = CInt(My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalUrgentEnabled", 0))
            Catch ex As Exception
                If My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalUrgentEnabled", 0).ToString <> "" Then ErrLog(Now & " Error EmailIntervalUrgentEnabled (" & My.Computer.Registry.GetValue(sRegLoc, "EmailIntervalUrgentEnabled", 0).ToString & "): " & ex.Message)
                EmailIntervalUrgentEnabled = 0
            End Try
            ' Commas are turned into semicolons, so later code only needs to split on ';'. For
            ' example, "h1,h2;h3" becomes "h1;h2;h3".
            sPingHosts = My.Computer.Registry.GetValue(sRegLoc, "PingHosts", "").ToString.Replace(",", ";")
            sHostIPtimes = My.Computer.Registry.GetValue(sRegLoc, "HostIPtimes", "").ToString.Replace(",", ";")
            Try
                iHostIPday = CInt(My.Computer.Registry.GetValue(sRegLoc, "HostIPday", 0))
            Catch ex As Exception
                ' This log entry carries only the exception message, not the stored value.
                If My.Computer.Registry.GetValue(sRegLoc, "HostIPday", 0).ToString <> "" Then ErrLog(Now & " Error HostIPday: " & ex.Message)
                iHostIPday = 0
            End Try
            sHostIPtime = My.Computer.Registry.GetValue(sRegLoc, "HostIPtime", "").ToString.Replace(",", ";")

            ' The positional arguments are: 1 the mode, 2 the log file, 3 the port (default
            ' "5054") and 4 the server name (default "DSLS"). For example, "prog IMPORT x.log"
            ' gives sLogFileName x.log, sPort 5054 and sServer DSLS.
            If Arguments.Length > 2 Then
                sLogFileName = Arguments(2)
            Else
                sLogFileName = ""
            End If

            DebugLog(Now & " Debug log (ProcessDSLS) sLogFileName: " & sLogFileName)

            If Arguments.Length > 3 Then
                sPort = Arguments(3)
            Else
                sPort = "5054"
            End If
            If Arguments.Length > 4 Then
                sServer = Arguments(4)
            Else
                sServer = "DSLS"
            End If

            DebugLog(Now & " Debug log (ProcessDSLS) sPort: " & sPort)
            DebugLog(Now & " Debug log (ProcessDSLS) sServer: " & sServer)
            DebugLog(Now & " Debug log (ProcessDSLS) arguments(1): " & Arguments(1))

            ' The mode is matched case-insensitively. Any other word ends the process at once
            ' through End, skipping the closing debug entry.
            If Arguments(1).ToUpper = "IMPORT" Then
                DSLS("IMPORT")
            ElseIf Arguments(1).ToUpper = "SERVICE" Then
                DSLS("SERVICE")

            ElseIf Arguments(1).ToUpper = "SERVICEDENIALS" Then
                DSLS("SERVICEDENIALS")
            Else
                End
            End If
        End If

        ' Reached only after DSLS returns. End below then terminates the process, so the form's
        ' window never appears.
        DebugLog(Now & " Debug log (ProcessDSLS) Load end")

        End
    End Sub

    ''' <summary>
    ''' Performs one full run for the given mode. It fills the local tables from the log files,
    ''' opens the configured database, merges the stored previous rows with the new ones, writes
    ''' usage, detailed and denial rows, and closes the connection. Errors are logged at each stage,
    ''' so a later stage still runs after an earlier one fails. The only exception that leaves the
    ''' method is a failed test open of a SQL connection string.
    ''' </summary>
    Sub DSLS(ByVal arg As String)
        ' Holds one row per feature snapshot from the log's usage section. The Append helpers
        ' write each of these as one usage row.
        Dim dtFeatureUsage As New DataTable("FeatureUsage")
        dtFeatureUsage.Columns.Add("PortAtServer")
        dtFeatureUsage.Columns.Add("Feature")
        dtFeatureUsage.Columns.Add("DateTime", Type.GetType("System.DateTime"))
        dtFeatureUsage.Columns.Add("AvailableLicences", Type.GetType("System.Int32"))
        dtFeatureUsage.Columns.Add("UsedLicences", Type.GetType("System.Int32"))
        dtFeatureUsage.Columns.Add("FeatureStatus")

        ' Holds rows that carry both a DateAndTimeIn and a DateAndTimeOut, plus the merged rows
        ' added later from the stored previous table. This table is what gets written as detailed
        ' log rows.
        Dim dtDetailedLogTable As New DataTable("DetailedLogTable")
        dtDetailedLogTable.Columns.Add("PortAtServer")
        dtDetailedLogTable.Columns.Add("Server")
        dtDetailedLogTable.Columns.Add("Port")
        dtDetailedLogTable.Columns.Add("UserName")
        dtDetailedLogTable.Columns.Add("UserHost")
        dtDetailedLogTable.Columns.Add("Display")
        dtDetailedLogTable.Columns.Add("Feature")
        dtDetailedLogTable.Columns.Add("SnapShotDate", Type.GetType("System.DateTime"))
        dtDetailedLogTable.Columns.Add("LingerDate", Type.GetType("System.DateTime"))
        dtDetailedLogTable.Columns.Add("CheckedOutDate", Type.GetType("System.DateTime"))
        dtDetailedLogTable.Columns.Add("LicHandle", Type.GetType("System.Int32"))
        dtDetailedLogTable.Columns.Add("Reserved")
        dtDetailedLogTable.Columns.Add("LicenseType")
        dtDetailedLogTable.Columns.Add("Licenses")
        dtDetailedLogTable.Columns.Add("LicenseSystem")

        ' Holds rows that carry only DateAndTimeOut; PutLogTablePrev stores them. It adds a
        ' CheckedOutDateOrg column, which the merge step compares against.
        Dim dtDetailedLogTablePrev As New DataTable("DetailedLogTable")
        dtDetailedLogTablePrev.Columns.Add("PortAtServer")
        dtDetailedLogTablePrev.Columns.Add("Server")
        dtDetailedLogTablePrev.Columns.Add("Port")
        dtDetailedLogTablePrev.Columns.Add("UserName")
        dtDetailedLogTablePrev.Columns.Add("UserHost")
        dtDetailedLogTablePrev.Columns.Add("Display")
        dtDetailedLogTablePrev.Columns.Add("Feature")
        dtDetailedLogTablePrev.Columns.Add("SnapShotDate", Type.GetType("System.DateTime"))
        dtDetailedLogTablePrev.Columns.Add("LingerDate", Type.GetType("System.DateTime"))
        dtDetailedLogTablePrev.Columns.Add("CheckedOutDate", Type.GetType("System.DateTime"))
        dtDetailedLogTablePrev.Columns.Add("LicHandle", Type.GetType("System.Int32"))
        dtDetailedLogTablePrev.Columns.Add("Reserved")
        dtDetailedLogTablePrev.Columns.Add("LicenseType")
        dtDetailedLogTablePrev.Columns.Add("Licenses")
        dtDetailedLogTablePrev.Columns.Add("CheckedOutDateOrg", Type.GetType("System.DateTime"))
        dtDetailedLogTablePrev.Columns.Add("LicenseSystem")


        ' Both copies share the Prev schema. Tmp collects rows with only DateAndTimeIn, and
        ' PrevTmp receives the previous table read back from the database.
        Dim dtDetailedLogTableTmp As DataTable = dtDetailedLogTablePrev.Clone
        Dim dtDetailedLogTablePrevTmp As DataTable = dtDetailedLogTablePrev.Clone
        ' Never filled in this method; the Append helpers receive it as Nothing.
        Dim lmstatError() As String = Nothing
        Dim sLastRowString As String = ""
        Dim rptLogAll As New DSLSRptLog
        Dim connectionString, connectionStringServer, connectionStringSQL As String
        Dim sDBName As String
        Dim sqlTrans As System.Data.SqlClient.SqlTransaction
        ' Holds one row per denial record from the log. Each row is written separately by the
        ' AddDeniedUserLog helpers near the end of the method.
        Dim dtDeniedLogTable As New DataTable("DeniedLogTable")
        dtDeniedLogTable.Columns.Add("Feature")
        dtDeniedLogTable.Columns.Add("UserName")
        dtDeniedLogTable.Columns.Add("UserHost")
        dtDeniedLogTable.Columns.Add("Denials", Type.GetType("System.Int32"))
        dtDeniedLogTable.Columns.Add("FirstDenial", Type.GetType("System.DateTime"))
        dtDeniedLogTable.Columns.Add("LastDenial", Type.GetType("System.DateTime"))
        dtDeniedLogTable.Columns.Add("OUT", Type.GetType("System.DateTime"))
        Dim dtLOGINOUT As New DataTable
        dtLOGINOUT.Columns.Add("Feature")
        dtLOGINOUT.Columns.Add("UserName")
        dtLOGINOUT.Columns.Add("HostName")
        dtLOGINOUT.Columns.Add("Data_In", Type.GetType("System.DateTime"))
        Dim dtDENY As New DataTable
        dtDENY.Columns.Add("Feature")
        dtDENY.Columns.Add("UserName")
        dtDENY.Columns.Add("HostName")
        dtDENY.Columns.Add("Data_Out", Type.GetType("System.DateTime"))
        dtDENY.Columns.Add("Data_In", Type.GetType("System.DateTime"))
        Dim xmlDoc As New Xml.XmlDocument()
        ' The application configuration is loaded into xmlDoc. The name returned by
        ' ReadDefaultConnectionString picks one of three connectionStrings entries, and only the
        ' variable for that entry gets a value.
        Dim cs As New clsConfigurationSettings()
        cs.loadConfigDoc(xmlDoc)
        Dim connStrings As Xml.XmlNode = xmlDoc.SelectSingleNode("configuration/connectionStrings")
        Dim sDefaultConnectionString As String = cs.ReadDefaultConnectionString
        If sDefaultConnectionString = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString" Then
            For Each connXMLnode As Xml.XmlNode In connStrings
                If connXMLnode.Attributes("name").Value = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString" Then
                    connectionString = connXMLnode.Attributes("connectionString").Value
                    ' 13 is the length of ";Data Source=", so the substring starts at the value,
                    ' and Trim then strips any surrounding quotes. For 'Provider=P;Data
                    ' Source="x.mdb"' the result is x.mdb. Anything after the value, such as
                    ' further ';' settings, is kept.
                    Dim sDataSource As String = connectionString.Substring(connectionString.IndexOf(";Data Source=") + 13)
                    connectionString = sDataSource.Trim(""""c)
                    sDBName = connectionString
                    Exit For
                End If
            Next
        ElseIf sDefaultConnectionString = "ConnectionStringServer" Then
            For Each connXMLnode As Xml.XmlNode In connStrings
                If connXMLnode.Attributes("name").Value = "ConnectionStringServer" Then
                    connectionStringServer = connXMLnode.Attributes("connectionString").Value
                    ' sDBName keeps the string without the MultipleActiveResultSets setting. The
                    ' live string has the setting added when it is absent, which allows more than
                    ' one command to be active on the same connection.
                    sDBName = connectionStringServer.Replace("MultipleActiveResultSets=True;", "")
                    If Not connectionStringServer.Contains("MultipleActiveResultSets") Then connectionStringServer &= "MultipleActiveResultSets=True;"
                    ' A throwaway connection is opened and closed only to test the string. A
                    ' failure is rethrown as ApplicationException, which leaves DSLS before any
                    ' log is read.
                    Try
                        Using conn As New System.Data.SqlClient.SqlConnection(connectionStringServer)
                            conn.Open()
                        End Using
                    Catch ex As Exception
                        Throw New ApplicationException("Exception Occured: " & ex.Message)
                    End Try
                End If
            Next
        ElseIf sDefaultConnectionString = "Connectionstring" Then
            ' Handled the same way as the server entry, but under the name Connectionstring and
            ' filling connectionStringSQL.
            For Each connXMLnode As Xml.XmlNode In connStrings
                If connXMLnode.Attributes("name").Value = "Connectionstring" Then
                    connectionStringSQL = connXMLnode.Attributes("connectionString").Value
                    sDBName = connectionStringSQL.Replace("MultipleActiveResultSets=True;", "")
                    If Not connectionStringSQL.Contains("MultipleActiveResultSets") Then connectionStringSQL &= "MultipleActiveResultSets=True;"
                    Try
                        Using conn As New System.Data.SqlClient.SqlConnection(connectionStringSQL)
                            conn.Open()
                        End Using
                    Catch ex As Exception
                        Throw New ApplicationException("Exception Occured: " & ex.Message)
                    End Try
                End If
            Next
        End If
        Dim cmd As New System.Data.SqlClient.SqlCommand
        ' Captured once before any reading. The Append helpers receive it by value and replace
        ' their copy with each row's own time.
        Dim dTimeStamp As Date = Now
        Dim dTimeStampRead As Date
        DebugLog(Now & " DSLS arg: " & arg)
        Try
            ' Stays 1 for IMPORT, and also when the registry has no grid; the entry condition
            ' below decides whether the loop runs at all.
            Dim iGridEntries As Integer = 1
            Dim sGridLicMonComputers As String()
            If arg = "SERVICE" Or arg = "SERVICEDENIALS" Then
                ' DSLSGrid is read as a string array, so it has to be a multi-string registry
                ' value. Each element describes one license server entry and its log directory.
                sGridLicMonComputers = My.Computer.Registry.GetValue(sRegLoc, "DSLSGrid", Nothing)
                If sGridLicMonComputers IsNot Nothing Then
                    iGridEntries = sGridLicMonComputers.Length
                    DebugLog(Now & " DSLS sl: " & iGridEntries.ToString)
                End If
            End If
            ' OrElse binds looser than And, so IMPORT always enters, while SERVICE and
            ' SERVICEDENIALS need a registry grid with at least one entry. In IMPORT mode
            ' iGridEntries stays 1, giving exactly one pass over the file named on the command line.
            If arg = "IMPORT" OrElse (arg = "SERVICE" Or arg = "SERVICEDENIALS") And sGridLicMonComputers IsNot Nothing And iGridEntries > 0 Then
                For i As Integer = 0 To iGridEntries - 1
                    Try
                        Dim bDSLSignore As Boolean
                        Dim DSLSserver, DSLSport, sDirectory, sFileNameLogNow As String
                        Dim sDSLSPortServer(), DSLSPortServer, sFullPath As String
                        Dim lLastRowID As Long
                        If arg = "SERVICE" Or arg = "SERVICEDENIALS" Then
                            ' Each grid entry is tab-separated. Field 0 is port@server, 1 the
                            ' server, 2 the port, 3 the ignore flag, 4 an optional directory and 5
                            ' an optional file name. For example,
                            ' "5054@srv<TAB>srv<TAB>5054<TAB>FALSE<TAB>D:\logs" gives sPort 5054,
                            ' DSLSserver srv, ignore False and directory D:\logs. An entry with
                            ' fewer than four fields throws and ends only that entry.
                            sDSLSPortServer = sGridLicMonComputers(i).Split(vbTab)
                            DSLSPortServer = sDSLSPortServer(0)
                            sPort = DSLSPortServer.Split("@")(0)
                            DSLSserver = sDSLSPortServer(1)
                            DSLSport = sDSLSPortServer(2)
                            ' Only the text TRUE, in any letter case, sets the ignore flag. An
                            ' ignored entry skips all reading and produces no rows.
                            If sDSLSPortServer(3).ToUpper = "TRUE" Then
                                bDSLSignore = True
                            Else
                                bDSLSignore = False
                            End If
                            sDirectory = ""
                            ' With fewer than five fields, sDirectory stays empty. DirectoryInfo
                            ' rejects an empty path, so such an entry ends in the per-entry error
                            ' log.
                            If sDSLSPortServer.Length > 4 Then sDirectory = sDSLSPortServer(4)
                            If sDSLSPortServer.Length > 5 Then sFileNameLogNow = sDSLSPortServer(5)

                            Dim oDir As New System.IO.DirectoryInfo(sDirectory)
                            Dim oFiles() As System.IO.FileInfo = oDir.GetFiles("*.log")
                            Dim oFile As System.IO.FileInfo
                            ' 1000 ticks is a moment just after Date.MinValue, so any real file's
                            ' LastWriteTime beats it. Because the comparison is strictly greater,
                            ' the first file found wins a tie.
                            Dim dtmLogNow As New Date(1000)
                            Dim sNewestLogName As String = String.Empty
                            For Each oFile In oFiles
                                If oFile.LastWriteTime > dtmLogNow Then
                                    sNewestLogName = oFile.Name
                                    dtmLogNow = oFile.LastWriteTime
                                End If
                            Next

                            ' If the directory has no *.log, sNewestLogName is empty and the path
                            ' ends in "\". File.Exists is then False, and the entry is logged as file
                            ' not found.
                            sFullPath = sDirectory.TrimEnd("\"c) & "\" & sNewestLogName
                            DebugLog(Now & " Debug log (ProcessDSLS) DSLSPortServer=" & DSLSPortServer)
                            DebugLog(Now & " Debug log (ProcessDSLS) DSLSServer=" & DSLSserver)
                            DebugLog(Now & " Debug log (ProcessDSLS) DSLSFullPath=" & sFullPath)
                            DebugLog(Now & " Debug log (ProcessDSLS) bDSLSignore=" & bDSLSignore.ToString)
                        Else
                            ' IMPORT reads the single file named by the second argument from the
                            ' beginning, with no saved position.
                            lLastRowID = 0
                            bDSLSignore = False
                            sFullPath = sLogFileName
                        End If

                        Dim bFirstTimeRead As Boolean
                        ' The read starts from the beginning exactly when lLastRowID is 0.
                        If lLastRowID = 0 Then
                            bFirstTimeRead = True
                        Else
                            bFirstTimeRead = False
                        End If
                        ' Ignored entries skip everything up to the end of the entry, including
                        ' the file-not-found log.
                        If bDSLSignore = False Then
                            If System.IO.File.Exists(sFullPath) Then
                                ' Copy to temp.
                                ' Read from temp.
                                ' 141204 Temp path from registry
                                Dim tempPath As String = My.Computer.Registry.GetValue(sRegLoc, "temp", "").ToString
                                ' A registry value named temp overrides the temp folder.
                                ' Environment variables in it are expanded and the result is made
                                ' absolute with exactly one trailing backslash. An empty value
                                ' equals Nothing in a VB string comparison, so it falls back to
                                ' the system temp path.
                                If tempPath = Nothing Then
                                    tempPath = System.IO.Path.GetTempPath()
                                Else
                                    tempPath = System.IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(tempPath)).TrimEnd("\"c) & "\"
                                End If
                                ' Every entry reuses the same DSLSdata.log. The copy overwrites it
                                ' and it is deleted after reading, so one entry never sees another
                                ' entry's data.
                                tempPath &= "DSLSdata.log"
                                ' The parser reads a copy, so it works on a fixed snapshot of a
                                ' log that may still be growing. A copy that throws ends this
                                ' entry through the per-entry catch; a copy that silently leaves
                                ' no file falls back to reading the original.
                                My.Computer.FileSystem.CopyFile(sFullPath, tempPath, True)
                                If Not System.IO.File.Exists(tempPath) Then tempPath = sFullPath
                                'If copy failed then read directly.

                                DebugLog(Now & " Debug log (ProcessDSLS) tempPath=" & tempPath)
                                Dim dsImportSuppLog As DataSet
                                ' Only SERVICE takes this branch. IMPORT and SERVICEDENIALS both
                                ' go to the Else branch, which reads only the denials section.
                                If arg = "SERVICE" Then
                                    ' This is the incremental read: bFirstTimeRead, lLastRowID and
                                    ' sLastRowString tell the parser where the previous read
                                    ' stopped.
                                    dsImportSuppLog = rptLogAll.DataSet_Import_SuppLog(tempPath, bFirstTimeRead, lLastRowID, sLastRowString, False)
                                    ' 150119
                                    If sLastRowString = "FENROTOR World Re-read this log" Then
                                        bFirstTimeRead = True
                                        lLastRowID = 0
                                        sLastRowString = ""
                                        dsImportSuppLog = rptLogAll.DataSet_Import_SuppLog(tempPath, bFirstTimeRead, lLastRowID, sLastRowString, False)
                                    End If
                                    ' 150119
                                    If Not dsImportSuppLog Is Nothing AndAlso dsImportSuppLog.Tables.Count > 0 Then
                                        If Not dsImportSuppLog.Tables("Detailed") Is Nothing Then
                                            DebugLog(Now & " Debug log (ProcessDSLS) Row Count2=" & dsImportSuppLog.Tables("Detailed").Rows.Count)
                                            For Each row As DataRow In dsImportSuppLog.Tables("Detailed").Rows
                                                ' Detailed
                                                If Not IsDBNull(row.Item("DateAndTimeIn")) And Not IsDBNull(row.Item("DateAndTimeOut")) Then
                                                    Dim rowNewDetailed As DataRow
                                                    rowNewDetailed = dtDetailedLogTable.NewRow()
                                                    ' PortAtServer, Port and Server come from the sPort
                                                    ' and sServer fields rather than from the log row,
                                                    ' so all rows of one entry share them. sPort is the
                                                    ' grid entry's port; sServer is the command-line
                                                    ' server or "DSLS".
                                                    rowNewDetailed.Item("PortAtServer") = sPort & "@" & sServer
                                                    rowNewDetailed.Item("Port") = sPort
                                                    rowNewDetailed.Item("Server") = sServer
                                                    rowNewDetailed.Item("Feature") = row.Item("Product").ToString
                                                    rowNewDetailed.Item("SnapShotDate") = CType(row.Item("DateAndTimeIn"), Date)
                                                    rowNewDetailed.Item("UserName") = row.Item("User").ToString
                                                    rowNewDetailed.Item("UserHost") = row.Item("Host").ToString
                                                    ' The handle goes through its text into CInt. A
                                                    ' non-numeric handle throws and abandons the rest of
                                                    ' this entry.
                                                    rowNewDetailed.Item("LicHandle") = CInt(row.Item("Handle").ToString)
                                                    rowNewDetailed.Item("Display") = ""
                                                    rowNewDetailed.Item("CheckedOutDate") = CType(row.Item("DateAndTimeOut"), Date)
                                                    rowNewDetailed.Item("Licenses") = CInt(row.Item("Licenses"))
                                                    rowNewDetailed.Item("LicenseSystem") = "DSLS"
                                                    dtDetailedLogTable.Rows.Add(rowNewDetailed)
                                                ElseIf Not IsDBNull(row.Item("DateAndTimeIn")) And IsDBNull(row.Item("DateAndTimeOut")) Then
                                                    Dim rowNewDetailedPrev As DataRow
                                                    rowNewDetailedPrev = dtDetailedLogTableTmp.NewRow()
                                                    rowNewDetailedPrev.Item("PortAtServer") = sPort & "@" & sServer
                                                    rowNewDetailedPrev.Item("Port") = sPort
                                                    rowNewDetailedPrev.Item("Server") = sServer
                                                    rowNewDetailedPrev.Item("Feature") = row.Item("Product").ToString
                                                    rowNewDetailedPrev.Item("SnapShotDate") = CType(row.Item("DateAndTimeIn"), Date)
                                                    rowNewDetailedPrev.Item("UserName") = row.Item("User").ToString
                                                    rowNewDetailedPrev.Item("UserHost") = row.Item("Host").ToString
                                                    rowNewDetailedPrev.Item("LicHandle") = CInt(row.Item("Handle").ToString)
                                                    rowNewDetailedPrev.Item("Display") = ""
                                                    rowNewDetailedPrev.Item("Licenses") = CInt(row.Item("Licenses"))
                                                    rowNewDetailedPrev.Item("LicenseSystem") = "DSLS"
                                                    dtDetailedLogTableTmp.Rows.Add(rowNewDetailedPrev)
                                                End If
                                            Next
                                        End If
                                    End If

                                    ' FeatureUsage
                                    If Not dsImportSuppLog Is Nothing AndAlso dsImportSuppLog.Tables.Count > 0 Then
                                        If Not dsImportSuppLog.Tables("Log") Is Nothing Then
                                            ' Each row of the parser's Log table becomes one usage
                                            ' row. Unlike the detailed rows, the server part of
                                            ' PortAtServer comes from the log row's own Server
                                            ' column.
                                            For Each row As DataRow In dsImportSuppLog.Tables("Log").Rows
                                                Dim rowNewFeatureUsage As DataRow
                                                rowNewFeatureUsage = dtFeatureUsage.NewRow
                                                rowNewFeatureUsage.Item("PortAtServer") = sPort & "@" & row.Item("Server").ToString
                                                ' Product and Version are joined with one space; for
                                                ' example, "ABC" and "1" give "ABC 1". The Append
                                                ' helpers match detailed rows against this text,
                                                ' either exactly or followed by " @ ".
                                                rowNewFeatureUsage.Item("Feature") = row.Item("Product").ToString & " " & row.Item("Version").ToString
                                                rowNewFeatureUsage.Item("DateTime") = row.Item("DateAndTime")
                                                ' A missing Count becomes 0 available licences.
                                                ' Cur_Use is copied as it stands.
                                                If Not IsDBNull(row.Item("Count")) Then
                                                    rowNewFeatureUsage.Item("AvailableLicences") = row.Item("Count")
                                                Else
                                                    rowNewFeatureUsage.Item("AvailableLicences") = 0
                                                End If
                                                rowNewFeatureUsage.Item("UsedLicences") = row.Item("Cur_Use")
                                                rowNewFeatureUsage.Item("FeatureStatus") = ""
                                                dtFeatureUsage.Rows.Add(rowNewFeatureUsage)
                                            Next
                                        End If
                                    End If
                                    ' FeatureUsage
                                    dTimeStampRead = Now
                                    ' A second full read from the start with no saved position,
                                    ' independent of the incremental read above. From it only rows
                                    ' with DateAndTimeOut and no DateAndTimeIn are kept.
                                    dsImportSuppLog = rptLogAll.DataSet_Import_SuppLog(tempPath, True, 0, "", False)
                                    If Not dsImportSuppLog Is Nothing AndAlso dsImportSuppLog.Tables.Count > 0 Then
                                        If Not dsImportSuppLog.Tables("Detailed") Is Nothing Then
                                            DebugLog(Now & " Debug log (ProcessDSLS) Row Count2=" & dsImportSuppLog.Tables("Detailed").Rows.Count)
                                            For Each row As DataRow In dsImportSuppLog.Tables("Detailed").Rows
                                                ' Detailed
                                                If IsDBNull(row.Item("DateAndTimeIn")) And Not IsDBNull(row.Item("DateAndTimeOut")) Then
                                                    Dim rowNewDetailedPrev As DataRow
                                                    rowNewDetailedPrev = dtDetailedLogTablePrev.NewRow()
                                                    ' These rows get no SnapShotDate. Their PortAtServer
                                                    ' uses the log row's server, while the Server column
                                                    ' still uses the sServer field.
                                                    rowNewDetailedPrev.Item("PortAtServer") = sPort & "@" & row.Item("Server").ToString
                                                    rowNewDetailedPrev.Item("Port") = sPort
                                                    rowNewDetailedPrev.Item("Server") = sServer
                                                    rowNewDetailedPrev.Item("Feature") = row.Item("Product").ToString
                                                    rowNewDetailedPrev.Item("UserName") = row.Item("User").ToString
                                                    rowNewDetailedPrev.Item("UserHost") = row.Item("Host").ToString
                                                    rowNewDetailedPrev.Item("LicHandle") = CInt(row.Item("Handle").ToString)
                                                    rowNewDetailedPrev.Item("Display") = ""
                                                    rowNewDetailedPrev.Item("CheckedOutDate") = CType(row.Item("DateAndTimeOut"), Date)
                                                    rowNewDetailedPrev.Item("Licenses") = CInt(row.Item("Licenses"))
                                                    rowNewDetailedPrev.Item("LicenseSystem") = "DSLS"
                                                    dtDetailedLogTablePrev.Rows.Add(rowNewDetailedPrev)
                                                End If
                                            Next
                                        End If
                                    End If
                                Else
                                    ' The final True asks the parser for the denials data. The
                                    ' file is always read in full from the start.
                                    dsImportSuppLog = rptLogAll.DataSet_Import_SuppLog(tempPath, True, 0, "", True)
                                    ' DENIALS
                                    If Not dsImportSuppLog Is Nothing AndAlso dsImportSuppLog.Tables.Count > 0 Then
                                        If Not dsImportSuppLog.Tables("Denials") Is Nothing Then
                                            DebugLog(Now & " Debug log (ProcessDSLS) Denials Row Count=" & dsImportSuppLog.Tables("Denials").Rows.Count)
                                            For Each row As DataRow In dsImportSuppLog.Tables("Denials").Rows
                                                Dim rowdtDeniedLogTable As DataRow
                                                rowdtDeniedLogTable = dtDeniedLogTable.NewRow
                                                rowdtDeniedLogTable.Item("Feature") = row.Item("Product").ToString
                                                rowdtDeniedLogTable.Item("UserName") = row.Item("User").ToString
                                                rowdtDeniedLogTable.Item("UserHost") = row.Item("Host").ToString
                                                ' Count goes through its text into CInt. A
                                                ' non-numeric count throws and ends this entry.
                                                rowdtDeniedLogTable.Item("Denials") = CInt(row.Item("Count").ToString)
                                                ' Each log row is one denial record, so its single
                                                ' DateAndTime serves as both the first and the last
                                                ' denial.
                                                rowdtDeniedLogTable.Item("FirstDenial") = CType(row.Item("DateAndTime"), Date)
                                                rowdtDeniedLogTable.Item("LastDenial") = CType(row.Item("DateAndTime"), Date)
                                                ' OUT gets the same fixed date that
                                                ' SQLServer_AddDeniedUserLog uses as its lower
                                                ' limit.
                                                rowdtDeniedLogTable.Item("OUT") = DateSerial(2001, 1, 1)
                                                dtDeniedLogTable.Rows.Add(rowdtDeniedLogTable)
                                            Next
                                        End If
                                    End If
                                    ' DENIALS
                                End If
                                Try
                                    ' A failed delete is ignored. The next entry overwrites the
                                    ' file anyway, because the copy is made with overwrite set.
                                    My.Computer.FileSystem.DeleteFile(tempPath)
                                Catch ex As Exception

                                End Try
                                Try
                                    DebugLog(Now & " Debug log (ProcessDSLS) dtFeatureUsage.Rows.Count: " & dtFeatureUsage.Rows.Count.ToString)
                                    DebugLog(Now & " Debug log (ProcessDSLS) dtDetailedLogTablePrev.Rows.Count: " & dtDetailedLogTablePrev.Rows.Count.ToString)
                                Catch
                                End Try
                            Else
                                ' Logged for a missing file, including a directory that holds no
                                ' *.log. The loop then continues with the next entry.
                                ErrLog(Now & " Error in ProcessDSLS: file not found: " & sFullPath)
                            End If
                        End If
                        If arg = "SERVICE" Then
                        End If
                    Catch ex As Exception
                        ' Any failure inside one grid entry is logged with its index, and the loop
                        ' moves on. Rows already added by that entry stay in the tables.
                        ErrLog(Now & " Error in ProcessDSLS inner2 (i=" & i.ToString & "): " & ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            ' Catches failures outside the per-entry catch, such as a bad DSLSGrid read. The
            ' database steps below still run with whatever rows were collected.
            ErrLog(Now & " Error in ProcessDSLS inner: " & ex.Message)
        End Try

        ' A VB string that is Nothing compares equal to String.Empty, so a connection string the
        ' configuration never set counts as empty here. When none is set, no database call runs in
        ' the rest of the method.
        If connectionString <> String.Empty Then '<- USE_MDB
            cnn1 = MDB_OpenDB(connectionString)
        Else
            If connectionStringServer <> String.Empty Then
                '------------------------
                sqlConn = SQLServer_OpenDB(connectionStringServer)
                '------------------------
            ElseIf connectionStringSQL <> String.Empty Then
                sqlConn = SQLServer_OpenDB(connectionStringSQL)
            End If
            cmd.Connection = sqlConn

        End If

        ' The merge runs only when the run produced rows with only DateAndTimeIn. It reads the
        ' previously stored table and joins it against the rows that have both times.
        If Not dtDetailedLogTableTmp Is Nothing AndAlso dtDetailedLogTableTmp.Rows.Count > 0 Then
            DebugLog(Now & " DSLS AppendToMDB 2a")
            Try
                ' Both tables were created above, so the Is Nothing parts of this test always pass
                ' and only the connection string decides the source.
                If Not connectionString = String.Empty And (Not dtDetailedLogTable Is Nothing Or Not dtFeatureUsage Is Nothing) Then '<- USE_MDB
                    dtDetailedLogTablePrevTmp = MDBGetLogTablePrev(cnn1)
                ElseIf Not connectionStringServer = String.Empty And (Not dtDetailedLogTable Is Nothing Or Not dtFeatureUsage Is Nothing) Then
                    dtDetailedLogTablePrevTmp = SQLServer_GetLogTablePrev(sqlConn)
                ElseIf Not connectionStringSQL = String.Empty And (Not dtDetailedLogTable Is Nothing Or Not dtFeatureUsage Is Nothing) Then
                    dtDetailedLogTablePrevTmp = SQLServer_GetLogTablePrev(sqlConn)
                End If
            Catch ex As Exception
                ' If the read fails, PrevTmp keeps its empty clone, so the comparison loop below
                ' does nothing.
                ErrLog(Now & " Error in DSLS GetLogTablePrev: " & ex.ToString)
            End Try
            DebugLog(Now & " DSLS AppendToMDB 2b")
            Try
                ' For each stored row, the loop finds the first row with both times that has the
                ' same Server, Feature, UserName, UserHost and LicHandle. Fields are compared as
                ' text.
                For iii As Integer = 0 To dtDetailedLogTablePrevTmp.Rows.Count - 1
                    Dim bfoundPrev As Boolean = False
                    For jjj As Integer = 0 To dtDetailedLogTable.Rows.Count - 1
                        If Not IsDBNull(dtDetailedLogTable.Rows(jjj).Item("Server")) Then
                            If dtDetailedLogTablePrevTmp.Rows(iii).Item("Server").ToString = dtDetailedLogTable.Rows(jjj).Item("Server").ToString _
                                    And dtDetailedLogTablePrevTmp.Rows(iii).Item("Feature").ToString = dtDetailedLogTable.Rows(jjj).Item("Feature").ToString _
                                    And dtDetailedLogTablePrevTmp.Rows(iii).Item("UserName").ToString = dtDetailedLogTable.Rows(jjj).Item("UserName").ToString _
                                    And dtDetailedLogTablePrevTmp.Rows(iii).Item("UserHost").ToString = dtDetailedLogTable.Rows(jjj).Item("UserHost").ToString _
                                    And dtDetailedLogTablePrevTmp.Rows(iii).Item("LicHandle").ToString = dtDetailedLogTable.Rows(jjj).Item("LicHandle").ToString Then
                                ' The stored CheckedOutDateOrg is compared as text with the new
                                ' CheckedOutDate. An empty stored value never matches a real date.
                                ' Only on a difference is a combined row added, with the stored
                                ' row's values and the new row's SnapShotDate.
                                If dtDetailedLogTablePrevTmp.Rows(iii).Item("CheckedOutDateOrg").ToString <> dtDetailedLogTable.Rows(jjj).Item("CheckedOutDate").ToString Then
                                    Dim rowNewDetailed As DataRow
                                    rowNewDetailed = dtDetailedLogTable.NewRow()
                                    rowNewDetailed.Item("PortAtServer") = dtDetailedLogTablePrevTmp.Rows(iii).Item("PortAtServer")
                                    rowNewDetailed.Item("Port") = dtDetailedLogTablePrevTmp.Rows(iii).Item("Port")
                                    rowNewDetailed.Item("Server") = dtDetailedLogTablePrevTmp.Rows(iii).Item("Server")
                                    rowNewDetailed.Item("Feature") = dtDetailedLogTablePrevTmp.Rows(iii).Item("Feature")
                                    rowNewDetailed.Item("SnapShotDate") = dtDetailedLogTable.Rows(jjj).Item("SnapShotDate")
                                    rowNewDetailed.Item("UserName") = dtDetailedLogTablePrevTmp.Rows(iii).Item("UserName")
                                    rowNewDetailed.Item("UserHost") = dtDetailedLogTablePrevTmp.Rows(iii).Item("UserHost")
                                    rowNewDetailed.Item("Display") = ""
                                    rowNewDetailed.Item("CheckedOutDate") = dtDetailedLogTablePrevTmp.Rows(iii).Item("CheckedOutDate")
                                    rowNewDetailed.Item("LingerDate") = dtDetailedLogTablePrevTmp.Rows(iii).Item("LingerDate")
                                    rowNewDetailed.Item("LicHandle") = dtDetailedLogTablePrevTmp.Rows(iii).Item("LicHandle")
                                    rowNewDetailed.Item("LicenseType") = ""
                                    rowNewDetailed.Item("Licenses") = CInt(dtDetailedLogTablePrevTmp.Rows(iii).Item("Licenses"))
                                    rowNewDetailed.Item("LicenseSystem") = dtDetailedLogTablePrevTmp.Rows(iii).Item("LicenseSystem")
                                    ' The new row goes into the table being scanned. This does not
                                    ' disturb the scan, because the upper bound was fixed when the
                                    ' For began and Exit For follows at once.
                                    dtDetailedLogTable.Rows.Add(rowNewDetailed)
                                End If
                                bfoundPrev = True
                                Exit For
                            End If
                        End If
                    Next
                    Try
                        DebugLog(Now & " Debug log (ProcessDSLS) dtDetailedLogTable.Rows.Count: " & dtDetailedLogTable.Rows.Count.ToString)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                ErrLog(Now & " Error in DSLS: comp " & ex.ToString)
            End Try
        End If
        DebugLog(Now & " DSLS AppendToMDB 2c")
        Try
            ' Stores the rows with only DateAndTimeOut from this run, through the helper for
            ' whichever connection string is set.
            If Not dtDetailedLogTablePrev Is Nothing AndAlso dtDetailedLogTablePrev.Rows.Count > 0 Then
                DebugLog(Now & " DSLS PutLogTablePrev append count: " & dtDetailedLogTablePrev.Rows.Count.ToString)
                If connectionString <> String.Empty Then '<- USE_MDB
                    MDBPutLogTablePrev(cnn1, dtDetailedLogTablePrev)
                ElseIf connectionStringServer <> String.Empty Then '------------------------
                    SQLServer_PutLogTablePrev(sqlConn, sqlTrans, dtDetailedLogTablePrev)
                    '------------------------
                ElseIf connectionStringSQL <> String.Empty Then
                    SQLServer_PutLogTablePrev(sqlConn, sqlTrans, dtDetailedLogTablePrev)
                End If
            End If
        Catch ex As Exception
            ErrLog(Now & " Error in DSLS PutLogTablePrev: " & ex.ToString)
        End Try
        DebugLog(Now & " DSLS PutLogTablePrev ready")

        If Not dtDetailedLogTable Is Nothing AndAlso dtDetailedLogTable.Rows.Count > 0 Then
            DebugLog(Now & " DSLS dtDetailedLogTable count: " & dtDetailedLogTable.Rows.Count.ToString)
        End If
        If Not dtFeatureUsage Is Nothing AndAlso dtFeatureUsage.Rows.Count > 0 Then
            DebugLog(Now & " DSLS dtFeatureUsage count: " & dtFeatureUsage.Rows.Count.ToString)
        End If
        Try
            'Applicationlog (ApplicationLogTable)
            If connectionString <> String.Empty Then '<- USE_MDB
                ' dtDetailedLogTable is passed as both the table searched for lingering counts and
                ' the table of detailed rows to write.
                AppendToMDB(cnn1, dTimeStamp, lmstatError, dtDetailedLogTable, dtDetailedLogTable, dtFeatureUsage)
            ElseIf connectionStringServer <> String.Empty Then '------------------------
                AppendToSQLServer(sqlConn, dTimeStamp, lmstatError, dtDetailedLogTable, dtDetailedLogTable, dtFeatureUsage)
                '------------------------
            ElseIf connectionStringSQL <> String.Empty Then
                AppendToSQLServer(sqlConn, dTimeStamp, lmstatError, dtDetailedLogTable, dtDetailedLogTable, dtFeatureUsage)
            End If
        Catch ex As Exception
            ErrLog(Now & " Error in DSLS AppendTo1: " & ex.ToString)
        End Try

        Dim bDenied As Boolean
        Try
            If connectionString <> String.Empty Then '<- USE_MDB
                ' Denial rows are written one by one. Each helper catches its own failures and
                ' returns False, so the loop continues with the next row.
                For Each row As DataRow In dtDeniedLogTable.Rows
                    bDenied = MDB_AddDeniedUserLog(cnn1, row("UserName").ToString, row("UserHost").ToString, row("Feature").ToString, CType(row("FirstDenial"), DateTime), CType(row("LastDenial"), DateTime), CType(row("OUT"), DateTime), CType(row("Denials"), Int32))
                Next
            ElseIf Not connectionStringServer = String.Empty Or Not connectionStringSQL = String.Empty Then
                For Each row As DataRow In dtDeniedLogTable.Rows
                    bDenied = SQLServer_AddDeniedUserLog(sqlConn, row("UserName").ToString, row("UserHost").ToString, row("Feature").ToString, CType(row("FirstDenial"), DateTime), CType(row("LastDenial"), DateTime), CType(row("OUT"), DateTime), CType(row("Denials"), Int32))
                Next
            End If
        Catch ex As Exception
            ErrLog(Now & " Error in DSLS Denials: " & ex.ToString)
        End Try

        ' The connection closed here matches the one opened above: cnn1 for the MDB string,
        ' otherwise sqlConn.
        If connectionString <> String.Empty Then '<- USE_MDB
            MDB_CloseDB(cnn1)
        ElseIf connectionStringServer <> String.Empty Then '------------------------
            SQLServer_CloseDB(sqlConn)
            '------------------------
        ElseIf connectionStringSQL <> String.Empty Then
            SQLServer_CloseDB(sqlConn)
        End If

        dtFeatureUsage = Nothing
        dtDetailedLogTable = Nothing
        lmstatError = Nothing

    End Sub

    ''' <summary>
    ''' Writes one usage row per feature, with a lingering count, and then the detailed rows in one
    ''' transaction. Any error is logged and ends the method; one inside the transaction rolls it
    ''' back first.
    ''' </summary>
    Private Sub AppendToMDB(ByVal cnn1 As OleDbConnection, ByVal dTimeStamp As Date, ByVal lmstatError() As String, ByVal dtDetailedLogTableAll As DataTable, ByVal dtDetailedLogTableTmp As DataTable, ByVal dtFeatureUsage As DataTable)
        Dim dvFeatureUsage As DataView
        Dim dvDetailedLogTableTmp As DataView
        Dim dvDetailedLogTableAll As DataView
        Dim dr, dr1 As DataRowView
        Dim trans As OleDbTransaction
        Dim iAddcount As Integer
        Dim sServer As String

        Try
            ' Both views read the caller's tables directly, so the Licenses default assigned below
            ' changes the caller's rows as well.
            dvFeatureUsage = New DataView(dtFeatureUsage)
            ' Sorting by PortAtServer and Feature means usage rows are written grouped per server
            ' and feature.
            dvFeatureUsage.Sort = "PortAtServer,Feature"
            dvDetailedLogTableTmp = New DataView(dtDetailedLogTableTmp)
            dvDetailedLogTableAll = New DataView(dtDetailedLogTableAll)
            ' Store in log database
            For Each dr In dvFeatureUsage
                ' Usage rows with an empty Feature are skipped entirely and produce no log row.
                If dr.Item("Feature").ToString <> "" Then
                    iAddcount = 0
                    ' The lingering count is taken only for base features, meaning those without "
                    ' @ " in the name, and only when AvailableLicences has text. Otherwise
                    ' iAddcount stays 0.
                    If InStr(dr.Item("Feature").ToString, " @ ") = 0 And dr.Item("AvailableLicences").ToString <> "" Then
                        ' The filter matches the same PortAtServer and either the exact feature or
                        ' any variant of it followed by " @ ". For example, feature "ABC 1"
                        ' matches "ABC 1" and "ABC 1 @ x". Single quotes in the feature are
                        ' doubled for the filter syntax; PortAtServer is inserted as it stands.
                        dvDetailedLogTableAll.RowFilter = "PortAtServer LIKE '" & dr.Item("PortAtServer").ToString & "' AND " _
                        & "(Feature LIKE '" & dr.Item("Feature").ToString.Replace("'", "''") & "' OR " _
                        & "Feature LIKE '" & dr.Item("Feature").ToString.Replace("'", "''") & " @ *')"
                        For Each dr1 In dvDetailedLogTableAll
                            ' Each matched row whose LingerDate holds a date adds 1. For example,
                            ' three matches with two linger dates give iAddcount 2.
                            If IsDate(dr1.Item("LingerDate")) Then
                                iAddcount += 1
                            End If
                        Next
                    End If

                    ' The server is the text after the first '@' up to the first comma;
                    ' "5054@srv,b" gives "srv". A PortAtServer without '@' throws, and the outer
                    ' catch ends the whole method.
                    sServer = dr.Item("PortAtServer").ToString.Split("@")(1).Split(",")(0)
                    ' The parameter's value is replaced with the row's own time, so each usage row
                    ' is logged at its snapshot time.
                    dTimeStamp = CType(dr.Item("DateTime"), Date)
                    ' With no AvailableLicences text, the row is logged with 0 available and 0
                    ' lingering.
                    If dr.Item("AvailableLicences").ToString <> "" Then
                        MDB_AddToLog(cnn1, sServer, dTimeStamp, dr.Item("Feature").ToString, CInt(dr.Item("AvailableLicences")), CInt(dr.Item("UsedLicences")), iAddcount)
                    Else
                        MDB_AddToLog(cnn1, sServer, dTimeStamp, dr.Item("Feature").ToString, 0, CInt(dr.Item("UsedLicences")), 0)
                    End If
                End If
            Next

            ' Only the detailed rows run inside the transaction. The usage rows written above are
            ' already stored and stay even when this part rolls back.
            trans = cnn1.BeginTransaction()
            Try
                For Each dr In dvDetailedLogTableTmp
                    ' A missing Licenses value becomes 0 in the row itself, so the CInt below
                    ' cannot fail on it.
                    If IsDBNull(dr.Item("Licenses")) Or dr.Item("Licenses").ToString = "" Then
                        dr.Item("Licenses") = 0
                    End If
                    If dr.Item("LicenseSystem").ToString = "DSLS" Then
                        dTimeStamp = CType(dr.Item("SnapShotDate"), Date)
                    End If
                    ' Only rows with an empty Reserved value are written.
                    If dr.Item("Reserved").ToString = "" Then 'http://msdn.microsoft.com/en-us/library/fc2ty0xa(v=vs.80).aspx
                        ' An empty LingerDate is written as 1 Jan 1970 00:00. A row with a real
                        ' LingerDate is written with that date.
                        If dr.Item("LingerDate").ToString = "" Then
                            'Detailed (DetailedLogTable)
                            MDB_AddDetailedUserLog(cnn1, trans, dr.Item("Server").ToString, dr.Item("Feature").ToString, dr.Item("UserName").ToString, dr.Item("UserHost").ToString, CType(dr.Item("SnapShotDate"), Date), New Date(1970, 1, 1, 0, 0, 0), CType(dr.Item("CheckedOutDate"), Date), dr.Item("LicHandle").ToString, CInt(dr.Item("Licenses")))
                        Else
                            'Detailed (DetailedLogTable)
                            MDB_AddDetailedUserLog(cnn1, trans, dr.Item("Server").ToString, dr.Item("Feature").ToString, dr.Item("UserName").ToString, dr.Item("UserHost").ToString, CType(dr.Item("SnapShotDate"), Date), CType(dr.Item("LingerDate"), Date), CType(dr.Item("CheckedOutDate"), Date), dr.Item("LicHandle").ToString, CInt(dr.Item("Licenses")))
                        End If
                    End If
                Next
                trans.Commit()
            Catch
                ' A rollback discards every detailed row of this run; the error goes on to the
                ' Catch below, which logs it.
                trans.Rollback()
                Throw
            End Try
        Catch ex As Exception
            ErrLog(Now & " Error in DSLS AppendToMDB: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one usage row per feature with a lingering count, then the detailed rows inside one
    ''' ReadUncommitted transaction on sqlConn. Any error is logged and ends the method; an error
    ''' inside the transaction rolls it back first. Usage rows written before the transaction are
    ''' not undone.
    ''' </summary>
    Private Sub AppendToSQLServer(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal dTimeStamp As Date, ByVal lmstatError() As String, ByVal dtDetailedLogTableAll As DataTable, ByVal dtDetailedLogTableTmp As DataTable, ByVal dtFeatureUsage As DataTable)
        Dim dvFeatureUsage As DataView
        Dim dvDetailedLogTableTmp As DataView
        Dim dvDetailedLogTableAll As DataView
        Dim dr, dr1 As DataRowView
        Dim trans As SqlClient.SqlTransaction
        Dim cmd1 As SqlClient.SqlCommand
        Dim iAddcount As Integer
        Dim sServer As String

        Dim oFirstRow As Object
        Dim bUserDetails, bAppName, bHostDetails, bServerNames As Boolean
        Try
            dvFeatureUsage = New DataView(dtFeatureUsage)
            dvFeatureUsage.Sort = "PortAtServer,Feature"
            dvDetailedLogTableTmp = New DataView(dtDetailedLogTableTmp)
            dvDetailedLogTableAll = New DataView(dtDetailedLogTableAll)
            ' Unlike AppendToMDB, rows with an empty Feature are not skipped here.
            For Each dr In dvFeatureUsage

                iAddcount = 0
                If InStr(dr.Item("Feature").ToString, " @ ") = 0 And dr.Item("AvailableLicences").ToString <> "" Then
                    dvDetailedLogTableAll.RowFilter = "PortAtServer LIKE '" & dr.Item("PortAtServer").ToString & "' AND " _
                    & "(Feature LIKE '" & dr.Item("Feature").ToString.Replace("'", "''") & "' OR " _
                    & "Feature LIKE '" & dr.Item("Feature").ToString.Replace("'", "''") & " @ *')"
                    For Each dr1 In dvDetailedLogTableAll
                        If IsDate(dr1.Item("LingerDate")) Then
                            iAddcount += 1
                        End If
                    Next
                End If

                sServer = dr.Item("PortAtServer").ToString.Split("@")(1).Split(",")(0)
                dTimeStamp = CType(dr.Item("DateTime"), Date)
                If dr.Item("AvailableLicences").ToString <> "" Then
                    SQLServer_AddToLog(sqlConn, sServer, dTimeStamp, dr.Item("Feature").ToString, CInt(dr.Item("AvailableLicences")), CInt(dr.Item("UsedLicences")), iAddcount)
                Else
                    SQLServer_AddToLog(sqlConn, sServer, dTimeStamp, dr.Item("Feature").ToString, 0, CInt(dr.Item("UsedLicences")), 0)
                End If
            Next

            cmd1 = New SqlClient.SqlCommand()
            ' cmd1 is bound to the transaction, so the probes below and every detailed insert that
            ' uses cmd1 run inside it.
            trans = sqlConn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
            cmd1.Transaction = trans
            cmd1.Connection = sqlConn

            Try
                ' Each probe asks for the first row of a lookup table. ExecuteScalar returns
                ' Nothing only when the table has no rows, so each flag below is True for an empty
                ' table.
                cmd1.CommandText = "SELECT TOP(1) * FROM tblUserDetails"
                oFirstRow = cmd1.ExecuteScalar()
                bUserDetails = (oFirstRow Is Nothing)
                cmd1.CommandText = "SELECT TOP(1) * FROM tblHostDetails"
                oFirstRow = cmd1.ExecuteScalar()
                bHostDetails = (oFirstRow Is Nothing)
                cmd1.CommandText = "SELECT TOP(1) * FROM tblAppName"
                oFirstRow = cmd1.ExecuteScalar()
                bAppName = (oFirstRow Is Nothing)
                cmd1.CommandText = "SELECT TOP(1) * FROM tblServerNames"
                oFirstRow = cmd1.ExecuteScalar()
                bServerNames = (oFirstRow Is Nothing)

                For Each dr In dvDetailedLogTableTmp
                    If IsDBNull(dr.Item("Licenses")) Or dr.Item("Licenses").ToString = "" Then
                        dr.Item("Licenses") = 0
                    End If
                    If dr.Item("LicenseSystem").ToString = "DSLS" Then
                        ' For DSLS rows, the snapshot time written is the row's SnapShotDate. Any
                        ' other row reuses the last value of dTimeStamp: the last usage row's
                        ' DateTime, or the passed-in value when there were no usage rows.
                        dTimeStamp = CType(dr.Item("SnapShotDate"), Date)
                    End If
                    If dr.Item("Reserved").ToString = "" Then 'http://msdn.microsoft.com/en-us/library/fc2ty0xa(v=vs.80).aspx
                        If dr.Item("LingerDate").ToString = "" Then
                            'Detailed (DetailedLogTable)
                            SQLServer_AddDetailedUserLog(sqlConn, cmd1, dr.Item("Server").ToString, dr.Item("Feature").ToString, dr.Item("UserName").ToString, dr.Item("UserHost").ToString, dTimeStamp, New Date(1970, 1, 1, 0, 0, 0), CType(dr.Item("CheckedOutDate"), Date), dr.Item("LicHandle").ToString, CInt(dr.Item("Licenses")), bUserDetails, bHostDetails, bAppName, bServerNames)
                        Else
                            'Detailed (DetailedLogTable)
                            SQLServer_AddDetailedUserLog(sqlConn, cmd1, dr.Item("Server").ToString, dr.Item("Feature").ToString, dr.Item("UserName").ToString, dr.Item("UserHost").ToString, dTimeStamp, CType(dr.Item("LingerDate"), Date), CType(dr.Item("CheckedOutDate"), Date), dr.Item("LicHandle").ToString, CInt(dr.Item("Licenses")), bUserDetails, bHostDetails, bAppName, bServerNames)
                        End If
                    End If
                Next
                trans.Commit()
            Catch
                ' Rolling back discards every detailed row of this run. Throw then hands the error
                ' to the outer catch for logging.
                trans.Rollback()
                Throw
            End Try
        Catch ex As Exception
            ErrLog(Now & " Error in DSLS AppendToSQLServer: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Maps each character by its code: codes below 128 get 128 added and codes above 128 get 128
    ''' subtracted. Applying the function twice returns the input for those codes; for example, 65
    ''' becomes 193 and 193 becomes 65 again.
    ''' </summary>
    Private Function SimpleCrypt(ByVal Text As String) As String
        Dim i As Integer
        Dim ascch As String = ""
        For i = 1 To Len(Text)
            If Asc(Mid(Text, i, 1)) < 128 Then
                ascch = Asc(Mid(Text, i, 1)) + 128
            ElseIf Asc(Mid(Text, i, 1)) > 128 Then
                ascch = Asc(Mid(Text, i, 1)) - 128
            End If
            ' The Mid statement replaces the character in place in the local copy of Text. Text is
            ' passed ByVal, so the caller's string is unchanged.
            Mid(Text, i, 1) = Chr(ascch)
        Next i
        SimpleCrypt = Text
    End Function

    ''' <summary>
    ''' Resolves the host and returns the first IPv4 address in the DNS answer. It returns "" when
    ''' there is none or when a SocketException occurs; any other exception goes to the caller.
    ''' </summary>
    Public Function GetIPv4(ByVal host As String) As String
        Try
            Dim addresses() As Net.IPAddress = Net.Dns.GetHostEntry(host).AddressList
            For Each ad In addresses
                If ad.AddressFamily.ToString = "InterNetwork" Then
                    Return ad.ToString
                End If
            Next
        Catch e As Net.Sockets.SocketException
            Return ""
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Same as GetIPv4 but returns the first IPv6 address. Every exception type is caught and gives
    ''' "".
    ''' </summary>
    Public Function GetIPv6(ByVal host As String) As String
        Try
            Dim addresses() As Net.IPAddress = Net.Dns.GetHostEntry(host).AddressList
            For Each ad In addresses
                If ad.AddressFamily.ToString = "InterNetworkV6" Then
                    Return ad.ToString
                End If
            Next
        Catch e As Exception
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Pings the user host of each row that has a LingerDate and records OK or ERR with the row's
    ''' details. The record goes through cnn1 when it is set, otherwise through sqlConn; with
    ''' neither set, nothing is written.
    ''' </summary>
    Private Sub PingHosts(ByVal dtDetailedLogTable As DataTable)
        Dim dv As DataView
        Dim dr As DataRowView
        Dim sPingStatus As String
        Dim iPingLooped As Integer
        Dim strHostName As String
        Dim bPingOK As Boolean
        Try
            dv = New DataView(dtDetailedLogTable)
            ' The filter keeps only rows whose LingerDate is set. Rows with no LingerDate are
            ' never pinged.
            dv.RowFilter = "LingerDate Is Not Null"
            DebugLog(Now & " Number of rows with borrowed licenses: " & dv.Count)
            For Each dr In dv
                bPingOK = False
                strHostName = dr.Item("UserHost").ToString
                ' The loop runs exactly once. A ping that throws counts the same as one that
                ' fails.
                For iPingLooped = 1 To 1
                    Try
                        bPingOK = My.Computer.Network.Ping(strHostName)
                    Catch
                    End Try
                    If bPingOK Then Exit For
                Next iPingLooped
                If bPingOK Then
                    sPingStatus = "OK"
                Else
                    sPingStatus = "ERR"
                End If
                If Not IsNothing(cnn1) Then
                    MDB_AddTo_tblPingedHosts(cnn1, dr.Item("Server").ToString, dr.Item("Feature").ToString, dr.Item("UserName").ToString, dr.Item("UserHost").ToString, CDate(dr.Item("CheckedOutDate")), CDate(dr.Item("LingerDate")), CInt(dr.Item("LicHandle")), Now, sPingStatus)
                ElseIf Not IsNothing(sqlConn) Then
                    SQLServer_AddTo_tblPingedHosts(sqlConn, dr.Item("Server").ToString, dr.Item("Feature").ToString, dr.Item("UserName").ToString, dr.Item("UserHost").ToString, CDate(dr.Item("CheckedOutDate")), CDate(dr.Item("LingerDate")), CInt(dr.Item("LicHandle")), Now, sPingStatus)
                End If
            Next
            ' This clears only the local parameter; the caller's table is untouched.
            dtDetailedLogTable = Nothing
        Catch ex As Exception
            ErrLog(Now & " Error in DSLS PingHosts: " & ex.ToString)
        End Try
        DebugLog(Now & " DSLS PingHosts output ready")
    End Sub


    ''' <summary>
    ''' Inserts one denial row through OleDb and returns True only when the insert succeeds. A
    ''' failure is passed to DebugLog with the command text, and the function returns False.
    ''' </summary>
    Function MDB_AddDeniedUserLog(ByVal cnn1 As OleDbConnection, ByVal sUserName As String, ByVal sUserHost As String, _
                                  ByVal sFeature As String, ByVal dFirstDenial As DateTime, ByVal dLastDenial As DateTime, _
                                  ByVal dOUT As DateTime, ByVal iDenied As Integer) As Boolean
        Dim cmd As New OleDbCommand
        cmd.Connection = cnn1
        MDB_AddDeniedUserLog = False
        Try
            ' OleDb binds ? placeholders by position, not by name, so the parameters must be added
            ' in exactly the column order listed.
            cmd.CommandText = "INSERT INTO tblDeniedUserLog " _
            & "(UserName,HostName,AppName,FirstDenial,LastDenial,OUT,Denials) " _
            & "Values (?,?,?,?,?,?,?)"
            cmd.Parameters.AddWithValue("@UserName", sUserName)
            cmd.Parameters.AddWithValue("@HostName", sUserHost)
            cmd.Parameters.AddWithValue("@AppName", sFeature)
            ' Each date is cut to the whole minute; for example, 10:15:42 is stored as 10:15:00.
            cmd.Parameters.Add("@FirstDenial", OleDbType.Date).Value = New DateTime(dFirstDenial.Year, dFirstDenial.Month, dFirstDenial.Day, dFirstDenial.Hour, dFirstDenial.Minute, 0)
            cmd.Parameters.Add("@LastDenial", OleDbType.Date).Value = New DateTime(dLastDenial.Year, dLastDenial.Month, dLastDenial.Day, dLastDenial.Hour, dLastDenial.Minute, 0)
            cmd.Parameters.Add("@OUT", OleDbType.Date).Value = New DateTime(dOUT.Year, dOUT.Month, dOUT.Day, dOUT.Hour, dOUT.Minute, 0)
            cmd.Parameters.Add("@Denials", OleDbType.Integer).Value = iDenied
            cmd.ExecuteNonQuery()
            MDB_AddDeniedUserLog = True
        Catch ex As Exception
            DebugLog(Now & " Error 3 in MDB_AddDeniedUserLog: " & ex.ToString)
            DebugLog(Now & " Error 3 in MDB_AddDeniedUserLog: " & cmd.CommandText)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one denial row into SQL Server and returns True only when the insert succeeds. Dates
    ''' are raised to a fixed floor and cut to the whole minute before binding.
    ''' </summary>
    Function SQLServer_AddDeniedUserLog(ByVal sqlConn As System.Data.SqlClient.SqlConnection, ByVal sUserName As String, ByVal sUserHost As String, _
                                  ByVal sFeature As String, ByVal dFirstDenial As DateTime, ByVal dLastDenial As DateTime, _
                                  ByVal dOUT As DateTime, ByVal iDenied As Integer) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = sqlConn
        ' Any date before 1 Jan 2001, such as Date.MinValue, is raised to that date. This keeps it
        ' inside the range of SQL Server's datetime type, which starts in 1753.
        If dFirstDenial < New Date(2001, 1, 1) Then dFirstDenial = New Date(2001, 1, 1)
        If dLastDenial < New Date(2001, 1, 1) Then dLastDenial = New Date(2001, 1, 1)
        If dOUT < New Date(2001, 1, 1) Then dOUT = New Date(2001, 1, 1)
        SQLServer_AddDeniedUserLog = False
        Try
            ' SET LANGUAGE us_english runs in the same batch, so the session's date handling is
            ' fixed before the insert.
            cmd.CommandText = "SET LANGUAGE us_english; INSERT INTO tblDeniedUserLog " _
            & "(UserName,HostName,AppName,FirstDenial,LastDenial,OUT,Denials) " _
            & "Values (@UserName,@HostName,@AppName,@FirstDenial,@LastDenial,@OUT,@Denials)"
            cmd.Parameters.AddWithValue("@UserName", sUserName)
            cmd.Parameters.AddWithValue("@HostName", sUserHost)
            cmd.Parameters.AddWithValue("@AppName", sFeature)
            cmd.Parameters.Add("@FirstDenial", SqlDbType.DateTime).Value = New DateTime(dFirstDenial.Year, dFirstDenial.Month, dFirstDenial.Day, dFirstDenial.Hour, dFirstDenial.Minute, 0)
            cmd.Parameters.Add("@LastDenial", SqlDbType.DateTime).Value = New DateTime(dLastDenial.Year, dLastDenial.Month, dLastDenial.Day, dLastDenial.Hour, dLastDenial.Minute, 0)
            cmd.Parameters.Add("@OUT", SqlDbType.DateTime).Value = New DateTime(dOUT.Year, dOUT.Month, dOUT.Day, dOUT.Hour, dOUT.Minute, 0)
            cmd.Parameters.Add("@Denials", SqlDbType.Int).Value = iDenied
            cmd.ExecuteNonQuery()
            SQLServer_AddDeniedUserLog = True
        Catch ex As SqlClient.SqlException
            ' 2627 is SQL Server's error for a violated PRIMARY KEY or UNIQUE constraint. A
            ' duplicate denial is therefore skipped without logging, while other SQL errors go to
            ' the error log. Both cases return False.
            If ex.Number <> 2627 Then ErrLog(Now & " Error in SQLServer_AddDeniedUserLog: " & ex.ToString)
        Catch ex As Exception
            DebugLog(Now & " Error 3 in SQLServer_AddDeniedUserLog: " & ex.ToString)
            DebugLog(Now & " Error 3 in SQLServer_AddDeniedUserLog: " & cmd.CommandText)
        End Try
    End Function
End Class
