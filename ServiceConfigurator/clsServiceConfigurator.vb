' Reads and rewrites connection strings and service URLs in the application's .exe.config file,
' which sits in the AppDomain base directory. ReadConfigValue splits three named connectionStrings
' entries into the public string fields. UpdateInstance and UpdateInstancemdb write new strings
' and point dataConfiguration/defaultDatabase at the entry just written, which
' ReadDefaultConnectionString later reports. SetClientValue swaps the host in appSettings and
' system.serviceModel URLs. Every public operation loads the file afresh from disk, so each change
' is visible to the next call only after it has been saved.
Imports System.Xml

Public Class clsServiceConfigurator

    ''' <summary>
    ''' Together with the next four fields, filled from the ConnectionStringServer entry by
    ''' ReadConfigValue, one field per ';'-separated position.
    ''' </summary>
    Public strSqlServerName As String = String.Empty
    Public strSqlDatabase As String = String.Empty
    Public strSqlUserId As String = String.Empty
    Public strSqlPassword As String = String.Empty
    Public strIntSecurity As String = String.Empty
    ''' <summary>
    ''' These three fields come from the "Connectionstring" entry, which holds server, catalog and
    ''' integrated-security flag in that order.
    ''' </summary>
    Public strSqlWindowServerName As String = String.Empty
    Public strSqlWindowDatabse As String = String.Empty
    Public strWindowsIntSecurity As String = String.Empty

    ''' <summary>
    ''' Data Source value of the OLE DB entry; ReadConfigValue clears it first, so it stays empty
    ''' when that entry is absent.
    ''' </summary>
    Public strMdbPath As String = String.Empty

    ''' <summary>
    ''' Shared document that loadFromConfig and InstanceExists each replace with a fresh load; the
    ''' update methods edit and save whichever load came last.
    ''' </summary>
    Dim xmlDoc As XmlDocument
    Dim node As XmlNode
    Public docName As String = String.Empty

    ''' <summary>
    ''' Values are taken by position between the ';' separators, not by key. A missing
    ''' connectionStrings section throws; any other exception is swallowed, so fields parsed before
    ''' the failure keep their new values and the rest keep their old ones.
    ''' </summary>
    Public Sub ReadConfigValue(ByVal strDBPath As String)
        Dim configDoc As New XmlDocument
        LoadConfigFile(configDoc)
        Dim nodes As XmlNode = configDoc.SelectSingleNode("configuration/connectionStrings")
        Dim stringOne As String = String.Empty
        Dim strFirst As String = String.Empty
        Dim strSecond As String = String.Empty

        strMdbPath = String.Empty

        If (nodes Is Nothing) Then
            Throw New System.Exception("ConnectionStrings section not found")
        End If

        Try
            Dim n As XmlNode
            For Each n In nodes

                ' Example: "Provider=P;Data Source=C:\r.mdb" splits into "Data Source=C:\r.mdb" at
                ' index 1, whose part after '=' is "C:\r.mdb". A path containing '=' would be cut
                ' at that sign.
                If (n.Attributes("name").Value = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString") Then
                    stringOne = n.Attributes("connectionString").Value
                    Dim arrStringOne As Array = stringOne.Split(";")
                    Dim strDataSourcePart As String = arrStringOne(1).ToString()
                    Dim arrDataSource As Array = strDataSourcePart.Split("=")
                    strMdbPath = arrDataSource(1).ToString()
                ElseIf (n.Attributes("name").Value = "ConnectionStringServer") Then
                    strFirst = n.Attributes("connectionString").Value
                    Dim arrFirst As Array = strFirst.Split(";")
                    Dim strServerPart As String = arrFirst(0).ToString()
                    Dim arrServer As Array = strServerPart.Split("=")
                    Me.strSqlServerName = arrServer(1).ToString

                    Dim strDatabasePart As String = arrFirst(1).ToString()
                    Dim arrDatabase As Array = strDatabasePart.Split("=")
                    Me.strSqlDatabase = arrDatabase(1).ToString
                    Dim strUserIdPart As String = arrFirst(2).ToString()
                    Dim arrUserId As Array = strUserIdPart.Split("=")
                    Me.strSqlUserId = arrUserId(1).ToString
                    Dim strPasswordPart As String = arrFirst(3).ToString()
                    Dim arrPassword As Array = strPasswordPart.Split("=")
                    Me.strSqlPassword = arrPassword(1).ToString
                    Dim strIntSecurityPart As String = arrFirst(4).ToString()
                    Dim arrIntSecurity As Array = strIntSecurityPart.Split("=")
                    ' Guards only against a fifth part without '='; a string with fewer than five
                    ' parts throws on the line above and is swallowed.
                    If strIntSecurityPart.Contains("=") Then
                        Me.strIntSecurity = arrIntSecurity(1).ToString
                    End If

                ElseIf (n.Attributes("name").Value = "Connectionstring") Then
                    ' Matches the Windows-mode format of UpdateInstance, where index 2 is
                    ' "Integrated Security=true".
                    strSecond = n.Attributes("connectionString").Value
                    Dim arrFirstSecond As Array = strSecond.Split(";")
                    Dim strServerWindows As String = arrFirstSecond(0).ToString()
                    Dim arrServerWindows As Array = strServerWindows.Split("=")
                    Me.strSqlWindowServerName = arrServerWindows(1).ToString

                    Dim strWindowsDatabse As String = arrFirstSecond(1).ToString()
                    Dim arrWindowsDatabase As Array = strWindowsDatabse.Split("=")
                    Me.strSqlWindowDatabse = arrWindowsDatabase(1).ToString
                    Dim strIntSecurityWindows As String = arrFirstSecond(2).ToString()
                    Dim arrIntSecurityWindows As Array = strIntSecurityWindows.Split("=")
                    Me.strWindowsIntSecurity = arrIntSecurityWindows(1).ToString
                End If
            Next n
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Loads into the caller's document and returns that same instance; a missing file makes
    ''' XmlDocument.Load throw.
    ''' </summary>
    Public Function LoadConfigFile(ByVal cfgDoc As XmlDocument) As XmlDocument
        Dim strfilename As String = "FENROTOR FlexReport Config.exe.config"
        cfgDoc.Load(AppDomain.CurrentDomain.BaseDirectory() + strfilename)
        Return cfgDoc
    End Function

    ''' <summary>
    ''' Same load as LoadConfigFile, but also records the file name in docName.
    ''' </summary>
    Public Function loadConfigDoc(ByVal cfgDoc As XmlDocument) As XmlDocument
        docName = "FENROTOR FlexReport Config.exe.config"
        cfgDoc.Load(AppDomain.CurrentDomain.BaseDirectory() + docName)
        Return cfgDoc
    End Function
    Public Function loadFromConfig(ByVal foldername As String) As XmlDocument
        xmlDoc = New XmlDocument()
        xmlDoc.Load(AppDomain.CurrentDomain.BaseDirectory() & "//FENROTOR FlexReport Config.exe.config")
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Returns True only when every URL has been rewritten and the file saved; any failure inside
    ''' the Try yields False and nothing is written.
    ''' </summary>
    Public Function SetClientValue(ByVal ipaddress As String) As Boolean
        Dim isSuccessful As Boolean = False
        Dim cfgDoc As XmlDocument
        cfgDoc = New XmlDocument
        loadConfigDoc(cfgDoc)
        node = cfgDoc.SelectSingleNode("configuration/appSettings")
        Dim stringOne As String = String.Empty
        If IsDBNull(node) Then
            Throw New Exception("Appsettings section not found")
        End If
        Dim strOne As String


        Try
            Dim nodeEn As XmlNode
            For Each nodeEn In node
                If (nodeEn.Attributes("key").Value = "ChartInfoURL") Then
                    stringOne = nodeEn.Attributes("value").Value.Substring((nodeEn.Attributes("value").Value.IndexOf("/", 7)))
                    stringOne = stringOne.Substring(1)
                    stringOne = "http://" & ipaddress & "/" & stringOne
                    nodeEn.Attributes("value").Value = stringOne
                End If

            Next nodeEn
            Dim NodeServiceModel As XmlNode = cfgDoc.SelectSingleNode("//system.serviceModel")
            If (IsDBNull(NodeServiceModel)) Then
                Throw New Exception("Services section not found")
            End If
            ' An XPath beginning with "//" searches from the document root, not only beneath
            ' NodeServiceModel.
            Dim NodeServices As XmlNode = NodeServiceModel.SelectSingleNode("//services")

            If (NodeServices IsNot Nothing) Then
                Dim nodeServiceItem As XmlNode
                For Each nodeServiceItem In NodeServices
                    ' Only the first endpoint child of each service is changed; a child without
                    ' one makes the indexer return Nothing, which throws and aborts the save.
                    strOne = nodeServiceItem("endpoint").Attributes("address").Value.Substring((nodeServiceItem("endpoint").Attributes("address").Value.IndexOf("/", 7)))
                    strOne = strOne.Substring(1)
                    strOne = "http://" & ipaddress & "/" & strOne
                    nodeServiceItem("endpoint").Attributes("address").Value = strOne
                Next
            End If
            ' Saving comes after all edits, so a failure part-way leaves the file on disk
            ' unchanged.
            saveConfigDoc(cfgDoc, AppDomain.CurrentDomain.BaseDirectory & "FENROTOR FlexReport Config.exe.config")
            isSuccessful = True
        Catch ex As Exception

        End Try
        Return isSuccessful
    End Function
    Public Sub saveConfigDoc(ByVal cfgDoc As XmlDocument, ByVal cfgDocPath As String)
        Try
            Dim cfgWriter As XmlTextWriter
            ' A Nothing encoding makes XmlTextWriter write UTF-8; the existing file is
            ' overwritten.
            cfgWriter = New XmlTextWriter(cfgDocPath, Nothing)
            cfgWriter.Formatting = Formatting.Indented
            cfgDoc.WriteTo(cfgWriter)
            cfgWriter.Flush()
            cfgWriter.Close()
        Catch ex As Exception
            ' Rethrows with the original stack, so callers such as SetClientValue see the failure.
            Throw
        End Try
    End Sub
    Public Sub SetServicePath(ByVal FolderName As String)
        ' Only reloads the shared xmlDoc; nothing is changed or written.
        loadFromConfig(FolderName)
    End Sub
    Public Sub UpdateInstance(ByVal username As String, ByVal pwd As String, ByVal servername As String, ByVal DBName As String, ByVal foldername As String, ByVal authmode As String)
        Dim connectionstring As String = String.Empty
        loadFromConfig(foldername)

        ' InstanceExists loads xmlDoc again, so the edits below apply to that copy. The check
        ' requires ConnectionStringServer even in Windows mode, where only "Connectionstring" is
        ' edited.
        If (InstanceExists("ConnectionStringServer", foldername) = False) Then
            Throw New ArgumentException("<ConnectionStringServer> does not exist in the configuration. Update failed.", "name")
        End If

        Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/connectionStrings")

        ' Comparison is case-sensitive; any authmode other than exactly "SQL" takes the
        ' integrated-security branch.
        If (authmode = "SQL") Then
            ' Keeps the field order that ReadConfigValue parses by position; the trailing ';' adds
            ' an empty sixth part that the parser ignores.
            connectionstring = "server=" & servername & ";Initial Catalog=" & DBName & ";User ID=" & username & ";Password=" & pwd & ";Integrated Security=false;"
            Dim node As XmlNode
            For Each node In root
                If (node.Attributes("name").Value = "ConnectionStringServer") Then
                    node.Attributes("connectionString").Value = connectionstring
                End If
            Next

            Dim Rootuser As XmlNode = xmlDoc.SelectSingleNode("configuration/dataConfiguration")
            ' Switches defaultDatabase so ReadDefaultConnectionString reports this entry. A
            ' missing dataConfiguration element throws here, before the save, leaving the file as
            ' it was.
            Rootuser.Attributes("defaultDatabase").Value = "ConnectionStringServer"
        Else
            connectionstring = "server=" & servername & ";Initial Catalog=" & DBName & ";Integrated Security=true;"
            Dim node1 As XmlNode
            For Each node1 In root
                If (node1.Attributes("name").Value = "Connectionstring") Then
                    node1.Attributes("connectionString").Value = connectionstring
                End If
            Next
            Dim RootUser1 As XmlNode = xmlDoc.SelectSingleNode("configuration/dataConfiguration")
            RootUser1.Attributes("defaultDatabase").Value = "Connectionstring"
        End If

        ' Writes the edited copy back over the same file that every load reads.
        xmlDoc.Save(AppDomain.CurrentDomain.BaseDirectory() & "//FENROTOR FlexReport Config.exe.config")
    End Sub
    Public Sub UpdateInstancemdb(ByVal mdbPath As String, ByVal folderName As String)
        Dim root As XmlNode
        Dim connstringmdb As String = String.Empty
        loadFromConfig(folderName)
        ' No existence check here: when the entry is absent, only defaultDatabase changes.
        root = xmlDoc.SelectSingleNode("configuration/connectionStrings")
        ' Data Source sits at index 1, the position ReadConfigValue reads strMdbPath from.
        connstringmdb = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + mdbPath + ""
        Dim node As XmlNode
        For Each node In root
            If (node.Attributes("name").Value = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString") Then
                node.Attributes("connectionString").Value = connstringmdb
            End If
        Next
        Dim rootuser As XmlNode = xmlDoc.SelectSingleNode("configuration/dataConfiguration")
        rootuser.Attributes("defaultDatabase").Value = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString"
        xmlDoc.Save(AppDomain.CurrentDomain.BaseDirectory() & "//FENROTOR FlexReport Config.exe.config")
    End Sub
    ''' <summary>
    ''' Match is exact and case-sensitive, so "Connectionstring" and "ConnectionStringServer" are
    ''' distinct keys. As a side effect, it replaces the shared xmlDoc with a fresh load.
    ''' </summary>
    Public Function InstanceExists(ByVal strKey As String, ByVal foldername As String) As Boolean
        xmlDoc = New XmlDocument
        xmlDoc.Load(AppDomain.CurrentDomain.BaseDirectory() & "//FENROTOR FlexReport Config.exe.config")
        Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/connectionStrings")

        For Each node As XmlNode In root
            If (node.Attributes("name").Value = strKey) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns defaultDatabase only when it equals one of the three names this class writes; any
    ''' other value, or a missing attribute (its exception is swallowed), gives an empty string.
    ''' </summary>
    Public Function ReadDefaultConnectionString() As String
        Dim strDefaultConnectionString As String = String.Empty

        Dim cfgDoc = New XmlDocument
        loadConfigDoc(cfgDoc)
        Dim nodes As XmlNode = cfgDoc.SelectSingleNode("configuration/dataConfiguration")
        If IsDBNull(nodes) Then
            Throw New Exception("connectionStrings section not found")
        End If

        Try
            ''sometimes the name of the default connection string is changed by the client machine
            ''this handled the reading of that changed names
            If (nodes.Attributes("defaultDatabase").Value = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString") Then
                strDefaultConnectionString = nodes.Attributes("defaultDatabase").Value
            ElseIf (nodes.Attributes("defaultDatabase").Value = "ConnectionStringServer") Then
                strDefaultConnectionString = nodes.Attributes("defaultDatabase").Value
            ElseIf (nodes.Attributes("defaultDatabase").Value = "Connectionstring") Then
                strDefaultConnectionString = nodes.Attributes("defaultDatabase").Value
            End If
        Catch ex As Exception

        End Try
        Return strDefaultConnectionString

    End Function
End Class
