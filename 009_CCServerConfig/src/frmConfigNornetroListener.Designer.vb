<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigNornetroListener
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtOcspPort = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblUDF1 = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.grpEvsatorApi = New System.Windows.Forms.GroupBox()
        Me.txtCertCheckTimeout = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbCertCheckType = New System.Windows.Forms.ComboBox()
        Me.lblCertCheckType = New System.Windows.Forms.Label()
        Me.btnDeleteUrl = New System.Windows.Forms.Button()
        Me.btnAddUrl = New System.Windows.Forms.Button()
        Me.lstOcspUrls = New System.Windows.Forms.ListBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtScvpUrl = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtEvsatorLicense = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cmbCertApi = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnEditNornetro = New System.Windows.Forms.Button()
        Me.txtClientListener = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnDeleteNornetro = New System.Windows.Forms.Button()
        Me.btnAddNornetro = New System.Windows.Forms.Button()
        Me.lstNornetro = New System.Windows.Forms.ListBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtNornetroDb = New System.Windows.Forms.TextBox()
        Me.txtNornetroSqlServer = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.sbar = New System.Windows.Forms.StatusStrip()
        Me.sbarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.btnClearPath = New System.Windows.Forms.Button()
        Me.btnChangePath = New System.Windows.Forms.Button()
        Me.txtDebugFilePath = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword2 = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtAppRole = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtVelocityDb = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtVelocitySqlServer = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.chkDisableNornetroDb = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.grpEvsatorApi.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.sbar.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtOcspPort)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtPort)
        Me.GroupBox1.Controls.Add(Me.lblUDF1)
        Me.GroupBox1.Controls.Add(Me.txtIP)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(260, 106)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Network Settings:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 93
        Me.Label1.Text = "OCSP Port:"
        '
        'txtOcspPort
        '
        Me.txtOcspPort.BackColor = System.Drawing.Color.White
        Me.txtOcspPort.Location = New System.Drawing.Point(116, 72)
        Me.txtOcspPort.Name = "txtOcspPort"
        Me.txtOcspPort.Size = New System.Drawing.Size(123, 20)
        Me.txtOcspPort.TabIndex = 3
        Me.txtOcspPort.Tag = "ocspPort"
        Me.txtOcspPort.Text = "2002"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 49)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(29, 13)
        Me.Label6.TabIndex = 89
        Me.Label6.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.BackColor = System.Drawing.Color.White
        Me.txtPort.Location = New System.Drawing.Point(116, 49)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(123, 20)
        Me.txtPort.TabIndex = 2
        Me.txtPort.Tag = "port"
        Me.txtPort.Text = "2001"
        '
        'lblUDF1
        '
        Me.lblUDF1.AutoSize = True
        Me.lblUDF1.Location = New System.Drawing.Point(10, 26)
        Me.lblUDF1.Name = "lblUDF1"
        Me.lblUDF1.Size = New System.Drawing.Size(61, 13)
        Me.lblUDF1.TabIndex = 77
        Me.lblUDF1.Text = "IP Address:"
        '
        'txtIP
        '
        Me.txtIP.BackColor = System.Drawing.Color.White
        Me.txtIP.Location = New System.Drawing.Point(116, 26)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(123, 20)
        Me.txtIP.TabIndex = 1
        Me.txtIP.Tag = "ip"
        '
        'grpEvsatorApi
        '
        Me.grpEvsatorApi.Controls.Add(Me.txtCertCheckTimeout)
        Me.grpEvsatorApi.Controls.Add(Me.Label10)
        Me.grpEvsatorApi.Controls.Add(Me.cmbCertCheckType)
        Me.grpEvsatorApi.Controls.Add(Me.lblCertCheckType)
        Me.grpEvsatorApi.Controls.Add(Me.btnDeleteUrl)
        Me.grpEvsatorApi.Controls.Add(Me.btnAddUrl)
        Me.grpEvsatorApi.Controls.Add(Me.lstOcspUrls)
        Me.grpEvsatorApi.Controls.Add(Me.Label18)
        Me.grpEvsatorApi.Controls.Add(Me.txtScvpUrl)
        Me.grpEvsatorApi.Controls.Add(Me.Label16)
        Me.grpEvsatorApi.Controls.Add(Me.txtEvsatorLicense)
        Me.grpEvsatorApi.Controls.Add(Me.Label15)
        Me.grpEvsatorApi.Location = New System.Drawing.Point(284, 84)
        Me.grpEvsatorApi.Name = "grpEvsatorApi"
        Me.grpEvsatorApi.Size = New System.Drawing.Size(321, 226)
        Me.grpEvsatorApi.TabIndex = 16
        Me.grpEvsatorApi.TabStop = False
        Me.grpEvsatorApi.Text = "Evsator API Settings"
        '
        'txtCertCheckTimeout
        '
        Me.txtCertCheckTimeout.BackColor = System.Drawing.Color.White
        Me.txtCertCheckTimeout.Location = New System.Drawing.Point(127, 73)
        Me.txtCertCheckTimeout.Name = "txtCertCheckTimeout"
        Me.txtCertCheckTimeout.Size = New System.Drawing.Size(123, 20)
        Me.txtCertCheckTimeout.TabIndex = 19
        Me.txtCertCheckTimeout.Tag = "certCheckTimeout"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 72)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(118, 13)
        Me.Label10.TabIndex = 121
        Me.Label10.Tag = ""
        Me.Label10.Text = "Cert Check Timeout (s):"
        '
        'cmbCertCheckType
        '
        Me.cmbCertCheckType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertCheckType.FormattingEnabled = True
        Me.cmbCertCheckType.Items.AddRange(New Object() {"OCSP", "SCVP"})
        Me.cmbCertCheckType.Location = New System.Drawing.Point(127, 48)
        Me.cmbCertCheckType.Name = "cmbCertCheckType"
        Me.cmbCertCheckType.Size = New System.Drawing.Size(123, 21)
        Me.cmbCertCheckType.TabIndex = 18
        Me.cmbCertCheckType.Tag = "certCheckType"
        '
        'lblCertCheckType
        '
        Me.lblCertCheckType.AutoSize = True
        Me.lblCertCheckType.Location = New System.Drawing.Point(10, 49)
        Me.lblCertCheckType.Name = "lblCertCheckType"
        Me.lblCertCheckType.Size = New System.Drawing.Size(90, 13)
        Me.lblCertCheckType.TabIndex = 119
        Me.lblCertCheckType.Tag = ""
        Me.lblCertCheckType.Text = "Cert Check Type:"
        '
        'btnDeleteUrl
        '
        Me.btnDeleteUrl.Location = New System.Drawing.Point(257, 148)
        Me.btnDeleteUrl.Name = "btnDeleteUrl"
        Me.btnDeleteUrl.Size = New System.Drawing.Size(50, 22)
        Me.btnDeleteUrl.TabIndex = 23
        Me.btnDeleteUrl.Text = "De&lete"
        Me.btnDeleteUrl.UseVisualStyleBackColor = True
        '
        'btnAddUrl
        '
        Me.btnAddUrl.Location = New System.Drawing.Point(257, 122)
        Me.btnAddUrl.Name = "btnAddUrl"
        Me.btnAddUrl.Size = New System.Drawing.Size(50, 22)
        Me.btnAddUrl.TabIndex = 22
        Me.btnAddUrl.Text = "&Add"
        Me.btnAddUrl.UseVisualStyleBackColor = True
        '
        'lstOcspUrls
        '
        Me.lstOcspUrls.FormattingEnabled = True
        Me.lstOcspUrls.Location = New System.Drawing.Point(127, 121)
        Me.lstOcspUrls.Name = "lstOcspUrls"
        Me.lstOcspUrls.Size = New System.Drawing.Size(123, 69)
        Me.lstOcspUrls.TabIndex = 21
        Me.lstOcspUrls.Tag = "evsatorOcspUrls"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(10, 119)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(69, 13)
        Me.Label18.TabIndex = 117
        Me.Label18.Tag = ""
        Me.Label18.Text = "OCSP URLs:"
        '
        'txtScvpUrl
        '
        Me.txtScvpUrl.BackColor = System.Drawing.Color.White
        Me.txtScvpUrl.Location = New System.Drawing.Point(127, 97)
        Me.txtScvpUrl.Name = "txtScvpUrl"
        Me.txtScvpUrl.Size = New System.Drawing.Size(123, 20)
        Me.txtScvpUrl.TabIndex = 20
        Me.txtScvpUrl.Tag = "evsatorScvpUrl"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(10, 96)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(63, 13)
        Me.Label16.TabIndex = 115
        Me.Label16.Tag = ""
        Me.Label16.Text = "SCVP URL:"
        '
        'txtEvsatorLicense
        '
        Me.txtEvsatorLicense.BackColor = System.Drawing.Color.White
        Me.txtEvsatorLicense.Location = New System.Drawing.Point(127, 24)
        Me.txtEvsatorLicense.Name = "txtEvsatorLicense"
        Me.txtEvsatorLicense.Size = New System.Drawing.Size(123, 20)
        Me.txtEvsatorLicense.TabIndex = 17
        Me.txtEvsatorLicense.Tag = "evsatorLicense"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(10, 26)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(105, 13)
        Me.Label15.TabIndex = 113
        Me.Label15.Tag = ""
        Me.Label15.Text = "Evsator License:"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmbCertApi)
        Me.GroupBox4.Controls.Add(Me.Label17)
        Me.GroupBox4.Location = New System.Drawing.Point(284, 15)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(321, 61)
        Me.GroupBox4.TabIndex = 14
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Certificate Check API Settings"
        '
        'cmbCertApi
        '
        Me.cmbCertApi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertApi.FormattingEnabled = True
        Me.cmbCertApi.Items.AddRange(New Object() {"Corestreet", "Evsator"})
        Me.cmbCertApi.Location = New System.Drawing.Point(127, 24)
        Me.cmbCertApi.Name = "cmbCertApi"
        Me.cmbCertApi.Size = New System.Drawing.Size(123, 21)
        Me.cmbCertApi.TabIndex = 15
        Me.cmbCertApi.Tag = "certCheckApi"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 26)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(83, 13)
        Me.Label17.TabIndex = 102
        Me.Label17.Tag = ""
        Me.Label17.Text = "Cert Check API:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnEditNornetro)
        Me.GroupBox2.Controls.Add(Me.txtClientListener)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.btnDeleteNornetro)
        Me.GroupBox2.Controls.Add(Me.btnAddNornetro)
        Me.GroupBox2.Controls.Add(Me.lstNornetro)
        Me.GroupBox2.Location = New System.Drawing.Point(16, 404)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(591, 179)
        Me.GroupBox2.TabIndex = 28
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "RUUs: (Configuration settings for each reader)"
        '
        'btnEditNornetro
        '
        Me.btnEditNornetro.Location = New System.Drawing.Point(384, 24)
        Me.btnEditNornetro.Name = "btnEditNornetro"
        Me.btnEditNornetro.Size = New System.Drawing.Size(38, 22)
        Me.btnEditNornetro.TabIndex = 31
        Me.btnEditNornetro.Text = "&Edit"
        Me.btnEditNornetro.UseVisualStyleBackColor = True
        '
        'txtClientListener
        '
        Me.txtClientListener.BackColor = System.Drawing.Color.White
        Me.txtClientListener.Location = New System.Drawing.Point(11, 110)
        Me.txtClientListener.Multiline = True
        Me.txtClientListener.Name = "txtClientListener"
        Me.txtClientListener.ReadOnly = True
        Me.txtClientListener.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtClientListener.Size = New System.Drawing.Size(324, 61)
        Me.txtClientListener.TabIndex = 33
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 89)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(419, 13)
        Me.Label4.TabIndex = 88
        Me.Label4.Text = "Client Listener Configuration: (Data can be forward for each NORNETRO to a client appl" & _
    "ication)"
        '
        'btnDeleteNornetro
        '
        Me.btnDeleteNornetro.Location = New System.Drawing.Point(426, 24)
        Me.btnDeleteNornetro.Name = "btnDeleteNornetro"
        Me.btnDeleteNornetro.Size = New System.Drawing.Size(50, 22)
        Me.btnDeleteNornetro.TabIndex = 32
        Me.btnDeleteNornetro.Text = "Dele&te"
        Me.btnDeleteNornetro.UseVisualStyleBackColor = True
        '
        'btnAddNornetro
        '
        Me.btnAddNornetro.Location = New System.Drawing.Point(341, 24)
        Me.btnAddNornetro.Name = "btnAddNornetro"
        Me.btnAddNornetro.Size = New System.Drawing.Size(38, 22)
        Me.btnAddNornetro.TabIndex = 30
        Me.btnAddNornetro.Text = "A&dd"
        Me.btnAddNornetro.UseVisualStyleBackColor = True
        '
        'lstNornetro
        '
        Me.lstNornetro.FormattingEnabled = True
        Me.lstNornetro.Location = New System.Drawing.Point(13, 24)
        Me.lstNornetro.Name = "lstNornetro"
        Me.lstNornetro.Size = New System.Drawing.Size(324, 56)
        Me.lstNornetro.TabIndex = 29
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.chkDisableNornetroDb)
        Me.GroupBox3.Controls.Add(Me.txtNornetroDb)
        Me.GroupBox3.Controls.Add(Me.txtNornetroSqlServer)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Location = New System.Drawing.Point(15, 130)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(260, 100)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "NORNETRO Transactions Database Settings:"
        '
        'txtNornetroDb
        '
        Me.txtNornetroDb.BackColor = System.Drawing.Color.White
        Me.txtNornetroDb.Location = New System.Drawing.Point(116, 49)
        Me.txtNornetroDb.Name = "txtNornetroDb"
        Me.txtNornetroDb.Size = New System.Drawing.Size(123, 20)
        Me.txtNornetroDb.TabIndex = 6
        Me.txtNornetroDb.Tag = ""
        '
        'txtNornetroSqlServer
        '
        Me.txtNornetroSqlServer.BackColor = System.Drawing.Color.White
        Me.txtNornetroSqlServer.Location = New System.Drawing.Point(116, 26)
        Me.txtNornetroSqlServer.Name = "txtNornetroSqlServer"
        Me.txtNornetroSqlServer.Size = New System.Drawing.Size(123, 20)
        Me.txtNornetroSqlServer.TabIndex = 5
        Me.txtNornetroSqlServer.Tag = ""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 13)
        Me.Label2.TabIndex = 101
        Me.Label2.Text = "Database Name:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 13)
        Me.Label3.TabIndex = 100
        Me.Label3.Text = "SQL Server Name:"
        '
        'sbar
        '
        Me.sbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarLabel})
        Me.sbar.Location = New System.Drawing.Point(0, 641)
        Me.sbar.Name = "sbar"
        Me.sbar.Size = New System.Drawing.Size(625, 22)
        Me.sbar.TabIndex = 99
        Me.sbar.Text = "StatusStrip1"
        '
        'sbarLabel
        '
        Me.sbarLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.sbarLabel.Name = "sbarLabel"
        Me.sbarLabel.Overflow = System.Windows.Forms.ToolStripItemOverflow.Always
        Me.sbarLabel.Size = New System.Drawing.Size(0, 17)
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(538, 602)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 23)
        Me.btnCancel.TabIndex = 35
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(467, 602)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(67, 23)
        Me.btnOk.TabIndex = 34
        Me.btnOk.Text = "&Save"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.btnClearPath)
        Me.GroupBox5.Controls.Add(Me.btnChangePath)
        Me.GroupBox5.Controls.Add(Me.txtDebugFilePath)
        Me.GroupBox5.Controls.Add(Me.Label5)
        Me.GroupBox5.Location = New System.Drawing.Point(284, 317)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(321, 78)
        Me.GroupBox5.TabIndex = 24
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Debug Files Path Configuration:"
        '
        'btnClearPath
        '
        Me.btnClearPath.Location = New System.Drawing.Point(254, 23)
        Me.btnClearPath.Name = "btnClearPath"
        Me.btnClearPath.Size = New System.Drawing.Size(55, 22)
        Me.btnClearPath.TabIndex = 27
        Me.btnClearPath.Text = "Clea&r"
        Me.btnClearPath.UseVisualStyleBackColor = True
        '
        'btnChangePath
        '
        Me.btnChangePath.Location = New System.Drawing.Point(193, 23)
        Me.btnChangePath.Name = "btnChangePath"
        Me.btnChangePath.Size = New System.Drawing.Size(55, 22)
        Me.btnChangePath.TabIndex = 26
        Me.btnChangePath.Text = "C&hange"
        Me.btnChangePath.UseVisualStyleBackColor = True
        '
        'txtDebugFilePath
        '
        Me.txtDebugFilePath.BackColor = System.Drawing.SystemColors.Window
        Me.txtDebugFilePath.Location = New System.Drawing.Point(47, 24)
        Me.txtDebugFilePath.Name = "txtDebugFilePath"
        Me.txtDebugFilePath.ReadOnly = True
        Me.txtDebugFilePath.Size = New System.Drawing.Size(137, 20)
        Me.txtDebugFilePath.TabIndex = 25
        Me.txtDebugFilePath.Tag = "xmlFilePath"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 26)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(32, 13)
        Me.Label5.TabIndex = 102
        Me.Label5.Text = "Path:"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.Label14)
        Me.GroupBox6.Controls.Add(Me.txtAppRolePassword2)
        Me.GroupBox6.Controls.Add(Me.Label13)
        Me.GroupBox6.Controls.Add(Me.txtAppRolePassword)
        Me.GroupBox6.Controls.Add(Me.Label7)
        Me.GroupBox6.Controls.Add(Me.txtAppRole)
        Me.GroupBox6.Controls.Add(Me.Label8)
        Me.GroupBox6.Controls.Add(Me.txtVelocityDb)
        Me.GroupBox6.Controls.Add(Me.Label9)
        Me.GroupBox6.Controls.Add(Me.txtVelocitySqlServer)
        Me.GroupBox6.Location = New System.Drawing.Point(15, 239)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(260, 155)
        Me.GroupBox6.TabIndex = 8
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Velocity SQL Server Connection"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(10, 118)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(94, 13)
        Me.Label14.TabIndex = 97
        Me.Label14.Text = "Repeat Password:"
        '
        'txtAppRolePassword2
        '
        Me.txtAppRolePassword2.BackColor = System.Drawing.Color.White
        Me.txtAppRolePassword2.Location = New System.Drawing.Point(116, 118)
        Me.txtAppRolePassword2.Name = "txtAppRolePassword2"
        Me.txtAppRolePassword2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAppRolePassword2.Size = New System.Drawing.Size(110, 20)
        Me.txtAppRolePassword2.TabIndex = 13
        Me.txtAppRolePassword2.Tag = ""
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 94)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(103, 13)
        Me.Label13.TabIndex = 95
        Me.Label13.Text = "App Role Password:"
        '
        'txtAppRolePassword
        '
        Me.txtAppRolePassword.BackColor = System.Drawing.Color.White
        Me.txtAppRolePassword.Location = New System.Drawing.Point(116, 94)
        Me.txtAppRolePassword.Name = "txtAppRolePassword"
        Me.txtAppRolePassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAppRolePassword.Size = New System.Drawing.Size(110, 20)
        Me.txtAppRolePassword.TabIndex = 12
        Me.txtAppRolePassword.Tag = "appRolePassword"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 72)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(54, 13)
        Me.Label7.TabIndex = 93
        Me.Label7.Text = "App Role:"
        '
        'txtAppRole
        '
        Me.txtAppRole.BackColor = System.Drawing.Color.White
        Me.txtAppRole.Location = New System.Drawing.Point(116, 72)
        Me.txtAppRole.Name = "txtAppRole"
        Me.txtAppRole.Size = New System.Drawing.Size(110, 20)
        Me.txtAppRole.TabIndex = 11
        Me.txtAppRole.Tag = "appRole"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 49)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(87, 13)
        Me.Label8.TabIndex = 89
        Me.Label8.Text = "Database Name:"
        '
        'txtVelocityDb
        '
        Me.txtVelocityDb.BackColor = System.Drawing.Color.White
        Me.txtVelocityDb.Location = New System.Drawing.Point(116, 49)
        Me.txtVelocityDb.Name = "txtVelocityDb"
        Me.txtVelocityDb.Size = New System.Drawing.Size(110, 20)
        Me.txtVelocityDb.TabIndex = 10
        Me.txtVelocityDb.Tag = "database"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 26)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(96, 13)
        Me.Label9.TabIndex = 77
        Me.Label9.Text = "SQL Server Name:"
        '
        'txtVelocitySqlServer
        '
        Me.txtVelocitySqlServer.BackColor = System.Drawing.Color.White
        Me.txtVelocitySqlServer.Location = New System.Drawing.Point(116, 26)
        Me.txtVelocitySqlServer.Name = "txtVelocitySqlServer"
        Me.txtVelocitySqlServer.Size = New System.Drawing.Size(110, 20)
        Me.txtVelocitySqlServer.TabIndex = 9
        Me.txtVelocitySqlServer.Tag = "sqlServer"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 72)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(94, 13)
        Me.Label11.TabIndex = 106
        Me.Label11.Tag = ""
        Me.Label11.Text = "Disable Database:"
        '
        'chkDisableNornetroDb
        '
        Me.chkDisableNornetroDb.AutoSize = True
        Me.chkDisableNornetroDb.Location = New System.Drawing.Point(116, 73)
        Me.chkDisableNornetroDb.Name = "chkDisableNornetroDb"
        Me.chkDisableNornetroDb.Size = New System.Drawing.Size(15, 14)
        Me.chkDisableNornetroDb.TabIndex = 7
        Me.chkDisableNornetroDb.Tag = "disableNornetroDb"
        Me.chkDisableNornetroDb.UseVisualStyleBackColor = True
        '
        'frmConfigNornetroListener
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(625, 663)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.sbar)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.grpEvsatorApi)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigNornetroListener"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "NORNETRO Listener Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpEvsatorApi.ResumeLayout(False)
        Me.grpEvsatorApi.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.sbar.ResumeLayout(False)
        Me.sbar.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtOcspPort As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblUDF1 As System.Windows.Forms.Label
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents grpEvsatorApi As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCertCheckType As System.Windows.Forms.ComboBox
    Friend WithEvents lblCertCheckType As System.Windows.Forms.Label
    Private WithEvents btnDeleteUrl As System.Windows.Forms.Button
    Private WithEvents btnAddUrl As System.Windows.Forms.Button
    Friend WithEvents lstOcspUrls As System.Windows.Forms.ListBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtScvpUrl As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtEvsatorLicense As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCertApi As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnDeleteNornetro As System.Windows.Forms.Button
    Friend WithEvents btnAddNornetro As System.Windows.Forms.Button
    Friend WithEvents lstNornetro As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtNornetroDb As System.Windows.Forms.TextBox
    Friend WithEvents txtNornetroSqlServer As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtClientListener As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents sbar As System.Windows.Forms.StatusStrip
    Friend WithEvents sbarLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnEditNornetro As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents btnClearPath As System.Windows.Forms.Button
    Friend WithEvents btnChangePath As System.Windows.Forms.Button
    Friend WithEvents txtDebugFilePath As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtAppRolePassword2 As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtAppRolePassword As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtAppRole As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtVelocityDb As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtVelocitySqlServer As System.Windows.Forms.TextBox
    Friend WithEvents txtCertCheckTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents chkDisableNornetroDb As System.Windows.Forms.CheckBox
End Class
