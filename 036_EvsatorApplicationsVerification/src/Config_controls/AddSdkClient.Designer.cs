namespace Evsator.Applications.Verification.Config_controls {
    partial class AddSdkClient {
        #region Windows Form Designer generated code

        /// <summary>
        ///     Required method for Designer support - do not modify
        ///     the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.clientDetailsGroupBox = new System.Windows.Forms.GroupBox();
            this.wiegandFormatLabel = new System.Windows.Forms.Label();
            this.wiegandFormatComboBox = new System.Windows.Forms.ComboBox();
            this.readerLicensesLabel = new System.Windows.Forms.Label();
            this.readerLicensesSpinBox = new System.Windows.Forms.NumericUpDown();
            this.javelinCheckBox = new System.Windows.Forms.CheckBox();
            this.pacsPluginLabel = new System.Windows.Forms.Label();
            this.pacsPluginComboBox = new System.Windows.Forms.ComboBox();
            this.assuranceProfileComboBox = new System.Windows.Forms.ComboBox();
            this.assuranceProfileLabel = new System.Windows.Forms.Label();
            this.ipAddressTextBox = new System.Windows.Forms.TextBox();
            this.descriptionTextBox = new System.Windows.Forms.TextBox();
            this.descriptionLabel = new System.Windows.Forms.Label();
            this.ipAddressLabel = new System.Windows.Forms.Label();
            this.addButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.clientDetailsGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.readerLicensesSpinBox)).BeginInit();
            this.SuspendLayout();
            // 
            // clientDetailsGroupBox
            // 
            this.clientDetailsGroupBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.clientDetailsGroupBox.Controls.Add(this.wiegandFormatLabel);
            this.clientDetailsGroupBox.Controls.Add(this.wiegandFormatComboBox);
            this.clientDetailsGroupBox.Controls.Add(this.readerLicensesLabel);
            this.clientDetailsGroupBox.Controls.Add(this.readerLicensesSpinBox);
            this.clientDetailsGroupBox.Controls.Add(this.javelinCheckBox);
            this.clientDetailsGroupBox.Controls.Add(this.pacsPluginLabel);
            this.clientDetailsGroupBox.Controls.Add(this.pacsPluginComboBox);
            this.clientDetailsGroupBox.Controls.Add(this.assuranceProfileComboBox);
            this.clientDetailsGroupBox.Controls.Add(this.assuranceProfileLabel);
            this.clientDetailsGroupBox.Controls.Add(this.ipAddressTextBox);
            this.clientDetailsGroupBox.Controls.Add(this.descriptionTextBox);
            this.clientDetailsGroupBox.Controls.Add(this.descriptionLabel);
            this.clientDetailsGroupBox.Controls.Add(this.ipAddressLabel);
            this.clientDetailsGroupBox.Location = new System.Drawing.Point(12, 12);
            this.clientDetailsGroupBox.Name = "clientDetailsGroupBox";
            this.clientDetailsGroupBox.Size = new System.Drawing.Size(380, 207);
            this.clientDetailsGroupBox.TabIndex = 0;
            this.clientDetailsGroupBox.TabStop = false;
            this.clientDetailsGroupBox.Text = "Client details";
            // 
            // wiegandFormatLabel
            // 
            this.wiegandFormatLabel.AutoSize = true;
            this.wiegandFormatLabel.Location = new System.Drawing.Point(31, 153);
            this.wiegandFormatLabel.Name = "wiegandFormatLabel";
            this.wiegandFormatLabel.Size = new System.Drawing.Size(82, 13);
            this.wiegandFormatLabel.TabIndex = 9;
            this.wiegandFormatLabel.Text = "Wiegand format";
            // 
            // wiegandFormatComboBox
            // 
            this.wiegandFormatComboBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.wiegandFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.wiegandFormatComboBox.FormattingEnabled = true;
            this.wiegandFormatComboBox.ItemHeight = 13;
            this.wiegandFormatComboBox.Items.AddRange(new object[] {
            "200-bit",
            "48-bit GSA",
            "48-bit TSA",
            "64-bit LSB",
            "64-bit MSB",
            "75-bit GSA",
            "75-bit TSA"});
            this.wiegandFormatComboBox.Location = new System.Drawing.Point(125, 148);
            this.wiegandFormatComboBox.Name = "wiegandFormatComboBox";
            this.wiegandFormatComboBox.Size = new System.Drawing.Size(215, 21);
            this.wiegandFormatComboBox.Sorted = true;
            this.wiegandFormatComboBox.TabIndex = 10;
            // 
            // readerLicensesLabel
            // 
            this.readerLicensesLabel.AutoSize = true;
            this.readerLicensesLabel.Location = new System.Drawing.Point(31, 177);
            this.readerLicensesLabel.Name = "readerLicensesLabel";
            this.readerLicensesLabel.Size = new System.Drawing.Size(83, 13);
            this.readerLicensesLabel.TabIndex = 11;
            this.readerLicensesLabel.Text = "Reader licenses";
            // 
            // readerLicensesSpinBox
            // 
            this.readerLicensesSpinBox.Enabled = false;
            this.readerLicensesSpinBox.Location = new System.Drawing.Point(124, 175);
            this.readerLicensesSpinBox.Maximum = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.readerLicensesSpinBox.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.readerLicensesSpinBox.Name = "readerLicensesSpinBox";
            this.readerLicensesSpinBox.Size = new System.Drawing.Size(50, 20);
            this.readerLicensesSpinBox.TabIndex = 12;
            this.readerLicensesSpinBox.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // javelinCheckBox
            // 
            this.javelinCheckBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.javelinCheckBox.AutoSize = true;
            this.javelinCheckBox.Location = new System.Drawing.Point(34, 125);
            this.javelinCheckBox.Name = "javelinCheckBox";
            this.javelinCheckBox.Size = new System.Drawing.Size(137, 17);
            this.javelinCheckBox.TabIndex = 8;
            this.javelinCheckBox.Text = "Enable PKI @ the Door";
            this.javelinCheckBox.UseVisualStyleBackColor = true;
            this.javelinCheckBox.CheckedChanged += new System.EventHandler(this.checkBoxJavelin_CheckedChanged);
            // 
            // pacsPluginLabel
            // 
            this.pacsPluginLabel.AutoSize = true;
            this.pacsPluginLabel.Location = new System.Drawing.Point(31, 74);
            this.pacsPluginLabel.Name = "pacsPluginLabel";
            this.pacsPluginLabel.Size = new System.Drawing.Size(35, 13);
            this.pacsPluginLabel.TabIndex = 4;
            this.pacsPluginLabel.Text = "PACS";
            // 
            // pacsPluginComboBox
            // 
            this.pacsPluginComboBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pacsPluginComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.pacsPluginComboBox.FormattingEnabled = true;
            this.pacsPluginComboBox.Location = new System.Drawing.Point(125, 71);
            this.pacsPluginComboBox.Name = "pacsPluginComboBox";
            this.pacsPluginComboBox.Size = new System.Drawing.Size(215, 21);
            this.pacsPluginComboBox.TabIndex = 5;
            // 
            // assuranceProfileComboBox
            // 
            this.assuranceProfileComboBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.assuranceProfileComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.assuranceProfileComboBox.FormattingEnabled = true;
            this.assuranceProfileComboBox.ItemHeight = 13;
            this.assuranceProfileComboBox.Location = new System.Drawing.Point(125, 98);
            this.assuranceProfileComboBox.Name = "assuranceProfileComboBox";
            this.assuranceProfileComboBox.Size = new System.Drawing.Size(215, 21);
            this.assuranceProfileComboBox.TabIndex = 7;
            // 
            // assuranceProfileLabel
            // 
            this.assuranceProfileLabel.AutoSize = true;
            this.assuranceProfileLabel.Location = new System.Drawing.Point(31, 101);
            this.assuranceProfileLabel.Name = "assuranceProfileLabel";
            this.assuranceProfileLabel.Size = new System.Drawing.Size(88, 13);
            this.assuranceProfileLabel.TabIndex = 6;
            this.assuranceProfileLabel.Text = "Assurance profile";
            // 
            // ipAddressTextBox
            // 
            this.ipAddressTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ipAddressTextBox.Location = new System.Drawing.Point(125, 19);
            this.ipAddressTextBox.Name = "ipAddressTextBox";
            this.ipAddressTextBox.Size = new System.Drawing.Size(215, 20);
            this.ipAddressTextBox.TabIndex = 1;
            // 
            // descriptionTextBox
            // 
            this.descriptionTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.descriptionTextBox.Location = new System.Drawing.Point(125, 45);
            this.descriptionTextBox.Name = "descriptionTextBox";
            this.descriptionTextBox.Size = new System.Drawing.Size(215, 20);
            this.descriptionTextBox.TabIndex = 3;
            // 
            // descriptionLabel
            // 
            this.descriptionLabel.AutoSize = true;
            this.descriptionLabel.Location = new System.Drawing.Point(31, 48);
            this.descriptionLabel.Name = "descriptionLabel";
            this.descriptionLabel.Size = new System.Drawing.Size(60, 13);
            this.descriptionLabel.TabIndex = 2;
            this.descriptionLabel.Text = "Description";
            // 
            // ipAddressLabel
            // 
            this.ipAddressLabel.AutoSize = true;
            this.ipAddressLabel.Location = new System.Drawing.Point(31, 22);
            this.ipAddressLabel.Name = "ipAddressLabel";
            this.ipAddressLabel.Size = new System.Drawing.Size(57, 13);
            this.ipAddressLabel.TabIndex = 0;
            this.ipAddressLabel.Text = "IP address";
            // 
            // addButton
            // 
            this.addButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.addButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.addButton.Location = new System.Drawing.Point(99, 225);
            this.addButton.Name = "addButton";
            this.addButton.Size = new System.Drawing.Size(100, 23);
            this.addButton.TabIndex = 1;
            this.addButton.Text = "Save";
            this.addButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(205, 225);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(100, 23);
            this.cancelButton.TabIndex = 2;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // AddSdkClient
            // 
            this.AcceptButton = this.addButton;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(404, 282);
            this.ControlBox = false;
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.addButton);
            this.Controls.Add(this.clientDetailsGroupBox);
            this.helpProvider.SetHelpKeyword(this, "Add-or-Modify-Client-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.Name = "AddSdkClient";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Add/Modify Client";
            this.Load += new System.EventHandler(this.AddSdkClient_Load);
            this.clientDetailsGroupBox.ResumeLayout(false);
            this.clientDetailsGroupBox.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.readerLicensesSpinBox)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

    }
}
