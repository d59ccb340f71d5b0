' Holds the database routines for two back ends: a Jet .mdb file reached through OleDb and a SQL
' Server database reached through SqlClient. The open functions return a live connection. Callers
' pass it into the schema, insert and snapshot functions and later hand it to the matching close
' function; no connection or command is kept at module level. The schema routines create tables
' and patch older layouts, and they swallow failed DDL so they can run again on a database that
' already has the tables. The insert routines write usage rows into the log and detailed log
' tables and also register each user, host, application and server name in its lookup table. The
' Get/Put pairs read and rewrite tblUserDetailedLogPrev as a DataTable that holds the previous
' snapshot.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ComponentModel

Module modADONET
    Dim strDefaultDatabase As String = String.Empty
    Dim strSqlServer As String = String.Empty
    Dim strSqlServerWithoutPswd As String = String.Empty

#Region "MDB - ADO"
    ''' <summary>
    ''' Returns an open Jet 4.0 OleDb connection to the given .mdb path, and the caller owns it and
    ''' closes it with MDB_CloseDB. A missing file or any failure while opening hits End, which
    ''' stops the whole process at once, so this function never returns Nothing or an unopened
    ''' connection.
    ''' </summary>
    Function MDB_OpenDB(ByVal sMDBFile As String) As OleDbConnection
        Try
            If Not File.Exists(sMDBFile) Then
                'MDB file does not exist
                End
            End If
        Catch ex As System.Exception
            End
        End Try
        Try
            Dim strConnString As String
            strConnString = "Provider=Microsoft.Jet.OLEDB.4.0;"
            strConnString &= "Data Source = " & sMDBFile
            'Database and login information 
            'Create a connection object
            MDB_OpenDB = New OleDbConnection(strConnString)
            'Open the connection
            MDB_OpenDB.Open()
        Catch ex As System.Exception
            End
        End Try
    End Function
    ''' <summary>
    ''' Close errors are swallowed, so a connection that is Nothing or already closed returns
    ''' quietly.
    ''' </summary>
    Sub MDB_CloseDB(ByVal cnn1 As OleDbConnection)
        Try
            cnn1.Close()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Creates the denial log table with a primary key over all seven columns, so a row is refused
    ''' as a duplicate only when it matches in every field. Both statements share one Try: when the
    ''' table already exists, CREATE TABLE throws and the index is not attempted, which leaves an
    ''' existing file unchanged.
    ''' </summary>
    Sub ADO_create_tblDeniedUserLog(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            ' WITH COMPRESSION turns on Jet's Unicode compression for the text column and does not
            ' change the stored values.
            cmd.CommandText = "CREATE TABLE tblDeniedUserLog (UserName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "HostName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "AppName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "FirstDenial date, LastDenial date, OUT date, Denials INTEGER)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblDeniedUserLog (UserName, HostName, AppName, FirstDenial, LastDenial, OUT, Denials) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the ping result table with no index, so duplicate rows are accepted, and an existing
    ''' table makes the statement fail silently.
    ''' </summary>
    Sub ADO_create_tblPingedHosts(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblPingedHosts (ServerName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "UserName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "UserHost nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "AppName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                                                        "CheckedOutDate date, LingerDate date, LicHandle INTEGER, " & _
                                                        "PingDate date, PingResult nvarchar(100) WITH COMPRESSION)"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    Sub ADO_create_tblHostDetails(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblHostDetails (HostName nvarchar(100) WITH COMPRESSION NOT NULL," & _
                                                            "HostDescription1 nvarchar(255) WITH COMPRESSION," & _
                                                            "HostDescription2 nvarchar(255) WITH COMPRESSION," & _
                                                            "HostIPv4 nvarchar(15) WITH COMPRESSION," & _
                                                            "HostIPv6 nvarchar(39) WITH COMPRESSION)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblHostDetails (HostName) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the user lookup table keyed on UserName; as with tblHostDetails, the key turns a
    ''' repeat insert of the same user into an exception that the callers swallow.
    ''' </summary>
    Sub ADO_create_tblUserDetails(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblUserDetails (UserName nvarchar(100) WITH COMPRESSION NOT NULL," & _
                                                            "UserDescription1 nvarchar(255) WITH COMPRESSION," & _
                                                            "UserDescription2 nvarchar(255) WITH COMPRESSION," & _
                                                            "UserDescription3 nvarchar(255) WITH COMPRESSION)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblUserDetails (UserName) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the detailed log table or upgrades one from an older layout. The primary index
    ''' defindex spans date, server, user, host, app, checkout date and LicHandle, so the same
    ''' checkout recorded twice at the same DateField is refused, and the insert functions catch
    ''' that refusal. ID is a Jet COUNTER that the engine numbers.
    ''' </summary>
    Sub ADO_create_tblUserDetailedLog(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblUserDetailedLog (ServerName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                              "UserName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                              "UserHost nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                              "AppName nvarchar(100) WITH COMPRESSION NOT NULL, " & _
                              "DateField date, " & _
                              "LingerDate date, " & _
                              "CheckedOutDate date, " & _
                              "LicHandle INTEGER, " & _
                              "Licenses INTEGER, " & _
                              "ID COUNTER, " & _
                              "ProjectID INTEGER)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX defindex ON tblUserDetailedLog (DateField, ServerName, UserName, UserHost, AppName, CheckedOutDate,LicHandle) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
            ' The CREATE fails when the table exists, which leads here. Each column that may be
            ' missing is added in its own Try, so a column already there does not stop the others.
            ' After that, defindex is dropped and rebuilt so it covers LicHandle.
            Try
                Try
                    cmd.CommandText = "ALTER TABLE tblUserDetailedLog ADD COLUMN LicHandle INTEGER"
                    cmd.ExecuteNonQuery()
                Catch ex2 As System.Exception

                End Try
                Try
                    cmd.CommandText = "ALTER TABLE tblUserDetailedLog ADD COLUMN Licenses INTEGER"
                    cmd.ExecuteNonQuery()
                Catch ex2 As System.Exception
                End Try
                Try
                    cmd.CommandText = "ALTER TABLE tblUserDetailedLog ADD COLUMN ID COUNTER"
                    cmd.ExecuteNonQuery()
                Catch ex2 As System.Exception
                End Try
                Try
                    cmd.CommandText = "ALTER TABLE tblUserDetailedLog ADD COLUMN ProjectID INTEGER"
                    cmd.ExecuteNonQuery()
                Catch ex2 As System.Exception
                End Try
                ' The drop and the recreate share the outer Try, so if the drop fails the recreate
                ' is skipped and the old index stays as it was.
                cmd.CommandText = "DROP INDEX defindex ON tblUserDetailedLog"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE INDEX defindex ON tblUserDetailedLog (DateField, ServerName, UserName, UserHost, AppName, CheckedOutDate,LicHandle) WITH PRIMARY"
                cmd.ExecuteNonQuery()
            Catch ex2 As System.Exception
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Creates the previous-snapshot table without NOT NULL or any index, so rows may repeat and
    ''' any column may be empty. CheckedOutDateOrg and LicenseSystem are the columns that the Get
    ''' and Put snapshot functions read and write beyond the detailed log's set.
    ''' </summary>
    Sub ADO_create_tblUserDetailedLogPrev(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblUserDetailedLogPrev (ServerName nvarchar(100) WITH COMPRESSION, " & _
                              "UserName nvarchar(100) WITH COMPRESSION, " & _
                              "UserHost nvarchar(100) WITH COMPRESSION, " & _
                              "AppName nvarchar(100) WITH COMPRESSION, " & _
                              "DateField date, " & _
                              "LingerDate date, " & _
                              "CheckedOutDate date, LicHandle INTEGER, Licenses INTEGER, " & _
                              "CheckedOutDateOrg date, " & _
                              "LicenseSystem nvarchar(100) WITH COMPRESSION, " & _
                              "ProjectID INTEGER)"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
            ' On an existing table, LicenseSystem and ProjectID are added each in its own Try, so
            ' one that is already present does not block the other.
            Try
                cmd.CommandText = "ALTER TABLE tblUserDetailedLogPrev ADD LicenseSystem nvarchar(100) WITH COMPRESSION"
                cmd.ExecuteNonQuery()
            Catch ex2 As System.Exception
            End Try
            Try
                cmd.CommandText = "ALTER TABLE tblUserDetailedLogPrev ADD COLUMN ProjectID INTEGER"
                cmd.ExecuteNonQuery()
            Catch ex2 As System.Exception
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Creates the application group table keyed on its name; when the table already exists, the
    ''' index step is skipped along with the failed CREATE.
    ''' </summary>
    Sub ADO_create_tblAppGroups(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblAppGroups (AppGroupName nvarchar(100) WITH COMPRESSION NOT NULL,Description nvarchar(255) WITH COMPRESSION,MaxLic INTEGER)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblAppGroups (AppGroupName) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Links applications to groups; the composite key on AppGroupName and AppName lets one app
    ''' belong to many groups but only once to each.
    ''' </summary>
    Sub ADO_create_tblAppGroupsJunction(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblAppGroupsJunction (AppGroupName nvarchar(100) WITH COMPRESSION NOT NULL,AppName nvarchar(100) WITH COMPRESSION NOT NULL)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblAppGroupsJunction (AppGroupName,AppName) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the server group table keyed on its name, in the same way as tblAppGroups.
    ''' </summary>
    Sub ADO_create_tblServerGroups(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblServerGroups (ServerGroupName nvarchar(100) WITH COMPRESSION NOT NULL,Description nvarchar(255) WITH COMPRESSION,MaxLic INTEGER)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblServerGroups (ServerGroupName) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Links servers to server groups; the composite key lets one server be in many groups but only
    ''' once in each.
    ''' </summary>
    Sub ADO_create_tblServerGroupsJunction(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblServerGroupsJunction (ServerGroupName nvarchar(100) WITH COMPRESSION NOT NULL,ServerName nvarchar(100) WITH COMPRESSION NOT NULL)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryKey ON tblServerGroupsJunction (ServerGroupName,ServerName) WITH PRIMARY"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the wildcard table with no index, so the same wildcard row can be stored more than
    ''' once.
    ''' </summary>
    Sub ADO_create_tblWildcard(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblWildcard (ItemType nvarchar(10) WITH COMPRESSION NOT NULL,Wildcard nvarchar(100) WITH COMPRESSION NOT NULL,ItemGroup nvarchar(100) WITH COMPRESSION NOT NULL)"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the project table: Jet numbers ProjectID, IsActive defaults to 1, and a unique index
    ''' on Project refuses a second project with the same name. The index name is bracketed because
    ''' UNIQUE is a reserved word in Jet SQL. All three statements share one Try, so on an existing
    ''' table none of the indexes are touched.
    ''' </summary>
    Sub ADO_create_tblProjects(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "CREATE TABLE tblProjects (ProjectID AUTOINCREMENT,Project nvarchar(50) WITH COMPRESSION NOT NULL,IsActive smallint DEFAULT 1)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX PrimaryID ON tblProjects (ProjectID) WITH PRIMARY"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX [unique] ON tblProjects (Project) WITH UNIQUE"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Brings an older tblAppName up to the current columns. Each statement has its own Try because
    ''' ALTER TABLE ADD COLUMN throws when the column exists, and that failure must not skip the
    ''' later steps. The two ALTER COLUMN steps widen AppName and Description to 255 characters
    ''' before the UPDATE trims both, so ' CAD ' is stored as 'CAD' and then matches the exact
    ''' AppName comparisons in the NoLog lookups.
    ''' </summary>
    Sub ADO_AppendTo_tblAppName(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "ALTER TABLE tblAppName ADD COLUMN EmailNotificationLicensesMax INTEGER"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblAppName ADD COLUMN EmailNotificationDenials YESNO"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblAppName ADD COLUMN MaxLic INTEGER"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblAppName ADD COLUMN PriceFactorPerHour REAL"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblAppName ADD COLUMN DisplayAsUser YESNO DEFAULT 0"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblAppName ALTER COLUMN AppName TEXT(255);"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblAppName ALTER COLUMN Description TEXT(255);"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "UPDATE tblAppName SET tblAppName.AppName = Trim([AppName]), tblAppName.Description = Trim([Description]);"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Adds MaxLic and EmailNotificationPing to tblServerNames, each on its own, so one existing
    ''' column does not block the other.
    ''' </summary>
    Sub ADO_AppendTo_tblServerNames(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "ALTER TABLE tblServerNames ADD COLUMN MaxLic INTEGER"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblServerNames ADD COLUMN EmailNotificationPing YESNO"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Adds MaxLic to tblGroups and to tblHostGroups; the second runs even when the first table
    ''' already has the column or is missing.
    ''' </summary>
    Sub ADO_AppendTo_tblGroups(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "ALTER TABLE tblGroups ADD COLUMN MaxLic INTEGER"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblHostGroups ADD COLUMN MaxLic INTEGER"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Reads column metadata for the table named log from the Jet schema rowset. It converts
    ''' MaxLic, UsedLic and Linger to INTEGER when their reported type differs. Columns already
    ''' INTEGER are left as they are, so a repeat run issues no ALTER.
    ''' </summary>
    Sub ADO_Update_Log(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Dim i As Integer
        Dim dt As DataTable

        Try
            ' The restriction array is catalog, schema, table and column; only the table is fixed,
            ' so every column of log comes back as one row each.
            dt = cnn1.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, "log", Nothing})
            For i = 0 To dt.Rows.Count - 1
                If dt.Rows(i)("COLUMN_NAME").ToString = "MaxLic" Then
                    ' DATA_TYPE holds the column's OleDbType code, so comparing it with
                    ' OleDbType.Integer picks out the columns whose type must change.
                    If dt.Rows(i)("DATA_TYPE") <> Data.OleDb.OleDbType.Integer Then
                        cmd.CommandText = "ALTER TABLE log ALTER COLUMN MaxLic INTEGER"
                        cmd.ExecuteNonQuery()
                    End If
                End If
                If dt.Rows(i)("COLUMN_NAME").ToString = "UsedLic" Then
                    If dt.Rows(i)("DATA_TYPE") <> Data.OleDb.OleDbType.Integer Then
                        cmd.CommandText = "ALTER TABLE log ALTER COLUMN UsedLic INTEGER"
                        cmd.ExecuteNonQuery()
                    End If
                End If
                If dt.Rows(i)("COLUMN_NAME").ToString = "Linger" Then
                    If dt.Rows(i)("DATA_TYPE") <> Data.OleDb.OleDbType.Integer Then
                        cmd.CommandText = "ALTER TABLE log ALTER COLUMN Linger INTEGER"
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next
        Catch ex As OleDbException
            ' Only OleDbException is caught and shown in a message box, and any other exception
            ' type propagates to the caller. A failed ALTER ends the loop, so later columns are
            ' not checked.
            MsgBox("The log table could not be updated: " & ex.ErrorCode & " " & ex.ToString, vbExclamation)
        End Try

    End Sub
    ''' <summary>
    ''' Decides whether a feature is logged: it returns False only when tblAppName has a row for
    ''' sAppName whose NoLog converts to True. With no matching row, ExecuteScalar gives Nothing,
    ''' which converts to False, so unknown apps are logged. A NoLog value that cannot convert to
    ''' Boolean, such as DBNull, throws, and the catch also returns True.
    ''' </summary>
    Function MDB_LogFeature(ByVal cnn1 As OleDbConnection, ByVal sAppName As String, Optional ByVal myTrans As OleDbTransaction = Nothing) As Boolean
        Dim cmd As New OleDbCommand
        Dim bNoLog As Boolean
        cmd.Connection = cnn1
        ' A connection with a pending transaction runs a command only inside it.
        cmd.Transaction = myTrans
        Try
            ' Single quotes are doubled so that a name like O'Brien stays one string literal in
            ' the SQL text.
            cmd.CommandText = "SELECT NoLog FROM tblAppName WHERE AppName='" & sAppName.Replace("'", "''") & "'"
            bNoLog = cmd.ExecuteScalar
            Return Not bNoLog
        Catch ex As System.Exception
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Writes one checkout row to tblUserDetailedLog and registers its names in the four lookup
    ''' tables, all on cnn1 inside myTrans. It returns True only when the detailed row is inserted.
    ''' When NoLog excludes the feature, it returns False before writing anything.
    ''' </summary>
    Function MDB_AddDetailedUserLog(ByVal cnn1 As OleDbConnection, ByVal myTrans As OleDbTransaction, ByVal sServerName As String, ByVal sFeature As String, ByVal sUserName As String, ByVal sUserHost As String, ByVal dDateDateField As Date, ByVal dDateLingerDate As Date, ByVal dDateCheckedOutDate As Date, ByVal sLicHandle As String, ByVal iMultLic As Integer) As Boolean
        If MDB_LogFeature(cnn1, sFeature, myTrans) = False Then Exit Function

        Dim cmd As New OleDbCommand
        cmd.Connection = cnn1
        cmd.Transaction = myTrans

        ' A LingerDate of 1970-01-01 00:00 means no linger date: the first INSERT leaves the
        ' LingerDate column out so it stays empty, and the second INSERT stores it.
        If dDateLingerDate = New Date(1970, 1, 1, 0, 0, 0) Then
            Try
                ' Dates go in as Jet #...# literals in year-first yyyy-MM-dd HH:mm:ss form.
                ' LicHandle is the positional ? parameter, because OleDb binds by order and
                ' ignores the @LicHandle name.
                cmd.CommandText = "INSERT INTO tblUserDetailedLog (ServerName,UserName,UserHost,AppName,DateField,CheckedOutDate,LicHandle,Licenses) Values ('" & sServerName.Replace("'", "''") & "','" & sUserName.Replace("'", "''") & "','" & sUserHost.Replace("'", "''") & "','" & sFeature.Replace("'", "''") & "',#" & Format(dDateDateField, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dDateCheckedOutDate, "yyyy-MM-dd HH:mm:ss") & "#,?," & CStr(iMultLic) & ")"
                cmd.Parameters.AddWithValue("@LicHandle", sLicHandle)
                cmd.ExecuteNonQuery()
                MDB_AddDetailedUserLog = True
            Catch ex As System.Exception
                ' For these two error numbers the function returns False at once and skips the
                ' lookup inserts below. For any other failure the result stays False, but
                ' execution falls through to them.
                If Err.Number = -2147467259 Or Err.Number = 5 Then 'Unique index violation error or Rollback because of a DeadLock
                    Return False
                End If
            Finally
                ' Parameters are cleared so the same command can run the lookup INSERTs below,
                ' which have no placeholder.
                cmd.Parameters.Clear()
            End Try
        Else
            Try
                cmd.CommandText = "INSERT INTO tblUserDetailedLog (ServerName,UserName,UserHost,AppName,DateField,LingerDate,CheckedOutDate,LicHandle,Licenses) Values ('" & sServerName.Replace("'", "''") & "','" & sUserName.Replace("'", "''") & "','" & sUserHost.Replace("'", "''") & "','" & sFeature.Replace("'", "''") & "',#" & Format(dDateDateField, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dDateLingerDate, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dDateCheckedOutDate, "yyyy-MM-dd HH:mm:ss") & "#,?," & CStr(iMultLic) & ")"
                cmd.Parameters.AddWithValue("@LicHandle", sLicHandle)
                cmd.ExecuteNonQuery()
                MDB_AddDetailedUserLog = True
            Catch ex As System.Exception
                If Err.Number = -2147467259 Or Err.Number = 5 Then 'Unique index violation error or Rollback because of a DeadLock
                    Return False
                End If
            Finally
                cmd.Parameters.Clear()
            End Try
        End If

        ' Each lookup insert stands alone. tblUserDetails and tblHostDetails are keyed on the
        ' name, so a user or host already stored throws and is ignored, which leaves one row per
        ' name. These run inside myTrans, so they commit or roll back together with the detailed
        ' row.
        Try 'add to tblUserDetails, tblHostDetails, tblAppName, tblServerNames
            cmd.CommandText = "INSERT INTO tblUserDetails (UserName) Values ('" & sUserName.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "INSERT INTO tblHostDetails (HostName) Values ('" & sUserHost.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "INSERT INTO tblAppName (AppName) Values ('" & sFeature.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "INSERT INTO tblServerNames (ServerName) Values ('" & sServerName.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Function
    ''' <summary>
    ''' Records one license usage sample in the log table. The application and server names are
    ''' first inserted into their lookup tables, and an insert that throws leaves the new-name flag
    ''' False. It returns True when the row is written or is skipped for the 1970 timestamp. It
    ''' returns False when NoLog excludes the app or the insert hits one of the two error numbers,
    ''' and any other insert failure runs End. An empty app name returns False with nothing written.
    ''' </summary>
    Function MDB_AddToLog(ByVal cnn1 As OleDbConnection, ByVal sServerName As String, ByVal dDateTime As Date, ByVal sAppName As String, ByVal iMaxLic As Integer, ByVal iUsedLic As Integer, ByVal iLinger As Integer) As Boolean
        If sAppName = "" Then Exit Function
        Dim cmd As New OleDbCommand
        Dim bNewName As Boolean
        Dim bNoLog As Boolean
        cmd.Connection = cnn1
        Try
            cmd.CommandText = "INSERT INTO tblAppName (AppName) Values ('" & sAppName.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
            bNewName = True
        Catch ex As System.Exception
            bNewName = False 'Unique index violation error
        End Try
        ' The server insert below sets bNewName too, so the app's is kept for the NoLog lookup.
        Dim bNewAppName As Boolean = bNewName
        Try
            cmd.CommandText = "INSERT INTO tblServerNames (ServerName) Values ('" & sServerName.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
            bNewName = True
        Catch ex As System.Exception
            bNewName = False 'Unique index violation error
        End Try
        ' A 1970-01-01 00:00 timestamp registers the names and stops there, returning True without
        ' writing a log row.
        If dDateTime = New Date(1970, 1, 1, 0, 0, 0) Then Return True
        ' The NoLog lookup is skipped when the app name is new.
        If bNewAppName = False Then
            Try
                cmd.CommandText = "SELECT NoLog FROM tblAppName WHERE AppName='" & sAppName.Replace("'", "''") & "'"
                bNoLog = cmd.ExecuteScalar
                If bNoLog Then Return False
            Catch ex As System.Exception
            End Try
        End If
        Try
            ' [DateTime] is bracketed because DATETIME is a Jet SQL keyword; the three counts are
            ' written as plain integer text.
            cmd.CommandText = "INSERT INTO log (ServerName,[DateTime],AppName,MaxLic,UsedLic,Linger) Values ('" & sServerName.Replace("'", "''") & "',#" & Format(dDateTime, "yyyy-MM-dd HH:mm:ss") & "#,'" & sAppName.Replace("'", "''") & "'," & CStr(iMaxLic) & "," & CStr(iUsedLic) & "," & CStr(iLinger) & ")"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
            If Err.Number = -2147467259 Or Err.Number = 5 Then 'Unique index violation error or Rollback because of a DeadLock
                Return False
            Else
                End
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads tblUserDetailedLogPrev into a new DataTable named LogTable with sixteen columns,
    ''' mapping ServerName to Server, AppName to Feature and DateField to SnapShotDate.
    ''' PortAtServer, Port, Display and LicenseType get empty text, and Reserved is left unset.
    ''' Columns added without a type are String, so Licenses comes back as text, for example 3 as
    ''' "3".
    ''' </summary>
    Function MDBGetLogTablePrev(ByVal cnn1 As OleDbConnection) As DataTable
        Try
            Dim dt As DataTable
            Dim dr As DataRow
            dt = New DataTable("LogTable")
            dt.Columns.Add("PortAtServer")
            dt.Columns.Add("Server")
            dt.Columns.Add("Port")
            dt.Columns.Add("UserName")
            dt.Columns.Add("UserHost")
            dt.Columns.Add("Display")
            dt.Columns.Add("Feature")
            dt.Columns.Add("SnapShotDate", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("LingerDate", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("CheckedOutDate", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("LicHandle", System.Type.GetType("System.Int32"))
            dt.Columns.Add("Reserved")
            dt.Columns.Add("LicenseType")
            dt.Columns.Add("Licenses")
            dt.Columns.Add("CheckedOutDateOrg", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("LicenseSystem")

            Dim oleCmd As New OleDbCommand
            oleCmd.Connection = cnn1
            oleCmd.CommandText = "SELECT * FROM tblUserDetailedLogPrev"
            ' A missing column such as LicenseSystem throws while reading, so the function returns
            ' Nothing, with the reader closed. Callers must check for Nothing.
            Using reader As OleDbDataReader = oleCmd.ExecuteReader
                While reader.Read
                    dr = dt.NewRow
                    dr.Item("PortAtServer") = ""
                    dr.Item("Port") = ""
                    ' Reader values are copied by column name, so column order in the table does
                    ' not matter, but SELECT * must return every name read here.
                    dr.Item("Server") = reader("ServerName")
                    dr.Item("Feature") = reader("AppName")
                    dr.Item("SnapShotDate") = reader("DateField")
                    dr.Item("UserName") = reader("UserName")
                    dr.Item("UserHost") = reader("UserHost")
                    dr.Item("Display") = ""
                    dr.Item("CheckedOutDate") = reader("CheckedOutDate")
                    ' A database null is copied as DBNull into the typed date columns, which
                    ' accept it; the Put functions test for it with IsDBNull.
                    dr.Item("LingerDate") = reader("LingerDate")
                    dr.Item("LicHandle") = reader("LicHandle")
                    dr.Item("LicenseType") = ""
                    dr.Item("Licenses") = reader("Licenses")
                    dr.Item("CheckedOutDateOrg") = reader("CheckedOutDateOrg")
                    dr.Item("LicenseSystem") = reader("LicenseSystem")
                    dt.Rows.Add(dr)
                End While
            End Using
            Return dt
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes the rows of tblUserDetailedLogPrev whose LicenseSystem is RLM, then inserts every
    ''' row of dtLogTable whatever its LicenseSystem, so rows from other systems already stored stay
    ''' in place. dtLogTable must carry the columns that MDBGetLogTablePrev builds. It returns True
    ''' when the delete and the loop finish; a row whose own insert fails is skipped silently and
    ''' does not change the result.
    ''' </summary>
    Function MDBPutLogTablePrev(ByVal cnn1 As OleDbConnection, ByVal dtLogTable As DataTable) As Boolean
        Dim cmd As New OleDbCommand
        cmd.Connection = cnn1
        Dim lastTime As Date
        Dim dSnapShotDate As Date
        Try
            Dim i As Integer
            ' Jet accepts DELETE * and reads the double-quoted value as text. No transaction is
            ' used, so rows inserted before a failure remain.
            cmd.CommandText = "DELETE * FROM tblUserDetailedLogPrev WHERE LicenseSystem=""RLM"""
            cmd.ExecuteNonQuery()
            For i = 0 To dtLogTable.Rows.Count - 1
                ' A missing snapshot time takes the current time. The chosen value is written both
                ' as DateField and, through lastTime, as CheckedOutDateOrg, so a row stamped
                ' 14:00:05 holds 14:00:05 in both columns.
                If IsDBNull(dtLogTable.Rows(i).Item("SnapShotDate")) Then
                    dSnapShotDate = Now
                Else
                    dSnapShotDate = dtLogTable.Rows(i).Item("SnapShotDate")
                End If
                lastTime = dSnapShotDate
                ' An empty LingerDate, or one equal to 1970-01-01 00:00, takes the first INSERT,
                ' which leaves LingerDate out. Or does not short-circuit, so AndAlso is what keeps
                ' the date comparison from running on DBNull.
                If IsDBNull(dtLogTable.Rows(i).Item("LingerDate")) = True Or (Not IsDBNull(dtLogTable.Rows(i).Item("LingerDate")) AndAlso dtLogTable.Rows(i).Item("LingerDate") = New Date(1970, 1, 1, 0, 0, 0)) Then
                    Try
                        ' Licenses goes in through the ? placeholder, bound by position, while
                        ' LicHandle and the dates are written into the SQL text.
                        cmd.CommandText = "INSERT INTO tblUserDetailedLogPrev (ServerName,UserName,UserHost,AppName,DateField,CheckedOutDate,LicHandle,Licenses,CheckedOutDateOrg,LicenseSystem) Values ('" & dtLogTable.Rows(i).Item("Server").ToString.Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserName").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserHost").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("Feature").Replace("'", "''") & "',#" & Format(dSnapShotDate, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dtLogTable.Rows(i).Item("CheckedOutDate"), "yyyy-MM-dd HH:mm:ss") & "#," & dtLogTable.Rows(i).Item("LicHandle").ToString & ",?,#" & Format(lastTime, "yyyy-MM-dd HH:mm:ss") & "#,'" & dtLogTable.Rows(i).Item("LicenseSystem").Replace("'", "''") & "')"
                        cmd.Parameters.AddWithValue("@Licenses", dtLogTable.Rows(i).Item("Licenses"))
                        cmd.ExecuteNonQuery()
                    Catch ex As System.Exception
                    Finally
                        cmd.Parameters.Clear()
                    End Try
                Else
                    Try
                        cmd.CommandText = "INSERT INTO tblUserDetailedLogPrev (ServerName,UserName,UserHost,AppName,DateField,LingerDate,CheckedOutDate,LicHandle,Licenses,CheckedOutDateOrg,LicenseSystem) Values ('" & dtLogTable.Rows(i).Item("Server").ToString.Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserName").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserHost").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("Feature").Replace("'", "''") & "',#" & Format(dSnapShotDate, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dtLogTable.Rows(i).Item("LingerDate"), "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dtLogTable.Rows(i).Item("CheckedOutDate"), "yyyy-MM-dd HH:mm:ss") & "#," & dtLogTable.Rows(i).Item("LicHandle").ToString & ",?,#" & Format(lastTime, "yyyy-MM-dd HH:mm:ss") & "#,'" & dtLogTable.Rows(i).Item("LicenseSystem").Replace("'", "''") & "')"
                        cmd.Parameters.AddWithValue("@Licenses", dtLogTable.Rows(i).Item("Licenses"))
                        cmd.ExecuteNonQuery()
                    Catch ex As System.Exception
                    Finally
                        cmd.Parameters.Clear()
                    End Try
                End If
                ' Registers the row's user, host, application and server names, once per row, as
                ' MDB_AddDetailedUserLog does; a user or host already present makes its insert
                ' throw and be ignored.
                Try 'add to tblUserDetails, tblHostDetails, tblAppName, tblServerNames
                    cmd.CommandText = "INSERT INTO tblUserDetails (UserName) Values ('" & dtLogTable.Rows(i).Item("UserName").Replace("'", "''") & "')"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "INSERT INTO tblHostDetails (HostName) Values ('" & dtLogTable.Rows(i).Item("UserHost").Replace("'", "''") & "')"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "INSERT INTO tblAppName (AppName) Values ('" & dtLogTable.Rows(i).Item("Feature").Replace("'", "''") & "')"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "INSERT INTO tblServerNames (ServerName) Values ('" & dtLogTable.Rows(i).Item("Server").Replace("'", "''") & "')"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
            Next
            MDBPutLogTablePrev = True
        Catch ex As System.Exception
        End Try
    End Function

#End Region


#Region "SQL Server - ADO"
    ''' <summary>
    ''' Opens a SqlClient connection from the full connection string, and the caller owns it and
    ''' closes it with SQLServer_CloseDB. Any failure, such as an unreachable server, runs End and
    ''' stops the process, so a connection this function returns is open.
    ''' </summary>
    Function SQLServer_OpenDB(ByVal strConnString As String) As SqlClient.SqlConnection
        Try
            'Create a connection object
            SQLServer_OpenDB = New SqlClient.SqlConnection(strConnString)
            'Open the connection
            SQLServer_OpenDB.Open()

        Catch ex As System.Exception
            End
        End Try
    End Function
    ''' <summary>
    ''' Close errors are swallowed, so a connection that is Nothing or already closed returns
    ''' quietly.
    ''' </summary>
    Sub SQLServer_CloseDB(ByVal sqlConn As SqlClient.SqlConnection)
        Try
            sqlConn.Close()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Adds DisplayAsUser as a bit column defaulting to 0, then a named default constraint for it.
    ''' Both statements share one Try, so once the column exists the ADD fails and the constraint
    ''' step is not tried.
    ''' </summary>
    Sub SQLServer_AppendTo_tblAppName(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "ALTER TABLE tblAppName ADD DisplayAsUser bit DEFAULT 0"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER TABLE tblAppName ADD CONSTRAINT DF_tblAppName_DisplayAsUser  DEFAULT ((0)) FOR DisplayAsUser"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates the same wildcard table as the Jet version without the compression clause; it has no
    ''' index, and an existing table makes the statement fail silently.
    ''' </summary>
    Sub SQLServer_create_tblWildcard(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "CREATE TABLE tblWildcard (ItemType nvarchar(10) NOT NULL,Wildcard nvarchar(100) NOT NULL,ItemGroup nvarchar(100) NOT NULL)"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates tblProjects with an IDENTITY key that starts at 1 and steps by 1. It adds a named
    ''' default of 1 for IsActive, which is NOT NULL, so an INSERT that omits IsActive stores 1
    ''' instead of failing. The unique index on Project has its own Try, so it is still attempted
    ''' when the table already exists.
    ''' </summary>
    Sub SQLServer_create_tblProjects(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "CREATE TABLE tblProjects (ProjectID int IDENTITY(1,1) NOT NULL CONSTRAINT PKeyMyId PRIMARY KEY,Project nvarchar(50) NOT NULL,IsActive smallint NOT NULL)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER TABLE tblProjects ADD  CONSTRAINT DF_tblProjects_IsActive  DEFAULT ((1)) FOR IsActive"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "CREATE UNIQUE INDEX unique1 ON tblProjects (Project)"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Adds a nullable ProjectID column to tblUserDetailedLog, and ignores the error raised when it
    ''' already exists.
    ''' </summary>
    Sub SQLServer_AppendTo_tblUserDetailedLog(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "ALTER TABLE tblUserDetailedLog ADD ProjectID int"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Adds a nullable ProjectID column to tblUserDetailedLogPrev, and ignores the error raised
    ''' when it already exists.
    ''' </summary>
    Sub SQLServer_AppendTo_tblUserDetailedLogPrev(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "ALTER TABLE tblUserDetailedLogPrev ADD ProjectID int"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' First adds MaxLic to tblHostGroups. Then, for tblGroups and tblHostGroups in turn, it asks
    ''' sys.identity_columns whether the id column is an identity column. ExecuteScalar returns
    ''' Nothing when no such row exists, and only then is the key dropped, the column dropped and
    ''' re-added as IDENTITY(1,1), and the primary key rebuilt on it. A column that is already an
    ''' identity is left alone, so a repeat run changes nothing.
    ''' </summary>
    Sub SQLServer_AppendTo_tblHostGroups(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        'tblHostGroups
        Try
            cmd.CommandText = "ALTER TABLE tblHostGroups ADD MaxLic int"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

        Try
            cmd.CommandText = "SELECT [name] FROM [sys].[identity_columns] WHERE OBJECT_NAME([object_id]) = 'tblGroups' AND [name]='GroupId'"
            Dim oIdentityColumn As Object = cmd.ExecuteScalar
            If oIdentityColumn = Nothing Then
                ' Each step has its own Try, so a missing constraint or column does not stop the
                ' rebuild. The re-added identity column gives existing rows new values counted
                ' from 1, so earlier GroupId values are not kept.
                Try
                    'tblGroups
                    cmd.CommandText = "Alter Table tblGroups Drop CONSTRAINT PK_tblGroups"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "Alter Table tblGroups Drop Column GroupId"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "ALTER TABLE tblGroups ADD GroupId int IDENTITY(1,1) NOT NULL"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    ' The index options listed are the SQL Server defaults written out, and the
                    ' key is clustered on the new identity column.
                    cmd.CommandText = "ALTER TABLE tblGroups WITH NOCHECK ADD CONSTRAINT PK_tblGroups PRIMARY KEY CLUSTERED (GroupId ASC) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
            End If
        Catch ex As System.Exception
        End Try

        Try 'tblHostGroups - Drop and add column HostGroupId because the formar column HostGroupId was not set as "Is Identity". Without "Is Identity" the "Add Members Per Drag & Drop" does not work 
            cmd.CommandText = "SELECT [name] FROM [sys].[identity_columns] WHERE OBJECT_NAME([object_id]) = 'tblHostGroups' AND [name]='HostGroupId'"
            Dim oIdentityColumn As Object = cmd.ExecuteScalar
            ' Runs the same rebuild as for tblGroups, applied to HostGroupId and PK_tblHostGroups.
            If oIdentityColumn = Nothing Then
                Try
                    'tblHostGroups
                    cmd.CommandText = "Alter Table tblHostGroups Drop CONSTRAINT PK_tblHostGroups"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "Alter Table tblHostGroups Drop Column HostGroupId"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "ALTER TABLE tblHostGroups ADD HostGroupId int IDENTITY(1,1) NOT NULL"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    cmd.CommandText = "ALTER TABLE tblHostGroups WITH NOCHECK ADD CONSTRAINT PK_tblHostGroups PRIMARY KEY CLUSTERED (HostGroupId ASC) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]"
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
            End If
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Gives the same outcome as MDB_LogFeature on SQL Server: False only for an app whose NoLog is
    ''' true, and True for no row or a failed lookup.
    ''' </summary>
    Function SQLServer_LogFeature(ByVal sqlConn As SqlClient.SqlConnection, ByVal sAppName As String, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = sqlConn
        ' A connection with a pending transaction runs a command only inside it.
        cmd.Transaction = sqlTrans
        Dim bNoLog As Boolean
        Try
            cmd.CommandText = "SELECT NoLog FROM tblAppName WHERE AppName='" & sAppName.Replace("'", "''") & "'"
            bNoLog = cmd.ExecuteScalar
            Return Not bNoLog
        Catch
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Adds the IPv4 and IPv6 columns to an older Jet tblHostDetails, each on its own, so one
    ''' existing column does not block the other.
    ''' </summary>
    Sub ADO_AppendTo_tblHostDetails(ByVal cnn1 As OleDbConnection)

        'Command Object
        Dim cmd As New OleDbCommand

        'Connection Object
        cmd.Connection = cnn1

        Try
            cmd.CommandText = "ALTER TABLE tblHostDetails ADD COLUMN HostIPv4 nvarchar(15) WITH COMPRESSION"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try
        Try
            cmd.CommandText = "ALTER TABLE tblHostDetails ADD COLUMN HostIPv6 nvarchar(39) WITH COMPRESSION"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
        End Try

    End Sub
    ''' <summary>
    ''' Sets the two address columns of the SQL Server tblHostDetails to nvarchar(15) and
    ''' nvarchar(39). Only SqlException is caught, and if the first ALTER fails the second is
    ''' skipped.
    ''' </summary>
    Sub SQLServer_AppendTo_tblHostDetails(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "ALTER TABLE tblHostDetails ALTER COLUMN HostIPv4 nvarchar(15)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER TABLE tblHostDetails ALTER COLUMN HostIPv6 nvarchar(39)"
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
        End Try

    End Sub
    ''' <summary>
    ''' Creates the work tables UserDetailedLogTemp and SamplingInterval and two nonclustered
    ''' indexes on the first; an existing UserDetailedLogTemp gets the ProjectID column added
    ''' instead. Each step has its own Try, so the indexes are attempted whatever happened to the
    ''' tables, and a repeat run leaves them as they are.
    ''' </summary>
    Sub SQLServer_create_UserDetailedLogTemp(ByVal sqlConn As SqlClient.SqlConnection)

        'Command Object
        Dim cmd As New SqlClient.SqlCommand

        'Connection Object
        cmd.Connection = sqlConn

        Try
            cmd.CommandText = "CREATE TABLE UserDetailedLogTemp (ServerName nvarchar(100) NULL, UserName nvarchar(100) NULL, UserHost nvarchar(100) NULL, AppName nvarchar(100) NULL, DateField datetime NULL, LingerValue int NULL, Licenses int NULL, ID int NULL, ProjectID int NULL)"
            cmd.ExecuteNonQuery()
        Catch ex As System.Exception
            Try 'Alter table
                cmd.CommandText = "ALTER TABLE UserDetailedLogTemp ADD ProjectID int NULL"
                cmd.ExecuteNonQuery()
            Catch
            End Try
        End Try
        Try
            cmd.CommandText = "CREATE TABLE SamplingInterval (SamplingInterval int NULL)"
            cmd.ExecuteNonQuery()
        Catch
        End Try
        Try
            cmd.CommandText = "CREATE NONCLUSTERED INDEX [IDIndex] ON [dbo].[UserDetailedLogTemp] ([ID])"
            cmd.ExecuteNonQuery()
        Catch
        End Try
        Try
            cmd.CommandText = "CREATE NONCLUSTERED INDEX [IX_UserDetailedLogTemp] ON [dbo].[UserDetailedLogTemp] ([ServerName] ASC,[AppName] ASC,[DateField] ASC,[Licenses] ASC,[LingerValue] ASC,[UserHost] ASC,[UserName] ASC)"
            cmd.ExecuteNonQuery()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The caller's sqlCmd supplies the connection and any transaction for every insert. sqlConn is
    ''' used only for the NoLog lookup, which runs on a separate command in sqlCmd's transaction.
    ''' </summary>
    Function SQLServer_AddDetailedUserLog(ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlCmd As SqlClient.SqlCommand, ByVal sServerName As String, ByVal sFeature As String, ByVal sUserName As String, ByVal sUserHost As String, ByVal dDateDateField As Date, ByVal dDateLingerDate As Date, ByVal dDateCheckedOutDate As Date, ByVal sLicHandle As String, ByVal iMultLic As Integer, ByVal btblUserDetailsEmpty As Boolean, ByVal btblHostDetailsEmpty As Boolean, ByVal btblAppNameEmpty As Boolean, ByVal btblServerNamesEmpty As Boolean) As Boolean
        ' A NoLog exclusion returns False before anything is written. The detailed row is inserted
        ' through sqlCmd, so it joins whatever transaction the caller set there. The result is
        ' True only when that INSERT succeeds, and the lookup-table inserts run in either case.
        If SQLServer_LogFeature(sqlConn, sFeature, sqlCmd.Transaction) = False Then Exit Function
        Dim sName As String
        Try
            If dDateLingerDate = New Date(1970, 1, 1, 0, 0, 0) Then
                Try
                    ' SET LANGUAGE us_english fixes the session date order, so the server converts
                    ' the yyyy-MM-dd HH:mm:ss text as year, month, day whatever the login's
                    ' default language; LicHandle is the only value bound as a parameter.
                    sqlCmd.CommandText = "SET LANGUAGE us_english; INSERT INTO tblUserDetailedLog (ServerName,UserName,UserHost,AppName,DateField,CheckedOutDate,LicHandle,Licenses) Values ('" & sServerName.Replace("'", "''") & "','" & sUserName.Replace("'", "''") & "','" & sUserHost.Replace("'", "''") & "','" & sFeature.Replace("'", "''") & "','" & Format(dDateDateField, "yyyy-MM-dd HH:mm:ss") & "','" & Format(dDateCheckedOutDate, "yyyy-MM-dd HH:mm:ss") & "',@LicHandle," & CStr(iMultLic) & ")"
                    sqlCmd.Parameters.AddWithValue("@LicHandle", sLicHandle)
                    sqlCmd.ExecuteNonQuery()
                    SQLServer_AddDetailedUserLog = True
                Catch ex As SqlException
                    If ex.Number = 2627 Then 'Unique index violation error
                    Else
                    End If
                Catch ex As System.Exception
                Finally
                    ' Parameters are cleared because sqlCmd is reused below for the lookup
                    ' inserts, which have no parameters.
                    sqlCmd.Parameters.Clear()
                End Try
            Else
                Try
                    sqlCmd.CommandText = "SET LANGUAGE us_english; INSERT INTO tblUserDetailedLog (ServerName,UserName,UserHost,AppName,DateField,LingerDate,CheckedOutDate,LicHandle,Licenses) Values ('" & sServerName.Replace("'", "''") & "','" & sUserName.Replace("'", "''") & "','" & sUserHost.Replace("'", "''") & "','" & sFeature.Replace("'", "''") & "','" & Format(dDateDateField, "yyyy-MM-dd HH:mm:ss") & "','" & Format(dDateLingerDate, "yyyy-MM-dd HH:mm:ss") & "','" & Format(dDateCheckedOutDate, "yyyy-MM-dd HH:mm:ss") & "',@LicHandle," & CStr(iMultLic) & ")"
                    sqlCmd.Parameters.AddWithValue("@LicHandle", sLicHandle)
                    sqlCmd.ExecuteNonQuery()
                    SQLServer_AddDetailedUserLog = True
                Catch ex As SqlException
                    If ex.Number = 2627 Then 'Unique index violation error
                    Else
                    End If
                Catch ex As System.Exception
                Finally
                    sqlCmd.Parameters.Clear()
                End Try
            End If
            ' The Empty flags come from the caller. On a table with no rows, INSERT ... SELECT
            ' TOP(1) ... FROM the same table produces no row, so the first name must go in with
            ' plain VALUES. Once the table has a row, the SELECT yields the name once, and only
            ' when NOT EXISTS finds no row with that name. With tblUserDetails holding user A,
            ' adding user B inserts one row and adding user A again inserts none.
            Try 'add to tblUserDetails, tblHostDetails, tblAppName, tblServerNames
                sName = sUserName.Replace("'", "''")
                If btblUserDetailsEmpty Then
                    sqlCmd.CommandText = "INSERT INTO tblUserDetails (UserName) VALUES ('" & sName & "')"
                    ' The flag is a ByVal copy, so clearing it affects only this call and the
                    ' caller keeps its own value.
                    btblUserDetailsEmpty = False
                Else
                    sqlCmd.CommandText = "INSERT INTO tblUserDetails (UserName) SELECT TOP(1) '" & sName & "' FROM tblUserDetails WHERE NOT EXISTS (SELECT 1 FROM tblUserDetails WHERE UserName='" & sName & "')"
                End If
                sqlCmd.ExecuteNonQuery()
            Catch ex As System.Exception
            End Try
            Try
                sName = sUserHost.Replace("'", "''")
                If btblHostDetailsEmpty Then
                    sqlCmd.CommandText = "INSERT INTO tblHostDetails (HostName) VALUES ('" & sName & "')"
                    btblHostDetailsEmpty = False
                Else
                    sqlCmd.CommandText = "INSERT INTO tblHostDetails (HostName) SELECT TOP(1) '" & sName & "' FROM tblHostDetails WHERE NOT EXISTS (SELECT 1 FROM tblHostDetails WHERE HostName='" & sName & "')"
                End If
                sqlCmd.ExecuteNonQuery()
            Catch ex As System.Exception
            End Try
            Try
                sName = sFeature.Replace("'", "''")
                If btblAppNameEmpty Then
                    ' New applications get NoLog = 0 explicitly, so the NoLog lookup reads 0
                    ' rather than NULL.
                    sqlCmd.CommandText = "INSERT INTO tblAppName (AppName,NoLog) VALUES ('" & sName & "',0)"
                    btblAppNameEmpty = False
                Else
                    sqlCmd.CommandText = "INSERT INTO tblAppName (AppName,NoLog) SELECT TOP(1) '" & sName & "',0 FROM tblAppName WHERE NOT EXISTS (SELECT 1 FROM tblAppName WHERE AppName='" & sName & "')"
                End If
                sqlCmd.ExecuteNonQuery()
            Catch ex As SqlException
                If ex.Number = 2627 Then 'Unique index violation error
                Else
                End If
            Catch ex As System.Exception
            End Try
            Try
                sName = sServerName.Replace("'", "''")
                If btblServerNamesEmpty Then
                    sqlCmd.CommandText = "INSERT INTO tblServerNames (ServerName) VALUES ('" & sName & "')"
                    btblServerNamesEmpty = False
                Else
                    sqlCmd.CommandText = "INSERT INTO tblServerNames (ServerName) SELECT TOP(1) '" & sName & "' FROM tblServerNames WHERE NOT EXISTS (SELECT 1 FROM tblServerNames WHERE ServerName='" & sName & "')"
                End If
                sqlCmd.ExecuteNonQuery()
            Catch ex As SqlException
                If ex.Number = 2627 Then 'Unique index violation error
                Else
                End If
            Catch ex As System.Exception
            End Try
        Catch ex As System.Exception
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as MDB_AddToLog on SQL Server: register the names, return True for a
    ''' 1970 timestamp, return False for NoLog apps, then insert the log row. The app is added with
    ''' NoLog = 0, and a duplicate log row (error 2627) is ignored and still returns True. Other SQL
    ''' errors go to ErrLog and return False, so only a non-SQL exception can reach End. An empty
    ''' app name returns False.
    ''' </summary>
    Function SQLServer_AddToLog(ByVal sqlConn As SqlClient.SqlConnection, ByVal sServerName As String, ByVal dDateTime As Date, ByVal sAppName As String, ByVal iMaxLic As Integer, ByVal iUsedLic As Integer, ByVal iLinger As Integer) As Boolean
        If sAppName = "" Then Exit Function
        Dim bNewName As Boolean
        Dim bNoLog As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = sqlConn
        Try
            cmd.CommandText = "INSERT INTO tblAppName (AppName,NoLog) Values ('" & sAppName.Replace("'", "''") & "',0)"
            cmd.ExecuteNonQuery()
            bNewName = True
        Catch ex As SqlException
            bNewName = False 'Unique index violation error
            If ex.Number = 2627 Then 'Unique index violation error
            Else
            End If
        Catch ex As System.Exception
            bNewName = False 'Unique index violation error
        End Try
        ' The server insert below sets bNewName too, so the app's is kept for the NoLog lookup.
        Dim bNewAppName As Boolean = bNewName
        Try
            cmd.CommandText = "INSERT INTO tblServerNames (ServerName) Values ('" & sServerName.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
            bNewName = True
        Catch ex As SqlException
            bNewName = False 'Unique index violation error
            If ex.Number = 2627 Then 'Unique index violation error
            Else
            End If
        Catch ex As System.Exception
        End Try
        If dDateTime = New Date(1970, 1, 1, 0, 0, 0) Then Return True
        If bNewAppName = False Then
            Try
                cmd.CommandText = "SELECT NoLog FROM tblAppName WHERE AppName='" & sAppName.Replace("'", "''") & "'"
                bNoLog = cmd.ExecuteScalar
                If bNoLog Then Return False
            Catch
            End Try
        End If
        Try
            ' The log row is inserted outside any transaction, with the session language set for
            ' the date text as in SQLServer_AddDetailedUserLog.
            cmd.CommandText = "SET LANGUAGE us_english; INSERT INTO log (ServerName,[DateTime],AppName,MaxLic,UsedLic,Linger) Values ('" & sServerName.Replace("'", "''") & "','" & Format(dDateTime, "yyyy-MM-dd HH:mm:ss") & "','" & sAppName.Replace("'", "''") & "'," & CStr(iMaxLic) & "," & CStr(iUsedLic) & "," & CStr(iLinger) & ")"
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number = 2627 Then 'Unique index violation error
            Else
                ErrLog(Now & " Error in SQLServer_AddToLog: " & ex.ToString)
                Return False
            End If
        Catch ex As System.Exception
            If Err.Number = -2147467259 Or Err.Number = 5 Then 'Unique index violation error or Rollback because of a DeadLock
                Return False
            Else
                End
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Performs the same load as MDBGetLogTablePrev over a SqlDataReader, with the same sixteen
    ''' columns and mapping, and returns Nothing on any error, including a missing column.
    ''' </summary>
    Function SQLServer_GetLogTablePrev(ByVal sqlConn As SqlClient.SqlConnection) As DataTable
        Try
            Dim dt As DataTable
            Dim dr As DataRow
            dt = New DataTable("LogTable")
            dt.Columns.Add("PortAtServer")
            dt.Columns.Add("Server")
            dt.Columns.Add("Port")
            dt.Columns.Add("UserName")
            dt.Columns.Add("UserHost")
            dt.Columns.Add("Display")
            dt.Columns.Add("Feature")
            dt.Columns.Add("SnapShotDate", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("LingerDate", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("CheckedOutDate", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("LicHandle", System.Type.GetType("System.Int32"))
            dt.Columns.Add("Reserved")
            dt.Columns.Add("LicenseType")
            dt.Columns.Add("Licenses")
            dt.Columns.Add("CheckedOutDateOrg", System.Type.GetType("System.DateTime"))
            dt.Columns.Add("LicenseSystem")

            Dim SQLCmd As New SqlClient.SqlCommand
            SQLCmd.Connection = sqlConn
            SQLCmd.CommandText = "SELECT * FROM tblUserDetailedLogPrev"
            ' Using closes the reader even when a read throws, before the catch returns Nothing.
            Using SqlRead As SqlClient.SqlDataReader = SQLCmd.ExecuteReader
                While SqlRead.Read
                    dr = dt.NewRow
                    dr.Item("PortAtServer") = ""
                    dr.Item("Port") = ""
                    dr.Item("Server") = SqlRead("ServerName")
                    dr.Item("Feature") = SqlRead("AppName")
                    dr.Item("SnapShotDate") = SqlRead("DateField")
                    dr.Item("UserName") = SqlRead("UserName")
                    dr.Item("UserHost") = SqlRead("UserHost")
                    dr.Item("Display") = ""
                    dr.Item("CheckedOutDate") = SqlRead("CheckedOutDate")
                    dr.Item("LingerDate") = SqlRead("LingerDate")
                    dr.Item("LicHandle") = SqlRead("LicHandle")
                    dr.Item("LicenseType") = ""
                    dr.Item("Licenses") = SqlRead("Licenses")
                    dr.Item("CheckedOutDateOrg") = SqlRead("CheckedOutDateOrg")
                    dr.Item("LicenseSystem") = SqlRead("LicenseSystem")
                    dt.Rows.Add(dr)
                End While
            End Using
            Return dt
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the previous snapshot inside one transaction. It deletes every row except those
    ''' whose LicenseSystem is SPLM, inserts every row of dtLogTable, registers the names in the
    ''' lookup tables, then commits. mySQLTrans is overwritten by a transaction begun here, so a
    ''' transaction the caller passes is not used, and the connection must have none pending or
    ''' BeginTransaction throws. It returns True only after the commit.
    ''' </summary>
    Function SQLServer_PutLogTablePrev(ByVal sqlConn As SqlClient.SqlConnection, ByVal mySQLTrans As SqlClient.SqlTransaction, ByVal dtLogTable As DataTable) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = sqlConn
        Dim lastTime As Date
        Dim dSnapShotDate As Date
        Dim s As String
        Dim bNewUserName As Boolean
        Dim bNewHostName As Boolean
        Dim bNewAppName As Boolean
        Dim bNewServerName As Boolean
        Try
            ' ReadUncommitted lets the probes and inserts below read rows that other sessions have
            ' not yet committed.
            mySQLTrans = sqlConn.BeginTransaction(Data.IsolationLevel.ReadUncommitted)
            cmd.Transaction = mySQLTrans
            Dim oFirstRow As Object
            ' Each probe fetches the first column of any one row, and Nothing means the table is
            ' empty. That sets the flag telling the loop to use plain VALUES for its first insert
            ' into that table.
            cmd.CommandText = "SELECT TOP(1) * FROM tblUserDetails"
            oFirstRow = cmd.ExecuteScalar
            bNewUserName = (oFirstRow Is Nothing)
            cmd.CommandText = "SELECT TOP(1) * FROM tblHostDetails"
            oFirstRow = cmd.ExecuteScalar
            bNewHostName = (oFirstRow Is Nothing)
            cmd.CommandText = "SELECT TOP(1) * FROM tblAppName"
            oFirstRow = cmd.ExecuteScalar
            bNewAppName = (oFirstRow Is Nothing)
            cmd.CommandText = "SELECT TOP(1) * FROM tblServerNames"
            oFirstRow = cmd.ExecuteScalar
            bNewServerName = (oFirstRow Is Nothing)

            Dim i As Integer
            ' The rows kept are those whose LicenseSystem is exactly SPLM. NULLs need the Is Null
            ' test because a comparison with <> does not match them.
            cmd.CommandText = "DELETE FROM tblUserDetailedLogPrev WHERE LicenseSystem Is Null OR LicenseSystem='JTBPM' OR LicenseSystem<>'SPLM'"
            cmd.ExecuteNonQuery()
            For i = 0 To dtLogTable.Rows.Count - 1
                ' Snapshot time and linger handling match MDBPutLogTablePrev: a DBNull time
                ' becomes Now and is written as both DateField and CheckedOutDateOrg, and an empty
                ' or 1970 LingerDate leaves that column out.
                If IsDBNull(dtLogTable.Rows(i).Item("SnapShotDate")) Then
                    dSnapShotDate = Now
                Else
                    dSnapShotDate = dtLogTable.Rows(i).Item("SnapShotDate")
                End If
                lastTime = dSnapShotDate
                If IsDBNull(dtLogTable.Rows(i).Item("LingerDate")) = True Or (Not IsDBNull(dtLogTable.Rows(i).Item("LingerDate")) AndAlso dtLogTable.Rows(i).Item("LingerDate") = New Date(1970, 1, 1, 0, 0, 0)) Then
                    Try
                        ' Dates are quoted strings read under us_english instead of Jet #...#
                        ' literals, and Licenses is bound as @Licenses, which SqlClient matches by
                        ' name.
                        cmd.CommandText = "SET LANGUAGE us_english; INSERT INTO tblUserDetailedLogPrev (ServerName,UserName,UserHost,AppName,DateField,CheckedOutDate,LicHandle,Licenses,CheckedOutDateOrg,LicenseSystem) Values ('" & dtLogTable.Rows(i).Item("Server").ToString.Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserName").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserHost").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("Feature").Replace("'", "''") & "','" & Format(dSnapShotDate, "yyyy-MM-dd HH:mm:ss") & "','" & Format(dtLogTable.Rows(i).Item("CheckedOutDate"), "yyyy-MM-dd HH:mm:ss") & "'," & dtLogTable.Rows(i).Item("LicHandle").ToString & ",@Licenses,'" & Format(lastTime, "yyyy-MM-dd HH:mm:ss") & "','" & dtLogTable.Rows(i).Item("LicenseSystem").Replace("'", "''") & "')"
                        cmd.Parameters.AddWithValue("@Licenses", dtLogTable.Rows(i).Item("Licenses"))
                        cmd.ExecuteNonQuery()
                    Catch ex As SqlException
                        If ex.Number = 2627 Then 'Unique index violation error
                        Else
                        End If
                    Catch ex As System.Exception
                    Finally
                        cmd.Parameters.Clear()
                    End Try
                Else
                    Try
                        cmd.CommandText = "SET LANGUAGE us_english; INSERT INTO tblUserDetailedLogPrev (ServerName,UserName,UserHost,AppName,DateField,LingerDate,CheckedOutDate,LicHandle,Licenses,CheckedOutDateOrg,LicenseSystem) Values ('" & dtLogTable.Rows(i).Item("Server").ToString.Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserName").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("UserHost").Replace("'", "''") & "','" & dtLogTable.Rows(i).Item("Feature").Replace("'", "''") & "','" & Format(dSnapShotDate, "yyyy-MM-dd HH:mm:ss") & "','" & Format(dtLogTable.Rows(i).Item("LingerDate"), "yyyy-MM-dd HH:mm:ss") & "','" & Format(dtLogTable.Rows(i).Item("CheckedOutDate"), "yyyy-MM-dd HH:mm:ss") & "'," & dtLogTable.Rows(i).Item("LicHandle").ToString & ",@Licenses,'" & Format(lastTime, "yyyy-MM-dd HH:mm:ss") & "','" & dtLogTable.Rows(i).Item("LicenseSystem").Replace("'", "''") & "')"
                        cmd.Parameters.AddWithValue("@Licenses", dtLogTable.Rows(i).Item("Licenses"))
                        cmd.ExecuteNonQuery()
                    Catch ex As SqlException
                        If ex.Number = 2627 Then 'Unique index violation error
                        Else
                        End If
                    Catch ex As System.Exception
                    Finally
                        cmd.Parameters.Clear()
                    End Try
                End If
                Try 'add to tblUserDetails, tblHostDetails, tblAppName, tblServerNames
                    s = dtLogTable.Rows(i).Item("UserName").Replace("'", "''")
                    ' Uses the same empty-table handling as SQLServer_AddDetailedUserLog; the flag
                    ' is cleared after the first plain insert, so every later row uses the NOT
                    ' EXISTS form.
                    If bNewUserName Then
                        cmd.CommandText = "INSERT INTO tblUserDetails (UserName) VALUES ('" & s & "')"
                        bNewUserName = False
                    Else
                        cmd.CommandText = "INSERT INTO tblUserDetails (UserName) SELECT TOP(1) '" & s & "' FROM tblUserDetails WHERE NOT EXISTS (SELECT 1 FROM tblUserDetails WHERE UserName='" & s & "')"
                    End If
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    s = dtLogTable.Rows(i).Item("UserHost").Replace("'", "''")
                    If bNewHostName Then
                        cmd.CommandText = "INSERT INTO tblHostDetails (HostName) VALUES ('" & s & "')"
                        bNewHostName = False
                    Else
                        cmd.CommandText = "INSERT INTO tblHostDetails (HostName) SELECT TOP(1) '" & s & "' FROM tblHostDetails WHERE NOT EXISTS (SELECT 1 FROM tblHostDetails WHERE HostName='" & s & "')"
                    End If
                    cmd.ExecuteNonQuery()
                Catch ex As System.Exception
                End Try
                Try
                    s = dtLogTable.Rows(i).Item("Feature").Replace("'", "''")
                    If bNewAppName Then
                        cmd.CommandText = "INSERT INTO tblAppName (AppName,NoLog) VALUES ('" & s & "',0)"
                        bNewAppName = False
                    Else
                        cmd.CommandText = "INSERT INTO tblAppName (AppName,NoLog) SELECT TOP(1) '" & s & "',0 FROM tblAppName WHERE NOT EXISTS (SELECT 1 FROM tblAppName WHERE AppName='" & s & "')"
                    End If
                    cmd.ExecuteNonQuery()
                Catch ex As SqlException
                    If ex.Number = 2627 Then 'Unique index violation error
                    Else
                    End If
                Catch ex As System.Exception
                End Try
                Try
                    s = dtLogTable.Rows(i).Item("Server").Replace("'", "''")
                    If bNewServerName Then
                        cmd.CommandText = "INSERT INTO tblServerNames (ServerName) VALUES ('" & s & "')"
                        bNewServerName = False
                    Else
                        cmd.CommandText = "INSERT INTO tblServerNames (ServerName) SELECT TOP(1) '" & s & "' FROM tblServerNames WHERE NOT EXISTS (SELECT 1 FROM tblServerNames WHERE ServerName='" & s & "')"
                    End If
                    cmd.ExecuteNonQuery()
                Catch ex As SqlException
                    If ex.Number = 2627 Then 'Unique index violation error
                    Else
                    End If
                Catch ex As System.Exception
                End Try
            Next
            ' The commit runs only when the loop ends. A failure outside the per-row Try blocks
            ' skips it and reaches the rollback below, which discards the delete as well.
            mySQLTrans.Commit()
            SQLServer_PutLogTablePrev = True
        Catch ex As System.Exception
            ' A transaction begun above and not yet committed is rolled back, so the connection is
            ' free for the writes that follow.
            If mySQLTrans IsNot Nothing AndAlso mySQLTrans.Connection IsNot Nothing Then mySQLTrans.Rollback()
        End Try
    End Function


#End Region


#Region "ADO - PingedHosts"
    ''' <summary>
    ''' Writes one ping outcome row to the Jet table with all dates as #...# literals. It returns
    ''' True when the insert succeeds; on any failure it passes the error to ErrLog and DebugLog and
    ''' returns False.
    ''' </summary>
    Function MDB_AddTo_tblPingedHosts(ByVal cnn1 As OleDbConnection, ByVal sServerName As String _
                              , ByVal sFeature As String, ByVal sUserName As String _
                              , ByVal sUserHost As String, ByVal dDateCheckedOutDate As Date _
                              , ByVal dDateLingerDate As Date, ByVal iLicHandle As Integer _
                              , ByVal dDatePingDate As Date, ByVal sPingResult As String) As Boolean
        Dim cmd As New OleDbCommand
        cmd.Connection = cnn1
        Try
            cmd.CommandText = "INSERT INTO tblPingedHosts (ServerName,UserName,UserHost,AppName,CheckedOutDate,LingerDate,LicHandle,PingDate,PingResult) Values ('" & sServerName.Replace("'", "''") & "','" & sUserName.Replace("'", "''") & "','" & sUserHost.Replace("'", "''") & "','" & sFeature.Replace("'", "''") & "',#" & Format(dDateCheckedOutDate, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(dDateLingerDate, "yyyy-MM-dd HH:mm:ss") & "#," & CStr(iLicHandle) & ",#" & Format(dDatePingDate, "yyyy-MM-dd HH:mm:ss") & "#,'" & sPingResult.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As System.Exception
            ErrLog(Now & " Error in MDB_AddTo_tblPingedHosts: " & ex.ToString)
            DebugLog(Now & " Debug log (MDB_AddTo_tblPingedHosts) Error: " & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the ping row on SQL Server, with the session language set for the date text. A
    ''' SqlException other than 2627 is passed to ErrLog, but every SqlException falls through to
    ''' Return True; only other exception types are logged to both logs and return False.
    ''' </summary>
    Function SQLServer_AddTo_tblPingedHosts(ByVal sqlConn As SqlClient.SqlConnection, ByVal sServerName As String _
                                       , ByVal sFeature As String, ByVal sUserName As String _
                                       , ByVal sUserHost As String, ByVal dDateCheckedOutDate As Date _
                                       , ByVal dDateLingerDate As Date, ByVal iLicHandle As Integer _
                                       , ByVal dDatePingDate As Date, ByVal sPingResult As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = sqlConn
        Try
            cmd.CommandText = "SET LANGUAGE us_english; INSERT INTO tblPingedHosts (ServerName,UserName,UserHost,AppName,CheckedOutDate,LingerDate,LicHandle,PingDate,PingResult) Values ('" & sServerName.Replace("'", "''") & "','" & sUserName.Replace("'", "''") & "','" & sUserHost.Replace("'", "''") & "','" & sFeature.Replace("'", "''") & "','" & Format(dDateCheckedOutDate, "yyyy-MM-dd HH:mm:ss") & "','" & Format(dDateLingerDate, "yyyy-MM-dd HH:mm:ss") & "'," & CStr(iLicHandle) & ",'" & Format(dDatePingDate, "yyyy-MM-dd HH:mm:ss") & "','" & sPingResult.Replace("'", "''") & "')"
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number <> 2627 Then 'Unique index violation error
                ErrLog(Now & " Error in SQLServer_AddTo_tblPingedHosts: " & ex.ToString)
            End If
        Catch ex As System.Exception
            ErrLog(Now & " Error in SQLServer_AddTo_tblPingedHosts: " & ex.ToString)
            DebugLog(Now & " Debug log (SQLServer_AddTo_tblPingedHosts) Error: " & ex.ToString)
            Return False
        End Try
        Return True
    End Function


#End Region

End Module
