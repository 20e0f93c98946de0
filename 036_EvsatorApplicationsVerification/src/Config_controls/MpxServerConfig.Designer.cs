namespace Evsator.Applications.Verification.Config_controls
{
    partial class MpxServerConfig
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
            this.multiPacsServerParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.multiPacsServerPortNumberLabel = new System.Windows.Forms.Label();
            this.multiPacsServerPortNumberTextBox = new System.Windows.Forms.TextBox();
            this.multiPacsServerAddressLabel = new System.Windows.Forms.Label();
            this.multiPacsServerAddressTextBox = new System.Windows.Forms.TextBox();
            this.enableMultiPacsConnectionCheckBox = new System.Windows.Forms.CheckBox();
            this.testConnectivityButton = new System.Windows.Forms.Button();
            this.multiPacsServerParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.multiPacsServerParametersGroupBox.SuspendLayout();
            this.multiPacsServerParametersTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // multiPacsServerParametersGroupBox
            // 
            this.multiPacsServerParametersGroupBox.AutoSize = true;
            this.multiPacsServerParametersGroupBox.Controls.Add(this.multiPacsServerParametersTableLayoutPanel);
            this.multiPacsServerParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.multiPacsServerParametersGroupBox.Location = new System.Drawing.Point(0, 0);
            this.multiPacsServerParametersGroupBox.Margin = new System.Windows.Forms.Padding(0);
            this.multiPacsServerParametersGroupBox.Name = "multiPacsServerParametersGroupBox";
            this.multiPacsServerParametersGroupBox.Size = new System.Drawing.Size(480, 109);
            this.multiPacsServerParametersGroupBox.TabIndex = 0;
            this.multiPacsServerParametersGroupBox.TabStop = false;
            this.multiPacsServerParametersGroupBox.Text = "MultiPACS server parameters";
            // 
            // multiPacsServerPortNumberLabel
            // 
            this.multiPacsServerPortNumberLabel.AutoSize = true;
            this.multiPacsServerPortNumberLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.multiPacsServerPortNumberLabel.Location = new System.Drawing.Point(30, 58);
            this.multiPacsServerPortNumberLabel.Margin = new System.Windows.Forms.Padding(0);
            this.multiPacsServerPortNumberLabel.Name = "multiPacsServerPortNumberLabel";
            this.multiPacsServerPortNumberLabel.Size = new System.Drawing.Size(140, 29);
            this.multiPacsServerPortNumberLabel.TabIndex = 3;
            this.multiPacsServerPortNumberLabel.Text = "MultiPACS server port";
            this.multiPacsServerPortNumberLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // multiPacsServerPortNumberTextBox
            // 
            this.multiPacsServerPortNumberTextBox.Location = new System.Drawing.Point(173, 61);
            this.multiPacsServerPortNumberTextBox.MaxLength = 5;
            this.multiPacsServerPortNumberTextBox.Name = "multiPacsServerPortNumberTextBox";
            this.multiPacsServerPortNumberTextBox.Size = new System.Drawing.Size(60, 20);
            this.multiPacsServerPortNumberTextBox.TabIndex = 4;
            this.multiPacsServerPortNumberTextBox.TextChanged += new System.EventHandler(this.mpxServerPortNumberTextBox_TextChanged);
            // 
            // multiPacsServerAddressLabel
            // 
            this.multiPacsServerAddressLabel.AutoSize = true;
            this.multiPacsServerAddressLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.multiPacsServerAddressLabel.Location = new System.Drawing.Point(30, 32);
            this.multiPacsServerAddressLabel.Margin = new System.Windows.Forms.Padding(0);
            this.multiPacsServerAddressLabel.Name = "multiPacsServerAddressLabel";
            this.multiPacsServerAddressLabel.Size = new System.Drawing.Size(140, 26);
            this.multiPacsServerAddressLabel.TabIndex = 1;
            this.multiPacsServerAddressLabel.Text = "MultiPACS server address";
            this.multiPacsServerAddressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // multiPacsServerAddressTextBox
            // 
            this.multiPacsServerAddressTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.multiPacsServerParametersTableLayoutPanel.SetColumnSpan(this.multiPacsServerAddressTextBox, 2);
            this.multiPacsServerAddressTextBox.Location = new System.Drawing.Point(173, 35);
            this.multiPacsServerAddressTextBox.Name = "multiPacsServerAddressTextBox";
            this.multiPacsServerAddressTextBox.Size = new System.Drawing.Size(268, 20);
            this.multiPacsServerAddressTextBox.TabIndex = 2;
            this.multiPacsServerAddressTextBox.TextChanged += new System.EventHandler(this.mpxServerAddressTextBox_TextChanged);
            // 
            // enableMultiPacsConnectionCheckBox
            // 
            this.enableMultiPacsConnectionCheckBox.AutoSize = true;
            this.multiPacsServerParametersTableLayoutPanel.SetColumnSpan(this.enableMultiPacsConnectionCheckBox, 3);
            this.enableMultiPacsConnectionCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.enableMultiPacsConnectionCheckBox.Location = new System.Drawing.Point(33, 6);
            this.enableMultiPacsConnectionCheckBox.MinimumSize = new System.Drawing.Size(0, 23);
            this.enableMultiPacsConnectionCheckBox.Name = "enableMultiPacsConnectionCheckBox";
            this.enableMultiPacsConnectionCheckBox.Size = new System.Drawing.Size(408, 23);
            this.enableMultiPacsConnectionCheckBox.TabIndex = 0;
            this.enableMultiPacsConnectionCheckBox.Text = "Enable MultiPACS connection";
            this.enableMultiPacsConnectionCheckBox.UseVisualStyleBackColor = true;
            this.enableMultiPacsConnectionCheckBox.CheckedChanged += new System.EventHandler(this.enableMpxConnectionCheckBox_CheckedChanged);
            // 
            // testConnectivityButton
            // 
            this.testConnectivityButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.testConnectivityButton.Location = new System.Drawing.Point(341, 61);
            this.testConnectivityButton.Name = "testConnectivityButton";
            this.testConnectivityButton.Size = new System.Drawing.Size(100, 23);
            this.testConnectivityButton.TabIndex = 5;
            this.testConnectivityButton.Text = "Test Connectivity";
            this.testConnectivityButton.UseVisualStyleBackColor = true;
            this.testConnectivityButton.Click += new System.EventHandler(this.testMpxConnectionButton_Click);
            // 
            // multiPacsServerParametersTableLayoutPanel
            // 
            this.multiPacsServerParametersTableLayoutPanel.AutoSize = true;
            this.multiPacsServerParametersTableLayoutPanel.ColumnCount = 3;
            this.multiPacsServerParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.multiPacsServerParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.multiPacsServerParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.multiPacsServerParametersTableLayoutPanel.Controls.Add(this.enableMultiPacsConnectionCheckBox, 0, 0);
            this.multiPacsServerParametersTableLayoutPanel.Controls.Add(this.testConnectivityButton, 2, 2);
            this.multiPacsServerParametersTableLayoutPanel.Controls.Add(this.multiPacsServerPortNumberTextBox, 1, 2);
            this.multiPacsServerParametersTableLayoutPanel.Controls.Add(this.multiPacsServerPortNumberLabel, 0, 2);
            this.multiPacsServerParametersTableLayoutPanel.Controls.Add(this.multiPacsServerAddressLabel, 0, 1);
            this.multiPacsServerParametersTableLayoutPanel.Controls.Add(this.multiPacsServerAddressTextBox, 1, 1);
            this.multiPacsServerParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.multiPacsServerParametersTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.multiPacsServerParametersTableLayoutPanel.Name = "multiPacsServerParametersTableLayoutPanel";
            this.multiPacsServerParametersTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.multiPacsServerParametersTableLayoutPanel.RowCount = 4;
            this.multiPacsServerParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.multiPacsServerParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.multiPacsServerParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.multiPacsServerParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.multiPacsServerParametersTableLayoutPanel.Size = new System.Drawing.Size(474, 90);
            this.multiPacsServerParametersTableLayoutPanel.TabIndex = 6;
            // 
            // MpxServerConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.Controls.Add(this.multiPacsServerParametersGroupBox);
            this.Name = "MpxServerConfig";
            this.Size = new System.Drawing.Size(480, 109);
            this.multiPacsServerParametersGroupBox.ResumeLayout(false);
            this.multiPacsServerParametersGroupBox.PerformLayout();
            this.multiPacsServerParametersTableLayoutPanel.ResumeLayout(false);
            this.multiPacsServerParametersTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private System.Windows.Forms.GroupBox multiPacsServerParametersGroupBox;
        private System.Windows.Forms.Button testConnectivityButton;
        private System.Windows.Forms.CheckBox enableMultiPacsConnectionCheckBox;
        private System.Windows.Forms.TextBox multiPacsServerAddressTextBox;
        private System.Windows.Forms.Label multiPacsServerAddressLabel;
        private System.Windows.Forms.TextBox multiPacsServerPortNumberTextBox;
        private System.Windows.Forms.Label multiPacsServerPortNumberLabel;
        private System.Windows.Forms.TableLayoutPanel multiPacsServerParametersTableLayoutPanel;
    }
}
