/*
 * Edits a report's title and SQL query in a modal dialog, with OK and Cancel set as the accept and
 * cancel buttons. Setting the Report property fills the two text boxes, and reading it builds a
 * new Report from their text. So callers set it before showing the dialog and read it after OK.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Application.Framework.Interfaces;
using Evsator.Application.Framework.Source;

namespace Evsator.Applications.Verification
{
    public class ReportEditorForm : Form
    {
        private IContainer components;
        private TextBox reportSQLTextBox;
        private Button okButton;
        private Button cancelButton;
        private TableLayoutPanel mainTableLayoutPanel;
        private GroupBox reportSQLGroupBox;
        private GroupBox reportTitleGroupBox;
        private TextBox reportTitleTextBox;
        private HelpProvider helpProvider;

        public ReportEditorForm()
        {
            InitializeComponent();
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Each get returns a new Report object, so edits are never written back into the instance
        /// that was set.
        /// </summary>
        public IReport Report
        {
            get
            {
                return
                    new Report
                        {
                            Name = reportTitleTextBox.Text,
                            Query = reportSQLTextBox.Text
                        };
            }
            set
            {
                // A null value fills in defaults: the title "New Report" and a query selecting
                // every row of AuditLogs.
                reportTitleTextBox.Text = value != null ? value.Name : "New Report";
                reportSQLTextBox.Text = value != null ? value.Query : "SELECT * FROM AuditLogs;";
            }
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(ReportEditorForm));
            this.reportSQLTextBox = new TextBox();
            this.okButton = new Button();
            this.cancelButton = new Button();
            this.mainTableLayoutPanel = new TableLayoutPanel();
            this.reportSQLGroupBox = new GroupBox();
            this.reportTitleGroupBox = new GroupBox();
            this.reportTitleTextBox = new TextBox();
            this.helpProvider = new HelpProvider();
            this.mainTableLayoutPanel.SuspendLayout();
            this.reportSQLGroupBox.SuspendLayout();
            this.reportTitleGroupBox.SuspendLayout();
            this.SuspendLayout();
            //
            // reportSQLTextBox
            //
            this.reportSQLTextBox.Dock = DockStyle.Fill;
            this.reportSQLTextBox.Font = new Font("Courier New", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.reportSQLTextBox.Location = new Point(30, 16);
            this.reportSQLTextBox.Multiline = true;
            this.reportSQLTextBox.Name = "reportSQLTextBox";
            this.reportSQLTextBox.ScrollBars = ScrollBars.Both;
            this.reportSQLTextBox.Size = new Size(546, 326);
            this.reportSQLTextBox.TabIndex = 2;
            //
            // okButton
            //
            this.okButton.DialogResult = DialogResult.OK;
            this.okButton.Dock = DockStyle.Right;
            this.okButton.Location = new Point(203, 413);
            this.okButton.Name = "okButton";
            this.okButton.Size = new Size(100, 23);
            this.okButton.TabIndex = 4;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            //
            // cancelButton
            //
            this.cancelButton.DialogResult = DialogResult.Cancel;
            this.cancelButton.Dock = DockStyle.Left;
            this.cancelButton.Location = new Point(309, 413);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new Size(100, 23);
            this.cancelButton.TabIndex = 5;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            //
            // mainTableLayoutPanel
            //
            this.mainTableLayoutPanel.ColumnCount = 2;
            this.mainTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.mainTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.mainTableLayoutPanel.Controls.Add(this.cancelButton, 1, 2);
            this.mainTableLayoutPanel.Controls.Add(this.okButton, 0, 2);
            this.mainTableLayoutPanel.Controls.Add(this.reportSQLGroupBox, 0, 1);
            this.mainTableLayoutPanel.Controls.Add(this.reportTitleGroupBox, 0, 0);
            this.mainTableLayoutPanel.Dock = DockStyle.Fill;
            this.mainTableLayoutPanel.Location = new Point(0, 0);
            this.mainTableLayoutPanel.Name = "mainTableLayoutPanel";
            this.mainTableLayoutPanel.RowCount = 3;
            this.mainTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 50F));
            this.mainTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.mainTableLayoutPanel.RowStyles.Add(new RowStyle());
            this.mainTableLayoutPanel.Size = new Size(612, 439);
            this.mainTableLayoutPanel.TabIndex = 6;
            //
            // reportSQLGroupBox
            //
            this.mainTableLayoutPanel.SetColumnSpan(this.reportSQLGroupBox, 2);
            this.reportSQLGroupBox.Controls.Add(this.reportSQLTextBox);
            this.reportSQLGroupBox.Dock = DockStyle.Fill;
            this.reportSQLGroupBox.Location = new Point(3, 53);
            this.reportSQLGroupBox.Name = "reportSQLGroupBox";
            this.reportSQLGroupBox.Padding = new Padding(30, 3, 30, 12);
            this.reportSQLGroupBox.Size = new Size(606, 354);
            this.reportSQLGroupBox.TabIndex = 6;
            this.reportSQLGroupBox.TabStop = false;
            this.reportSQLGroupBox.Text = "Report SQL";
            //
            // reportTitleGroupBox
            //
            this.mainTableLayoutPanel.SetColumnSpan(this.reportTitleGroupBox, 2);
            this.reportTitleGroupBox.Controls.Add(this.reportTitleTextBox);
            this.reportTitleGroupBox.Dock = DockStyle.Fill;
            this.reportTitleGroupBox.Location = new Point(3, 3);
            this.reportTitleGroupBox.Name = "reportTitleGroupBox";
            this.reportTitleGroupBox.Padding = new Padding(30, 3, 30, 12);
            this.reportTitleGroupBox.Size = new Size(606, 44);
            this.reportTitleGroupBox.TabIndex = 7;
            this.reportTitleGroupBox.TabStop = false;
            this.reportTitleGroupBox.Text = "Report title";
            //
            // reportTitleTextBox
            //
            this.reportTitleTextBox.Dock = DockStyle.Fill;
            this.reportTitleTextBox.Location = new Point(30, 16);
            this.reportTitleTextBox.Name = "reportTitleTextBox";
            this.reportTitleTextBox.Size = new Size(546, 20);
            this.reportTitleTextBox.TabIndex = 0;
            //
            // ReportEditorForm
            //
            this.AcceptButton = this.okButton;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new Size(612, 439);
            this.ControlBox = false;
            this.Controls.Add(this.mainTableLayoutPanel);
            this.helpProvider.SetHelpKeyword(this, "Report-Editor-Form.html");
            this.helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            this.Icon = ((Icon)(resources.GetObject("$this.Icon")));
            this.Name = "ReportEditorForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Report Editor";
            this.mainTableLayoutPanel.ResumeLayout(false);
            this.reportSQLGroupBox.ResumeLayout(false);
            this.reportSQLGroupBox.PerformLayout();
            this.reportTitleGroupBox.ResumeLayout(false);
            this.reportTitleGroupBox.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion
    }
}
