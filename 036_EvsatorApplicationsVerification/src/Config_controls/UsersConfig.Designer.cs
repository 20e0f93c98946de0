namespace Evsator.Applications.Verification.Config_controls
{
	partial class UsersConfig
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if( disposing && components != null ) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.clearButton = new System.Windows.Forms.Button();
			this.verifyPasswordTextBox = new System.Windows.Forms.TextBox();
			this.verifyPasswordLabel = new System.Windows.Forms.Label();
			this.passwordTextBox = new System.Windows.Forms.TextBox();
			this.nameLabel = new System.Windows.Forms.Label();
			this.createButton = new System.Windows.Forms.Button();
			this.listViewUsers = new System.Windows.Forms.ListView();
			this.userIdColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.nameColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.roleColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.fingerprintsColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.pivCheckColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.omniCheckColumnHeader = new System.Windows.Forms.ColumnHeader();
			this.usersContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.removeUserToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.exportSelectedUsersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.importUsersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.userRoleLabel = new System.Windows.Forms.Label();
			this.userRoleComboBox = new System.Windows.Forms.ComboBox();
			this.userIdTextBox = new System.Windows.Forms.TextBox();
			this.userIdLabel = new System.Windows.Forms.Label();
			this.notesTextBox = new System.Windows.Forms.TextBox();
			this.notesLabel = new System.Windows.Forms.Label();
			this.nameTextBox = new System.Windows.Forms.TextBox();
			this.passwordLabel = new System.Windows.Forms.Label();
			this.ssoCheckBox = new System.Windows.Forms.CheckBox();
			this.pivCheckCheckBox = new System.Windows.Forms.CheckBox();
			this.omniCheckCheckBox = new System.Windows.Forms.CheckBox();
			this.usersGroupBox = new System.Windows.Forms.GroupBox();
			this.verifyPasswordPictureBox = new System.Windows.Forms.PictureBox();
			this.passwordPictureBox = new System.Windows.Forms.PictureBox();
			this.applicationOptionsLabel = new System.Windows.Forms.Label();
			this.toolTip = new System.Windows.Forms.ToolTip(this.components);
			this.usersContextMenuStrip.SuspendLayout();
			this.usersGroupBox.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.verifyPasswordPictureBox)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.passwordPictureBox)).BeginInit();
			this.SuspendLayout();
			// 
			// clearButton
			// 
			this.clearButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.clearButton.Location = new System.Drawing.Point(494, 440);
			this.clearButton.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.clearButton.Name = "clearButton";
			this.clearButton.Size = new System.Drawing.Size(100, 23);
			this.clearButton.TabIndex = 18;
			this.clearButton.Text = "Clear";
			this.clearButton.UseVisualStyleBackColor = true;
			this.clearButton.Click += new System.EventHandler(this.clearButton_Click);
			// 
			// verifyPasswordTextBox
			// 
			this.verifyPasswordTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.verifyPasswordTextBox.Location = new System.Drawing.Point(135, 392);
			this.verifyPasswordTextBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.verifyPasswordTextBox.MaxLength = 128;
			this.verifyPasswordTextBox.Name = "verifyPasswordTextBox";
			this.verifyPasswordTextBox.PasswordChar = '*';
			this.verifyPasswordTextBox.Size = new System.Drawing.Size(459, 20);
			this.verifyPasswordTextBox.TabIndex = 14;
			this.verifyPasswordTextBox.TextChanged += new System.EventHandler(this.verifyPasswordTextBox_TextChanged);
			// 
			// verifyPasswordLabel
			// 
			this.verifyPasswordLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.verifyPasswordLabel.AutoSize = true;
			this.verifyPasswordLabel.Location = new System.Drawing.Point(31, 395);
			this.verifyPasswordLabel.Name = "verifyPasswordLabel";
			this.verifyPasswordLabel.Size = new System.Drawing.Size(81, 13);
			this.verifyPasswordLabel.TabIndex = 13;
			this.verifyPasswordLabel.Text = "Verify password";
			// 
			// passwordTextBox
			// 
			this.passwordTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.passwordTextBox.Location = new System.Drawing.Point(135, 368);
			this.passwordTextBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.passwordTextBox.MaxLength = 128;
			this.passwordTextBox.Name = "passwordTextBox";
			this.passwordTextBox.PasswordChar = '*';
			this.passwordTextBox.Size = new System.Drawing.Size(459, 20);
			this.passwordTextBox.TabIndex = 12;
			this.passwordTextBox.TextChanged += new System.EventHandler(this.passwordTextBox_TextChanged);
			// 
			// nameLabel
			// 
			this.nameLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.nameLabel.AutoSize = true;
			this.nameLabel.Location = new System.Drawing.Point(31, 293);
			this.nameLabel.Name = "nameLabel";
			this.nameLabel.Size = new System.Drawing.Size(35, 13);
			this.nameLabel.TabIndex = 4;
			this.nameLabel.Text = "Name";
			// 
			// createButton
			// 
			this.createButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.createButton.Location = new System.Drawing.Point(388, 440);
			this.createButton.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.createButton.Name = "createButton";
			this.createButton.Size = new System.Drawing.Size(100, 23);
			this.createButton.TabIndex = 17;
			this.createButton.Text = "Create";
			this.createButton.UseVisualStyleBackColor = true;
			this.createButton.Click += new System.EventHandler(this.createButton_Click);
			// 
			// listViewUsers
			// 
			this.listViewUsers.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.listViewUsers.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
				this.userIdColumnHeader,
				this.nameColumnHeader,
				this.roleColumnHeader,
				this.fingerprintsColumnHeader,
				this.pivCheckColumnHeader,
				this.omniCheckColumnHeader});
			this.listViewUsers.ContextMenuStrip = this.usersContextMenuStrip;
			this.listViewUsers.FullRowSelect = true;
			this.listViewUsers.GridLines = true;
			this.listViewUsers.HideSelection = false;
			this.listViewUsers.Location = new System.Drawing.Point(34, 18);
			this.listViewUsers.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.listViewUsers.MultiSelect = false;
			this.listViewUsers.Name = "listViewUsers";
			this.listViewUsers.Size = new System.Drawing.Size(560, 244);
			this.listViewUsers.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listViewUsers.TabIndex = 0;
			this.toolTip.SetToolTip(this.listViewUsers, "Right-click for additional options.");
			this.listViewUsers.UseCompatibleStateImageBehavior = false;
			this.listViewUsers.View = System.Windows.Forms.View.Details;
			this.listViewUsers.SelectedIndexChanged += new System.EventHandler(this.listViewUsers_SelectedIndexChanged);
			this.listViewUsers.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.listViewUsers_ColumnClick);
			// 
			// userIdColumnHeader
			// 
			this.userIdColumnHeader.Text = "User ID";
			this.userIdColumnHeader.Width = 100;
			// 
			// nameColumnHeader
			// 
			this.nameColumnHeader.Text = "Name";
			this.nameColumnHeader.Width = 100;
			// 
			// roleColumnHeader
			// 
			this.roleColumnHeader.Text = "Role";
			this.roleColumnHeader.Width = 100;
			// 
			// fingerprintsColumnHeader
			// 
			this.fingerprintsColumnHeader.Text = "Fingerprints";
			this.fingerprintsColumnHeader.Width = 68;
			// 
			// pivCheckColumnHeader
			// 
			this.pivCheckColumnHeader.Text = "Workstation";
			// 
			// omniCheckColumnHeader
			// 
			this.omniCheckColumnHeader.Text = "Mobile";
			this.omniCheckColumnHeader.Width = 75;
			// 
			// usersContextMenuStrip
			// 
			this.usersContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.removeUserToolStripMenuItem,
				this.exportSelectedUsersToolStripMenuItem,
				this.importUsersToolStripMenuItem});
			this.usersContextMenuStrip.Name = "usersContextMenuStrip";
			this.usersContextMenuStrip.Size = new System.Drawing.Size(151, 70);
			// 
			// removeUserToolStripMenuItem
			// 
			this.removeUserToolStripMenuItem.Name = "removeUserToolStripMenuItem";
			this.removeUserToolStripMenuItem.Size = new System.Drawing.Size(150, 22);
			this.removeUserToolStripMenuItem.Text = "Remove User";
			this.removeUserToolStripMenuItem.Click += new System.EventHandler(this.removeUserToolStripMenuItem_Click);
			// 
			// exportSelectedUsersToolStripMenuItem
			// 
			this.exportSelectedUsersToolStripMenuItem.Name = "exportSelectedUsersToolStripMenuItem";
			this.exportSelectedUsersToolStripMenuItem.Size = new System.Drawing.Size(150, 22);
			this.exportSelectedUsersToolStripMenuItem.Text = "Export Users...";
			this.exportSelectedUsersToolStripMenuItem.Click += new System.EventHandler(this.exportSelectedUsersToolStripMenuItem_Click);
			// 
			// importUsersToolStripMenuItem
			// 
			this.importUsersToolStripMenuItem.Name = "importUsersToolStripMenuItem";
			this.importUsersToolStripMenuItem.Size = new System.Drawing.Size(150, 22);
			this.importUsersToolStripMenuItem.Text = "Import Users...";
			this.importUsersToolStripMenuItem.Click += new System.EventHandler(this.importUsersToolStripMenuItem_Click);
			// 
			// userRoleLabel
			// 
			this.userRoleLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.userRoleLabel.AutoSize = true;
			this.userRoleLabel.Location = new System.Drawing.Point(31, 317);
			this.userRoleLabel.Name = "userRoleLabel";
			this.userRoleLabel.Size = new System.Drawing.Size(49, 13);
			this.userRoleLabel.TabIndex = 6;
			this.userRoleLabel.Text = "User role";
			// 
			// userRoleComboBox
			// 
			this.userRoleComboBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.userRoleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.userRoleComboBox.FormattingEnabled = true;
			this.userRoleComboBox.Items.AddRange(new object[] {
				"Operator",
				"Administrator"});
			this.userRoleComboBox.Location = new System.Drawing.Point(135, 314);
			this.userRoleComboBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.userRoleComboBox.Name = "userRoleComboBox";
			this.userRoleComboBox.Size = new System.Drawing.Size(459, 21);
			this.userRoleComboBox.TabIndex = 7;
			this.userRoleComboBox.SelectedIndexChanged += new System.EventHandler(this.userRoleComboBox_SelectedIndexChanged);
			// 
			// userIdTextBox
			// 
			this.userIdTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.userIdTextBox.Location = new System.Drawing.Point(135, 266);
			this.userIdTextBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.userIdTextBox.Name = "userIdTextBox";
			this.userIdTextBox.Size = new System.Drawing.Size(315, 20);
			this.userIdTextBox.TabIndex = 2;
			this.userIdTextBox.TextChanged += new System.EventHandler(this.userIdTextBox_TextChanged);
			// 
			// userIdLabel
			// 
			this.userIdLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.userIdLabel.AutoSize = true;
			this.userIdLabel.Location = new System.Drawing.Point(31, 269);
			this.userIdLabel.Name = "userIdLabel";
			this.userIdLabel.Size = new System.Drawing.Size(43, 13);
			this.userIdLabel.TabIndex = 1;
			this.userIdLabel.Text = "User ID";
			// 
			// notesTextBox
			// 
			this.notesTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.notesTextBox.Location = new System.Drawing.Point(135, 416);
			this.notesTextBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.notesTextBox.MaxLength = 255;
			this.notesTextBox.Name = "notesTextBox";
			this.notesTextBox.Size = new System.Drawing.Size(459, 20);
			this.notesTextBox.TabIndex = 16;
			this.notesTextBox.TextChanged += new System.EventHandler(this.notesTextBox_TextChanged);
			// 
			// notesLabel
			// 
			this.notesLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.notesLabel.AutoSize = true;
			this.notesLabel.Location = new System.Drawing.Point(31, 419);
			this.notesLabel.Name = "notesLabel";
			this.notesLabel.Size = new System.Drawing.Size(35, 13);
			this.notesLabel.TabIndex = 15;
			this.notesLabel.Text = "Notes";
			// 
			// nameTextBox
			// 
			this.nameTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.nameTextBox.Location = new System.Drawing.Point(135, 290);
			this.nameTextBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.nameTextBox.Name = "nameTextBox";
			this.nameTextBox.Size = new System.Drawing.Size(459, 20);
			this.nameTextBox.TabIndex = 5;
			this.nameTextBox.TextChanged += new System.EventHandler(this.nameTextBox_TextChanged);
			// 
			// passwordLabel
			// 
			this.passwordLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.passwordLabel.AutoSize = true;
			this.passwordLabel.Location = new System.Drawing.Point(31, 371);
			this.passwordLabel.Name = "passwordLabel";
			this.passwordLabel.Size = new System.Drawing.Size(53, 13);
			this.passwordLabel.TabIndex = 11;
			this.passwordLabel.Text = "Password";
			// 
			// ssoCheckBox
			// 
			this.ssoCheckBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.ssoCheckBox.AutoSize = true;
			this.ssoCheckBox.Enabled = false;
			this.ssoCheckBox.Location = new System.Drawing.Point(456, 268);
			this.ssoCheckBox.Name = "ssoCheckBox";
			this.ssoCheckBox.Size = new System.Drawing.Size(138, 17);
			this.ssoCheckBox.TabIndex = 3;
			this.ssoCheckBox.Text = "Single Sign-On Enabled";
			this.ssoCheckBox.UseVisualStyleBackColor = true;
			// 
			// pivCheckCheckBox
			// 
			this.pivCheckCheckBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.pivCheckCheckBox.AutoSize = true;
			this.pivCheckCheckBox.Checked = true;
			this.pivCheckCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
			this.pivCheckCheckBox.Location = new System.Drawing.Point(135, 344);
			this.pivCheckCheckBox.Name = "pivCheckCheckBox";
			this.pivCheckCheckBox.Size = new System.Drawing.Size(74, 17);
			this.pivCheckCheckBox.TabIndex = 9;
			this.pivCheckCheckBox.Text = "Workstation";
			this.pivCheckCheckBox.UseVisualStyleBackColor = true;
			this.pivCheckCheckBox.CheckedChanged += new System.EventHandler(this.pivCheckCheckBox_CheckedChanged);
			// 
			// omniCheckCheckBox
			// 
			this.omniCheckCheckBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.omniCheckCheckBox.AutoSize = true;
			this.omniCheckCheckBox.Checked = true;
			this.omniCheckCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
			this.omniCheckCheckBox.Location = new System.Drawing.Point(215, 344);
			this.omniCheckCheckBox.Name = "omniCheckCheckBox";
			this.omniCheckCheckBox.Size = new System.Drawing.Size(85, 17);
			this.omniCheckCheckBox.TabIndex = 10;
			this.omniCheckCheckBox.Text = "Mobile";
			this.omniCheckCheckBox.UseVisualStyleBackColor = true;
			this.omniCheckCheckBox.CheckedChanged += new System.EventHandler(this.omniCheckCheckBox_CheckedChanged);
			// 
			// usersGroupBox
			// 
			this.usersGroupBox.Controls.Add(this.verifyPasswordPictureBox);
			this.usersGroupBox.Controls.Add(this.passwordPictureBox);
			this.usersGroupBox.Controls.Add(this.applicationOptionsLabel);
			this.usersGroupBox.Controls.Add(this.omniCheckCheckBox);
			this.usersGroupBox.Controls.Add(this.pivCheckCheckBox);
			this.usersGroupBox.Controls.Add(this.listViewUsers);
			this.usersGroupBox.Controls.Add(this.clearButton);
			this.usersGroupBox.Controls.Add(this.createButton);
			this.usersGroupBox.Controls.Add(this.userIdLabel);
			this.usersGroupBox.Controls.Add(this.userIdTextBox);
			this.usersGroupBox.Controls.Add(this.passwordLabel);
			this.usersGroupBox.Controls.Add(this.passwordTextBox);
			this.usersGroupBox.Controls.Add(this.verifyPasswordLabel);
			this.usersGroupBox.Controls.Add(this.verifyPasswordTextBox);
			this.usersGroupBox.Controls.Add(this.ssoCheckBox);
			this.usersGroupBox.Controls.Add(this.nameLabel);
			this.usersGroupBox.Controls.Add(this.userRoleComboBox);
			this.usersGroupBox.Controls.Add(this.userRoleLabel);
			this.usersGroupBox.Controls.Add(this.notesTextBox);
			this.usersGroupBox.Controls.Add(this.nameTextBox);
			this.usersGroupBox.Controls.Add(this.notesLabel);
			this.usersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.usersGroupBox.Location = new System.Drawing.Point(3, 3);
			this.usersGroupBox.Margin = new System.Windows.Forms.Padding(0);
			this.usersGroupBox.Name = "usersGroupBox";
			this.usersGroupBox.Size = new System.Drawing.Size(634, 474);
			this.usersGroupBox.TabIndex = 0;
			this.usersGroupBox.TabStop = false;
			this.usersGroupBox.Text = "Configured users";
			// 
			// verifyPasswordPictureBox
			// 
			this.verifyPasswordPictureBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.verifyPasswordPictureBox.Location = new System.Drawing.Point(600, 395);
			this.verifyPasswordPictureBox.Name = "verifyPasswordPictureBox";
			this.verifyPasswordPictureBox.Size = new System.Drawing.Size(16, 16);
			this.verifyPasswordPictureBox.TabIndex = 31;
			this.verifyPasswordPictureBox.TabStop = false;
			// 
			// passwordPictureBox
			// 
			this.passwordPictureBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.passwordPictureBox.Location = new System.Drawing.Point(600, 371);
			this.passwordPictureBox.Name = "passwordPictureBox";
			this.passwordPictureBox.Size = new System.Drawing.Size(16, 16);
			this.passwordPictureBox.TabIndex = 30;
			this.passwordPictureBox.TabStop = false;
			// 
			// applicationOptionsLabel
			// 
			this.applicationOptionsLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.applicationOptionsLabel.AutoSize = true;
			this.applicationOptionsLabel.Location = new System.Drawing.Point(31, 345);
			this.applicationOptionsLabel.Name = "applicationOptionsLabel";
			this.applicationOptionsLabel.Size = new System.Drawing.Size(64, 13);
			this.applicationOptionsLabel.TabIndex = 8;
			this.applicationOptionsLabel.Text = "Applications";
			// 
			// UsersConfig
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.Controls.Add(this.usersGroupBox);
			this.Margin = new System.Windows.Forms.Padding(0);
			this.Name = "UsersConfig";
			this.Padding = new System.Windows.Forms.Padding(3);
			this.Size = new System.Drawing.Size(640, 480);
			this.usersContextMenuStrip.ResumeLayout(false);
			this.usersGroupBox.ResumeLayout(false);
			this.usersGroupBox.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.verifyPasswordPictureBox)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.passwordPictureBox)).EndInit();
			this.ResumeLayout(false);
		}

		private System.Windows.Forms.Button clearButton;
		private System.Windows.Forms.TextBox verifyPasswordTextBox;
		private System.Windows.Forms.Label verifyPasswordLabel;
		private System.Windows.Forms.TextBox passwordTextBox;
		private System.Windows.Forms.Label nameLabel;
		private System.Windows.Forms.Button createButton;
		private System.Windows.Forms.ListView listViewUsers;
		private System.Windows.Forms.ColumnHeader userIdColumnHeader;
		private System.Windows.Forms.ColumnHeader nameColumnHeader;
		private System.Windows.Forms.ColumnHeader roleColumnHeader;
		private System.Windows.Forms.Label userRoleLabel;
		private System.Windows.Forms.ComboBox userRoleComboBox;
		private System.Windows.Forms.TextBox userIdTextBox;
		private System.Windows.Forms.Label userIdLabel;
		private System.Windows.Forms.TextBox notesTextBox;
		private System.Windows.Forms.Label notesLabel;
		private System.Windows.Forms.TextBox nameTextBox;
		private System.Windows.Forms.Label passwordLabel;
		private System.Windows.Forms.CheckBox ssoCheckBox;
		private System.Windows.Forms.ColumnHeader fingerprintsColumnHeader;
		private System.Windows.Forms.CheckBox pivCheckCheckBox;
		private System.Windows.Forms.CheckBox omniCheckCheckBox;
		private System.Windows.Forms.ColumnHeader pivCheckColumnHeader;
		private System.Windows.Forms.ColumnHeader omniCheckColumnHeader;
		private System.Windows.Forms.GroupBox usersGroupBox;
		private System.Windows.Forms.ContextMenuStrip usersContextMenuStrip;
		private System.Windows.Forms.ToolStripMenuItem removeUserToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem exportSelectedUsersToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem importUsersToolStripMenuItem;
		private System.Windows.Forms.Label applicationOptionsLabel;
		private System.Windows.Forms.PictureBox verifyPasswordPictureBox;
		private System.Windows.Forms.PictureBox passwordPictureBox;
		private System.Windows.Forms.ToolTip toolTip;
	}
}
