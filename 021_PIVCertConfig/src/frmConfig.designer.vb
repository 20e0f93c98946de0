Partial Class frmConfig
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.tbMain = New System.Windows.Forms.TabControl()
        Me.tbPage0 = New System.Windows.Forms.TabPage()
        Me.chkNornetroListener = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnEditNornetro = New System.Windows.Forms.Button()
        Me.txtClientListener = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnDeleteNornetro = New System.Windows.Forms.Button()
        Me.btnAddNornetro = New System.Windows.Forms.Button()
        Me.lstNornetro = New System.Windows.Forms.ListBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.txtOcspPort = New System.Windows.Forms.MaskedTextBox()
        Me.txtPort = New System.Windows.Forms.MaskedTextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.lblUDF1 = New System.Windows.Forms.Label()
        Me.grpEvsatorApi = New System.Windows.Forms.GroupBox()
        Me.txtCertCheckTimeout = New System.Windows.Forms.MaskedTextBox()
        Me.Label12 = New System.Windows.Forms.Label()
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
        Me.tbPage2 = New System.Windows.Forms.TabPage()
        Me.chkBraveVan = New System.Windows.Forms.CheckBox()
        Me.grpDalrivexSettings = New System.Windows.Forms.GroupBox()
        Me.txtDalriVexCertCheckPort = New System.Windows.Forms.MaskedTextBox()
        Me.txtDalriVexPort = New System.Windows.Forms.MaskedTextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.tbPage3 = New System.Windows.Forms.TabPage()
        Me.chkCertScheduler = New System.Windows.Forms.CheckBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.grpCertCheckSettings = New System.Windows.Forms.GroupBox()
        Me.cmbCertType = New System.Windows.Forms.ComboBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.cmbCredentialDescriptions = New System.Windows.Forms.ComboBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.txtIgnoreCredential = New System.Windows.Forms.TextBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.chkTextLog = New System.Windows.Forms.CheckBox()
        Me.cmbValidAction = New System.Windows.Forms.ComboBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cmbHours = New System.Windows.Forms.NumericUpDown()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.cmbMinutes = New System.Windows.Forms.NumericUpDown()
        Me.cmbInvalidAction = New System.Windows.Forms.ComboBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.tbPage4 = New System.Windows.Forms.TabPage()
        Me.chkEnrollmentListener = New System.Windows.Forms.CheckBox()
        Me.grpUserEnroll = New System.Windows.Forms.GroupBox()
        Me.chkCheckCerts = New System.Windows.Forms.CheckBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.grpPAM = New System.Windows.Forms.GroupBox()
        Me.chkPAM = New System.Windows.Forms.CheckBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.grpFASCN = New System.Windows.Forms.GroupBox()
        Me.cmbOrgId = New System.Windows.Forms.NumericUpDown()
        Me.cmbPersonOrgAssoc = New System.Windows.Forms.NumericUpDown()
        Me.cmbOrgCategory = New System.Windows.Forms.NumericUpDown()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.cmbCredentialCode = New System.Windows.Forms.NumericUpDown()
        Me.cmbPersonId = New System.Windows.Forms.NumericUpDown()
        Me.cmbCredentialSeries = New System.Windows.Forms.NumericUpDown()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.cmbSystemCode = New System.Windows.Forms.NumericUpDown()
        Me.cmbCredentialNumber = New System.Windows.Forms.NumericUpDown()
        Me.cmbAgencyCode = New System.Windows.Forms.NumericUpDown()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.grpNetwork = New System.Windows.Forms.GroupBox()
        Me.txtCertCheckPort = New System.Windows.Forms.MaskedTextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtEnrollPort = New System.Windows.Forms.MaskedTextBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.tbPage5 = New System.Windows.Forms.TabPage()
        Me.chkTouchSecureListener = New System.Windows.Forms.CheckBox()
        Me.grpTouchSecure = New System.Windows.Forms.GroupBox()
        Me.txtTouchPort = New System.Windows.Forms.MaskedTextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tbPage6 = New System.Windows.Forms.TabPage()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.CheckBox15 = New System.Windows.Forms.CheckBox()
        Me.CheckBox14 = New System.Windows.Forms.CheckBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.chk509Flags12 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags11 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags10 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags9 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags8 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags7 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags6 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags5 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags4 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags3 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags2 = New System.Windows.Forms.CheckBox()
        Me.chk509Flags1 = New System.Windows.Forms.CheckBox()
        Me.cmbLogLevel = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.CheckBox17 = New System.Windows.Forms.CheckBox()
        Me.CheckBox9 = New System.Windows.Forms.CheckBox()
        Me.CheckBox8 = New System.Windows.Forms.CheckBox()
        Me.CheckBox7 = New System.Windows.Forms.CheckBox()
        Me.CheckBox6 = New System.Windows.Forms.CheckBox()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckBox13 = New System.Windows.Forms.CheckBox()
        Me.CheckBox12 = New System.Windows.Forms.CheckBox()
        Me.CheckBox11 = New System.Windows.Forms.CheckBox()
        Me.CheckBox10 = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.grpFICAMValidationOptions = New System.Windows.Forms.GroupBox()
        Me.CheckBox16 = New System.Windows.Forms.CheckBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.sbar = New System.Windows.Forms.StatusStrip()
        Me.sbarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtIP = New PIVCertConfig.IPTextBox()
        Me.txtMiYIP = New PIVCertConfig.IPTextBox()
        Me.txtEnrollIP = New PIVCertConfig.IPTextBox()
        Me.txtTouchIP = New PIVCertConfig.IPTextBox()
        Me.tbMain.SuspendLayout()
        Me.tbPage0.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.grpEvsatorApi.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.tbPage2.SuspendLayout()
        Me.grpDalrivexSettings.SuspendLayout()
        Me.tbPage3.SuspendLayout()
        Me.grpCertCheckSettings.SuspendLayout()
        CType(Me.cmbHours, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbPage4.SuspendLayout()
        Me.grpUserEnroll.SuspendLayout()
        Me.grpPAM.SuspendLayout()
        Me.grpFASCN.SuspendLayout()
        CType(Me.cmbOrgId, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbPersonOrgAssoc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbOrgCategory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbCredentialCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbPersonId, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbCredentialSeries, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbSystemCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbCredentialNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbAgencyCode, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpNetwork.SuspendLayout()
        Me.tbPage5.SuspendLayout()
        Me.grpTouchSecure.SuspendLayout()
        Me.tbPage6.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpFICAMValidationOptions.SuspendLayout()
        Me.sbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbMain
        '
        Me.tbMain.Controls.Add(Me.tbPage0)
        Me.tbMain.Controls.Add(Me.tbPage2)
        Me.tbMain.Controls.Add(Me.tbPage3)
        Me.tbMain.Controls.Add(Me.tbPage4)
        Me.tbMain.Controls.Add(Me.tbPage5)
        Me.tbMain.Controls.Add(Me.tbPage6)
        Me.tbMain.Location = New System.Drawing.Point(8, 12)
        Me.tbMain.Name = "tbMain"
        Me.tbMain.SelectedIndex = 0
        Me.tbMain.Size = New System.Drawing.Size(728, 409)
        Me.tbMain.TabIndex = 0
        '
        'tbPage0
        '
        Me.tbPage0.Controls.Add(Me.chkNornetroListener)
        Me.tbPage0.Controls.Add(Me.GroupBox3)
        Me.tbPage0.Controls.Add(Me.GroupBox5)
        Me.tbPage0.Controls.Add(Me.grpEvsatorApi)
        Me.tbPage0.Controls.Add(Me.GroupBox4)
        Me.tbPage0.Location = New System.Drawing.Point(4, 22)
        Me.tbPage0.Name = "tbPage0"
        Me.tbPage0.Size = New System.Drawing.Size(720, 383)
        Me.tbPage0.TabIndex = 3
        Me.tbPage0.Text = "General"
        Me.tbPage0.UseVisualStyleBackColor = True
        '
        'chkNornetroListener
        '
        Me.chkNornetroListener.AutoSize = True
        Me.chkNornetroListener.Checked = True
        Me.chkNornetroListener.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNornetroListener.Location = New System.Drawing.Point(390, 48)
        Me.chkNornetroListener.Name = "chkNornetroListener"
        Me.chkNornetroListener.Size = New System.Drawing.Size(280, 17)
        Me.chkNornetroListener.TabIndex = 83
        Me.chkNornetroListener.Tag = "nornetroListener"
        Me.chkNornetroListener.Text = "Enable NORNETRO Listener (waits for NORNETRO transaction data)"
        Me.chkNornetroListener.UseVisualStyleBackColor = True
        Me.chkNornetroListener.Visible = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnEditNornetro)
        Me.GroupBox3.Controls.Add(Me.txtClientListener)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.btnDeleteNornetro)
        Me.GroupBox3.Controls.Add(Me.btnAddNornetro)
        Me.GroupBox3.Controls.Add(Me.lstNornetro)
        Me.GroupBox3.Location = New System.Drawing.Point(390, 184)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(509, 179)
        Me.GroupBox3.TabIndex = 82
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "RUUs:  (Configuration settings for each reader)"
        Me.GroupBox3.Visible = False
        '
        'btnEditNornetro
        '
        Me.btnEditNornetro.Location = New System.Drawing.Point(384, 24)
        Me.btnEditNornetro.Name = "btnEditNornetro"
        Me.btnEditNornetro.Size = New System.Drawing.Size(38, 22)
        Me.btnEditNornetro.TabIndex = 30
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
        Me.txtClientListener.TabIndex = 32
        Me.txtClientListener.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 89)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(419, 13)
        Me.Label1.TabIndex = 88
        Me.Label1.Text = "Client Listener Configuration: (Data can be forward for each NORNETRO to a client appl" & _
            "ication)"
        Me.Label1.Visible = False
        '
        'btnDeleteNornetro
        '
        Me.btnDeleteNornetro.Location = New System.Drawing.Point(426, 24)
        Me.btnDeleteNornetro.Name = "btnDeleteNornetro"
        Me.btnDeleteNornetro.Size = New System.Drawing.Size(50, 22)
        Me.btnDeleteNornetro.TabIndex = 31
        Me.btnDeleteNornetro.Text = "Dele&te"
        Me.btnDeleteNornetro.UseVisualStyleBackColor = True
        '
        'btnAddNornetro
        '
        Me.btnAddNornetro.Location = New System.Drawing.Point(341, 24)
        Me.btnAddNornetro.Name = "btnAddNornetro"
        Me.btnAddNornetro.Size = New System.Drawing.Size(38, 22)
        Me.btnAddNornetro.TabIndex = 29
        Me.btnAddNornetro.Text = "A&dd"
        Me.btnAddNornetro.UseVisualStyleBackColor = True
        '
        'lstNornetro
        '
        Me.lstNornetro.FormattingEnabled = True
        Me.lstNornetro.Location = New System.Drawing.Point(13, 24)
        Me.lstNornetro.Name = "lstNornetro"
        Me.lstNornetro.Size = New System.Drawing.Size(324, 134)
        Me.lstNornetro.TabIndex = 28
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.txtIP)
        Me.GroupBox5.Controls.Add(Me.txtOcspPort)
        Me.GroupBox5.Controls.Add(Me.txtPort)
        Me.GroupBox5.Controls.Add(Me.Label14)
        Me.GroupBox5.Controls.Add(Me.Label19)
        Me.GroupBox5.Controls.Add(Me.lblUDF1)
        Me.GroupBox5.Location = New System.Drawing.Point(390, 71)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(260, 106)
        Me.GroupBox5.TabIndex = 81
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Network Settings:"
        Me.GroupBox5.Visible = False
        '
        'txtOcspPort
        '
        Me.txtOcspPort.Location = New System.Drawing.Point(116, 69)
        Me.txtOcspPort.Mask = "00009"
        Me.txtOcspPort.Name = "txtOcspPort"
        Me.txtOcspPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtOcspPort.Size = New System.Drawing.Size(38, 20)
        Me.txtOcspPort.TabIndex = 94
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(116, 46)
        Me.txtPort.Mask = "00009"
        Me.txtPort.Name = "txtPort"
        Me.txtPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtPort.Size = New System.Drawing.Size(38, 20)
        Me.txtPort.TabIndex = 81
        Me.txtPort.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtPort.ValidatingType = GetType(Integer)
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(10, 72)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(61, 13)
        Me.Label14.TabIndex = 93
        Me.Label14.Text = "OCSP Port:"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(10, 49)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(29, 13)
        Me.Label19.TabIndex = 89
        Me.Label19.Text = "Port:"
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
        'grpEvsatorApi
        '
        Me.grpEvsatorApi.Controls.Add(Me.txtCertCheckTimeout)
        Me.grpEvsatorApi.Controls.Add(Me.Label12)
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
        Me.grpEvsatorApi.Location = New System.Drawing.Point(15, 89)
        Me.grpEvsatorApi.Name = "grpEvsatorApi"
        Me.grpEvsatorApi.Size = New System.Drawing.Size(353, 234)
        Me.grpEvsatorApi.TabIndex = 78
        Me.grpEvsatorApi.TabStop = False
        Me.grpEvsatorApi.Text = "Evsator API Settings"
        '
        'txtCertCheckTimeout
        '
        Me.txtCertCheckTimeout.Location = New System.Drawing.Point(130, 80)
        Me.txtCertCheckTimeout.Mask = "00009"
        Me.txtCertCheckTimeout.Name = "txtCertCheckTimeout"
        Me.txtCertCheckTimeout.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtCertCheckTimeout.Size = New System.Drawing.Size(38, 20)
        Me.txtCertCheckTimeout.TabIndex = 122
        Me.txtCertCheckTimeout.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtCertCheckTimeout.ValidatingType = GetType(Integer)
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(13, 80)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(118, 13)
        Me.Label12.TabIndex = 121
        Me.Label12.Tag = ""
        Me.Label12.Text = "Cert Check Timeout (s):"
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
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmbCertApi)
        Me.GroupBox4.Controls.Add(Me.Label17)
        Me.GroupBox4.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(353, 68)
        Me.GroupBox4.TabIndex = 77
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
        'tbPage2
        '
        Me.tbPage2.Controls.Add(Me.chkBraveVan)
        Me.tbPage2.Controls.Add(Me.grpDalrivexSettings)
        Me.tbPage2.Location = New System.Drawing.Point(4, 22)
        Me.tbPage2.Name = "tbPage2"
        Me.tbPage2.Size = New System.Drawing.Size(720, 383)
        Me.tbPage2.TabIndex = 5
        Me.tbPage2.Text = "BraveVan"
        Me.tbPage2.UseVisualStyleBackColor = True
        '
        'chkBraveVan
        '
        Me.chkBraveVan.AutoSize = True
        Me.chkBraveVan.Location = New System.Drawing.Point(15, 15)
        Me.chkBraveVan.Name = "chkBraveVan"
        Me.chkBraveVan.Size = New System.Drawing.Size(268, 17)
        Me.chkBraveVan.TabIndex = 4
        Me.chkBraveVan.Tag = "braveVan"
        Me.chkBraveVan.Text = "Enable BraveVan (waits for DalriVex transaction data)"
        Me.chkBraveVan.UseVisualStyleBackColor = True
        '
        'grpDalrivexSettings
        '
        Me.grpDalrivexSettings.Controls.Add(Me.txtMiYIP)
        Me.grpDalrivexSettings.Controls.Add(Me.txtDalriVexCertCheckPort)
        Me.grpDalrivexSettings.Controls.Add(Me.txtDalriVexPort)
        Me.grpDalrivexSettings.Controls.Add(Me.Label20)
        Me.grpDalrivexSettings.Controls.Add(Me.Label21)
        Me.grpDalrivexSettings.Controls.Add(Me.Label22)
        Me.grpDalrivexSettings.Enabled = False
        Me.grpDalrivexSettings.Location = New System.Drawing.Point(15, 39)
        Me.grpDalrivexSettings.Name = "grpDalrivexSettings"
        Me.grpDalrivexSettings.Size = New System.Drawing.Size(260, 110)
        Me.grpDalrivexSettings.TabIndex = 1
        Me.grpDalrivexSettings.TabStop = False
        Me.grpDalrivexSettings.Text = "Network Settings:"
        '
        'txtDalriVexCertCheckPort
        '
        Me.txtDalriVexCertCheckPort.Location = New System.Drawing.Point(116, 73)
        Me.txtDalriVexCertCheckPort.Mask = "00009"
        Me.txtDalriVexCertCheckPort.Name = "txtDalriVexCertCheckPort"
        Me.txtDalriVexCertCheckPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtDalriVexCertCheckPort.Size = New System.Drawing.Size(38, 20)
        Me.txtDalriVexCertCheckPort.TabIndex = 97
        Me.txtDalriVexCertCheckPort.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtDalriVexCertCheckPort.ValidatingType = GetType(Integer)
        '
        'txtDalriVexPort
        '
        Me.txtDalriVexPort.Location = New System.Drawing.Point(116, 49)
        Me.txtDalriVexPort.Mask = "00009"
        Me.txtDalriVexPort.Name = "txtDalriVexPort"
        Me.txtDalriVexPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtDalriVexPort.Size = New System.Drawing.Size(38, 20)
        Me.txtDalriVexPort.TabIndex = 96
        Me.txtDalriVexPort.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtDalriVexPort.ValidatingType = GetType(Integer)
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(10, 73)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(82, 13)
        Me.Label20.TabIndex = 95
        Me.Label20.Text = "CertCheck Port:"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(10, 49)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(29, 13)
        Me.Label21.TabIndex = 89
        Me.Label21.Text = "Port:"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(10, 26)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(61, 13)
        Me.Label22.TabIndex = 77
        Me.Label22.Text = "IP Address:"
        '
        'tbPage3
        '
        Me.tbPage3.Controls.Add(Me.chkCertScheduler)
        Me.tbPage3.Controls.Add(Me.Label23)
        Me.tbPage3.Controls.Add(Me.grpCertCheckSettings)
        Me.tbPage3.Location = New System.Drawing.Point(4, 22)
        Me.tbPage3.Name = "tbPage3"
        Me.tbPage3.Size = New System.Drawing.Size(720, 383)
        Me.tbPage3.TabIndex = 6
        Me.tbPage3.Text = "Scheduled User Certificate Checking"
        Me.tbPage3.UseVisualStyleBackColor = True
        '
        'chkCertScheduler
        '
        Me.chkCertScheduler.AutoSize = True
        Me.chkCertScheduler.Location = New System.Drawing.Point(15, 15)
        Me.chkCertScheduler.Name = "chkCertScheduler"
        Me.chkCertScheduler.Size = New System.Drawing.Size(236, 17)
        Me.chkCertScheduler.TabIndex = 76
        Me.chkCertScheduler.Tag = "certScheduler"
        Me.chkCertScheduler.Text = "Enable Scheduled User Certificate Checking"
        Me.chkCertScheduler.UseVisualStyleBackColor = True
        '
        'Label23
        '
        Me.Label23.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.ForeColor = System.Drawing.Color.Black
        Me.Label23.Location = New System.Drawing.Point(15, 42)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(530, 50)
        Me.Label23.TabIndex = 75
        Me.Label23.Text = resources.GetString("Label23.Text")
        '
        'grpCertCheckSettings
        '
        Me.grpCertCheckSettings.Controls.Add(Me.cmbCertType)
        Me.grpCertCheckSettings.Controls.Add(Me.Label24)
        Me.grpCertCheckSettings.Controls.Add(Me.cmbCredentialDescriptions)
        Me.grpCertCheckSettings.Controls.Add(Me.Label25)
        Me.grpCertCheckSettings.Controls.Add(Me.txtIgnoreCredential)
        Me.grpCertCheckSettings.Controls.Add(Me.Label26)
        Me.grpCertCheckSettings.Controls.Add(Me.Label27)
        Me.grpCertCheckSettings.Controls.Add(Me.chkTextLog)
        Me.grpCertCheckSettings.Controls.Add(Me.cmbValidAction)
        Me.grpCertCheckSettings.Controls.Add(Me.Label28)
        Me.grpCertCheckSettings.Controls.Add(Me.Label30)
        Me.grpCertCheckSettings.Controls.Add(Me.cmbHours)
        Me.grpCertCheckSettings.Controls.Add(Me.Label31)
        Me.grpCertCheckSettings.Controls.Add(Me.cmbMinutes)
        Me.grpCertCheckSettings.Controls.Add(Me.cmbInvalidAction)
        Me.grpCertCheckSettings.Controls.Add(Me.Label32)
        Me.grpCertCheckSettings.Controls.Add(Me.Label33)
        Me.grpCertCheckSettings.Enabled = False
        Me.grpCertCheckSettings.Location = New System.Drawing.Point(15, 107)
        Me.grpCertCheckSettings.Name = "grpCertCheckSettings"
        Me.grpCertCheckSettings.Size = New System.Drawing.Size(364, 229)
        Me.grpCertCheckSettings.TabIndex = 74
        Me.grpCertCheckSettings.TabStop = False
        Me.grpCertCheckSettings.Text = "Certification Check Settings"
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
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(15, 32)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(78, 13)
        Me.Label24.TabIndex = 121
        Me.Label24.Tag = ""
        Me.Label24.Text = "User Cert Type"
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
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(15, 141)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(115, 13)
        Me.Label25.TabIndex = 109
        Me.Label25.Tag = ""
        Me.Label25.Text = "Credentials to Process:"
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
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(15, 167)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(158, 13)
        Me.Label26.TabIndex = 107
        Me.Label26.Tag = ""
        Me.Label26.Text = "Credential Description to Ignore:"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(15, 196)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(80, 13)
        Me.Label27.TabIndex = 104
        Me.Label27.Tag = ""
        Me.Label27.Text = "Write Text Log:"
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
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(15, 113)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(106, 13)
        Me.Label28.TabIndex = 102
        Me.Label28.Tag = ""
        Me.Label28.Text = "For Valid Certificates:"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(223, 62)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(35, 13)
        Me.Label30.TabIndex = 93
        Me.Label30.Text = "Hours"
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
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(309, 63)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(44, 13)
        Me.Label31.TabIndex = 91
        Me.Label31.Text = "Minutes"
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
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(15, 87)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(114, 13)
        Me.Label32.TabIndex = 74
        Me.Label32.Tag = ""
        Me.Label32.Text = "For Invalid Certificates:"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(15, 58)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(79, 13)
        Me.Label33.TabIndex = 64
        Me.Label33.Tag = ""
        Me.Label33.Text = "Check Interval:"
        '
        'tbPage4
        '
        Me.tbPage4.Controls.Add(Me.chkEnrollmentListener)
        Me.tbPage4.Controls.Add(Me.grpUserEnroll)
        Me.tbPage4.Controls.Add(Me.grpPAM)
        Me.tbPage4.Controls.Add(Me.grpFASCN)
        Me.tbPage4.Controls.Add(Me.grpNetwork)
        Me.tbPage4.Location = New System.Drawing.Point(4, 22)
        Me.tbPage4.Name = "tbPage4"
        Me.tbPage4.Size = New System.Drawing.Size(720, 383)
        Me.tbPage4.TabIndex = 7
        Me.tbPage4.Text = "Enrollment Listener"
        Me.tbPage4.UseVisualStyleBackColor = True
        '
        'chkEnrollmentListener
        '
        Me.chkEnrollmentListener.AutoSize = True
        Me.chkEnrollmentListener.Location = New System.Drawing.Point(15, 15)
        Me.chkEnrollmentListener.Name = "chkEnrollmentListener"
        Me.chkEnrollmentListener.Size = New System.Drawing.Size(307, 17)
        Me.chkEnrollmentListener.TabIndex = 26
        Me.chkEnrollmentListener.Tag = "enrollmentListener"
        Me.chkEnrollmentListener.Text = "Enable Enrollment Listener (waits for client apps to connect)"
        Me.chkEnrollmentListener.UseVisualStyleBackColor = True
        '
        'grpUserEnroll
        '
        Me.grpUserEnroll.Controls.Add(Me.chkCheckCerts)
        Me.grpUserEnroll.Controls.Add(Me.Label34)
        Me.grpUserEnroll.Enabled = False
        Me.grpUserEnroll.Location = New System.Drawing.Point(15, 133)
        Me.grpUserEnroll.Name = "grpUserEnroll"
        Me.grpUserEnroll.Size = New System.Drawing.Size(243, 60)
        Me.grpUserEnroll.TabIndex = 23
        Me.grpUserEnroll.TabStop = False
        Me.grpUserEnroll.Text = "User Enrollment Settings"
        Me.grpUserEnroll.Visible = False
        '
        'chkCheckCerts
        '
        Me.chkCheckCerts.AutoSize = True
        Me.chkCheckCerts.Location = New System.Drawing.Point(99, 27)
        Me.chkCheckCerts.Name = "chkCheckCerts"
        Me.chkCheckCerts.Size = New System.Drawing.Size(15, 14)
        Me.chkCheckCerts.TabIndex = 10
        Me.chkCheckCerts.Tag = "enrollmentCertCheck"
        Me.chkCheckCerts.UseVisualStyleBackColor = True
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(10, 25)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(68, 13)
        Me.Label34.TabIndex = 100
        Me.Label34.Text = "Check Certs:"
        '
        'grpPAM
        '
        Me.grpPAM.Controls.Add(Me.chkPAM)
        Me.grpPAM.Controls.Add(Me.Label35)
        Me.grpPAM.Enabled = False
        Me.grpPAM.Location = New System.Drawing.Point(15, 206)
        Me.grpPAM.Name = "grpPAM"
        Me.grpPAM.Size = New System.Drawing.Size(243, 53)
        Me.grpPAM.TabIndex = 25
        Me.grpPAM.TabStop = False
        Me.grpPAM.Text = "ActivIdentity PAM Integration"
        Me.grpPAM.Visible = False
        '
        'chkPAM
        '
        Me.chkPAM.AutoSize = True
        Me.chkPAM.Location = New System.Drawing.Point(150, 26)
        Me.chkPAM.Name = "chkPAM"
        Me.chkPAM.Size = New System.Drawing.Size(15, 14)
        Me.chkPAM.TabIndex = 22
        Me.chkPAM.Tag = "pamEnrollment"
        Me.chkPAM.UseVisualStyleBackColor = True
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(10, 25)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(132, 13)
        Me.Label35.TabIndex = 100
        Me.Label35.Text = "Enroll PAM PIV Credential:"
        '
        'grpFASCN
        '
        Me.grpFASCN.Controls.Add(Me.cmbOrgId)
        Me.grpFASCN.Controls.Add(Me.cmbPersonOrgAssoc)
        Me.grpFASCN.Controls.Add(Me.cmbOrgCategory)
        Me.grpFASCN.Controls.Add(Me.Label36)
        Me.grpFASCN.Controls.Add(Me.Label37)
        Me.grpFASCN.Controls.Add(Me.Label38)
        Me.grpFASCN.Controls.Add(Me.cmbCredentialCode)
        Me.grpFASCN.Controls.Add(Me.cmbPersonId)
        Me.grpFASCN.Controls.Add(Me.cmbCredentialSeries)
        Me.grpFASCN.Controls.Add(Me.Label39)
        Me.grpFASCN.Controls.Add(Me.Label40)
        Me.grpFASCN.Controls.Add(Me.Label41)
        Me.grpFASCN.Controls.Add(Me.cmbSystemCode)
        Me.grpFASCN.Controls.Add(Me.cmbCredentialNumber)
        Me.grpFASCN.Controls.Add(Me.cmbAgencyCode)
        Me.grpFASCN.Controls.Add(Me.Label42)
        Me.grpFASCN.Controls.Add(Me.Label43)
        Me.grpFASCN.Controls.Add(Me.Label44)
        Me.grpFASCN.Enabled = False
        Me.grpFASCN.Location = New System.Drawing.Point(269, 41)
        Me.grpFASCN.Name = "grpFASCN"
        Me.grpFASCN.Size = New System.Drawing.Size(243, 237)
        Me.grpFASCN.TabIndex = 24
        Me.grpFASCN.TabStop = False
        Me.grpFASCN.Text = "FASCN UDFs"
        Me.grpFASCN.Visible = False
        '
        'cmbOrgId
        '
        Me.cmbOrgId.Location = New System.Drawing.Point(148, 176)
        Me.cmbOrgId.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbOrgId.Name = "cmbOrgId"
        Me.cmbOrgId.Size = New System.Drawing.Size(46, 20)
        Me.cmbOrgId.TabIndex = 19
        '
        'cmbPersonOrgAssoc
        '
        Me.cmbPersonOrgAssoc.Location = New System.Drawing.Point(148, 198)
        Me.cmbPersonOrgAssoc.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbPersonOrgAssoc.Name = "cmbPersonOrgAssoc"
        Me.cmbPersonOrgAssoc.Size = New System.Drawing.Size(46, 20)
        Me.cmbPersonOrgAssoc.TabIndex = 20
        '
        'cmbOrgCategory
        '
        Me.cmbOrgCategory.Location = New System.Drawing.Point(148, 154)
        Me.cmbOrgCategory.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbOrgCategory.Name = "cmbOrgCategory"
        Me.cmbOrgCategory.Size = New System.Drawing.Size(46, 20)
        Me.cmbOrgCategory.TabIndex = 18
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(10, 202)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(95, 13)
        Me.Label36.TabIndex = 93
        Me.Label36.Text = "Person Org Assoc:"
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(10, 180)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(39, 13)
        Me.Label37.TabIndex = 92
        Me.Label37.Text = "Org Id:"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(10, 158)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(72, 13)
        Me.Label38.TabIndex = 91
        Me.Label38.Text = "Org Category:"
        '
        'cmbCredentialCode
        '
        Me.cmbCredentialCode.Location = New System.Drawing.Point(148, 110)
        Me.cmbCredentialCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialCode.Name = "cmbCredentialCode"
        Me.cmbCredentialCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialCode.TabIndex = 16
        '
        'cmbPersonId
        '
        Me.cmbPersonId.Location = New System.Drawing.Point(148, 132)
        Me.cmbPersonId.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbPersonId.Name = "cmbPersonId"
        Me.cmbPersonId.Size = New System.Drawing.Size(46, 20)
        Me.cmbPersonId.TabIndex = 17
        '
        'cmbCredentialSeries
        '
        Me.cmbCredentialSeries.Location = New System.Drawing.Point(148, 88)
        Me.cmbCredentialSeries.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialSeries.Name = "cmbCredentialSeries"
        Me.cmbCredentialSeries.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialSeries.TabIndex = 15
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(10, 136)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(55, 13)
        Me.Label39.TabIndex = 87
        Me.Label39.Text = "Person Id:"
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(10, 114)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(85, 13)
        Me.Label40.TabIndex = 86
        Me.Label40.Text = "Credential Code:"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(10, 92)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(89, 13)
        Me.Label41.TabIndex = 85
        Me.Label41.Text = "Credential Series:"
        '
        'cmbSystemCode
        '
        Me.cmbSystemCode.Location = New System.Drawing.Point(148, 44)
        Me.cmbSystemCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbSystemCode.Name = "cmbSystemCode"
        Me.cmbSystemCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbSystemCode.TabIndex = 13
        '
        'cmbCredentialNumber
        '
        Me.cmbCredentialNumber.Location = New System.Drawing.Point(148, 66)
        Me.cmbCredentialNumber.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbCredentialNumber.Name = "cmbCredentialNumber"
        Me.cmbCredentialNumber.Size = New System.Drawing.Size(46, 20)
        Me.cmbCredentialNumber.TabIndex = 14
        '
        'cmbAgencyCode
        '
        Me.cmbAgencyCode.Location = New System.Drawing.Point(148, 22)
        Me.cmbAgencyCode.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.cmbAgencyCode.Name = "cmbAgencyCode"
        Me.cmbAgencyCode.Size = New System.Drawing.Size(46, 20)
        Me.cmbAgencyCode.TabIndex = 12
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.Location = New System.Drawing.Point(10, 70)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(97, 13)
        Me.Label42.TabIndex = 81
        Me.Label42.Text = "Credential Number:"
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Location = New System.Drawing.Point(10, 48)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(72, 13)
        Me.Label43.TabIndex = 79
        Me.Label43.Text = "System Code:"
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Location = New System.Drawing.Point(10, 26)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(74, 13)
        Me.Label44.TabIndex = 77
        Me.Label44.Text = "Agency Code:"
        '
        'grpNetwork
        '
        Me.grpNetwork.Controls.Add(Me.txtCertCheckPort)
        Me.grpNetwork.Controls.Add(Me.Label4)
        Me.grpNetwork.Controls.Add(Me.txtEnrollIP)
        Me.grpNetwork.Controls.Add(Me.txtEnrollPort)
        Me.grpNetwork.Controls.Add(Me.Label45)
        Me.grpNetwork.Controls.Add(Me.Label46)
        Me.grpNetwork.Enabled = False
        Me.grpNetwork.Location = New System.Drawing.Point(15, 41)
        Me.grpNetwork.Name = "grpNetwork"
        Me.grpNetwork.Size = New System.Drawing.Size(243, 82)
        Me.grpNetwork.TabIndex = 22
        Me.grpNetwork.TabStop = False
        Me.grpNetwork.Text = "Network Settings:"
        '
        'txtCertCheckPort
        '
        Me.txtCertCheckPort.Location = New System.Drawing.Point(199, 62)
        Me.txtCertCheckPort.Mask = "00009"
        Me.txtCertCheckPort.Name = "txtCertCheckPort"
        Me.txtCertCheckPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtCertCheckPort.Size = New System.Drawing.Size(38, 20)
        Me.txtCertCheckPort.TabIndex = 104
        Me.txtCertCheckPort.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtCertCheckPort.ValidatingType = GetType(Integer)
        Me.txtCertCheckPort.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(110, 62)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(85, 13)
        Me.Label4.TabIndex = 103
        Me.Label4.Text = "Cert Check Port:"
        Me.Label4.Visible = False
        '
        'txtEnrollPort
        '
        Me.txtEnrollPort.Location = New System.Drawing.Point(99, 55)
        Me.txtEnrollPort.Mask = "00009"
        Me.txtEnrollPort.Name = "txtEnrollPort"
        Me.txtEnrollPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtEnrollPort.Size = New System.Drawing.Size(38, 20)
        Me.txtEnrollPort.TabIndex = 97
        Me.txtEnrollPort.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtEnrollPort.ValidatingType = GetType(Integer)
        '
        'Label45
        '
        Me.Label45.AutoSize = True
        Me.Label45.Location = New System.Drawing.Point(10, 55)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(29, 13)
        Me.Label45.TabIndex = 89
        Me.Label45.Text = "Port:"
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(10, 26)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(61, 13)
        Me.Label46.TabIndex = 77
        Me.Label46.Text = "IP Address:"
        '
        'tbPage5
        '
        Me.tbPage5.Controls.Add(Me.chkTouchSecureListener)
        Me.tbPage5.Controls.Add(Me.grpTouchSecure)
        Me.tbPage5.Location = New System.Drawing.Point(4, 22)
        Me.tbPage5.Name = "tbPage5"
        Me.tbPage5.Size = New System.Drawing.Size(720, 383)
        Me.tbPage5.TabIndex = 8
        Me.tbPage5.Text = "TouchSecure Listener"
        Me.tbPage5.UseVisualStyleBackColor = True
        '
        'chkTouchSecureListener
        '
        Me.chkTouchSecureListener.AutoSize = True
        Me.chkTouchSecureListener.Location = New System.Drawing.Point(15, 15)
        Me.chkTouchSecureListener.Name = "chkTouchSecureListener"
        Me.chkTouchSecureListener.Size = New System.Drawing.Size(362, 17)
        Me.chkTouchSecureListener.TabIndex = 6
        Me.chkTouchSecureListener.Tag = "braveVan"
        Me.chkTouchSecureListener.Text = "Enable TouchSecure Listener (waits for TouchSecure transaction data)"
        Me.chkTouchSecureListener.UseVisualStyleBackColor = True
        '
        'grpTouchSecure
        '
        Me.grpTouchSecure.Controls.Add(Me.txtTouchIP)
        Me.grpTouchSecure.Controls.Add(Me.txtTouchPort)
        Me.grpTouchSecure.Controls.Add(Me.Label8)
        Me.grpTouchSecure.Controls.Add(Me.Label9)
        Me.grpTouchSecure.Enabled = False
        Me.grpTouchSecure.Location = New System.Drawing.Point(15, 38)
        Me.grpTouchSecure.Name = "grpTouchSecure"
        Me.grpTouchSecure.Size = New System.Drawing.Size(260, 87)
        Me.grpTouchSecure.TabIndex = 5
        Me.grpTouchSecure.TabStop = False
        Me.grpTouchSecure.Text = "Network Settings:"
        '
        'txtTouchPort
        '
        Me.txtTouchPort.Location = New System.Drawing.Point(116, 49)
        Me.txtTouchPort.Mask = "00009"
        Me.txtTouchPort.Name = "txtTouchPort"
        Me.txtTouchPort.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtTouchPort.Size = New System.Drawing.Size(38, 20)
        Me.txtTouchPort.TabIndex = 96
        Me.txtTouchPort.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.txtTouchPort.ValidatingType = GetType(Integer)
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 49)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 13)
        Me.Label8.TabIndex = 89
        Me.Label8.Text = "Port:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 26)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(61, 13)
        Me.Label9.TabIndex = 77
        Me.Label9.Text = "IP Address:"
        '
        'tbPage6
        '
        Me.tbPage6.Controls.Add(Me.GroupBox7)
        Me.tbPage6.Controls.Add(Me.GroupBox6)
        Me.tbPage6.Controls.Add(Me.cmbLogLevel)
        Me.tbPage6.Controls.Add(Me.Label5)
        Me.tbPage6.Controls.Add(Me.GroupBox2)
        Me.tbPage6.Controls.Add(Me.GroupBox1)
        Me.tbPage6.Controls.Add(Me.Label3)
        Me.tbPage6.Controls.Add(Me.grpFICAMValidationOptions)
        Me.tbPage6.Controls.Add(Me.Label2)
        Me.tbPage6.Location = New System.Drawing.Point(4, 22)
        Me.tbPage6.Name = "tbPage6"
        Me.tbPage6.Size = New System.Drawing.Size(720, 383)
        Me.tbPage6.TabIndex = 9
        Me.tbPage6.Text = "FICAM Validation Options"
        Me.tbPage6.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.CheckBox15)
        Me.GroupBox7.Controls.Add(Me.CheckBox14)
        Me.GroupBox7.Location = New System.Drawing.Point(233, 202)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(202, 95)
        Me.GroupBox7.TabIndex = 9
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "PKI Validation Options"
        '
        'CheckBox15
        '
        Me.CheckBox15.AutoSize = True
        Me.CheckBox15.Checked = True
        Me.CheckBox15.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox15.Location = New System.Drawing.Point(7, 46)
        Me.CheckBox15.Name = "CheckBox15"
        Me.CheckBox15.Size = New System.Drawing.Size(142, 17)
        Me.CheckBox15.TabIndex = 10
        Me.CheckBox15.Text = "Use strict name chaining"
        Me.CheckBox15.UseVisualStyleBackColor = True
        '
        'CheckBox14
        '
        Me.CheckBox14.AutoSize = True
        Me.CheckBox14.Checked = True
        Me.CheckBox14.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox14.Location = New System.Drawing.Point(7, 23)
        Me.CheckBox14.Name = "CheckBox14"
        Me.CheckBox14.Size = New System.Drawing.Size(169, 17)
        Me.CheckBox14.TabIndex = 9
        Me.CheckBox14.Text = "Use strict AKID-SKID chaining"
        Me.CheckBox14.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.chk509Flags12)
        Me.GroupBox6.Controls.Add(Me.chk509Flags11)
        Me.GroupBox6.Controls.Add(Me.chk509Flags10)
        Me.GroupBox6.Controls.Add(Me.chk509Flags9)
        Me.GroupBox6.Controls.Add(Me.chk509Flags8)
        Me.GroupBox6.Controls.Add(Me.chk509Flags7)
        Me.GroupBox6.Controls.Add(Me.chk509Flags6)
        Me.GroupBox6.Controls.Add(Me.chk509Flags5)
        Me.GroupBox6.Controls.Add(Me.chk509Flags4)
        Me.GroupBox6.Controls.Add(Me.chk509Flags3)
        Me.GroupBox6.Controls.Add(Me.chk509Flags2)
        Me.GroupBox6.Controls.Add(Me.chk509Flags1)
        Me.GroupBox6.Location = New System.Drawing.Point(441, 69)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(269, 292)
        Me.GroupBox6.TabIndex = 7
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "X509 Certificate Verification Flags"
        '
        'chk509Flags12
        '
        Me.chk509Flags12.AutoSize = True
        Me.chk509Flags12.Location = New System.Drawing.Point(6, 269)
        Me.chk509Flags12.Name = "chk509Flags12"
        Me.chk509Flags12.Size = New System.Drawing.Size(180, 17)
        Me.chk509Flags12.TabIndex = 22
        Me.chk509Flags12.Tag = "11"
        Me.chk509Flags12.Text = "IgnoreRootRevocationUnknown"
        Me.chk509Flags12.UseVisualStyleBackColor = True
        '
        'chk509Flags11
        '
        Me.chk509Flags11.AutoSize = True
        Me.chk509Flags11.Location = New System.Drawing.Point(6, 246)
        Me.chk509Flags11.Name = "chk509Flags11"
        Me.chk509Flags11.Size = New System.Drawing.Size(245, 17)
        Me.chk509Flags11.TabIndex = 21
        Me.chk509Flags11.Tag = "10"
        Me.chk509Flags11.Text = "IgnoreCertificateAuthorityRevocationUnknown"
        Me.chk509Flags11.UseVisualStyleBackColor = True
        '
        'chk509Flags10
        '
        Me.chk509Flags10.AutoSize = True
        Me.chk509Flags10.Location = New System.Drawing.Point(6, 223)
        Me.chk509Flags10.Name = "chk509Flags10"
        Me.chk509Flags10.Size = New System.Drawing.Size(199, 17)
        Me.chk509Flags10.TabIndex = 20
        Me.chk509Flags10.Tag = "9"
        Me.chk509Flags10.Text = "IgnoreCtlSignerRevocationUnknown"
        Me.chk509Flags10.UseVisualStyleBackColor = True
        '
        'chk509Flags9
        '
        Me.chk509Flags9.AutoSize = True
        Me.chk509Flags9.Location = New System.Drawing.Point(6, 200)
        Me.chk509Flags9.Name = "chk509Flags9"
        Me.chk509Flags9.Size = New System.Drawing.Size(176, 17)
        Me.chk509Flags9.TabIndex = 19
        Me.chk509Flags9.Tag = "8"
        Me.chk509Flags9.Text = "IgnoreEndRevocationUnknown"
        Me.chk509Flags9.UseVisualStyleBackColor = True
        '
        'chk509Flags8
        '
        Me.chk509Flags8.AutoSize = True
        Me.chk509Flags8.Location = New System.Drawing.Point(6, 177)
        Me.chk509Flags8.Name = "chk509Flags8"
        Me.chk509Flags8.Size = New System.Drawing.Size(115, 17)
        Me.chk509Flags8.TabIndex = 18
        Me.chk509Flags8.Tag = "7"
        Me.chk509Flags8.Text = "IgnoreInvalidPolicy"
        Me.chk509Flags8.UseVisualStyleBackColor = True
        '
        'chk509Flags7
        '
        Me.chk509Flags7.AutoSize = True
        Me.chk509Flags7.Location = New System.Drawing.Point(6, 154)
        Me.chk509Flags7.Name = "chk509Flags7"
        Me.chk509Flags7.Size = New System.Drawing.Size(115, 17)
        Me.chk509Flags7.TabIndex = 17
        Me.chk509Flags7.Tag = "6"
        Me.chk509Flags7.Text = "IgnoreInvalidName"
        Me.chk509Flags7.UseVisualStyleBackColor = True
        '
        'chk509Flags6
        '
        Me.chk509Flags6.AutoSize = True
        Me.chk509Flags6.Location = New System.Drawing.Point(6, 131)
        Me.chk509Flags6.Name = "chk509Flags6"
        Me.chk509Flags6.Size = New System.Drawing.Size(119, 17)
        Me.chk509Flags6.TabIndex = 16
        Me.chk509Flags6.Tag = "5"
        Me.chk509Flags6.Text = "IgnoreWrongUsage"
        Me.chk509Flags6.UseVisualStyleBackColor = True
        '
        'chk509Flags5
        '
        Me.chk509Flags5.AutoSize = True
        Me.chk509Flags5.Location = New System.Drawing.Point(6, 111)
        Me.chk509Flags5.Name = "chk509Flags5"
        Me.chk509Flags5.Size = New System.Drawing.Size(185, 17)
        Me.chk509Flags5.TabIndex = 15
        Me.chk509Flags5.Tag = "4"
        Me.chk509Flags5.Text = "AllowUnknownCertificateAuthority"
        Me.chk509Flags5.UseVisualStyleBackColor = True
        '
        'chk509Flags4
        '
        Me.chk509Flags4.AutoSize = True
        Me.chk509Flags4.Location = New System.Drawing.Point(6, 88)
        Me.chk509Flags4.Name = "chk509Flags4"
        Me.chk509Flags4.Size = New System.Drawing.Size(165, 17)
        Me.chk509Flags4.TabIndex = 14
        Me.chk509Flags4.Tag = "3"
        Me.chk509Flags4.Text = "IgnoreInvalidBasicConstraints"
        Me.chk509Flags4.UseVisualStyleBackColor = True
        '
        'chk509Flags3
        '
        Me.chk509Flags3.AutoSize = True
        Me.chk509Flags3.Location = New System.Drawing.Point(6, 65)
        Me.chk509Flags3.Name = "chk509Flags3"
        Me.chk509Flags3.Size = New System.Drawing.Size(130, 17)
        Me.chk509Flags3.TabIndex = 13
        Me.chk509Flags3.Tag = "2"
        Me.chk509Flags3.Text = "IgnoreNotTimeNested"
        Me.chk509Flags3.UseVisualStyleBackColor = True
        '
        'chk509Flags2
        '
        Me.chk509Flags2.AutoSize = True
        Me.chk509Flags2.Location = New System.Drawing.Point(6, 42)
        Me.chk509Flags2.Name = "chk509Flags2"
        Me.chk509Flags2.Size = New System.Drawing.Size(131, 17)
        Me.chk509Flags2.TabIndex = 12
        Me.chk509Flags2.Tag = "1"
        Me.chk509Flags2.Text = "IgnoreCtlNotTimeValid"
        Me.chk509Flags2.UseVisualStyleBackColor = True
        '
        'chk509Flags1
        '
        Me.chk509Flags1.AutoSize = True
        Me.chk509Flags1.Location = New System.Drawing.Point(6, 19)
        Me.chk509Flags1.Name = "chk509Flags1"
        Me.chk509Flags1.Size = New System.Drawing.Size(119, 17)
        Me.chk509Flags1.TabIndex = 11
        Me.chk509Flags1.Tag = "0"
        Me.chk509Flags1.Text = "IgnoreNotTimeValid"
        Me.chk509Flags1.UseVisualStyleBackColor = True
        '
        'cmbLogLevel
        '
        Me.cmbLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLogLevel.FormattingEnabled = True
        Me.cmbLogLevel.Items.AddRange(New Object() {"OFF", "FATAL", "ERROR", "WARN", "INFO", "DEBUG", "ALL"})
        Me.cmbLogLevel.Location = New System.Drawing.Point(296, 326)
        Me.cmbLogLevel.Name = "cmbLogLevel"
        Me.cmbLogLevel.Size = New System.Drawing.Size(123, 21)
        Me.cmbLogLevel.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(230, 334)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(57, 13)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Log Level:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.CheckBox17)
        Me.GroupBox2.Controls.Add(Me.CheckBox9)
        Me.GroupBox2.Controls.Add(Me.CheckBox8)
        Me.GroupBox2.Controls.Add(Me.CheckBox7)
        Me.GroupBox2.Controls.Add(Me.CheckBox6)
        Me.GroupBox2.Controls.Add(Me.CheckBox5)
        Me.GroupBox2.Location = New System.Drawing.Point(13, 202)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(214, 159)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "General Checks"
        '
        'CheckBox17
        '
        Me.CheckBox17.AutoSize = True
        Me.CheckBox17.Location = New System.Drawing.Point(6, 134)
        Me.CheckBox17.Name = "CheckBox17"
        Me.CheckBox17.Size = New System.Drawing.Size(180, 17)
        Me.CheckBox17.TabIndex = 14
        Me.CheckBox17.Text = "Security Object Signature Check"
        Me.CheckBox17.UseVisualStyleBackColor = True
        '
        'CheckBox9
        '
        Me.CheckBox9.AutoSize = True
        Me.CheckBox9.Location = New System.Drawing.Point(6, 111)
        Me.CheckBox9.Name = "CheckBox9"
        Me.CheckBox9.Size = New System.Drawing.Size(136, 17)
        Me.CheckBox9.TabIndex = 13
        Me.CheckBox9.Text = "Photo Signature Check"
        Me.CheckBox9.UseVisualStyleBackColor = True
        '
        'CheckBox8
        '
        Me.CheckBox8.AutoSize = True
        Me.CheckBox8.Location = New System.Drawing.Point(6, 88)
        Me.CheckBox8.Name = "CheckBox8"
        Me.CheckBox8.Size = New System.Drawing.Size(142, 17)
        Me.CheckBox8.TabIndex = 12
        Me.CheckBox8.Text = "CHUID Signature Check"
        Me.CheckBox8.UseVisualStyleBackColor = True
        '
        'CheckBox7
        '
        Me.CheckBox7.AutoSize = True
        Me.CheckBox7.Location = New System.Drawing.Point(6, 65)
        Me.CheckBox7.Name = "CheckBox7"
        Me.CheckBox7.Size = New System.Drawing.Size(144, 17)
        Me.CheckBox7.TabIndex = 11
        Me.CheckBox7.Text = "UUID Consitency check "
        Me.CheckBox7.UseVisualStyleBackColor = True
        '
        'CheckBox6
        '
        Me.CheckBox6.AutoSize = True
        Me.CheckBox6.Location = New System.Drawing.Point(6, 42)
        Me.CheckBox6.Name = "CheckBox6"
        Me.CheckBox6.Size = New System.Drawing.Size(124, 17)
        Me.CheckBox6.TabIndex = 10
        Me.CheckBox6.Text = "CHUID Expiry check"
        Me.CheckBox6.UseVisualStyleBackColor = True
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Location = New System.Drawing.Point(6, 19)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.Size = New System.Drawing.Size(159, 17)
        Me.CheckBox5.TabIndex = 9
        Me.CheckBox5.Text = "PIV Cert Expire After CHUID"
        Me.CheckBox5.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckBox13)
        Me.GroupBox1.Controls.Add(Me.CheckBox12)
        Me.GroupBox1.Controls.Add(Me.CheckBox11)
        Me.GroupBox1.Controls.Add(Me.CheckBox10)
        Me.GroupBox1.Location = New System.Drawing.Point(233, 69)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(202, 127)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Certificate PKI Checks"
        '
        'CheckBox13
        '
        Me.CheckBox13.AutoSize = True
        Me.CheckBox13.Location = New System.Drawing.Point(6, 88)
        Me.CheckBox13.Name = "CheckBox13"
        Me.CheckBox13.Size = New System.Drawing.Size(115, 17)
        Me.CheckBox13.TabIndex = 14
        Me.CheckBox13.Text = "Certificate in Photo"
        Me.CheckBox13.UseVisualStyleBackColor = True
        '
        'CheckBox12
        '
        Me.CheckBox12.AutoSize = True
        Me.CheckBox12.Location = New System.Drawing.Point(6, 65)
        Me.CheckBox12.Name = "CheckBox12"
        Me.CheckBox12.Size = New System.Drawing.Size(121, 17)
        Me.CheckBox12.TabIndex = 13
        Me.CheckBox12.Text = "Certificate in CHUID"
        Me.CheckBox12.UseVisualStyleBackColor = True
        '
        'CheckBox11
        '
        Me.CheckBox11.AutoSize = True
        Me.CheckBox11.Location = New System.Drawing.Point(6, 42)
        Me.CheckBox11.Name = "CheckBox11"
        Me.CheckBox11.Size = New System.Drawing.Size(169, 17)
        Me.CheckBox11.TabIndex = 12
        Me.CheckBox11.Text = "Card Authentication Certificate"
        Me.CheckBox11.UseVisualStyleBackColor = True
        '
        'CheckBox10
        '
        Me.CheckBox10.AutoSize = True
        Me.CheckBox10.Location = New System.Drawing.Point(6, 19)
        Me.CheckBox10.Name = "CheckBox10"
        Me.CheckBox10.Size = New System.Drawing.Size(164, 17)
        Me.CheckBox10.TabIndex = 11
        Me.CheckBox10.Text = "PIV Authentication Certificate"
        Me.CheckBox10.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 42)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(582, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "For strict FICAM compliance, all X509 Certificate Verification Flags must be unch" & _
            "ecked. All other options must be checked."
        '
        'grpFICAMValidationOptions
        '
        Me.grpFICAMValidationOptions.Controls.Add(Me.CheckBox16)
        Me.grpFICAMValidationOptions.Controls.Add(Me.CheckBox4)
        Me.grpFICAMValidationOptions.Controls.Add(Me.CheckBox3)
        Me.grpFICAMValidationOptions.Controls.Add(Me.CheckBox2)
        Me.grpFICAMValidationOptions.Controls.Add(Me.CheckBox1)
        Me.grpFICAMValidationOptions.Location = New System.Drawing.Point(13, 69)
        Me.grpFICAMValidationOptions.Name = "grpFICAMValidationOptions"
        Me.grpFICAMValidationOptions.Size = New System.Drawing.Size(214, 127)
        Me.grpFICAMValidationOptions.TabIndex = 1
        Me.grpFICAMValidationOptions.TabStop = False
        Me.grpFICAMValidationOptions.Text = "Required Data"
        '
        'CheckBox16
        '
        Me.CheckBox16.AutoSize = True
        Me.CheckBox16.Location = New System.Drawing.Point(6, 103)
        Me.CheckBox16.Name = "CheckBox16"
        Me.CheckBox16.Size = New System.Drawing.Size(144, 17)
        Me.CheckBox16.TabIndex = 4
        Me.CheckBox16.Text = "Security Object Required"
        Me.CheckBox16.UseVisualStyleBackColor = True
        '
        'CheckBox4
        '
        Me.CheckBox4.AutoSize = True
        Me.CheckBox4.Location = New System.Drawing.Point(6, 82)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(110, 17)
        Me.CheckBox4.TabIndex = 3
        Me.CheckBox4.Text = "PHOTO Required"
        Me.CheckBox4.UseVisualStyleBackColor = True
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Location = New System.Drawing.Point(6, 61)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(106, 17)
        Me.CheckBox3.TabIndex = 2
        Me.CheckBox3.Text = "CHUID Required"
        Me.CheckBox3.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(6, 40)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(187, 17)
        Me.CheckBox2.TabIndex = 1
        Me.CheckBox2.Text = "Card Authentication Cert Required"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(6, 19)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(185, 17)
        Me.CheckBox1.TabIndex = 0
        Me.CheckBox1.Text = "PIV Authentication Cert Required "
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(409, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "The following options apply to Velocity card enrollment when FICAM mode is enabled" & _
            "."
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(582, 427)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 7
        Me.btnOk.Text = "&OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(661, 427)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'sbar
        '
        Me.sbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarLabel})
        Me.sbar.Location = New System.Drawing.Point(0, 451)
        Me.sbar.Name = "sbar"
        Me.sbar.Size = New System.Drawing.Size(743, 22)
        Me.sbar.TabIndex = 103
        Me.sbar.Text = "StatusStrip1"
        '
        'sbarLabel
        '
        Me.sbarLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.sbarLabel.Name = "sbarLabel"
        Me.sbarLabel.Overflow = System.Windows.Forms.ToolStripItemOverflow.Always
        Me.sbarLabel.Size = New System.Drawing.Size(0, 17)
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(116, 20)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(138, 23)
        Me.txtIP.TabIndex = 96
        '
        'txtMiYIP
        '
        Me.txtMiYIP.Location = New System.Drawing.Point(116, 20)
        Me.txtMiYIP.Name = "txtMiYIP"
        Me.txtMiYIP.Size = New System.Drawing.Size(138, 23)
        Me.txtMiYIP.TabIndex = 98
        '
        'txtEnrollIP
        '
        Me.txtEnrollIP.Location = New System.Drawing.Point(99, 16)
        Me.txtEnrollIP.Name = "txtEnrollIP"
        Me.txtEnrollIP.Size = New System.Drawing.Size(138, 23)
        Me.txtEnrollIP.TabIndex = 99
        '
        'txtTouchIP
        '
        Me.txtTouchIP.Location = New System.Drawing.Point(116, 20)
        Me.txtTouchIP.Name = "txtTouchIP"
        Me.txtTouchIP.Size = New System.Drawing.Size(138, 23)
        Me.txtTouchIP.TabIndex = 98
        '
        'frmConfig
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(743, 473)
        Me.Controls.Add(Me.sbar)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.tbMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Certificate Processing Solution"
        Me.tbMain.ResumeLayout(False)
        Me.tbPage0.ResumeLayout(False)
        Me.tbPage0.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.grpEvsatorApi.ResumeLayout(False)
        Me.grpEvsatorApi.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.tbPage2.ResumeLayout(False)
        Me.tbPage2.PerformLayout()
        Me.grpDalrivexSettings.ResumeLayout(False)
        Me.grpDalrivexSettings.PerformLayout()
        Me.tbPage3.ResumeLayout(False)
        Me.tbPage3.PerformLayout()
        Me.grpCertCheckSettings.ResumeLayout(False)
        Me.grpCertCheckSettings.PerformLayout()
        CType(Me.cmbHours, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbPage4.ResumeLayout(False)
        Me.tbPage4.PerformLayout()
        Me.grpUserEnroll.ResumeLayout(False)
        Me.grpUserEnroll.PerformLayout()
        Me.grpPAM.ResumeLayout(False)
        Me.grpPAM.PerformLayout()
        Me.grpFASCN.ResumeLayout(False)
        Me.grpFASCN.PerformLayout()
        CType(Me.cmbOrgId, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbPersonOrgAssoc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbOrgCategory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbCredentialCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbPersonId, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbCredentialSeries, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbSystemCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbCredentialNumber, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbAgencyCode, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpNetwork.ResumeLayout(False)
        Me.grpNetwork.PerformLayout()
        Me.tbPage5.ResumeLayout(False)
        Me.tbPage5.PerformLayout()
        Me.grpTouchSecure.ResumeLayout(False)
        Me.grpTouchSecure.PerformLayout()
        Me.tbPage6.ResumeLayout(False)
        Me.tbPage6.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpFICAMValidationOptions.ResumeLayout(False)
        Me.grpFICAMValidationOptions.PerformLayout()
        Me.sbar.ResumeLayout(False)
        Me.sbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
