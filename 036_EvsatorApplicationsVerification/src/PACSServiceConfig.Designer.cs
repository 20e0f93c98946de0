namespace Evsator.Applications.Verification
{
    partial class PACSServiceConfig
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
            this.pacsServiceParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.pacsServiceParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.labelServerAddress = new System.Windows.Forms.Label();
            this.buttonTestConnection = new System.Windows.Forms.Button();
            this.textBoxServerIp = new System.Windows.Forms.TextBox();
            this.textBoxServerPort = new System.Windows.Forms.TextBox();
            this.labelServerPortNumber = new System.Windows.Forms.Label();
            this.labelKeyPassword = new System.Windows.Forms.Label();
            this.buttonGenerate = new System.Windows.Forms.Button();
            this.checkBoxTls = new System.Windows.Forms.CheckBox();
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.labelTlsKey = new System.Windows.Forms.Label();
            this.textBoxKeyPassword = new System.Windows.Forms.TextBox();
            this.textBoxTlsKey = new System.Windows.Forms.TextBox();
            this.pacsServiceTlsOptionsGroupBox = new System.Windows.Forms.GroupBox();
            this.pacsServiceSslOptionsTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.pacsServiceParametersGroupBox.SuspendLayout();
            this.pacsServiceParametersTableLayoutPanel.SuspendLayout();
            this.pacsServiceTlsOptionsGroupBox.SuspendLayout();
            this.pacsServiceSslOptionsTableLayoutPanel.SuspendLayout();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // pacsServiceParametersGroupBox
            // 
            this.pacsServiceParametersGroupBox.AutoSize = true;
            this.pacsServiceParametersGroupBox.Controls.Add(this.pacsServiceParametersTableLayoutPanel);
            this.pacsServiceParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsServiceParametersGroupBox.Location = new System.Drawing.Point(3, 3);
            this.pacsServiceParametersGroupBox.MinimumSize = new System.Drawing.Size(0, 69);
            this.pacsServiceParametersGroupBox.Name = "pacsServiceParametersGroupBox";
            this.pacsServiceParametersGroupBox.Size = new System.Drawing.Size(514, 75);
            this.pacsServiceParametersGroupBox.TabIndex = 0;
            this.pacsServiceParametersGroupBox.TabStop = false;
            this.pacsServiceParametersGroupBox.Text = "PACS Service parameters";
            // 
            // pacsServiceParametersTableLayoutPanel
            // 
            this.pacsServiceParametersTableLayoutPanel.AutoSize = true;
            this.pacsServiceParametersTableLayoutPanel.ColumnCount = 3;
            this.pacsServiceParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.pacsServiceParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pacsServiceParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pacsServiceParametersTableLayoutPanel.Controls.Add(this.labelServerAddress, 0, 0);
            this.pacsServiceParametersTableLayoutPanel.Controls.Add(this.buttonTestConnection, 2, 1);
            this.pacsServiceParametersTableLayoutPanel.Controls.Add(this.textBoxServerIp, 1, 0);
            this.pacsServiceParametersTableLayoutPanel.Controls.Add(this.textBoxServerPort, 1, 1);
            this.pacsServiceParametersTableLayoutPanel.Controls.Add(this.labelServerPortNumber, 0, 1);
            this.pacsServiceParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsServiceParametersTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.pacsServiceParametersTableLayoutPanel.Name = "pacsServiceParametersTableLayoutPanel";
            this.pacsServiceParametersTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.pacsServiceParametersTableLayoutPanel.RowCount = 2;
            this.pacsServiceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsServiceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsServiceParametersTableLayoutPanel.Size = new System.Drawing.Size(508, 56);
            this.pacsServiceParametersTableLayoutPanel.TabIndex = 5;
            // 
            // labelServerAddress
            // 
            this.labelServerAddress.AutoSize = true;
            this.labelServerAddress.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelServerAddress.Location = new System.Drawing.Point(30, 3);
            this.labelServerAddress.Margin = new System.Windows.Forms.Padding(0);
            this.labelServerAddress.Name = "labelServerAddress";
            this.labelServerAddress.Size = new System.Drawing.Size(140, 24);
            this.labelServerAddress.TabIndex = 0;
            this.labelServerAddress.Text = "Server address";
            this.labelServerAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // buttonTestConnection
            // 
            this.buttonTestConnection.Dock = System.Windows.Forms.DockStyle.Right;
            this.buttonTestConnection.Location = new System.Drawing.Point(375, 30);
            this.buttonTestConnection.Name = "buttonTestConnection";
            this.buttonTestConnection.Size = new System.Drawing.Size(100, 20);
            this.buttonTestConnection.TabIndex = 2;
            this.buttonTestConnection.Text = "Test Connection";
            this.buttonTestConnection.UseVisualStyleBackColor = true;
            this.buttonTestConnection.Click += new System.EventHandler(this.buttonTestConnection_Click);
            // 
            // textBoxServerIp
            // 
            this.pacsServiceParametersTableLayoutPanel.SetColumnSpan(this.textBoxServerIp, 2);
            this.textBoxServerIp.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBoxServerIp.Location = new System.Drawing.Point(173, 5);
            this.textBoxServerIp.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.textBoxServerIp.Name = "textBoxServerIp";
            this.textBoxServerIp.Size = new System.Drawing.Size(302, 20);
            this.textBoxServerIp.TabIndex = 1;
            this.textBoxServerIp.TextChanged += new System.EventHandler(this.OnServerDataChanged);
            // 
            // textBoxServerPort
            // 
            this.textBoxServerPort.Dock = System.Windows.Forms.DockStyle.Left;
            this.textBoxServerPort.Location = new System.Drawing.Point(173, 29);
            this.textBoxServerPort.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.textBoxServerPort.MaxLength = 5;
            this.textBoxServerPort.Name = "textBoxServerPort";
            this.textBoxServerPort.Size = new System.Drawing.Size(60, 20);
            this.textBoxServerPort.TabIndex = 4;
            this.textBoxServerPort.TextChanged += new System.EventHandler(this.OnServerDataChanged);
            // 
            // labelServerPortNumber
            // 
            this.labelServerPortNumber.AutoSize = true;
            this.labelServerPortNumber.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelServerPortNumber.Location = new System.Drawing.Point(30, 27);
            this.labelServerPortNumber.Margin = new System.Windows.Forms.Padding(0);
            this.labelServerPortNumber.Name = "labelServerPortNumber";
            this.labelServerPortNumber.Size = new System.Drawing.Size(140, 26);
            this.labelServerPortNumber.TabIndex = 3;
            this.labelServerPortNumber.Text = "Server port number";
            this.labelServerPortNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelKeyPassword
            // 
            this.labelKeyPassword.AutoSize = true;
            this.labelKeyPassword.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelKeyPassword.Location = new System.Drawing.Point(30, 58);
            this.labelKeyPassword.Margin = new System.Windows.Forms.Padding(0);
            this.labelKeyPassword.Name = "labelKeyPassword";
            this.labelKeyPassword.Size = new System.Drawing.Size(140, 32);
            this.labelKeyPassword.TabIndex = 5;
            this.labelKeyPassword.Text = "TLS key password";
            this.labelKeyPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // buttonGenerate
            // 
            this.buttonGenerate.Location = new System.Drawing.Point(375, 61);
            this.buttonGenerate.Name = "buttonGenerate";
            this.buttonGenerate.Size = new System.Drawing.Size(100, 20);
            this.buttonGenerate.TabIndex = 4;
            this.buttonGenerate.Text = "Generate...";
            this.buttonGenerate.UseVisualStyleBackColor = true;
            this.buttonGenerate.Click += new System.EventHandler(this.buttonGenerate_Click);
            // 
            // checkBoxTls
            // 
            this.checkBoxTls.AutoSize = true;
            this.pacsServiceSslOptionsTableLayoutPanel.SetColumnSpan(this.checkBoxTls, 3);
            this.checkBoxTls.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkBoxTls.Location = new System.Drawing.Point(33, 6);
            this.checkBoxTls.MinimumSize = new System.Drawing.Size(0, 23);
            this.checkBoxTls.Name = "checkBoxTls";
            this.checkBoxTls.Size = new System.Drawing.Size(442, 23);
            this.checkBoxTls.TabIndex = 0;
            this.checkBoxTls.Text = "Encrypt communication using TLS";
            this.checkBoxTls.UseVisualStyleBackColor = true;
            this.checkBoxTls.CheckedChanged += new System.EventHandler(this.checkBoxSsl_CheckedChanged);
            // 
            // buttonBrowse
            // 
            this.buttonBrowse.Dock = System.Windows.Forms.DockStyle.Fill;
            this.buttonBrowse.Location = new System.Drawing.Point(375, 35);
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Size = new System.Drawing.Size(100, 20);
            this.buttonBrowse.TabIndex = 3;
            this.buttonBrowse.Text = "Browse...";
            this.buttonBrowse.UseVisualStyleBackColor = true;
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // labelTlsKey
            // 
            this.labelTlsKey.AutoSize = true;
            this.labelTlsKey.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelTlsKey.Location = new System.Drawing.Point(30, 32);
            this.labelTlsKey.Margin = new System.Windows.Forms.Padding(0);
            this.labelTlsKey.Name = "labelTlsKey";
            this.labelTlsKey.Size = new System.Drawing.Size(140, 26);
            this.labelTlsKey.TabIndex = 1;
            this.labelTlsKey.Text = "TLS key";
            this.labelTlsKey.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // textBoxKeyPassword
            // 
            this.textBoxKeyPassword.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBoxKeyPassword.Location = new System.Drawing.Point(173, 61);
            this.textBoxKeyPassword.Name = "textBoxKeyPassword";
            this.textBoxKeyPassword.Size = new System.Drawing.Size(196, 20);
            this.textBoxKeyPassword.TabIndex = 6;
            this.textBoxKeyPassword.UseSystemPasswordChar = true;
            // 
            // textBoxTlsKey
            // 
            this.textBoxTlsKey.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBoxTlsKey.Location = new System.Drawing.Point(173, 35);
            this.textBoxTlsKey.Name = "textBoxTlsKey";
            this.textBoxTlsKey.Size = new System.Drawing.Size(196, 20);
            this.textBoxTlsKey.TabIndex = 2;
            // 
            // pacsServiceTlsOptionsGroupBox
            // 
            this.pacsServiceTlsOptionsGroupBox.AutoSize = true;
            this.pacsServiceTlsOptionsGroupBox.Controls.Add(this.pacsServiceSslOptionsTableLayoutPanel);
            this.pacsServiceTlsOptionsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsServiceTlsOptionsGroupBox.Location = new System.Drawing.Point(3, 84);
            this.pacsServiceTlsOptionsGroupBox.Name = "pacsServiceTlsOptionsGroupBox";
            this.pacsServiceTlsOptionsGroupBox.Size = new System.Drawing.Size(514, 112);
            this.pacsServiceTlsOptionsGroupBox.TabIndex = 1;
            this.pacsServiceTlsOptionsGroupBox.TabStop = false;
            this.pacsServiceTlsOptionsGroupBox.Text = "PACS Service TLS parameters";
            // 
            // pacsServiceSslOptionsTableLayoutPanel
            // 
            this.pacsServiceSslOptionsTableLayoutPanel.AutoSize = true;
            this.pacsServiceSslOptionsTableLayoutPanel.ColumnCount = 3;
            this.pacsServiceSslOptionsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.pacsServiceSslOptionsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pacsServiceSslOptionsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.checkBoxTls, 0, 0);
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.buttonGenerate, 2, 2);
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.textBoxKeyPassword, 1, 2);
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.buttonBrowse, 2, 1);
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.labelKeyPassword, 0, 2);
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.labelTlsKey, 0, 1);
            this.pacsServiceSslOptionsTableLayoutPanel.Controls.Add(this.textBoxTlsKey, 1, 1);
            this.pacsServiceSslOptionsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsServiceSslOptionsTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.pacsServiceSslOptionsTableLayoutPanel.MinimumSize = new System.Drawing.Size(0, 93);
            this.pacsServiceSslOptionsTableLayoutPanel.Name = "pacsServiceSslOptionsTableLayoutPanel";
            this.pacsServiceSslOptionsTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.pacsServiceSslOptionsTableLayoutPanel.RowCount = 3;
            this.pacsServiceSslOptionsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsServiceSslOptionsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsServiceSslOptionsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsServiceSslOptionsTableLayoutPanel.Size = new System.Drawing.Size(508, 93);
            this.pacsServiceSslOptionsTableLayoutPanel.TabIndex = 7;
            // 
            // tableLayoutPanel
            // 
            this.tableLayoutPanel.AutoSize = true;
            this.tableLayoutPanel.ColumnCount = 1;
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel.Controls.Add(this.pacsServiceParametersGroupBox, 0, 0);
            this.tableLayoutPanel.Controls.Add(this.pacsServiceTlsOptionsGroupBox, 0, 1);
            this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 2;
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel.Size = new System.Drawing.Size(520, 199);
            this.tableLayoutPanel.TabIndex = 0;
            // 
            // PACSServiceConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.Controls.Add(this.tableLayoutPanel);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "PACSServiceConfig";
            this.Size = new System.Drawing.Size(520, 199);
            this.pacsServiceParametersGroupBox.ResumeLayout(false);
            this.pacsServiceParametersGroupBox.PerformLayout();
            this.pacsServiceParametersTableLayoutPanel.ResumeLayout(false);
            this.pacsServiceParametersTableLayoutPanel.PerformLayout();
            this.pacsServiceTlsOptionsGroupBox.ResumeLayout(false);
            this.pacsServiceTlsOptionsGroupBox.PerformLayout();
            this.pacsServiceSslOptionsTableLayoutPanel.ResumeLayout(false);
            this.pacsServiceSslOptionsTableLayoutPanel.PerformLayout();
            this.tableLayoutPanel.ResumeLayout(false);
            this.tableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.GroupBox pacsServiceParametersGroupBox;
        private System.Windows.Forms.TextBox textBoxServerIp;
        private System.Windows.Forms.Button buttonTestConnection;
        private System.Windows.Forms.Label labelServerAddress;
        private System.Windows.Forms.Label labelServerPortNumber;
        private System.Windows.Forms.TextBox textBoxServerPort;
        private System.Windows.Forms.CheckBox checkBoxTls;
        private System.Windows.Forms.TextBox textBoxKeyPassword;
        private System.Windows.Forms.TextBox textBoxTlsKey;
        private System.Windows.Forms.Label labelKeyPassword;
        private System.Windows.Forms.Label labelTlsKey;
        private System.Windows.Forms.Button buttonGenerate;
        private System.Windows.Forms.Button buttonBrowse;
        private System.Windows.Forms.GroupBox pacsServiceTlsOptionsGroupBox;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel pacsServiceSslOptionsTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel pacsServiceParametersTableLayoutPanel;
    }
}
