<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigCertScheduler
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigCertScheduler))
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmbCertType = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbCredentialDescriptions = New System.Windows.Forms.ComboBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtIgnoreCredential = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.chkTextLog = New System.Windows.Forms.CheckBox()
        Me.cmbValidAction = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbHours = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbMinutes = New System.Windows.Forms.NumericUpDown()
        Me.cmbInvalidAction = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtAppRolePassword2 = New System.Windows.Forms.TextBox()
        Me.txtAppRolePassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtAppRole = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.txtSqlServer = New System.Windows.Forms.TextBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.txtDb = New System.Windows.Forms.TextBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cmbCertApi = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.grpEvsatorApi = New System.Windows.Forms.GroupBox()
        Me.txtCertCheckTimeout = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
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
        Me.sbar = New System.Windows.Forms.StatusStrip()
        Me.sbarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.GroupBox1.SuspendLayout()
        CType(Me.cmbHours, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.grpEvsatorApi.SuspendLayout()
        Me.sbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(587, 495)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 30
        Me.btnOk.Text = "&Save"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(670, 495)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 31
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label29
        '
        Me.Label29.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.ForeColor = System.Drawing.Color.Black
        Me.Label29.Location = New System.Drawing.Point(17, 22)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(726, 33)
        Me.Label29.TabIndex = 73
        Me.Label29.Text = resources.GetString("Label29.Text")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbCertType)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.cmbCredentialDescriptions)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.txtIgnoreCredential)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.chkTextLog)
        Me.GroupBox1.Controls.Add(Me.cmbValidAction)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.cmbHours)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cmbMinutes)
        Me.GroupBox1.Controls.Add(Me.cmbInvalidAction)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label30)
        Me.GroupBox1.Location = New System.Drawing.Point(20, 69)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(364, 229)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Certification Check Settings"
        '
        'cmbCertType
        '
        Me.cmbCertType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertType.FormattingEnabled = True
        Me.cmbCertType.Items.AddRange(New Object() {"PIV", "CardAuth", "Both"})
        Me.cmbCertType.Location = New System.Drawing.Point(179, 28)
        Me.cmbCertType.Name = "cmbCertType"
        Me.cmbCertType.Size = New System.Drawing.Size(165, 21)
        Me.cmbCertType.TabIndex = 1
        Me.cmbCertType.Tag = "userCertType"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 13)
        Me.Label4.TabIndex = 121
        Me.Label4.Tag = ""
        Me.Label4.Text = "User Cert Type"
        '
        'cmbCredentialDescriptions
        '
        Me.cmbCredentialDescriptions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCredentialDescriptions.FormattingEnabled = True
        Me.cmbCredentialDescriptions.Items.AddRange(New Object() {"All User Credentials", "Credentials with ""PIV"" in Description"})
        Me.cmbCredentialDescriptions.Location = New System.Drawing.Point(179, 138)
        Me.cmbCredentialDescriptions.Name = "cmbCredentialDescriptions"
        Me.cmbCredentialDescriptions.Size = New System.Drawing.Size(165, 21)
        Me.cmbCredentialDescriptions.TabIndex = 6
        Me.cmbCredentialDescriptions.Tag = "credentialDescriptions"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(15, 141)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(115, 13)
        Me.Label13.TabIndex = 109
        Me.Label13.Tag = ""
        Me.Label13.Text = "Credentials to Process:"
        '
        'txtIgnoreCredential
        '
        Me.txtIgnoreCredential.BackColor = System.Drawing.Color.White
        Me.txtIgnoreCredential.Location = New System.Drawing.Point(179, 166)
        Me.txtIgnoreCredential.Name = "txtIgnoreCredential"
        Me.txtIgnoreCredential.Size = New System.Drawing.Size(165, 20)
        Me.txtIgnoreCredential.TabIndex = 7
        Me.txtIgnoreCredential.Tag = "ignoreCredentialDescription"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(15, 167)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(158, 13)
        Me.Label12.TabIndex = 107
        Me.Label12.Tag = ""
        Me.Label12.Text = "Credential Description to Ignore:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(15, 196)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 13)
        Me.Label10.TabIndex = 104
        Me.Label10.Tag = ""
        Me.Label10.Text = "Write Text Log:"
        '
        'chkTextLog
        '
        Me.chkTextLog.AutoSize = True
        Me.chkTextLog.Location = New System.Drawing.Point(179, 198)
        Me.chkTextLog.Name = "chkTextLog"
        Me.chkTextLog.Size = New System.Drawing.Size(15, 14)
        Me.chkTextLog.TabIndex = 8
        Me.chkTextLog.Tag = "textLog"
        Me.chkTextLog.UseVisualStyleBackColor = True
        '
        'cmbValidAction
        '
        Me.cmbValidAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbValidAction.FormattingEnabled = True
        Me.cmbValidAction.Items.AddRange(New Object() {"Do Nothing", "Enable User Credentials "})
        Me.cmbValidAction.Location = New System.Drawing.Point(179, 110)
        Me.cmbValidAction.Name = "cmbValidAction"
        Me.cmbValidAction.Size = New System.Drawing.Size(165, 21)
        Me.cmbValidAction.TabIndex = 5
        Me.cmbValidAction.Tag = "validCertAction"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 113)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(106, 13)
        Me.Label9.TabIndex = 102
        Me.Label9.Tag = ""
        Me.Label9.Text = "For Valid Certificates:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(223, 62)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(35, 13)
        Me.Label7.TabIndex = 93
        Me.Label7.Text = "Hours"
        '
        'cmbHours
        '
        Me.cmbHours.Location = New System.Drawing.Point(179, 56)
        Me.cmbHours.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.cmbHours.Name = "cmbHours"
        Me.cmbHours.Size = New System.Drawing.Size(44, 20)
        Me.cmbHours.TabIndex = 2
        Me.cmbHours.Tag = "checkIntervalHours"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(309, 63)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 13)
        Me.Label3.TabIndex = 91
        Me.Label3.Text = "Minutes"
        '
        'cmbMinutes
        '
        Me.cmbMinutes.Location = New System.Drawing.Point(264, 56)
        Me.cmbMinutes.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.cmbMinutes.Name = "cmbMinutes"
        Me.cmbMinutes.Size = New System.Drawing.Size(44, 20)
        Me.cmbMinutes.TabIndex = 3
        Me.cmbMinutes.Tag = "checkIntervalMinutes"
        '
        'cmbInvalidAction
        '
        Me.cmbInvalidAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInvalidAction.FormattingEnabled = True
        Me.cmbInvalidAction.Items.AddRange(New Object() {"Do Nothing", "Disable User Credentials"})
        Me.cmbInvalidAction.Location = New System.Drawing.Point(179, 83)
        Me.cmbInvalidAction.Name = "cmbInvalidAction"
        Me.cmbInvalidAction.Size = New System.Drawing.Size(165, 21)
        Me.cmbInvalidAction.TabIndex = 4
        Me.cmbInvalidAction.Tag = "invalidCertAction"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(15, 87)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(114, 13)
        Me.Label6.TabIndex = 74
        Me.Label6.Tag = ""
        Me.Label6.Text = "For Invalid Certificates:"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(15, 58)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(79, 13)
        Me.Label30.TabIndex = 64
        Me.Label30.Tag = ""
        Me.Label30.Text = "Check Interval:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.txtAppRolePassword2)
        Me.GroupBox2.Controls.Add(Me.txtAppRolePassword)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.txtAppRole)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label32)
        Me.GroupBox2.Controls.Add(Me.txtSqlServer)
        Me.GroupBox2.Controls.Add(Me.Label31)
        Me.GroupBox2.Controls.Add(Me.txtDb)
        Me.GroupBox2.Location = New System.Drawing.Point(18, 305)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(364, 167)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "SQL Server Connection"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(12, 135)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(94, 13)
        Me.Label14.TabIndex = 82
        Me.Label14.Tag = ""
        Me.Label14.Text = "Repeat Password:"
        '
        'txtAppRolePassword2
        '
        Me.txtAppRolePassword2.BackColor = System.Drawing.Color.White
        Me.txtAppRolePassword2.Location = New System.Drawing.Point(177, 131)
        Me.txtAppRolePassword2.Name = "txtAppRolePassword2"
        Me.txtAppRolePassword2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAppRolePassword2.Size = New System.Drawing.Size(150, 20)
        Me.txtAppRolePassword2.TabIndex = 14
        Me.txtAppRolePassword2.Tag = ""
        '
        'txtAppRolePassword
        '
        Me.txtAppRolePassword.BackColor = System.Drawing.Color.White
        Me.txtAppRolePassword.Location = New System.Drawing.Point(177, 105)
        Me.txtAppRolePassword.Name = "txtAppRolePassword"
        Me.txtAppRolePassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAppRolePassword.Size = New System.Drawing.Size(150, 20)
        Me.txtAppRolePassword.TabIndex = 13
        Me.txtAppRolePassword.Tag = "appRolePassword"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 109)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 80
        Me.Label2.Tag = ""
        Me.Label2.Text = "App Role Password:"
        '
        'txtAppRole
        '
        Me.txtAppRole.BackColor = System.Drawing.Color.White
        Me.txtAppRole.Location = New System.Drawing.Point(177, 79)
        Me.txtAppRole.Name = "txtAppRole"
        Me.txtAppRole.Size = New System.Drawing.Size(150, 20)
        Me.txtAppRole.TabIndex = 12
        Me.txtAppRole.Tag = "appRole"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 83)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 79
        Me.Label1.Tag = ""
        Me.Label1.Text = "App Role:"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(12, 57)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(87, 13)
        Me.Label32.TabIndex = 78
        Me.Label32.Tag = ""
        Me.Label32.Text = "Database Name:"
        '
        'txtSqlServer
        '
        Me.txtSqlServer.Location = New System.Drawing.Point(177, 27)
        Me.txtSqlServer.Name = "txtSqlServer"
        Me.txtSqlServer.Size = New System.Drawing.Size(150, 20)
        Me.txtSqlServer.TabIndex = 10
        Me.txtSqlServer.Tag = "sqlServer"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(12, 31)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(96, 13)
        Me.Label31.TabIndex = 77
        Me.Label31.Tag = ""
        Me.Label31.Text = "SQL Server Name:"
        '
        'txtDb
        '
        Me.txtDb.Location = New System.Drawing.Point(177, 53)
        Me.txtDb.Name = "txtDb"
        Me.txtDb.Size = New System.Drawing.Size(150, 20)
        Me.txtDb.TabIndex = 11
        Me.txtDb.Tag = "database"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmbCertApi)
        Me.GroupBox4.Controls.Add(Me.Label17)
        Me.GroupBox4.Location = New System.Drawing.Point(391, 69)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(353, 68)
        Me.GroupBox4.TabIndex = 19
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Certificate Check API Settings"
        '
        'cmbCertApi
        '
        Me.cmbCertApi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertApi.FormattingEnabled = True
        Me.cmbCertApi.Items.AddRange(New Object() {"Corestreet", "Evsator"})
        Me.cmbCertApi.Location = New System.Drawing.Point(128, 31)
        Me.cmbCertApi.Name = "cmbCertApi"
        Me.cmbCertApi.Size = New System.Drawing.Size(150, 21)
        Me.cmbCertApi.TabIndex = 20
        Me.cmbCertApi.Tag = "certCheckApi"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(14, 34)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(83, 13)
        Me.Label17.TabIndex = 102
        Me.Label17.Tag = ""
        Me.Label17.Text = "Cert Check API:"
        '
        'grpEvsatorApi
        '
        Me.grpEvsatorApi.Controls.Add(Me.txtCertCheckTimeout)
        Me.grpEvsatorApi.Controls.Add(Me.Label5)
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
        Me.grpEvsatorApi.Location = New System.Drawing.Point(391, 144)
        Me.grpEvsatorApi.Name = "grpEvsatorApi"
        Me.grpEvsatorApi.Size = New System.Drawing.Size(353, 328)
        Me.grpEvsatorApi.TabIndex = 22
        Me.grpEvsatorApi.TabStop = False
        Me.grpEvsatorApi.Text = "Evsator API Settings"
        '
        'txtCertCheckTimeout
        '
        Me.txtCertCheckTimeout.BackColor = System.Drawing.Color.White
        Me.txtCertCheckTimeout.Location = New System.Drawing.Point(130, 78)
        Me.txtCertCheckTimeout.Name = "txtCertCheckTimeout"
        Me.txtCertCheckTimeout.Size = New System.Drawing.Size(150, 20)
        Me.txtCertCheckTimeout.TabIndex = 25
        Me.txtCertCheckTimeout.Tag = "certCheckTimeout"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 80)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(118, 13)
        Me.Label5.TabIndex = 121
        Me.Label5.Tag = ""
        Me.Label5.Text = "Cert Check Timeout (s):"
        '
        'cmbCertCheckType
        '
        Me.cmbCertCheckType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCertCheckType.FormattingEnabled = True
        Me.cmbCertCheckType.Items.AddRange(New Object() {"OCSP", "SCVP"})
        Me.cmbCertCheckType.Location = New System.Drawing.Point(130, 50)
        Me.cmbCertCheckType.Name = "cmbCertCheckType"
        Me.cmbCertCheckType.Size = New System.Drawing.Size(150, 21)
        Me.cmbCertCheckType.TabIndex = 24
        Me.cmbCertCheckType.Tag = "certCheckType"
        '
        'lblCertCheckType
        '
        Me.lblCertCheckType.AutoSize = True
        Me.lblCertCheckType.Location = New System.Drawing.Point(13, 53)
        Me.lblCertCheckType.Name = "lblCertCheckType"
        Me.lblCertCheckType.Size = New System.Drawing.Size(90, 13)
        Me.lblCertCheckType.TabIndex = 119
        Me.lblCertCheckType.Tag = ""
        Me.lblCertCheckType.Text = "Cert Check Type:"
        '
        'btnDeleteUrl
        '
        Me.btnDeleteUrl.Location = New System.Drawing.Point(286, 165)
        Me.btnDeleteUrl.Name = "btnDeleteUrl"
        Me.btnDeleteUrl.Size = New System.Drawing.Size(56, 26)
        Me.btnDeleteUrl.TabIndex = 29
        Me.btnDeleteUrl.Text = "&Delete"
        Me.btnDeleteUrl.UseVisualStyleBackColor = True
        '
        'btnAddUrl
        '
        Me.btnAddUrl.Location = New System.Drawing.Point(286, 133)
        Me.btnAddUrl.Name = "btnAddUrl"
        Me.btnAddUrl.Size = New System.Drawing.Size(56, 26)
        Me.btnAddUrl.TabIndex = 28
        Me.btnAddUrl.Text = "&Add"
        Me.btnAddUrl.UseVisualStyleBackColor = True
        '
        'lstOcspUrls
        '
        Me.lstOcspUrls.FormattingEnabled = True
        Me.lstOcspUrls.Location = New System.Drawing.Point(130, 130)
        Me.lstOcspUrls.Name = "lstOcspUrls"
        Me.lstOcspUrls.Size = New System.Drawing.Size(150, 69)
        Me.lstOcspUrls.TabIndex = 27
        Me.lstOcspUrls.Tag = "evsatorOcspUrls"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(13, 132)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(69, 13)
        Me.Label18.TabIndex = 117
        Me.Label18.Tag = ""
        Me.Label18.Text = "OCSP URLs:"
        '
        'txtScvpUrl
        '
        Me.txtScvpUrl.BackColor = System.Drawing.Color.White
        Me.txtScvpUrl.Location = New System.Drawing.Point(130, 104)
        Me.txtScvpUrl.Name = "txtScvpUrl"
        Me.txtScvpUrl.Size = New System.Drawing.Size(150, 20)
        Me.txtScvpUrl.TabIndex = 26
        Me.txtScvpUrl.Tag = "evsatorScvpUrl"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(13, 106)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(63, 13)
        Me.Label16.TabIndex = 115
        Me.Label16.Tag = ""
        Me.Label16.Text = "SCVP URL:"
        '
        'txtEvsatorLicense
        '
        Me.txtEvsatorLicense.BackColor = System.Drawing.Color.White
        Me.txtEvsatorLicense.Location = New System.Drawing.Point(130, 24)
        Me.txtEvsatorLicense.Name = "txtEvsatorLicense"
        Me.txtEvsatorLicense.Size = New System.Drawing.Size(150, 20)
        Me.txtEvsatorLicense.TabIndex = 23
        Me.txtEvsatorLicense.Tag = "evsatorLicense"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(13, 26)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(105, 13)
        Me.Label15.TabIndex = 113
        Me.Label15.Tag = ""
        Me.Label15.Text = "Evsator License:"
        '
        'sbar
        '
        Me.sbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarLabel})
        Me.sbar.Location = New System.Drawing.Point(0, 534)
        Me.sbar.Name = "sbar"
        Me.sbar.Size = New System.Drawing.Size(764, 22)
        Me.sbar.TabIndex = 97
        Me.sbar.Text = "StatusStrip1"
        '
        'sbarLabel
        '
        Me.sbarLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.sbarLabel.Name = "sbarLabel"
        Me.sbarLabel.Overflow = System.Windows.Forms.ToolStripItemOverflow.Always
        Me.sbarLabel.Size = New System.Drawing.Size(0, 17)
        '
        'frmConfigCertScheduler
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 556)
        Me.Controls.Add(Me.sbar)
        Me.Controls.Add(Me.grpEvsatorApi)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label29)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigCertScheduler"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Scheduled User Certificate Check Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.cmbHours, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.grpEvsatorApi.ResumeLayout(False)
        Me.grpEvsatorApi.PerformLayout()
        Me.sbar.ResumeLayout(False)
        Me.sbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnOk As Button
    Private WithEvents btnCancel As Button
    Friend WithEvents Label29 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cmbCredentialDescriptions As ComboBox
    Friend WithEvents Label13 As Label
    Friend WithEvents txtIgnoreCredential As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents chkTextLog As CheckBox
    Friend WithEvents cmbValidAction As ComboBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label7 As Label
    Private WithEvents cmbHours As NumericUpDown
    Friend WithEvents Label3 As Label
    Private WithEvents cmbMinutes As NumericUpDown
    Friend WithEvents cmbInvalidAction As ComboBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label14 As Label
    Friend WithEvents txtAppRolePassword2 As TextBox
    Friend WithEvents txtAppRolePassword As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtAppRole As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents txtSqlServer As TextBox
    Friend WithEvents Label31 As Label
    Friend WithEvents txtDb As TextBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents cmbCertApi As ComboBox
    Friend WithEvents Label17 As Label
    Friend WithEvents grpEvsatorApi As GroupBox
    Friend WithEvents txtScvpUrl As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents txtEvsatorLicense As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents Label18 As Label
    Private WithEvents btnAddUrl As Button
    Friend WithEvents lstOcspUrls As ListBox
    Private WithEvents btnDeleteUrl As Button
    Friend WithEvents cmbCertCheckType As ComboBox
    Friend WithEvents lblCertCheckType As Label
    Friend WithEvents sbar As StatusStrip
    Friend WithEvents sbarLabel As ToolStripStatusLabel
    Friend WithEvents cmbCertType As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtCertCheckTimeout As TextBox
    Friend WithEvents Label5 As Label
End Class
