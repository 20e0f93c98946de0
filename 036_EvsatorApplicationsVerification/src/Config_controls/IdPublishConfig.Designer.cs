namespace Evsator.Applications.Verification.Config_controls
{
    partial class IdPublishConfig
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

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
            this.components = new System.ComponentModel.Container();
            this.idPublishOptionsGroupBox = new System.Windows.Forms.GroupBox();
            this.textBoxPort = new System.Windows.Forms.TextBox();
            this.idPublishPortNumberLabel = new System.Windows.Forms.Label();
            this.checkBoxEnable = new System.Windows.Forms.CheckBox();
            this.checkBoxRequireClientCert = new System.Windows.Forms.CheckBox();
            this.tlsKeyPasswordLabel = new System.Windows.Forms.Label();
            this.buttonGenerate = new System.Windows.Forms.Button();
            this.checkBoxTls = new System.Windows.Forms.CheckBox();
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.tlsKeyLabel = new System.Windows.Forms.Label();
            this.textBoxKeyPassword = new System.Windows.Forms.TextBox();
            this.textBoxTlsKey = new System.Windows.Forms.TextBox();
            this.buttonModify = new System.Windows.Forms.Button();
            this.buttonRemove = new System.Windows.Forms.Button();
            this.buttonAdd = new System.Windows.Forms.Button();
            this.listViewClients = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.idPublishClientsContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.exportIdPublishClientsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.importIdPublishClientsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.idPublishClientsGroupBox = new System.Windows.Forms.GroupBox();
            this.idPublishTlsOptionsGroupBox = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.idPublishOptionsGroupBox.SuspendLayout();
            this.idPublishClientsContextMenuStrip.SuspendLayout();
            this.idPublishClientsGroupBox.SuspendLayout();
            this.idPublishTlsOptionsGroupBox.SuspendLayout();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // idPublishOptionsGroupBox
            // 
            this.idPublishOptionsGroupBox.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.idPublishOptionsGroupBox.Controls.Add(this.textBoxPort);
            this.idPublishOptionsGroupBox.Controls.Add(this.idPublishPortNumberLabel);
            this.idPublishOptionsGroupBox.Controls.Add(this.checkBoxEnable);
            this.idPublishOptionsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.idPublishOptionsGroupBox.Location = new System.Drawing.Point(3, 3);
            this.idPublishOptionsGroupBox.Name = "idPublishOptionsGroupBox";
            this.idPublishOptionsGroupBox.Size = new System.Drawing.Size(575, 46);
            this.idPublishOptionsGroupBox.TabIndex = 0;
            this.idPublishOptionsGroupBox.TabStop = false;
            this.idPublishOptionsGroupBox.Text = "IDPublisher parameters";
            // 
            // textBoxPort
            // 
            this.textBoxPort.Location = new System.Drawing.Point(188, 17);
            this.textBoxPort.Name = "textBoxPort";
            this.textBoxPort.Size = new System.Drawing.Size(55, 20);
            this.textBoxPort.TabIndex = 2;
            this.textBoxPort.Text = "0";
            this.textBoxPort.TextChanged += new System.EventHandler(this.textBoxPort_TextChanged);
            // 
            // idPublishPortNumberLabel
            // 
            this.idPublishPortNumberLabel.AutoSize = true;
            this.idPublishPortNumberLabel.Location = new System.Drawing.Point(156, 20);
            this.idPublishPortNumberLabel.Name = "idPublishPortNumberLabel";
            this.idPublishPortNumberLabel.Size = new System.Drawing.Size(26, 13);
            this.idPublishPortNumberLabel.TabIndex = 1;
            this.idPublishPortNumberLabel.Text = "Port";
            // 
            // checkBoxEnable
            // 
            this.checkBoxEnable.AutoSize = true;
            this.checkBoxEnable.Location = new System.Drawing.Point(34, 19);
            this.checkBoxEnable.Name = "checkBoxEnable";
            this.checkBoxEnable.Size = new System.Drawing.Size(116, 17);
            this.checkBoxEnable.TabIndex = 0;
            this.checkBoxEnable.Text = "Enable IDPublisher";
            this.checkBoxEnable.UseVisualStyleBackColor = true;
            this.checkBoxEnable.CheckedChanged += new System.EventHandler(this.checkBoxEnable_CheckedChanged);
            // 
            // checkBoxRequireClientCert
            // 
            this.checkBoxRequireClientCert.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.checkBoxRequireClientCert.AutoSize = true;
            this.checkBoxRequireClientCert.Location = new System.Drawing.Point(34, 42);
            this.checkBoxRequireClientCert.Name = "checkBoxRequireClientCert";
            this.checkBoxRequireClientCert.Size = new System.Drawing.Size(282, 17);
            this.checkBoxRequireClientCert.TabIndex = 1;
            this.checkBoxRequireClientCert.Text = "Require client TLS certificate for mutual authentication";
            this.checkBoxRequireClientCert.UseVisualStyleBackColor = true;
            // 
            // tlsKeyPasswordLabel
            // 
            this.tlsKeyPasswordLabel.AutoSize = true;
            this.tlsKeyPasswordLabel.Location = new System.Drawing.Point(31, 94);
            this.tlsKeyPasswordLabel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.tlsKeyPasswordLabel.Name = "tlsKeyPasswordLabel";
            this.tlsKeyPasswordLabel.Size = new System.Drawing.Size(95, 13);
            this.tlsKeyPasswordLabel.TabIndex = 6;
            this.tlsKeyPasswordLabel.Text = "TLS key password";
            // 
            // buttonGenerate
            // 
            this.buttonGenerate.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonGenerate.Location = new System.Drawing.Point(460, 63);
            this.buttonGenerate.Name = "buttonGenerate";
            this.buttonGenerate.Size = new System.Drawing.Size(75, 23);
            this.buttonGenerate.TabIndex = 5;
            this.buttonGenerate.Text = "Generate...";
            this.buttonGenerate.UseVisualStyleBackColor = true;
            this.buttonGenerate.Click += new System.EventHandler(this.buttonGenerate_Click);
            // 
            // checkBoxTls
            // 
            this.checkBoxTls.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.checkBoxTls.AutoSize = true;
            this.checkBoxTls.Location = new System.Drawing.Point(34, 19);
            this.checkBoxTls.Name = "checkBoxTls";
            this.checkBoxTls.Size = new System.Drawing.Size(187, 17);
            this.checkBoxTls.TabIndex = 0;
            this.checkBoxTls.Text = "Encrypt communication using TLS";
            this.checkBoxTls.UseVisualStyleBackColor = true;
            this.checkBoxTls.CheckedChanged += new System.EventHandler(this.checkBoxUseSsl_CheckedChanged);
            // 
            // buttonBrowse
            // 
            this.buttonBrowse.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonBrowse.Location = new System.Drawing.Point(379, 63);
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Size = new System.Drawing.Size(75, 23);
            this.buttonBrowse.TabIndex = 4;
            this.buttonBrowse.Text = "Browse...";
            this.buttonBrowse.UseVisualStyleBackColor = true;
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // tlsKeyLabel
            // 
            this.tlsKeyLabel.AutoSize = true;
            this.tlsKeyLabel.Location = new System.Drawing.Point(31, 68);
            this.tlsKeyLabel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.tlsKeyLabel.Name = "tlsKeyLabel";
            this.tlsKeyLabel.Size = new System.Drawing.Size(47, 13);
            this.tlsKeyLabel.TabIndex = 2;
            this.tlsKeyLabel.Text = "TLS key";
            // 
            // textBoxKeyPassword
            // 
            this.textBoxKeyPassword.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxKeyPassword.Location = new System.Drawing.Point(159, 91);
            this.textBoxKeyPassword.Name = "textBoxKeyPassword";
            this.textBoxKeyPassword.Size = new System.Drawing.Size(214, 20);
            this.textBoxKeyPassword.TabIndex = 7;
            this.textBoxKeyPassword.UseSystemPasswordChar = true;
            // 
            // textBoxTlsKey
            // 
            this.textBoxTlsKey.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxTlsKey.Location = new System.Drawing.Point(159, 65);
            this.textBoxTlsKey.Name = "textBoxTlsKey";
            this.textBoxTlsKey.Size = new System.Drawing.Size(214, 20);
            this.textBoxTlsKey.TabIndex = 3;
            // 
            // buttonModify
            // 
            this.buttonModify.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonModify.Location = new System.Drawing.Point(329, 265);
            this.buttonModify.Name = "buttonModify";
            this.buttonModify.Size = new System.Drawing.Size(100, 23);
            this.buttonModify.TabIndex = 2;
            this.buttonModify.Text = "Modify...";
            this.buttonModify.UseVisualStyleBackColor = true;
            this.buttonModify.Click += new System.EventHandler(this.buttonModify_Click);
            // 
            // buttonRemove
            // 
            this.buttonRemove.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonRemove.Location = new System.Drawing.Point(435, 265);
            this.buttonRemove.Name = "buttonRemove";
            this.buttonRemove.Size = new System.Drawing.Size(100, 23);
            this.buttonRemove.TabIndex = 3;
            this.buttonRemove.Text = "Remove";
            this.buttonRemove.UseVisualStyleBackColor = true;
            this.buttonRemove.Click += new System.EventHandler(this.buttonRemove_Click);
            // 
            // buttonAdd
            // 
            this.buttonAdd.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonAdd.Location = new System.Drawing.Point(223, 265);
            this.buttonAdd.Name = "buttonAdd";
            this.buttonAdd.Size = new System.Drawing.Size(100, 23);
            this.buttonAdd.TabIndex = 1;
            this.buttonAdd.Text = "Add...";
            this.buttonAdd.UseVisualStyleBackColor = true;
            this.buttonAdd.Click += new System.EventHandler(this.buttonAdd_Click);
            // 
            // listViewClients
            // 
            this.listViewClients.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.listViewClients.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2});
            this.listViewClients.ContextMenuStrip = this.idPublishClientsContextMenuStrip;
            this.listViewClients.FullRowSelect = true;
            this.listViewClients.GridLines = true;
            this.listViewClients.Location = new System.Drawing.Point(34, 19);
            this.listViewClients.Name = "listViewClients";
            this.listViewClients.Size = new System.Drawing.Size(501, 240);
            this.listViewClients.TabIndex = 0;
            this.toolTip.SetToolTip(this.listViewClients, "Right-click for additional options.");
            this.listViewClients.UseCompatibleStateImageBehavior = false;
            this.listViewClients.View = System.Windows.Forms.View.Details;
            this.listViewClients.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.listViewClients_ColumnClick);
            this.listViewClients.ItemActivate += new System.EventHandler(this.listViewClients_ItemActivate);
            this.listViewClients.SelectedIndexChanged += new System.EventHandler(this.listViewClients_SelectedIndexChanged);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "IP Address";
            this.columnHeader1.Width = 106;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Description";
            this.columnHeader2.Width = 313;
            // 
            // idPublishClientsContextMenuStrip
            // 
            this.idPublishClientsContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.exportIdPublishClientsToolStripMenuItem,
            this.importIdPublishClientsToolStripMenuItem});
            this.idPublishClientsContextMenuStrip.Name = "usersContextMenuStrip";
            this.idPublishClientsContextMenuStrip.Size = new System.Drawing.Size(220, 48);
            this.idPublishClientsContextMenuStrip.Closing += new System.Windows.Forms.ToolStripDropDownClosingEventHandler(this.idPublishClientsContextMenuStrip_Closing);
            this.idPublishClientsContextMenuStrip.Opening += new System.ComponentModel.CancelEventHandler(this.idPublishClientsContextMenuStrip_Opening);
            // 
            // exportIdPublishClientsToolStripMenuItem
            // 
            this.exportIdPublishClientsToolStripMenuItem.Name = "exportIdPublishClientsToolStripMenuItem";
            this.exportIdPublishClientsToolStripMenuItem.Size = new System.Drawing.Size(219, 22);
            this.exportIdPublishClientsToolStripMenuItem.Text = "Export IDPublisher clients...";
            this.exportIdPublishClientsToolStripMenuItem.Click += new System.EventHandler(this.exportIdPublishClientsToolStripMenuItem_Click);
            // 
            // importIdPublishClientsToolStripMenuItem
            // 
            this.importIdPublishClientsToolStripMenuItem.Name = "importIdPublishClientsToolStripMenuItem";
            this.importIdPublishClientsToolStripMenuItem.Size = new System.Drawing.Size(219, 22);
            this.importIdPublishClientsToolStripMenuItem.Text = "Import IDPublisher clients...";
            this.importIdPublishClientsToolStripMenuItem.Click += new System.EventHandler(this.importIdPublishClientsToolStripMenuItem_Click);
            // 
            // idPublishClientsGroupBox
            // 
            this.idPublishClientsGroupBox.Controls.Add(this.buttonModify);
            this.idPublishClientsGroupBox.Controls.Add(this.listViewClients);
            this.idPublishClientsGroupBox.Controls.Add(this.buttonRemove);
            this.idPublishClientsGroupBox.Controls.Add(this.buttonAdd);
            this.idPublishClientsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.idPublishClientsGroupBox.Location = new System.Drawing.Point(3, 178);
            this.idPublishClientsGroupBox.Name = "idPublishClientsGroupBox";
            this.idPublishClientsGroupBox.Size = new System.Drawing.Size(575, 300);
            this.idPublishClientsGroupBox.TabIndex = 2;
            this.idPublishClientsGroupBox.TabStop = false;
            this.idPublishClientsGroupBox.Text = "IDPublisher clients";
            // 
            // idPublishTlsOptionsGroupBox
            // 
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.tlsKeyPasswordLabel);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.textBoxKeyPassword);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.tlsKeyLabel);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.buttonBrowse);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.buttonGenerate);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.textBoxTlsKey);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.checkBoxRequireClientCert);
            this.idPublishTlsOptionsGroupBox.Controls.Add(this.checkBoxTls);
            this.idPublishTlsOptionsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.idPublishTlsOptionsGroupBox.Location = new System.Drawing.Point(3, 55);
            this.idPublishTlsOptionsGroupBox.Name = "idPublishTlsOptionsGroupBox";
            this.idPublishTlsOptionsGroupBox.Size = new System.Drawing.Size(575, 117);
            this.idPublishTlsOptionsGroupBox.TabIndex = 1;
            this.idPublishTlsOptionsGroupBox.TabStop = false;
            this.idPublishTlsOptionsGroupBox.Text = "IDPublisher TLS configuration";
            // 
            // tableLayoutPanel
            // 
            this.tableLayoutPanel.ColumnCount = 1;
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel.Controls.Add(this.idPublishClientsGroupBox, 0, 2);
            this.tableLayoutPanel.Controls.Add(this.idPublishTlsOptionsGroupBox, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.idPublishOptionsGroupBox, 0, 0);
            this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 3;
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel.Size = new System.Drawing.Size(581, 481);
            this.tableLayoutPanel.TabIndex = 0;
            // 
            // toolTip
            // 
            this.toolTip.AutoPopDelay = 5000;
            this.toolTip.InitialDelay = 500;
            this.toolTip.ReshowDelay = 100;
            // 
            // IdPublishConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanel);
            this.Name = "IdPublishConfig";
            this.Size = new System.Drawing.Size(581, 481);
            this.idPublishOptionsGroupBox.ResumeLayout(false);
            this.idPublishOptionsGroupBox.PerformLayout();
            this.idPublishClientsContextMenuStrip.ResumeLayout(false);
            this.idPublishClientsGroupBox.ResumeLayout(false);
            this.idPublishTlsOptionsGroupBox.ResumeLayout(false);
            this.idPublishTlsOptionsGroupBox.PerformLayout();
            this.tableLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox idPublishOptionsGroupBox;
        private System.Windows.Forms.Label idPublishPortNumberLabel;
        private System.Windows.Forms.CheckBox checkBoxEnable;
        private System.Windows.Forms.TextBox textBoxPort;
        private System.Windows.Forms.CheckBox checkBoxTls;
        private System.Windows.Forms.ListView listViewClients;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.Button buttonRemove;
        private System.Windows.Forms.Button buttonAdd;
        private System.Windows.Forms.Label tlsKeyPasswordLabel;
        private System.Windows.Forms.Button buttonGenerate;
        private System.Windows.Forms.Button buttonBrowse;
        private System.Windows.Forms.Label tlsKeyLabel;
        private System.Windows.Forms.TextBox textBoxKeyPassword;
        private System.Windows.Forms.TextBox textBoxTlsKey;
        private System.Windows.Forms.CheckBox checkBoxRequireClientCert;
        private System.Windows.Forms.Button buttonModify;
        private System.Windows.Forms.GroupBox idPublishClientsGroupBox;
        private System.Windows.Forms.GroupBox idPublishTlsOptionsGroupBox;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
        private System.Windows.Forms.ContextMenuStrip idPublishClientsContextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem exportIdPublishClientsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem importIdPublishClientsToolStripMenuItem;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.HelpProvider helpProvider;
    }
}
