namespace Evsator.PivCheck.Blacklists.Plugins
{
    partial class OcspAddOrModifyDialog
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.TextBox _UriTextBox;
        private System.Windows.Forms.CheckBox _GenerateNonceCheckBox;
        private System.Windows.Forms.Button _OKButton;
        private System.Windows.Forms.Button _CancelButton;
        private System.Windows.Forms.Button _TestButton;
        private System.Windows.Forms.CheckBox _ValidateResponseCheckBox;
        private System.Windows.Forms.Label _TimeoutLabel;
        private System.Windows.Forms.NumericUpDown _TimeoutNumericUpDown;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.TableLayoutPanel formTableLayoutPanel;
        private System.Windows.Forms.GroupBox _OcspParametersGroupBox;
        private System.Windows.Forms.TableLayoutPanel ocspParametersTableLayoutPanel;
        private System.Windows.Forms.Label _UriLabel;
        private System.Windows.Forms.Label _TimeoutSecondsLabel;

        /// <summary>
        /// Releases the resources used by the dialog.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this._UriTextBox = new System.Windows.Forms.TextBox();
            this._GenerateNonceCheckBox = new System.Windows.Forms.CheckBox();
            this._OKButton = new System.Windows.Forms.Button();
            this._CancelButton = new System.Windows.Forms.Button();
            this._TestButton = new System.Windows.Forms.Button();
            this._ValidateResponseCheckBox = new System.Windows.Forms.CheckBox();
            this._TimeoutLabel = new System.Windows.Forms.Label();
            this._TimeoutNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.formTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._OcspParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.ocspParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._UriLabel = new System.Windows.Forms.Label();
            this._TimeoutSecondsLabel = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this._TimeoutNumericUpDown)).BeginInit();
            this.formTableLayoutPanel.SuspendLayout();
            this._OcspParametersGroupBox.SuspendLayout();
            this.ocspParametersTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // _UriTextBox
            // 
            this.ocspParametersTableLayoutPanel.SetColumnSpan(this._UriTextBox, 2);
            this._UriTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._UriTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._UriTextBox.Location = new System.Drawing.Point(123, 3);
            this._UriTextBox.Name = "_UriTextBox";
            this._UriTextBox.Size = new System.Drawing.Size(192, 20);
            this._UriTextBox.TabIndex = 1;
            this._UriTextBox.TextChanged += new System.EventHandler(this._RepeaterOrResponderUriTextBox_TextChanged);
            // 
            // _GenerateNonceCheckBox
            // 
            this.ocspParametersTableLayoutPanel.SetColumnSpan(this._GenerateNonceCheckBox, 3);
            this._GenerateNonceCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._GenerateNonceCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._GenerateNonceCheckBox.Location = new System.Drawing.Point(3, 80);
            this._GenerateNonceCheckBox.Name = "_GenerateNonceCheckBox";
            this._GenerateNonceCheckBox.Size = new System.Drawing.Size(312, 19);
            this._GenerateNonceCheckBox.TabIndex = 6;
            this._GenerateNonceCheckBox.Text = "Generate nonce";
            // 
            // _OKButton
            // 
            this._OKButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this._OKButton.Dock = System.Windows.Forms.DockStyle.Right;
            this._OKButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._OKButton.Location = new System.Drawing.Point(89, 165);
            this._OKButton.Name = "_OKButton";
            this._OKButton.Size = new System.Drawing.Size(100, 23);
            this._OKButton.TabIndex = 1;
            this._OKButton.Text = "OK";
            // 
            // _CancelButton
            // 
            this._CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._CancelButton.Dock = System.Windows.Forms.DockStyle.Left;
            this._CancelButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._CancelButton.Location = new System.Drawing.Point(195, 165);
            this._CancelButton.Name = "_CancelButton";
            this._CancelButton.Size = new System.Drawing.Size(100, 23);
            this._CancelButton.TabIndex = 2;
            this._CancelButton.Text = "Cancel";
            // 
            // _TestButton
            // 
            this.ocspParametersTableLayoutPanel.SetColumnSpan(this._TestButton, 3);
            this._TestButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this._TestButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._TestButton.Location = new System.Drawing.Point(3, 105);
            this._TestButton.Name = "_TestButton";
            this._TestButton.Size = new System.Drawing.Size(312, 19);
            this._TestButton.TabIndex = 7;
            this._TestButton.Text = "Test";
            this._TestButton.Click += new System.EventHandler(this._TestButton_Click);
            // 
            // _ValidateResponseCheckBox
            // 
            this.ocspParametersTableLayoutPanel.SetColumnSpan(this._ValidateResponseCheckBox, 3);
            this._ValidateResponseCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ValidateResponseCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ValidateResponseCheckBox.Location = new System.Drawing.Point(3, 55);
            this._ValidateResponseCheckBox.Name = "_ValidateResponseCheckBox";
            this._ValidateResponseCheckBox.Size = new System.Drawing.Size(312, 19);
            this._ValidateResponseCheckBox.TabIndex = 5;
            this._ValidateResponseCheckBox.Text = "Validate response signature";
            // 
            // _TimeoutLabel
            // 
            this._TimeoutLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._TimeoutLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._TimeoutLabel.Location = new System.Drawing.Point(3, 26);
            this._TimeoutLabel.Name = "_TimeoutLabel";
            this._TimeoutLabel.Size = new System.Drawing.Size(114, 26);
            this._TimeoutLabel.TabIndex = 2;
            this._TimeoutLabel.Text = "Timeout";
            this._TimeoutLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _TimeoutNumericUpDown
            // 
            this._TimeoutNumericUpDown.Font = new System.Drawing.Font("Tahoma", 8F);
            this._TimeoutNumericUpDown.Location = new System.Drawing.Point(123, 29);
            this._TimeoutNumericUpDown.Maximum = new decimal(new int[] { 9999, 0, 0, 0 });
            this._TimeoutNumericUpDown.Name = "_TimeoutNumericUpDown";
            this._TimeoutNumericUpDown.Size = new System.Drawing.Size(60, 20);
            this._TimeoutNumericUpDown.TabIndex = 3;
            // 
            // formTableLayoutPanel
            // 
            this.formTableLayoutPanel.ColumnCount = 2;
            this.formTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.formTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.formTableLayoutPanel.Controls.Add(this._CancelButton, 1, 1);
            this.formTableLayoutPanel.Controls.Add(this._OKButton, 0, 1);
            this.formTableLayoutPanel.Controls.Add(this._OcspParametersGroupBox, 0, 0);
            this.formTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.formTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.formTableLayoutPanel.Name = "formTableLayoutPanel";
            this.formTableLayoutPanel.RowCount = 2;
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.formTableLayoutPanel.Size = new System.Drawing.Size(384, 191);
            this.formTableLayoutPanel.TabIndex = 0;
            // 
            // _OcspParametersGroupBox
            // 
            this.formTableLayoutPanel.SetColumnSpan(this._OcspParametersGroupBox, 2);
            this._OcspParametersGroupBox.Controls.Add(this.ocspParametersTableLayoutPanel);
            this._OcspParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._OcspParametersGroupBox.Location = new System.Drawing.Point(3, 3);
            this._OcspParametersGroupBox.Name = "_OcspParametersGroupBox";
            this._OcspParametersGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
            this._OcspParametersGroupBox.Size = new System.Drawing.Size(378, 156);
            this._OcspParametersGroupBox.TabIndex = 0;
            this._OcspParametersGroupBox.TabStop = false;
            this._OcspParametersGroupBox.Text = "OCSP parameters";
            // 
            // ocspParametersTableLayoutPanel
            // 
            this.ocspParametersTableLayoutPanel.ColumnCount = 3;
            this.ocspParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
            this.ocspParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.ocspParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.ocspParametersTableLayoutPanel.Controls.Add(this._UriTextBox, 1, 0);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._TimeoutNumericUpDown, 1, 1);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._TimeoutLabel, 0, 1);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._UriLabel, 0, 0);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._GenerateNonceCheckBox, 0, 3);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._ValidateResponseCheckBox, 0, 2);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._TestButton, 0, 4);
            this.ocspParametersTableLayoutPanel.Controls.Add(this._TimeoutSecondsLabel, 2, 1);
            this.ocspParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ocspParametersTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
            this.ocspParametersTableLayoutPanel.Name = "ocspParametersTableLayoutPanel";
            this.ocspParametersTableLayoutPanel.RowCount = 6;
            this.ocspParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.ocspParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.ocspParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.ocspParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.ocspParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.ocspParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.ocspParametersTableLayoutPanel.Size = new System.Drawing.Size(318, 128);
            this.ocspParametersTableLayoutPanel.TabIndex = 0;
            // 
            // _UriLabel
            // 
            this._UriLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._UriLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._UriLabel.Location = new System.Drawing.Point(3, 0);
            this._UriLabel.Name = "_UriLabel";
            this._UriLabel.Size = new System.Drawing.Size(114, 26);
            this._UriLabel.TabIndex = 0;
            this._UriLabel.Text = "URI";
            this._UriLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _TimeoutSecondsLabel
            // 
            this._TimeoutSecondsLabel.AutoSize = true;
            this._TimeoutSecondsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._TimeoutSecondsLabel.Location = new System.Drawing.Point(189, 26);
            this._TimeoutSecondsLabel.Name = "_TimeoutSecondsLabel";
            this._TimeoutSecondsLabel.Size = new System.Drawing.Size(126, 26);
            this._TimeoutSecondsLabel.TabIndex = 4;
            this._TimeoutSecondsLabel.Text = "seconds";
            this._TimeoutSecondsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // OcspAddOrModifyDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(384, 191);
            this.ControlBox = false;
            this.Controls.Add(this.formTableLayoutPanel);
            this.helpProvider.SetHelpKeyword(this, "Add-or-Modify-OCSP-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.Name = "OcspAddOrModifyDialog";
            this.helpProvider.SetShowHelp(this, true);
            this.Text = "Add or Modify OCSP";
            ((System.ComponentModel.ISupportInitialize)(this._TimeoutNumericUpDown)).EndInit();
            this.formTableLayoutPanel.ResumeLayout(false);
            this._OcspParametersGroupBox.ResumeLayout(false);
            this.ocspParametersTableLayoutPanel.ResumeLayout(false);
            this.ocspParametersTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
