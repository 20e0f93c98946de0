namespace Evsator.Applications.Verification
{
    partial class ReportsForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.SplitContainer mainSplitContainer;
        private System.Windows.Forms.DataGridView reportsDataGridView;
        private System.Windows.Forms.ContextMenuStrip reportsContextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem editToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem runToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem exportToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem newToolStripMenuItem;
        private System.Windows.Forms.ListView reportsListView;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ContextMenuStrip copyContextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem copyToolStripMenuItem;
        private System.Windows.Forms.MenuStrip reportsMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem fileToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem fileNewToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem fileExitToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripMenuItem fileDeleteToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem fileEditReportToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private System.Windows.Forms.ToolStripMenuItem fileRunToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem fileExportToolStripMenuItem;
        private System.Windows.Forms.ToolStrip mainToolStrip;
        private System.Windows.Forms.ToolStripButton refreshToolStripButton;
        private System.Windows.Forms.ToolStripMenuItem fileRefreshToolStripMenuItem;
        private System.Windows.Forms.HelpProvider helpProvider;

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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.ListViewItem listViewItem1 = new System.Windows.Forms.ListViewItem("");
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ReportsForm));
            this.mainSplitContainer = new System.Windows.Forms.SplitContainer();
            this.reportsListView = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.reportsContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.newToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.editToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.runToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exportToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.reportsDataGridView = new System.Windows.Forms.DataGridView();
            this.copyContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.copyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.reportsMenuStrip = new System.Windows.Forms.MenuStrip();
            this.fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fileNewToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fileDeleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fileEditReportToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.fileRunToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fileRefreshToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fileExportToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.fileExitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.mainToolStrip = new System.Windows.Forms.ToolStrip();
            this.refreshToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            ((System.ComponentModel.ISupportInitialize)(this.mainSplitContainer)).BeginInit();
            this.mainSplitContainer.Panel1.SuspendLayout();
            this.mainSplitContainer.Panel2.SuspendLayout();
            this.mainSplitContainer.SuspendLayout();
            this.reportsContextMenuStrip.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.reportsDataGridView)).BeginInit();
            this.copyContextMenuStrip.SuspendLayout();
            this.reportsMenuStrip.SuspendLayout();
            this.mainToolStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // mainSplitContainer
            // 
            this.mainSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mainSplitContainer.Location = new System.Drawing.Point(0, 65);
            this.mainSplitContainer.Name = "mainSplitContainer";
            // 
            // mainSplitContainer.Panel1
            // 
            this.mainSplitContainer.Panel1.Controls.Add(this.reportsListView);
            // 
            // mainSplitContainer.Panel2
            // 
            this.mainSplitContainer.Panel2.Controls.Add(this.reportsDataGridView);
            this.mainSplitContainer.Size = new System.Drawing.Size(1008, 665);
            this.mainSplitContainer.SplitterDistance = 305;
            this.mainSplitContainer.TabIndex = 0;
            // 
            // reportsListView
            // 
            this.reportsListView.Alignment = System.Windows.Forms.ListViewAlignment.Left;
            this.reportsListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1});
            this.reportsListView.ContextMenuStrip = this.reportsContextMenuStrip;
            this.reportsListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.reportsListView.FullRowSelect = true;
            this.reportsListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.reportsListView.Items.AddRange(new System.Windows.Forms.ListViewItem[] {
            listViewItem1});
            this.reportsListView.LabelEdit = true;
            this.reportsListView.Location = new System.Drawing.Point(0, 0);
            this.reportsListView.Name = "reportsListView";
            this.reportsListView.Size = new System.Drawing.Size(305, 665);
            this.reportsListView.SmallImageList = this.imageList1;
            this.reportsListView.TabIndex = 11;
            this.reportsListView.UseCompatibleStateImageBehavior = false;
            this.reportsListView.View = System.Windows.Forms.View.Details;
            this.reportsListView.AfterLabelEdit += new System.Windows.Forms.LabelEditEventHandler(this.reportsListView_AfterLabelEdit);
            this.reportsListView.SelectedIndexChanged += new System.EventHandler(this.auditReportListView_Click);
            this.reportsListView.Click += new System.EventHandler(this.auditReportListView_Click);
            this.reportsListView.DoubleClick += new System.EventHandler(this.auditReportView_DoubleClick);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Width = 300;
            // 
            // helpProvider
            // 
            this.helpProvider.SetHelpKeyword(this.reportsContextMenuStrip, "File-Menu.html");
            this.helpProvider.SetHelpNavigator(this.reportsContextMenuStrip, System.Windows.Forms.HelpNavigator.Topic);
            // 
            // reportsContextMenuStrip
            // 
            this.reportsContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.newToolStripMenuItem,
            this.deleteToolStripMenuItem,
            this.editToolStripMenuItem,
            this.toolStripSeparator1,
            this.runToolStripMenuItem,
            this.exportToolStripMenuItem});
            this.reportsContextMenuStrip.Name = "ReportsContextMenuStrip";
            this.helpProvider.SetShowHelp(this.reportsContextMenuStrip, true);
            this.reportsContextMenuStrip.Size = new System.Drawing.Size(153, 142);
            this.reportsContextMenuStrip.Opening += new System.ComponentModel.CancelEventHandler(this.reportsContextMenuStrip_Opening);
            // 
            // newToolStripMenuItem
            // 
            this.newToolStripMenuItem.Name = "newToolStripMenuItem";
            this.newToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.newToolStripMenuItem.Text = "New...";
            this.newToolStripMenuItem.Click += new System.EventHandler(this.newToolStripMenuItem_Click);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
            this.deleteToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Delete;
            this.deleteToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.deleteToolStripMenuItem.Text = "Delete";
            this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click);
            // 
            // editToolStripMenuItem
            // 
            this.editToolStripMenuItem.Name = "editToolStripMenuItem";
            this.editToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.editToolStripMenuItem.Text = "Edit...";
            this.editToolStripMenuItem.Click += new System.EventHandler(this.editToolStripMenuItem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(149, 6);
            // 
            // runToolStripMenuItem
            // 
            this.runToolStripMenuItem.Name = "runToolStripMenuItem";
            this.runToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.runToolStripMenuItem.Text = "Run";
            this.runToolStripMenuItem.Click += new System.EventHandler(this.runToolStripMenuItem_Click);
            // 
            // exportToolStripMenuItem
            // 
            this.exportToolStripMenuItem.Name = "exportToolStripMenuItem";
            this.exportToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.exportToolStripMenuItem.Text = "Export...";
            this.exportToolStripMenuItem.Click += new System.EventHandler(this.exportToolStripMenuItem_Click);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "ReadOnly.png");
            // 
            // reportsDataGridView
            // 
            this.reportsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.reportsDataGridView.ContextMenuStrip = this.copyContextMenuStrip;
            this.reportsDataGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.reportsDataGridView.Location = new System.Drawing.Point(0, 0);
            this.reportsDataGridView.Name = "reportsDataGridView";
            this.reportsDataGridView.ReadOnly = true;
            this.reportsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.reportsDataGridView.Size = new System.Drawing.Size(699, 665);
            this.reportsDataGridView.TabIndex = 0;
            this.reportsDataGridView.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dataGridView1_CellFormatting);
            // 
            // copyContextMenuStrip
            // 
            this.copyContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.copyToolStripMenuItem});
            this.copyContextMenuStrip.Name = "ReportsContextMenuStrip";
            this.copyContextMenuStrip.Size = new System.Drawing.Size(139, 26);
            // 
            // copyToolStripMenuItem
            // 
            this.copyToolStripMenuItem.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.copyToolStripMenuItem.Name = "copyToolStripMenuItem";
            this.copyToolStripMenuItem.ShortcutKeyDisplayString = "";
            this.copyToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.C | System.Windows.Forms.Keys.Control)));
            this.copyToolStripMenuItem.Size = new System.Drawing.Size(138, 22);
            this.copyToolStripMenuItem.Text = "Copy";
            this.copyToolStripMenuItem.Click += new System.EventHandler(this.copyToolStripMenuItem_Click);
            // 
            // reportsMenuStrip
            // 
            this.reportsMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileToolStripMenuItem});
            this.reportsMenuStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow;
            this.reportsMenuStrip.Location = new System.Drawing.Point(0, 0);
            this.reportsMenuStrip.Name = "reportsMenuStrip";
            this.reportsMenuStrip.Size = new System.Drawing.Size(1008, 23);
            this.reportsMenuStrip.TabIndex = 11;
            this.reportsMenuStrip.Text = "Reports";
            // 
            // fileToolStripMenuItem
            // 
            this.fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileNewToolStripMenuItem,
            this.fileDeleteToolStripMenuItem,
            this.fileEditReportToolStripMenuItem,
            this.toolStripSeparator3,
            this.fileRunToolStripMenuItem,
            this.fileRefreshToolStripMenuItem,
            this.fileExportToolStripMenuItem,
            this.toolStripSeparator2,
            this.fileExitToolStripMenuItem});
            this.fileToolStripMenuItem.Name = "fileToolStripMenuItem";
            this.fileToolStripMenuItem.Size = new System.Drawing.Size(37, 19);
            this.fileToolStripMenuItem.Text = "&File";
            this.fileToolStripMenuItem.DropDownOpening += new System.EventHandler(this.fileToolStripMenuItem_DropDownOpening);
            // 
            // fileNewToolStripMenuItem
            // 
            this.fileNewToolStripMenuItem.Name = "fileNewToolStripMenuItem";
            this.fileNewToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileNewToolStripMenuItem.Text = "&New...";
            this.fileNewToolStripMenuItem.Click += new System.EventHandler(this.fileNewToolStripMenuItem_Click);
            // 
            // fileDeleteToolStripMenuItem
            // 
            this.fileDeleteToolStripMenuItem.Name = "fileDeleteToolStripMenuItem";
            this.fileDeleteToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Delete;
            this.fileDeleteToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileDeleteToolStripMenuItem.Text = "&Delete";
            this.fileDeleteToolStripMenuItem.Click += new System.EventHandler(this.fileDeleteToolStripMenuItem_Click);
            // 
            // fileEditReportToolStripMenuItem
            // 
            this.fileEditReportToolStripMenuItem.Name = "fileEditReportToolStripMenuItem";
            this.fileEditReportToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileEditReportToolStripMenuItem.Text = "&Edit...";
            this.fileEditReportToolStripMenuItem.Click += new System.EventHandler(this.fileEditReportToolStripMenuItem_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(149, 6);
            // 
            // fileRunToolStripMenuItem
            // 
            this.fileRunToolStripMenuItem.Image = global::Evsator.Applications.Verification.Properties.Resources.Reports_Menu_File_Run;
            this.fileRunToolStripMenuItem.Name = "fileRunToolStripMenuItem";
            this.fileRunToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileRunToolStripMenuItem.Text = "&Run";
            this.fileRunToolStripMenuItem.Click += new System.EventHandler(this.fileRunToolStripMenuItem_Click);
            // 
            // fileRefreshToolStripMenuItem
            // 
            this.fileRefreshToolStripMenuItem.Image = global::Evsator.Applications.Verification.Properties.Resources.Reports_Menu_File_Refresh;
            this.fileRefreshToolStripMenuItem.Name = "fileRefreshToolStripMenuItem";
            this.fileRefreshToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F5;
            this.fileRefreshToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileRefreshToolStripMenuItem.Text = "Re&fresh";
            this.fileRefreshToolStripMenuItem.Click += new System.EventHandler(this.fileRefreshToolStripMenuItem_Click);
            // 
            // fileExportToolStripMenuItem
            // 
            this.fileExportToolStripMenuItem.Name = "fileExportToolStripMenuItem";
            this.fileExportToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileExportToolStripMenuItem.Text = "E&xport...";
            this.fileExportToolStripMenuItem.Click += new System.EventHandler(this.fileExportToolStripMenuItem_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(149, 6);
            // 
            // fileExitToolStripMenuItem
            // 
            this.fileExitToolStripMenuItem.Image = global::Evsator.Applications.Verification.Properties.Resources.Reports_Menu_File_Exit;
            this.fileExitToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.fileExitToolStripMenuItem.Name = "fileExitToolStripMenuItem";
            this.fileExitToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.F4 | System.Windows.Forms.Keys.Alt)));
            this.fileExitToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
            this.fileExitToolStripMenuItem.Text = "Exit";
            this.fileExitToolStripMenuItem.Click += new System.EventHandler(this.exitToolStripMenuItem_Click_1);
            // 
            // mainToolStrip
            // 
            this.mainToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.helpProvider.SetHelpKeyword(this.mainToolStrip, "Toolbar.html");
            this.helpProvider.SetHelpNavigator(this.mainToolStrip, System.Windows.Forms.HelpNavigator.Topic);
            this.mainToolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.refreshToolStripButton});
            this.mainToolStrip.Location = new System.Drawing.Point(0, 23);
            this.mainToolStrip.Name = "mainToolStrip";
            this.helpProvider.SetShowHelp(this.mainToolStrip, true);
            this.mainToolStrip.Size = new System.Drawing.Size(1008, 42);
            this.mainToolStrip.TabIndex = 12;
            this.mainToolStrip.Text = "toolStrip1";
            // 
            // refreshToolStripButton
            // 
            this.refreshToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.refreshToolStripButton.Image = global::Evsator.Applications.Verification.Properties.Resources.Reports_Toolbar_Refresh;
            this.refreshToolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.refreshToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.refreshToolStripButton.Margin = new System.Windows.Forms.Padding(3);
            this.refreshToolStripButton.Name = "refreshToolStripButton";
            this.refreshToolStripButton.Size = new System.Drawing.Size(36, 36);
            this.refreshToolStripButton.Text = "Refresh";
            this.refreshToolStripButton.Click += new System.EventHandler(this.refreshToolStripButton_Click);
            // 
            // ReportsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1008, 730);
            this.Controls.Add(this.mainSplitContainer);
            this.Controls.Add(this.mainToolStrip);
            this.Controls.Add(this.reportsMenuStrip);
            this.helpProvider.SetHelpKeyword(this, "Reports-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.reportsMenuStrip;
            this.Name = "ReportsForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Reports";
            this.Load += new System.EventHandler(this.AuditLogReportsForm_Load);
            this.mainSplitContainer.Panel1.ResumeLayout(false);
            this.mainSplitContainer.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mainSplitContainer)).EndInit();
            this.mainSplitContainer.ResumeLayout(false);
            this.reportsContextMenuStrip.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.reportsDataGridView)).EndInit();
            this.copyContextMenuStrip.ResumeLayout(false);
            this.reportsMenuStrip.ResumeLayout(false);
            this.reportsMenuStrip.PerformLayout();
            this.mainToolStrip.ResumeLayout(false);
            this.mainToolStrip.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
