namespace Evsator.Applications.Verification.Config_controls
{
    partial class MultiPACSConfig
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
            this.clearButton = new System.Windows.Forms.Button();
            this.createButton = new System.Windows.Forms.Button();
            this.pacsConnectorsListView = new System.Windows.Forms.ListView();
            this.descriptionColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.pacsPluginTypeColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.pacsConnectorsContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.removeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.pacsConnectorsGroupBox = new System.Windows.Forms.GroupBox();
            this.pacsConnectorsTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.propertyGrid = new System.Windows.Forms.PropertyGrid();
            this.propertiesLabel = new System.Windows.Forms.Label();
            this.validateConfigurationParametersButton = new System.Windows.Forms.Button();
            this.templateFileButton = new System.Windows.Forms.Button();
            this.templateFileTextBox = new System.Windows.Forms.TextBox();
            this.pacsPluginTypeComboBox = new System.Windows.Forms.ComboBox();
            this.descriptionTextBox = new System.Windows.Forms.TextBox();
            this.templateFileLabel = new System.Windows.Forms.Label();
            this.pacsPluginTypeLabel = new System.Windows.Forms.Label();
            this.descriptionLabel = new System.Windows.Forms.Label();
            this.enabledCheckBox = new System.Windows.Forms.CheckBox();
            this.updateBadgeStatusCheckBox = new System.Windows.Forms.CheckBox();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.pacsPluginTypeBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.backgroundWorker = new System.ComponentModel.BackgroundWorker();
            this.pacsConnectorsContextMenuStrip.SuspendLayout();
            this.pacsConnectorsGroupBox.SuspendLayout();
            this.pacsConnectorsTableLayoutPanel.SuspendLayout();
            this.tableLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pacsPluginTypeBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // clearButton
            // 
            this.clearButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.clearButton.Location = new System.Drawing.Point(471, 669);
            this.clearButton.Name = "clearButton";
            this.clearButton.Size = new System.Drawing.Size(100, 28);
            this.clearButton.TabIndex = 11;
            this.clearButton.Text = "Clear";
            this.clearButton.UseVisualStyleBackColor = true;
            this.clearButton.Click += new System.EventHandler(this.clearButton_Click);
            // 
            // createButton
            // 
            this.createButton.Dock = System.Windows.Forms.DockStyle.Right;
            this.createButton.ForeColor = System.Drawing.SystemColors.ControlText;
            this.createButton.Location = new System.Drawing.Point(365, 669);
            this.createButton.Name = "createButton";
            this.createButton.Size = new System.Drawing.Size(100, 28);
            this.createButton.TabIndex = 10;
            this.createButton.Text = "Create";
            this.createButton.UseVisualStyleBackColor = true;
            this.createButton.Click += new System.EventHandler(this.createButton_Click);
            // 
            // pacsConnectorsListView
            // 
            this.pacsConnectorsListView.AllowColumnReorder = true;
            this.pacsConnectorsListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.descriptionColumnHeader,
            this.pacsPluginTypeColumnHeader});
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.pacsConnectorsListView, 3);
            this.pacsConnectorsListView.ContextMenuStrip = this.pacsConnectorsContextMenuStrip;
            this.pacsConnectorsListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsConnectorsListView.FullRowSelect = true;
            this.pacsConnectorsListView.GridLines = true;
            this.pacsConnectorsListView.HideSelection = false;
            this.pacsConnectorsListView.Location = new System.Drawing.Point(3, 3);
            this.pacsConnectorsListView.Name = "pacsConnectorsListView";
            this.pacsConnectorsListView.Size = new System.Drawing.Size(568, 229);
            this.pacsConnectorsListView.TabIndex = 2;
            this.toolTip.SetToolTip(this.pacsConnectorsListView, "Right-click for additional options.");
            this.pacsConnectorsListView.UseCompatibleStateImageBehavior = false;
            this.pacsConnectorsListView.View = System.Windows.Forms.View.Details;
            this.pacsConnectorsListView.VirtualMode = true;
            this.pacsConnectorsListView.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.pacsConnectorsListView_ColumnClick);
            this.pacsConnectorsListView.RetrieveVirtualItem += new System.Windows.Forms.RetrieveVirtualItemEventHandler(this.pacsConnectorsListView_RetrieveVirtualItem);
            this.pacsConnectorsListView.SelectedIndexChanged += new System.EventHandler(this.pacsConnectorsListView_SelectedIndexChanged);
            // 
            // descriptionColumnHeader
            // 
            this.descriptionColumnHeader.Tag = "Description";
            this.descriptionColumnHeader.Text = "Description";
            this.descriptionColumnHeader.Width = 334;
            // 
            // pacsPluginTypeColumnHeader
            // 
            this.pacsPluginTypeColumnHeader.Tag = "PACS Plug-in Type";
            this.pacsPluginTypeColumnHeader.Text = "PACS Plug-in Type";
            this.pacsPluginTypeColumnHeader.Width = 170;
            // 
            // pacsConnectorsContextMenuStrip
            // 
            this.pacsConnectorsContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.removeToolStripMenuItem});
            this.pacsConnectorsContextMenuStrip.Name = "pacsPluginsContextMenuStrip";
            this.pacsConnectorsContextMenuStrip.Size = new System.Drawing.Size(253, 26);
            // 
            // removeToolStripMenuItem
            // 
            this.removeToolStripMenuItem.Name = "removeToolStripMenuItem";
            this.removeToolStripMenuItem.Size = new System.Drawing.Size(252, 22);
            this.removeToolStripMenuItem.Text = "Remove PACS from configuration";
            this.removeToolStripMenuItem.Click += new System.EventHandler(this.removeToolStripMenuItem_Click);
            // 
            // pacsConnectorsGroupBox
            // 
            this.pacsConnectorsGroupBox.Controls.Add(this.pacsConnectorsTableLayoutPanel);
            this.pacsConnectorsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsConnectorsGroupBox.Location = new System.Drawing.Point(0, 0);
            this.pacsConnectorsGroupBox.Margin = new System.Windows.Forms.Padding(0);
            this.pacsConnectorsGroupBox.Name = "pacsConnectorsGroupBox";
            this.pacsConnectorsGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
            this.pacsConnectorsGroupBox.Size = new System.Drawing.Size(634, 719);
            this.pacsConnectorsGroupBox.TabIndex = 0;
            this.pacsConnectorsGroupBox.TabStop = false;
            this.pacsConnectorsGroupBox.Text = "PACS connectors";
            // 
            // pacsConnectorsTableLayoutPanel
            // 
            this.pacsConnectorsTableLayoutPanel.ColumnCount = 3;
            this.pacsConnectorsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
            this.pacsConnectorsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pacsConnectorsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 106F));
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.propertyGrid, 0, 7);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.propertiesLabel, 0, 6);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.validateConfigurationParametersButton, 0, 8);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.templateFileButton, 2, 4);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.templateFileTextBox, 1, 4);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.pacsPluginTypeComboBox, 1, 3);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.descriptionTextBox, 1, 2);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.templateFileLabel, 0, 4);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.pacsPluginTypeLabel, 0, 3);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.descriptionLabel, 0, 2);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.pacsConnectorsListView, 0, 0);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.clearButton, 2, 9);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.createButton, 1, 9);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.enabledCheckBox, 0, 1);
            this.pacsConnectorsTableLayoutPanel.Controls.Add(this.updateBadgeStatusCheckBox, 0, 5);
            this.pacsConnectorsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsConnectorsTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
            this.pacsConnectorsTableLayoutPanel.Name = "pacsConnectorsTableLayoutPanel";
            this.pacsConnectorsTableLayoutPanel.RowCount = 10;
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsConnectorsTableLayoutPanel.Size = new System.Drawing.Size(574, 700);
            this.pacsConnectorsTableLayoutPanel.TabIndex = 13;
            // 
            // propertyGrid
            // 
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.propertyGrid, 3);
            this.propertyGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.propertyGrid.LineColor = System.Drawing.SystemColors.ControlDark;
            this.propertyGrid.Location = new System.Drawing.Point(3, 405);
            this.propertyGrid.Name = "propertyGrid";
            this.propertyGrid.PropertySort = System.Windows.Forms.PropertySort.Categorized;
            this.propertyGrid.Size = new System.Drawing.Size(568, 229);
            this.propertyGrid.TabIndex = 21;
            this.propertyGrid.ToolbarVisible = false;
            this.propertyGrid.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.propertyGrid_PropertyValueChanged);
            // 
            // propertiesLabel
            // 
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.propertiesLabel, 3);
            this.propertiesLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.propertiesLabel.Location = new System.Drawing.Point(3, 375);
            this.propertiesLabel.Name = "propertiesLabel";
            this.propertiesLabel.Size = new System.Drawing.Size(568, 27);
            this.propertiesLabel.TabIndex = 20;
            this.propertiesLabel.Text = "Properties";
            this.propertiesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // validateConfigurationParametersButton
            // 
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.validateConfigurationParametersButton, 3);
            this.validateConfigurationParametersButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this.validateConfigurationParametersButton.Location = new System.Drawing.Point(3, 640);
            this.validateConfigurationParametersButton.Name = "validateConfigurationParametersButton";
            this.validateConfigurationParametersButton.Size = new System.Drawing.Size(568, 23);
            this.validateConfigurationParametersButton.TabIndex = 19;
            this.validateConfigurationParametersButton.Text = "Validate configuration parameters...";
            this.validateConfigurationParametersButton.UseVisualStyleBackColor = true;
            this.validateConfigurationParametersButton.Click += new System.EventHandler(this.validateConfigurationParametersButton_Click);
            // 
            // templateFileButton
            // 
            this.templateFileButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this.templateFileButton.Location = new System.Drawing.Point(471, 320);
            this.templateFileButton.Name = "templateFileButton";
            this.templateFileButton.Size = new System.Drawing.Size(100, 23);
            this.templateFileButton.TabIndex = 18;
            this.templateFileButton.Text = "Browse...";
            this.templateFileButton.UseVisualStyleBackColor = true;
            this.templateFileButton.Click += new System.EventHandler(this.templateFileButton_Click);
            // 
            // templateFileTextBox
            // 
            this.templateFileTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.templateFileTextBox.Location = new System.Drawing.Point(123, 320);
            this.templateFileTextBox.Name = "templateFileTextBox";
            this.templateFileTextBox.Size = new System.Drawing.Size(342, 20);
            this.templateFileTextBox.TabIndex = 17;
            this.templateFileTextBox.TextChanged += new System.EventHandler(this.templateFileTextBox_TextChanged);
            // 
            // pacsPluginTypeComboBox
            // 
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.pacsPluginTypeComboBox, 2);
            this.pacsPluginTypeComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsPluginTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.pacsPluginTypeComboBox.FormattingEnabled = true;
            this.pacsPluginTypeComboBox.Location = new System.Drawing.Point(123, 293);
            this.pacsPluginTypeComboBox.Name = "pacsPluginTypeComboBox";
            this.pacsPluginTypeComboBox.Size = new System.Drawing.Size(448, 21);
            this.pacsPluginTypeComboBox.Sorted = true;
            this.pacsPluginTypeComboBox.TabIndex = 16;
            this.pacsPluginTypeComboBox.SelectedIndexChanged += new System.EventHandler(this.pacsPluginTypeComboBox_SelectedIndexChanged);
            this.pacsPluginTypeComboBox.Format += new System.Windows.Forms.ListControlConvertEventHandler(this.pacsPluginTypeComboBox_Format);
            // 
            // descriptionTextBox
            // 
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.descriptionTextBox, 2);
            this.descriptionTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.descriptionTextBox.Location = new System.Drawing.Point(123, 267);
            this.descriptionTextBox.Name = "descriptionTextBox";
            this.descriptionTextBox.Size = new System.Drawing.Size(448, 20);
            this.descriptionTextBox.TabIndex = 15;
            this.descriptionTextBox.TextChanged += new System.EventHandler(this.descriptionTextBox_TextChanged);
            // 
            // templateFileLabel
            // 
            this.templateFileLabel.AutoSize = true;
            this.templateFileLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.templateFileLabel.Location = new System.Drawing.Point(3, 317);
            this.templateFileLabel.Name = "templateFileLabel";
            this.templateFileLabel.Size = new System.Drawing.Size(114, 29);
            this.templateFileLabel.TabIndex = 14;
            this.templateFileLabel.Text = "Template file";
            this.templateFileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // pacsPluginTypeLabel
            // 
            this.pacsPluginTypeLabel.AutoSize = true;
            this.pacsPluginTypeLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsPluginTypeLabel.Location = new System.Drawing.Point(3, 290);
            this.pacsPluginTypeLabel.Name = "pacsPluginTypeLabel";
            this.pacsPluginTypeLabel.Size = new System.Drawing.Size(114, 27);
            this.pacsPluginTypeLabel.TabIndex = 13;
            this.pacsPluginTypeLabel.Text = "PACS Plug-in type";
            this.pacsPluginTypeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // descriptionLabel
            // 
            this.descriptionLabel.AutoSize = true;
            this.descriptionLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.descriptionLabel.Location = new System.Drawing.Point(3, 264);
            this.descriptionLabel.Name = "descriptionLabel";
            this.descriptionLabel.Size = new System.Drawing.Size(114, 26);
            this.descriptionLabel.TabIndex = 12;
            this.descriptionLabel.Text = "Description";
            this.descriptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // enabledCheckBox
            // 
            this.enabledCheckBox.AutoSize = true;
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.enabledCheckBox, 3);
            this.enabledCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.enabledCheckBox.Location = new System.Drawing.Point(3, 238);
            this.enabledCheckBox.Name = "enabledCheckBox";
            this.enabledCheckBox.Padding = new System.Windows.Forms.Padding(3);
            this.enabledCheckBox.Size = new System.Drawing.Size(568, 23);
            this.enabledCheckBox.TabIndex = 22;
            this.enabledCheckBox.Text = "Enable this PACS connector";
            this.enabledCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.enabledCheckBox.UseVisualStyleBackColor = true;
            this.enabledCheckBox.CheckedChanged += new System.EventHandler(this.enabledCheckBox_CheckedChanged);
            // 
            // updateBadgeStatusCheckBox
            // 
            this.updateBadgeStatusCheckBox.AutoSize = true;
            this.pacsConnectorsTableLayoutPanel.SetColumnSpan(this.updateBadgeStatusCheckBox, 3);
            this.updateBadgeStatusCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.updateBadgeStatusCheckBox.Location = new System.Drawing.Point(3, 349);
            this.updateBadgeStatusCheckBox.Name = "updateBadgeStatusCheckBox";
            this.updateBadgeStatusCheckBox.Padding = new System.Windows.Forms.Padding(3);
            this.updateBadgeStatusCheckBox.Size = new System.Drawing.Size(568, 23);
            this.updateBadgeStatusCheckBox.TabIndex = 23;
            this.updateBadgeStatusCheckBox.Text = "Update badge status";
            this.updateBadgeStatusCheckBox.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.updateBadgeStatusCheckBox.UseVisualStyleBackColor = true;
            this.updateBadgeStatusCheckBox.CheckedChanged += new System.EventHandler(this.updateBadgeStatusCheckBox_CheckedChanged);
            // 
            // openFileDialog
            // 
            this.openFileDialog.Filter = "Template Files|*.xml";
            // 
            // tableLayoutPanel
            // 
            this.tableLayoutPanel.ColumnCount = 1;
            this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel.Controls.Add(this.pacsConnectorsGroupBox, 0, 0);
            this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 1;
            this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel.Size = new System.Drawing.Size(634, 719);
            this.tableLayoutPanel.TabIndex = 1;
            // 
            // pacsPluginTypeBindingSource
            // 
            this.pacsPluginTypeBindingSource.AllowNew = false;
            this.pacsPluginTypeBindingSource.Sort = "";
            // 
            // backgroundWorker
            // 
            this.backgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker_DoWork);
            this.backgroundWorker.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker_RunWorkerCompleted);
            // 
            // MultiPACSConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanel);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "MultiPACSConfig";
            this.Padding = new System.Windows.Forms.Padding(3);
            this.Size = new System.Drawing.Size(640, 725);
            this.Load += new System.EventHandler(this.MultiPACSConfig_Load);
            this.pacsConnectorsContextMenuStrip.ResumeLayout(false);
            this.pacsConnectorsGroupBox.ResumeLayout(false);
            this.pacsConnectorsTableLayoutPanel.ResumeLayout(false);
            this.pacsConnectorsTableLayoutPanel.PerformLayout();
            this.tableLayoutPanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pacsPluginTypeBindingSource)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button clearButton;
        private System.Windows.Forms.Button createButton;
        private System.Windows.Forms.ListView pacsConnectorsListView;
        private System.Windows.Forms.ColumnHeader descriptionColumnHeader;
        private System.Windows.Forms.ColumnHeader pacsPluginTypeColumnHeader;
        private System.Windows.Forms.GroupBox pacsConnectorsGroupBox;
        private System.Windows.Forms.ContextMenuStrip pacsConnectorsContextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem removeToolStripMenuItem;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.TableLayoutPanel pacsConnectorsTableLayoutPanel;
        private System.Windows.Forms.OpenFileDialog openFileDialog;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
        private System.Windows.Forms.BindingSource pacsPluginTypeBindingSource;
        private System.Windows.Forms.PropertyGrid propertyGrid;
        private System.Windows.Forms.Label propertiesLabel;
        private System.Windows.Forms.Button validateConfigurationParametersButton;
        private System.Windows.Forms.Button templateFileButton;
        private System.Windows.Forms.TextBox templateFileTextBox;
        private System.Windows.Forms.ComboBox pacsPluginTypeComboBox;
        private System.Windows.Forms.TextBox descriptionTextBox;
        private System.Windows.Forms.Label templateFileLabel;
        private System.Windows.Forms.Label pacsPluginTypeLabel;
        private System.Windows.Forms.Label descriptionLabel;
        private System.ComponentModel.BackgroundWorker backgroundWorker;
        private System.Windows.Forms.CheckBox enabledCheckBox;
        private System.Windows.Forms.CheckBox updateBadgeStatusCheckBox;
    }
}
