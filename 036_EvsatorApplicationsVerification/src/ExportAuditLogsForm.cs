/*
 * Exports audit sessions to a folder the user picks, running the export on a worker thread while a
 * UI timer polls for the end. Browse sets the folder, and enables Start only when a folder is
 * chosen and the audit controller's file exists. Start disables both buttons, shows the progress
 * bar, starts the timer and launches the thread. The thread reports back only through the volatile
 * done flag and the caught exception. On each tick, the UI thread reads these to show success or
 * the error, offer cleanup and re-enable the buttons.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Application.Framework.Interfaces;

namespace Evsator.Applications.Verification
{
    public class ExportAuditLogsForm : Form
    {
        private readonly IApplicationFramework _appFramework;
        /// <summary>
        /// The worker thread sets this in its finally block and the UI thread clears it; it is
        /// volatile so each timer tick sees the latest write.
        /// </summary>
        private volatile bool _threadEnded;
        /// <summary>
        /// Null after a successful export; otherwise holds whatever the worker caught.
        /// </summary>
        private volatile Exception _ex;

        private IContainer components;
        private Button _StartButton;
        private Button _CloseButton;
        private ProgressBar _ProgressBar;
        private TextBox _AuditLogFolderTextBox;
        private Button _BrowseButton;
        private System.Windows.Forms.Timer timer;
        private FolderBrowserDialog folderBrowserDialog;
        private Label label1;
        private TableLayoutPanel tableLayoutPanel;
        private Panel panel1;
        private Panel panel2;
        private HelpProvider helpProvider;

        public ExportAuditLogsForm(IApplicationFramework appFramework)
        {
            _appFramework = appFramework;
            InitializeComponent();
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        private void ExportAuditLogsForm_Load(object sender, EventArgs e)
        {
            // The tick handler is attached here, not in the designer code, and the timer stays off
            // until Start turns it on.
            timer.Enabled = false;
            timer.Tick += timer_Tick;
        }

        private void timer_Tick(object sender, EventArgs e)
        {
            // Wraps the bar to its minimum before incrementing, so Value never goes past Maximum:
            // at Maximum 100 it drops to Minimum and then becomes Minimum + 1.
            if (_ProgressBar.Value >= _ProgressBar.Maximum) {
                _ProgressBar.Value = _ProgressBar.Minimum;
            }
            _ProgressBar.Value++;

            // The worker sets the exception before its finally block sets the flag, so once the
            // flag is seen the exception field is final. The flag is cleared so the next tick does
            // not handle the same run again.
            if (_threadEnded) {
                _threadEnded = false;
                timer.Enabled = false;
                _ProgressBar.Visible = false;

                if (_ex == null) {
                    MessageBox.Show("Successfully Exported Audit Sessions");

                    if (MessageBox.Show("Cleanup audit file?\r\nEnsure that you have verified the exported files before cleaning them up.",
                        AppFramework.ApplicationProduct, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                        MessageBoxDefaultButton.Button1) == DialogResult.Yes) {

                        // After cleanup, Start stays disabled; only Close is re-enabled below.
                        _appFramework.AuditController.Cleanup();
                    } else {
                        _StartButton.Enabled = true;
                    }
                } else {
                    ExceptionForm.Show(this, "Unexpected exception encountered while attempting to export audit sessions.", _ex);
                    _StartButton.Enabled = true;
                }
                _CloseButton.Enabled = true;
            }
        }

        private void _StartButton_Click(object sender, EventArgs e)
        {
            _StartButton.Enabled = false;
            _CloseButton.Enabled = false;

            // The folder is read here on the UI thread and captured by the lambda, so the worker
            // never touches the text box.
            var uploadFileDir = _AuditLogFolderTextBox.Text;

            _ex = null;

            _ProgressBar.Value = 0;
            _ProgressBar.Visible = true;

            timer.Interval = 100;
            timer.Enabled = true;

            _threadEnded = false;
            // Exceptions are caught and stored, not rethrown, so the UI learns of failure only by
            // polling the fields.
            new Thread(() => {
                try {
                    _appFramework.AuditController.Export(uploadFileDir);
                } catch (Exception ex) {
                    _ex = ex;
                } finally {
                    _threadEnded = true;
                }
            }).Start();
        }

        private void _CloseButton_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }

        private void _BrowseButton_Click(object sender, EventArgs e)
        {
            // A non-empty path that does not exist yet is created first, so the dialog can open at
            // it.
            if (!string.IsNullOrEmpty(_AuditLogFolderTextBox.Text)
                && !Directory.Exists(_AuditLogFolderTextBox.Text)) {

                Directory.CreateDirectory(_AuditLogFolderTextBox.Text);
            }

            var dlg = new FolderBrowserDialog
            {
                SelectedPath = _AuditLogFolderTextBox.Text
            };
            if (dlg.ShowDialog() == DialogResult.OK) {
                _AuditLogFolderTextBox.Text = dlg.SelectedPath;
            }

            // Start needs both a folder and an existing file at the controller's FileName. A
            // cancelled dialog keeps the old path but still runs this check again.
            _StartButton.Enabled =
                !string.IsNullOrEmpty(_AuditLogFolderTextBox.Text)
                && File.Exists(_appFramework.AuditController.FileName);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new Container();
            this._StartButton = new Button();
            this._CloseButton = new Button();
            this._ProgressBar = new ProgressBar();
            this._AuditLogFolderTextBox = new TextBox();
            this._BrowseButton = new Button();
            this.timer = new System.Windows.Forms.Timer(this.components);
            this.folderBrowserDialog = new FolderBrowserDialog();
            this.label1 = new Label();
            this.tableLayoutPanel = new TableLayoutPanel();
            this.panel1 = new Panel();
            this.panel2 = new Panel();
            this.helpProvider = new HelpProvider();
            this.tableLayoutPanel.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            //
            // _StartButton
            //
            this._StartButton.Anchor = AnchorStyles.Bottom;
            this._StartButton.Enabled = false;
            this._StartButton.Font = new Font("Tahoma", 8F);
            this._StartButton.Location = new Point(89, 29);
            this._StartButton.Name = "_StartButton";
            this._StartButton.Size = new Size(75, 23);
            this._StartButton.TabIndex = 11;
            this._StartButton.Text = "Start";
            this._StartButton.Click += new EventHandler(this._StartButton_Click);
            //
            // _CloseButton
            //
            this._CloseButton.Anchor = AnchorStyles.Bottom;
            this._CloseButton.Font = new Font("Tahoma", 8F);
            this._CloseButton.Location = new Point(170, 29);
            this._CloseButton.Name = "_CloseButton";
            this._CloseButton.Size = new Size(75, 23);
            this._CloseButton.TabIndex = 12;
            this._CloseButton.Text = "Close";
            this._CloseButton.Click += new EventHandler(this._CloseButton_Click);
            //
            // _ProgressBar
            //
            this._ProgressBar.Dock = DockStyle.Fill;
            this._ProgressBar.Enabled = false;
            this._ProgressBar.Location = new Point(9, 74);
            this._ProgressBar.Name = "_ProgressBar";
            this._ProgressBar.Size = new Size(334, 20);
            this._ProgressBar.Style = ProgressBarStyle.Marquee;
            this._ProgressBar.TabIndex = 10;
            this._ProgressBar.Visible = false;
            //
            // _AuditLogFolderTextBox
            //
            this._AuditLogFolderTextBox.Dock = DockStyle.Fill;
            this._AuditLogFolderTextBox.Enabled = false;
            this._AuditLogFolderTextBox.Font = new Font("Tahoma", 8F);
            this._AuditLogFolderTextBox.Location = new Point(9, 48);
            this._AuditLogFolderTextBox.Name = "_AuditLogFolderTextBox";
            this._AuditLogFolderTextBox.ReadOnly = true;
            this._AuditLogFolderTextBox.Size = new Size(334, 20);
            this._AuditLogFolderTextBox.TabIndex = 9;
            //
            // _BrowseButton
            //
            this._BrowseButton.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this._BrowseButton.Font = new Font("Tahoma", 8F);
            this._BrowseButton.Location = new Point(256, 7);
            this._BrowseButton.Name = "_BrowseButton";
            this._BrowseButton.Size = new Size(75, 23);
            this._BrowseButton.TabIndex = 8;
            this._BrowseButton.Text = "Browse...";
            this._BrowseButton.Click += new EventHandler(this._BrowseButton_Click);
            //
            // folderBrowserDialog
            //
            this.folderBrowserDialog.Description = "Choose an audit file export folder";
            //
            // label1
            //
            this.label1.AutoSize = true;
            this.label1.Location = new Point(3, 12);
            this.label1.Name = "label1";
            this.label1.Size = new Size(92, 13);
            this.label1.TabIndex = 13;
            this.label1.Text = "Export to directory";
            //
            // tableLayoutPanel
            //
            this.tableLayoutPanel.ColumnCount = 1;
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel.Controls.Add(this._ProgressBar, 0, 2);
            this.tableLayoutPanel.Controls.Add(this._AuditLogFolderTextBox, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.panel1, 0, 0);
            this.tableLayoutPanel.Controls.Add(this.panel2, 0, 3);
            this.tableLayoutPanel.Dock = DockStyle.Fill;
            this.tableLayoutPanel.Location = new Point(0, 0);
            this.tableLayoutPanel.Margin = new Padding(0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.Padding = new Padding(6);
            this.tableLayoutPanel.RowCount = 4;
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.Size = new Size(352, 164);
            this.tableLayoutPanel.TabIndex = 14;
            //
            // panel1
            //
            this.panel1.AutoSize = true;
            this.panel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.panel1.Controls.Add(this.label1);
            this.panel1.Controls.Add(this._BrowseButton);
            this.panel1.Dock = DockStyle.Fill;
            this.panel1.Location = new Point(9, 9);
            this.panel1.Name = "panel1";
            this.panel1.Size = new Size(334, 33);
            this.panel1.TabIndex = 11;
            //
            // panel2
            //
            this.panel2.AutoSize = true;
            this.panel2.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.panel2.Controls.Add(this._CloseButton);
            this.panel2.Controls.Add(this._StartButton);
            this.panel2.Dock = DockStyle.Fill;
            this.panel2.Location = new Point(9, 100);
            this.panel2.Name = "panel2";
            this.panel2.Size = new Size(334, 55);
            this.panel2.TabIndex = 12;
            //
            // ExportAuditLogsForm
            //
            this.AutoScaleDimensions = new SizeF(96F, 96F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.AutoSize = true;
            this.ClientSize = new Size(352, 164);
            this.ControlBox = false;
            this.Controls.Add(this.tableLayoutPanel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, "Export-Audit-Logs-Form.html");
            this.helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            this.Name = "ExportAuditLogsForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Export Audit Logs";
            this.Load += new EventHandler(this.ExportAuditLogsForm_Load);
            this.tableLayoutPanel.ResumeLayout(false);
            this.tableLayoutPanel.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
