namespace Evsator.Applications.Verification.Config_controls {
    partial class PassageConfig {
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
            this.usePassageOptionCheckBox = new System.Windows.Forms.CheckBox();
            this.promptOperatorCheckBox = new System.Windows.Forms.CheckBox();
            this.listView = new System.Windows.Forms.ListView();
            this.listViewColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.networkAddressColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.portColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.fascNFormatColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.defaultFormatColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.encryptColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.addButton = new System.Windows.Forms.Button();
            this.deleteButton = new System.Windows.Forms.Button();
            this.usePassageAfterRegistrationCheckBox = new System.Windows.Forms.CheckBox();
            this.passageParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.passageParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.configuredDoorsAndGatesGroupBox = new System.Windows.Forms.GroupBox();
            this.doorsAndGatesTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.modifyButton = new System.Windows.Forms.Button();
            this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.passageParametersGroupBox.SuspendLayout();
            this.passageParametersTableLayoutPanel.SuspendLayout();
            this.configuredDoorsAndGatesGroupBox.SuspendLayout();
            this.doorsAndGatesTableLayoutPanel.SuspendLayout();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // usePassageOptionCheckBox
            // 
            this.usePassageOptionCheckBox.AutoSize = true;
            this.usePassageOptionCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.usePassageOptionCheckBox.Location = new System.Drawing.Point(33, 6);
            this.usePassageOptionCheckBox.Name = "usePassageOptionCheckBox";
            this.usePassageOptionCheckBox.Size = new System.Drawing.Size(556, 17);
            this.usePassageOptionCheckBox.TabIndex = 0;
            this.usePassageOptionCheckBox.Text = "Use pivCLASS Passage";
            this.usePassageOptionCheckBox.UseVisualStyleBackColor = true;
            this.usePassageOptionCheckBox.CheckStateChanged += new System.EventHandler(this.usePassageOptionCheckBox_CheckStateChanged);
            // 
            // promptOperatorCheckBox
            // 
            this.promptOperatorCheckBox.AutoSize = true;
            this.promptOperatorCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.promptOperatorCheckBox.Location = new System.Drawing.Point(33, 52);
            this.promptOperatorCheckBox.Name = "promptOperatorCheckBox";
            this.promptOperatorCheckBox.Size = new System.Drawing.Size(556, 17);
            this.promptOperatorCheckBox.TabIndex = 1;
            this.promptOperatorCheckBox.Text = "Prompt operator for door or gate";
            this.promptOperatorCheckBox.UseVisualStyleBackColor = true;
            // 
            // listView
            // 
            this.listView.CheckBoxes = true;
            this.listView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.listViewColumnHeader,
            this.networkAddressColumnHeader,
            this.portColumnHeader,
            this.fascNFormatColumnHeader,
            this.defaultFormatColumnHeader,
            this.encryptColumnHeader});
            this.doorsAndGatesTableLayoutPanel.SetColumnSpan(this.listView, 4);
            this.listView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView.FullRowSelect = true;
            this.listView.GridLines = true;
            this.listView.Location = new System.Drawing.Point(33, 6);
            this.listView.Name = "listView";
            this.listView.Size = new System.Drawing.Size(556, 357);
            this.listView.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listView.TabIndex = 2;
            this.listView.UseCompatibleStateImageBehavior = false;
            this.listView.View = System.Windows.Forms.View.Details;
            this.listView.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.listView_ItemCheck);
            this.listView.SelectedIndexChanged += new System.EventHandler(this.listView_SelectedIndexChanged);
            // 
            // listViewColumnHeader
            // 
            this.listViewColumnHeader.Text = "Description";
            this.listViewColumnHeader.Width = 140;
            // 
            // networkAddressColumnHeader
            // 
            this.networkAddressColumnHeader.Text = "IP Address";
            this.networkAddressColumnHeader.Width = 90;
            // 
            // portColumnHeader
            // 
            this.portColumnHeader.Text = "Port";
            this.portColumnHeader.Width = 50;
            // 
            // fascNFormatColumnHeader
            // 
            this.fascNFormatColumnHeader.Text = "FASC-N Format";
            this.fascNFormatColumnHeader.Width = 90;
            // 
            // defaultFormatColumnHeader
            // 
            this.defaultFormatColumnHeader.Text = "Default Format";
            this.defaultFormatColumnHeader.Width = 90;
            // 
            // encryptColumnHeader
            // 
            this.encryptColumnHeader.Text = "Encrypt";
            this.encryptColumnHeader.Width = 50;
            // 
            // addButton
            // 
            this.addButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.addButton.Location = new System.Drawing.Point(277, 369);
            this.addButton.Name = "addButton";
            this.addButton.Size = new System.Drawing.Size(100, 23);
            this.addButton.TabIndex = 3;
            this.addButton.Text = "Add...";
            this.addButton.UseVisualStyleBackColor = true;
            this.addButton.Click += new System.EventHandler(this.addButton_Click);
            // 
            // deleteButton
            // 
            this.deleteButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.deleteButton.Location = new System.Drawing.Point(489, 369);
            this.deleteButton.Name = "deleteButton";
            this.deleteButton.Size = new System.Drawing.Size(100, 23);
            this.deleteButton.TabIndex = 4;
            this.deleteButton.Text = "Delete";
            this.deleteButton.UseVisualStyleBackColor = true;
            this.deleteButton.Click += new System.EventHandler(this.deleteButton_Click);
            // 
            // usePassageAfterRegistrationCheckBox
            // 
            this.usePassageAfterRegistrationCheckBox.AutoSize = true;
            this.usePassageAfterRegistrationCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.usePassageAfterRegistrationCheckBox.Location = new System.Drawing.Point(33, 29);
            this.usePassageAfterRegistrationCheckBox.Name = "usePassageAfterRegistrationCheckBox";
            this.usePassageAfterRegistrationCheckBox.Size = new System.Drawing.Size(556, 17);
            this.usePassageAfterRegistrationCheckBox.TabIndex = 7;
            this.usePassageAfterRegistrationCheckBox.Text = "Use pivCLASS Passage after registration";
            this.usePassageAfterRegistrationCheckBox.UseVisualStyleBackColor = true;
            this.usePassageAfterRegistrationCheckBox.CheckStateChanged += new System.EventHandler(this.usePassageAfterRegistrationCheckBox_CheckStateChanged);
            // 
            // passageParametersGroupBox
            // 
            this.passageParametersGroupBox.AutoSize = true;
            this.passageParametersGroupBox.Controls.Add(this.passageParametersTableLayoutPanel);
            this.passageParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.passageParametersGroupBox.Location = new System.Drawing.Point(3, 3);
            this.passageParametersGroupBox.Name = "passageParametersGroupBox";
            this.passageParametersGroupBox.Size = new System.Drawing.Size(628, 103);
            this.passageParametersGroupBox.TabIndex = 8;
            this.passageParametersGroupBox.TabStop = false;
            this.passageParametersGroupBox.Text = "Passage parameters";
            // 
            // passageParametersTableLayoutPanel
            // 
            this.passageParametersTableLayoutPanel.AutoSize = true;
            this.passageParametersTableLayoutPanel.ColumnCount = 1;
            this.passageParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.passageParametersTableLayoutPanel.Controls.Add(this.usePassageOptionCheckBox, 0, 0);
            this.passageParametersTableLayoutPanel.Controls.Add(this.promptOperatorCheckBox, 0, 2);
            this.passageParametersTableLayoutPanel.Controls.Add(this.usePassageAfterRegistrationCheckBox, 0, 1);
            this.passageParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.passageParametersTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.passageParametersTableLayoutPanel.Name = "passageParametersTableLayoutPanel";
            this.passageParametersTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
            this.passageParametersTableLayoutPanel.RowCount = 3;
            this.passageParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.passageParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.passageParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.passageParametersTableLayoutPanel.Size = new System.Drawing.Size(622, 84);
            this.passageParametersTableLayoutPanel.TabIndex = 8;
            // 
            // configuredDoorsAndGatesGroupBox
            // 
            this.configuredDoorsAndGatesGroupBox.Controls.Add(this.doorsAndGatesTableLayoutPanel);
            this.configuredDoorsAndGatesGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.configuredDoorsAndGatesGroupBox.Location = new System.Drawing.Point(3, 112);
            this.configuredDoorsAndGatesGroupBox.Name = "configuredDoorsAndGatesGroupBox";
            this.configuredDoorsAndGatesGroupBox.Size = new System.Drawing.Size(628, 426);
            this.configuredDoorsAndGatesGroupBox.TabIndex = 9;
            this.configuredDoorsAndGatesGroupBox.TabStop = false;
            this.configuredDoorsAndGatesGroupBox.Text = "Configured doors and gates";
            // 
            // doorsAndGatesTableLayoutPanel
            // 
            this.doorsAndGatesTableLayoutPanel.ColumnCount = 4;
            this.doorsAndGatesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.doorsAndGatesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.doorsAndGatesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.doorsAndGatesTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.doorsAndGatesTableLayoutPanel.Controls.Add(this.addButton, 1, 1);
            this.doorsAndGatesTableLayoutPanel.Controls.Add(this.listView, 0, 0);
            this.doorsAndGatesTableLayoutPanel.Controls.Add(this.modifyButton, 2, 1);
            this.doorsAndGatesTableLayoutPanel.Controls.Add(this.deleteButton, 3, 1);
            this.doorsAndGatesTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.doorsAndGatesTableLayoutPanel.Location = new System.Drawing.Point(3, 16);
            this.doorsAndGatesTableLayoutPanel.Name = "doorsAndGatesTableLayoutPanel";
            this.doorsAndGatesTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
            this.doorsAndGatesTableLayoutPanel.RowCount = 2;
            this.doorsAndGatesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.doorsAndGatesTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.doorsAndGatesTableLayoutPanel.Size = new System.Drawing.Size(622, 407);
            this.doorsAndGatesTableLayoutPanel.TabIndex = 6;
            // 
            // modifyButton
            // 
            this.modifyButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.modifyButton.Location = new System.Drawing.Point(383, 369);
            this.modifyButton.Name = "modifyButton";
            this.modifyButton.Size = new System.Drawing.Size(100, 23);
            this.modifyButton.TabIndex = 5;
            this.modifyButton.Text = "Modify...";
            this.modifyButton.UseVisualStyleBackColor = true;
            this.modifyButton.Click += new System.EventHandler(this.modifyButton_Click);
            // 
            // tableLayoutPanel
            // 
            this.tableLayoutPanel.ColumnCount = 1;
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel.Controls.Add(this.configuredDoorsAndGatesGroupBox, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.passageParametersGroupBox, 0, 0);
            this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.helpProvider.SetHelpKeyword(this.tableLayoutPanel, "Passage-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tableLayoutPanel, System.Windows.Forms.HelpNavigator.Topic);
            this.tableLayoutPanel.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 2;
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.helpProvider.SetShowHelp(this.tableLayoutPanel, true);
            this.tableLayoutPanel.Size = new System.Drawing.Size(634, 541);
            this.tableLayoutPanel.TabIndex = 10;
            // 
            // PassageConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.Controls.Add(this.tableLayoutPanel);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "PassageConfig";
            this.Padding = new System.Windows.Forms.Padding(3);
            this.Size = new System.Drawing.Size(640, 547);
            this.passageParametersGroupBox.ResumeLayout(false);
            this.passageParametersGroupBox.PerformLayout();
            this.passageParametersTableLayoutPanel.ResumeLayout(false);
            this.passageParametersTableLayoutPanel.PerformLayout();
            this.configuredDoorsAndGatesGroupBox.ResumeLayout(false);
            this.doorsAndGatesTableLayoutPanel.ResumeLayout(false);
            this.tableLayoutPanel.ResumeLayout(false);
            this.tableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.CheckBox usePassageOptionCheckBox;
        private System.Windows.Forms.CheckBox promptOperatorCheckBox;
        private System.Windows.Forms.ListView listView;
        private System.Windows.Forms.Button addButton;
        private System.Windows.Forms.Button deleteButton;
        private System.Windows.Forms.ColumnHeader listViewColumnHeader;
        private System.Windows.Forms.CheckBox usePassageAfterRegistrationCheckBox;
        private System.Windows.Forms.GroupBox passageParametersGroupBox;
        private System.Windows.Forms.GroupBox configuredDoorsAndGatesGroupBox;
        private System.Windows.Forms.Button modifyButton;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
        private System.Windows.Forms.ColumnHeader networkAddressColumnHeader;
        private System.Windows.Forms.ColumnHeader portColumnHeader;
        private System.Windows.Forms.ColumnHeader fascNFormatColumnHeader;
        private System.Windows.Forms.ColumnHeader defaultFormatColumnHeader;
        private System.Windows.Forms.ColumnHeader encryptColumnHeader;
        private System.Windows.Forms.TableLayoutPanel passageParametersTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel doorsAndGatesTableLayoutPanel;
        private System.Windows.Forms.HelpProvider helpProvider;
    }
}
