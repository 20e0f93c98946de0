/*
 * Runs a data synchronization with a configured server on a background thread, started either by
 * the Start button or by a one-shot five-minute timer while auto sync is checked.
 * startButton_Click stops the timer, sets _synchronizing, disables the buttons and starts a thread
 * that calls SynchronizeData. That thread's finally block marshals back to the UI thread to
 * re-enable the controls, clear the flag and re-arm the timer through UpdateTimer. SynchronizeData
 * checks for a software update, updates configuration, uploads audit sessions and submits offline
 * credential files. It reports through SetStatus and CommunicationsProgress, which reach the
 * controls through Invoke.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.Diagnostics;
using System.IO;
using log4net;
using System.Drawing;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification {
    public class SynchronizeDataForm : Form {
        private static readonly ILog log = LogManager.GetLogger(typeof(SynchronizeDataForm));

        private readonly Form _parentForm;
        protected readonly IApplicationFramework _framework;
        /// <summary>
        /// Read from configuration in the constructor and re-read at the end of a successful
        /// SynchronizeData unless AppFramework.IsOmniCheck is set; DisplayLastSync shows it.
        /// </summary>
        protected DateTime _lastSync;
        private System.Threading.Timer _timer;
        /// <summary>
        /// Set in startButton_Click and cleared inside the Invoke in its finally block, so it is
        /// only written on the UI thread; while true, UpdateTimer does nothing and further starts
        /// return early.
        /// </summary>
        private bool _synchronizing = false;
        /// <summary>
        /// Stays null until InitializeTimeTracker is called; while null, CommunicationsProgress
        /// moves the bar but writes no time-remaining estimate.
        /// </summary>
        private string timerMsgPrefix = null;
        /// <summary>
        /// start is the reference time for the remaining-time estimate; lastUpdate limits estimates
        /// to one per second.
        /// </summary>
        private DateTime start = DateTime.Now;
        private DateTime lastUpdate = DateTime.Now;

        private System.ComponentModel.IContainer components = null;
        private GroupBox groupBox;
        private Button testButton;
        private Label label1;
        private Button startButton;
        private Button closeButton;
        private TextBox statusTextBox;
        private ProgressBar progressBar;
        private TextBox serverTextBox;
        private TextBox lastSyncTextBox;
        private Label label2;
        private CheckBox autoSyncCheckBox;
        private TableLayoutPanel tableLayoutPanel;
        private HelpProvider helpProvider;

        /// <summary>
        /// Setting a different value raises CheckStateChanged, which reruns UpdateTimer.
        /// </summary>
        public bool AutoSync {
            get { return autoSyncCheckBox.Checked; }
            set { autoSyncCheckBox.Checked = value; }
        }

        /// <summary>
        /// InitializeComponent must run before any control field is used. The designer checks
        /// autoSyncCheckBox before attaching its handler, so the UpdateTimer call here arms the
        /// first timer.
        /// </summary>
        public SynchronizeDataForm(Form parentForm, IApplicationFramework framework) {
            _parentForm = parentForm;
            _framework = framework;
            InitializeComponent();

            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;

            serverTextBox.Text = framework.Configuration.ServerUrl;
            progressBar.Visible = false;
            _lastSync = _framework.Configuration.LastSync;

            UpdateTimer();
        }

        /// <summary>
        /// When checked, disposes any previous timer and creates a one-shot timer (period -1) due
        /// in 300000 ms, so at most one auto sync is pending. The callback runs on a thread-pool
        /// thread, so it uses Invoke to run startButton_Click on the UI thread. When unchecked, the
        /// timer is stopped rather than disposed, and the status is cleared only if it holds the
        /// auto-sync notice.
        /// </summary>
        private void UpdateTimer() {
            if (!_synchronizing) {
                if (autoSyncCheckBox.Checked) {
                    if (_timer != null) {
                        _timer.Dispose();
                    }

                    _timer = new System.Threading.Timer(delegate(object e) {
                        Invoke((ThreadStart)delegate() {
                            startButton_Click(null, null);
                        });

                    }, null, 300000, -1);

                    // Appends on a new line when the status already has text; the time shown is
                    // computed here, apart from the timer's own due time.
                    statusTextBox.Text += (statusTextBox.Text == "" ? "" : "\r\n") + "Auto sync will occur at " + DateTime.Now.AddMinutes(5);
                }
                else {
                    _timer.Change(Timeout.Infinite, Timeout.Infinite);

                    if (statusTextBox.Text.IndexOf("Auto sync will occur at") > -1) {
                        statusTextBox.Text = "";
                    }
                }
            }
        }

        protected override void OnLoad(EventArgs e) {
            base.OnLoad(e);
            DisplayLastSync();
        }

        /// <summary>
        /// Disposing the timer stops any pending callback from invoking onto the closing form.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e) {
            base.OnClosing(e);
            _timer.Dispose();
        }

        /// <summary>
        /// Called from the sync thread as well, so it re-invokes itself on the UI thread first.
        /// </summary>
        internal void DisplayLastSync() {
            if (InvokeRequired) {
                Invoke((ThreadStart)delegate() {
                    DisplayLastSync();
                });

                return;
            }

            // Both the default DateTime and 1970-01-01 count as never synchronized; any other
            // value uses DateTime's default string form.
            lastSyncTextBox.Text = _lastSync == default(DateTime) || _lastSync == new DateTime(1970, 1, 1) ? "Never" : _lastSync + "";
        }

        /// <summary>
        /// Runs the handshake on the UI thread, blocking it. Update() repaints the cleared status
        /// and disabled buttons before the call, and finally re-enables the buttons whether the
        /// handshake succeeds or throws.
        /// </summary>
        private void buttonTestConnection_Click(object sender, EventArgs e) {
            this.closeButton.Enabled = false;
            this.startButton.Enabled = false;
            this.testButton.Enabled = false;
            SetStatus("");
            this.Update();

            try {
                _framework.RemoteCommunications.PerformHandshake();
                SetStatus("The attempted connection to the server was successful", Color.Green);
            }
            catch (Exception ex) {
                SetStatus("The attempted connection to the server was unsuccessful: " + ex.Message, Color.Red);
            }
            finally {
                this.closeButton.Enabled = true;
                this.startButton.Enabled = true;
                this.testButton.Enabled = true;
            }
        }

        private void startButton_Click(object sender, EventArgs e) {
            // Stops a pending auto sync before a manual one begins. The timer calls this method
            // with null arguments.
            _timer.Change(Timeout.Infinite, Timeout.Infinite);

            if (_synchronizing) {
                log.DebugFormat("Already syncing, nothing to do.");

                return;
            }

            _synchronizing = true;
            closeButton.Enabled = false;
            startButton.Enabled = false;
            testButton.Enabled = false;
            progressBar.Value = 0;
            progressBar.Visible = true;
            SetStatus("");
            this.Update();

            new Thread(delegate() {
                try {
                    log.Info("Beginning data synchronization...");

                    // False means the user accepted a software update and both forms were closed,
                    // so no completion status is written.
                    if (!SynchronizeData()) {
                        return;
                    }

                    log.Info("Data synchronization is complete.");
                    SetStatus("Synchronization complete.", Color.Green);
                    DisplayLastSync();
                }
                catch (Exception ex) {
                    log.ErrorFormat("Error synchronizing data: {0}, stack: {1}", ex.Message, ex.StackTrace);
                    SetStatus(ex.Message, Color.Red);
                }
                finally {
                    try {
                        Invoke((ThreadStart)delegate() {
                            this.testButton.Enabled = true;
                            this.startButton.Enabled = true;
                            this.closeButton.Enabled = true;
                            this.progressBar.Visible = false;
                            _synchronizing = false;
                            UpdateTimer();
                        });
                    }
                    catch (InvalidOperationException) {
                        //swallow it if the form is closed while sync running
                    }
                }
            }).Start();
        }

        private void autoSyncCheckBox_CheckStateChanged(object sender, EventArgs e) {
            UpdateTimer();
        }

        protected void SetStatus(string msg) {
            SetStatus(msg, Color.Black);
        }

        /// <summary>
        /// Replaces the whole status text, including any auto-sync notice; when called off the UI
        /// thread it re-invokes itself there.
        /// </summary>
        protected void SetStatus(string msg, Color color) {
            if (InvokeRequired) {
                Invoke((ThreadStart)delegate() {
                    SetStatus(msg, color);
                });

                return;
            }

            statusTextBox.ForeColor = color;
            statusTextBox.Text = msg;
        }

        /// <summary>
        /// Runs on the sync thread. It returns false only when an update install was accepted, and
        /// true after every step completes. Failures in configuration, upload or batch registration
        /// throw, and startButton_Click shows the message in red.
        /// </summary>
        protected virtual bool SynchronizeData() {
            IRemoteCommunications comm = _framework.RemoteCommunications;

            SetStatus("Checking for software updates...");
            string updateFile = null;

            // Only RemoteCommunicationsException is swallowed, so the sync goes on without an
            // update check; any other exception ends the sync.
            try {
                updateFile = comm.CheckSoftwareUpdates(CommunicationsProgress);
            }
            catch (RemoteCommunicationsException) {
                //just swallow - no internet presumably.
            }

            if (!string.IsNullOrEmpty(updateFile)) {
                bool installUpdate = false;

                // Invoke waits for the delegate, so installUpdate is already set when it is tested
                // below.
                Invoke((ThreadStart)delegate() {
                    if (MessageBox.Show("A newer version of the software is available.\r\nIn order to install the latest version,\r\nthe application will need to be shutdown.\r\nWould you like to install the update?", "Install latest?", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Yes) {
                        installUpdate = true;
                        Process.Start(new ProcessStartInfo() {
                            FileName = updateFile,
                            Verb = "open",
                            UseShellExecute = true
                        });

                        this.Close();
                        _parentForm.Close();
                    }
                });

                if (installUpdate) {
                    return false;
                }
            }

            SetStatus("Synchronizing configuration...");
            comm.UpdateConfiguration(CommunicationsProgress);

            SetStatus("Uploading audit logs...");

            // Cleanup runs even when the upload throws; the exception still propagates afterward.
            try {
                comm.UploadAuditSessions(_framework.AuditController.SavedAuditSessions, CommunicationsProgress);
            }
            finally {
                _framework.AuditController.Cleanup();
            }

            if (Directory.Exists(_framework.Configuration.OfflineFolder)) {
                SetStatus("Performing batch registration...");
                // Only files named with the current ServerUrl followed by an underscore and a .dat
                // extension are picked up.
                string[] files = Directory.GetFiles(_framework.Configuration.OfflineFolder, _framework.Configuration.ServerUrl + "_*.dat");
                int successes = 0, failures = 0;

                foreach (string file in files) {
                    // The count shows files already processed, so three files display 0/3, 1/3,
                    // 2/3.
                    SetStatus(string.Format("Performing batch registration ({0}/{1})...", successes + failures, files.Length));
                    try {
                        EncryptedDataFile data = EncryptedDataFile.Load(file);
                        // A file is deleted only after its submission succeeds. A failure is
                        // logged and counted, and the loop moves on to the next file.
                        comm.SubmitEncryptedCredentials(_framework.LicenseController.SystemID, data.Get("credential"), data.SecretKey, CommunicationsProgress);
                        successes++;
                        File.Delete(file);
                    }
                    catch (Exception ex) {
                        log.ErrorFormat("Error registering {0}: {1}", file, ex.Message);
                        failures++;
                    }
                }

                // Successful files are already gone, hence the File.Exists check. The exception is
                // thrown whatever the user answers, e.g. "1 out of 3 failed...", so _lastSync is
                // not refreshed.
                if (failures > 0) {
                    Invoke((ThreadStart)delegate() {
                        if (MessageBox.Show("There were errors registering offline credentials.  Would you like to delete them?", "Offline credentials error", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) == DialogResult.Yes) {
                            foreach (string file in files) {
                                if (File.Exists(file)) {
                                    File.Delete(file);
                                }
                            }
                        }
                    });

                    throw new Exception(string.Format("{0} out of {1} failed during batch registration.", failures, files.Length));
                }
            }

            if (!AppFramework.IsOmniCheck) {
                _lastSync = _framework.Configuration.LastSync;
            }

	        return true;
        }

        /// <summary>
        /// Reorders the arguments: total becomes totalBytes and current becomes bytesTransferred,
        /// with send fixed to true.
        /// </summary>
        protected void BlacklistProgress(string msg, int current, int total) {
            SetStatus(msg);
            CommunicationsProgress(true, total, current);
        }

        /// <summary>
        /// Turns on remaining-time estimates, prefixed with msg, and restarts the elapsed-time
        /// clock.
        /// </summary>
        protected void InitializeTimeTracker(string msg) {
            SetStatus(msg);
            timerMsgPrefix = msg;
            start = DateTime.Now;
        }
    
        /// <summary>
        /// bytesTransferred is added to the bar's value, so each call reports an increment. Totals
        /// above 4,000,000 are scaled: a total of 8,000,000 with an increment of 100,000 gives
        /// ratio 0.5, so the bar gets 50,000 against a maximum of 4,000,000.
        /// </summary>
        protected void CommunicationsProgress(bool send, int totalBytes, int bytesTransferred) {
            Invoke((ThreadStart)delegate() {
                //cap progress bar at 4 million bytes
                if (totalBytes > 4000000) {
                    double ratio = 4000000d / totalBytes;
                    bytesTransferred = (int)(bytesTransferred * ratio);
                    totalBytes = 4000000;
                }

                // Resets the bar and the clocks when the total changes, when the bar is full, or
                // when the increment would pass the maximum.
                if (totalBytes != progressBar.Maximum || progressBar.Value == progressBar.Maximum || progressBar.Value + bytesTransferred > progressBar.Maximum) {
                    progressBar.Value = 0;
                    progressBar.Maximum = totalBytes;
                    start = DateTime.Now;
                    lastUpdate = start;
                }

                progressBar.Value += bytesTransferred;

                DateTime now = DateTime.Now;

                // Remaining time is elapsed time divided by value, times what is left: 10 s
                // elapsed at 1,000,000 of 4,000,000 gives 30 s, shown as "30 seconds".
                if (timerMsgPrefix != null && lastUpdate <= now.AddSeconds(-1)) {
                    try {
                        TimeSpan time = TimeSpan.FromMilliseconds((now - start).TotalMilliseconds / progressBar.Value * (progressBar.Maximum - progressBar.Value));

                        string timeLeft;

                        // Shows hours and minutes from one hour up, minutes alone from one minute
                        // up, otherwise seconds.
                        if (time.Hours > 0) {
                            timeLeft = Pluralize("hour", time.Hours) + ", " + Pluralize("minute", time.Minutes);
                        }
                        else if (time.Minutes > 0) {
                            timeLeft = Pluralize("minute", time.Minutes);
                        }
                        else {
                            timeLeft = Pluralize("second", time.Seconds);
                        }

                        SetStatus(timerMsgPrefix + " approximate time remaining: " + timeLeft);
                    }
                    catch (OverflowException) {
                        //swallow it - can get this error if the numbers are really close and approximate by small amount
                    }

                    // Advances even when the estimate throws, so the next try waits another
                    // second.
                    lastUpdate = now;
                }
            });
        }
        
        /// <summary>
        /// ("minute", 1) gives "1 minute"; ("second", 0) gives "0 seconds".
        /// </summary>
        private static string Pluralize(string prefix, int val) {
            return val + " " + prefix + (val == 1 ? "" : "s");
        }

        #region Windows Forms Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// closeButton has DialogResult.OK and no click handler; in a modal dialog, clicking it
        /// closes the form through that result.
        /// </summary>
        private void InitializeComponent() {
            this.groupBox = new GroupBox();
            this.autoSyncCheckBox = new CheckBox();
            this.lastSyncTextBox = new TextBox();
            this.label2 = new Label();
            this.serverTextBox = new TextBox();
            this.testButton = new Button();
            this.label1 = new Label();
            this.startButton = new Button();
            this.closeButton = new Button();
            this.statusTextBox = new TextBox();
            this.progressBar = new ProgressBar();
            this.tableLayoutPanel = new TableLayoutPanel();
            this.helpProvider = new HelpProvider();
            this.groupBox.SuspendLayout();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox
            // 
            this.tableLayoutPanel.SetColumnSpan(this.groupBox, 2);
            this.groupBox.Controls.Add(this.autoSyncCheckBox);
            this.groupBox.Controls.Add(this.lastSyncTextBox);
            this.groupBox.Controls.Add(this.label2);
            this.groupBox.Controls.Add(this.serverTextBox);
            this.groupBox.Controls.Add(this.testButton);
            this.groupBox.Controls.Add(this.label1);
            this.groupBox.Dock = DockStyle.Fill;
            this.groupBox.Location = new Point(15, 15);
            this.groupBox.Name = "groupBox";
            this.groupBox.Size = new Size(472, 77);
            this.groupBox.TabIndex = 1;
            this.groupBox.TabStop = false;
            this.groupBox.Text = "Configured server parameters";
            // 
            // autoSyncCheckBox
            // 
            this.autoSyncCheckBox.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.autoSyncCheckBox.AutoSize = true;
            this.autoSyncCheckBox.Checked = true;
            this.autoSyncCheckBox.CheckState = CheckState.Checked;
            this.autoSyncCheckBox.Location = new Point(325, 47);
            this.autoSyncCheckBox.Name = "autoSyncCheckBox";
            this.autoSyncCheckBox.Size = new Size(73, 17);
            this.autoSyncCheckBox.TabIndex = 9;
            this.autoSyncCheckBox.Text = "Auto sync";
            this.autoSyncCheckBox.UseVisualStyleBackColor = true;
            this.autoSyncCheckBox.CheckStateChanged += new EventHandler(this.autoSyncCheckBox_CheckStateChanged);
            // 
            // lastSyncTextBox
            // 
            this.lastSyncTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.lastSyncTextBox.BackColor = SystemColors.Control;
            this.lastSyncTextBox.Location = new Point(143, 45);
            this.lastSyncTextBox.Name = "lastSyncTextBox";
            this.lastSyncTextBox.ReadOnly = true;
            this.lastSyncTextBox.Size = new Size(176, 20);
            this.lastSyncTextBox.TabIndex = 8;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new Point(34, 47);
            this.label2.Name = "label2";
            this.label2.Size = new Size(103, 13);
            this.label2.TabIndex = 7;
            this.label2.Text = "Last synchronization";
            // 
            // serverTextBox
            // 
            this.serverTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.serverTextBox.BackColor = SystemColors.Control;
            this.serverTextBox.Location = new Point(143, 19);
            this.serverTextBox.Name = "serverTextBox";
            this.serverTextBox.ReadOnly = true;
            this.serverTextBox.Size = new Size(176, 20);
            this.serverTextBox.TabIndex = 6;
            // 
            // testButton
            // 
            this.testButton.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.testButton.Location = new Point(325, 17);
            this.testButton.Margin = new Padding(3, 2, 3, 2);
            this.testButton.Name = "testButton";
            this.testButton.Size = new Size(110, 23);
            this.testButton.TabIndex = 5;
            this.testButton.Text = "Test connection...";
            this.testButton.UseVisualStyleBackColor = true;
            this.testButton.Click += new EventHandler(this.buttonTestConnection_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new Point(34, 22);
            this.label1.Name = "label1";
            this.label1.Size = new Size(78, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Server address";
            // 
            // startButton
            // 
            this.startButton.Dock = DockStyle.Right;
            this.startButton.Location = new Point(173, 208);
            this.startButton.Name = "startButton";
            this.startButton.Size = new Size(75, 23);
            this.startButton.TabIndex = 2;
            this.startButton.Text = "Start";
            this.startButton.UseVisualStyleBackColor = true;
            this.startButton.Click += new EventHandler(this.startButton_Click);
            // 
            // closeButton
            // 
            this.closeButton.DialogResult = DialogResult.OK;
            this.closeButton.Dock = DockStyle.Left;
            this.closeButton.Location = new Point(254, 208);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new Size(75, 23);
            this.closeButton.TabIndex = 3;
            this.closeButton.Text = "Close";
            this.closeButton.UseVisualStyleBackColor = true;
            // 
            // statusTextBox
            // 
            this.statusTextBox.BackColor = SystemColors.Control;
            this.tableLayoutPanel.SetColumnSpan(this.statusTextBox, 2);
            this.statusTextBox.Dock = DockStyle.Fill;
            this.statusTextBox.Location = new Point(15, 98);
            this.statusTextBox.Multiline = true;
            this.statusTextBox.Name = "statusTextBox";
            this.statusTextBox.ReadOnly = true;
            this.statusTextBox.Size = new Size(472, 75);
            this.statusTextBox.TabIndex = 4;
            // 
            // progressBar
            // 
            this.tableLayoutPanel.SetColumnSpan(this.progressBar, 2);
            this.progressBar.Dock = DockStyle.Fill;
            this.progressBar.Location = new Point(15, 179);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new Size(472, 23);
            this.progressBar.TabIndex = 5;
            // 
            // tableLayoutPanel
            // 
            this.tableLayoutPanel.AutoSize = true;
            this.tableLayoutPanel.ColumnCount = 2;
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
            this.tableLayoutPanel.Controls.Add(this.statusTextBox, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.progressBar, 0, 2);
            this.tableLayoutPanel.Controls.Add(this.groupBox, 0, 0);
            this.tableLayoutPanel.Controls.Add(this.startButton, 0, 3);
            this.tableLayoutPanel.Controls.Add(this.closeButton, 1, 3);
            this.tableLayoutPanel.Dock = DockStyle.Fill;
            this.tableLayoutPanel.Location = new Point(0, 0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.Padding = new Padding(12);
            this.tableLayoutPanel.RowCount = 4;
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.Size = new Size(502, 246);
            this.tableLayoutPanel.TabIndex = 6;
            // 
            // SynchronizeDataForm
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(502, 246);
            this.ControlBox = false;
            this.Controls.Add(this.tableLayoutPanel);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.helpProvider.SetHelpKeyword(this, "Synchronize-Data-Form.html");
            this.helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            this.Name = "SynchronizeDataForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Synchronize Data";
            this.groupBox.ResumeLayout(false);
            this.groupBox.PerformLayout();
            this.tableLayoutPanel.ResumeLayout(false);
            this.tableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
