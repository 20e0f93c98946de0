<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigTouchSecureListener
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
        Me.sbar = New System.Windows.Forms.StatusStrip()
        Me.sbarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblUDF1 = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkValidCerts = New System.Windows.Forms.CheckBox()
        Me.GroupBox6.SuspendLayout()
        Me.sbar.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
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
        Me.GroupBox6.Location = New System.Drawing.Point(16, 114)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(260, 157)
        Me.GroupBox6.TabIndex = 3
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
        Me.txtAppRolePassword2.TabIndex = 8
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
        Me.txtAppRolePassword.TabIndex = 7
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
        Me.txtAppRole.TabIndex = 6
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
        Me.txtVelocityDb.TabIndex = 5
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
        Me.txtVelocitySqlServer.TabIndex = 4
        Me.txtVelocitySqlServer.Tag = "sqlServer"
        '
        'sbar
        '
        Me.sbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarLabel})
        Me.sbar.Location = New System.Drawing.Point(0, 397)
        Me.sbar.Name = "sbar"
        Me.sbar.Size = New System.Drawing.Size(297, 22)
        Me.sbar.TabIndex = 107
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
        Me.btnCancel.Location = New System.Drawing.Point(210, 364)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 23)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(139, 364)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(67, 23)
        Me.btnOk.TabIndex = 11
        Me.btnOk.Text = "&Save"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtPort)
        Me.GroupBox1.Controls.Add(Me.lblUDF1)
        Me.GroupBox1.Controls.Add(Me.txtIP)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(260, 85)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Network Settings:"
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
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkValidCerts)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Location = New System.Drawing.Point(16, 285)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(260, 63)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Demo Settings:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(95, 13)
        Me.Label2.TabIndex = 77
        Me.Label2.Text = "Return Valid Certs:"
        '
        'chkValidCerts
        '
        Me.chkValidCerts.AutoSize = True
        Me.chkValidCerts.Location = New System.Drawing.Point(116, 27)
        Me.chkValidCerts.Name = "chkValidCerts"
        Me.chkValidCerts.Size = New System.Drawing.Size(15, 14)
        Me.chkValidCerts.TabIndex = 10
        Me.chkValidCerts.Tag = "returnValidCertStatus"
        Me.chkValidCerts.UseVisualStyleBackColor = True
        '
        'frmConfigTouchSecureListener
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(297, 419)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.sbar)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigTouchSecureListener"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TouchSecure Listener Configuration"
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.sbar.ResumeLayout(False)
        Me.sbar.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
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
    Friend WithEvents sbar As System.Windows.Forms.StatusStrip
    Friend WithEvents sbarLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblUDF1 As System.Windows.Forms.Label
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkValidCerts As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
