/*
 * Edits credential database settings (provider, main and reports connection strings, three option
 * flags) and tests them without blocking the UI. The Test button resets the shared message fields
 * and starts the background worker. The worker either opens the connections locally or hands the
 * test to RemoteCommunications, depending on IsPACSServiceRunning, and records any failure in
 * those fields. The completion handler then shows the message and enables Migrate only when no
 * failure was recorded.
 */
using System;
using System.Data.Common;
using System.Windows.Forms;
using System.ComponentModel;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
    public partial class CertificateMgrDbConfig : UserControl
    {
        /// <summary>
        /// Shared by buttonTest_Click (resets), backgroundWorker_DoWork (overwrites on failure) and
        /// RunWorkerCompleted (reads); the icon also serves as the success flag.
        /// </summary>
        private string mMessageBoxCaption = "Validate Database Configuration";
        private MessageBoxIcon mMessageBoxIcon = MessageBoxIcon.Asterisk;
        private string mMessageBoxString = "The database settings have been validated.";

        /// <summary>
        /// Registered ADO.NET provider factories, read by column index: column 0 (name) fills the
        /// combo box and column 2 (invariant name) is what DataProvider exposes.
        /// </summary>
        private readonly System.Data.DataTable providers = DbProviderFactories.GetFactoryClasses();

        public CertificateMgrDbConfig()
        {
            InitializeComponent();
        }

        private void CertificateMgrDbConfig_Load(object sender, EventArgs e)
        {
            Initialize();
        }

        /// <summary>
        /// Rebuilds the provider list and reapplies the previous selection; Migrate stays disabled
        /// until a test succeeds.
        /// </summary>
        public void Initialize()
        {
            var oldSelectedProvider = comboBoxProviders.SelectedItem;

            comboBoxProviders.Items.Clear();
            foreach (System.Data.DataRow item in providers.Rows)
            {
                comboBoxProviders.Items.Add(item[0]);
            }

            comboBoxProviders.SelectedItem = oldSelectedProvider;

            buttonMigrate.Enabled = false;
        }

        [Browsable(false)]
        public string ConnectionString
        {
            get
            {
                // Trimmed so stray whitespace typed around the string never reaches the
                // connection; the setter turns null into an empty box.
                return textBoxConnectionString.Text.Trim();
            }
            set
            {
                textBoxConnectionString.Text = value ?? string.Empty;
            }
        }

        [Browsable(false)]
        public string ReportsConnectionString
        {
            get
            {
                return textBoxReportsConnectionString.Text.Trim();
            }
            set
            {
                textBoxReportsConnectionString.Text = value ?? string.Empty;
            }
        }

        private delegate string DataProviderDelegate();
        
        [Browsable(false)]
        public string DataProvider
        {
            get
            {
                // backgroundWorker_DoWork reads this property from a worker thread, so the getter
                // re-enters itself on the UI thread through Invoke before touching the combo box.
                if (this.InvokeRequired)
                {
                    return (string)this.Invoke(new DataProviderDelegate(() => DataProvider));
                }

                // No selection yields an empty provider name rather than an index error.
                if (comboBoxProviders.SelectedIndex < 0)
                {
                    return "";
                }

                // The combo index equals the row index because Initialize adds exactly one item
                // per row, in row order.
                return providers.Rows[comboBoxProviders.SelectedIndex][2].ToString();
            }
            set
            {
                // Selects the row whose invariant name matches; an unknown value leaves the
                // current selection unchanged.
                foreach (System.Data.DataRow item in providers.Rows)
                {
                    if (item[2].ToString() == value)
                    {
                        comboBoxProviders.SelectedItem = item[0];
                        return;
                    }
                }
            }
        }

        [Browsable(false)]
        public bool EncryptDb
        {
            get
            {
                return checkBoxEncryptDb.Checked;
            }
            set
            {
                checkBoxEncryptDb.Checked = value;
            }
        }

        [Browsable(false)]
        public bool StoreBiometrics
        {
            get
            {
                return checkBoxStoreBiometrics.Checked;
            }
            set
            {
                checkBoxStoreBiometrics.Checked = value;
            }
        }

        [Browsable(false)]
        public bool AutoAddClients
        {
            get
            {
                return checkBoxAutoAddClients.Checked;
            }
            set
            {
                checkBoxAutoAddClients.Checked = value;
            }
        }

        [
            Browsable(false),
            System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)
        ]
        public IApplicationFramework ApplicationFramework
        {
            get;
            set;
        }

        [
            Browsable(false),
            System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)
        ]
        public bool IsPACSServiceRunning
        {
            get;
            set;
        }

        private void buttonTest_Click(object sender, EventArgs e)
        {
            mMessageBoxIcon = MessageBoxIcon.Asterisk;
            mMessageBoxCaption = "Validate Database Configuration";
            mMessageBoxString = "The database settings have been validated.";

            buttonTest.Enabled = false;
            // RunWorkerAsync throws on a busy worker, so a second start is skipped; the button is
            // re-enabled in RunWorkerCompleted.
            if (!backgroundWorker.IsBusy)
            {
                backgroundWorker.RunWorkerAsync();
            }
        }

        private void backgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // The control may have been closed while the test ran; showing a dialog owned by a
            // disposed control is avoided.
            if (this.IsHandleCreated && !this.IsDisposed)
            {
                // The suffixes do not pile up across tests, because buttonTest_Click resets all
                // three fields before each run.
                if (!IsPACSServiceRunning)
                {
                    mMessageBoxCaption += " Locally";
                    mMessageBoxString += " Note: Validation was performed by PACS Service Administration because the PACS Service is not running.";
                }

                MessageBox.Show(this, mMessageBoxString, mMessageBoxCaption, MessageBoxButtons.OK, mMessageBoxIcon);
                buttonTest.Enabled = true;
                // Asterisk survives only if DoWork recorded no failure, so Migrate unlocks just
                // after a successful test.
                buttonMigrate.Enabled = mMessageBoxIcon == MessageBoxIcon.Asterisk;
            }
        }

        private void backgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                // Without a framework nothing is tested; the failure icon also keeps Migrate
                // disabled.
                if (ApplicationFramework == null)
                {
                    mMessageBoxIcon = MessageBoxIcon.Exclamation;
                    mMessageBoxString = "Certificate Manager DB config control not configured.";
                }
                else if (!IsPACSServiceRunning)
                {
                    // Service not running: the connection is opened and immediately closed here to
                    // prove it works; the reports string is tested only when non-empty.
                    using (var cnn = new DatabaseManager(DataProvider, ConnectionString).CreateConnection())
                    {
                        cnn.Open();
                    }

                    if (!string.IsNullOrEmpty(ReportsConnectionString))
                    {
                        using (var cnn = new DatabaseManager(DataProvider, ReportsConnectionString).CreateConnection())
                        {
                            cnn.Open();
                        }
                    }
                }
                else
                {
                    // Service running: the remote side tests all three values; any exception it
                    // raises lands in the catch below.
                    ApplicationFramework.RemoteCommunications.TestCredentialDbParameters(DataProvider, ConnectionString, ReportsConnectionString);
                }
            }
            catch (Exception dbStateEx)
            {
                mMessageBoxIcon = MessageBoxIcon.Exclamation;
                // Keeps the text after the last ']', e.g. "[Driver][Server]Login failed" becomes
                // "Login failed"; with no ']' LastIndexOf gives -1, so the whole message is kept.
                mMessageBoxString = dbStateEx.Message.Substring(dbStateEx.Message.LastIndexOf(']') + 1).Trim();
            }
        }

        private void buttonMigrate_Click(object sender, EventArgs e)
        {
            // Modal dialog seeded with the current settings; after it closes, Migrate is disabled
            // again, so another test is needed.
            var migrationForm = new DatabaseTransferForm(DataProvider, ConnectionString);
            migrationForm.ShowDialog();

            buttonMigrate.Enabled = false;
            if (migrationForm.CompletedMigration)
            {
                // On a completed migration the destination provider and connection string replace
                // the current ones.
                DataProvider = migrationForm.DestinationProvider;
                comboBoxProviders.Text = migrationForm.DestinationProvider;
                ConnectionString = migrationForm.DestinationConnString;
            }
            migrationForm.Dispose();
        }
    }
}
