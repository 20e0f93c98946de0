namespace Evsator.Applications.Verification.Config_controls
{
    partial class AssuranceProfilesControl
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
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.ListViewItem checkCanceledCardListItem = new System.Windows.Forms.ListViewItem(new string[] {
            "Check TWIC Canceled Card List"}, -1, System.Drawing.SystemColors.WindowText, System.Drawing.Color.Empty, null);
            System.Windows.Forms.ListViewItem matchFingerprintItem = new System.Windows.Forms.ListViewItem("Match Fingerprint");
            System.Windows.Forms.ListViewItem performCakAuthenticationItem = new System.Windows.Forms.ListViewItem("Perform CAK Authentication");
            System.Windows.Forms.ListViewItem performPivAuthenticationItem = new System.Windows.Forms.ListViewItem("Perform PIV Authentication");
            System.Windows.Forms.ListViewItem performSmAuthenticationItem = new System.Windows.Forms.ListViewItem("Perform SM Authentication");
            System.Windows.Forms.ListViewItem pinToPacsItem = new System.Windows.Forms.ListViewItem("PIN-to-PACS");
            System.Windows.Forms.ListViewItem requireRegistrationItem = new System.Windows.Forms.ListViewItem("Require Registration");
            System.Windows.Forms.ListViewItem requireTwicItem = new System.Windows.Forms.ListViewItem("Require TWIC");
            System.Windows.Forms.ListViewItem smToCakFallbackItem = new System.Windows.Forms.ListViewItem("SM -> CAK Fallback");
            System.Windows.Forms.ListViewItem validateCakCertificateItem = new System.Windows.Forms.ListViewItem("Validate CAK Certificate");
            System.Windows.Forms.ListViewItem validateChuidSignatureCertificateItem = new System.Windows.Forms.ListViewItem("Validate CHUID Signature Certificate");
            System.Windows.Forms.ListViewItem validateFingerprintTemplateSignatureCertificateItem = new System.Windows.Forms.ListViewItem("Validate Fingerprint Template Signature Certificate");
            System.Windows.Forms.ListViewItem validatePivCertificateItem = new System.Windows.Forms.ListViewItem("Validate PIV Certificate");
            System.Windows.Forms.ListViewItem validateSmCertificateItem = new System.Windows.Forms.ListViewItem("Validate SM Signature Certificate");
            System.Windows.Forms.ListViewItem verifyChuidItem = new System.Windows.Forms.ListViewItem("Verify CHUID");
            System.Windows.Forms.ListViewItem verifyFingerprintTemplateItem = new System.Windows.Forms.ListViewItem("Verify Fingerprint Template");
            System.Windows.Forms.ListViewItem verifyPinItem = new System.Windows.Forms.ListViewItem("Verify PIN");
            this.configuredAssuranceProfilesGroupBox = new System.Windows.Forms.GroupBox();
            this.assuraceProfilesTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.visibleCheckBox = new System.Windows.Forms.CheckBox();
            this.assuranceProfileIdTextBox = new System.Windows.Forms.TextBox();
            this.assuranceProfilesListView = new System.Windows.Forms.ListView();
            this.assuranceProfileIdColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.visibleColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.securityLevelColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.descriptionColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.assuranceProfilesContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.cloneAssuranceProfileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.removeAssuraceProfileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.descriptionLabel = new System.Windows.Forms.Label();
            this.assuranceProfileIdLabel = new System.Windows.Forms.Label();
            this.descriptionTextBox = new System.Windows.Forms.TextBox();
            this.assuranceProfileFeaturesLabel = new System.Windows.Forms.Label();
            this.assuranceProfileFeaturesListView = new System.Windows.Forms.ListView();
            this.securityLevelLabel = new System.Windows.Forms.Label();
            this.securityLevelValueLabel = new System.Windows.Forms.Label();
            this.createButton = new System.Windows.Forms.Button();
            this.clearButton = new System.Windows.Forms.Button();
            this.configuredAssuranceProfilesGroupBox.SuspendLayout();
            this.assuraceProfilesTableLayoutPanel.SuspendLayout();
            this.assuranceProfilesContextMenuStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // configuredAssuranceProfilesGroupBox
            // 
            this.configuredAssuranceProfilesGroupBox.Controls.Add(this.assuraceProfilesTableLayoutPanel);
            this.configuredAssuranceProfilesGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configuredAssuranceProfilesGroupBox.Location = new System.Drawing.Point(0, 0);
            this.configuredAssuranceProfilesGroupBox.Name = "configuredAssuranceProfilesGroupBox";
            this.configuredAssuranceProfilesGroupBox.Size = new System.Drawing.Size(640, 600);
            this.configuredAssuranceProfilesGroupBox.TabIndex = 0;
            this.configuredAssuranceProfilesGroupBox.TabStop = false;
            this.configuredAssuranceProfilesGroupBox.Text = "Configured assurance profiles";
            // 
            // assuraceProfilesTableLayoutPanel
            // 
            this.assuraceProfilesTableLayoutPanel.ColumnCount = 4;
            this.assuraceProfilesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.assuraceProfilesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.assuraceProfilesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.assuraceProfilesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.visibleCheckBox, 0, 1);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.assuranceProfileIdTextBox, 1, 4);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.assuranceProfilesListView, 0, 0);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.descriptionLabel, 0, 3);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.assuranceProfileIdLabel, 0, 4);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.descriptionTextBox, 1, 3);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.assuranceProfileFeaturesLabel, 0, 5);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.assuranceProfileFeaturesListView, 1, 5);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.securityLevelLabel, 0, 2);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.securityLevelValueLabel, 1, 2);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.createButton, 2, 6);
            this.assuraceProfilesTableLayoutPanel.Controls.Add(this.clearButton, 3, 6);
            this.assuraceProfilesTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assuraceProfilesTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.assuraceProfilesTableLayoutPanel.Name = "assuraceProfilesTableLayoutPanel";
            this.assuraceProfilesTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.assuraceProfilesTableLayoutPanel.RowCount = 7;
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 67.03264F));
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 32.96736F));
            this.assuraceProfilesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.assuraceProfilesTableLayoutPanel.Size = new System.Drawing.Size(634, 581);
            this.assuraceProfilesTableLayoutPanel.TabIndex = 0;
            // 
            // visibleCheckBox
            // 
            this.visibleCheckBox.AutoSize = true;
            this.assuraceProfilesTableLayoutPanel.SetColumnSpan(this.visibleCheckBox, 4);
            this.visibleCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.visibleCheckBox.Location = new System.Drawing.Point(33, 300);
            this.visibleCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
            this.visibleCheckBox.Name = "visibleCheckBox";
            this.visibleCheckBox.Size = new System.Drawing.Size(568, 20);
            this.visibleCheckBox.TabIndex = 1;
            this.visibleCheckBox.Text = "This assurance profile may be assigned to configured readers";
            this.visibleCheckBox.UseVisualStyleBackColor = true;
            this.visibleCheckBox.CheckedChanged += new System.EventHandler(this.visibleCheckBox_CheckedChanged);
            // 
            // assuranceProfileIdTextBox
            // 
            this.assuraceProfilesTableLayoutPanel.SetColumnSpan(this.assuranceProfileIdTextBox, 2);
            this.assuranceProfileIdTextBox.Dock = System.Windows.Forms.DockStyle.Left;
            this.assuranceProfileIdTextBox.Location = new System.Drawing.Point(173, 378);
            this.assuranceProfileIdTextBox.Name = "assuranceProfileIdTextBox";
            this.assuranceProfileIdTextBox.ReadOnly = true;
            this.assuranceProfileIdTextBox.Size = new System.Drawing.Size(50, 20);
            this.assuranceProfileIdTextBox.TabIndex = 7;
            // 
            // assuranceProfilesListView
            // 
            this.assuranceProfilesListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.assuranceProfileIdColumnHeader,
            this.visibleColumnHeader,
            this.securityLevelColumnHeader,
            this.descriptionColumnHeader});
            this.assuraceProfilesTableLayoutPanel.SetColumnSpan(this.assuranceProfilesListView, 4);
            this.assuranceProfilesListView.ContextMenuStrip = this.assuranceProfilesContextMenuStrip;
            this.assuranceProfilesListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assuranceProfilesListView.FullRowSelect = true;
            this.assuranceProfilesListView.GridLines = true;
            this.assuranceProfilesListView.HideSelection = false;
            this.assuranceProfilesListView.Location = new System.Drawing.Point(33, 6);
            this.assuranceProfilesListView.Name = "assuranceProfilesListView";
            this.assuranceProfilesListView.Size = new System.Drawing.Size(568, 288);
            this.assuranceProfilesListView.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.assuranceProfilesListView.TabIndex = 0;
            this.assuranceProfilesListView.UseCompatibleStateImageBehavior = false;
            this.assuranceProfilesListView.View = System.Windows.Forms.View.Details;
            this.assuranceProfilesListView.SelectedIndexChanged += new System.EventHandler(this.assuranceProfilesListView_SelectedIndexChanged);
            // 
            // assuranceProfileIdColumnHeader
            // 
            this.assuranceProfileIdColumnHeader.Text = "ID";
            this.assuranceProfileIdColumnHeader.Width = 50;
            // 
            // visibleColumnHeader
            // 
            this.visibleColumnHeader.Text = "Visible";
            this.visibleColumnHeader.Width = 50;
            // 
            // securityLevelColumnHeader
            // 
            this.securityLevelColumnHeader.Text = "Security Level";
            this.securityLevelColumnHeader.Width = 100;
            // 
            // descriptionColumnHeader
            // 
            this.descriptionColumnHeader.Text = "Description";
            this.descriptionColumnHeader.Width = 240;
            // 
            // assuranceProfilesContextMenuStrip
            // 
            this.assuranceProfilesContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cloneAssuranceProfileToolStripMenuItem,
            this.removeAssuraceProfileToolStripMenuItem});
            this.assuranceProfilesContextMenuStrip.Name = "assuranceProfilesContextMenuStrip";
            this.assuranceProfilesContextMenuStrip.Size = new System.Drawing.Size(118, 48);
            // 
            // cloneAssuranceProfileToolStripMenuItem
            // 
            this.cloneAssuranceProfileToolStripMenuItem.Image = global::Evsator.Applications.Verification.Properties.Resources.ReaderServicesContextMenuClone;
            this.cloneAssuranceProfileToolStripMenuItem.Name = "cloneAssuranceProfileToolStripMenuItem";
            this.cloneAssuranceProfileToolStripMenuItem.Size = new System.Drawing.Size(117, 22);
            this.cloneAssuranceProfileToolStripMenuItem.Text = "Clone";
            this.cloneAssuranceProfileToolStripMenuItem.Click += new System.EventHandler(this.cloneAssuranceProfileToolStripMenuItem_Click);
            // 
            // removeAssuraceProfileToolStripMenuItem
            // 
            this.removeAssuraceProfileToolStripMenuItem.Image = global::Evsator.Applications.Verification.Properties.Resources.ReaderServicesContextMenuRemove;
            this.removeAssuraceProfileToolStripMenuItem.Name = "removeAssuraceProfileToolStripMenuItem";
            this.removeAssuraceProfileToolStripMenuItem.Size = new System.Drawing.Size(117, 22);
            this.removeAssuraceProfileToolStripMenuItem.Text = "Remove";
            this.removeAssuraceProfileToolStripMenuItem.Click += new System.EventHandler(this.removeAssuraceProfileToolStripMenuItem_Click);
            // 
            // descriptionLabel
            // 
            this.descriptionLabel.AutoSize = true;
            this.descriptionLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.descriptionLabel.Location = new System.Drawing.Point(30, 349);
            this.descriptionLabel.Margin = new System.Windows.Forms.Padding(0);
            this.descriptionLabel.Name = "descriptionLabel";
            this.descriptionLabel.Size = new System.Drawing.Size(140, 26);
            this.descriptionLabel.TabIndex = 4;
            this.descriptionLabel.Text = "Description";
            this.descriptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // assuranceProfileIdLabel
            // 
            this.assuranceProfileIdLabel.AutoSize = true;
            this.assuranceProfileIdLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assuranceProfileIdLabel.Location = new System.Drawing.Point(30, 375);
            this.assuranceProfileIdLabel.Margin = new System.Windows.Forms.Padding(0);
            this.assuranceProfileIdLabel.Name = "assuranceProfileIdLabel";
            this.assuranceProfileIdLabel.Size = new System.Drawing.Size(140, 26);
            this.assuranceProfileIdLabel.TabIndex = 6;
            this.assuranceProfileIdLabel.Text = "Assurance profile ID";
            this.assuranceProfileIdLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // descriptionTextBox
            // 
            this.assuraceProfilesTableLayoutPanel.SetColumnSpan(this.descriptionTextBox, 3);
            this.descriptionTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.descriptionTextBox.Location = new System.Drawing.Point(173, 352);
            this.descriptionTextBox.Name = "descriptionTextBox";
            this.descriptionTextBox.Size = new System.Drawing.Size(428, 20);
            this.descriptionTextBox.TabIndex = 5;
            this.descriptionTextBox.TextChanged += new System.EventHandler(this.descriptionTextBox_TextChanged);
            // 
            // assuranceProfileFeaturesLabel
            // 
            this.assuranceProfileFeaturesLabel.AutoSize = true;
            this.assuranceProfileFeaturesLabel.Dock = System.Windows.Forms.DockStyle.Top;
            this.assuranceProfileFeaturesLabel.Location = new System.Drawing.Point(30, 401);
            this.assuranceProfileFeaturesLabel.Margin = new System.Windows.Forms.Padding(0);
            this.assuranceProfileFeaturesLabel.MinimumSize = new System.Drawing.Size(0, 26);
            this.assuranceProfileFeaturesLabel.Name = "assuranceProfileFeaturesLabel";
            this.assuranceProfileFeaturesLabel.Size = new System.Drawing.Size(140, 26);
            this.assuranceProfileFeaturesLabel.TabIndex = 8;
            this.assuranceProfileFeaturesLabel.Text = "Assurance profile features";
            this.assuranceProfileFeaturesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // assuranceProfileFeaturesListView
            // 
            this.assuranceProfileFeaturesListView.CheckBoxes = true;
            this.assuraceProfilesTableLayoutPanel.SetColumnSpan(this.assuranceProfileFeaturesListView, 3);
            this.assuranceProfileFeaturesListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assuranceProfileFeaturesListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.assuranceProfileFeaturesListView.HideSelection = false;
            checkCanceledCardListItem.StateImageIndex = 0;
            checkCanceledCardListItem.Tag = "CHECK_TWIC_CANCELED_CARD_LIST";
            matchFingerprintItem.StateImageIndex = 0;
            matchFingerprintItem.Tag = "MATCH_FINGERPRINT";
            performCakAuthenticationItem.StateImageIndex = 0;
            performCakAuthenticationItem.Tag = "PERFORM_CAK_AUTHENTICATION";
            performPivAuthenticationItem.StateImageIndex = 0;
            performPivAuthenticationItem.Tag = "PERFORM_PIV_AUTHENTICATION";
            performSmAuthenticationItem.StateImageIndex = 0;
            performSmAuthenticationItem.Tag = "PERFORM_SM_AUTHENTICATION";
            pinToPacsItem.StateImageIndex = 0;
            pinToPacsItem.Tag = "PIN_TO_PACS";
            requireRegistrationItem.StateImageIndex = 0;
            requireRegistrationItem.Tag = "REQUIRE_REGISTRATION";
            requireTwicItem.StateImageIndex = 0;
            requireTwicItem.Tag = "REQUIRE_TWIC";
            smToCakFallbackItem.StateImageIndex = 0;
            smToCakFallbackItem.Tag = "SM_TO_CAK_FALLBACK";
            validateCakCertificateItem.StateImageIndex = 0;
            validateCakCertificateItem.Tag = "VALIDATE_CAK_CERTIFICATE";
            validateChuidSignatureCertificateItem.StateImageIndex = 0;
            validateChuidSignatureCertificateItem.Tag = "VALIDATE_CHUID_SIGNATURE_CERTIFICATE";
            validateFingerprintTemplateSignatureCertificateItem.StateImageIndex = 0;
            validateFingerprintTemplateSignatureCertificateItem.Tag = "VALIDATE_FINGERPRINT_TEMPLATE_SIGNATURE_CERTIFICATE";
            validatePivCertificateItem.StateImageIndex = 0;
            validatePivCertificateItem.Tag = "VALIDATE_PIV_CERTIFICATE";
            validateSmCertificateItem.StateImageIndex = 0;
            validateSmCertificateItem.Tag = "VALIDATE_SM_CERTIFICATE";
            verifyChuidItem.StateImageIndex = 0;
            verifyChuidItem.Tag = "VERIFY_CHUID";
            verifyFingerprintTemplateItem.StateImageIndex = 0;
            verifyFingerprintTemplateItem.Tag = "VERIFY_FINGERPRINT_TEMPLATE";
            verifyPinItem.StateImageIndex = 0;
            verifyPinItem.Tag = "VERIFY_PIN";
            this.assuranceProfileFeaturesListView.Items.AddRange(new System.Windows.Forms.ListViewItem[] {
            checkCanceledCardListItem,
            matchFingerprintItem,
            performCakAuthenticationItem,
            performPivAuthenticationItem,
            performSmAuthenticationItem,
            pinToPacsItem,
            requireRegistrationItem,
            requireTwicItem,
            smToCakFallbackItem,
            validateCakCertificateItem,
            validateChuidSignatureCertificateItem,
            validateFingerprintTemplateSignatureCertificateItem,
            validatePivCertificateItem,
            validateSmCertificateItem,
            verifyChuidItem,
            verifyFingerprintTemplateItem,
            verifyPinItem});
            this.assuranceProfileFeaturesListView.Location = new System.Drawing.Point(173, 404);
            this.assuranceProfileFeaturesListView.Name = "assuranceProfileFeaturesListView";
            this.assuranceProfileFeaturesListView.Size = new System.Drawing.Size(428, 139);
            this.assuranceProfileFeaturesListView.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.assuranceProfileFeaturesListView.TabIndex = 9;
            this.assuranceProfileFeaturesListView.UseCompatibleStateImageBehavior = false;
            this.assuranceProfileFeaturesListView.View = System.Windows.Forms.View.List;
            this.assuranceProfileFeaturesListView.ItemChecked += new System.Windows.Forms.ItemCheckedEventHandler(this.assuranceProfileFeaturesListView_ItemChecked);
            // 
            // securityLevelLabel
            // 
            this.securityLevelLabel.AutoSize = true;
            this.securityLevelLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.securityLevelLabel.Location = new System.Drawing.Point(30, 323);
            this.securityLevelLabel.Margin = new System.Windows.Forms.Padding(0);
            this.securityLevelLabel.MinimumSize = new System.Drawing.Size(0, 26);
            this.securityLevelLabel.Name = "securityLevelLabel";
            this.securityLevelLabel.Size = new System.Drawing.Size(140, 26);
            this.securityLevelLabel.TabIndex = 2;
            this.securityLevelLabel.Text = "SP800-116 Security level";
            this.securityLevelLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // securityLevelValueLabel
            // 
            this.securityLevelValueLabel.AutoSize = true;
            this.securityLevelValueLabel.BackColor = System.Drawing.Color.DarkGray;
            this.assuraceProfilesTableLayoutPanel.SetColumnSpan(this.securityLevelValueLabel, 3);
            this.securityLevelValueLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.securityLevelValueLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.securityLevelValueLabel.Location = new System.Drawing.Point(173, 326);
            this.securityLevelValueLabel.Margin = new System.Windows.Forms.Padding(3);
            this.securityLevelValueLabel.Name = "securityLevelValueLabel";
            this.securityLevelValueLabel.Size = new System.Drawing.Size(428, 20);
            this.securityLevelValueLabel.TabIndex = 3;
            this.securityLevelValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // createButton
            // 
            this.createButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this.createButton.Location = new System.Drawing.Point(395, 549);
            this.createButton.Name = "createButton";
            this.createButton.Size = new System.Drawing.Size(100, 26);
            this.createButton.TabIndex = 10;
            this.createButton.Text = "Create";
            this.createButton.UseVisualStyleBackColor = true;
            this.createButton.Click += new System.EventHandler(this.createButton_Click);
            // 
            // clearButton
            // 
            this.clearButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this.clearButton.Location = new System.Drawing.Point(501, 549);
            this.clearButton.Name = "clearButton";
            this.clearButton.Size = new System.Drawing.Size(100, 26);
            this.clearButton.TabIndex = 11;
            this.clearButton.Text = "Clear";
            this.clearButton.UseVisualStyleBackColor = true;
            this.clearButton.Click += new System.EventHandler(this.clearButton_Click);
            // 
            // AssuranceProfilesControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.configuredAssuranceProfilesGroupBox);
            this.DoubleBuffered = true;
            this.Name = "AssuranceProfilesControl";
            this.Size = new System.Drawing.Size(640, 600);
            this.Load += new System.EventHandler(this.AssuranceProfilesControl_Load);
            this.configuredAssuranceProfilesGroupBox.ResumeLayout(false);
            this.assuraceProfilesTableLayoutPanel.ResumeLayout(false);
            this.assuraceProfilesTableLayoutPanel.PerformLayout();
            this.assuranceProfilesContextMenuStrip.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox configuredAssuranceProfilesGroupBox;
        private System.Windows.Forms.TableLayoutPanel assuraceProfilesTableLayoutPanel;
        private System.Windows.Forms.ListView assuranceProfilesListView;
        private System.Windows.Forms.Label descriptionLabel;
        private System.Windows.Forms.Label assuranceProfileIdLabel;
        private System.Windows.Forms.TextBox descriptionTextBox;
        private System.Windows.Forms.TextBox assuranceProfileIdTextBox;
        private System.Windows.Forms.CheckBox visibleCheckBox;
        private System.Windows.Forms.Label assuranceProfileFeaturesLabel;
        private System.Windows.Forms.ColumnHeader assuranceProfileIdColumnHeader;
        private System.Windows.Forms.ColumnHeader descriptionColumnHeader;
        private System.Windows.Forms.ColumnHeader visibleColumnHeader;
        private System.Windows.Forms.ListView assuranceProfileFeaturesListView;
        private System.Windows.Forms.ColumnHeader securityLevelColumnHeader;
        private System.Windows.Forms.Label securityLevelLabel;
        private System.Windows.Forms.Label securityLevelValueLabel;
        private System.Windows.Forms.Button createButton;
        private System.Windows.Forms.Button clearButton;
        private System.Windows.Forms.ContextMenuStrip assuranceProfilesContextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem removeAssuraceProfileToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem cloneAssuranceProfileToolStripMenuItem;
    }
}
