namespace Evsator.Applications.Verification
{
    partial class ClientConfigurationForm
    {
        private System.ComponentModel.IContainer components = null;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ClientConfigurationForm));
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonOk = new System.Windows.Forms.Button();
            this.tabControlConfig = new System.Windows.Forms.TabControl();
            this.tabPageApplication = new System.Windows.Forms.TabPage();
            this.applicationTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.filesConfig = new Evsator.Applications.Verification.Config_controls.FilesConfig();
            this.clientParametersControl = new Evsator.Applications.Verification.Config_controls.ClientParametersConfig();
            this.fingerprintConfig = new Evsator.Applications.Verification.Config_controls.DeviceConfig();
            this.tabPageOmniCheck = new System.Windows.Forms.TabPage();
            this.omniCheckTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.twicModeConfig = new Evsator.Applications.Verification.Config_controls.TwicModeControl();
            this.cardOptionsConfig1 = new Evsator.Applications.Verification.Config_controls.CardOptionsConfig();
            this.tabPageUsers = new System.Windows.Forms.TabPage();
            this.usersConfig = new Evsator.Applications.Verification.Config_controls.UsersConfig();
            this.tabPageCertificateValidation = new System.Windows.Forms.TabPage();
            this.tabPageTwicCclValidation = new System.Windows.Forms.TabPage();
            this.clientConfigurationTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.buttonApply = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.tabControlConfig.SuspendLayout();
            this.tabPageApplication.SuspendLayout();
            this.applicationTableLayoutPanel.SuspendLayout();
            this.tabPageOmniCheck.SuspendLayout();
            this.omniCheckTableLayoutPanel.SuspendLayout();
            this.tabPageUsers.SuspendLayout();
            this.clientConfigurationTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Dock = System.Windows.Forms.DockStyle.Left;
            this.buttonCancel.Location = new System.Drawing.Point(468, 677);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(100, 23);
            this.buttonCancel.TabIndex = 1;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // buttonOk
            // 
            this.buttonOk.Dock = System.Windows.Forms.DockStyle.Right;
            this.buttonOk.Location = new System.Drawing.Point(362, 677);
            this.buttonOk.Name = "buttonOk";
            this.buttonOk.Size = new System.Drawing.Size(100, 23);
            this.buttonOk.TabIndex = 0;
            this.buttonOk.Text = "OK";
            this.buttonOk.UseVisualStyleBackColor = true;
            this.buttonOk.Click += new System.EventHandler(this.buttonOk_Click);
            // 
            // tabControlConfig
            // 
            this.clientConfigurationTableLayoutPanel.SetColumnSpan(this.tabControlConfig, 3);
            this.tabControlConfig.Controls.Add(this.tabPageApplication);
            this.tabControlConfig.Controls.Add(this.tabPageOmniCheck);
            this.tabControlConfig.Controls.Add(this.tabPageUsers);
            this.tabControlConfig.Controls.Add(this.tabPageCertificateValidation);
            this.tabControlConfig.Controls.Add(this.tabPageTwicCclValidation);
            this.tabControlConfig.Dock = System.Windows.Forms.DockStyle.Fill;
            this.helpProvider.SetHelpNavigator(this.tabControlConfig, System.Windows.Forms.HelpNavigator.Topic);
            this.helpProvider.SetHelpString(this.tabControlConfig, "Form-Client-Profile-TWIC-Tab.html");
            this.tabControlConfig.Location = new System.Drawing.Point(3, 3);
            this.tabControlConfig.Margin = new System.Windows.Forms.Padding(0);
            this.tabControlConfig.Name = "tabControlConfig";
            this.tabControlConfig.SelectedIndex = 0;
            this.helpProvider.SetShowHelp(this.tabControlConfig, true);
            this.tabControlConfig.Size = new System.Drawing.Size(674, 671);
            this.tabControlConfig.TabIndex = 1;
            this.tabControlConfig.SelectedIndexChanged += new System.EventHandler(this.tabControlConfig_SelectedIndexChanged);
            // 
            // tabPageApplication
            // 
            this.tabPageApplication.AutoScroll = true;
            this.tabPageApplication.Controls.Add(this.applicationTableLayoutPanel);
            this.helpProvider.SetHelpKeyword(this.tabPageApplication, "Form-Client-Profile-Application-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageApplication, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageApplication.Location = new System.Drawing.Point(4, 22);
            this.tabPageApplication.Name = "tabPageApplication";
            this.tabPageApplication.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tabPageApplication, true);
            this.tabPageApplication.Size = new System.Drawing.Size(666, 645);
            this.tabPageApplication.TabIndex = 1;
            this.tabPageApplication.Text = "Application";
            this.tabPageApplication.UseVisualStyleBackColor = true;
            // 
            // applicationTableLayoutPanel
            // 
            this.applicationTableLayoutPanel.AutoScroll = true;
            this.applicationTableLayoutPanel.AutoSize = true;
            this.applicationTableLayoutPanel.ColumnCount = 2;
            this.applicationTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.applicationTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.applicationTableLayoutPanel.Controls.Add(this.filesConfig, 1, 1);
            this.applicationTableLayoutPanel.Controls.Add(this.clientParametersControl, 0, 0);
            this.applicationTableLayoutPanel.Controls.Add(this.fingerprintConfig, 0, 1);
            this.applicationTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.applicationTableLayoutPanel.Location = new System.Drawing.Point(3, 3);
            this.applicationTableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.applicationTableLayoutPanel.Name = "applicationTableLayoutPanel";
            this.applicationTableLayoutPanel.RowCount = 3;
            this.applicationTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.applicationTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.applicationTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.applicationTableLayoutPanel.Size = new System.Drawing.Size(660, 639);
            this.applicationTableLayoutPanel.TabIndex = 2;
            // 
            // filesConfig
            // 
            this.filesConfig.AutoSize = true;
            this.filesConfig.Directories = ((System.Collections.Generic.IList<string>)(resources.GetObject("filesConfig.Directories")));
            this.filesConfig.Dock = System.Windows.Forms.DockStyle.Fill;
            this.filesConfig.Location = new System.Drawing.Point(330, 77);
            this.filesConfig.Margin = new System.Windows.Forms.Padding(0);
            this.filesConfig.MinimumSize = new System.Drawing.Size(0, 126);
            this.filesConfig.Name = "filesConfig";
            this.filesConfig.Padding = new System.Windows.Forms.Padding(3);
            this.filesConfig.SendFiles = false;
            this.filesConfig.SendLogs = false;
            this.filesConfig.Size = new System.Drawing.Size(330, 126);
            this.filesConfig.TabIndex = 2;
            // 
            // clientParametersControl
            // 
            this.clientParametersControl.AutoSize = true;
            this.clientParametersControl.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.applicationTableLayoutPanel.SetColumnSpan(this.clientParametersControl, 2);
            this.clientParametersControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.clientParametersControl.Location = new System.Drawing.Point(0, 0);
            this.clientParametersControl.Margin = new System.Windows.Forms.Padding(0);
            this.clientParametersControl.MinimumSize = new System.Drawing.Size(274, 0);
            this.clientParametersControl.Name = "clientParametersControl";
            this.clientParametersControl.Padding = new System.Windows.Forms.Padding(3);
            this.clientParametersControl.PromptCardholderForPin = false;
            this.clientParametersControl.PromptOperatorToRegister = false;
            this.clientParametersControl.SaveAuditRecordsToServer = false;
            this.clientParametersControl.ShowPromptOperatorToRegister = false;
            this.clientParametersControl.ShowSaveAuditRecordsToServer = true;
            this.clientParametersControl.ShowSynchronizeWithServerOnStartup = false;
            this.clientParametersControl.Size = new System.Drawing.Size(660, 77);
            this.clientParametersControl.SynchronizeWithServerOnStartup = false;
            this.clientParametersControl.TabIndex = 0;
            // 
            // fingerprintConfig
            // 
            this.fingerprintConfig.AutoSize = true;
            this.fingerprintConfig.Dock = System.Windows.Forms.DockStyle.Fill;
            this.fingerprintConfig.EnableInteractions = false;
            this.fingerprintConfig.FingerprintMatchRetries = 4;
            this.fingerprintConfig.FingerprintMatchThreshold = 0F;
            this.fingerprintConfig.LimitFingerprintMatchRetries = true;
            this.fingerprintConfig.Location = new System.Drawing.Point(0, 77);
            this.fingerprintConfig.Margin = new System.Windows.Forms.Padding(0);
            this.fingerprintConfig.Name = "fingerprintConfig";
            this.fingerprintConfig.Padding = new System.Windows.Forms.Padding(3);
            this.fingerprintConfig.ShowFingerprintCaptureDevice = false;
            this.fingerprintConfig.ShowFingerprintMatchThreshold = false;
            this.fingerprintConfig.ShowSmartcardReader = false;
            this.fingerprintConfig.Size = new System.Drawing.Size(330, 126);
            this.fingerprintConfig.TabIndex = 1;
            // 
            // tabPageOmniCheck
            // 
            this.tabPageOmniCheck.AutoScroll = true;
            this.tabPageOmniCheck.Controls.Add(this.omniCheckTableLayoutPanel);
            this.helpProvider.SetHelpKeyword(this.tabPageOmniCheck, "pivCLASS-Mobile-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageOmniCheck, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageOmniCheck.Location = new System.Drawing.Point(4, 22);
            this.tabPageOmniCheck.Name = "tabPageOmniCheck";
            this.tabPageOmniCheck.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tabPageOmniCheck, true);
            this.tabPageOmniCheck.Size = new System.Drawing.Size(666, 645);
            this.tabPageOmniCheck.TabIndex = 6;
            this.tabPageOmniCheck.Text = "pivCLASS Mobile";
            this.tabPageOmniCheck.UseVisualStyleBackColor = true;
            // 
            // omniCheckTableLayoutPanel
            // 
            this.omniCheckTableLayoutPanel.ColumnCount = 1;
            this.omniCheckTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.omniCheckTableLayoutPanel.Controls.Add(this.twicModeConfig, 0, 0);
            this.omniCheckTableLayoutPanel.Controls.Add(this.cardOptionsConfig1, 0, 1);
            this.omniCheckTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.omniCheckTableLayoutPanel.Location = new System.Drawing.Point(3, 3);
            this.omniCheckTableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.omniCheckTableLayoutPanel.Name = "omniCheckTableLayoutPanel";
            this.omniCheckTableLayoutPanel.RowCount = 2;
            this.omniCheckTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.omniCheckTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.omniCheckTableLayoutPanel.Size = new System.Drawing.Size(660, 639);
            this.omniCheckTableLayoutPanel.TabIndex = 1;
            // 
            // twicModeConfig
            // 
            this.twicModeConfig.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.twicModeConfig.Dock = System.Windows.Forms.DockStyle.Fill;
            this.twicModeConfig.Location = new System.Drawing.Point(0, 0);
            this.twicModeConfig.LookupTwicPersonData = false;
            this.twicModeConfig.Margin = new System.Windows.Forms.Padding(0);
            this.twicModeConfig.Name = "twicModeConfig";
            this.twicModeConfig.Padding = new System.Windows.Forms.Padding(3);
            this.twicModeConfig.ReadPivCert = false;
            this.twicModeConfig.RequirePersonData = false;
            this.twicModeConfig.Size = new System.Drawing.Size(660, 131);
            this.twicModeConfig.TabIndex = 0;
            this.twicModeConfig.TwicMode = 0;
            // 
            // cardOptionsConfig1
            // 
            this.cardOptionsConfig1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cardOptionsConfig1.Location = new System.Drawing.Point(0, 131);
            this.cardOptionsConfig1.Margin = new System.Windows.Forms.Padding(0);
            this.cardOptionsConfig1.Name = "cardOptionsConfig1";
            this.cardOptionsConfig1.Padding = new System.Windows.Forms.Padding(3);
            this.cardOptionsConfig1.Size = new System.Drawing.Size(660, 508);
            this.cardOptionsConfig1.TabIndex = 0;
            // 
            // tabPageUsers
            // 
            this.tabPageUsers.AutoScroll = true;
            this.tabPageUsers.Controls.Add(this.usersConfig);
            this.helpProvider.SetHelpKeyword(this.tabPageUsers, "Form-Client-Profile-Users-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageUsers, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageUsers.Location = new System.Drawing.Point(4, 22);
            this.tabPageUsers.Name = "tabPageUsers";
            this.tabPageUsers.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tabPageUsers, true);
            this.tabPageUsers.Size = new System.Drawing.Size(666, 645);
            this.tabPageUsers.TabIndex = 3;
            this.tabPageUsers.Text = "Users";
            this.tabPageUsers.UseVisualStyleBackColor = true;
            // 
            // usersConfig
            // 
            this.usersConfig.AutoSize = true;
            this.usersConfig.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.usersConfig.Dock = System.Windows.Forms.DockStyle.Fill;
            this.usersConfig.Location = new System.Drawing.Point(3, 3);
            this.usersConfig.Margin = new System.Windows.Forms.Padding(0);
            this.usersConfig.Name = "usersConfig";
            this.usersConfig.Padding = new System.Windows.Forms.Padding(3);
            this.usersConfig.Size = new System.Drawing.Size(660, 639);
            this.usersConfig.TabIndex = 0;
            // 
            // tabPageCertificateValidation
            // 
            this.tabPageCertificateValidation.AutoScroll = true;
            this.helpProvider.SetHelpKeyword(this.tabPageCertificateValidation, "Client-Configuration-Form-Certificate-Validation-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageCertificateValidation, System.Windows.Forms.HelpNavigator.Topic);
            this.helpProvider.SetHelpString(this.tabPageCertificateValidation, "");
            this.tabPageCertificateValidation.Location = new System.Drawing.Point(4, 22);
            this.tabPageCertificateValidation.Name = "tabPageCertificateValidation";
            this.tabPageCertificateValidation.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tabPageCertificateValidation, true);
            this.tabPageCertificateValidation.Size = new System.Drawing.Size(666, 645);
            this.tabPageCertificateValidation.TabIndex = 7;
            this.tabPageCertificateValidation.Text = "Certificate Validation";
            this.tabPageCertificateValidation.UseVisualStyleBackColor = true;
            // 
            // tabPageTwicCclValidation
            // 
            this.tabPageTwicCclValidation.AutoScroll = true;
            this.helpProvider.SetHelpKeyword(this.tabPageTwicCclValidation, "Client-Configuration-Form-TWIC-CCL-Validation-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageTwicCclValidation, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageTwicCclValidation.Location = new System.Drawing.Point(4, 22);
            this.tabPageTwicCclValidation.Name = "tabPageTwicCclValidation";
            this.tabPageTwicCclValidation.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tabPageTwicCclValidation, true);
            this.tabPageTwicCclValidation.Size = new System.Drawing.Size(666, 645);
            this.tabPageTwicCclValidation.TabIndex = 8;
            this.tabPageTwicCclValidation.Text = "TWIC CCL Validation";
            this.tabPageTwicCclValidation.UseVisualStyleBackColor = true;
            // 
            // clientConfigurationTableLayoutPanel
            // 
            this.clientConfigurationTableLayoutPanel.ColumnCount = 3;
            this.clientConfigurationTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.clientConfigurationTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.clientConfigurationTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.clientConfigurationTableLayoutPanel.Controls.Add(this.buttonCancel, 1, 1);
            this.clientConfigurationTableLayoutPanel.Controls.Add(this.tabControlConfig, 0, 0);
            this.clientConfigurationTableLayoutPanel.Controls.Add(this.buttonOk, 0, 1);
            this.clientConfigurationTableLayoutPanel.Controls.Add(this.buttonApply, 2, 1);
            this.clientConfigurationTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.clientConfigurationTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.clientConfigurationTableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.clientConfigurationTableLayoutPanel.Name = "clientConfigurationTableLayoutPanel";
            this.clientConfigurationTableLayoutPanel.Padding = new System.Windows.Forms.Padding(3);
            this.clientConfigurationTableLayoutPanel.RowCount = 2;
            this.clientConfigurationTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.clientConfigurationTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.clientConfigurationTableLayoutPanel.Size = new System.Drawing.Size(680, 706);
            this.clientConfigurationTableLayoutPanel.TabIndex = 0;
            // 
            // buttonApply
            // 
            this.buttonApply.Location = new System.Drawing.Point(574, 677);
            this.buttonApply.Name = "buttonApply";
            this.buttonApply.Size = new System.Drawing.Size(100, 23);
            this.buttonApply.TabIndex = 2;
            this.buttonApply.Text = "Apply";
            this.buttonApply.UseVisualStyleBackColor = true;
            this.buttonApply.Click += new System.EventHandler(this.buttonApply_Click);
            // 
            // ClientConfigurationForm
            // 
            this.AcceptButton = this.buttonOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(680, 706);
            this.ControlBox = false;
            this.Controls.Add(this.clientConfigurationTableLayoutPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
            this.helpProvider.SetHelpKeyword(this, "Client-Profile-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ClientConfigurationForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Client Configuration";
            this.Load += new System.EventHandler(this.ClientConfigurationForm_Load);
            this.tabControlConfig.ResumeLayout(false);
            this.tabPageApplication.ResumeLayout(false);
            this.tabPageApplication.PerformLayout();
            this.applicationTableLayoutPanel.ResumeLayout(false);
            this.applicationTableLayoutPanel.PerformLayout();
            this.tabPageOmniCheck.ResumeLayout(false);
            this.omniCheckTableLayoutPanel.ResumeLayout(false);
            this.tabPageUsers.ResumeLayout(false);
            this.tabPageUsers.PerformLayout();
            this.clientConfigurationTableLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.Button buttonOk;
        private System.Windows.Forms.TabControl tabControlConfig;
        private System.Windows.Forms.TabPage tabPageApplication;
        private System.Windows.Forms.TabPage tabPageUsers;
        private Evsator.Applications.Verification.Config_controls.UsersConfig usersConfig;
        private Evsator.Applications.Verification.Config_controls.TwicModeControl twicModeConfig;
        private Evsator.Applications.Verification.Config_controls.FilesConfig filesConfig;
        private System.Windows.Forms.TabPage tabPageOmniCheck;
        private Evsator.Applications.Verification.Config_controls.CardOptionsConfig cardOptionsConfig1;
        private Evsator.Applications.Verification.Config_controls.ClientParametersConfig clientParametersControl;
        private System.Windows.Forms.TableLayoutPanel applicationTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel clientConfigurationTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel omniCheckTableLayoutPanel;
        private Evsator.Applications.Verification.Config_controls.DeviceConfig fingerprintConfig;
        private System.Windows.Forms.Button buttonApply;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.TabPage tabPageCertificateValidation;
        private System.Windows.Forms.TabPage tabPageTwicCclValidation;
    }
}
