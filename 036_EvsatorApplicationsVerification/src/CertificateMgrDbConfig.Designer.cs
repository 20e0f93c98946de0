namespace Evsator.Applications.Verification
{
    partial class CertificateMgrDbConfig
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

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

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.groupBoxCredentialDatabaseConnection = new System.Windows.Forms.GroupBox();
            this.mainTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.textBoxReportsConnectionString = new System.Windows.Forms.TextBox();
            this.labelReportsConnectionString = new System.Windows.Forms.Label();
            this.comboBoxProviders = new System.Windows.Forms.ComboBox();
            this.checkBoxAutoAddClients = new System.Windows.Forms.CheckBox();
            this.textBoxConnectionString = new System.Windows.Forms.TextBox();
            this.checkBoxEncryptDb = new System.Windows.Forms.CheckBox();
            this.checkBoxStoreBiometrics = new System.Windows.Forms.CheckBox();
            this.labelProvider = new System.Windows.Forms.Label();
            this.labelConnectionString = new System.Windows.Forms.Label();
            this.buttonTest = new System.Windows.Forms.Button();
            this.buttonMigrate = new System.Windows.Forms.Button();
            this.backgroundWorker = new System.ComponentModel.BackgroundWorker();
            this.groupBoxCredentialDatabaseConnection.SuspendLayout();
            this.mainTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxCredentialDatabaseConnection
            // 
            this.groupBoxCredentialDatabaseConnection.AutoSize = true;
            this.groupBoxCredentialDatabaseConnection.Controls.Add(this.mainTableLayoutPanel);
            this.groupBoxCredentialDatabaseConnection.Dock = System.Windows.Forms.DockStyle.Fill;
            this.groupBoxCredentialDatabaseConnection.Location = new System.Drawing.Point(0, 0);
            this.groupBoxCredentialDatabaseConnection.Margin = new System.Windows.Forms.Padding(0);
            this.groupBoxCredentialDatabaseConnection.Name = "groupBoxCredentialDatabaseConnection";
            this.groupBoxCredentialDatabaseConnection.Size = new System.Drawing.Size(500, 186);
            this.groupBoxCredentialDatabaseConnection.TabIndex = 0;
            this.groupBoxCredentialDatabaseConnection.TabStop = false;
            this.groupBoxCredentialDatabaseConnection.Text = "Credential database parameters";
            // 
            // mainTableLayoutPanel
            // 
            this.mainTableLayoutPanel.AutoSize = true;
            this.mainTableLayoutPanel.ColumnCount = 3;
            this.mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.mainTableLayoutPanel.Controls.Add(this.textBoxReportsConnectionString, 0, 2);
            this.mainTableLayoutPanel.Controls.Add(this.labelReportsConnectionString, 0, 2);
            this.mainTableLayoutPanel.Controls.Add(this.comboBoxProviders, 1, 0);
            this.mainTableLayoutPanel.Controls.Add(this.checkBoxAutoAddClients, 0, 5);
            this.mainTableLayoutPanel.Controls.Add(this.textBoxConnectionString, 1, 1);
            this.mainTableLayoutPanel.Controls.Add(this.checkBoxEncryptDb, 0, 4);
            this.mainTableLayoutPanel.Controls.Add(this.checkBoxStoreBiometrics, 0, 3);
            this.mainTableLayoutPanel.Controls.Add(this.labelProvider, 0, 0);
            this.mainTableLayoutPanel.Controls.Add(this.labelConnectionString, 0, 1);
            this.mainTableLayoutPanel.Controls.Add(this.buttonTest, 2, 3);
            this.mainTableLayoutPanel.Controls.Add(this.buttonMigrate, 2, 4);
            this.mainTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mainTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.mainTableLayoutPanel.Name = "mainTableLayoutPanel";
            this.mainTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.mainTableLayoutPanel.RowCount = 7;
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.mainTableLayoutPanel.Size = new System.Drawing.Size(494, 167);
            this.mainTableLayoutPanel.TabIndex = 9;
            // 
            // textBoxReportsConnectionString
            // 
            this.mainTableLayoutPanel.SetColumnSpan(this.textBoxReportsConnectionString, 2);
            this.textBoxReportsConnectionString.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBoxReportsConnectionString.Location = new System.Drawing.Point(173, 59);
            this.textBoxReportsConnectionString.Name = "textBoxReportsConnectionString";
            this.textBoxReportsConnectionString.Size = new System.Drawing.Size(288, 20);
            this.textBoxReportsConnectionString.TabIndex = 10;
            // 
            // labelReportsConnectionString
            // 
            this.labelReportsConnectionString.AutoSize = true;
            this.labelReportsConnectionString.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelReportsConnectionString.Location = new System.Drawing.Point(30, 56);
            this.labelReportsConnectionString.Margin = new System.Windows.Forms.Padding(0);
            this.labelReportsConnectionString.Name = "labelReportsConnectionString";
            this.labelReportsConnectionString.Size = new System.Drawing.Size(140, 26);
            this.labelReportsConnectionString.TabIndex = 9;
            this.labelReportsConnectionString.Text = "Reports connection string";
            this.labelReportsConnectionString.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // comboBoxProviders
            // 
            this.mainTableLayoutPanel.SetColumnSpan(this.comboBoxProviders, 2);
            this.comboBoxProviders.Dock = System.Windows.Forms.DockStyle.Fill;
            this.comboBoxProviders.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxProviders.FormattingEnabled = true;
            this.comboBoxProviders.Location = new System.Drawing.Point(173, 6);
            this.comboBoxProviders.Name = "comboBoxProviders";
            this.comboBoxProviders.Size = new System.Drawing.Size(288, 21);
            this.comboBoxProviders.TabIndex = 1;
            // 
            // checkBoxAutoAddClients
            // 
            this.checkBoxAutoAddClients.AutoSize = true;
            this.mainTableLayoutPanel.SetColumnSpan(this.checkBoxAutoAddClients, 3);
            this.checkBoxAutoAddClients.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkBoxAutoAddClients.Location = new System.Drawing.Point(33, 138);
            this.checkBoxAutoAddClients.MinimumSize = new System.Drawing.Size(0, 23);
            this.checkBoxAutoAddClients.Name = "checkBoxAutoAddClients";
            this.checkBoxAutoAddClients.Size = new System.Drawing.Size(428, 23);
            this.checkBoxAutoAddClients.TabIndex = 8;
            this.checkBoxAutoAddClients.Text = "Automatically add clients";
            this.checkBoxAutoAddClients.UseVisualStyleBackColor = true;
            // 
            // textBoxConnectionString
            // 
            this.mainTableLayoutPanel.SetColumnSpan(this.textBoxConnectionString, 2);
            this.textBoxConnectionString.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBoxConnectionString.Location = new System.Drawing.Point(173, 33);
            this.textBoxConnectionString.Name = "textBoxConnectionString";
            this.textBoxConnectionString.Size = new System.Drawing.Size(288, 20);
            this.textBoxConnectionString.TabIndex = 3;
            // 
            // checkBoxEncryptDb
            // 
            this.checkBoxEncryptDb.AutoSize = true;
            this.mainTableLayoutPanel.SetColumnSpan(this.checkBoxEncryptDb, 2);
            this.checkBoxEncryptDb.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkBoxEncryptDb.Location = new System.Drawing.Point(33, 111);
            this.checkBoxEncryptDb.Name = "checkBoxEncryptDb";
            this.checkBoxEncryptDb.Size = new System.Drawing.Size(322, 21);
            this.checkBoxEncryptDb.TabIndex = 2;
            this.checkBoxEncryptDb.Text = "Encrypt database";
            this.checkBoxEncryptDb.UseVisualStyleBackColor = true;
            // 
            // checkBoxStoreBiometrics
            // 
            this.checkBoxStoreBiometrics.AutoSize = true;
            this.mainTableLayoutPanel.SetColumnSpan(this.checkBoxStoreBiometrics, 2);
            this.checkBoxStoreBiometrics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkBoxStoreBiometrics.Location = new System.Drawing.Point(33, 85);
            this.checkBoxStoreBiometrics.Name = "checkBoxStoreBiometrics";
            this.checkBoxStoreBiometrics.Size = new System.Drawing.Size(322, 20);
            this.checkBoxStoreBiometrics.TabIndex = 4;
            this.checkBoxStoreBiometrics.Text = "Store biometrics";
            this.checkBoxStoreBiometrics.UseVisualStyleBackColor = true;
            // 
            // labelProvider
            // 
            this.labelProvider.AutoSize = true;
            this.labelProvider.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelProvider.Location = new System.Drawing.Point(30, 3);
            this.labelProvider.Margin = new System.Windows.Forms.Padding(0);
            this.labelProvider.Name = "labelProvider";
            this.labelProvider.Size = new System.Drawing.Size(140, 27);
            this.labelProvider.TabIndex = 0;
            this.labelProvider.Text = "Provider";
            this.labelProvider.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelConnectionString
            // 
            this.labelConnectionString.AutoSize = true;
            this.labelConnectionString.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelConnectionString.Location = new System.Drawing.Point(30, 30);
            this.labelConnectionString.Margin = new System.Windows.Forms.Padding(0);
            this.labelConnectionString.Name = "labelConnectionString";
            this.labelConnectionString.Size = new System.Drawing.Size(140, 26);
            this.labelConnectionString.TabIndex = 3;
            this.labelConnectionString.Text = "Connection string";
            this.labelConnectionString.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // buttonTest
            // 
            this.buttonTest.Dock = System.Windows.Forms.DockStyle.Fill;
            this.buttonTest.Location = new System.Drawing.Point(361, 85);
            this.buttonTest.Name = "buttonTest";
            this.buttonTest.Size = new System.Drawing.Size(100, 20);
            this.buttonTest.TabIndex = 6;
            this.buttonTest.Text = "Test";
            this.buttonTest.UseVisualStyleBackColor = true;
            this.buttonTest.Click += new System.EventHandler(this.buttonTest_Click);
            // 
            // buttonMigrate
            // 
            this.buttonMigrate.Dock = System.Windows.Forms.DockStyle.Fill;
            this.buttonMigrate.Location = new System.Drawing.Point(361, 111);
            this.buttonMigrate.Name = "buttonMigrate";
            this.buttonMigrate.Size = new System.Drawing.Size(100, 21);
            this.buttonMigrate.TabIndex = 7;
            this.buttonMigrate.Text = "Migrate...";
            this.buttonMigrate.UseVisualStyleBackColor = true;
            this.buttonMigrate.Click += new System.EventHandler(this.buttonMigrate_Click);
            // 
            // backgroundWorker
            // 
            this.backgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker_DoWork);
            this.backgroundWorker.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker_RunWorkerCompleted);
            // 
            // CertificateMgrDbConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.Controls.Add(this.groupBoxCredentialDatabaseConnection);
            this.Name = "CertificateMgrDbConfig";
            this.Size = new System.Drawing.Size(500, 186);
            this.Load += new System.EventHandler(this.CertificateMgrDbConfig_Load);
            this.groupBoxCredentialDatabaseConnection.ResumeLayout(false);
            this.groupBoxCredentialDatabaseConnection.PerformLayout();
            this.mainTableLayoutPanel.ResumeLayout(false);
            this.mainTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.GroupBox groupBoxCredentialDatabaseConnection;
        private System.Windows.Forms.TextBox textBoxConnectionString;
        private System.Windows.Forms.Label labelConnectionString;
        private System.Windows.Forms.Label labelProvider;
        private System.Windows.Forms.Button buttonTest;
        private System.Windows.Forms.ComboBox comboBoxProviders;
        private System.Windows.Forms.Button buttonMigrate;
        private System.Windows.Forms.CheckBox checkBoxEncryptDb;
        private System.Windows.Forms.CheckBox checkBoxStoreBiometrics;
        private System.Windows.Forms.CheckBox checkBoxAutoAddClients;
        private System.Windows.Forms.TableLayoutPanel mainTableLayoutPanel;
        private System.ComponentModel.BackgroundWorker backgroundWorker;
        private System.Windows.Forms.Label labelReportsConnectionString;
        private System.Windows.Forms.TextBox textBoxReportsConnectionString;
    }
}
