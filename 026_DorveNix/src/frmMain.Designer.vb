<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnRefresh = New System.Windows.Forms.Button
        Me.dtEnd = New System.Windows.Forms.DateTimePicker
        Me.Label1 = New System.Windows.Forms.Label
        Me.dtStart = New System.Windows.Forms.DateTimePicker
        Me.lblUDF1 = New System.Windows.Forms.Label
        Me.tbLog = New System.Windows.Forms.TabControl
        Me.tbpReaderLog = New System.Windows.Forms.TabPage
        Me.txtReaderLog = New System.Windows.Forms.TextBox
        Me.tbpOcspLog = New System.Windows.Forms.TabPage
        Me.txtOcspLog = New System.Windows.Forms.TextBox
        Me.tbpMessageData = New System.Windows.Forms.TabPage
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.txtCertMessageType = New System.Windows.Forms.TextBox
        Me.txtCertMessage = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtCertName = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.cmbMessages = New System.Windows.Forms.ComboBox
        Me.lblMessages = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.btnBinaryResponse = New System.Windows.Forms.Button
        Me.txtResponseDescription = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtMessageError = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.btnBinaryRequest = New System.Windows.Forms.Button
        Me.btnParsedData = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtMessageNumber = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtReaderPort = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtReaderIP = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtDateTime = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmbTransactions = New System.Windows.Forms.ComboBox
        Me.GroupBox1.SuspendLayout()
        Me.tbLog.SuspendLayout()
        Me.tbpReaderLog.SuspendLayout()
        Me.tbpOcspLog.SuspendLayout()
        Me.tbpMessageData.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnRefresh)
        Me.GroupBox1.Controls.Add(Me.dtEnd)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.dtStart)
        Me.GroupBox1.Controls.Add(Me.lblUDF1)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 11)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(515, 75)
        Me.GroupBox1.TabIndex = 82
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select Log Dates to View"
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(424, 38)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(72, 24)
        Me.btnRefresh.TabIndex = 3
        Me.btnRefresh.Text = "&Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'dtEnd
        '
        Me.dtEnd.CustomFormat = "MM/dd/yyyy hh:mm tt"
        Me.dtEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtEnd.Location = New System.Drawing.Point(216, 42)
        Me.dtEnd.Name = "dtEnd"
        Me.dtEnd.Size = New System.Drawing.Size(195, 20)
        Me.dtEnd.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(215, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 83
        Me.Label1.Text = "End Date:"
        '
        'dtStart
        '
        Me.dtStart.CustomFormat = "MM/dd/yyyy hh:mm tt"
        Me.dtStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtStart.Location = New System.Drawing.Point(11, 42)
        Me.dtStart.Name = "dtStart"
        Me.dtStart.Size = New System.Drawing.Size(195, 20)
        Me.dtStart.TabIndex = 1
        '
        'lblUDF1
        '
        Me.lblUDF1.AutoSize = True
        Me.lblUDF1.Location = New System.Drawing.Point(10, 26)
        Me.lblUDF1.Name = "lblUDF1"
        Me.lblUDF1.Size = New System.Drawing.Size(58, 13)
        Me.lblUDF1.TabIndex = 77
        Me.lblUDF1.Text = "Start Date:"
        '
        'tbLog
        '
        Me.tbLog.Controls.Add(Me.tbpReaderLog)
        Me.tbLog.Controls.Add(Me.tbpOcspLog)
        Me.tbLog.Controls.Add(Me.tbpMessageData)
        Me.tbLog.Location = New System.Drawing.Point(10, 95)
        Me.tbLog.Name = "tbLog"
        Me.tbLog.SelectedIndex = 0
        Me.tbLog.Size = New System.Drawing.Size(515, 480)
        Me.tbLog.TabIndex = 83
        '
        'tbpReaderLog
        '
        Me.tbpReaderLog.Controls.Add(Me.txtReaderLog)
        Me.tbpReaderLog.Location = New System.Drawing.Point(4, 22)
        Me.tbpReaderLog.Name = "tbpReaderLog"
        Me.tbpReaderLog.Padding = New System.Windows.Forms.Padding(3)
        Me.tbpReaderLog.Size = New System.Drawing.Size(507, 454)
        Me.tbpReaderLog.TabIndex = 0
        Me.tbpReaderLog.Text = "Reader Messages Log"
        Me.tbpReaderLog.UseVisualStyleBackColor = True
        '
        'txtReaderLog
        '
        Me.txtReaderLog.BackColor = System.Drawing.Color.White
        Me.txtReaderLog.Location = New System.Drawing.Point(23, 25)
        Me.txtReaderLog.Multiline = True
        Me.txtReaderLog.Name = "txtReaderLog"
        Me.txtReaderLog.ReadOnly = True
        Me.txtReaderLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtReaderLog.Size = New System.Drawing.Size(463, 409)
        Me.txtReaderLog.TabIndex = 4
        '
        'tbpOcspLog
        '
        Me.tbpOcspLog.Controls.Add(Me.txtOcspLog)
        Me.tbpOcspLog.Location = New System.Drawing.Point(4, 22)
        Me.tbpOcspLog.Name = "tbpOcspLog"
        Me.tbpOcspLog.Size = New System.Drawing.Size(507, 454)
        Me.tbpOcspLog.TabIndex = 2
        Me.tbpOcspLog.Text = "OCSP Messages Log"
        Me.tbpOcspLog.UseVisualStyleBackColor = True
        '
        'txtOcspLog
        '
        Me.txtOcspLog.BackColor = System.Drawing.Color.White
        Me.txtOcspLog.Location = New System.Drawing.Point(22, 27)
        Me.txtOcspLog.Multiline = True
        Me.txtOcspLog.Name = "txtOcspLog"
        Me.txtOcspLog.ReadOnly = True
        Me.txtOcspLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOcspLog.Size = New System.Drawing.Size(463, 409)
        Me.txtOcspLog.TabIndex = 5
        '
        'tbpMessageData
        '
        Me.tbpMessageData.Controls.Add(Me.GroupBox4)
        Me.tbpMessageData.Controls.Add(Me.cmbMessages)
        Me.tbpMessageData.Controls.Add(Me.lblMessages)
        Me.tbpMessageData.Controls.Add(Me.GroupBox3)
        Me.tbpMessageData.Controls.Add(Me.GroupBox2)
        Me.tbpMessageData.Controls.Add(Me.Label2)
        Me.tbpMessageData.Controls.Add(Me.cmbTransactions)
        Me.tbpMessageData.Location = New System.Drawing.Point(4, 22)
        Me.tbpMessageData.Name = "tbpMessageData"
        Me.tbpMessageData.Padding = New System.Windows.Forms.Padding(3)
        Me.tbpMessageData.Size = New System.Drawing.Size(507, 454)
        Me.tbpMessageData.TabIndex = 1
        Me.tbpMessageData.Text = "OCSP Message Data"
        Me.tbpMessageData.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label11)
        Me.GroupBox4.Controls.Add(Me.txtCertMessageType)
        Me.GroupBox4.Controls.Add(Me.txtCertMessage)
        Me.GroupBox4.Controls.Add(Me.Label9)
        Me.GroupBox4.Controls.Add(Me.txtCertName)
        Me.GroupBox4.Controls.Add(Me.Label10)
        Me.GroupBox4.Location = New System.Drawing.Point(18, 325)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(467, 114)
        Me.GroupBox4.TabIndex = 109
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Auth Cert Data"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(11, 74)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(99, 13)
        Me.Label11.TabIndex = 87
        Me.Label11.Text = "Cert Message Type"
        '
        'txtCertMessageType
        '
        Me.txtCertMessageType.BackColor = System.Drawing.Color.White
        Me.txtCertMessageType.Location = New System.Drawing.Point(128, 71)
        Me.txtCertMessageType.Name = "txtCertMessageType"
        Me.txtCertMessageType.Size = New System.Drawing.Size(320, 20)
        Me.txtCertMessageType.TabIndex = 19
        '
        'txtCertMessage
        '
        Me.txtCertMessage.BackColor = System.Drawing.Color.White
        Me.txtCertMessage.Location = New System.Drawing.Point(128, 47)
        Me.txtCertMessage.Name = "txtCertMessage"
        Me.txtCertMessage.Size = New System.Drawing.Size(320, 20)
        Me.txtCertMessage.TabIndex = 18
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(11, 50)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(72, 13)
        Me.Label9.TabIndex = 84
        Me.Label9.Text = "Cert Message"
        '
        'txtCertName
        '
        Me.txtCertName.BackColor = System.Drawing.Color.White
        Me.txtCertName.Location = New System.Drawing.Point(128, 23)
        Me.txtCertName.Name = "txtCertName"
        Me.txtCertName.Size = New System.Drawing.Size(320, 20)
        Me.txtCertName.TabIndex = 17
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(11, 26)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(57, 13)
        Me.Label10.TabIndex = 80
        Me.Label10.Text = "Cert Name"
        '
        'cmbMessages
        '
        Me.cmbMessages.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMessages.FormattingEnabled = True
        Me.cmbMessages.Location = New System.Drawing.Point(229, 35)
        Me.cmbMessages.Name = "cmbMessages"
        Me.cmbMessages.Size = New System.Drawing.Size(186, 21)
        Me.cmbMessages.TabIndex = 7
        '
        'lblMessages
        '
        Me.lblMessages.AutoSize = True
        Me.lblMessages.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessages.ForeColor = System.Drawing.Color.Maroon
        Me.lblMessages.Location = New System.Drawing.Point(225, 17)
        Me.lblMessages.Name = "lblMessages"
        Me.lblMessages.Size = New System.Drawing.Size(223, 13)
        Me.lblMessages.TabIndex = 107
        Me.lblMessages.Text = "123 messages were in this transaction"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnBinaryResponse)
        Me.GroupBox3.Controls.Add(Me.txtResponseDescription)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.txtMessageError)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Location = New System.Drawing.Point(18, 202)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(467, 114)
        Me.GroupBox3.TabIndex = 106
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "NORNETRO_OCSP Response"
        '
        'btnBinaryResponse
        '
        Me.btnBinaryResponse.Location = New System.Drawing.Point(14, 78)
        Me.btnBinaryResponse.Name = "btnBinaryResponse"
        Me.btnBinaryResponse.Size = New System.Drawing.Size(126, 22)
        Me.btnBinaryResponse.TabIndex = 16
        Me.btnBinaryResponse.Text = "View Binary Response"
        Me.btnBinaryResponse.UseVisualStyleBackColor = True
        '
        'txtResponseDescription
        '
        Me.txtResponseDescription.BackColor = System.Drawing.Color.White
        Me.txtResponseDescription.Location = New System.Drawing.Point(128, 47)
        Me.txtResponseDescription.Name = "txtResponseDescription"
        Me.txtResponseDescription.Size = New System.Drawing.Size(320, 20)
        Me.txtResponseDescription.TabIndex = 15
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(11, 50)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(111, 13)
        Me.Label8.TabIndex = 84
        Me.Label8.Text = "Response Description"
        '
        'txtMessageError
        '
        Me.txtMessageError.BackColor = System.Drawing.Color.White
        Me.txtMessageError.Location = New System.Drawing.Point(128, 23)
        Me.txtMessageError.Name = "txtMessageError"
        Me.txtMessageError.Size = New System.Drawing.Size(320, 20)
        Me.txtMessageError.TabIndex = 14
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(11, 26)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(75, 13)
        Me.Label7.TabIndex = 80
        Me.Label7.Text = "Message Error"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnBinaryRequest)
        Me.GroupBox2.Controls.Add(Me.btnParsedData)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.txtMessageNumber)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtReaderPort)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtReaderIP)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.txtDateTime)
        Me.GroupBox2.Location = New System.Drawing.Point(19, 75)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(467, 114)
        Me.GroupBox2.TabIndex = 105
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Incoming Message"
        '
        'btnBinaryRequest
        '
        Me.btnBinaryRequest.Location = New System.Drawing.Point(225, 78)
        Me.btnBinaryRequest.Name = "btnBinaryRequest"
        Me.btnBinaryRequest.Size = New System.Drawing.Size(120, 22)
        Me.btnBinaryRequest.TabIndex = 13
        Me.btnBinaryRequest.Text = "View Binary Message"
        Me.btnBinaryRequest.UseVisualStyleBackColor = True
        '
        'btnParsedData
        '
        Me.btnParsedData.Location = New System.Drawing.Point(12, 78)
        Me.btnParsedData.Name = "btnParsedData"
        Me.btnParsedData.Size = New System.Drawing.Size(106, 22)
        Me.btnParsedData.TabIndex = 12
        Me.btnParsedData.Text = "View Parsed Data"
        Me.btnParsedData.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(221, 26)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 13)
        Me.Label6.TabIndex = 85
        Me.Label6.Text = "Message Number"
        '
        'txtMessageNumber
        '
        Me.txtMessageNumber.BackColor = System.Drawing.Color.White
        Me.txtMessageNumber.Location = New System.Drawing.Point(313, 23)
        Me.txtMessageNumber.Name = "txtMessageNumber"
        Me.txtMessageNumber.Size = New System.Drawing.Size(128, 20)
        Me.txtMessageNumber.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(224, 50)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 13)
        Me.Label5.TabIndex = 83
        Me.Label5.Text = "Reader Port"
        '
        'txtReaderPort
        '
        Me.txtReaderPort.BackColor = System.Drawing.Color.White
        Me.txtReaderPort.Location = New System.Drawing.Point(313, 48)
        Me.txtReaderPort.Name = "txtReaderPort"
        Me.txtReaderPort.Size = New System.Drawing.Size(128, 20)
        Me.txtReaderPort.TabIndex = 11
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(55, 13)
        Me.Label4.TabIndex = 81
        Me.Label4.Text = "Reader IP"
        '
        'txtReaderIP
        '
        Me.txtReaderIP.BackColor = System.Drawing.Color.White
        Me.txtReaderIP.Location = New System.Drawing.Point(72, 48)
        Me.txtReaderIP.Name = "txtReaderIP"
        Me.txtReaderIP.Size = New System.Drawing.Size(128, 20)
        Me.txtReaderIP.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 79
        Me.Label3.Text = "Date/Time"
        '
        'txtDateTime
        '
        Me.txtDateTime.BackColor = System.Drawing.Color.White
        Me.txtDateTime.Location = New System.Drawing.Point(72, 23)
        Me.txtDateTime.Name = "txtDateTime"
        Me.txtDateTime.Size = New System.Drawing.Size(128, 20)
        Me.txtDateTime.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.DarkSlateBlue
        Me.Label2.Location = New System.Drawing.Point(20, 17)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(129, 13)
        Me.Label2.TabIndex = 104
        Me.Label2.Text = "Reader Transactions:"
        '
        'cmbTransactions
        '
        Me.cmbTransactions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTransactions.FormattingEnabled = True
        Me.cmbTransactions.Location = New System.Drawing.Point(21, 34)
        Me.cmbTransactions.Name = "cmbTransactions"
        Me.cmbTransactions.Size = New System.Drawing.Size(186, 21)
        Me.cmbTransactions.TabIndex = 6
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(536, 586)
        Me.Controls.Add(Me.tbLog)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DorveNix"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tbLog.ResumeLayout(False)
        Me.tbpReaderLog.ResumeLayout(False)
        Me.tbpReaderLog.PerformLayout()
        Me.tbpOcspLog.ResumeLayout(False)
        Me.tbpOcspLog.PerformLayout()
        Me.tbpMessageData.ResumeLayout(False)
        Me.tbpMessageData.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents dtStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblUDF1 As System.Windows.Forms.Label
    Friend WithEvents dtEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbLog As System.Windows.Forms.TabControl
    Friend WithEvents tbpReaderLog As System.Windows.Forms.TabPage
    Friend WithEvents txtReaderLog As System.Windows.Forms.TextBox
    Friend WithEvents tbpMessageData As System.Windows.Forms.TabPage
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents tbpOcspLog As System.Windows.Forms.TabPage
    Friend WithEvents txtOcspLog As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbTransactions As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtMessageNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtReaderPort As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtReaderIP As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDateTime As System.Windows.Forms.TextBox
    Friend WithEvents cmbMessages As System.Windows.Forms.ComboBox
    Friend WithEvents lblMessages As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnBinaryRequest As System.Windows.Forms.Button
    Friend WithEvents btnParsedData As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtCertMessage As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtCertName As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnBinaryResponse As System.Windows.Forms.Button
    Friend WithEvents txtResponseDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtMessageError As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtCertMessageType As System.Windows.Forms.TextBox

End Class
