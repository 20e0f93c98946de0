<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigUnattendedEnrollment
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
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword2 = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAppRole = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtDb = New System.Windows.Forms.TextBox()
        Me.lblUDF1 = New System.Windows.Forms.Label()
        Me.txtSqlServer = New System.Windows.Forms.TextBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtPivICredentialTemplateId = New System.Windows.Forms.TextBox()
        Me.chkCheckCardCert = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.txtNewUserPersonGroup = New System.Windows.Forms.TextBox()
        Me.chkCheckCert = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtCredentialTemplateId = New System.Windows.Forms.TextBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.cmbOrgId = New System.Windows.Forms.NumericUpDown()
        Me.cmbPersonOrgAssoc = New System.Windows.Forms.NumericUpDown()
        Me.cmbOrgCategory = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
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
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cmbLogBackup = New System.Windows.Forms.NumericUpDown()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.txtMaxLogSize = New System.Windows.Forms.TextBox()
        Me.chkLogAll = New System.Windows.Forms.CheckBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.sbar = New System.Windows.Forms.StatusStrip()
        Me.sbarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkUuidAgencyCode = New System.Windows.Forms.CheckBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.cmbUuid = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkUpdateExistingCerts = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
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
        Me.GroupBox4.SuspendLayout()
        CType(Me.cmbLogBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.sbar.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.cmbUuid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.txtAppRolePassword2)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.txtAppRolePassword)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtAppRole)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtDb)
        Me.GroupBox1.Controls.Add(Me.lblUDF1)
        Me.GroupBox1.Controls.Add(Me.txtSqlServer)
        Me.GroupBox1.Location = New System.Drawing.Point(291, 104)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(260, 155)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Velocity SQL Server Connection"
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
        Me.txtAppRolePassword2.Size = New System.Drawing.Size(123, 20)
        Me.txtAppRolePassword2.TabIndex = 25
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
        Me.txtAppRolePassword.Size = New System.Drawing.Size(123, 20)
        Me.txtAppRolePassword.TabIndex = 24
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
        Me.txtAppRole.Size = New System.Drawing.Size(123, 20)
        Me.txtAppRole.TabIndex = 23
        Me.txtAppRole.Tag = "appRole"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 49)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(87, 13)
        Me.Label6.TabIndex = 89
        Me.Label6.Text = "Database Name:"
        '
        'txtDb
        '
        Me.txtDb.BackColor = System.Drawing.Color.White
        Me.txtDb.Location = New System.Drawing.Point(116, 49)
        Me.txtDb.Name = "txtDb"
        Me.txtDb.Size = New System.Drawing.Size(123, 20)
        Me.txtDb.TabIndex = 22
        Me.txtDb.Tag = "database"
        '
        'lblUDF1
        '
        Me.lblUDF1.AutoSize = True
        Me.lblUDF1.Location = New System.Drawing.Point(10, 26)
        Me.lblUDF1.Name = "lblUDF1"
        Me.lblUDF1.Size = New System.Drawing.Size(96, 13)
        Me.lblUDF1.TabIndex = 77
        Me.lblUDF1.Text = "SQL Server Name:"
        '
        'txtSqlServer
        '
        Me.txtSqlServer.BackColor = System.Drawing.Color.White
        Me.txtSqlServer.Location = New System.Drawing.Point(116, 26)
        Me.txtSqlServer.Name = "txtSqlServer"
        Me.txtSqlServer.Size = New System.Drawing.Size(123, 20)
        Me.txtSqlServer.TabIndex = 21
        Me.txtSqlServer.Tag = "sqlServer"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.chkUpdateExistingCerts)
        Me.GroupBox5.Controls.Add(Me.Label9)
        Me.GroupBox5.Controls.Add(Me.Label7)
        Me.GroupBox5.Controls.Add(Me.txtPivICredentialTemplateId)
        Me.GroupBox5.Controls.Add(Me.chkCheckCardCert)
        Me.GroupBox5.Controls.Add(Me.Label2)
        Me.GroupBox5.Controls.Add(Me.Label23)
        Me.GroupBox5.Controls.Add(Me.txtNewUserPersonGroup)
        Me.GroupBox5.Controls.Add(Me.chkCheckCert)
        Me.GroupBox5.Controls.Add(Me.Label5)
        Me.GroupBox5.Controls.Add(Me.Label10)
        Me.GroupBox5.Controls.Add(Me.txtCredentialTemplateId)
        Me.GroupBox5.Location = New System.Drawing.Point(24, 17)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(260, 172)
        Me.GroupBox5.TabIndex = 0
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Velocity User Settings"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 49)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(142, 13)
        Me.Label7.TabIndex = 103
        Me.Label7.Text = "PIV-I Credential Template Id:"
        '
        'txtPivICredentialTemplateId
        '
        Me.txtPivICredentialTemplateId.BackColor = System.Drawing.Color.White
        Me.txtPivICredentialTemplateId.Location = New System.Drawing.Point(155, 47)
        Me.txtPivICredentialTemplateId.Name = "txtPivICredentialTemplateId"
        Me.txtPivICredentialTemplateId.Size = New System.Drawing.Size(90, 20)
        Me.txtPivICredentialTemplateId.TabIndex = 2
        Me.txtPivICredentialTemplateId.Tag = "pivICredentialTemplateId"
        '
        'chkCheckCardCert
        '
        Me.chkCheckCardCert.AutoSize = True
        Me.chkCheckCardCert.Location = New System.Drawing.Point(155, 118)
        Me.chkCheckCardCert.Name = "chkCheckCardCert"
        Me.chkCheckCardCert.Size = New System.Drawing.Size(15, 14)
        Me.chkCheckCardCert.TabIndex = 5
        Me.chkCheckCardCert.Tag = "checkCardCert"
        Me.chkCheckCardCert.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 118)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(110, 13)
        Me.Label2.TabIndex = 101
        Me.Label2.Text = "Check Card AuthCert:"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(10, 72)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(125, 13)
        Me.Label23.TabIndex = 99
        Me.Label23.Text = "New User Person Group:"
        '
        'txtNewUserPersonGroup
        '
        Me.txtNewUserPersonGroup.BackColor = System.Drawing.Color.White
        Me.txtNewUserPersonGroup.Location = New System.Drawing.Point(155, 70)
        Me.txtNewUserPersonGroup.Name = "txtNewUserPersonGroup"
        Me.txtNewUserPersonGroup.Size = New System.Drawing.Size(90, 20)
        Me.txtNewUserPersonGroup.TabIndex = 3
        Me.txtNewUserPersonGroup.Tag = "newUserPersonGroup"
        '
        'chkCheckCert
        '
        Me.chkCheckCert.AutoSize = True
        Me.chkCheckCert.Location = New System.Drawing.Point(155, 96)
        Me.chkCheckCert.Name = "chkCheckCert"
        Me.chkCheckCert.Size = New System.Drawing.Size(15, 14)
        Me.chkCheckCert.TabIndex = 4
        Me.chkCheckCert.Tag = "checkPivCert"
        Me.chkCheckCert.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 95)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(105, 13)
        Me.Label5.TabIndex = 93
        Me.Label5.Text = "Check PIV AuthCert:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 26)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(136, 13)
        Me.Label10.TabIndex = 77
        Me.Label10.Text = "PIV Credential Template Id:"
        '
        'txtCredentialTemplateId
        '
        Me.txtCredentialTemplateId.BackColor = System.Drawing.Color.White
        Me.txtCredentialTemplateId.Location = New System.Drawing.Point(155, 24)
        Me.txtCredentialTemplateId.Name = "txtCredentialTemplateId"
        Me.txtCredentialTemplateId.Size = New System.Drawing.Size(90, 20)
        Me.txtCredentialTemplateId.TabIndex = 1
        Me.txtCredentialTemplateId.Tag = "credentialTemplateId"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.cmbOrgId)
        Me.GroupBox6.Controls.Add(Me.cmbPersonOrgAssoc)
        Me.GroupBox6.Controls.Add(Me.cmbOrgCategory)
        Me.GroupBox6.Controls.Add(Me.Label3)
        Me.GroupBox6.Controls.Add(Me.Label4)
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
        Me.GroupBox6.Location = New System.Drawing.Point(24, 198)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(260, 230)
        Me.GroupBox6.TabIndex = 7
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "FASCN UDFs"
        '
        'cmbOrgId
        '
        Me.cmbOrgId.Location = New System.Drawing.Point(148, 176)
        Me.cmbOrgId.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbOrgId.Name = "cmbOrgId"
        Me.cmbOrgId.Size = New System.Drawing.Size(46, 20)
        Me.cmbOrgId.TabIndex = 15
        '
        'cmbPersonOrgAssoc
        '
        Me.cmbPersonOrgAssoc.Location = New System.Drawing.Point(148, 198)
        Me.cmbPersonOrgAssoc.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbPersonOrgAssoc.Name = "cmbPersonOrgAssoc"
        Me.cmbPersonOrgAssoc.Size = New System.Drawing.Size(46, 20)
        Me.cmbPersonOrgAssoc.TabIndex = 16
        '
        'cmbOrgCategory
        '
        Me.cmbOrgCategory.Location = New System.Drawing.Point(148, 154)
        Me.cmbOrgCategory.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbOrgCategory.Name = "cmbOrgCategory"
        Me.cmbOrgCategory.Size = New System.Drawing.Size(46, 20)
        Me.cmbOrgCategory.TabIndex = 14
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 202)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(95, 13)
        Me.Label3.TabIndex = 93
        Me.Label3.Text = "Person Org Assoc:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 180)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 13)
        Me.Label4.TabIndex = 92
        Me.Label4.Text = "Org Id:"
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
        Me.cmbCredentialCode.TabIndex = 12
        '
        'cmbPersonId
        '
        Me.cmbPersonId.Location = New System.Drawing.Point(148, 132)
        Me.cmbPersonId.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbPersonId.Name = "cmbPersonId"
        Me.cmbPersonId.Size = New System.Drawing.Size(46, 20)
        Me.cmbPersonId.TabIndex = 13
        '
        'cmbCredentialSeries
        '
        Me.cmbCredentialSeries.Location = New System.Drawing.Point(148, 88)
        Me.cmbCredentialSeries.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialSeries.Name = "cmbCredentialSeries"
        Me.cmbCredentialSeries.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialSeries.TabIndex = 11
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
        Me.cmbSystemCode.TabIndex = 9
        '
        'cmbCredentialNumber
        '
        Me.cmbCredentialNumber.Location = New System.Drawing.Point(148, 66)
        Me.cmbCredentialNumber.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialNumber.Name = "cmbCredentialNumber"
        Me.cmbCredentialNumber.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialNumber.TabIndex = 10
        '
        'cmbAgencyCode
        '
        Me.cmbAgencyCode.Location = New System.Drawing.Point(148, 22)
        Me.cmbAgencyCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbAgencyCode.Name = "cmbAgencyCode"
        Me.cmbAgencyCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbAgencyCode.TabIndex = 8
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
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmbLogBackup)
        Me.GroupBox4.Controls.Add(Me.Label28)
        Me.GroupBox4.Controls.Add(Me.Label29)
        Me.GroupBox4.Controls.Add(Me.txtMaxLogSize)
        Me.GroupBox4.Controls.Add(Me.chkLogAll)
        Me.GroupBox4.Controls.Add(Me.Label22)
        Me.GroupBox4.Location = New System.Drawing.Point(291, 267)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(260, 161)
        Me.GroupBox4.TabIndex = 26
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Other Settings"
        '
        'cmbLogBackup
        '
        Me.cmbLogBackup.Location = New System.Drawing.Point(170, 66)
        Me.cmbLogBackup.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.cmbLogBackup.Name = "cmbLogBackup"
        Me.cmbLogBackup.Size = New System.Drawing.Size(75, 20)
        Me.cmbLogBackup.TabIndex = 29
        Me.cmbLogBackup.Tag = "logBackupCount"
        Me.cmbLogBackup.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(8, 70)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(155, 13)
        Me.Label28.TabIndex = 108
        Me.Label28.Text = "Max Backup Log Files to Keep:"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(8, 48)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(118, 13)
        Me.Label29.TabIndex = 107
        Me.Label29.Text = "Max Log File Size (MB):"
        '
        'txtMaxLogSize
        '
        Me.txtMaxLogSize.BackColor = System.Drawing.Color.White
        Me.txtMaxLogSize.Location = New System.Drawing.Point(170, 44)
        Me.txtMaxLogSize.Name = "txtMaxLogSize"
        Me.txtMaxLogSize.Size = New System.Drawing.Size(75, 20)
        Me.txtMaxLogSize.TabIndex = 28
        Me.txtMaxLogSize.Tag = "maxLogSize"
        Me.txtMaxLogSize.Text = "100"
        '
        'chkLogAll
        '
        Me.chkLogAll.AutoSize = True
        Me.chkLogAll.Location = New System.Drawing.Point(171, 24)
        Me.chkLogAll.Name = "chkLogAll"
        Me.chkLogAll.Size = New System.Drawing.Size(15, 14)
        Me.chkLogAll.TabIndex = 27
        Me.chkLogAll.Tag = "logAllTransactions"
        Me.chkLogAll.UseVisualStyleBackColor = True
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(10, 25)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(106, 13)
        Me.Label22.TabIndex = 100
        Me.Label22.Text = "Log All Transactions:"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(484, 447)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 23)
        Me.btnCancel.TabIndex = 31
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(413, 447)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(67, 23)
        Me.btnOk.TabIndex = 30
        Me.btnOk.Text = "&Save"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'sbar
        '
        Me.sbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarLabel})
        Me.sbar.Location = New System.Drawing.Point(0, 487)
        Me.sbar.Name = "sbar"
        Me.sbar.Size = New System.Drawing.Size(573, 22)
        Me.sbar.TabIndex = 96
        Me.sbar.Text = "StatusStrip1"
        '
        'sbarLabel
        '
        Me.sbarLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.sbarLabel.Name = "sbarLabel"
        Me.sbarLabel.Overflow = System.Windows.Forms.ToolStripItemOverflow.Always
        Me.sbarLabel.Size = New System.Drawing.Size(0, 17)
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkUuidAgencyCode)
        Me.GroupBox2.Controls.Add(Me.Label24)
        Me.GroupBox2.Controls.Add(Me.cmbUuid)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Location = New System.Drawing.Point(291, 17)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(260, 77)
        Me.GroupBox2.TabIndex = 17
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "UUID UDF"
        '
        'chkUuidAgencyCode
        '
        Me.chkUuidAgencyCode.AutoSize = True
        Me.chkUuidAgencyCode.Location = New System.Drawing.Point(148, 49)
        Me.chkUuidAgencyCode.Name = "chkUuidAgencyCode"
        Me.chkUuidAgencyCode.Size = New System.Drawing.Size(15, 14)
        Me.chkUuidAgencyCode.TabIndex = 19
        Me.chkUuidAgencyCode.Tag = "uuidAgencyCodeOnly"
        Me.chkUuidAgencyCode.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(10, 48)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(132, 13)
        Me.Label24.TabIndex = 104
        Me.Label24.Text = "Check Agency Code Only:"
        '
        'cmbUuid
        '
        Me.cmbUuid.Location = New System.Drawing.Point(148, 22)
        Me.cmbUuid.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbUuid.Name = "cmbUuid"
        Me.cmbUuid.Size = New System.Drawing.Size(46, 20)
        Me.cmbUuid.TabIndex = 18
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 25)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(37, 13)
        Me.Label8.TabIndex = 100
        Me.Label8.Text = "UUID:"
        '
        'chkUpdateExistingCerts
        '
        Me.chkUpdateExistingCerts.AutoSize = True
        Me.chkUpdateExistingCerts.Location = New System.Drawing.Point(155, 141)
        Me.chkUpdateExistingCerts.Name = "chkUpdateExistingCerts"
        Me.chkUpdateExistingCerts.Size = New System.Drawing.Size(15, 14)
        Me.chkUpdateExistingCerts.TabIndex = 6
        Me.chkUpdateExistingCerts.Tag = "updateExistingCerts"
        Me.chkUpdateExistingCerts.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(11, 141)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(136, 13)
        Me.Label9.TabIndex = 105
        Me.Label9.Text = "Update Existing User Certs:"
        '
        'frmConfigUnattendedEnrollment
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 509)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.sbar)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigUnattendedEnrollment"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Unattended Enrollment Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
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
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.cmbLogBackup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.sbar.ResumeLayout(False)
        Me.sbar.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.cmbUuid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label14 As Label
    Friend WithEvents txtAppRolePassword2 As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents txtAppRolePassword As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtAppRole As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtDb As TextBox
    Friend WithEvents lblUDF1 As Label
    Friend WithEvents txtSqlServer As TextBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents txtCredentialTemplateId As TextBox
    Friend WithEvents chkCheckCert As CheckBox
    Friend WithEvents GroupBox6 As GroupBox
    Friend WithEvents cmbOrgId As NumericUpDown
    Friend WithEvents cmbPersonOrgAssoc As NumericUpDown
    Friend WithEvents cmbOrgCategory As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents cmbCredentialCode As NumericUpDown
    Friend WithEvents cmbPersonId As NumericUpDown
    Friend WithEvents cmbCredentialSeries As NumericUpDown
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents cmbSystemCode As NumericUpDown
    Friend WithEvents cmbCredentialNumber As NumericUpDown
    Friend WithEvents cmbAgencyCode As NumericUpDown
    Friend WithEvents Label19 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents chkLogAll As CheckBox
    Friend WithEvents Label22 As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOk As Button
    Friend WithEvents sbar As StatusStrip
    Friend WithEvents sbarLabel As ToolStripStatusLabel
    Friend WithEvents cmbLogBackup As NumericUpDown
    Friend WithEvents Label28 As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents txtMaxLogSize As TextBox
    Friend WithEvents Label23 As Label
    Friend WithEvents txtNewUserPersonGroup As TextBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label8 As Label
    Friend WithEvents chkCheckCardCert As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbUuid As NumericUpDown
    Friend WithEvents Label7 As Label
    Friend WithEvents txtPivICredentialTemplateId As TextBox
    Friend WithEvents chkUuidAgencyCode As CheckBox
    Friend WithEvents Label24 As Label
    Friend WithEvents chkUpdateExistingCerts As CheckBox
    Friend WithEvents Label9 As Label
End Class
