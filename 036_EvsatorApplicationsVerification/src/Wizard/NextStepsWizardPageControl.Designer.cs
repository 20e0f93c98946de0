namespace Evsator.Applications.Verification.Wizard {
    partial class NextStepsWizardPageControl {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NextStepsWizardPageControl));
            this.nextStepsTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.createNewUsersPictureBox = new System.Windows.Forms.PictureBox();
            this.configurePamCommunicationPictureBox = new System.Windows.Forms.PictureBox();
            this.configureIdPublisherPictureBox = new System.Windows.Forms.PictureBox();
            this.configureCredentialValidationPictureBox = new System.Windows.Forms.PictureBox();
            this.configureCredentialDatabasePictureBox = new System.Windows.Forms.PictureBox();
            this.configureClientProfilePictureBox = new System.Windows.Forms.PictureBox();
            this.createNewUsersLabel = new System.Windows.Forms.Label();
            this.configurePamCommunicationLabel = new System.Windows.Forms.Label();
            this.configureIdPublisherLabel = new System.Windows.Forms.Label();
            this.configureCredentialValidationLabel = new System.Windows.Forms.Label();
            this.configureCredentialDatabaseLabel = new System.Windows.Forms.Label();
            this.configureClientProfileLabel = new System.Windows.Forms.Label();
            this.configurePacsConnectorsLabel = new System.Windows.Forms.Label();
            this.configurePacsConnectorsPictureBox = new System.Windows.Forms.PictureBox();
            this.nextStepsBlurbLabel = new System.Windows.Forms.Label();
            this.configureFingerprintSensorPictureBox = new System.Windows.Forms.PictureBox();
            this.configureFingerprintSensorLabel = new System.Windows.Forms.Label();
            this.nextStepsTableLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.createNewUsersPictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configurePamCommunicationPictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureIdPublisherPictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureCredentialValidationPictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureCredentialDatabasePictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureClientProfilePictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configurePacsConnectorsPictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureFingerprintSensorPictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // nextStepsTableLayoutPanel
            // 
            this.nextStepsTableLayoutPanel.ColumnCount = 2;
            this.nextStepsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureFingerprintSensorPictureBox, 0, 1);
            this.nextStepsTableLayoutPanel.Controls.Add(this.createNewUsersPictureBox, 0, 8);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configurePamCommunicationPictureBox, 0, 5);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureIdPublisherPictureBox, 0, 7);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureCredentialValidationPictureBox, 0, 4);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureCredentialDatabasePictureBox, 0, 2);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureClientProfilePictureBox, 0, 6);
            this.nextStepsTableLayoutPanel.Controls.Add(this.createNewUsersLabel, 1, 8);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configurePamCommunicationLabel, 1, 5);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureIdPublisherLabel, 1, 7);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureCredentialValidationLabel, 1, 4);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureCredentialDatabaseLabel, 1, 2);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureClientProfileLabel, 1, 6);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configurePacsConnectorsLabel, 1, 3);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configurePacsConnectorsPictureBox, 0, 3);
            this.nextStepsTableLayoutPanel.Controls.Add(this.nextStepsBlurbLabel, 0, 0);
            this.nextStepsTableLayoutPanel.Controls.Add(this.configureFingerprintSensorLabel, 1, 1);
            this.nextStepsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.nextStepsTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.nextStepsTableLayoutPanel.Name = "nextStepsTableLayoutPanel";
            this.nextStepsTableLayoutPanel.RowCount = 10;
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
            this.nextStepsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.nextStepsTableLayoutPanel.Size = new System.Drawing.Size(400, 480);
            this.nextStepsTableLayoutPanel.TabIndex = 0;
            // 
            // createNewUsersPictureBox
            // 
            this.createNewUsersPictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.createNewUsersPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("createNewUsersPictureBox.Image")));
            this.createNewUsersPictureBox.Location = new System.Drawing.Point(3, 262);
            this.createNewUsersPictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.createNewUsersPictureBox.Name = "createNewUsersPictureBox";
            this.createNewUsersPictureBox.Size = new System.Drawing.Size(20, 20);
            this.createNewUsersPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.createNewUsersPictureBox.TabIndex = 26;
            this.createNewUsersPictureBox.TabStop = false;
            // 
            // configurePamCommunicationPictureBox
            // 
            this.configurePamCommunicationPictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configurePamCommunicationPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configurePamCommunicationPictureBox.Image")));
            this.configurePamCommunicationPictureBox.Location = new System.Drawing.Point(3, 165);
            this.configurePamCommunicationPictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configurePamCommunicationPictureBox.Name = "configurePamCommunicationPictureBox";
            this.configurePamCommunicationPictureBox.Size = new System.Drawing.Size(20, 20);
            this.configurePamCommunicationPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configurePamCommunicationPictureBox.TabIndex = 25;
            this.configurePamCommunicationPictureBox.TabStop = false;
            // 
            // configureIdPublisherPictureBox
            // 
            this.configureIdPublisherPictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configureIdPublisherPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configureIdPublisherPictureBox.Image")));
            this.configureIdPublisherPictureBox.Location = new System.Drawing.Point(3, 236);
            this.configureIdPublisherPictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configureIdPublisherPictureBox.Name = "configureIdPublisherPictureBox";
            this.configureIdPublisherPictureBox.Size = new System.Drawing.Size(20, 20);
            this.configureIdPublisherPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configureIdPublisherPictureBox.TabIndex = 22;
            this.configureIdPublisherPictureBox.TabStop = false;
            // 
            // configureCredentialValidationPictureBox
            // 
            this.configureCredentialValidationPictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configureCredentialValidationPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configureCredentialValidationPictureBox.Image")));
            this.configureCredentialValidationPictureBox.Location = new System.Drawing.Point(3, 139);
            this.configureCredentialValidationPictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configureCredentialValidationPictureBox.Name = "configureCredentialValidationPictureBox";
            this.configureCredentialValidationPictureBox.Size = new System.Drawing.Size(20, 20);
            this.configureCredentialValidationPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configureCredentialValidationPictureBox.TabIndex = 21;
            this.configureCredentialValidationPictureBox.TabStop = false;
            // 
            // configureCredentialDatabasePictureBox
            // 
            this.configureCredentialDatabasePictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configureCredentialDatabasePictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configureCredentialDatabasePictureBox.Image")));
            this.configureCredentialDatabasePictureBox.Location = new System.Drawing.Point(3, 68);
            this.configureCredentialDatabasePictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configureCredentialDatabasePictureBox.Name = "configureCredentialDatabasePictureBox";
            this.configureCredentialDatabasePictureBox.Size = new System.Drawing.Size(20, 20);
            this.configureCredentialDatabasePictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configureCredentialDatabasePictureBox.TabIndex = 20;
            this.configureCredentialDatabasePictureBox.TabStop = false;
            // 
            // configureClientProfilePictureBox
            // 
            this.configureClientProfilePictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configureClientProfilePictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configureClientProfilePictureBox.Image")));
            this.configureClientProfilePictureBox.Location = new System.Drawing.Point(3, 191);
            this.configureClientProfilePictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configureClientProfilePictureBox.Name = "configureClientProfilePictureBox";
            this.configureClientProfilePictureBox.Size = new System.Drawing.Size(20, 20);
            this.configureClientProfilePictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configureClientProfilePictureBox.TabIndex = 19;
            this.configureClientProfilePictureBox.TabStop = false;
            // 
            // createNewUsersLabel
            // 
            this.createNewUsersLabel.AutoSize = true;
            this.createNewUsersLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.createNewUsersLabel.Location = new System.Drawing.Point(29, 262);
            this.createNewUsersLabel.Margin = new System.Windows.Forms.Padding(3);
            this.createNewUsersLabel.Name = "createNewUsersLabel";
            this.createNewUsersLabel.Size = new System.Drawing.Size(368, 20);
            this.createNewUsersLabel.TabIndex = 7;
            this.createNewUsersLabel.Text = "Create pivCLASS operators for authorized users.";
            this.createNewUsersLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configurePamCommunicationLabel
            // 
            this.configurePamCommunicationLabel.AutoSize = true;
            this.configurePamCommunicationLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configurePamCommunicationLabel.Location = new System.Drawing.Point(29, 165);
            this.configurePamCommunicationLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configurePamCommunicationLabel.Name = "configurePamCommunicationLabel";
            this.configurePamCommunicationLabel.Size = new System.Drawing.Size(368, 20);
            this.configurePamCommunicationLabel.TabIndex = 6;
            this.configurePamCommunicationLabel.Text = "Configure pivCLASS Embedded Authentication and PAM panels.";
            this.configurePamCommunicationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configureIdPublisherLabel
            // 
            this.configureIdPublisherLabel.AutoSize = true;
            this.configureIdPublisherLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configureIdPublisherLabel.Location = new System.Drawing.Point(29, 236);
            this.configureIdPublisherLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configureIdPublisherLabel.Name = "configureIdPublisherLabel";
            this.configureIdPublisherLabel.Size = new System.Drawing.Size(368, 20);
            this.configureIdPublisherLabel.TabIndex = 5;
            this.configureIdPublisherLabel.Text = "Configure IDPublisher integration for local identity and access services.";
            this.configureIdPublisherLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configureCredentialValidationLabel
            // 
            this.configureCredentialValidationLabel.AutoSize = true;
            this.configureCredentialValidationLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configureCredentialValidationLabel.Location = new System.Drawing.Point(29, 139);
            this.configureCredentialValidationLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configureCredentialValidationLabel.Name = "configureCredentialValidationLabel";
            this.configureCredentialValidationLabel.Size = new System.Drawing.Size(368, 20);
            this.configureCredentialValidationLabel.TabIndex = 4;
            this.configureCredentialValidationLabel.Text = "Configure credential validation, validation options, and schedule.";
            this.configureCredentialValidationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configureCredentialDatabaseLabel
            // 
            this.configureCredentialDatabaseLabel.AutoSize = true;
            this.configureCredentialDatabaseLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configureCredentialDatabaseLabel.Location = new System.Drawing.Point(29, 68);
            this.configureCredentialDatabaseLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configureCredentialDatabaseLabel.Name = "configureCredentialDatabaseLabel";
            this.configureCredentialDatabaseLabel.Size = new System.Drawing.Size(368, 39);
            this.configureCredentialDatabaseLabel.TabIndex = 3;
            this.configureCredentialDatabaseLabel.Text = "Configure credential database settings. The Firebird database is only suitable fo" +
                "r evaluation and demonstration purposes and must not be used in production envir" +
                "onments.";
            this.configureCredentialDatabaseLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configureClientProfileLabel
            // 
            this.configureClientProfileLabel.AutoSize = true;
            this.configureClientProfileLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configureClientProfileLabel.Location = new System.Drawing.Point(29, 191);
            this.configureClientProfileLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configureClientProfileLabel.Name = "configureClientProfileLabel";
            this.configureClientProfileLabel.Size = new System.Drawing.Size(368, 39);
            this.configureClientProfileLabel.TabIndex = 2;
            this.configureClientProfileLabel.Text = "Configure your client profile. Workstations download the configuration informati" +
                "on contained in the client profile when they synchronize with the PACS Service.";
            this.configureClientProfileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configurePacsConnectorsLabel
            // 
            this.configurePacsConnectorsLabel.AutoSize = true;
            this.configurePacsConnectorsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configurePacsConnectorsLabel.Location = new System.Drawing.Point(29, 113);
            this.configurePacsConnectorsLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configurePacsConnectorsLabel.Name = "configurePacsConnectorsLabel";
            this.configurePacsConnectorsLabel.Size = new System.Drawing.Size(368, 20);
            this.configurePacsConnectorsLabel.TabIndex = 1;
            this.configurePacsConnectorsLabel.Text = "Configure PACS connectors to communicate with PACS head ends.";
            this.configurePacsConnectorsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configurePacsConnectorsPictureBox
            // 
            this.configurePacsConnectorsPictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configurePacsConnectorsPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configurePacsConnectorsPictureBox.Image")));
            this.configurePacsConnectorsPictureBox.Location = new System.Drawing.Point(3, 113);
            this.configurePacsConnectorsPictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configurePacsConnectorsPictureBox.Name = "configurePacsConnectorsPictureBox";
            this.configurePacsConnectorsPictureBox.Size = new System.Drawing.Size(20, 20);
            this.configurePacsConnectorsPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configurePacsConnectorsPictureBox.TabIndex = 18;
            this.configurePacsConnectorsPictureBox.TabStop = false;
            // 
            // nextStepsBlurbLabel
            // 
            this.nextStepsBlurbLabel.AutoSize = true;
            this.nextStepsTableLayoutPanel.SetColumnSpan(this.nextStepsBlurbLabel, 2);
            this.nextStepsBlurbLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.nextStepsBlurbLabel.Location = new System.Drawing.Point(3, 0);
            this.nextStepsBlurbLabel.Name = "nextStepsBlurbLabel";
            this.nextStepsBlurbLabel.Size = new System.Drawing.Size(394, 39);
            this.nextStepsBlurbLabel.TabIndex = 0;
            this.nextStepsBlurbLabel.Text = "The following are some additional steps you might perform to further customize y" +
                "our pivCLASS configuration. Please consult the online help and pivCLASS document" +
                "ation for additional information.";
            this.nextStepsBlurbLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // configureFingerprintSensorPictureBox
            // 
            this.configureFingerprintSensorPictureBox.Dock = System.Windows.Forms.DockStyle.Top;
            this.configureFingerprintSensorPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("configureFingerprintSensorPictureBox.Image")));
            this.configureFingerprintSensorPictureBox.Location = new System.Drawing.Point(3, 42);
            this.configureFingerprintSensorPictureBox.MinimumSize = new System.Drawing.Size(20, 20);
            this.configureFingerprintSensorPictureBox.Name = "configureFingerprintSensorPictureBox";
            this.configureFingerprintSensorPictureBox.Size = new System.Drawing.Size(20, 20);
            this.configureFingerprintSensorPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.configureFingerprintSensorPictureBox.TabIndex = 27;
            this.configureFingerprintSensorPictureBox.TabStop = false;
            // 
            // configureFingerprintSensorLabel
            // 
            this.configureFingerprintSensorLabel.AutoSize = true;
            this.configureFingerprintSensorLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configureFingerprintSensorLabel.Location = new System.Drawing.Point(29, 42);
            this.configureFingerprintSensorLabel.Margin = new System.Windows.Forms.Padding(3);
            this.configureFingerprintSensorLabel.Name = "configureFingerprintSensorLabel";
            this.configureFingerprintSensorLabel.Size = new System.Drawing.Size(368, 20);
            this.configureFingerprintSensorLabel.TabIndex = 28;
            this.configureFingerprintSensorLabel.Text = "Configure your fingerprint sensor and fingerprint capture settings.";
            this.configureFingerprintSensorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // NextStepsWizardPageControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.nextStepsTableLayoutPanel);
            this.Name = "NextStepsWizardPageControl";
            this.Size = new System.Drawing.Size(400, 480);
            this.nextStepsTableLayoutPanel.ResumeLayout(false);
            this.nextStepsTableLayoutPanel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.createNewUsersPictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configurePamCommunicationPictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureIdPublisherPictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureCredentialValidationPictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureCredentialDatabasePictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureClientProfilePictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configurePacsConnectorsPictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.configureFingerprintSensorPictureBox)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel nextStepsTableLayoutPanel;
        private System.Windows.Forms.PictureBox createNewUsersPictureBox;
        private System.Windows.Forms.PictureBox configurePamCommunicationPictureBox;
        private System.Windows.Forms.PictureBox configureIdPublisherPictureBox;
        private System.Windows.Forms.PictureBox configureCredentialValidationPictureBox;
        private System.Windows.Forms.PictureBox configureCredentialDatabasePictureBox;
        private System.Windows.Forms.PictureBox configureClientProfilePictureBox;
        private System.Windows.Forms.Label createNewUsersLabel;
        private System.Windows.Forms.Label configurePamCommunicationLabel;
        private System.Windows.Forms.Label configureIdPublisherLabel;
        private System.Windows.Forms.Label configureCredentialValidationLabel;
        private System.Windows.Forms.Label configureCredentialDatabaseLabel;
        private System.Windows.Forms.Label configureClientProfileLabel;
        private System.Windows.Forms.Label configurePacsConnectorsLabel;
        private System.Windows.Forms.PictureBox configurePacsConnectorsPictureBox;
        private System.Windows.Forms.Label nextStepsBlurbLabel;
        private System.Windows.Forms.PictureBox configureFingerprintSensorPictureBox;
        private System.Windows.Forms.Label configureFingerprintSensorLabel;
    }
}
