namespace Evsator.Applications.Verification.Config_controls
{
    partial class ServerBlacklistConfig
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
            this.generalValidationParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.generalBlacklistParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.blacklistsRegistrationCheckBox = new System.Windows.Forms.CheckBox();
            this.blacklistUpdaterNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.blacklistUpdaterHoursLabel = new System.Windows.Forms.Label();
            this.blacklistUpdaterCheckBox = new System.Windows.Forms.CheckBox();
            this.useFascNAsFederalPivICardIdCheckBox = new System.Windows.Forms.CheckBox();
            this.generalValidationParametersGroupBox.SuspendLayout();
            this.generalBlacklistParametersTableLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.blacklistUpdaterNumericUpDown)).BeginInit();
            this.SuspendLayout();
            // 
            // generalValidationParametersGroupBox
            // 
            this.generalValidationParametersGroupBox.AutoSize = true;
            this.generalValidationParametersGroupBox.Controls.Add(this.generalBlacklistParametersTableLayoutPanel);
            this.generalValidationParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.generalValidationParametersGroupBox.Location = new System.Drawing.Point(0, 0);
            this.generalValidationParametersGroupBox.Margin = new System.Windows.Forms.Padding(0);
            this.generalValidationParametersGroupBox.Name = "generalValidationParametersGroupBox";
            this.generalValidationParametersGroupBox.Size = new System.Drawing.Size(480, 103);
            this.generalValidationParametersGroupBox.TabIndex = 0;
            this.generalValidationParametersGroupBox.TabStop = false;
            this.generalValidationParametersGroupBox.Text = "General validation parameters";
            // 
            // generalBlacklistParametersTableLayoutPanel
            // 
            this.generalBlacklistParametersTableLayoutPanel.AutoSize = true;
            this.generalBlacklistParametersTableLayoutPanel.ColumnCount = 3;
            this.generalBlacklistParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.generalBlacklistParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.generalBlacklistParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.generalBlacklistParametersTableLayoutPanel.Controls.Add(this.blacklistsRegistrationCheckBox, 0, 0);
            this.generalBlacklistParametersTableLayoutPanel.Controls.Add(this.blacklistUpdaterNumericUpDown, 1, 1);
            this.generalBlacklistParametersTableLayoutPanel.Controls.Add(this.blacklistUpdaterHoursLabel, 2, 1);
            this.generalBlacklistParametersTableLayoutPanel.Controls.Add(this.blacklistUpdaterCheckBox, 0, 1);
            this.generalBlacklistParametersTableLayoutPanel.Controls.Add(this.useFascNAsFederalPivICardIdCheckBox, 0, 2);
            this.generalBlacklistParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.generalBlacklistParametersTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.generalBlacklistParametersTableLayoutPanel.Name = "generalBlacklistParametersTableLayoutPanel";
            this.generalBlacklistParametersTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.generalBlacklistParametersTableLayoutPanel.RowCount = 3;
            this.generalBlacklistParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.generalBlacklistParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.generalBlacklistParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.generalBlacklistParametersTableLayoutPanel.Size = new System.Drawing.Size(474, 84);
            this.generalBlacklistParametersTableLayoutPanel.TabIndex = 0;
            // 
            // blacklistsRegistrationCheckBox
            // 
            this.blacklistsRegistrationCheckBox.AutoSize = true;
            this.generalBlacklistParametersTableLayoutPanel.SetColumnSpan(this.blacklistsRegistrationCheckBox, 3);
            this.blacklistsRegistrationCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.blacklistsRegistrationCheckBox.Location = new System.Drawing.Point(33, 6);
            this.blacklistsRegistrationCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
            this.blacklistsRegistrationCheckBox.Name = "blacklistsRegistrationCheckBox";
            this.blacklistsRegistrationCheckBox.Size = new System.Drawing.Size(408, 20);
            this.blacklistsRegistrationCheckBox.TabIndex = 0;
            this.blacklistsRegistrationCheckBox.Text = "Enable credential validation when a credential is registered";
            this.blacklistsRegistrationCheckBox.UseVisualStyleBackColor = true;
            this.blacklistsRegistrationCheckBox.CheckedChanged += new System.EventHandler(this.blacklistsRegistrationCheckBox_CheckedChanged);
            // 
            // blacklistUpdaterNumericUpDown
            // 
            this.blacklistUpdaterNumericUpDown.Dock = System.Windows.Forms.DockStyle.Fill;
            this.blacklistUpdaterNumericUpDown.Location = new System.Drawing.Point(335, 32);
            this.blacklistUpdaterNumericUpDown.Maximum = new decimal(new int[] {
            9999,
            0,
            0,
            0});
            this.blacklistUpdaterNumericUpDown.Name = "blacklistUpdaterNumericUpDown";
            this.blacklistUpdaterNumericUpDown.Size = new System.Drawing.Size(60, 20);
            this.blacklistUpdaterNumericUpDown.TabIndex = 2;
            this.blacklistUpdaterNumericUpDown.ValueChanged += new System.EventHandler(this.blacklistUpdaterNumericUpDown_ValueChanged);
            // 
            // blacklistUpdaterHoursLabel
            // 
            this.blacklistUpdaterHoursLabel.AutoSize = true;
            this.blacklistUpdaterHoursLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.blacklistUpdaterHoursLabel.Location = new System.Drawing.Point(401, 29);
            this.blacklistUpdaterHoursLabel.Name = "blacklistUpdaterHoursLabel";
            this.blacklistUpdaterHoursLabel.Size = new System.Drawing.Size(40, 26);
            this.blacklistUpdaterHoursLabel.TabIndex = 3;
            this.blacklistUpdaterHoursLabel.Text = "hour(s)";
            this.blacklistUpdaterHoursLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // blacklistUpdaterCheckBox
            // 
            this.blacklistUpdaterCheckBox.AutoSize = true;
            this.blacklistUpdaterCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.blacklistUpdaterCheckBox.Location = new System.Drawing.Point(33, 32);
            this.blacklistUpdaterCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
            this.blacklistUpdaterCheckBox.Name = "blacklistUpdaterCheckBox";
            this.blacklistUpdaterCheckBox.Size = new System.Drawing.Size(296, 20);
            this.blacklistUpdaterCheckBox.TabIndex = 4;
            this.blacklistUpdaterCheckBox.Text = "Check for certificate, CRL, and TWIC CCL updates every";
            this.blacklistUpdaterCheckBox.UseVisualStyleBackColor = true;
            this.blacklistUpdaterCheckBox.CheckedChanged += new System.EventHandler(this.blacklistUpdaterCheckBox_CheckedChanged);
            // 
            // useFascNAsFederalPivICardIdCheckBox
            // 
            this.useFascNAsFederalPivICardIdCheckBox.AutoSize = true;
            this.generalBlacklistParametersTableLayoutPanel.SetColumnSpan(this.useFascNAsFederalPivICardIdCheckBox, 3);
            this.useFascNAsFederalPivICardIdCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.useFascNAsFederalPivICardIdCheckBox.Location = new System.Drawing.Point(33, 58);
            this.useFascNAsFederalPivICardIdCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
            this.useFascNAsFederalPivICardIdCheckBox.Name = "useFascNAsFederalPivICardIdCheckBox";
            this.useFascNAsFederalPivICardIdCheckBox.Size = new System.Drawing.Size(408, 20);
            this.useFascNAsFederalPivICardIdCheckBox.TabIndex = 5;
            this.useFascNAsFederalPivICardIdCheckBox.Text = "Use FASC-N as card identifier for federally issued PIV-I credentials";
            this.useFascNAsFederalPivICardIdCheckBox.UseVisualStyleBackColor = true;
            // 
            // ServerBlacklistConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.Controls.Add(this.generalValidationParametersGroupBox);
            this.Name = "ServerBlacklistConfig";
            this.Size = new System.Drawing.Size(480, 103);
            this.generalValidationParametersGroupBox.ResumeLayout(false);
            this.generalValidationParametersGroupBox.PerformLayout();
            this.generalBlacklistParametersTableLayoutPanel.ResumeLayout(false);
            this.generalBlacklistParametersTableLayoutPanel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.blacklistUpdaterNumericUpDown)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.GroupBox generalValidationParametersGroupBox;
        private System.Windows.Forms.TableLayoutPanel generalBlacklistParametersTableLayoutPanel;
        private System.Windows.Forms.CheckBox blacklistsRegistrationCheckBox;
        private System.Windows.Forms.NumericUpDown blacklistUpdaterNumericUpDown;
        private System.Windows.Forms.Label blacklistUpdaterHoursLabel;
        private System.Windows.Forms.CheckBox blacklistUpdaterCheckBox;
        private System.Windows.Forms.CheckBox useFascNAsFederalPivICardIdCheckBox;
    }
}
