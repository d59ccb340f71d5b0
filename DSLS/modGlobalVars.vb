' Holds settings shared across the program (logging switches, SQL connection text, open
' transactions, ping and email settings) and provides two file loggers. Both loggers read a temp
' folder from the registry key in sRegLoc, fall back to the system temp path, and append one line
' per call. Each logger writes nothing until other code sets its switch, bDebugLog or bErrorLog.
Imports System.Diagnostics.Process
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO


Module modGlobalVars
    Public bRunQuietly As Boolean
    ''' <summary>
    ''' Starts True so the first ErrLog call of a run writes a version header line before the
    ''' message, after which ErrLog clears it.
    ''' </summary>
    Public bFirstErrorInSession As Boolean = True
    Public bDetailedLog, bDetailedInOutLog As Boolean
    Public iInterval As Integer
    Public sStarttime As String
    Public bErrorLog As Boolean
    Public sLogFile As String
    Public strSQLServer As String = String.Empty
    Public strSqlServerWithoutPswd As String = String.Empty


    Public sMDBFile As String
    Public myTrans As OleDbTransaction
    Public mySQLTrans As SqlTransaction
    Public bDebugLog As Boolean = False
    Public sRegLoc As String = "HKEY_LOCAL_MACHINE\SOFTWARE\FENROTOR World\FENROTOR FlexReport Core"
    Public sPingHosts As String
    Public sHostIPtimes As String
    Public iHostIPday As Integer

    Public sHostIPtime As String
    Public dHostIPday As Date
    Public EmailSentTime As Date
    Public EmailSSL As Boolean
    Public EmailSentTimeUrgent As Date
    Public EmailMessage As String = ""
    Public EmailMessageUrgent As String = ""
    Public EmailInterval As Integer = 0
    Public EmailIntervalUrgent As Integer = 0
    Public EmailIntervalEnabled As Integer = 0
    Public EmailIntervalUrgentEnabled As Integer = 0
    Public EmailFrom As String = ""
    Public EmailTo As String = ""
    Public EmailSubject As String = ""
    Public EmailSubjectUrgent As String = ""
    Public EmailSMTP As String = ""
    Public EmailSMTPCredentials As Integer = 0
    Public EmailSMTPport As Integer = 0
    Public EmailSMTPUserName As String = ""
    Public EmailSMTPPW As String = ""

    Public iPing As Integer = 0

    Sub DebugLog(ByVal ErrorMessage As String)
        'Writes the errormessage to file.
        Try
            If bDebugLog = True Then
                Dim sTempDir As String
                sTempDir = CStr(My.Computer.Registry.GetValue(sRegLoc, "temp", ""))
                ' A missing key or value gives Nothing or the empty default, and both compare
                ' equal to Nothing in VB, so the system temp path is used.
                If sTempDir = Nothing Then
                    sTempDir = System.IO.Path.GetTempPath
                Else
                    ' Expands variables such as %TEMP% and trims every trailing backslash before
                    ' adding one, so the file name can be appended directly.
                    sTempDir = System.IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(sTempDir)).TrimEnd("\"c) & "\"
                End If
                My.Computer.FileSystem.WriteAllText(sTempDir & "FENROTORFlexReportDSLSDebug.log", ErrorMessage & vbNewLine, True)
            End If
        Catch
        End Try
    End Sub

    Sub ErrLog(ByVal ErrorMessage As String)
        'Writes the errormessage to file.
        Try
            If bErrorLog = True Then
                Dim sTempDir As String
                sTempDir = CStr(My.Computer.Registry.GetValue(sRegLoc, "temp", ""))
                If sTempDir = Nothing Then
                    sTempDir = System.IO.Path.GetTempPath
                Else
                    sTempDir = System.IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(sTempDir)).TrimEnd("\"c) & "\"
                End If

                If bFirstErrorInSession = True Then
                    ' If ProductVersion does not parse, the exception is swallowed before
                    ' bFirstErrorInSession is cleared, so the header is tried again on the next
                    ' call.
                    Dim MyVersion As System.Version = New System.Version(Application.ProductVersion)
                    My.Computer.FileSystem.WriteAllText(sTempDir & "FENROTORFlexReport.log", Now() & " FENROTORFlexReport.exe file version: " & MyVersion.Major & "." & MyVersion.Minor & "." & MyVersion.Build & vbNewLine, True)
                    bFirstErrorInSession = False
                End If
                ' Any failure here or above is swallowed by the empty Catch, so logging never
                ' raises to the caller.
                My.Computer.FileSystem.WriteAllText(sTempDir & "FENROTORFlexReport.log", ErrorMessage & vbNewLine, True)
            End If
        Catch
        End Try
    End Sub

End Module
