namespace Evsator.Applications.Verification.Config_controls
{
    partial class TwicModeControl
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
            this.omniCheckParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.checkBoxReadPivCert = new System.Windows.Forms.CheckBox();
            this.checkBoxRequirePersonData = new System.Windows.Forms.CheckBox();
            this.checkBoxLookupPersonData = new System.Windows.Forms.CheckBox();
            this.twicAuthenticationModeLabel = new System.Windows.Forms.Label();
            this.comboBoxTwicMode = new System.Windows.Forms.ComboBox();
            this.omniCheckParametersGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // omniCheckParametersGroupBox
            // 
            this.omniCheckParametersGroupBox.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.omniCheckParametersGroupBox.Controls.Add(this.checkBoxReadPivCert);
            this.omniCheckParametersGroupBox.Controls.Add(this.checkBoxRequirePersonData);
            this.omniCheckParametersGroupBox.Controls.Add(this.checkBoxLookupPersonData);
            this.omniCheckParametersGroupBox.Controls.Add(this.twicAuthenticationModeLabel);
            this.omniCheckParametersGroupBox.Controls.Add(this.comboBoxTwicMode);
            this.omniCheckParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.omniCheckParametersGroupBox.Location = new System.Drawing.Point(0, 0);
            this.omniCheckParametersGroupBox.Margin = new System.Windows.Forms.Padding(0);
            this.omniCheckParametersGroupBox.Name = "omniCheckParametersGroupBox";
            this.omniCheckParametersGroupBox.Size = new System.Drawing.Size(387, 121);
            this.omniCheckParametersGroupBox.TabIndex = 0;
            this.omniCheckParametersGroupBox.TabStop = false;
            this.omniCheckParametersGroupBox.Text = "pivCLASS Mobile parameters";
            // 
            // checkBoxReadPivCert
            // 
            this.checkBoxReadPivCert.AutoSize = true;
            this.checkBoxReadPivCert.Location = new System.Drawing.Point(34, 46);
            this.checkBoxReadPivCert.Name = "checkBoxReadPivCert";
            this.checkBoxReadPivCert.Size = new System.Drawing.Size(300, 17);
            this.checkBoxReadPivCert.TabIndex = 2;
            this.checkBoxReadPivCert.Text = "Extract cardholder name from PIV certificate (contact only)";
            this.checkBoxReadPivCert.UseVisualStyleBackColor = true;
            // 
            // checkBoxRequirePersonData
            // 
            this.checkBoxRequirePersonData.AutoSize = true;
            this.checkBoxRequirePersonData.Enabled = false;
            this.checkBoxRequirePersonData.Location = new System.Drawing.Point(34, 92);
            this.checkBoxRequirePersonData.Name = "checkBoxRequirePersonData";
            this.checkBoxRequirePersonData.Size = new System.Drawing.Size(250, 17);
            this.checkBoxRequirePersonData.TabIndex = 4;
            this.checkBoxRequirePersonData.Text = "Cardholder must be present and active in PACS";
            this.checkBoxRequirePersonData.UseVisualStyleBackColor = true;
            // 
            // checkBoxLookupPersonData
            // 
            this.checkBoxLookupPersonData.AutoSize = true;
            this.checkBoxLookupPersonData.Location = new System.Drawing.Point(34, 69);
            this.checkBoxLookupPersonData.Name = "checkBoxLookupPersonData";
            this.checkBoxLookupPersonData.Size = new System.Drawing.Size(227, 17);
            this.checkBoxLookupPersonData.TabIndex = 3;
            this.checkBoxLookupPersonData.Text = "Retrieve cardholder information from PACS";
            this.checkBoxLookupPersonData.UseVisualStyleBackColor = true;
            this.checkBoxLookupPersonData.CheckedChanged += new System.EventHandler(this.checkBoxLookupPersonData_CheckedChanged);
            // 
            // twicAuthenticationModeLabel
            // 
            this.twicAuthenticationModeLabel.AutoSize = true;
            this.twicAuthenticationModeLabel.Location = new System.Drawing.Point(31, 22);
            this.twicAuthenticationModeLabel.Margin = new System.Windows.Forms.Padding(3);
            this.twicAuthenticationModeLabel.Name = "twicAuthenticationModeLabel";
            this.twicAuthenticationModeLabel.Size = new System.Drawing.Size(134, 13);
            this.twicAuthenticationModeLabel.TabIndex = 0;
            this.twicAuthenticationModeLabel.Text = "TWIC authentication mode";
            // 
            // comboBoxTwicMode
            // 
            this.comboBoxTwicMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxTwicMode.FormattingEnabled = true;
            this.comboBoxTwicMode.Items.AddRange(new object[] {
            "Mode 1",
            "Mode 2",
            "Mode 3",
            "Mode 4",
            "Non-TWIC",
            "Registration"});
            this.comboBoxTwicMode.Location = new System.Drawing.Point(173, 19);
            this.comboBoxTwicMode.Name = "comboBoxTwicMode";
            this.comboBoxTwicMode.Size = new System.Drawing.Size(171, 21);
            this.comboBoxTwicMode.TabIndex = 1;
            // 
            // TwicModeControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.omniCheckParametersGroupBox);
            this.Name = "TwicModeControl";
            this.Size = new System.Drawing.Size(387, 121);
            this.omniCheckParametersGroupBox.ResumeLayout(false);
            this.omniCheckParametersGroupBox.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox omniCheckParametersGroupBox;
        private System.Windows.Forms.ComboBox comboBoxTwicMode;
        private System.Windows.Forms.Label twicAuthenticationModeLabel;
        private System.Windows.Forms.CheckBox checkBoxLookupPersonData;
        private System.Windows.Forms.CheckBox checkBoxRequirePersonData;
        private System.Windows.Forms.CheckBox checkBoxReadPivCert;
    }
}
