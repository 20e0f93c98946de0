namespace Evsator.Applications.Verification.Config_controls
{
	partial class ReaderServicesClientListControl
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

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.rsClientsGroupBox = new System.Windows.Forms.GroupBox();
			this.rsClientsTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			this.rsClientsListView = new System.Windows.Forms.ListView();
			this.rsClientsListViewDescriptionColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.rsClientsListViewIpAddressColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.rsClientsListViewPacsConnectorColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.rsClientsListViewAssuranceProfileColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.rsClientsListViewPassageColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.addButton = new System.Windows.Forms.Button();
			this.removeButton = new System.Windows.Forms.Button();
			this.modifyButton = new System.Windows.Forms.Button();
			this.rsClientLicensesLabel = new System.Windows.Forms.Label();
			this.mainTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			this.tlsParametersGroupBox = new System.Windows.Forms.GroupBox();
			this.tlsParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			this.tlsEnabledCheckBox = new System.Windows.Forms.CheckBox();
			this.tlsMutualAuthenticationEnabledCheckBox = new System.Windows.Forms.CheckBox();
			this.tlsKeyLabel = new System.Windows.Forms.Label();
			this.tlsKeyTextBox = new System.Windows.Forms.TextBox();
			this.tlsKeyPasswordLabel = new System.Windows.Forms.Label();
			this.tlsKeyPasswordTextBox = new System.Windows.Forms.TextBox();
			this.browseButton = new System.Windows.Forms.Button();
			this.generateButton = new System.Windows.Forms.Button();
			this.serviceParametersGroupBox = new System.Windows.Forms.GroupBox();
			this.serviceParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			this.alwaysValidateCredentialsCheckBox = new System.Windows.Forms.CheckBox();
			this.pamApiPortTextBox = new System.Windows.Forms.TextBox();
			this.pamApiPortLabel = new System.Windows.Forms.Label();
			this.pamApiEnabledCheckBox = new System.Windows.Forms.CheckBox();
			this.xmlRpcApiEnabledCheckBox = new System.Windows.Forms.CheckBox();
			this.javelinApiPortTextBox = new System.Windows.Forms.TextBox();
			this.xmlRpcApiPortLabel = new System.Windows.Forms.Label();
			this.javelinApiPortLabel = new System.Windows.Forms.Label();
			this.xmlRpcApiPortTextBox = new System.Windows.Forms.TextBox();
			this.javelinApiEnabledCheckBox = new System.Windows.Forms.CheckBox();
			this.binaryApiPortTextBox = new System.Windows.Forms.TextBox();
			this.binaryApiEnabledCheckBox = new System.Windows.Forms.CheckBox();
			this.binaryApiPortLabel = new System.Windows.Forms.Label();
			this.rsClientsGroupBox.SuspendLayout();
			this.rsClientsTableLayoutPanel.SuspendLayout();
			this.mainTableLayoutPanel.SuspendLayout();
			this.tlsParametersGroupBox.SuspendLayout();
			this.tlsParametersTableLayoutPanel.SuspendLayout();
			this.serviceParametersGroupBox.SuspendLayout();
			this.serviceParametersTableLayoutPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// rsClientsGroupBox
			// 
			this.rsClientsGroupBox.AutoSize = true;
			this.mainTableLayoutPanel.SetColumnSpan(this.rsClientsGroupBox, 2);
			this.rsClientsGroupBox.Controls.Add(this.rsClientsTableLayoutPanel);
			this.rsClientsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.rsClientsGroupBox.Location = new System.Drawing.Point(3, 196);
			this.rsClientsGroupBox.Name = "rsClientsGroupBox";
			this.rsClientsGroupBox.Size = new System.Drawing.Size(634, 441);
			this.rsClientsGroupBox.TabIndex = 0;
			this.rsClientsGroupBox.TabStop = false;
			this.rsClientsGroupBox.Text = "Reader Services clients";
			// 
			// rsClientsTableLayoutPanel
			// 
			this.rsClientsTableLayoutPanel.AutoSize = true;
			this.rsClientsTableLayoutPanel.ColumnCount = 3;
			this.rsClientsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.rsClientsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.rsClientsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.rsClientsTableLayoutPanel.Controls.Add(this.rsClientsListView, 0, 1);
			this.rsClientsTableLayoutPanel.Controls.Add(this.addButton, 0, 2);
			this.rsClientsTableLayoutPanel.Controls.Add(this.removeButton, 2, 2);
			this.rsClientsTableLayoutPanel.Controls.Add(this.modifyButton, 1, 2);
			this.rsClientsTableLayoutPanel.Controls.Add(this.rsClientLicensesLabel, 0, 0);
			this.rsClientsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.rsClientsTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
			this.rsClientsTableLayoutPanel.Name = "rsClientsTableLayoutPanel";
			this.rsClientsTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
			this.rsClientsTableLayoutPanel.RowCount = 3;
			this.rsClientsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.rsClientsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.rsClientsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.rsClientsTableLayoutPanel.Size = new System.Drawing.Size(628, 422);
			this.rsClientsTableLayoutPanel.TabIndex = 0;
			// 
			// rsClientsListView
			// 
			this.rsClientsListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			this.rsClientsListViewDescriptionColumnHeader,
			this.rsClientsListViewIpAddressColumnHeader,
			this.rsClientsListViewPacsConnectorColumnHeader,
			this.rsClientsListViewAssuranceProfileColumnHeader,
			this.rsClientsListViewPassageColumnHeader});
			this.rsClientsTableLayoutPanel.SetColumnSpan(this.rsClientsListView, 3);
			this.rsClientsListView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.rsClientsListView.FullRowSelect = true;
			this.rsClientsListView.HideSelection = false;
			this.rsClientsListView.Location = new System.Drawing.Point(33, 19);
			this.rsClientsListView.Name = "rsClientsListView";
			this.rsClientsListView.Size = new System.Drawing.Size(562, 368);
			this.rsClientsListView.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.rsClientsListView.TabIndex = 0;
			this.rsClientsListView.UseCompatibleStateImageBehavior = false;
			this.rsClientsListView.View = System.Windows.Forms.View.Details;
			this.rsClientsListView.ItemActivate += new System.EventHandler(this.rsClientsListView_ItemActivate);
			this.rsClientsListView.SelectedIndexChanged += new System.EventHandler(this.rsClientsListView_SelectedIndexChanged);
			// 
			// rsClientsListViewDescriptionColumnHeader
			// 
			this.rsClientsListViewDescriptionColumnHeader.Text = "Description";
			this.rsClientsListViewDescriptionColumnHeader.Width = 120;
			// 
			// rsClientsListViewIpAddressColumnHeader
			// 
			this.rsClientsListViewIpAddressColumnHeader.Text = "IP Address";
			this.rsClientsListViewIpAddressColumnHeader.Width = 65;
			// 
			// rsClientsListViewPacsConnectorColumnHeader
			// 
			this.rsClientsListViewPacsConnectorColumnHeader.Text = "PACS Connector";
			this.rsClientsListViewPacsConnectorColumnHeader.Width = 95;
			// 
			// rsClientsListViewAssuranceProfileColumnHeader
			// 
			this.rsClientsListViewAssuranceProfileColumnHeader.Text = "Assurance Profile";
			this.rsClientsListViewAssuranceProfileColumnHeader.Width = 120;
			// 
			// rsClientsListViewPassageColumnHeader
			// 
			this.rsClientsListViewPassageColumnHeader.Text = "Passage";
			// 
			// addButton
			// 
			this.addButton.Dock = System.Windows.Forms.DockStyle.Right;
			this.addButton.Location = new System.Drawing.Point(283, 393);
			this.addButton.Name = "addButton";
			this.addButton.Size = new System.Drawing.Size(100, 23);
			this.addButton.TabIndex = 1;
			this.addButton.Text = "Add...";
			this.addButton.UseVisualStyleBackColor = true;
			this.addButton.Click += new System.EventHandler(this.addButton_Click);
			// 
			// removeButton
			// 
			this.removeButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.removeButton.Location = new System.Drawing.Point(495, 393);
			this.removeButton.Name = "removeButton";
			this.removeButton.Size = new System.Drawing.Size(100, 23);
			this.removeButton.TabIndex = 2;
			this.removeButton.Text = "Remove";
			this.removeButton.UseVisualStyleBackColor = true;
			this.removeButton.Click += new System.EventHandler(this.removeButton_Click);
			// 
			// modifyButton
			// 
			this.modifyButton.Location = new System.Drawing.Point(389, 393);
			this.modifyButton.Name = "modifyButton";
			this.modifyButton.Size = new System.Drawing.Size(100, 23);
			this.modifyButton.TabIndex = 3;
			this.modifyButton.Text = "Modify...";
			this.modifyButton.UseVisualStyleBackColor = true;
			this.modifyButton.Click += new System.EventHandler(this.modifyButton_Click);
			// 
			// rsClientLicensesLabel
			// 
			this.rsClientLicensesLabel.AutoSize = true;
			this.rsClientsTableLayoutPanel.SetColumnSpan(this.rsClientLicensesLabel, 3);
			this.rsClientLicensesLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.rsClientLicensesLabel.Location = new System.Drawing.Point(30, 3);
			this.rsClientLicensesLabel.Margin = new System.Windows.Forms.Padding(0);
			this.rsClientLicensesLabel.Name = "rsClientLicensesLabel";
			this.rsClientLicensesLabel.Size = new System.Drawing.Size(568, 13);
			this.rsClientLicensesLabel.TabIndex = 4;
			this.rsClientLicensesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// mainTableLayoutPanel
			// 
			this.mainTableLayoutPanel.ColumnCount = 2;
			this.mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.mainTableLayoutPanel.Controls.Add(this.tlsParametersGroupBox, 1, 0);
			this.mainTableLayoutPanel.Controls.Add(this.serviceParametersGroupBox, 0, 0);
			this.mainTableLayoutPanel.Controls.Add(this.rsClientsGroupBox, 0, 1);
			this.mainTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.mainTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
			this.mainTableLayoutPanel.Name = "mainTableLayoutPanel";
			this.mainTableLayoutPanel.RowCount = 2;
			this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.mainTableLayoutPanel.Size = new System.Drawing.Size(640, 640);
			this.mainTableLayoutPanel.TabIndex = 1;
			// 
			// tlsParametersGroupBox
			// 
			this.tlsParametersGroupBox.AutoSize = true;
			this.tlsParametersGroupBox.Controls.Add(this.tlsParametersTableLayoutPanel);
			this.tlsParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Top;
			this.tlsParametersGroupBox.Location = new System.Drawing.Point(323, 3);
			this.tlsParametersGroupBox.Name = "tlsParametersGroupBox";
			this.tlsParametersGroupBox.Size = new System.Drawing.Size(314, 187);
			this.tlsParametersGroupBox.TabIndex = 2;
			this.tlsParametersGroupBox.TabStop = false;
			this.tlsParametersGroupBox.Text = "Reader Services TLS parameters";
			// 
			// tlsParametersTableLayoutPanel
			// 
			this.tlsParametersTableLayoutPanel.AutoSize = true;
			this.tlsParametersTableLayoutPanel.ColumnCount = 2;
			this.tlsParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.tlsParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tlsParametersTableLayoutPanel.Controls.Add(this.tlsEnabledCheckBox, 0, 0);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.tlsMutualAuthenticationEnabledCheckBox, 0, 1);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.tlsKeyLabel, 0, 2);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.tlsKeyTextBox, 1, 2);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.tlsKeyPasswordLabel, 0, 3);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.tlsKeyPasswordTextBox, 1, 3);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.browseButton, 0, 4);
			this.tlsParametersTableLayoutPanel.Controls.Add(this.generateButton, 0, 5);
			this.tlsParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsParametersTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
			this.tlsParametersTableLayoutPanel.Name = "tlsParametersTableLayoutPanel";
			this.tlsParametersTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
			this.tlsParametersTableLayoutPanel.RowCount = 6;
			this.tlsParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tlsParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tlsParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tlsParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tlsParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tlsParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tlsParametersTableLayoutPanel.Size = new System.Drawing.Size(308, 168);
			this.tlsParametersTableLayoutPanel.TabIndex = 0;
			// 
			// tlsEnabledCheckBox
			// 
			this.tlsEnabledCheckBox.AutoSize = true;
			this.tlsParametersTableLayoutPanel.SetColumnSpan(this.tlsEnabledCheckBox, 2);
			this.tlsEnabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsEnabledCheckBox.Location = new System.Drawing.Point(33, 6);
			this.tlsEnabledCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
			this.tlsEnabledCheckBox.Name = "tlsEnabledCheckBox";
			this.tlsEnabledCheckBox.Size = new System.Drawing.Size(242, 20);
			this.tlsEnabledCheckBox.TabIndex = 0;
			this.tlsEnabledCheckBox.Text = "Enable TLS encryption";
			this.tlsEnabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.tlsEnabledCheckBox.UseVisualStyleBackColor = true;
			this.tlsEnabledCheckBox.CheckedChanged += new System.EventHandler(this.tlsEnabledCheckBox_CheckedChanged);
			// 
			// tlsMutualAuthenticationEnabledCheckBox
			// 
			this.tlsMutualAuthenticationEnabledCheckBox.AutoSize = true;
			this.tlsParametersTableLayoutPanel.SetColumnSpan(this.tlsMutualAuthenticationEnabledCheckBox, 2);
			this.tlsMutualAuthenticationEnabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsMutualAuthenticationEnabledCheckBox.Location = new System.Drawing.Point(33, 32);
			this.tlsMutualAuthenticationEnabledCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
			this.tlsMutualAuthenticationEnabledCheckBox.Name = "tlsMutualAuthenticationEnabledCheckBox";
			this.tlsMutualAuthenticationEnabledCheckBox.Size = new System.Drawing.Size(242, 20);
			this.tlsMutualAuthenticationEnabledCheckBox.TabIndex = 1;
			this.tlsMutualAuthenticationEnabledCheckBox.Text = "Enable TLS client mutual authentication";
			this.tlsMutualAuthenticationEnabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.tlsMutualAuthenticationEnabledCheckBox.UseVisualStyleBackColor = true;
			this.tlsMutualAuthenticationEnabledCheckBox.CheckedChanged += new System.EventHandler(this.tlsMutualAuthenticationEnabledCheckBox_CheckedChanged);
			// 
			// tlsKeyLabel
			// 
			this.tlsKeyLabel.AutoSize = true;
			this.tlsKeyLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsKeyLabel.Location = new System.Drawing.Point(30, 55);
			this.tlsKeyLabel.Margin = new System.Windows.Forms.Padding(0);
			this.tlsKeyLabel.Name = "tlsKeyLabel";
			this.tlsKeyLabel.Size = new System.Drawing.Size(95, 26);
			this.tlsKeyLabel.TabIndex = 2;
			this.tlsKeyLabel.Text = "TLS key";
			this.tlsKeyLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// tlsKeyTextBox
			// 
			this.tlsKeyTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsKeyTextBox.Location = new System.Drawing.Point(128, 58);
			this.tlsKeyTextBox.Name = "tlsKeyTextBox";
			this.tlsKeyTextBox.Size = new System.Drawing.Size(147, 20);
			this.tlsKeyTextBox.TabIndex = 3;
			this.tlsKeyTextBox.TextChanged += new System.EventHandler(this.tlsKeyTextBox_TextChanged);
			// 
			// tlsKeyPasswordLabel
			// 
			this.tlsKeyPasswordLabel.AutoSize = true;
			this.tlsKeyPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsKeyPasswordLabel.Location = new System.Drawing.Point(30, 81);
			this.tlsKeyPasswordLabel.Margin = new System.Windows.Forms.Padding(0);
			this.tlsKeyPasswordLabel.Name = "tlsKeyPasswordLabel";
			this.tlsKeyPasswordLabel.Size = new System.Drawing.Size(95, 26);
			this.tlsKeyPasswordLabel.TabIndex = 4;
			this.tlsKeyPasswordLabel.Text = "TLS key password";
			this.tlsKeyPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// tlsKeyPasswordTextBox
			// 
			this.tlsKeyPasswordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tlsKeyPasswordTextBox.Location = new System.Drawing.Point(128, 84);
			this.tlsKeyPasswordTextBox.Name = "tlsKeyPasswordTextBox";
			this.tlsKeyPasswordTextBox.Size = new System.Drawing.Size(147, 20);
			this.tlsKeyPasswordTextBox.TabIndex = 5;
			this.tlsKeyPasswordTextBox.UseSystemPasswordChar = true;
			this.tlsKeyPasswordTextBox.TextChanged += new System.EventHandler(this.tlsKeyPasswordTextBox_TextChanged);
			// 
			// browseButton
			// 
			this.tlsParametersTableLayoutPanel.SetColumnSpan(this.browseButton, 2);
			this.browseButton.Dock = System.Windows.Forms.DockStyle.Fill;
			this.browseButton.Location = new System.Drawing.Point(33, 110);
			this.browseButton.Name = "browseButton";
			this.browseButton.Size = new System.Drawing.Size(242, 23);
			this.browseButton.TabIndex = 6;
			this.browseButton.Text = "Browse filesystem for TLS key file...";
			this.browseButton.UseVisualStyleBackColor = true;
			this.browseButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// generateButton
			// 
			this.tlsParametersTableLayoutPanel.SetColumnSpan(this.generateButton, 2);
			this.generateButton.Dock = System.Windows.Forms.DockStyle.Fill;
			this.generateButton.Location = new System.Drawing.Point(33, 139);
			this.generateButton.Name = "generateButton";
			this.generateButton.Size = new System.Drawing.Size(242, 23);
			this.generateButton.TabIndex = 7;
			this.generateButton.Text = "Generate TLS key file...";
			this.generateButton.UseVisualStyleBackColor = true;
			this.generateButton.Click += new System.EventHandler(this.generateButton_Click);
			// 
			// serviceParametersGroupBox
			// 
			this.serviceParametersGroupBox.AutoSize = true;
			this.serviceParametersGroupBox.Controls.Add(this.serviceParametersTableLayoutPanel);
			this.serviceParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.serviceParametersGroupBox.Location = new System.Drawing.Point(3, 3);
			this.serviceParametersGroupBox.Name = "serviceParametersGroupBox";
			this.serviceParametersGroupBox.Size = new System.Drawing.Size(314, 187);
			this.serviceParametersGroupBox.TabIndex = 1;
			this.serviceParametersGroupBox.TabStop = false;
			this.serviceParametersGroupBox.Text = "Service parameters";
			// 
			// serviceParametersTableLayoutPanel
			// 
			this.serviceParametersTableLayoutPanel.AutoSize = true;
			this.serviceParametersTableLayoutPanel.ColumnCount = 3;
			this.serviceParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.serviceParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.serviceParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.serviceParametersTableLayoutPanel.Controls.Add(this.alwaysValidateCredentialsCheckBox, 0, 4);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.pamApiPortTextBox, 2, 3);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.pamApiPortLabel, 1, 3);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.pamApiEnabledCheckBox, 0, 3);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.xmlRpcApiEnabledCheckBox, 0, 0);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.javelinApiPortTextBox, 2, 2);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.xmlRpcApiPortLabel, 1, 0);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.javelinApiPortLabel, 1, 2);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.xmlRpcApiPortTextBox, 2, 0);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.javelinApiEnabledCheckBox, 0, 2);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.binaryApiPortTextBox, 2, 1);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.binaryApiEnabledCheckBox, 0, 1);
			this.serviceParametersTableLayoutPanel.Controls.Add(this.binaryApiPortLabel, 1, 1);
			this.serviceParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.serviceParametersTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
			this.serviceParametersTableLayoutPanel.Name = "serviceParametersTableLayoutPanel";
			this.serviceParametersTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
			this.serviceParametersTableLayoutPanel.RowCount = 6;
			this.serviceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.serviceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.serviceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.serviceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.serviceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.serviceParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.serviceParametersTableLayoutPanel.Size = new System.Drawing.Size(308, 168);
			this.serviceParametersTableLayoutPanel.TabIndex = 0;
			// 
			// alwaysValidateCredentialsCheckBox
			// 
			this.alwaysValidateCredentialsCheckBox.AutoSize = true;
			this.serviceParametersTableLayoutPanel.SetColumnSpan(this.alwaysValidateCredentialsCheckBox, 3);
			this.alwaysValidateCredentialsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.alwaysValidateCredentialsCheckBox.Location = new System.Drawing.Point(33, 110);
			this.alwaysValidateCredentialsCheckBox.MinimumSize = new System.Drawing.Size(0, 20);
			this.alwaysValidateCredentialsCheckBox.Name = "alwaysValidateCredentialsCheckBox";
			this.alwaysValidateCredentialsCheckBox.Size = new System.Drawing.Size(242, 20);
			this.alwaysValidateCredentialsCheckBox.TabIndex = 12;
			this.alwaysValidateCredentialsCheckBox.Text = "Always validate credentials";
			this.alwaysValidateCredentialsCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.alwaysValidateCredentialsCheckBox.UseVisualStyleBackColor = true;
			this.alwaysValidateCredentialsCheckBox.CheckedChanged += new System.EventHandler(this.alwaysValidateCredentialsCheckBox_CheckedChanged);
			// 
			// pamApiPortTextBox
			// 
			this.pamApiPortTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pamApiPortTextBox.Location = new System.Drawing.Point(225, 84);
			this.pamApiPortTextBox.Name = "pamApiPortTextBox";
			this.pamApiPortTextBox.Size = new System.Drawing.Size(50, 20);
			this.pamApiPortTextBox.TabIndex = 11;
			this.pamApiPortTextBox.Text = "0";
			this.pamApiPortTextBox.TextChanged += new System.EventHandler(this.pamApiPortTextBox_TextChanged);
			this.pamApiPortTextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.pamApiPortTextBox_KeyPress);
			// 
			// pamApiPortLabel
			// 
			this.pamApiPortLabel.AutoSize = true;
			this.pamApiPortLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pamApiPortLabel.Location = new System.Drawing.Point(196, 81);
			this.pamApiPortLabel.Margin = new System.Windows.Forms.Padding(0);
			this.pamApiPortLabel.Name = "pamApiPortLabel";
			this.pamApiPortLabel.Size = new System.Drawing.Size(26, 26);
			this.pamApiPortLabel.TabIndex = 10;
			this.pamApiPortLabel.Text = "Port";
			this.pamApiPortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// pamApiEnabledCheckBox
			// 
			this.pamApiEnabledCheckBox.AutoSize = true;
			this.pamApiEnabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pamApiEnabledCheckBox.Location = new System.Drawing.Point(33, 84);
			this.pamApiEnabledCheckBox.Name = "pamApiEnabledCheckBox";
			this.pamApiEnabledCheckBox.Size = new System.Drawing.Size(160, 20);
			this.pamApiEnabledCheckBox.TabIndex = 9;
			this.pamApiEnabledCheckBox.Text = "Enable PAM 4 API";
			this.pamApiEnabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.pamApiEnabledCheckBox.UseVisualStyleBackColor = true;
			this.pamApiEnabledCheckBox.CheckedChanged += new System.EventHandler(this.pamApiEnabledCheckBox_CheckedChanged);
			// 
			// xmlRpcApiEnabledCheckBox
			// 
			this.xmlRpcApiEnabledCheckBox.AutoSize = true;
			this.xmlRpcApiEnabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.xmlRpcApiEnabledCheckBox.Location = new System.Drawing.Point(33, 6);
			this.xmlRpcApiEnabledCheckBox.Name = "xmlRpcApiEnabledCheckBox";
			this.xmlRpcApiEnabledCheckBox.Size = new System.Drawing.Size(160, 20);
			this.xmlRpcApiEnabledCheckBox.TabIndex = 0;
			this.xmlRpcApiEnabledCheckBox.Text = "Enable XML-RPC API";
			this.xmlRpcApiEnabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.xmlRpcApiEnabledCheckBox.UseVisualStyleBackColor = true;
			this.xmlRpcApiEnabledCheckBox.CheckedChanged += new System.EventHandler(this.xmlRpcApiEnabledCheckBox_CheckedChanged);
			// 
			// javelinApiPortTextBox
			// 
			this.javelinApiPortTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.javelinApiPortTextBox.Location = new System.Drawing.Point(225, 58);
			this.javelinApiPortTextBox.Name = "javelinApiPortTextBox";
			this.javelinApiPortTextBox.Size = new System.Drawing.Size(50, 20);
			this.javelinApiPortTextBox.TabIndex = 8;
			this.javelinApiPortTextBox.Text = "0";
			this.javelinApiPortTextBox.TextChanged += new System.EventHandler(this.javelinApiPortTextBox_TextChanged);
			this.javelinApiPortTextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.javelinApiPortTextBox_KeyPress);
			// 
			// xmlRpcApiPortLabel
			// 
			this.xmlRpcApiPortLabel.AutoSize = true;
			this.xmlRpcApiPortLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.xmlRpcApiPortLabel.Location = new System.Drawing.Point(196, 3);
			this.xmlRpcApiPortLabel.Margin = new System.Windows.Forms.Padding(0);
			this.xmlRpcApiPortLabel.Name = "xmlRpcApiPortLabel";
			this.xmlRpcApiPortLabel.Size = new System.Drawing.Size(26, 26);
			this.xmlRpcApiPortLabel.TabIndex = 1;
			this.xmlRpcApiPortLabel.Text = "Port";
			this.xmlRpcApiPortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// javelinApiPortLabel
			// 
			this.javelinApiPortLabel.AutoSize = true;
			this.javelinApiPortLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.javelinApiPortLabel.Location = new System.Drawing.Point(196, 55);
			this.javelinApiPortLabel.Margin = new System.Windows.Forms.Padding(0);
			this.javelinApiPortLabel.Name = "javelinApiPortLabel";
			this.javelinApiPortLabel.Size = new System.Drawing.Size(26, 26);
			this.javelinApiPortLabel.TabIndex = 7;
			this.javelinApiPortLabel.Text = "Port";
			this.javelinApiPortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// xmlRpcApiPortTextBox
			// 
			this.xmlRpcApiPortTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.xmlRpcApiPortTextBox.Location = new System.Drawing.Point(225, 6);
			this.xmlRpcApiPortTextBox.Name = "xmlRpcApiPortTextBox";
			this.xmlRpcApiPortTextBox.Size = new System.Drawing.Size(50, 20);
			this.xmlRpcApiPortTextBox.TabIndex = 2;
			this.xmlRpcApiPortTextBox.Text = "0";
			this.xmlRpcApiPortTextBox.TextChanged += new System.EventHandler(this.xmlRpcApiPortTextBox_TextChanged);
			this.xmlRpcApiPortTextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.xmlRpcApiPortTextBox_KeyPress);
			// 
			// javelinApiEnabledCheckBox
			// 
			this.javelinApiEnabledCheckBox.AutoSize = true;
			this.javelinApiEnabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.javelinApiEnabledCheckBox.Location = new System.Drawing.Point(33, 58);
			this.javelinApiEnabledCheckBox.Name = "javelinApiEnabledCheckBox";
			this.javelinApiEnabledCheckBox.Size = new System.Drawing.Size(160, 20);
			this.javelinApiEnabledCheckBox.TabIndex = 6;
			this.javelinApiEnabledCheckBox.Text = "Enable PAM 5 API";
			this.javelinApiEnabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.javelinApiEnabledCheckBox.UseVisualStyleBackColor = true;
			this.javelinApiEnabledCheckBox.CheckedChanged += new System.EventHandler(this.javelinApiEnabledCheckBox_CheckedChanged);
			// 
			// binaryApiPortTextBox
			// 
			this.binaryApiPortTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.binaryApiPortTextBox.Location = new System.Drawing.Point(225, 32);
			this.binaryApiPortTextBox.Name = "binaryApiPortTextBox";
			this.binaryApiPortTextBox.Size = new System.Drawing.Size(50, 20);
			this.binaryApiPortTextBox.TabIndex = 5;
			this.binaryApiPortTextBox.Text = "0";
			this.binaryApiPortTextBox.TextChanged += new System.EventHandler(this.binaryApiPortTextBox_TextChanged);
			this.binaryApiPortTextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.binaryApiPortTextBox_KeyPress);
			// 
			// binaryApiEnabledCheckBox
			// 
			this.binaryApiEnabledCheckBox.AutoSize = true;
			this.binaryApiEnabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.binaryApiEnabledCheckBox.Location = new System.Drawing.Point(33, 32);
			this.binaryApiEnabledCheckBox.Name = "binaryApiEnabledCheckBox";
			this.binaryApiEnabledCheckBox.Size = new System.Drawing.Size(160, 20);
			this.binaryApiEnabledCheckBox.TabIndex = 3;
			this.binaryApiEnabledCheckBox.Text = "Enable Binary API";
			this.binaryApiEnabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
			this.binaryApiEnabledCheckBox.UseVisualStyleBackColor = true;
			this.binaryApiEnabledCheckBox.CheckedChanged += new System.EventHandler(this.binaryApiEnabledCheckBox_CheckedChanged);
			// 
			// binaryApiPortLabel
			// 
			this.binaryApiPortLabel.AutoSize = true;
			this.binaryApiPortLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.binaryApiPortLabel.Location = new System.Drawing.Point(196, 29);
			this.binaryApiPortLabel.Margin = new System.Windows.Forms.Padding(0);
			this.binaryApiPortLabel.Name = "binaryApiPortLabel";
			this.binaryApiPortLabel.Size = new System.Drawing.Size(26, 26);
			this.binaryApiPortLabel.TabIndex = 4;
			this.binaryApiPortLabel.Text = "Port";
			this.binaryApiPortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// ReaderServicesClientListControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.mainTableLayoutPanel);
			this.DoubleBuffered = true;
			this.Name = "ReaderServicesClientListControl";
			this.Size = new System.Drawing.Size(640, 640);
			this.Load += new System.EventHandler(this.ReaderServicesClientsControl_Load);
			this.rsClientsGroupBox.ResumeLayout(false);
			this.rsClientsGroupBox.PerformLayout();
			this.rsClientsTableLayoutPanel.ResumeLayout(false);
			this.rsClientsTableLayoutPanel.PerformLayout();
			this.mainTableLayoutPanel.ResumeLayout(false);
			this.mainTableLayoutPanel.PerformLayout();
			this.tlsParametersGroupBox.ResumeLayout(false);
			this.tlsParametersGroupBox.PerformLayout();
			this.tlsParametersTableLayoutPanel.ResumeLayout(false);
			this.tlsParametersTableLayoutPanel.PerformLayout();
			this.serviceParametersGroupBox.ResumeLayout(false);
			this.serviceParametersGroupBox.PerformLayout();
			this.serviceParametersTableLayoutPanel.ResumeLayout(false);
			this.serviceParametersTableLayoutPanel.PerformLayout();
			this.ResumeLayout(false);

		}

		#endregion

		private System.Windows.Forms.GroupBox rsClientsGroupBox;
		private System.Windows.Forms.TableLayoutPanel rsClientsTableLayoutPanel;
		private System.Windows.Forms.ListView rsClientsListView;
		private System.Windows.Forms.ColumnHeader rsClientsListViewDescriptionColumnHeader;
		private System.Windows.Forms.ColumnHeader rsClientsListViewIpAddressColumnHeader;
		private System.Windows.Forms.ColumnHeader rsClientsListViewPacsConnectorColumnHeader;
		private System.Windows.Forms.ColumnHeader rsClientsListViewAssuranceProfileColumnHeader;
		private System.Windows.Forms.ColumnHeader rsClientsListViewPassageColumnHeader;
		private System.Windows.Forms.Button addButton;
		private System.Windows.Forms.Button removeButton;
		private System.Windows.Forms.Button modifyButton;
		private System.Windows.Forms.Label rsClientLicensesLabel;
		private System.Windows.Forms.TableLayoutPanel mainTableLayoutPanel;
		private System.Windows.Forms.GroupBox serviceParametersGroupBox;
		private System.Windows.Forms.TableLayoutPanel serviceParametersTableLayoutPanel;
		private System.Windows.Forms.TextBox pamApiPortTextBox;
		private System.Windows.Forms.Label pamApiPortLabel;
		private System.Windows.Forms.CheckBox pamApiEnabledCheckBox;
		private System.Windows.Forms.CheckBox xmlRpcApiEnabledCheckBox;
		private System.Windows.Forms.TextBox javelinApiPortTextBox;
		private System.Windows.Forms.Label xmlRpcApiPortLabel;
		private System.Windows.Forms.Label javelinApiPortLabel;
		private System.Windows.Forms.TextBox xmlRpcApiPortTextBox;
		private System.Windows.Forms.CheckBox javelinApiEnabledCheckBox;
		private System.Windows.Forms.TextBox binaryApiPortTextBox;
		private System.Windows.Forms.CheckBox binaryApiEnabledCheckBox;
		private System.Windows.Forms.Label binaryApiPortLabel;
		private System.Windows.Forms.GroupBox tlsParametersGroupBox;
		private System.Windows.Forms.TableLayoutPanel tlsParametersTableLayoutPanel;
		private System.Windows.Forms.CheckBox tlsEnabledCheckBox;
		private System.Windows.Forms.CheckBox tlsMutualAuthenticationEnabledCheckBox;
		private System.Windows.Forms.Label tlsKeyLabel;
		private System.Windows.Forms.TextBox tlsKeyTextBox;
		private System.Windows.Forms.Label tlsKeyPasswordLabel;
		private System.Windows.Forms.TextBox tlsKeyPasswordTextBox;
		private System.Windows.Forms.Button browseButton;
		private System.Windows.Forms.Button generateButton;
		private System.Windows.Forms.CheckBox alwaysValidateCredentialsCheckBox;
	}
}
