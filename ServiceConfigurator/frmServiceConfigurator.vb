''' <summary>
''' Shows the settings clsServiceConfigurator reads and saves what the user enters through it.
''' </summary>
Public Class frmServiceConfigurator

    ''' <summary>
    ''' One configurator serves the form for its whole life, and ShowSettings reads its str fields
    ''' straight after ReadConfigValue, so the boxes show whatever state that call leaves in this
    ''' shared instance.
    ''' </summary>
    Dim configurator As New clsServiceConfigurator

    ''' <summary>
    ''' Fills every box on load, before the user can press any save button.
    ''' </summary>
    Private Sub frmServiceConfigurator_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ShowSettings()
    End Sub

    ''' <summary>
    ''' Reads in a fixed order: the default connection string label, then ReadConfigValue, then the
    ''' fields. An exception stops it part way, so boxes after the failing step keep their old text
    ''' and only the message is shown.
    ''' </summary>
    Private Sub ShowSettings()
        Try
            lblDefault.Text = configurator.ReadDefaultConnectionString()
            ' Must run before the field reads below, because they come from the configurator's
            ' state rather than from arguments.
            configurator.ReadConfigValue(Application.StartupPath)
            txtMdbPath.Text = configurator.strMdbPath
            txtSqlServer.Text = configurator.strSqlServerName
            txtSqlDatabase.Text = configurator.strSqlDatabase
            txtSqlUser.Text = configurator.strSqlUserId
            txtSqlPassword.Text = configurator.strSqlPassword
            txtWinServer.Text = configurator.strSqlWindowServerName
            txtWinDatabase.Text = configurator.strSqlWindowDatabse
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnSaveMdb_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveMdb.Click
        Try
            ' ShowSettings runs only if the save returns without an exception; after a failed save
            ' the typed path stays in the box.
            configurator.UpdateInstancemdb(txtMdbPath.Text, Application.StartupPath)
            ShowSettings()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnSaveSql_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveSql.Click
        Try
            ' The SQL save and the Windows save call the same UpdateInstance; they differ only in
            ' the credentials and the mode text passed last.
            configurator.UpdateInstance(txtSqlUser.Text, txtSqlPassword.Text, txtSqlServer.Text, txtSqlDatabase.Text, Application.StartupPath, "SQL")
            ShowSettings()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnSaveWindows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveWindows.Click
        Try
            ' Windows mode passes empty user and password, so the SQL boxes' contents are ignored
            ' here.
            configurator.UpdateInstance(String.Empty, String.Empty, txtWinServer.Text, txtWinDatabase.Text, Application.StartupPath, "Windows")
            ShowSettings()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnSetClient_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSetClient.Click
        Try
            ' A failure may come back as False or as an exception; both end in a message box. No
            ' ShowSettings follows, since the client address is not among the fields it shows.
            If Not configurator.SetClientValue(txtClientAddress.Text) Then
                MessageBox.Show("The client address could not be set.")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Class
