<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigEnrollmentListener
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
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtCertCheckPort = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblUDF1 = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.sbar = New System.Windows.Forms.StatusStrip()
        Me.sbarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword2 = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAppRole = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDb = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSqlServer = New System.Windows.Forms.TextBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.cmbOrgId = New System.Windows.Forms.NumericUpDown()
        Me.cmbPersonOrgAssoc = New System.Windows.Forms.NumericUpDown()
        Me.cmbOrgCategory = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.cmbCredentialCode = New System.Windows.Forms.NumericUpDown()
        Me.cmbPersonId = New System.Windows.Forms.NumericUpDown()
        Me.cmbCredentialSeries = New System.Windows.Forms.NumericUpDown()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.cmbSystemCode = New System.Windows.Forms.NumericUpDown()
        Me.cmbCredentialNumber = New System.Windows.Forms.NumericUpDown()
        Me.cmbAgencyCode = New System.Windows.Forms.NumericUpDown()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkUuidAgencyCode = New System.Windows.Forms.CheckBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.cmbUuid = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkCheckCerts = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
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
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtEvsatorLicense = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.cmbCertApi = New System.Windows.Forms.ComboBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.sbar.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        CType(Me.cmbOrgId, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbPersonOrgAssoc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbOrgCategory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbCredentialCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbPersonId, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbCredentialSeries, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbSystemCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbCredentialNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbAgencyCode, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.cmbUuid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        Me.grpEvsatorApi.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtCertCheckPort)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtPort)
        Me.GroupBox1.Controls.Add(Me.lblUDF1)
        Me.GroupBox1.Controls.Add(Me.txtIP)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(243, 107)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Network Settings:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(8, 73)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(82, 13)
        Me.Label9.TabIndex = 97
        Me.Label9.Text = "CertCheck Port:"
        '
        'txtCertCheckPort
        '
        Me.txtCertCheckPort.BackColor = System.Drawing.Color.White
        Me.txtCertCheckPort.Location = New System.Drawing.Point(116, 72)
        Me.txtCertCheckPort.Name = "txtCertCheckPort"
        Me.txtCertCheckPort.Size = New System.Drawing.Size(110, 20)
        Me.txtCertCheckPort.TabIndex = 3
        Me.txtCertCheckPort.Tag = "certCheckPort"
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
        Me.txtPort.Size = New System.Drawing.Size(110, 20)
        Me.txtPort.TabIndex = 2
        Me.txtPort.Tag = "port"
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
        Me.txtIP.Size = New System.Drawing.Size(110, 20)
        Me.txtIP.TabIndex = 1
        Me.txtIP.Tag = "ip"
        '
        'sbar
        '
        Me.sbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarLabel})
        Me.sbar.Location = New System.Drawing.Point(0, 392)
        Me.sbar.Name = "sbar"
        Me.sbar.Size = New System.Drawing.Size(856, 22)
        Me.sbar.TabIndex = 102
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
        Me.btnCancel.Location = New System.Drawing.Point(767, 351)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 23)
        Me.btnCancel.TabIndex = 36
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(696, 351)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(67, 23)
        Me.btnOk.TabIndex = 35
        Me.btnOk.Text = "&Save"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.txtAppRolePassword2)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.txtAppRolePassword)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.txtAppRole)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.txtDb)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.txtSqlServer)
        Me.GroupBox2.Location = New System.Drawing.Point(15, 127)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(243, 149)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Velocity SQL Server Connection"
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
        Me.txtAppRolePassword2.TabIndex = 9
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
        Me.txtAppRolePassword.TabIndex = 8
        Me.txtAppRolePassword.Tag = "appRolePassword"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 93
        Me.Label1.Text = "App Role:"
        '
        'txtAppRole
        '
        Me.txtAppRole.BackColor = System.Drawing.Color.White
        Me.txtAppRole.Location = New System.Drawing.Point(116, 72)
        Me.txtAppRole.Name = "txtAppRole"
        Me.txtAppRole.Size = New System.Drawing.Size(110, 20)
        Me.txtAppRole.TabIndex = 7
        Me.txtAppRole.Tag = "appRole"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 13)
        Me.Label2.TabIndex = 89
        Me.Label2.Text = "Database Name:"
        '
        'txtDb
        '
        Me.txtDb.BackColor = System.Drawing.Color.White
        Me.txtDb.Location = New System.Drawing.Point(116, 49)
        Me.txtDb.Name = "txtDb"
        Me.txtDb.Size = New System.Drawing.Size(110, 20)
        Me.txtDb.TabIndex = 6
        Me.txtDb.Tag = "database"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 13)
        Me.Label3.TabIndex = 77
        Me.Label3.Text = "SQL Server Name:"
        '
        'txtSqlServer
        '
        Me.txtSqlServer.BackColor = System.Drawing.Color.White
        Me.txtSqlServer.Location = New System.Drawing.Point(116, 26)
        Me.txtSqlServer.Name = "txtSqlServer"
        Me.txtSqlServer.Size = New System.Drawing.Size(110, 20)
        Me.txtSqlServer.TabIndex = 5
        Me.txtSqlServer.Tag = "sqlServer"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.cmbOrgId)
        Me.GroupBox6.Controls.Add(Me.cmbPersonOrgAssoc)
        Me.GroupBox6.Controls.Add(Me.cmbOrgCategory)
        Me.GroupBox6.Controls.Add(Me.Label4)
        Me.GroupBox6.Controls.Add(Me.Label5)
        Me.GroupBox6.Controls.Add(Me.Label12)
        Me.GroupBox6.Controls.Add(Me.cmbCredentialCode)
        Me.GroupBox6.Controls.Add(Me.cmbPersonId)
        Me.GroupBox6.Controls.Add(Me.cmbCredentialSeries)
        Me.GroupBox6.Controls.Add(Me.Label15)
        Me.GroupBox6.Controls.Add(Me.Label16)
        Me.GroupBox6.Controls.Add(Me.Label17)
        Me.GroupBox6.Controls.Add(Me.cmbSystemCode)
        Me.GroupBox6.Controls.Add(Me.cmbCredentialNumber)
        Me.GroupBox6.Controls.Add(Me.cmbAgencyCode)
        Me.GroupBox6.Controls.Add(Me.Label19)
        Me.GroupBox6.Controls.Add(Me.Label20)
        Me.GroupBox6.Controls.Add(Me.Label21)
        Me.GroupBox6.Location = New System.Drawing.Point(264, 17)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(243, 234)
        Me.GroupBox6.TabIndex = 12
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "FASCN UDFs"
        '
        'cmbOrgId
        '
        Me.cmbOrgId.Location = New System.Drawing.Point(148, 176)
        Me.cmbOrgId.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbOrgId.Name = "cmbOrgId"
        Me.cmbOrgId.Size = New System.Drawing.Size(46, 20)
        Me.cmbOrgId.TabIndex = 20
        '
        'cmbPersonOrgAssoc
        '
        Me.cmbPersonOrgAssoc.Location = New System.Drawing.Point(148, 198)
        Me.cmbPersonOrgAssoc.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbPersonOrgAssoc.Name = "cmbPersonOrgAssoc"
        Me.cmbPersonOrgAssoc.Size = New System.Drawing.Size(46, 20)
        Me.cmbPersonOrgAssoc.TabIndex = 21
        '
        'cmbOrgCategory
        '
        Me.cmbOrgCategory.Location = New System.Drawing.Point(148, 154)
        Me.cmbOrgCategory.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbOrgCategory.Name = "cmbOrgCategory"
        Me.cmbOrgCategory.Size = New System.Drawing.Size(46, 20)
        Me.cmbOrgCategory.TabIndex = 19
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 202)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(95, 13)
        Me.Label4.TabIndex = 93
        Me.Label4.Text = "Person Org Assoc:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 180)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(39, 13)
        Me.Label5.TabIndex = 92
        Me.Label5.Text = "Org Id:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(10, 158)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(72, 13)
        Me.Label12.TabIndex = 91
        Me.Label12.Text = "Org Category:"
        '
        'cmbCredentialCode
        '
        Me.cmbCredentialCode.Location = New System.Drawing.Point(148, 110)
        Me.cmbCredentialCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialCode.Name = "cmbCredentialCode"
        Me.cmbCredentialCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialCode.TabIndex = 17
        '
        'cmbPersonId
        '
        Me.cmbPersonId.Location = New System.Drawing.Point(148, 132)
        Me.cmbPersonId.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbPersonId.Name = "cmbPersonId"
        Me.cmbPersonId.Size = New System.Drawing.Size(46, 20)
        Me.cmbPersonId.TabIndex = 18
        '
        'cmbCredentialSeries
        '
        Me.cmbCredentialSeries.Location = New System.Drawing.Point(148, 88)
        Me.cmbCredentialSeries.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialSeries.Name = "cmbCredentialSeries"
        Me.cmbCredentialSeries.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialSeries.TabIndex = 16
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(10, 136)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(55, 13)
        Me.Label15.TabIndex = 87
        Me.Label15.Text = "Person Id:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(10, 114)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(85, 13)
        Me.Label16.TabIndex = 86
        Me.Label16.Text = "Credential Code:"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 92)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(89, 13)
        Me.Label17.TabIndex = 85
        Me.Label17.Text = "Credential Series:"
        '
        'cmbSystemCode
        '
        Me.cmbSystemCode.Location = New System.Drawing.Point(148, 44)
        Me.cmbSystemCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbSystemCode.Name = "cmbSystemCode"
        Me.cmbSystemCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbSystemCode.TabIndex = 14
        '
        'cmbCredentialNumber
        '
        Me.cmbCredentialNumber.Location = New System.Drawing.Point(148, 66)
        Me.cmbCredentialNumber.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialNumber.Name = "cmbCredentialNumber"
        Me.cmbCredentialNumber.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialNumber.TabIndex = 15
        '
        'cmbAgencyCode
        '
        Me.cmbAgencyCode.Location = New System.Drawing.Point(148, 22)
        Me.cmbAgencyCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbAgencyCode.Name = "cmbAgencyCode"
        Me.cmbAgencyCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbAgencyCode.TabIndex = 13
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(10, 70)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(97, 13)
        Me.Label19.TabIndex = 81
        Me.Label19.Text = "Credential Number:"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(10, 48)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(72, 13)
        Me.Label20.TabIndex = 79
        Me.Label20.Text = "System Code:"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(10, 26)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(74, 13)
        Me.Label21.TabIndex = 77
        Me.Label21.Text = "Agency Code:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkUuidAgencyCode)
        Me.GroupBox3.Controls.Add(Me.Label24)
        Me.GroupBox3.Controls.Add(Me.cmbUuid)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Location = New System.Drawing.Point(264, 258)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(243, 79)
        Me.GroupBox3.TabIndex = 22
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "UUID UDF"
        '
        'chkUuidAgencyCode
        '
        Me.chkUuidAgencyCode.AutoSize = True
        Me.chkUuidAgencyCode.Location = New System.Drawing.Point(148, 52)
        Me.chkUuidAgencyCode.Name = "chkUuidAgencyCode"
        Me.chkUuidAgencyCode.Size = New System.Drawing.Size(15, 14)
        Me.chkUuidAgencyCode.TabIndex = 24
        Me.chkUuidAgencyCode.Tag = "uuidAgencyCodeOnly"
        Me.chkUuidAgencyCode.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(11, 51)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(132, 13)
        Me.Label24.TabIndex = 102
        Me.Label24.Text = "Check Agency Code Only:"
        '
        'cmbUuid
        '
        Me.cmbUuid.Location = New System.Drawing.Point(148, 22)
        Me.cmbUuid.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbUuid.Name = "cmbUuid"
        Me.cmbUuid.Size = New System.Drawing.Size(46, 20)
        Me.cmbUuid.TabIndex = 23
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 26)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(37, 13)
        Me.Label8.TabIndex = 100
        Me.Label8.Text = "UUID:"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkCheckCerts)
        Me.GroupBox4.Controls.Add(Me.Label7)
        Me.GroupBox4.Location = New System.Drawing.Point(15, 284)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(243, 53)
        Me.GroupBox4.TabIndex = 10
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "User Enrollment Settings"
        '
        'chkCheckCerts
        '
        Me.chkCheckCerts.AutoSize = True
        Me.chkCheckCerts.Location = New System.Drawing.Point(116, 26)
        Me.chkCheckCerts.Name = "chkCheckCerts"
        Me.chkCheckCerts.Size = New System.Drawing.Size(15, 14)
        Me.chkCheckCerts.TabIndex = 11
        Me.chkCheckCerts.Tag = "enrollmentCertCheck"
        Me.chkCheckCerts.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 25)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(68, 13)
        Me.Label7.TabIndex = 100
        Me.Label7.Text = "Check Certs:"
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
        Me.grpEvsatorApi.Controls.Add(Me.Label11)
        Me.grpEvsatorApi.Controls.Add(Me.txtEvsatorLicense)
        Me.grpEvsatorApi.Controls.Add(Me.Label22)
        Me.grpEvsatorApi.Location = New System.Drawing.Point(514, 87)
        Me.grpEvsatorApi.Name = "grpEvsatorApi"
        Me.grpEvsatorApi.Size = New System.Drawing.Size(321, 249)
        Me.grpEvsatorApi.TabIndex = 27
        Me.grpEvsatorApi.TabStop = False
        Me.grpEvsatorApi.Text = "Evsator API Settings"
        '
        'txtCertCheckTimeout
        '
        Me.txtCertCheckTimeout.BackColor = System.Drawing.Color.White
        Me.txtCertCheckTimeout.Location = New System.Drawing.Point(133, 73)
        Me.txtCertCheckTimeout.Name = "txtCertCheckTimeout"
        Me.txtCertCheckTimeout.Size = New System.Drawing.Size(123, 20)
        Me.txtCertCheckTimeout.TabIndex = 30
        Me.txtCertCheckTimeout.Tag = "certCheckTimeout"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 72)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(118, 13)
        Me.Label10.TabIndex = 123
        Me.Label10.Tag = ""
        Me.Label10.Text = "Cert Check Timeout (s):"
        '
        'cmbCertCheckType
        '
        Me.cmbCertCheckType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertCheckType.FormattingEnabled = True
        Me.cmbCertCheckType.Items.AddRange(New Object() {"OCSP", "SCVP"})
        Me.cmbCertCheckType.Location = New System.Drawing.Point(133, 48)
        Me.cmbCertCheckType.Name = "cmbCertCheckType"
        Me.cmbCertCheckType.Size = New System.Drawing.Size(123, 21)
        Me.cmbCertCheckType.TabIndex = 29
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
        Me.btnDeleteUrl.Location = New System.Drawing.Point(263, 148)
        Me.btnDeleteUrl.Name = "btnDeleteUrl"
        Me.btnDeleteUrl.Size = New System.Drawing.Size(50, 22)
        Me.btnDeleteUrl.TabIndex = 34
        Me.btnDeleteUrl.Text = "De&lete"
        Me.btnDeleteUrl.UseVisualStyleBackColor = True
        '
        'btnAddUrl
        '
        Me.btnAddUrl.Location = New System.Drawing.Point(263, 122)
        Me.btnAddUrl.Name = "btnAddUrl"
        Me.btnAddUrl.Size = New System.Drawing.Size(50, 22)
        Me.btnAddUrl.TabIndex = 33
        Me.btnAddUrl.Text = "&Add"
        Me.btnAddUrl.UseVisualStyleBackColor = True
        '
        'lstOcspUrls
        '
        Me.lstOcspUrls.FormattingEnabled = True
        Me.lstOcspUrls.Location = New System.Drawing.Point(132, 121)
        Me.lstOcspUrls.Name = "lstOcspUrls"
        Me.lstOcspUrls.Size = New System.Drawing.Size(123, 69)
        Me.lstOcspUrls.TabIndex = 32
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
        Me.txtScvpUrl.Location = New System.Drawing.Point(132, 97)
        Me.txtScvpUrl.Name = "txtScvpUrl"
        Me.txtScvpUrl.Size = New System.Drawing.Size(123, 20)
        Me.txtScvpUrl.TabIndex = 31
        Me.txtScvpUrl.Tag = "evsatorScvpUrl"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 96)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(63, 13)
        Me.Label11.TabIndex = 115
        Me.Label11.Tag = ""
        Me.Label11.Text = "SCVP URL:"
        '
        'txtEvsatorLicense
        '
        Me.txtEvsatorLicense.BackColor = System.Drawing.Color.White
        Me.txtEvsatorLicense.Location = New System.Drawing.Point(133, 24)
        Me.txtEvsatorLicense.Name = "txtEvsatorLicense"
        Me.txtEvsatorLicense.Size = New System.Drawing.Size(123, 20)
        Me.txtEvsatorLicense.TabIndex = 28
        Me.txtEvsatorLicense.Tag = "evsatorLicense"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(10, 26)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(105, 13)
        Me.Label22.TabIndex = 113
        Me.Label22.Tag = ""
        Me.Label22.Text = "Evsator License:"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cmbCertApi)
        Me.GroupBox5.Controls.Add(Me.Label23)
        Me.GroupBox5.Location = New System.Drawing.Point(514, 17)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(321, 61)
        Me.GroupBox5.TabIndex = 25
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Certificate Check API Settings"
        '
        'cmbCertApi
        '
        Me.cmbCertApi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertApi.FormattingEnabled = True
        Me.cmbCertApi.Items.AddRange(New Object() {"Corestreet", "Evsator"})
        Me.cmbCertApi.Location = New System.Drawing.Point(122, 24)
        Me.cmbCertApi.Name = "cmbCertApi"
        Me.cmbCertApi.Size = New System.Drawing.Size(123, 21)
        Me.cmbCertApi.TabIndex = 26
        Me.cmbCertApi.Tag = "certCheckApi"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(10, 26)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(83, 13)
        Me.Label23.TabIndex = 102
        Me.Label23.Tag = ""
        Me.Label23.Text = "Cert Check API:"
        '
        'frmConfigEnrollmentListener
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(856, 414)
        Me.Controls.Add(Me.grpEvsatorApi)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.sbar)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigEnrollmentListener"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Enrollment Listener Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.sbar.ResumeLayout(False)
        Me.sbar.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        CType(Me.cmbOrgId, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbPersonOrgAssoc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbOrgCategory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbCredentialCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbPersonId, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbCredentialSeries, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbSystemCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbCredentialNumber, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbAgencyCode, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.cmbUuid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.grpEvsatorApi.ResumeLayout(False)
        Me.grpEvsatorApi.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblUDF1 As System.Windows.Forms.Label
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents sbar As System.Windows.Forms.StatusStrip
    Friend WithEvents sbarLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtAppRolePassword2 As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtAppRolePassword As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtAppRole As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDb As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSqlServer As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbOrgId As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbPersonOrgAssoc As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbOrgCategory As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cmbCredentialCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbPersonId As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbCredentialSeries As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cmbSystemCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbCredentialNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbAgencyCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkCheckCerts As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtCertCheckPort As System.Windows.Forms.TextBox
    Friend WithEvents grpEvsatorApi As System.Windows.Forms.GroupBox
    Friend WithEvents txtCertCheckTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmbCertCheckType As System.Windows.Forms.ComboBox
    Friend WithEvents lblCertCheckType As System.Windows.Forms.Label
    Private WithEvents btnDeleteUrl As System.Windows.Forms.Button
    Private WithEvents btnAddUrl As System.Windows.Forms.Button
    Friend WithEvents lstOcspUrls As System.Windows.Forms.ListBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtScvpUrl As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtEvsatorLicense As System.Windows.Forms.TextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCertApi As System.Windows.Forms.ComboBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents cmbUuid As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkUuidAgencyCode As System.Windows.Forms.CheckBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
End Class
