<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.tbMain = New System.Windows.Forms.TabControl()
        Me.tbPage0 = New System.Windows.Forms.TabPage()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.chkTouchSecureListener = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkBraveVan = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkEnrollmentListener = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkUnattendedEnrollment = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.chkCertScheduler = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.chkNornetroListener = New System.Windows.Forms.CheckBox()
        Me.tbPage1 = New System.Windows.Forms.TabPage()
        Me.btnConfig = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rdoTouchSecureListener = New System.Windows.Forms.RadioButton()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.rdoBraveVan = New System.Windows.Forms.RadioButton()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.rdoEnrollmentListener = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.rdoUnattendedEnrollment = New System.Windows.Forms.RadioButton()
        Me.rdoCertScheduler = New System.Windows.Forms.RadioButton()
        Me.rdoNornetroListener = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbPage2 = New System.Windows.Forms.TabPage()
        Me.btnDb = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tbPage3 = New System.Windows.Forms.TabPage()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.btnEvsatorLicense = New System.Windows.Forms.Button()
        Me.txtEvsatorLicense = New System.Windows.Forms.TextBox()
        Me.tbMain.SuspendLayout()
        Me.tbPage0.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.tbPage1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tbPage2.SuspendLayout()
        Me.tbPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbMain
        '
        Me.tbMain.Controls.Add(Me.tbPage0)
        Me.tbMain.Controls.Add(Me.tbPage1)
        Me.tbMain.Controls.Add(Me.tbPage2)
        Me.tbMain.Controls.Add(Me.tbPage3)
        Me.tbMain.Location = New System.Drawing.Point(20, 17)
        Me.tbMain.Name = "tbMain"
        Me.tbMain.SelectedIndex = 0
        Me.tbMain.Size = New System.Drawing.Size(418, 340)
        Me.tbMain.TabIndex = 0
        '
        'tbPage0
        '
        Me.tbPage0.Controls.Add(Me.Label29)
        Me.tbPage0.Controls.Add(Me.GroupBox1)
        Me.tbPage0.Location = New System.Drawing.Point(4, 22)
        Me.tbPage0.Name = "tbPage0"
        Me.tbPage0.Size = New System.Drawing.Size(410, 314)
        Me.tbPage0.TabIndex = 3
        Me.tbPage0.Text = "Select"
        Me.tbPage0.UseVisualStyleBackColor = True
        '
        'Label29
        '
        Me.Label29.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.ForeColor = System.Drawing.Color.Black
        Me.Label29.Location = New System.Drawing.Point(16, 22)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(366, 40)
        Me.Label29.TabIndex = 76
        Me.Label29.Text = "Please select the components that you would like to enable, and make sure all set" &
    "tings are configured."
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.chkTouchSecureListener)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.chkBraveVan)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.chkEnrollmentListener)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.chkUnattendedEnrollment)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.chkCertScheduler)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.chkNornetroListener)
        Me.GroupBox1.Location = New System.Drawing.Point(22, 67)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(353, 190)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Certificate Processing Solution Settings"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(16, 79)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(274, 13)
        Me.Label14.TabIndex = 116
        Me.Label14.Tag = ""
        Me.Label14.Text = "TouchSecure Listener (waits for reader cert check data):"
        '
        'chkTouchSecureListener
        '
        Me.chkTouchSecureListener.AutoSize = True
        Me.chkTouchSecureListener.Location = New System.Drawing.Point(306, 81)
        Me.chkTouchSecureListener.Name = "chkTouchSecureListener"
        Me.chkTouchSecureListener.Size = New System.Drawing.Size(15, 14)
        Me.chkTouchSecureListener.TabIndex = 4
        Me.chkTouchSecureListener.Tag = "touchSecureListener"
        Me.chkTouchSecureListener.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(16, 54)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(216, 13)
        Me.Label9.TabIndex = 114
        Me.Label9.Tag = ""
        Me.Label9.Text = "BraveVan (waits for DalriVex transaction data):"
        '
        'chkBraveVan
        '
        Me.chkBraveVan.AutoSize = True
        Me.chkBraveVan.Location = New System.Drawing.Point(306, 56)
        Me.chkBraveVan.Name = "chkBraveVan"
        Me.chkBraveVan.Size = New System.Drawing.Size(15, 14)
        Me.chkBraveVan.TabIndex = 3
        Me.chkBraveVan.Tag = "braveVan"
        Me.chkBraveVan.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 154)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(255, 13)
        Me.Label4.TabIndex = 112
        Me.Label4.Tag = ""
        Me.Label4.Text = "Enrollment Listener (waits for client apps to connect):"
        '
        'chkEnrollmentListener
        '
        Me.chkEnrollmentListener.AutoSize = True
        Me.chkEnrollmentListener.Location = New System.Drawing.Point(306, 156)
        Me.chkEnrollmentListener.Name = "chkEnrollmentListener"
        Me.chkEnrollmentListener.Size = New System.Drawing.Size(15, 14)
        Me.chkEnrollmentListener.TabIndex = 7
        Me.chkEnrollmentListener.Tag = "enrollmentListener"
        Me.chkEnrollmentListener.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(16, 104)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(170, 13)
        Me.Label8.TabIndex = 110
        Me.Label8.Tag = ""
        Me.Label8.Text = "Unattended NORNETRO User Enrollment:"
        '
        'chkUnattendedEnrollment
        '
        Me.chkUnattendedEnrollment.AutoSize = True
        Me.chkUnattendedEnrollment.Location = New System.Drawing.Point(306, 106)
        Me.chkUnattendedEnrollment.Name = "chkUnattendedEnrollment"
        Me.chkUnattendedEnrollment.Size = New System.Drawing.Size(15, 14)
        Me.chkUnattendedEnrollment.TabIndex = 5
        Me.chkUnattendedEnrollment.Tag = "alveZa"
        Me.chkUnattendedEnrollment.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 129)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(184, 13)
        Me.Label10.TabIndex = 108
        Me.Label10.Tag = ""
        Me.Label10.Text = "Scheduled User Certificate Checking:"
        '
        'chkCertScheduler
        '
        Me.chkCertScheduler.AutoSize = True
        Me.chkCertScheduler.Location = New System.Drawing.Point(306, 131)
        Me.chkCertScheduler.Name = "chkCertScheduler"
        Me.chkCertScheduler.Size = New System.Drawing.Size(15, 14)
        Me.chkCertScheduler.TabIndex = 6
        Me.chkCertScheduler.Tag = "certScheduler"
        Me.chkCertScheduler.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(16, 29)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(228, 13)
        Me.Label13.TabIndex = 104
        Me.Label13.Tag = ""
        Me.Label13.Text = "NORNETRO Listener (waits for NORNETRO transaction data):"
        '
        'chkNornetroListener
        '
        Me.chkNornetroListener.AutoSize = True
        Me.chkNornetroListener.Checked = True
        Me.chkNornetroListener.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNornetroListener.Location = New System.Drawing.Point(306, 31)
        Me.chkNornetroListener.Name = "chkNornetroListener"
        Me.chkNornetroListener.Size = New System.Drawing.Size(15, 14)
        Me.chkNornetroListener.TabIndex = 2
        Me.chkNornetroListener.Tag = "nornetroListener"
        Me.chkNornetroListener.UseVisualStyleBackColor = True
        '
        'tbPage1
        '
        Me.tbPage1.Controls.Add(Me.btnConfig)
        Me.tbPage1.Controls.Add(Me.Label1)
        Me.tbPage1.Controls.Add(Me.GroupBox2)
        Me.tbPage1.Location = New System.Drawing.Point(4, 22)
        Me.tbPage1.Name = "tbPage1"
        Me.tbPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.tbPage1.Size = New System.Drawing.Size(410, 314)
        Me.tbPage1.TabIndex = 0
        Me.tbPage1.Text = "Configure"
        Me.tbPage1.UseVisualStyleBackColor = True
        '
        'btnConfig
        '
        Me.btnConfig.Location = New System.Drawing.Point(301, 274)
        Me.btnConfig.Name = "btnConfig"
        Me.btnConfig.Size = New System.Drawing.Size(75, 23)
        Me.btnConfig.TabIndex = 16
        Me.btnConfig.Text = "&Continue"
        Me.btnConfig.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(16, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(366, 40)
        Me.Label1.TabIndex = 78
        Me.Label1.Text = "Please select the component to configure, and click Continue"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rdoTouchSecureListener)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.rdoBraveVan)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.rdoEnrollmentListener)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.rdoUnattendedEnrollment)
        Me.GroupBox2.Controls.Add(Me.rdoCertScheduler)
        Me.GroupBox2.Controls.Add(Me.rdoNornetroListener)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(22, 67)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(353, 190)
        Me.GroupBox2.TabIndex = 77
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Certificate Processing Solution Settings"
        '
        'rdoTouchSecureListener
        '
        Me.rdoTouchSecureListener.AutoSize = True
        Me.rdoTouchSecureListener.Location = New System.Drawing.Point(306, 81)
        Me.rdoTouchSecureListener.Name = "rdoTouchSecureListener"
        Me.rdoTouchSecureListener.Size = New System.Drawing.Size(14, 13)
        Me.rdoTouchSecureListener.TabIndex = 12
        Me.rdoTouchSecureListener.TabStop = True
        Me.rdoTouchSecureListener.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(16, 79)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(241, 13)
        Me.Label12.TabIndex = 119
        Me.Label12.Tag = ""
        Me.Label12.Text = "TouchSecure Listener (waits for cert check data):"
        '
        'rdoBraveVan
        '
        Me.rdoBraveVan.AutoSize = True
        Me.rdoBraveVan.Location = New System.Drawing.Point(306, 56)
        Me.rdoBraveVan.Name = "rdoBraveVan"
        Me.rdoBraveVan.Size = New System.Drawing.Size(14, 13)
        Me.rdoBraveVan.TabIndex = 11
        Me.rdoBraveVan.TabStop = True
        Me.rdoBraveVan.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 54)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(216, 13)
        Me.Label11.TabIndex = 117
        Me.Label11.Tag = ""
        Me.Label11.Text = "BraveVan (waits for DalriVex transaction data):"
        '
        'rdoEnrollmentListener
        '
        Me.rdoEnrollmentListener.AutoSize = True
        Me.rdoEnrollmentListener.Location = New System.Drawing.Point(306, 156)
        Me.rdoEnrollmentListener.Name = "rdoEnrollmentListener"
        Me.rdoEnrollmentListener.Size = New System.Drawing.Size(14, 13)
        Me.rdoEnrollmentListener.TabIndex = 15
        Me.rdoEnrollmentListener.TabStop = True
        Me.rdoEnrollmentListener.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 154)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(255, 13)
        Me.Label6.TabIndex = 115
        Me.Label6.Tag = ""
        Me.Label6.Text = "Enrollment Listener (waits for client apps to connect):"
        '
        'rdoUnattendedEnrollment
        '
        Me.rdoUnattendedEnrollment.AutoSize = True
        Me.rdoUnattendedEnrollment.Location = New System.Drawing.Point(306, 106)
        Me.rdoUnattendedEnrollment.Name = "rdoUnattendedEnrollment"
        Me.rdoUnattendedEnrollment.Size = New System.Drawing.Size(14, 13)
        Me.rdoUnattendedEnrollment.TabIndex = 13
        Me.rdoUnattendedEnrollment.TabStop = True
        Me.rdoUnattendedEnrollment.UseVisualStyleBackColor = True
        '
        'rdoCertScheduler
        '
        Me.rdoCertScheduler.AutoSize = True
        Me.rdoCertScheduler.Location = New System.Drawing.Point(306, 131)
        Me.rdoCertScheduler.Name = "rdoCertScheduler"
        Me.rdoCertScheduler.Size = New System.Drawing.Size(14, 13)
        Me.rdoCertScheduler.TabIndex = 14
        Me.rdoCertScheduler.TabStop = True
        Me.rdoCertScheduler.UseVisualStyleBackColor = True
        '
        'rdoNornetroListener
        '
        Me.rdoNornetroListener.AutoSize = True
        Me.rdoNornetroListener.Location = New System.Drawing.Point(306, 31)
        Me.rdoNornetroListener.Name = "rdoNornetroListener"
        Me.rdoNornetroListener.Size = New System.Drawing.Size(14, 13)
        Me.rdoNornetroListener.TabIndex = 10
        Me.rdoNornetroListener.TabStop = True
        Me.rdoNornetroListener.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(170, 13)
        Me.Label2.TabIndex = 110
        Me.Label2.Tag = ""
        Me.Label2.Text = "Unattended NORNETRO User Enrollment:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 129)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(184, 13)
        Me.Label3.TabIndex = 108
        Me.Label3.Tag = ""
        Me.Label3.Text = "Scheduled User Certificate Checking:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 29)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(228, 13)
        Me.Label5.TabIndex = 104
        Me.Label5.Tag = ""
        Me.Label5.Text = "NORNETRO Listener (waits for NORNETRO transaction data):"
        '
        'tbPage2
        '
        Me.tbPage2.Controls.Add(Me.btnDb)
        Me.tbPage2.Controls.Add(Me.Label7)
        Me.tbPage2.Location = New System.Drawing.Point(4, 22)
        Me.tbPage2.Name = "tbPage2"
        Me.tbPage2.Size = New System.Drawing.Size(410, 314)
        Me.tbPage2.TabIndex = 4
        Me.tbPage2.Text = "DB Installation"
        Me.tbPage2.UseVisualStyleBackColor = True
        '
        'btnDb
        '
        Me.btnDb.Location = New System.Drawing.Point(301, 217)
        Me.btnDb.Name = "btnDb"
        Me.btnDb.Size = New System.Drawing.Size(75, 23)
        Me.btnDb.TabIndex = 20
        Me.btnDb.Text = "&Continue"
        Me.btnDb.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(16, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(366, 40)
        Me.Label7.TabIndex = 80
        Me.Label7.Text = "Use this screen to install the database tables and records that are used by the V" &
    "elocity Cert Check Service"
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(285, 374)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 8
        Me.btnOk.Text = "&OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(364, 374)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tbPage3
        '
        Me.tbPage3.Controls.Add(Me.txtEvsatorLicense)
        Me.tbPage3.Controls.Add(Me.btnEvsatorLicense)
        Me.tbPage3.Controls.Add(Me.Label15)
        Me.tbPage3.Location = New System.Drawing.Point(4, 22)
        Me.tbPage3.Name = "tbPage3"
        Me.tbPage3.Size = New System.Drawing.Size(410, 314)
        Me.tbPage3.TabIndex = 5
        Me.tbPage3.Text = "Evsator License"
        Me.tbPage3.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Location = New System.Drawing.Point(16, 22)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(366, 77)
        Me.Label15.TabIndex = 81
        Me.Label15.Text = resources.GetString("Label15.Text")
        '
        'btnEvsatorLicense
        '
        Me.btnEvsatorLicense.Location = New System.Drawing.Point(301, 217)
        Me.btnEvsatorLicense.Name = "btnEvsatorLicense"
        Me.btnEvsatorLicense.Size = New System.Drawing.Size(75, 23)
        Me.btnEvsatorLicense.TabIndex = 82
        Me.btnEvsatorLicense.Text = "&Get License"
        Me.btnEvsatorLicense.UseVisualStyleBackColor = True
        '
        'txtEvsatorLicense
        '
        Me.txtEvsatorLicense.Enabled = False
        Me.txtEvsatorLicense.Location = New System.Drawing.Point(15, 112)
        Me.txtEvsatorLicense.Name = "txtEvsatorLicense"
        Me.txtEvsatorLicense.Size = New System.Drawing.Size(360, 20)
        Me.txtEvsatorLicense.TabIndex = 119
        '
        'frmConfig
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 413)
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
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tbPage1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.tbPage2.ResumeLayout(False)
        Me.tbPage3.ResumeLayout(False)
        Me.tbPage3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tbMain As System.Windows.Forms.TabControl
    Friend WithEvents tbPage0 As System.Windows.Forms.TabPage
    Friend WithEvents tbPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkUnattendedEnrollment As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents chkCertScheduler As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents chkNornetroListener As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rdoNornetroListener As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents rdoUnattendedEnrollment As System.Windows.Forms.RadioButton
    Friend WithEvents rdoCertScheduler As System.Windows.Forms.RadioButton
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnConfig As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkEnrollmentListener As System.Windows.Forms.CheckBox
    Friend WithEvents rdoEnrollmentListener As System.Windows.Forms.RadioButton
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tbPage2 As System.Windows.Forms.TabPage
    Friend WithEvents btnDb As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkBraveVan As System.Windows.Forms.CheckBox
    Friend WithEvents rdoBraveVan As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents rdoTouchSecureListener As System.Windows.Forms.RadioButton
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents chkTouchSecureListener As System.Windows.Forms.CheckBox
    Friend WithEvents tbPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents btnEvsatorLicense As Button
    Friend WithEvents txtEvsatorLicense As TextBox
End Class
