<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmManager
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmManager))
        Me.TabApp = New System.Windows.Forms.TabControl()
        Me.tabSettings = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblMb = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.numMax = New System.Windows.Forms.NumericUpDown()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.btnLogFile = New System.Windows.Forms.Button()
        Me.txtLogFile = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtInterval = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnTest = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtWorksiteServer = New System.Windows.Forms.TextBox()
        Me.btnSaveSettings = New System.Windows.Forms.Button()
        Me.TabJobs = New System.Windows.Forms.TabPage()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.txtJobName = New System.Windows.Forms.TextBox()
        Me.tabJob = New System.Windows.Forms.TabControl()
        Me.TabJobSettings = New System.Windows.Forms.TabPage()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lvDatabases = New System.Windows.Forms.ListView()
        Me.chkEnabled = New System.Windows.Forms.CheckBox()
        Me.btnLookupGroups = New System.Windows.Forms.Button()
        Me.btnLookupUsers = New System.Windows.Forms.Button()
        Me.txtDomain = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.chkExternalUsers = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtNewUserPassword = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtGroups = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtDefaultDatabase = New System.Windows.Forms.TextBox()
        Me.txtUsers = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtDefaultFileServer = New System.Windows.Forms.TextBox()
        Me.TabADMapping = New System.Windows.Forms.TabPage()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.cboFax = New System.Windows.Forms.ComboBox()
        Me.cboExtension = New System.Windows.Forms.ComboBox()
        Me.cboPhone = New System.Windows.Forms.ComboBox()
        Me.cboLocation = New System.Windows.Forms.ComboBox()
        Me.cboCustom3 = New System.Windows.Forms.ComboBox()
        Me.cboCustom2 = New System.Windows.Forms.ComboBox()
        Me.cboCustom1 = New System.Windows.Forms.ComboBox()
        Me.cboEmail = New System.Windows.Forms.ComboBox()
        Me.cboFullName = New System.Windows.Forms.ComboBox()
        Me.cboName = New System.Windows.Forms.ComboBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TabOptions = New System.Windows.Forms.TabPage()
        Me.chkClearEmalforDisabledUsers = New System.Windows.Forms.CheckBox()
        Me.chkCheckForDisabledADUsers = New System.Windows.Forms.CheckBox()
        Me.chkRemoveWrongMembers = New System.Windows.Forms.CheckBox()
        Me.chkPreventNOSOverwriting = New System.Windows.Forms.CheckBox()
        Me.btnSaveJob = New System.Windows.Forms.Button()
        Me.lvJobs = New System.Windows.Forms.ListView()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.mnuJobs = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNewJob = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblLicense = New System.Windows.Forms.Label()
        Me.TabApp.SuspendLayout()
        Me.tabSettings.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.numMax, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.TabJobs.SuspendLayout()
        Me.tabJob.SuspendLayout()
        Me.TabJobSettings.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabADMapping.SuspendLayout()
        Me.TabOptions.SuspendLayout()
        Me.mnuJobs.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabApp
        '
        Me.TabApp.Controls.Add(Me.tabSettings)
        Me.TabApp.Controls.Add(Me.TabJobs)
        Me.TabApp.Location = New System.Drawing.Point(6, 4)
        Me.TabApp.Name = "TabApp"
        Me.TabApp.SelectedIndex = 0
        Me.TabApp.Size = New System.Drawing.Size(807, 476)
        Me.TabApp.TabIndex = 0
        '
        'tabSettings
        '
        Me.tabSettings.Controls.Add(Me.GroupBox2)
        Me.tabSettings.Controls.Add(Me.GroupBox1)
        Me.tabSettings.Controls.Add(Me.btnSaveSettings)
        Me.tabSettings.Location = New System.Drawing.Point(4, 22)
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSettings.Size = New System.Drawing.Size(799, 450)
        Me.tabSettings.TabIndex = 0
        Me.tabSettings.Text = "Global Settings"
        Me.tabSettings.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblMb)
        Me.GroupBox2.Controls.Add(Me.Label29)
        Me.GroupBox2.Controls.Add(Me.numMax)
        Me.GroupBox2.Controls.Add(Me.Label28)
        Me.GroupBox2.Controls.Add(Me.btnLogFile)
        Me.GroupBox2.Controls.Add(Me.txtLogFile)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtInterval)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 111)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(646, 114)
        Me.GroupBox2.TabIndex = 17
        Me.GroupBox2.TabStop = False
        '
        'lblMb
        '
        Me.lblMb.AutoSize = True
        Me.lblMb.Location = New System.Drawing.Point(257, 71)
        Me.lblMb.Name = "lblMb"
        Me.lblMb.Size = New System.Drawing.Size(0, 13)
        Me.lblMb.TabIndex = 22
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(6, 70)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(110, 13)
        Me.Label29.TabIndex = 21
        Me.Label29.Text = "Max Log File size (Kb)"
        '
        'numMax
        '
        Me.numMax.Location = New System.Drawing.Point(124, 68)
        Me.numMax.Maximum = New Decimal(New Integer() {30000, 0, 0, 0})
        Me.numMax.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numMax.Name = "numMax"
        Me.numMax.Size = New System.Drawing.Size(111, 20)
        Me.numMax.TabIndex = 20
        Me.numMax.Value = New Decimal(New Integer() {10000, 0, 0, 0})
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(6, 44)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(88, 13)
        Me.Label28.TabIndex = 19
        Me.Label28.Text = "Log File Location"
        '
        'btnLogFile
        '
        Me.btnLogFile.Location = New System.Drawing.Point(591, 40)
        Me.btnLogFile.Name = "btnLogFile"
        Me.btnLogFile.Size = New System.Drawing.Size(33, 20)
        Me.btnLogFile.TabIndex = 18
        Me.btnLogFile.Text = "..."
        Me.btnLogFile.UseVisualStyleBackColor = True
        '
        'txtLogFile
        '
        Me.txtLogFile.Location = New System.Drawing.Point(122, 40)
        Me.txtLogFile.Name = "txtLogFile"
        Me.txtLogFile.Size = New System.Drawing.Size(462, 20)
        Me.txtLogFile.TabIndex = 17
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(91, 13)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Interval (seconds)"
        '
        'txtInterval
        '
        Me.txtInterval.Location = New System.Drawing.Point(122, 13)
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(71, 20)
        Me.txtInterval.TabIndex = 15
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.BtnTest)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtUser)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtWorksiteServer)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(646, 100)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        '
        'BtnTest
        '
        Me.BtnTest.Location = New System.Drawing.Point(365, 71)
        Me.BtnTest.Name = "BtnTest"
        Me.BtnTest.Size = New System.Drawing.Size(95, 21)
        Me.BtnTest.TabIndex = 23
        Me.BtnTest.Text = "Connect"
        Me.BtnTest.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Password"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(123, 71)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(208, 20)
        Me.txtPassword.TabIndex = 20
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "iManage User"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(123, 45)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(208, 20)
        Me.txtUser.TabIndex = 18
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 13)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Work Server URL"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtWorksiteServer
        '
        Me.txtWorksiteServer.Location = New System.Drawing.Point(123, 19)
        Me.txtWorksiteServer.Name = "txtWorksiteServer"
        Me.txtWorksiteServer.Size = New System.Drawing.Size(269, 20)
        Me.txtWorksiteServer.TabIndex = 16
        '
        'btnSaveSettings
        '
        Me.btnSaveSettings.Location = New System.Drawing.Point(559, 241)
        Me.btnSaveSettings.Name = "btnSaveSettings"
        Me.btnSaveSettings.Size = New System.Drawing.Size(93, 27)
        Me.btnSaveSettings.TabIndex = 11
        Me.btnSaveSettings.Text = "Save Settings"
        Me.btnSaveSettings.UseVisualStyleBackColor = True
        '
        'TabJobs
        '
        Me.TabJobs.Controls.Add(Me.Label27)
        Me.TabJobs.Controls.Add(Me.txtJobName)
        Me.TabJobs.Controls.Add(Me.tabJob)
        Me.TabJobs.Controls.Add(Me.btnSaveJob)
        Me.TabJobs.Controls.Add(Me.lvJobs)
        Me.TabJobs.Location = New System.Drawing.Point(4, 22)
        Me.TabJobs.Name = "TabJobs"
        Me.TabJobs.Padding = New System.Windows.Forms.Padding(3)
        Me.TabJobs.Size = New System.Drawing.Size(799, 450)
        Me.TabJobs.TabIndex = 1
        Me.TabJobs.Text = "AD Sync Jobs"
        Me.TabJobs.UseVisualStyleBackColor = True
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(276, 11)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(55, 13)
        Me.Label27.TabIndex = 22
        Me.Label27.Text = "Job Name"
        '
        'txtJobName
        '
        Me.txtJobName.Location = New System.Drawing.Point(276, 30)
        Me.txtJobName.Name = "txtJobName"
        Me.txtJobName.Size = New System.Drawing.Size(513, 20)
        Me.txtJobName.TabIndex = 1
        '
        'tabJob
        '
        Me.tabJob.Controls.Add(Me.TabJobSettings)
        Me.tabJob.Controls.Add(Me.TabADMapping)
        Me.tabJob.Controls.Add(Me.TabOptions)
        Me.tabJob.Location = New System.Drawing.Point(276, 56)
        Me.tabJob.Name = "tabJob"
        Me.tabJob.SelectedIndex = 0
        Me.tabJob.Size = New System.Drawing.Size(517, 359)
        Me.tabJob.TabIndex = 20
        '
        'TabJobSettings
        '
        Me.TabJobSettings.Controls.Add(Me.PictureBox1)
        Me.TabJobSettings.Controls.Add(Me.lvDatabases)
        Me.TabJobSettings.Controls.Add(Me.chkEnabled)
        Me.TabJobSettings.Controls.Add(Me.btnLookupGroups)
        Me.TabJobSettings.Controls.Add(Me.btnLookupUsers)
        Me.TabJobSettings.Controls.Add(Me.txtDomain)
        Me.TabJobSettings.Controls.Add(Me.Label5)
        Me.TabJobSettings.Controls.Add(Me.txtPort)
        Me.TabJobSettings.Controls.Add(Me.chkExternalUsers)
        Me.TabJobSettings.Controls.Add(Me.Label6)
        Me.TabJobSettings.Controls.Add(Me.txtNewUserPassword)
        Me.TabJobSettings.Controls.Add(Me.Label12)
        Me.TabJobSettings.Controls.Add(Me.Label7)
        Me.TabJobSettings.Controls.Add(Me.txtGroups)
        Me.TabJobSettings.Controls.Add(Me.Label8)
        Me.TabJobSettings.Controls.Add(Me.Label11)
        Me.TabJobSettings.Controls.Add(Me.txtDefaultDatabase)
        Me.TabJobSettings.Controls.Add(Me.txtUsers)
        Me.TabJobSettings.Controls.Add(Me.Label9)
        Me.TabJobSettings.Controls.Add(Me.Label10)
        Me.TabJobSettings.Controls.Add(Me.txtDefaultFileServer)
        Me.TabJobSettings.Location = New System.Drawing.Point(4, 22)
        Me.TabJobSettings.Name = "TabJobSettings"
        Me.TabJobSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.TabJobSettings.Size = New System.Drawing.Size(509, 333)
        Me.TabJobSettings.TabIndex = 0
        Me.TabJobSettings.Text = "Job Settings"
        Me.TabJobSettings.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(470, 262)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(18, 20)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 17
        Me.PictureBox1.TabStop = False
        '
        'lvDatabases
        '
        Me.lvDatabases.CheckBoxes = True
        Me.lvDatabases.HideSelection = False
        Me.lvDatabases.Location = New System.Drawing.Point(6, 61)
        Me.lvDatabases.Name = "lvDatabases"
        Me.lvDatabases.Size = New System.Drawing.Size(301, 141)
        Me.lvDatabases.TabIndex = 16
        Me.lvDatabases.UseCompatibleStateImageBehavior = False
        '
        'chkEnabled
        '
        Me.chkEnabled.AutoSize = True
        Me.chkEnabled.Location = New System.Drawing.Point(324, 61)
        Me.chkEnabled.Name = "chkEnabled"
        Me.chkEnabled.Size = New System.Drawing.Size(65, 17)
        Me.chkEnabled.TabIndex = 2
        Me.chkEnabled.Text = "Enabled"
        Me.chkEnabled.UseVisualStyleBackColor = True
        '
        'btnLookupGroups
        '
        Me.btnLookupGroups.Location = New System.Drawing.Point(479, 306)
        Me.btnLookupGroups.Name = "btnLookupGroups"
        Me.btnLookupGroups.Size = New System.Drawing.Size(21, 20)
        Me.btnLookupGroups.TabIndex = 13
        Me.btnLookupGroups.Text = "..."
        Me.btnLookupGroups.UseVisualStyleBackColor = True
        '
        'btnLookupUsers
        '
        Me.btnLookupUsers.Location = New System.Drawing.Point(479, 219)
        Me.btnLookupUsers.Name = "btnLookupUsers"
        Me.btnLookupUsers.Size = New System.Drawing.Size(21, 19)
        Me.btnLookupUsers.TabIndex = 8
        Me.btnLookupUsers.Text = "..."
        Me.btnLookupUsers.UseVisualStyleBackColor = True
        '
        'txtDomain
        '
        Me.txtDomain.Location = New System.Drawing.Point(6, 22)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(207, 20)
        Me.txtDomain.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 6)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(116, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Active Directory Server"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(220, 22)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(88, 20)
        Me.txtPort.TabIndex = 5
        '
        'chkExternalUsers
        '
        Me.chkExternalUsers.AutoSize = True
        Me.chkExternalUsers.Location = New System.Drawing.Point(324, 89)
        Me.chkExternalUsers.Name = "chkExternalUsers"
        Me.chkExternalUsers.Size = New System.Drawing.Size(140, 17)
        Me.chkExternalUsers.TabIndex = 3
        Me.chkExternalUsers.Text = "External Users && Groups"
        Me.chkExternalUsers.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(217, 6)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Port (Default 389)"
        '
        'txtNewUserPassword
        '
        Me.txtNewUserPassword.Location = New System.Drawing.Point(324, 262)
        Me.txtNewUserPassword.Name = "txtNewUserPassword"
        Me.txtNewUserPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNewUserPassword.Size = New System.Drawing.Size(139, 20)
        Me.txtNewUserPassword.TabIndex = 11
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(321, 245)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(103, 13)
        Me.Label12.TabIndex = 15
        Me.Label12.Text = "New User Password"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(3, 45)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(102, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "iManage Databases"
        '
        'txtGroups
        '
        Me.txtGroups.Location = New System.Drawing.Point(6, 307)
        Me.txtGroups.Name = "txtGroups"
        Me.txtGroups.Size = New System.Drawing.Size(464, 20)
        Me.txtGroups.TabIndex = 12
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 245)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(90, 13)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Default Database"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 291)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(41, 13)
        Me.Label11.TabIndex = 13
        Me.Label11.Text = "Groups"
        '
        'txtDefaultDatabase
        '
        Me.txtDefaultDatabase.Location = New System.Drawing.Point(6, 262)
        Me.txtDefaultDatabase.Name = "txtDefaultDatabase"
        Me.txtDefaultDatabase.Size = New System.Drawing.Size(139, 20)
        Me.txtDefaultDatabase.TabIndex = 9
        '
        'txtUsers
        '
        Me.txtUsers.Location = New System.Drawing.Point(6, 218)
        Me.txtUsers.Name = "txtUsers"
        Me.txtUsers.Size = New System.Drawing.Size(464, 20)
        Me.txtUsers.TabIndex = 7
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(159, 246)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(94, 13)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "Default File Server"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(3, 202)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(34, 13)
        Me.Label10.TabIndex = 11
        Me.Label10.Text = "Users"
        '
        'txtDefaultFileServer
        '
        Me.txtDefaultFileServer.Location = New System.Drawing.Point(162, 262)
        Me.txtDefaultFileServer.Name = "txtDefaultFileServer"
        Me.txtDefaultFileServer.Size = New System.Drawing.Size(139, 20)
        Me.txtDefaultFileServer.TabIndex = 10
        '
        'TabADMapping
        '
        Me.TabADMapping.Controls.Add(Me.btnDefaults)
        Me.TabADMapping.Controls.Add(Me.cboFax)
        Me.TabADMapping.Controls.Add(Me.cboExtension)
        Me.TabADMapping.Controls.Add(Me.cboPhone)
        Me.TabADMapping.Controls.Add(Me.cboLocation)
        Me.TabADMapping.Controls.Add(Me.cboCustom3)
        Me.TabADMapping.Controls.Add(Me.cboCustom2)
        Me.TabADMapping.Controls.Add(Me.cboCustom1)
        Me.TabADMapping.Controls.Add(Me.cboEmail)
        Me.TabADMapping.Controls.Add(Me.cboFullName)
        Me.TabADMapping.Controls.Add(Me.cboName)
        Me.TabADMapping.Controls.Add(Me.Label26)
        Me.TabADMapping.Controls.Add(Me.Label25)
        Me.TabADMapping.Controls.Add(Me.Label24)
        Me.TabADMapping.Controls.Add(Me.Label23)
        Me.TabADMapping.Controls.Add(Me.Label22)
        Me.TabADMapping.Controls.Add(Me.Label21)
        Me.TabADMapping.Controls.Add(Me.Label20)
        Me.TabADMapping.Controls.Add(Me.Label15)
        Me.TabADMapping.Controls.Add(Me.Label14)
        Me.TabADMapping.Controls.Add(Me.Label13)
        Me.TabADMapping.Location = New System.Drawing.Point(4, 22)
        Me.TabADMapping.Name = "TabADMapping"
        Me.TabADMapping.Padding = New System.Windows.Forms.Padding(3)
        Me.TabADMapping.Size = New System.Drawing.Size(509, 333)
        Me.TabADMapping.TabIndex = 1
        Me.TabADMapping.Text = "AD Mapping"
        Me.TabADMapping.UseVisualStyleBackColor = True
        '
        'btnDefaults
        '
        Me.btnDefaults.Location = New System.Drawing.Point(101, 303)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(95, 22)
        Me.btnDefaults.TabIndex = 28
        Me.btnDefaults.Text = "Load Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'cboFax
        '
        Me.cboFax.FormattingEnabled = True
        Me.cboFax.Location = New System.Drawing.Point(101, 233)
        Me.cboFax.Name = "cboFax"
        Me.cboFax.Size = New System.Drawing.Size(210, 21)
        Me.cboFax.TabIndex = 27
        '
        'cboExtension
        '
        Me.cboExtension.FormattingEnabled = True
        Me.cboExtension.Location = New System.Drawing.Point(101, 208)
        Me.cboExtension.Name = "cboExtension"
        Me.cboExtension.Size = New System.Drawing.Size(210, 21)
        Me.cboExtension.TabIndex = 26
        '
        'cboPhone
        '
        Me.cboPhone.FormattingEnabled = True
        Me.cboPhone.Location = New System.Drawing.Point(101, 183)
        Me.cboPhone.Name = "cboPhone"
        Me.cboPhone.Size = New System.Drawing.Size(210, 21)
        Me.cboPhone.TabIndex = 25
        '
        'cboLocation
        '
        Me.cboLocation.FormattingEnabled = True
        Me.cboLocation.Location = New System.Drawing.Point(101, 158)
        Me.cboLocation.Name = "cboLocation"
        Me.cboLocation.Size = New System.Drawing.Size(210, 21)
        Me.cboLocation.TabIndex = 24
        '
        'cboCustom3
        '
        Me.cboCustom3.FormattingEnabled = True
        Me.cboCustom3.Location = New System.Drawing.Point(101, 132)
        Me.cboCustom3.Name = "cboCustom3"
        Me.cboCustom3.Size = New System.Drawing.Size(210, 21)
        Me.cboCustom3.TabIndex = 23
        '
        'cboCustom2
        '
        Me.cboCustom2.FormattingEnabled = True
        Me.cboCustom2.Location = New System.Drawing.Point(101, 107)
        Me.cboCustom2.Name = "cboCustom2"
        Me.cboCustom2.Size = New System.Drawing.Size(210, 21)
        Me.cboCustom2.TabIndex = 22
        '
        'cboCustom1
        '
        Me.cboCustom1.FormattingEnabled = True
        Me.cboCustom1.Location = New System.Drawing.Point(101, 82)
        Me.cboCustom1.Name = "cboCustom1"
        Me.cboCustom1.Size = New System.Drawing.Size(210, 21)
        Me.cboCustom1.TabIndex = 21
        '
        'cboEmail
        '
        Me.cboEmail.FormattingEnabled = True
        Me.cboEmail.Location = New System.Drawing.Point(101, 57)
        Me.cboEmail.Name = "cboEmail"
        Me.cboEmail.Size = New System.Drawing.Size(210, 21)
        Me.cboEmail.TabIndex = 16
        '
        'cboFullName
        '
        Me.cboFullName.FormattingEnabled = True
        Me.cboFullName.Location = New System.Drawing.Point(101, 31)
        Me.cboFullName.Name = "cboFullName"
        Me.cboFullName.Size = New System.Drawing.Size(210, 21)
        Me.cboFullName.TabIndex = 15
        '
        'cboName
        '
        Me.cboName.FormattingEnabled = True
        Me.cboName.IntegralHeight = False
        Me.cboName.Location = New System.Drawing.Point(101, 6)
        Me.cboName.Name = "cboName"
        Me.cboName.Size = New System.Drawing.Size(210, 21)
        Me.cboName.TabIndex = 14
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(22, 236)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(24, 13)
        Me.Label26.TabIndex = 13
        Me.Label26.Text = "Fax"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(22, 211)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(53, 13)
        Me.Label25.TabIndex = 12
        Me.Label25.Text = "Extension"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(22, 186)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(38, 13)
        Me.Label24.TabIndex = 11
        Me.Label24.Text = "Phone"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(22, 161)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(48, 13)
        Me.Label23.TabIndex = 10
        Me.Label23.Text = "Location"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(22, 135)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(48, 13)
        Me.Label22.TabIndex = 9
        Me.Label22.Text = "Custom3"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(22, 110)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(48, 13)
        Me.Label21.TabIndex = 8
        Me.Label21.Text = "Custom2"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(22, 83)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(48, 13)
        Me.Label20.TabIndex = 7
        Me.Label20.Text = "Custom1"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(22, 60)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(32, 13)
        Me.Label15.TabIndex = 2
        Me.Label15.Text = "Email"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(22, 34)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(54, 13)
        Me.Label14.TabIndex = 1
        Me.Label14.Text = "Full Name"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(22, 9)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(35, 13)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "Name"
        '
        'TabOptions
        '
        Me.TabOptions.Controls.Add(Me.chkClearEmalforDisabledUsers)
        Me.TabOptions.Controls.Add(Me.chkCheckForDisabledADUsers)
        Me.TabOptions.Controls.Add(Me.chkRemoveWrongMembers)
        Me.TabOptions.Controls.Add(Me.chkPreventNOSOverwriting)
        Me.TabOptions.Location = New System.Drawing.Point(4, 22)
        Me.TabOptions.Name = "TabOptions"
        Me.TabOptions.Size = New System.Drawing.Size(509, 333)
        Me.TabOptions.TabIndex = 2
        Me.TabOptions.Text = "Job Options"
        Me.TabOptions.UseVisualStyleBackColor = True
        '
        'chkClearEmalforDisabledUsers
        '
        Me.chkClearEmalforDisabledUsers.AutoSize = True
        Me.chkClearEmalforDisabledUsers.Location = New System.Drawing.Point(13, 35)
        Me.chkClearEmalforDisabledUsers.Name = "chkClearEmalforDisabledUsers"
        Me.chkClearEmalforDisabledUsers.Size = New System.Drawing.Size(202, 17)
        Me.chkClearEmalforDisabledUsers.TabIndex = 1
        Me.chkClearEmalforDisabledUsers.Text = "Clear email address for disabled users"
        Me.chkClearEmalforDisabledUsers.UseVisualStyleBackColor = True
        '
        'chkCheckForDisabledADUsers
        '
        Me.chkCheckForDisabledADUsers.AutoSize = True
        Me.chkCheckForDisabledADUsers.Checked = True
        Me.chkCheckForDisabledADUsers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCheckForDisabledADUsers.Location = New System.Drawing.Point(13, 12)
        Me.chkCheckForDisabledADUsers.Name = "chkCheckForDisabledADUsers"
        Me.chkCheckForDisabledADUsers.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkCheckForDisabledADUsers.Size = New System.Drawing.Size(191, 17)
        Me.chkCheckForDisabledADUsers.TabIndex = 0
        Me.chkCheckForDisabledADUsers.Text = "Check for any disabled users in AD"
        Me.chkCheckForDisabledADUsers.UseVisualStyleBackColor = True
        '
        'chkRemoveWrongMembers
        '
        Me.chkRemoveWrongMembers.AutoSize = True
        Me.chkRemoveWrongMembers.Checked = True
        Me.chkRemoveWrongMembers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRemoveWrongMembers.Location = New System.Drawing.Point(13, 82)
        Me.chkRemoveWrongMembers.Name = "chkRemoveWrongMembers"
        Me.chkRemoveWrongMembers.Size = New System.Drawing.Size(282, 17)
        Me.chkRemoveWrongMembers.TabIndex = 3
        Me.chkRemoveWrongMembers.Text = "Remove wrong Internal/External members from groups"
        Me.chkRemoveWrongMembers.UseVisualStyleBackColor = True
        '
        'chkPreventNOSOverwriting
        '
        Me.chkPreventNOSOverwriting.AutoSize = True
        Me.chkPreventNOSOverwriting.Location = New System.Drawing.Point(13, 59)
        Me.chkPreventNOSOverwriting.Name = "chkPreventNOSOverwriting"
        Me.chkPreventNOSOverwriting.Size = New System.Drawing.Size(137, 17)
        Me.chkPreventNOSOverwriting.TabIndex = 2
        Me.chkPreventNOSOverwriting.Text = "Prevent nos overwriting"
        Me.chkPreventNOSOverwriting.UseVisualStyleBackColor = True
        '
        'btnSaveJob
        '
        Me.btnSaveJob.Location = New System.Drawing.Point(714, 424)
        Me.btnSaveJob.Name = "btnSaveJob"
        Me.btnSaveJob.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveJob.TabIndex = 14
        Me.btnSaveJob.Text = "Save Job"
        Me.btnSaveJob.UseVisualStyleBackColor = True
        '
        'lvJobs
        '
        Me.lvJobs.HideSelection = False
        Me.lvJobs.Location = New System.Drawing.Point(12, 11)
        Me.lvJobs.Name = "lvJobs"
        Me.lvJobs.Size = New System.Drawing.Size(258, 404)
        Me.lvJobs.TabIndex = 0
        Me.lvJobs.UseCompatibleStateImageBehavior = False
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(734, 486)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 27)
        Me.btnExit.TabIndex = 15
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "cross")
        Me.ImageList1.Images.SetKeyName(1, "tick")
        '
        'mnuJobs
        '
        Me.mnuJobs.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuJobs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewJob, Me.mnuRename, Me.mnuDelete, Me.mnuCopy})
        Me.mnuJobs.Name = "mnuJobs"
        Me.mnuJobs.Size = New System.Drawing.Size(157, 92)
        '
        'mnuNewJob
        '
        Me.mnuNewJob.Name = "mnuNewJob"
        Me.mnuNewJob.Size = New System.Drawing.Size(156, 22)
        Me.mnuNewJob.Text = "Create New Job"
        '
        'mnuRename
        '
        Me.mnuRename.Name = "mnuRename"
        Me.mnuRename.Size = New System.Drawing.Size(156, 22)
        Me.mnuRename.Text = "Rename Job"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(156, 22)
        Me.mnuDelete.Text = "Delete Job"
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(156, 22)
        Me.mnuCopy.Text = "Copy Job"
        '
        'lblVersion
        '
        Me.lblVersion.ForeColor = System.Drawing.Color.Maroon
        Me.lblVersion.Location = New System.Drawing.Point(13, 492)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(141, 21)
        Me.lblVersion.TabIndex = 13
        Me.lblVersion.Text = "Version"
        '
        'lblLicense
        '
        Me.lblLicense.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLicense.ForeColor = System.Drawing.Color.Maroon
        Me.lblLicense.Location = New System.Drawing.Point(178, 492)
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.Size = New System.Drawing.Size(550, 21)
        Me.lblLicense.TabIndex = 16
        Me.lblLicense.Text = "License"
        Me.lblLicense.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(817, 519)
        Me.Controls.Add(Me.lblLicense)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.TabApp)
        Me.Controls.Add(Me.btnExit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmManager"
        Me.Text = "AD Sync Manager"
        Me.TabApp.ResumeLayout(False)
        Me.tabSettings.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.numMax, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabJobs.ResumeLayout(False)
        Me.TabJobs.PerformLayout()
        Me.tabJob.ResumeLayout(False)
        Me.TabJobSettings.ResumeLayout(False)
        Me.TabJobSettings.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabADMapping.ResumeLayout(False)
        Me.TabADMapping.PerformLayout()
        Me.TabOptions.ResumeLayout(False)
        Me.TabOptions.PerformLayout()
        Me.mnuJobs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TabApp As TabControl
    Friend WithEvents TabJobs As TabPage
    Friend WithEvents btnExit As Button
    Friend WithEvents lvJobs As ListView
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents btnSaveJob As Button
    Friend WithEvents chkExternalUsers As CheckBox
    Friend WithEvents txtNewUserPassword As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents txtGroups As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtUsers As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtDefaultFileServer As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents txtDefaultDatabase As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtPort As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtDomain As TextBox
    Friend WithEvents tabJob As TabControl
    Friend WithEvents TabJobSettings As TabPage
    Friend WithEvents TabADMapping As TabPage
    Friend WithEvents Label26 As Label
    Friend WithEvents Label25 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents cboFax As ComboBox
    Friend WithEvents cboExtension As ComboBox
    Friend WithEvents cboPhone As ComboBox
    Friend WithEvents cboLocation As ComboBox
    Friend WithEvents cboCustom3 As ComboBox
    Friend WithEvents cboCustom2 As ComboBox
    Friend WithEvents cboCustom1 As ComboBox
    Friend WithEvents cboEmail As ComboBox
    Friend WithEvents cboFullName As ComboBox
    Friend WithEvents cboName As ComboBox
    Friend WithEvents mnuJobs As ContextMenuStrip
    Friend WithEvents mnuDelete As ToolStripMenuItem
    Friend WithEvents mnuCopy As ToolStripMenuItem
    Friend WithEvents mnuRename As ToolStripMenuItem
    Friend WithEvents mnuNewJob As ToolStripMenuItem
    Friend WithEvents Label27 As Label
    Friend WithEvents txtJobName As TextBox
    Friend WithEvents btnDefaults As Button
    Friend WithEvents lblVersion As Label
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents tabSettings As TabPage
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label28 As Label
    Friend WithEvents btnLogFile As Button
    Friend WithEvents txtLogFile As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtInterval As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents BtnTest As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtUser As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtWorksiteServer As TextBox
    Friend WithEvents btnSaveSettings As Button
    Friend WithEvents btnLookupGroups As Button
    Friend WithEvents btnLookupUsers As Button
    Friend WithEvents chkEnabled As CheckBox
    Friend WithEvents lblMb As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents numMax As NumericUpDown
    Friend WithEvents TabOptions As TabPage
    Friend WithEvents chkPreventNOSOverwriting As CheckBox
    Friend WithEvents lblLicense As Label
    Friend WithEvents lvDatabases As ListView
    Friend WithEvents chkRemoveWrongMembers As CheckBox
    Friend WithEvents chkClearEmalforDisabledUsers As CheckBox
    Friend WithEvents chkCheckForDisabledADUsers As CheckBox
    Friend WithEvents PictureBox1 As PictureBox
End Class
