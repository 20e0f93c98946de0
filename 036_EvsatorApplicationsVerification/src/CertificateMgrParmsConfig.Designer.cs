namespace Evsator.Applications.Verification
{
    partial class CertificateMgrParmsConfig
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.certificateManagerEmailAlertsGroupBox = new System.Windows.Forms.GroupBox();
            this.textBoxEmailTestStatus = new System.Windows.Forms.TextBox();
            this.checkBoxEnableEmail = new System.Windows.Forms.CheckBox();
            this.buttonEmailTest = new System.Windows.Forms.Button();
            this.radioButtonPerSession = new System.Windows.Forms.RadioButton();
            this.smtpServerAddressLabel = new System.Windows.Forms.Label();
            this.radioButtonPerEvent = new System.Windows.Forms.RadioButton();
            this.textBoxSmtpServer = new System.Windows.Forms.TextBox();
            this.sendEmailAlertsLabel = new System.Windows.Forms.Label();
            this.originatingEmailAddressLabel = new System.Windows.Forms.Label();
            this.emailRecipientsLabel = new System.Windows.Forms.Label();
            this.textBoxRecipients = new System.Windows.Forms.TextBox();
            this.textBoxFromAddress = new System.Windows.Forms.TextBox();
            this.certificateManagerParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.labelGracePeriodHours = new System.Windows.Forms.Label();
            this.numericUpDownGracePeriodHours = new System.Windows.Forms.NumericUpDown();
            this.checkBoxGracePeriod = new System.Windows.Forms.CheckBox();
            this.checkBoxSuspendBadge = new System.Windows.Forms.CheckBox();
            this.certificateManagerScheduleGroupBox = new System.Windows.Forms.GroupBox();
            this.labelHours = new System.Windows.Forms.Label();
            this.radioButtonSchedule = new System.Windows.Forms.RadioButton();
            this.checkBoxAutoSchedule = new System.Windows.Forms.CheckBox();
            this.numericUpDownIntervalHours = new System.Windows.Forms.NumericUpDown();
            this.checkBox0000 = new System.Windows.Forms.CheckBox();
            this.dateTimePicker = new System.Windows.Forms.DateTimePicker();
            this.radioButtonInterval = new System.Windows.Forms.RadioButton();
            this.checkBox0400 = new System.Windows.Forms.CheckBox();
            this.checkBoxOther = new System.Windows.Forms.CheckBox();
            this.checkBox0800 = new System.Windows.Forms.CheckBox();
            this.checkBox2000 = new System.Windows.Forms.CheckBox();
            this.checkBox1200 = new System.Windows.Forms.CheckBox();
            this.checkBox1600 = new System.Windows.Forms.CheckBox();
            this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.certificateManagerEmailAlertsGroupBox.SuspendLayout();
            this.certificateManagerParametersGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownGracePeriodHours)).BeginInit();
            this.certificateManagerScheduleGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownIntervalHours)).BeginInit();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // certificateManagerEmailAlertsGroupBox
            // 
            this.tableLayoutPanel.SetColumnSpan(this.certificateManagerEmailAlertsGroupBox, 2);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.textBoxEmailTestStatus);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.checkBoxEnableEmail);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.buttonEmailTest);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.radioButtonPerSession);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.smtpServerAddressLabel);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.radioButtonPerEvent);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.textBoxSmtpServer);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.sendEmailAlertsLabel);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.originatingEmailAddressLabel);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.emailRecipientsLabel);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.textBoxRecipients);
            this.certificateManagerEmailAlertsGroupBox.Controls.Add(this.textBoxFromAddress);
            this.certificateManagerEmailAlertsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.certificateManagerEmailAlertsGroupBox.Location = new System.Drawing.Point(3, 255);
            this.certificateManagerEmailAlertsGroupBox.MinimumSize = new System.Drawing.Size(0, 208);
            this.certificateManagerEmailAlertsGroupBox.Name = "certificateManagerEmailAlertsGroupBox";
            this.certificateManagerEmailAlertsGroupBox.Size = new System.Drawing.Size(620, 247);
            this.certificateManagerEmailAlertsGroupBox.TabIndex = 2;
            this.certificateManagerEmailAlertsGroupBox.TabStop = false;
            this.certificateManagerEmailAlertsGroupBox.Text = "Certificate manager email alerts";
            // 
            // textBoxEmailTestStatus
            // 
            this.textBoxEmailTestStatus.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxEmailTestStatus.BackColor = System.Drawing.SystemColors.Control;
            this.textBoxEmailTestStatus.Location = new System.Drawing.Point(34, 220);
            this.textBoxEmailTestStatus.Name = "textBoxEmailTestStatus";
            this.textBoxEmailTestStatus.ReadOnly = true;
            this.textBoxEmailTestStatus.Size = new System.Drawing.Size(465, 20);
            this.textBoxEmailTestStatus.TabIndex = 10;
            this.textBoxEmailTestStatus.TabStop = false;
            // 
            // checkBoxEnableEmail
            // 
            this.checkBoxEnableEmail.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.checkBoxEnableEmail.AutoSize = true;
            this.checkBoxEnableEmail.Location = new System.Drawing.Point(34, 19);
            this.checkBoxEnableEmail.Name = "checkBoxEnableEmail";
            this.checkBoxEnableEmail.Size = new System.Drawing.Size(278, 17);
            this.checkBoxEnableEmail.TabIndex = 0;
            this.checkBoxEnableEmail.Text = "Send email when Certificate Manager updates card(s)";
            this.checkBoxEnableEmail.UseVisualStyleBackColor = true;
            this.checkBoxEnableEmail.CheckedChanged += new System.EventHandler(this.checkBoxEnableEmail_CheckedChanged);
            // 
            // buttonEmailTest
            // 
            this.buttonEmailTest.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonEmailTest.Location = new System.Drawing.Point(505, 218);
            this.buttonEmailTest.Name = "buttonEmailTest";
            this.buttonEmailTest.Size = new System.Drawing.Size(75, 23);
            this.buttonEmailTest.TabIndex = 11;
            this.buttonEmailTest.Text = "Test";
            this.buttonEmailTest.UseVisualStyleBackColor = true;
            this.buttonEmailTest.Click += new System.EventHandler(this.buttonEmailTest_Click);
            // 
            // radioButtonPerSession
            // 
            this.radioButtonPerSession.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.radioButtonPerSession.AutoSize = true;
            this.radioButtonPerSession.Checked = true;
            this.radioButtonPerSession.Location = new System.Drawing.Point(302, 192);
            this.radioButtonPerSession.Name = "radioButtonPerSession";
            this.radioButtonPerSession.Size = new System.Drawing.Size(107, 17);
            this.radioButtonPerSession.TabIndex = 9;
            this.radioButtonPerSession.TabStop = true;
            this.radioButtonPerSession.Text = "Once per session";
            this.radioButtonPerSession.UseVisualStyleBackColor = true;
            // 
            // smtpServerAddressLabel
            // 
            this.smtpServerAddressLabel.AutoSize = true;
            this.smtpServerAddressLabel.Location = new System.Drawing.Point(31, 45);
            this.smtpServerAddressLabel.Name = "smtpServerAddressLabel";
            this.smtpServerAddressLabel.Size = new System.Drawing.Size(109, 13);
            this.smtpServerAddressLabel.TabIndex = 1;
            this.smtpServerAddressLabel.Text = "SMTP server address";
            // 
            // radioButtonPerEvent
            // 
            this.radioButtonPerEvent.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.radioButtonPerEvent.AutoSize = true;
            this.radioButtonPerEvent.Location = new System.Drawing.Point(195, 192);
            this.radioButtonPerEvent.Name = "radioButtonPerEvent";
            this.radioButtonPerEvent.Size = new System.Drawing.Size(99, 17);
            this.radioButtonPerEvent.TabIndex = 8;
            this.radioButtonPerEvent.Text = "Once per event";
            this.radioButtonPerEvent.UseVisualStyleBackColor = true;
            // 
            // textBoxSmtpServer
            // 
            this.textBoxSmtpServer.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxSmtpServer.Location = new System.Drawing.Point(196, 42);
            this.textBoxSmtpServer.Name = "textBoxSmtpServer";
            this.textBoxSmtpServer.Size = new System.Drawing.Size(384, 20);
            this.textBoxSmtpServer.TabIndex = 2;
            // 
            // sendEmailAlertsLabel
            // 
            this.sendEmailAlertsLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.sendEmailAlertsLabel.AutoSize = true;
            this.sendEmailAlertsLabel.Location = new System.Drawing.Point(31, 194);
            this.sendEmailAlertsLabel.Name = "sendEmailAlertsLabel";
            this.sendEmailAlertsLabel.Size = new System.Drawing.Size(87, 13);
            this.sendEmailAlertsLabel.TabIndex = 7;
            this.sendEmailAlertsLabel.Text = "Send email alerts";
            // 
            // originatingEmailAddressLabel
            // 
            this.originatingEmailAddressLabel.AutoSize = true;
            this.originatingEmailAddressLabel.Location = new System.Drawing.Point(31, 71);
            this.originatingEmailAddressLabel.Name = "originatingEmailAddressLabel";
            this.originatingEmailAddressLabel.Size = new System.Drawing.Size(159, 13);
            this.originatingEmailAddressLabel.TabIndex = 3;
            this.originatingEmailAddressLabel.Text = "Originating (From:) email address";
            // 
            // emailRecipientsLabel
            // 
            this.emailRecipientsLabel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.emailRecipientsLabel.AutoSize = true;
            this.emailRecipientsLabel.Location = new System.Drawing.Point(31, 97);
            this.emailRecipientsLabel.Name = "emailRecipientsLabel";
            this.emailRecipientsLabel.Size = new System.Drawing.Size(192, 13);
            this.emailRecipientsLabel.TabIndex = 5;
            this.emailRecipientsLabel.Text = "Email recipients (separated by commas)";
            // 
            // textBoxRecipients
            // 
            this.textBoxRecipients.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxRecipients.Location = new System.Drawing.Point(34, 113);
            this.textBoxRecipients.Multiline = true;
            this.textBoxRecipients.Name = "textBoxRecipients";
            this.textBoxRecipients.Size = new System.Drawing.Size(546, 70);
            this.textBoxRecipients.TabIndex = 6;
            // 
            // textBoxFromAddress
            // 
            this.textBoxFromAddress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxFromAddress.Location = new System.Drawing.Point(196, 68);
            this.textBoxFromAddress.Name = "textBoxFromAddress";
            this.textBoxFromAddress.Size = new System.Drawing.Size(384, 20);
            this.textBoxFromAddress.TabIndex = 4;
            // 
            // certificateManagerParametersGroupBox
            // 
            this.certificateManagerParametersGroupBox.Controls.Add(this.labelGracePeriodHours);
            this.certificateManagerParametersGroupBox.Controls.Add(this.numericUpDownGracePeriodHours);
            this.certificateManagerParametersGroupBox.Controls.Add(this.checkBoxGracePeriod);
            this.certificateManagerParametersGroupBox.Controls.Add(this.checkBoxSuspendBadge);
            this.certificateManagerParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.certificateManagerParametersGroupBox.Location = new System.Drawing.Point(316, 3);
            this.certificateManagerParametersGroupBox.MinimumSize = new System.Drawing.Size(0, 203);
            this.certificateManagerParametersGroupBox.Name = "certificateManagerParametersGroupBox";
            this.certificateManagerParametersGroupBox.Size = new System.Drawing.Size(307, 246);
            this.certificateManagerParametersGroupBox.TabIndex = 1;
            this.certificateManagerParametersGroupBox.TabStop = false;
            this.certificateManagerParametersGroupBox.Text = "Certificate manager parameters";
            // 
            // labelGracePeriodHours
            // 
            this.labelGracePeriodHours.AutoSize = true;
            this.labelGracePeriodHours.Location = new System.Drawing.Point(107, 68);
            this.labelGracePeriodHours.Name = "labelGracePeriodHours";
            this.labelGracePeriodHours.Size = new System.Drawing.Size(33, 13);
            this.labelGracePeriodHours.TabIndex = 14;
            this.labelGracePeriodHours.Text = "hours";
            // 
            // numericUpDownGracePeriodHours
            // 
            this.numericUpDownGracePeriodHours.Location = new System.Drawing.Point(52, 65);
            this.numericUpDownGracePeriodHours.Name = "numericUpDownGracePeriodHours";
            this.numericUpDownGracePeriodHours.Size = new System.Drawing.Size(49, 20);
            this.numericUpDownGracePeriodHours.TabIndex = 2;
            // 
            // checkBoxGracePeriod
            // 
            this.checkBoxGracePeriod.AutoSize = true;
            this.checkBoxGracePeriod.Location = new System.Drawing.Point(34, 42);
            this.checkBoxGracePeriod.Name = "checkBoxGracePeriod";
            this.checkBoxGracePeriod.Size = new System.Drawing.Size(214, 17);
            this.checkBoxGracePeriod.TabIndex = 1;
            this.checkBoxGracePeriod.Text = "Disable cards with unknown status after";
            this.checkBoxGracePeriod.UseVisualStyleBackColor = true;
            this.checkBoxGracePeriod.CheckedChanged += new System.EventHandler(this.checkBoxGracePeriod_CheckedChanged);
            // 
            // checkBoxSuspendBadge
            // 
            this.checkBoxSuspendBadge.AutoSize = true;
            this.checkBoxSuspendBadge.Location = new System.Drawing.Point(34, 19);
            this.checkBoxSuspendBadge.Name = "checkBoxSuspendBadge";
            this.checkBoxSuspendBadge.Size = new System.Drawing.Size(136, 17);
            this.checkBoxSuspendBadge.TabIndex = 0;
            this.checkBoxSuspendBadge.Text = "Update badge in PACS";
            this.checkBoxSuspendBadge.UseVisualStyleBackColor = true;
            this.checkBoxSuspendBadge.CheckStateChanged += new System.EventHandler(this.checkBoxSuspendBadge_CheckStateChanged);
            // 
            // certificateManagerScheduleGroupBox
            // 
            this.certificateManagerScheduleGroupBox.Controls.Add(this.labelHours);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.radioButtonSchedule);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBoxAutoSchedule);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.numericUpDownIntervalHours);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBox0000);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.dateTimePicker);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.radioButtonInterval);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBox0400);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBoxOther);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBox0800);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBox2000);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBox1200);
            this.certificateManagerScheduleGroupBox.Controls.Add(this.checkBox1600);
            this.certificateManagerScheduleGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.certificateManagerScheduleGroupBox.Location = new System.Drawing.Point(3, 3);
            this.certificateManagerScheduleGroupBox.MinimumSize = new System.Drawing.Size(0, 203);
            this.certificateManagerScheduleGroupBox.Name = "certificateManagerScheduleGroupBox";
            this.certificateManagerScheduleGroupBox.Size = new System.Drawing.Size(307, 246);
            this.certificateManagerScheduleGroupBox.TabIndex = 0;
            this.certificateManagerScheduleGroupBox.TabStop = false;
            this.certificateManagerScheduleGroupBox.Text = "Certificate manager schedule";
            // 
            // labelHours
            // 
            this.labelHours.AutoSize = true;
            this.labelHours.Location = new System.Drawing.Point(110, 183);
            this.labelHours.Name = "labelHours";
            this.labelHours.Size = new System.Drawing.Size(33, 13);
            this.labelHours.TabIndex = 12;
            this.labelHours.Text = "hours";
            // 
            // radioButtonSchedule
            // 
            this.radioButtonSchedule.AutoSize = true;
            this.radioButtonSchedule.Location = new System.Drawing.Point(34, 19);
            this.radioButtonSchedule.Name = "radioButtonSchedule";
            this.radioButtonSchedule.Size = new System.Drawing.Size(127, 17);
            this.radioButtonSchedule.TabIndex = 9;
            this.radioButtonSchedule.TabStop = true;
            this.radioButtonSchedule.Text = "Run at a specific time";
            this.radioButtonSchedule.UseVisualStyleBackColor = true;
            this.radioButtonSchedule.CheckedChanged += new System.EventHandler(this.radioButtonSchedule_CheckedChanged);
            // 
            // checkBoxAutoSchedule
            // 
            this.checkBoxAutoSchedule.AutoSize = true;
            this.checkBoxAutoSchedule.Location = new System.Drawing.Point(55, 135);
            this.checkBoxAutoSchedule.Name = "checkBoxAutoSchedule";
            this.checkBoxAutoSchedule.Size = new System.Drawing.Size(135, 17);
            this.checkBoxAutoSchedule.TabIndex = 8;
            this.checkBoxAutoSchedule.Text = "Schedule automatically";
            this.checkBoxAutoSchedule.UseVisualStyleBackColor = true;
            // 
            // numericUpDownIntervalHours
            // 
            this.numericUpDownIntervalHours.Location = new System.Drawing.Point(55, 181);
            this.numericUpDownIntervalHours.Name = "numericUpDownIntervalHours";
            this.numericUpDownIntervalHours.Size = new System.Drawing.Size(49, 20);
            this.numericUpDownIntervalHours.TabIndex = 11;
            // 
            // checkBox0000
            // 
            this.checkBox0000.AutoSize = true;
            this.checkBox0000.Location = new System.Drawing.Point(55, 43);
            this.checkBox0000.Name = "checkBox0000";
            this.checkBox0000.Size = new System.Drawing.Size(53, 17);
            this.checkBox0000.TabIndex = 0;
            this.checkBox0000.Text = "00:00";
            this.checkBox0000.UseVisualStyleBackColor = true;
            // 
            // dateTimePicker
            // 
            this.dateTimePicker.CustomFormat = "HH:mm";
            this.dateTimePicker.Enabled = false;
            this.dateTimePicker.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dateTimePicker.Location = new System.Drawing.Point(168, 107);
            this.dateTimePicker.Name = "dateTimePicker";
            this.dateTimePicker.ShowUpDown = true;
            this.dateTimePicker.Size = new System.Drawing.Size(52, 20);
            this.dateTimePicker.TabIndex = 7;
            this.dateTimePicker.Value = new System.DateTime(2008, 7, 1, 12, 0, 0, 0);
            // 
            // radioButtonInterval
            // 
            this.radioButtonInterval.AutoSize = true;
            this.radioButtonInterval.Location = new System.Drawing.Point(34, 158);
            this.radioButtonInterval.Name = "radioButtonInterval";
            this.radioButtonInterval.Size = new System.Drawing.Size(214, 17);
            this.radioButtonInterval.TabIndex = 10;
            this.radioButtonInterval.TabStop = true;
            this.radioButtonInterval.Text = "Run after a specific interval has elapsed";
            this.radioButtonInterval.UseVisualStyleBackColor = true;
            this.radioButtonInterval.CheckedChanged += new System.EventHandler(this.radioButtonInterval_CheckedChanged);
            // 
            // checkBox0400
            // 
            this.checkBox0400.AutoSize = true;
            this.checkBox0400.Location = new System.Drawing.Point(55, 66);
            this.checkBox0400.Name = "checkBox0400";
            this.checkBox0400.Size = new System.Drawing.Size(53, 17);
            this.checkBox0400.TabIndex = 1;
            this.checkBox0400.Text = "04:00";
            this.checkBox0400.UseVisualStyleBackColor = true;
            // 
            // checkBoxOther
            // 
            this.checkBoxOther.AutoSize = true;
            this.checkBoxOther.Location = new System.Drawing.Point(55, 112);
            this.checkBoxOther.Name = "checkBoxOther";
            this.checkBoxOther.Size = new System.Drawing.Size(108, 17);
            this.checkBoxOther.TabIndex = 6;
            this.checkBoxOther.Text = "User-defined time";
            this.checkBoxOther.UseVisualStyleBackColor = true;
            this.checkBoxOther.CheckedChanged += new System.EventHandler(this.checkBoxOther_CheckedChanged);
            // 
            // checkBox0800
            // 
            this.checkBox0800.AutoSize = true;
            this.checkBox0800.Location = new System.Drawing.Point(55, 89);
            this.checkBox0800.Name = "checkBox0800";
            this.checkBox0800.Size = new System.Drawing.Size(53, 17);
            this.checkBox0800.TabIndex = 2;
            this.checkBox0800.Text = "08:00";
            this.checkBox0800.UseVisualStyleBackColor = true;
            // 
            // checkBox2000
            // 
            this.checkBox2000.AutoSize = true;
            this.checkBox2000.Location = new System.Drawing.Point(169, 89);
            this.checkBox2000.Name = "checkBox2000";
            this.checkBox2000.Size = new System.Drawing.Size(53, 17);
            this.checkBox2000.TabIndex = 5;
            this.checkBox2000.Text = "20:00";
            this.checkBox2000.UseVisualStyleBackColor = true;
            // 
            // checkBox1200
            // 
            this.checkBox1200.AutoSize = true;
            this.checkBox1200.Location = new System.Drawing.Point(168, 43);
            this.checkBox1200.Name = "checkBox1200";
            this.checkBox1200.Size = new System.Drawing.Size(53, 17);
            this.checkBox1200.TabIndex = 3;
            this.checkBox1200.Text = "12:00";
            this.checkBox1200.UseVisualStyleBackColor = true;
            // 
            // checkBox1600
            // 
            this.checkBox1600.AutoSize = true;
            this.checkBox1600.Location = new System.Drawing.Point(169, 66);
            this.checkBox1600.Name = "checkBox1600";
            this.checkBox1600.Size = new System.Drawing.Size(53, 17);
            this.checkBox1600.TabIndex = 4;
            this.checkBox1600.Text = "16:00";
            this.checkBox1600.UseVisualStyleBackColor = true;
            // 
            // tableLayoutPanel
            // 
            this.tableLayoutPanel.ColumnCount = 2;
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel.Controls.Add(this.certificateManagerScheduleGroupBox, 0, 0);
            this.tableLayoutPanel.Controls.Add(this.certificateManagerEmailAlertsGroupBox, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.certificateManagerParametersGroupBox, 1, 0);
            this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel.MinimumSize = new System.Drawing.Size(0, 209);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 2;
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel.Size = new System.Drawing.Size(626, 505);
            this.tableLayoutPanel.TabIndex = 0;
            // 
            // CertificateMgrParmsConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanel);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "CertificateMgrParmsConfig";
            this.Size = new System.Drawing.Size(626, 505);
            this.certificateManagerEmailAlertsGroupBox.ResumeLayout(false);
            this.certificateManagerEmailAlertsGroupBox.PerformLayout();
            this.certificateManagerParametersGroupBox.ResumeLayout(false);
            this.certificateManagerParametersGroupBox.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownGracePeriodHours)).EndInit();
            this.certificateManagerScheduleGroupBox.ResumeLayout(false);
            this.certificateManagerScheduleGroupBox.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownIntervalHours)).EndInit();
            this.tableLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.CheckBox checkBoxSuspendBadge;
        private System.Windows.Forms.CheckBox checkBoxOther;
        private System.Windows.Forms.CheckBox checkBox2000;
        private System.Windows.Forms.CheckBox checkBox1600;
        private System.Windows.Forms.CheckBox checkBox1200;
        private System.Windows.Forms.CheckBox checkBox0800;
        private System.Windows.Forms.CheckBox checkBox0400;
        private System.Windows.Forms.CheckBox checkBox0000;
        private System.Windows.Forms.DateTimePicker dateTimePicker;
        private System.Windows.Forms.GroupBox certificateManagerParametersGroupBox;
        private System.Windows.Forms.GroupBox certificateManagerScheduleGroupBox;
        private System.Windows.Forms.GroupBox certificateManagerEmailAlertsGroupBox;
        private System.Windows.Forms.CheckBox checkBoxEnableEmail;
        private System.Windows.Forms.TextBox textBoxSmtpServer;
        private System.Windows.Forms.Label smtpServerAddressLabel;
        private System.Windows.Forms.TextBox textBoxRecipients;
        private System.Windows.Forms.Label emailRecipientsLabel;
        private System.Windows.Forms.Label originatingEmailAddressLabel;
        private System.Windows.Forms.TextBox textBoxFromAddress;
        private System.Windows.Forms.RadioButton radioButtonPerSession;
        private System.Windows.Forms.RadioButton radioButtonPerEvent;
        private System.Windows.Forms.Label sendEmailAlertsLabel;
        private System.Windows.Forms.Button buttonEmailTest;
        private System.Windows.Forms.TextBox textBoxEmailTestStatus;
        private System.Windows.Forms.CheckBox checkBoxAutoSchedule;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
        private System.Windows.Forms.RadioButton radioButtonSchedule;
        private System.Windows.Forms.RadioButton radioButtonInterval;
        private System.Windows.Forms.NumericUpDown numericUpDownIntervalHours;
        private System.Windows.Forms.Label labelHours;
        private System.Windows.Forms.Label labelGracePeriodHours;
        private System.Windows.Forms.NumericUpDown numericUpDownGracePeriodHours;
        private System.Windows.Forms.CheckBox checkBoxGracePeriod;
    }
}
