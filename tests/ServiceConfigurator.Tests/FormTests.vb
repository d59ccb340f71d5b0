''' <summary>
''' Drives frmServiceConfigurator against a fresh copy of the shipped config in the folder the class
''' reads it from, the test output folder. The tests of this class run one after another, so they share
''' that file safely.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Name of the connection string entry that the Access save writes, and that it then records as
    ''' the default entry.
    ''' </summary>
    Const SettingsEntry As String = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString"

    ''' <summary>
    ''' Path of the config file the form reads. The constructor overwrites it before every test.
    ''' </summary>
    ReadOnly configPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FENROTOR FlexReport Config.exe.config")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own domain. Its base
    ''' directory comes from NewDomain, and Dispose unloads it.
    ''' </summary>
    ReadOnly domain As AppDomain = ProgramWindow.NewDomain()

    Public Sub New()
        ' Overwriting with shipped.config resets whatever an earlier test saved, so every test
        ' starts from the same settings.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "shipped.config"), configPath, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unloading the domain throws away the form and the settings loaded in it. The next test's
        ' form then reads the file again.
        AppDomain.Unload(domain)
    End Sub

    <Fact>
    Public Sub ShowsTheSettingsOnLoad()
        Dim window As ProgramWindow = ProgramWindow.Open(domain)

        ' lblDefault shows the name of the default entry. In the shipped config that is
        ' ConnectionStringServer.
        Assert.Equal("ConnectionStringServer", window.Text("lblDefault"))
        Assert.Equal("FlexReport.mdb", window.Text("txtMdbPath"))
        Assert.Equal("127.0.0.1,1433", window.Text("txtSqlServer"))
        Assert.Equal("FlexReport", window.Text("txtSqlDatabase"))
        Assert.Equal("flexreport", window.Text("txtSqlUser"))
        Assert.Equal("flexreport", window.Text("txtSqlPassword"))
        Assert.Equal("127.0.0.1,1433", window.Text("txtWinServer"))
        Assert.Equal("FlexReport", window.Text("txtWinDatabase"))
    End Sub

    <Fact>
    Public Sub MakesAnAccessFileTheDefault()
        Dim window As ProgramWindow = ProgramWindow.Open(domain)
        window.Fill("txtMdbPath", "/srv/reports/usage.mdb")

        ' False means no message box appeared, so the save finished without complaint. The next
        ' three lines check what it wrote and that the label now names the new default.
        Assert.False(window.Click("btnSaveMdb"))

        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/srv/reports/usage.mdb", Entry(SettingsEntry))
        Assert.Equal(SettingsEntry, DefaultEntry())
        Assert.Equal(SettingsEntry, window.Text("lblDefault"))
    End Sub

    <Fact>
    Public Sub MakesASqlLoginTheDefault()
        ' The shipped default is already ConnectionStringServer. Switching to Connectionstring
        ' first means the assertion below only passes if the SQL save changed the default.
        SetDefault("Connectionstring")
        Dim window As ProgramWindow = ProgramWindow.Open(domain)
        window.Fill("txtSqlServer", "reports,1434")
        window.Fill("txtSqlDatabase", "Usage")
        window.Fill("txtSqlUser", "reader")
        window.Fill("txtSqlPassword", "secret")

        Assert.False(window.Click("btnSaveSql"))

        ' Shows the SQL login fields assembled in order: server, catalog, user, password, then
        ' Integrated Security=false.
        Assert.Equal("server=reports,1434;Initial Catalog=Usage;User ID=reader;Password=secret;Integrated Security=false;", Entry("ConnectionStringServer"))
        Assert.Equal("ConnectionStringServer", DefaultEntry())
    End Sub

    <Fact>
    Public Sub MakesAWindowsLoginTheDefault()
        Dim window As ProgramWindow = ProgramWindow.Open(domain)
        window.Fill("txtWinServer", "reports")
        window.Fill("txtWinDatabase", "Usage")

        Assert.False(window.Click("btnSaveWindows"))

        Assert.Equal("server=reports;Initial Catalog=Usage;Integrated Security=true;", Entry("Connectionstring"))
        Assert.Equal("Connectionstring", DefaultEntry())
    End Sub

    <Fact>
    Public Sub SetsTheClientAddress()
        Dim window As ProgramWindow = ProgramWindow.Open(domain)
        window.Fill("txtClientAddress", "reports:8080")

        Assert.False(window.Click("btnSetClient"))

        Dim doc As XmlDocument = ReadConfig()
        Assert.Equal("http://reports:8080/FlexReport/ChartInfo.aspx", doc.SelectSingleNode("configuration/appSettings/add[@key='ChartInfoURL']/@value").Value)
        Assert.Equal("http://reports:8080/FlexReport/FlexReportService.svc", doc.SelectSingleNode("//services/service/endpoint/@address").Value)
    End Sub

    <Fact>
    Public Sub RefusesASqlLoginWhenItsEntryIsMissing()
        Dim doc As XmlDocument = ReadConfig()
        Dim sqlEntry As XmlNode = doc.SelectSingleNode("configuration/connectionStrings/add[@name='ConnectionStringServer']")
        sqlEntry.ParentNode.RemoveChild(sqlEntry)
        doc.Save(configPath)
        ' The snapshot is taken after doc.Save, so any reformatting by Save does not count as a
        ' change. The later comparison then proves the refused click wrote nothing.
        Dim before As String = File.ReadAllText(configPath)
        Dim window As ProgramWindow = ProgramWindow.Open(domain)
        window.Fill("txtSqlServer", "reports")

        ' True means a message box was shown. ProgramWindow closes it so the test can go on.
        Assert.True(window.Click("btnSaveSql"))

        Assert.Equal(before, File.ReadAllText(configPath))
    End Sub

    Private Function ReadConfig() As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(configPath)
        Return doc
    End Function

    Private Function Entry(ByVal name As String) As String
        ' If no entry has that name, SelectSingleNode gives Nothing and .Value throws, which fails
        ' the test.
        Return ReadConfig().SelectSingleNode("configuration/connectionStrings/add[@name='" & name & "']/@connectionString").Value
    End Function

    Private Function DefaultEntry() As String
        Return ReadConfig().SelectSingleNode("configuration/dataConfiguration/@defaultDatabase").Value
    End Function

    Private Sub SetDefault(ByVal name As String)
        Dim doc As XmlDocument = ReadConfig()
        ' This is saved before ProgramWindow.Open, because the form reads the file during its
        ' Load.
        doc.SelectSingleNode("configuration/dataConfiguration/@defaultDatabase").Value = name
        doc.Save(configPath)
    End Sub

End Class
