<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServiceConfigurator
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDefaultCaption = New System.Windows.Forms.Label()
        Me.lblDefault = New System.Windows.Forms.Label()
        Me.grpAccess = New System.Windows.Forms.GroupBox()
        Me.lblMdbPath = New System.Windows.Forms.Label()
        Me.txtMdbPath = New System.Windows.Forms.TextBox()
        Me.btnSaveMdb = New System.Windows.Forms.Button()
        Me.grpSql = New System.Windows.Forms.GroupBox()
        Me.lblSqlServer = New System.Windows.Forms.Label()
        Me.txtSqlServer = New System.Windows.Forms.TextBox()
        Me.lblSqlDatabase = New System.Windows.Forms.Label()
        Me.txtSqlDatabase = New System.Windows.Forms.TextBox()
        Me.lblSqlUser = New System.Windows.Forms.Label()
        Me.txtSqlUser = New System.Windows.Forms.TextBox()
        Me.lblSqlPassword = New System.Windows.Forms.Label()
        Me.txtSqlPassword = New System.Windows.Forms.TextBox()
        Me.btnSaveSql = New System.Windows.Forms.Button()
        Me.grpWindows = New System.Windows.Forms.GroupBox()
        Me.lblWinServer = New System.Windows.Forms.Label()
        Me.txtWinServer = New System.Windows.Forms.TextBox()
        Me.lblWinDatabase = New System.Windows.Forms.Label()
        Me.txtWinDatabase = New System.Windows.Forms.TextBox()
        Me.btnSaveWindows = New System.Windows.Forms.Button()
        Me.grpClient = New System.Windows.Forms.GroupBox()
        Me.lblClientAddress = New System.Windows.Forms.Label()
        Me.txtClientAddress = New System.Windows.Forms.TextBox()
        Me.btnSetClient = New System.Windows.Forms.Button()
        Me.grpAccess.SuspendLayout()
        Me.grpSql.SuspendLayout()
        Me.grpWindows.SuspendLayout()
        Me.grpClient.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDefaultCaption
        '
        Me.lblDefaultCaption.AutoSize = True
        Me.lblDefaultCaption.Location = New System.Drawing.Point(12, 15)
        Me.lblDefaultCaption.Name = "lblDefaultCaption"
        Me.lblDefaultCaption.Size = New System.Drawing.Size(76, 13)
        Me.lblDefaultCaption.TabIndex = 0
        Me.lblDefaultCaption.Text = "Default entry:"
        '
        'lblDefault
        '
        Me.lblDefault.AutoSize = True
        Me.lblDefault.Location = New System.Drawing.Point(112, 15)
        Me.lblDefault.Name = "lblDefault"
        Me.lblDefault.Size = New System.Drawing.Size(0, 13)
        Me.lblDefault.TabIndex = 1
        '
        'grpAccess
        '
        Me.grpAccess.Controls.Add(Me.lblMdbPath)
        Me.grpAccess.Controls.Add(Me.txtMdbPath)
        Me.grpAccess.Controls.Add(Me.btnSaveMdb)
        Me.grpAccess.Location = New System.Drawing.Point(12, 40)
        Me.grpAccess.Name = "grpAccess"
        Me.grpAccess.Size = New System.Drawing.Size(596, 55)
        Me.grpAccess.TabIndex = 2
        Me.grpAccess.TabStop = False
        Me.grpAccess.Text = "Access file"
        '
        'lblMdbPath
        '
        Me.lblMdbPath.AutoSize = True
        Me.lblMdbPath.Location = New System.Drawing.Point(6, 22)
        Me.lblMdbPath.Name = "lblMdbPath"
        Me.lblMdbPath.Size = New System.Drawing.Size(56, 13)
        Me.lblMdbPath.TabIndex = 0
        Me.lblMdbPath.Text = "File:"
        '
        'txtMdbPath
        '
        Me.txtMdbPath.Location = New System.Drawing.Point(94, 19)
        Me.txtMdbPath.Name = "txtMdbPath"
        Me.txtMdbPath.Size = New System.Drawing.Size(400, 20)
        Me.txtMdbPath.TabIndex = 1
        '
        'btnSaveMdb
        '
        Me.btnSaveMdb.Location = New System.Drawing.Point(510, 17)
        Me.btnSaveMdb.Name = "btnSaveMdb"
        Me.btnSaveMdb.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveMdb.TabIndex = 2
        Me.btnSaveMdb.Text = "Save"
        Me.btnSaveMdb.UseVisualStyleBackColor = True
        '
        'grpSql
        '
        Me.grpSql.Controls.Add(Me.lblSqlServer)
        Me.grpSql.Controls.Add(Me.txtSqlServer)
        Me.grpSql.Controls.Add(Me.lblSqlDatabase)
        Me.grpSql.Controls.Add(Me.txtSqlDatabase)
        Me.grpSql.Controls.Add(Me.lblSqlUser)
        Me.grpSql.Controls.Add(Me.txtSqlUser)
        Me.grpSql.Controls.Add(Me.lblSqlPassword)
        Me.grpSql.Controls.Add(Me.txtSqlPassword)
        Me.grpSql.Controls.Add(Me.btnSaveSql)
        Me.grpSql.Location = New System.Drawing.Point(12, 101)
        Me.grpSql.Name = "grpSql"
        Me.grpSql.Size = New System.Drawing.Size(596, 131)
        Me.grpSql.TabIndex = 3
        Me.grpSql.TabStop = False
        Me.grpSql.Text = "SQL Server, SQL login"
        '
        'lblSqlServer
        '
        Me.lblSqlServer.AutoSize = True
        Me.lblSqlServer.Location = New System.Drawing.Point(6, 22)
        Me.lblSqlServer.Name = "lblSqlServer"
        Me.lblSqlServer.Size = New System.Drawing.Size(56, 13)
        Me.lblSqlServer.TabIndex = 0
        Me.lblSqlServer.Text = "Server:"
        '
        'txtSqlServer
        '
        Me.txtSqlServer.Location = New System.Drawing.Point(94, 19)
        Me.txtSqlServer.Name = "txtSqlServer"
        Me.txtSqlServer.Size = New System.Drawing.Size(400, 20)
        Me.txtSqlServer.TabIndex = 1
        '
        'lblSqlDatabase
        '
        Me.lblSqlDatabase.AutoSize = True
        Me.lblSqlDatabase.Location = New System.Drawing.Point(6, 48)
        Me.lblSqlDatabase.Name = "lblSqlDatabase"
        Me.lblSqlDatabase.Size = New System.Drawing.Size(56, 13)
        Me.lblSqlDatabase.TabIndex = 2
        Me.lblSqlDatabase.Text = "Database:"
        '
        'txtSqlDatabase
        '
        Me.txtSqlDatabase.Location = New System.Drawing.Point(94, 45)
        Me.txtSqlDatabase.Name = "txtSqlDatabase"
        Me.txtSqlDatabase.Size = New System.Drawing.Size(400, 20)
        Me.txtSqlDatabase.TabIndex = 3
        '
        'lblSqlUser
        '
        Me.lblSqlUser.AutoSize = True
        Me.lblSqlUser.Location = New System.Drawing.Point(6, 74)
        Me.lblSqlUser.Name = "lblSqlUser"
        Me.lblSqlUser.Size = New System.Drawing.Size(56, 13)
        Me.lblSqlUser.TabIndex = 4
        Me.lblSqlUser.Text = "User ID:"
        '
        'txtSqlUser
        '
        Me.txtSqlUser.Location = New System.Drawing.Point(94, 71)
        Me.txtSqlUser.Name = "txtSqlUser"
        Me.txtSqlUser.Size = New System.Drawing.Size(400, 20)
        Me.txtSqlUser.TabIndex = 5
        '
        'lblSqlPassword
        '
        Me.lblSqlPassword.AutoSize = True
        Me.lblSqlPassword.Location = New System.Drawing.Point(6, 100)
        Me.lblSqlPassword.Name = "lblSqlPassword"
        Me.lblSqlPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblSqlPassword.TabIndex = 6
        Me.lblSqlPassword.Text = "Password:"
        '
        'txtSqlPassword
        '
        Me.txtSqlPassword.Location = New System.Drawing.Point(94, 97)
        Me.txtSqlPassword.Name = "txtSqlPassword"
        Me.txtSqlPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSqlPassword.Size = New System.Drawing.Size(400, 20)
        Me.txtSqlPassword.TabIndex = 7
        '
        'btnSaveSql
        '
        Me.btnSaveSql.Location = New System.Drawing.Point(510, 95)
        Me.btnSaveSql.Name = "btnSaveSql"
        Me.btnSaveSql.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveSql.TabIndex = 8
        Me.btnSaveSql.Text = "Save"
        Me.btnSaveSql.UseVisualStyleBackColor = True
        '
        'grpWindows
        '
        Me.grpWindows.Controls.Add(Me.lblWinServer)
        Me.grpWindows.Controls.Add(Me.txtWinServer)
        Me.grpWindows.Controls.Add(Me.lblWinDatabase)
        Me.grpWindows.Controls.Add(Me.txtWinDatabase)
        Me.grpWindows.Controls.Add(Me.btnSaveWindows)
        Me.grpWindows.Location = New System.Drawing.Point(12, 238)
        Me.grpWindows.Name = "grpWindows"
        Me.grpWindows.Size = New System.Drawing.Size(596, 79)
        Me.grpWindows.TabIndex = 4
        Me.grpWindows.TabStop = False
        Me.grpWindows.Text = "SQL Server, Windows login"
        '
        'lblWinServer
        '
        Me.lblWinServer.AutoSize = True
        Me.lblWinServer.Location = New System.Drawing.Point(6, 22)
        Me.lblWinServer.Name = "lblWinServer"
        Me.lblWinServer.Size = New System.Drawing.Size(56, 13)
        Me.lblWinServer.TabIndex = 0
        Me.lblWinServer.Text = "Server:"
        '
        'txtWinServer
        '
        Me.txtWinServer.Location = New System.Drawing.Point(94, 19)
        Me.txtWinServer.Name = "txtWinServer"
        Me.txtWinServer.Size = New System.Drawing.Size(400, 20)
        Me.txtWinServer.TabIndex = 1
        '
        'lblWinDatabase
        '
        Me.lblWinDatabase.AutoSize = True
        Me.lblWinDatabase.Location = New System.Drawing.Point(6, 48)
        Me.lblWinDatabase.Name = "lblWinDatabase"
        Me.lblWinDatabase.Size = New System.Drawing.Size(56, 13)
        Me.lblWinDatabase.TabIndex = 2
        Me.lblWinDatabase.Text = "Database:"
        '
        'txtWinDatabase
        '
        Me.txtWinDatabase.Location = New System.Drawing.Point(94, 45)
        Me.txtWinDatabase.Name = "txtWinDatabase"
        Me.txtWinDatabase.Size = New System.Drawing.Size(400, 20)
        Me.txtWinDatabase.TabIndex = 3
        '
        'btnSaveWindows
        '
        Me.btnSaveWindows.Location = New System.Drawing.Point(510, 43)
        Me.btnSaveWindows.Name = "btnSaveWindows"
        Me.btnSaveWindows.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveWindows.TabIndex = 4
        Me.btnSaveWindows.Text = "Save"
        Me.btnSaveWindows.UseVisualStyleBackColor = True
        '
        'grpClient
        '
        Me.grpClient.Controls.Add(Me.lblClientAddress)
        Me.grpClient.Controls.Add(Me.txtClientAddress)
        Me.grpClient.Controls.Add(Me.btnSetClient)
        Me.grpClient.Location = New System.Drawing.Point(12, 323)
        Me.grpClient.Name = "grpClient"
        Me.grpClient.Size = New System.Drawing.Size(596, 55)
        Me.grpClient.TabIndex = 5
        Me.grpClient.TabStop = False
        Me.grpClient.Text = "Service client"
        '
        'lblClientAddress
        '
        Me.lblClientAddress.AutoSize = True
        Me.lblClientAddress.Location = New System.Drawing.Point(6, 22)
        Me.lblClientAddress.Name = "lblClientAddress"
        Me.lblClientAddress.Size = New System.Drawing.Size(56, 13)
        Me.lblClientAddress.TabIndex = 0
        Me.lblClientAddress.Text = "Address:"
        '
        'txtClientAddress
        '
        Me.txtClientAddress.Location = New System.Drawing.Point(94, 19)
        Me.txtClientAddress.Name = "txtClientAddress"
        Me.txtClientAddress.Size = New System.Drawing.Size(400, 20)
        Me.txtClientAddress.TabIndex = 1
        '
        'btnSetClient
        '
        Me.btnSetClient.Location = New System.Drawing.Point(510, 17)
        Me.btnSetClient.Name = "btnSetClient"
        Me.btnSetClient.Size = New System.Drawing.Size(75, 23)
        Me.btnSetClient.TabIndex = 2
        Me.btnSetClient.Text = "Set"
        Me.btnSetClient.UseVisualStyleBackColor = True
        '
        'frmServiceConfigurator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(620, 390)
        Me.Controls.Add(Me.grpClient)
        Me.Controls.Add(Me.grpWindows)
        Me.Controls.Add(Me.grpSql)
        Me.Controls.Add(Me.grpAccess)
        Me.Controls.Add(Me.lblDefault)
        Me.Controls.Add(Me.lblDefaultCaption)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmServiceConfigurator"
        Me.Text = "Service Configurator"
        Me.grpAccess.ResumeLayout(False)
        Me.grpAccess.PerformLayout()
        Me.grpSql.ResumeLayout(False)
        Me.grpSql.PerformLayout()
        Me.grpWindows.ResumeLayout(False)
        Me.grpWindows.PerformLayout()
        Me.grpClient.ResumeLayout(False)
        Me.grpClient.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblDefaultCaption As System.Windows.Forms.Label
    Friend WithEvents lblDefault As System.Windows.Forms.Label
    Friend WithEvents grpAccess As System.Windows.Forms.GroupBox
    Friend WithEvents lblMdbPath As System.Windows.Forms.Label
    Friend WithEvents txtMdbPath As System.Windows.Forms.TextBox
    Friend WithEvents btnSaveMdb As System.Windows.Forms.Button
    Friend WithEvents grpSql As System.Windows.Forms.GroupBox
    Friend WithEvents lblSqlServer As System.Windows.Forms.Label
    Friend WithEvents txtSqlServer As System.Windows.Forms.TextBox
    Friend WithEvents lblSqlDatabase As System.Windows.Forms.Label
    Friend WithEvents txtSqlDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblSqlUser As System.Windows.Forms.Label
    Friend WithEvents txtSqlUser As System.Windows.Forms.TextBox
    Friend WithEvents lblSqlPassword As System.Windows.Forms.Label
    Friend WithEvents txtSqlPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnSaveSql As System.Windows.Forms.Button
    Friend WithEvents grpWindows As System.Windows.Forms.GroupBox
    Friend WithEvents lblWinServer As System.Windows.Forms.Label
    Friend WithEvents txtWinServer As System.Windows.Forms.TextBox
    Friend WithEvents lblWinDatabase As System.Windows.Forms.Label
    Friend WithEvents txtWinDatabase As System.Windows.Forms.TextBox
    Friend WithEvents btnSaveWindows As System.Windows.Forms.Button
    Friend WithEvents grpClient As System.Windows.Forms.GroupBox
    Friend WithEvents lblClientAddress As System.Windows.Forms.Label
    Friend WithEvents txtClientAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnSetClient As System.Windows.Forms.Button

End Class
