/*
 * A dialog for viewing and editing the license keys held by the application framework's
 * controllers. The constructor records each controller's current key, fills the text boxes and
 * hides the group boxes that do not apply. Each key box's TextChanged handler writes the trimmed
 * text straight to its controller and then recolours the form through UpdateControls, so edits
 * take effect on the controllers at once. OK saves three of the controllers. Cancel writes the
 * recorded keys back. Download runs another dialog, then reloads the boxes and recomputes the
 * layout.
 */
namespace Evsator.Applications.Verification
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;

    using Evsator.Application.Framework;

    public class LicenseForm : Form
    {
        /// <summary>
        /// Source of every controller the form reads and writes; the constructor guarantees it is
        /// non-null.
        /// </summary>
        private readonly IApplicationFramework _framework;
        /// <summary>
        /// When true, the PACS-related boxes may show and the Identix box is hidden. When false,
        /// only the Identix box can show. The pivCLASS box is not in the layout dictionary and
        /// always shows.
        /// </summary>
        private readonly bool _pacsService;

        /// <summary>
        /// Snapshots that Cancel writes back. A null controller value is stored as "", so Cancel
        /// restores "" rather than null.
        /// </summary>
        private string _originalIdentixCustomerId;
        private string _originalIdentixLicenseKey;
        private string _originalIdPublishLicenseKey;
        private string _originalMultiPacsLicenseKey;
        private string _originalPivCheckLicenseKey;
        private string _originalReaderServicesLicenseKey;
        /// <summary>
        /// The form size before any group box is hidden. It is the fixed base that every layout
        /// pass subtracts from.
        /// </summary>
        private Size _originalSize;

        public LicenseForm(IApplicationFramework framework)
            : this(framework, false) {}

        /// <summary>
        /// Pass pacsService to choose which set of optional license boxes can appear.
        /// </summary>
        public LicenseForm(IApplicationFramework framework, bool pacsService)
        {
            if (framework == null)
            {
                throw new ArgumentNullException("framework");
            }

            _framework = framework;
            // Taken before InitializeComponent wires the TextChanged handlers, so the snapshots
            // hold the untouched, untrimmed controller values.
            _originalIdPublishLicenseKey = _framework.IdPublishLicenseController.LicenseKey ?? "";
            _originalIdentixCustomerId = _framework.VerificationController.CustomerID ?? "";
            _originalIdentixLicenseKey = _framework.VerificationController.LicenseString ?? "";
            _originalMultiPacsLicenseKey = _framework.MpxLicenseController.LicenseKey ?? "";
            _originalPivCheckLicenseKey = _framework.LicenseController.LicenseKey ?? "";
            _originalReaderServicesLicenseKey = _framework.SdkLicenseController.LicenseKey ?? "";
            _pacsService = pacsService;

            InitializeComponent();

            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
            // Captured before the first DoDynamicGroupBoxLayout call, so it still includes the
            // height of every group box.
            _originalSize = Size;

            DoDynamicGroupBoxLayout();

            // When the key differs from the box's initial empty text, this assignment fires the
            // box's TextChanged handler. The handler writes the trimmed key back and runs
            // UpdateControls.
            idPublishLicenseKeyTextBox.Text = _framework.IdPublishLicenseController.LicenseKey;

            // Read-only with no handler; it is only displayed and copied.
            identixComputerIdTextBox.Text = _framework.VerificationController.ComputerID;
            identixCustomerIdTextBox.Text = _framework.VerificationController.CustomerID;
            identixLicenseStringTextBox.Text = _framework.VerificationController.LicenseString;

            multiPacsLicenseKeyTextBox.Text = _framework.MpxLicenseController.LicenseKey;

            readerServicesLicenseKeyTextBox.Text = _framework.SdkLicenseController.LicenseKey;

            // For a non-empty key this fires textBoxLicenseKey_TextChanged, which reinstalls the
            // key and runs the layout again.
            textBoxLicenseKey.Text = _framework.LicenseController.LicenseKey;
        }

        /// <summary>
        /// True only outside PACS mode and with a capture device whose name contains neither of the
        /// two listed substrings.
        /// </summary>
        private bool DisplayIdentixLicense
        {
            get
            {
                return !_pacsService && (_framework.Configuration.CaptureDevice != null)
                    && !_framework.Configuration.CaptureDevice.Name.Contains("MorphoTrak")
                    && !_framework.Configuration.CaptureDevice.Name.Contains("SecuGen");
            }
        }

        private bool DisplayIdPublishLicense
        {
            // Shown only in PACS mode when the pivCLASS license options include IdPublish.
            get { return _pacsService && _framework.LicenseController.Options[LicenseOptions.IdPublish]; }
        }

        private bool DisplayMultiPacsLicense
        {
            // Shown only in PACS mode when the PACS controller reports multi-PACS.
            get { return _pacsService && _framework.PACSController.IsMultiPACS; }
        }

        private bool DisplayReaderServicesLicense
        {
            get { return _pacsService && _framework.LicenseController.Options[LicenseOptions.ReaderServicesSdk]; }
        }

        /// <summary>
        /// These setters let a caller change the values that Cancel restores.
        /// </summary>
        public string OriginalIdPublishLicenseKey
        {
            get { return _originalIdPublishLicenseKey; }
            set { _originalIdPublishLicenseKey = value; }
        }
        public string OrigialIdentixCustomerId
        {
            get { return _originalIdentixCustomerId; }
            set { _originalIdentixCustomerId = value; }
        }

        public string OriginalIdentixLicenseKey
        {
            get { return _originalIdentixLicenseKey; }
            set { _originalIdentixLicenseKey = value; }
        }

        public string OriginalMultiPacsLicenseKey
        {
            get { return _originalMultiPacsLicenseKey; }
            set { _originalMultiPacsLicenseKey = value; }
        }

        public string OriginalPivCheckLicenseKey
        {
            get { return _originalPivCheckLicenseKey; }
            set { _originalPivCheckLicenseKey = value; }
        }

        public string OriginalReaderServicesLicenseKey
        {
            get { return _originalReaderServicesLicenseKey; }
            set { _originalReaderServicesLicenseKey = value; }
        }

        /// <summary>
        /// Shows or hides the four optional group boxes and shrinks the form by the height of each
        /// hidden box plus its vertical margins. Example with the designer sizes and default
        /// margins of 3: outside PACS mode with the Identix box shown, the three 49-pixel boxes are
        /// hidden, so delta = 3 × (49 + 3 + 3) = 165 and Height = original − 165.
        /// </summary>
        private void DoDynamicGroupBoxLayout()
        {
            var visibleGroupBoxes = new Dictionary<GroupBox, bool>
                                        {
                                            {identixLicenseGroupBox, DisplayIdentixLicense},
                                            {multiPacsLicenseGroupBox, DisplayMultiPacsLicense},
                                            {readerServicesSdkLicenseGroupBox, DisplayReaderServicesLicense},
                                            {idPublishLicenseGroupBox, DisplayIdPublishLicense}
                                        };

            // Visibility and height changes are applied in one layout pass rather than one per
            // box.
            SuspendLayout();

            var deltaHeight = 0;
            foreach (var groupBox in visibleGroupBoxes)
            {
                if (!groupBox.Value)
                {
                    deltaHeight += groupBox.Key.Height + groupBox.Key.Margin.Bottom + groupBox.Key.Margin.Top;
                }
                groupBox.Key.Visible = groupBox.Value;
            }
            // Computed from _originalSize, not the current Height, so later calls start over. A
            // box that becomes applicable reappears without the form shrinking twice.
            Height = _originalSize.Height - deltaHeight;

            ResumeLayout();

            // Re-centres the dialog because its height may have changed.
            CenterToParent();
        }

        /// <summary>
        /// Runs one refresh at load, since the key boxes may have been filled without firing
        /// TextChanged.
        /// </summary>
        private void LicenseForm_Load(object sender, EventArgs e)
        {
            UpdateControls();
        }

        /// <summary>
        /// Recomputes enablement, counts and colours from the controllers' current state. Every key
        /// edit calls this, so it must not assign any key text box's Text. A key shows red only
        /// when it is non-blank and its licensed count is zero; a blank key shows green.
        /// </summary>
        private void UpdateControls()
        {
            // Only administrators can download keys or edit the pivCLASS key.
            downloadButton.Enabled = _framework.Configuration.Role == UserRole.Administrator;
            identixCustomerIdTextBox.ForeColor = _framework.VerificationController.ValidLicense
                                                     ? Color.Green
                                                     : Color.Red;
            identixLicenseStringTextBox.ForeColor = _framework.VerificationController.ValidLicense
                                                        ? Color.Green
                                                        : Color.Red;
            idPublishRegistrationsLicensedTextBox.ReadOnly = true;
            idPublishRegistrationsLicensedTextBox.Text = _framework.IdPublishLicenseController.LicensedRegistrations.ToString();
            // Example: key "ABC" with 0 licensed registrations shows red; a blank key shows green
            // whatever the count.
            idPublishLicenseKeyTextBox.ForeColor = idPublishLicenseKeyTextBox.Text.Trim() != "" && _framework.IdPublishLicenseController.LicensedRegistrations == 0 ? Color.Red : Color.Green;

            textBoxLicenseKey.Enabled = _framework.Configuration.Role == UserRole.Administrator;

            readerServicesClientsLicensedTextBox.ReadOnly = true;
            // Shows the two counts as "pips / clients", for example "2 / 5".
            readerServicesClientsLicensedTextBox.Text =
                string.Format("{0} / {1}", _framework.SdkLicenseController.LicensedPips,
                              _framework.SdkLicenseController.LicensedClients);
            readerServicesLicenseKeyTextBox.ForeColor = readerServicesLicenseKeyTextBox.Text.Trim() != "" && _framework.SdkLicenseController.LicensedClients == 0 ? Color.Red : Color.Green;

            pacsPluginsLicensedTextBox.ReadOnly = true;
            pacsPluginsLicensedTextBox.Text = _framework.MpxLicenseController.LicensedPacses.ToString();
            multiPacsLicenseKeyTextBox.ForeColor = multiPacsLicenseKeyTextBox.Text.Trim() != "" && _framework.MpxLicenseController.LicensedPacses == 0 ? Color.Red : Color.Green;

            systemIdTextBox.ReadOnly = true;
            systemIdTextBox.Text = _framework.LicenseController.SystemID;

            // Cleared first, so an empty key, or a failure before any item is added, leaves no
            // stale components or date.
            listBoxLicensedComponents.Items.Clear();
            textBoxExpirationDate.Text = "";
            // A LicenseException while reading the options or the date is swallowed. Items already
            // added stay, and the date may remain empty.
            if (!String.IsNullOrEmpty(textBoxLicenseKey.Text))
            {
                try
                {
                    foreach (var lic in _framework.LicenseController.Options)
                    {
                        if (lic.Value)
                        {
                            listBoxLicensedComponents.Items.Add(lic.Key.ToString());
                        }
                    }
                    // MaxExpirationDate serves as the no-expiry value and is shown as text instead
                    // of a date.
                    textBoxExpirationDate.Text = _framework.LicenseController.ExpirationDate.Equals(
                        LicenseController.MaxExpirationDate)
                                                     ? "Never Expires"
                                                     : _framework.LicenseController.ExpirationDate.ToLongDateString();
                    // A license that expires today already counts as expired and shows red.
                    textBoxExpirationDate.ForeColor = _framework.LicenseController.ExpirationDate <= DateTime.Today 
                        ? Color.Red 
                        : Color.Green;
                }
                catch (LicenseException) {}
            }
        }

        #region System ID

        private void copySystemIdButton_Click(object sender, EventArgs e)
        {
            Clipboard.SetText(systemIdTextBox.Text);
        }

        #endregion

        #region Identix Verification

        private void copyIdentixComputerIdButton_Click(object sender, EventArgs e)
        {
            Clipboard.SetText(identixComputerIdTextBox.Text);
        }

        #endregion

        #region Download

        /// <summary>
        /// The download dialog may change any controller. Reassigning each box pushes the new
        /// values through the TextChanged handlers, and the layout is redone because license
        /// options can change which boxes apply.
        /// </summary>
        private void buttonDownload_Click(object sender, EventArgs e)
        {
            var licenseDownloadForm = new LicenseKeyDownloadForm(_framework, true);
            licenseDownloadForm.ShowDialog(this);
            licenseDownloadForm.Dispose();
            idPublishLicenseKeyTextBox.Text = _framework.IdPublishLicenseController.LicenseKey;
            identixComputerIdTextBox.Text = _framework.VerificationController.ComputerID;
            identixCustomerIdTextBox.Text = _framework.VerificationController.CustomerID;
            identixLicenseStringTextBox.Text = _framework.VerificationController.LicenseString;
            multiPacsLicenseKeyTextBox.Text = _framework.MpxLicenseController.LicenseKey;
            readerServicesLicenseKeyTextBox.Text = _framework.SdkLicenseController.LicenseKey;
            textBoxLicenseKey.Text = _framework.LicenseController.LicenseKey;
            DoDynamicGroupBoxLayout();
        }

        /// <summary>
        /// Each change is trimmed and written to the controller immediately, then UpdateControls
        /// recolours the box from the new licensed count.
        /// </summary>
        private void multiPacsLicenseKeyTextBox_TextChanged(object sender, EventArgs e)
        {
            if (_framework != null && _framework.MpxLicenseController != null)
            {
                _framework.MpxLicenseController.LicenseKey = multiPacsLicenseKeyTextBox.Text.Trim();
            }
            UpdateControls();
        }

        private void readerServicesLicenseKeyTextBox_TextChanged(object sender, EventArgs e)
        {
            if (_framework != null && _framework.SdkLicenseController != null)
            {
                _framework.SdkLicenseController.LicenseKey = readerServicesLicenseKeyTextBox.Text.Trim();
            }
            UpdateControls();
        }

        private void idPublishLicenseKeyTextBox_TextChanged(object sender, EventArgs e)
        {
            if (_framework != null && _framework.IdPublishLicenseController != null)
            {
                _framework.IdPublishLicenseController.LicenseKey = idPublishLicenseKeyTextBox.Text.Trim();
            }
            UpdateControls();
        }

        #endregion

        #region pivCLASS PIV Check License

        /// <summary>
        /// An exception of any type from InstallLicenseKey marks the key red instead of
        /// propagating. UpdateControls never sets this box's colour, so the colour chosen here
        /// stays.
        /// </summary>
        private void textBoxLicenseKey_TextChanged(object sender, EventArgs e)
        {
            try
            {
                if (_framework != null && _framework.LicenseController != null)
                {
                    _framework.LicenseController.InstallLicenseKey(textBoxLicenseKey.Text.Trim());
                }

                textBoxLicenseKey.ForeColor = Color.Green;
            }
            catch (Exception)
            {
                textBoxLicenseKey.ForeColor = Color.Red;
            }
            // The installed options decide the IdPublish and Reader Services boxes, so the layout
            // is recomputed after every edit.
            DoDynamicGroupBoxLayout();
            UpdateControls();
        }

        #endregion

        #region Identix Client Verification

        /// <summary>
        /// Unlike the other key handlers, this one has no null check; it runs only once
        /// construction has set the framework.
        /// </summary>
        private void identixCustomerIdTextBox_TextChanged(object sender, EventArgs e)
        {
            _framework.VerificationController.CustomerID = identixCustomerIdTextBox.Text.Trim();

            UpdateControls();
        }

        private void identixLicenseStringTextBox_TextChanged(object sender, EventArgs e)
        {
            _framework.VerificationController.LicenseString = identixLicenseStringTextBox.Text.Trim();

            UpdateControls();
        }

        #endregion

        #region Button events

        /// <summary>
        /// Only the IdPublish, multi-PACS and SDK controllers are saved here. Keys for the other
        /// controllers were already applied during editing.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e)
        {
            _framework.IdPublishLicenseController.Save();
            _framework.MpxLicenseController.Save();
            _framework.SdkLicenseController.Save();
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Restores every recorded value, since the key handlers have already changed the
        /// controllers during editing.
        /// </summary>
        private void cancelButton_Click(object sender, EventArgs e)
        {
            _framework.IdPublishLicenseController.LicenseKey = _originalIdPublishLicenseKey;
            _framework.VerificationController.CustomerID = _originalIdentixCustomerId;
            _framework.VerificationController.LicenseString = _originalIdentixLicenseKey;
            _framework.SdkLicenseController.LicenseKey = _originalReaderServicesLicenseKey;
            _framework.MpxLicenseController.LicenseKey = _originalMultiPacsLicenseKey;
            try
            {
                // A blank recorded pivCLASS key is not reinstalled, so a key entered during
                // editing stays installed. A LicenseException on reinstall is ignored.
                if (_originalPivCheckLicenseKey != null && _originalPivCheckLicenseKey.Trim().Length != 0)
                {
                    _framework.LicenseController.InstallLicenseKey(_originalPivCheckLicenseKey);
                }
            }
            catch (LicenseException) {}
            DialogResult = DialogResult.Cancel;
            Close();
        }

        #endregion

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the controls and wires their handlers, so any Text assignment after this call
        /// fires TextChanged. Row 0 of the table holds the pivCLASS box at 100 percent, so that box
        /// takes up the height freed or added by the layout pass. Rows 1 to 4 hold the optional
        /// boxes and row 5 the buttons.
        /// </summary>
        private void InitializeComponent()
        {
            okButton = new System.Windows.Forms.Button();
            cancelButton = new System.Windows.Forms.Button();
            pivCheckLicenseGroupBox = new System.Windows.Forms.GroupBox();
            textBoxExpirationDate = new System.Windows.Forms.TextBox();
            textBoxLicenseKey = new System.Windows.Forms.TextBox();
            systemIdTextBox = new System.Windows.Forms.TextBox();
            listBoxLicensedComponents = new System.Windows.Forms.ListBox();
            licensedComponentsLabel = new System.Windows.Forms.Label();
            copySystemIdButton = new System.Windows.Forms.Button();
            expirationDateLabel = new System.Windows.Forms.Label();
            pivCheckLicenseKeyLabel = new System.Windows.Forms.Label();
            systemIdLabel = new System.Windows.Forms.Label();
            downloadButton = new System.Windows.Forms.Button();
            copyIdentixComputerIdButton = new System.Windows.Forms.Button();
            identixComputerIdTextBox = new System.Windows.Forms.TextBox();
            identixComputerIdLabel = new System.Windows.Forms.Label();
            identixLicenseGroupBox = new System.Windows.Forms.GroupBox();
            identixLicenseKeyLabel = new System.Windows.Forms.Label();
            identixLicenseStringTextBox = new System.Windows.Forms.TextBox();
            identixCustomerIdLabel = new System.Windows.Forms.Label();
            identixCustomerIdTextBox = new System.Windows.Forms.TextBox();
            multiPacsLicenseGroupBox = new System.Windows.Forms.GroupBox();
            pacsPluginsLicensedLabel = new System.Windows.Forms.Label();
            pacsPluginsLicensedTextBox = new System.Windows.Forms.TextBox();
            multiPacsLicenseLeyLabel = new System.Windows.Forms.Label();
            multiPacsLicenseKeyTextBox = new System.Windows.Forms.TextBox();
            readerServicesSdkLicenseGroupBox = new System.Windows.Forms.GroupBox();
            readerServicesClientsLicensedTextBox = new System.Windows.Forms.TextBox();
            readersLicensedLabel = new System.Windows.Forms.Label();
            readerServicesLicenseKeyTextBox = new System.Windows.Forms.TextBox();
            readerServicesLicenseKeyLabel = new System.Windows.Forms.Label();
            idPublishLicenseGroupBox = new System.Windows.Forms.GroupBox();
            idPublishRegistrationsLicensedTextBox = new System.Windows.Forms.TextBox();
            idPublishRegistrationsLicensedLabel = new System.Windows.Forms.Label();
            idPublishLicenseKeyTextBox = new System.Windows.Forms.TextBox();
            idPublishLicenseKeyLabel = new System.Windows.Forms.Label();
            tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            buttonPanel = new System.Windows.Forms.Panel();
            helpProvider = new System.Windows.Forms.HelpProvider();
            pivCheckLicenseGroupBox.SuspendLayout();
            identixLicenseGroupBox.SuspendLayout();
            multiPacsLicenseGroupBox.SuspendLayout();
            readerServicesSdkLicenseGroupBox.SuspendLayout();
            idPublishLicenseGroupBox.SuspendLayout();
            tableLayoutPanel.SuspendLayout();
            buttonPanel.SuspendLayout();
            SuspendLayout();
            // 
            // okButton
            // 
            okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            okButton.Location = new System.Drawing.Point(220, 3);
            okButton.Name = "okButton";
            okButton.Size = new System.Drawing.Size(75, 23);
            okButton.TabIndex = 33;
            okButton.Text = "OK";
            okButton.UseVisualStyleBackColor = true;
            okButton.Click += okButton_Click;
            // 
            // cancelButton
            // 
            cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            cancelButton.Location = new System.Drawing.Point(301, 3);
            cancelButton.Name = "cancelButton";
            cancelButton.Size = new System.Drawing.Size(75, 23);
            cancelButton.TabIndex = 34;
            cancelButton.Text = "Cancel";
            cancelButton.UseVisualStyleBackColor = true;
            cancelButton.Click += cancelButton_Click;
            // 
            // pivCheckLicenseGroupBox
            // 
            pivCheckLicenseGroupBox.Controls.Add(textBoxExpirationDate);
            pivCheckLicenseGroupBox.Controls.Add(textBoxLicenseKey);
            pivCheckLicenseGroupBox.Controls.Add(systemIdTextBox);
            pivCheckLicenseGroupBox.Controls.Add(listBoxLicensedComponents);
            pivCheckLicenseGroupBox.Controls.Add(licensedComponentsLabel);
            pivCheckLicenseGroupBox.Controls.Add(copySystemIdButton);
            pivCheckLicenseGroupBox.Controls.Add(expirationDateLabel);
            pivCheckLicenseGroupBox.Controls.Add(pivCheckLicenseKeyLabel);
            pivCheckLicenseGroupBox.Controls.Add(systemIdLabel);
            pivCheckLicenseGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            pivCheckLicenseGroupBox.Location = new System.Drawing.Point(15, 15);
            pivCheckLicenseGroupBox.Name = "pivCheckLicenseGroupBox";
            pivCheckLicenseGroupBox.Size = new System.Drawing.Size(596, 257);
            pivCheckLicenseGroupBox.TabIndex = 0;
            pivCheckLicenseGroupBox.TabStop = false;
            pivCheckLicenseGroupBox.Text = "pivCLASS license";
            // 
            // textBoxExpirationDate
            // 
            textBoxExpirationDate.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            textBoxExpirationDate.BackColor = System.Drawing.SystemColors.Control;
            textBoxExpirationDate.Location = new System.Drawing.Point(161, 66);
            textBoxExpirationDate.Name = "textBoxExpirationDate";
            textBoxExpirationDate.ReadOnly = true;
            textBoxExpirationDate.Size = new System.Drawing.Size(339, 19);
            textBoxExpirationDate.TabIndex = 7;
            // 
            // textBoxLicenseKey
            // 
            textBoxLicenseKey.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            textBoxLicenseKey.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            textBoxLicenseKey.Location = new System.Drawing.Point(161, 41);
            textBoxLicenseKey.Name = "textBoxLicenseKey";
            textBoxLicenseKey.Size = new System.Drawing.Size(339, 20);
            textBoxLicenseKey.TabIndex = 5;
            textBoxLicenseKey.TextChanged += textBoxLicenseKey_TextChanged;
            // 
            // systemIdTextBox
            // 
            systemIdTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            systemIdTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            systemIdTextBox.Location = new System.Drawing.Point(161, 18);
            systemIdTextBox.Name = "systemIdTextBox";
            systemIdTextBox.ReadOnly = true;
            systemIdTextBox.Size = new System.Drawing.Size(339, 20);
            systemIdTextBox.TabIndex = 2;
            // 
            // listBoxLicensedComponents
            // 
            listBoxLicensedComponents.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            listBoxLicensedComponents.FormattingEnabled = true;
            listBoxLicensedComponents.IntegralHeight = false;
            listBoxLicensedComponents.Location = new System.Drawing.Point(161, 91);
            listBoxLicensedComponents.Name = "listBoxLicensedComponents";
            listBoxLicensedComponents.SelectionMode = System.Windows.Forms.SelectionMode.None;
            listBoxLicensedComponents.Size = new System.Drawing.Size(339, 154);
            listBoxLicensedComponents.Sorted = true;
            listBoxLicensedComponents.TabIndex = 9;
            // 
            // licensedComponentsLabel
            // 
            licensedComponentsLabel.AutoSize = true;
            licensedComponentsLabel.Location = new System.Drawing.Point(34, 91);
            licensedComponentsLabel.Name = "licensedComponentsLabel";
            licensedComponentsLabel.Size = new System.Drawing.Size(111, 13);
            licensedComponentsLabel.TabIndex = 8;
            licensedComponentsLabel.Text = "Licensed components";
            // 
            // copySystemIdButton
            // 
            copySystemIdButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            copySystemIdButton.AutoSize = true;
            copySystemIdButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            copySystemIdButton.Location = new System.Drawing.Point(506, 16);
            copySystemIdButton.Name = "copySystemIdButton";
            copySystemIdButton.Size = new System.Drawing.Size(50, 23);
            copySystemIdButton.TabIndex = 3;
            copySystemIdButton.Text = "Copy";
            copySystemIdButton.UseVisualStyleBackColor = true;
            copySystemIdButton.Click += copySystemIdButton_Click;
            // 
            // expirationDateLabel
            // 
            expirationDateLabel.AutoSize = true;
            expirationDateLabel.Location = new System.Drawing.Point(34, 69);
            expirationDateLabel.Name = "expirationDateLabel";
            expirationDateLabel.Size = new System.Drawing.Size(77, 13);
            expirationDateLabel.TabIndex = 6;
            expirationDateLabel.Text = "Expiration date";
            // 
            // pivCheckLicenseKeyLabel
            // 
            pivCheckLicenseKeyLabel.AutoSize = true;
            pivCheckLicenseKeyLabel.Location = new System.Drawing.Point(34, 44);
            pivCheckLicenseKeyLabel.Name = "pivCheckLicenseKeyLabel";
            pivCheckLicenseKeyLabel.Size = new System.Drawing.Size(111, 13);
            pivCheckLicenseKeyLabel.TabIndex = 4;
            pivCheckLicenseKeyLabel.Text = "pivCLASS license key";
            // 
            // systemIdLabel
            // 
            systemIdLabel.AutoSize = true;
            systemIdLabel.Location = new System.Drawing.Point(34, 21);
            systemIdLabel.Name = "systemIdLabel";
            systemIdLabel.Size = new System.Drawing.Size(55, 13);
            systemIdLabel.TabIndex = 1;
            systemIdLabel.Text = "System ID";
            // 
            // downloadButton
            // 
            downloadButton.Location = new System.Drawing.Point(509, 3);
            downloadButton.Name = "downloadButton";
            downloadButton.Size = new System.Drawing.Size(75, 23);
            downloadButton.TabIndex = 35;
            downloadButton.Text = "Download";
            downloadButton.UseVisualStyleBackColor = true;
            downloadButton.Click += buttonDownload_Click;
            // 
            // copyIdentixComputerIdButton
            // 
            copyIdentixComputerIdButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            copyIdentixComputerIdButton.AutoSize = true;
            copyIdentixComputerIdButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            copyIdentixComputerIdButton.Location = new System.Drawing.Point(506, 16);
            copyIdentixComputerIdButton.Name = "copyIdentixComputerIdButton";
            copyIdentixComputerIdButton.Size = new System.Drawing.Size(50, 23);
            copyIdentixComputerIdButton.TabIndex = 13;
            copyIdentixComputerIdButton.Text = "Copy";
            copyIdentixComputerIdButton.UseVisualStyleBackColor = true;
            copyIdentixComputerIdButton.Click += copyIdentixComputerIdButton_Click;
            // 
            // identixComputerIdTextBox
            // 
            identixComputerIdTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            identixComputerIdTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            identixComputerIdTextBox.Location = new System.Drawing.Point(161, 18);
            identixComputerIdTextBox.Name = "identixComputerIdTextBox";
            identixComputerIdTextBox.ReadOnly = true;
            identixComputerIdTextBox.Size = new System.Drawing.Size(339, 20);
            identixComputerIdTextBox.TabIndex = 12;
            // 
            // identixComputerIdLabel
            // 
            identixComputerIdLabel.AutoSize = true;
            identixComputerIdLabel.Location = new System.Drawing.Point(34, 18);
            identixComputerIdLabel.Name = "identixComputerIdLabel";
            identixComputerIdLabel.Size = new System.Drawing.Size(99, 13);
            identixComputerIdLabel.TabIndex = 11;
            identixComputerIdLabel.Text = "Identix computer ID";
            // 
            // identixLicenseGroupBox
            // 
            identixLicenseGroupBox.Controls.Add(identixLicenseKeyLabel);
            identixLicenseGroupBox.Controls.Add(identixLicenseStringTextBox);
            identixLicenseGroupBox.Controls.Add(identixCustomerIdLabel);
            identixLicenseGroupBox.Controls.Add(identixCustomerIdTextBox);
            identixLicenseGroupBox.Controls.Add(identixComputerIdTextBox);
            identixLicenseGroupBox.Controls.Add(copyIdentixComputerIdButton);
            identixLicenseGroupBox.Controls.Add(identixComputerIdLabel);
            identixLicenseGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            identixLicenseGroupBox.Location = new System.Drawing.Point(15, 278);
            identixLicenseGroupBox.Name = "identixLicenseGroupBox";
            identixLicenseGroupBox.Size = new System.Drawing.Size(596, 99);
            identixLicenseGroupBox.TabIndex = 10;
            identixLicenseGroupBox.TabStop = false;
            identixLicenseGroupBox.Text = "Identix matcher license";
            // 
            // identixLicenseKeyLabel
            // 
            identixLicenseKeyLabel.AutoSize = true;
            identixLicenseKeyLabel.Location = new System.Drawing.Point(34, 71);
            identixLicenseKeyLabel.Name = "identixLicenseKeyLabel";
            identixLicenseKeyLabel.Size = new System.Drawing.Size(94, 13);
            identixLicenseKeyLabel.TabIndex = 16;
            identixLicenseKeyLabel.Text = "Identix license key";
            // 
            // identixLicenseStringTextBox
            // 
            identixLicenseStringTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            identixLicenseStringTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            identixLicenseStringTextBox.Location = new System.Drawing.Point(161, 68);
            identixLicenseStringTextBox.Name = "identixLicenseStringTextBox";
            identixLicenseStringTextBox.Size = new System.Drawing.Size(339, 20);
            identixLicenseStringTextBox.TabIndex = 17;
            identixLicenseStringTextBox.TextChanged += identixLicenseStringTextBox_TextChanged;
            // 
            // identixCustomerIdLabel
            // 
            identixCustomerIdLabel.AutoSize = true;
            identixCustomerIdLabel.Location = new System.Drawing.Point(34, 46);
            identixCustomerIdLabel.Name = "identixCustomerIdLabel";
            identixCustomerIdLabel.Size = new System.Drawing.Size(98, 13);
            identixCustomerIdLabel.TabIndex = 14;
            identixCustomerIdLabel.Text = "Identix customer ID";
            // 
            // identixCustomerIdTextBox
            // 
            identixCustomerIdTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            identixCustomerIdTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            identixCustomerIdTextBox.Location = new System.Drawing.Point(161, 43);
            identixCustomerIdTextBox.Name = "identixCustomerIdTextBox";
            identixCustomerIdTextBox.Size = new System.Drawing.Size(339, 20);
            identixCustomerIdTextBox.TabIndex = 15;
            identixCustomerIdTextBox.TextChanged += identixCustomerIdTextBox_TextChanged;
            // 
            // multiPacsLicenseGroupBox
            // 
            multiPacsLicenseGroupBox.Controls.Add(pacsPluginsLicensedLabel);
            multiPacsLicenseGroupBox.Controls.Add(pacsPluginsLicensedTextBox);
            multiPacsLicenseGroupBox.Controls.Add(multiPacsLicenseLeyLabel);
            multiPacsLicenseGroupBox.Controls.Add(multiPacsLicenseKeyTextBox);
            multiPacsLicenseGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            multiPacsLicenseGroupBox.Location = new System.Drawing.Point(15, 383);
            multiPacsLicenseGroupBox.MinimumSize = new System.Drawing.Size(0, 49);
            multiPacsLicenseGroupBox.Name = "multiPacsLicenseGroupBox";
            multiPacsLicenseGroupBox.Size = new System.Drawing.Size(596, 49);
            multiPacsLicenseGroupBox.TabIndex = 18;
            multiPacsLicenseGroupBox.TabStop = false;
            multiPacsLicenseGroupBox.Text = "MultiPACS license";
            // 
            // pacsPluginsLicensedLabel
            // 
            pacsPluginsLicensedLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            pacsPluginsLicensedLabel.AutoSize = true;
            pacsPluginsLicensedLabel.Location = new System.Drawing.Point(369, 21);
            pacsPluginsLicensedLabel.Name = "pacsPluginsLicensedLabel";
            pacsPluginsLicensedLabel.Size = new System.Drawing.Size(50, 13);
            pacsPluginsLicensedLabel.TabIndex = 21;
            pacsPluginsLicensedLabel.Text = "Licensed";
            // 
            // pacsPluginsLicensedTextBox
            // 
            pacsPluginsLicensedTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            pacsPluginsLicensedTextBox.BackColor = System.Drawing.SystemColors.Control;
            pacsPluginsLicensedTextBox.Location = new System.Drawing.Point(425, 18);
            pacsPluginsLicensedTextBox.Name = "pacsPluginsLicensedTextBox";
            pacsPluginsLicensedTextBox.ReadOnly = true;
            pacsPluginsLicensedTextBox.Size = new System.Drawing.Size(75, 19);
            pacsPluginsLicensedTextBox.TabIndex = 22;
            // 
            // multiPacsLicenseLeyLabel
            // 
            multiPacsLicenseLeyLabel.AutoSize = true;
            multiPacsLicenseLeyLabel.Location = new System.Drawing.Point(34, 21);
            multiPacsLicenseLeyLabel.Name = "multiPacsLicenseLeyLabel";
            multiPacsLicenseLeyLabel.Size = new System.Drawing.Size(64, 13);
            multiPacsLicenseLeyLabel.TabIndex = 19;
            multiPacsLicenseLeyLabel.Text = "License key";
            // 
            // multiPacsLicenseKeyTextBox
            // 
            multiPacsLicenseKeyTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            multiPacsLicenseKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            multiPacsLicenseKeyTextBox.Location = new System.Drawing.Point(161, 18);
            multiPacsLicenseKeyTextBox.Name = "multiPacsLicenseKeyTextBox";
            multiPacsLicenseKeyTextBox.Size = new System.Drawing.Size(202, 20);
            multiPacsLicenseKeyTextBox.TabIndex = 20;
            multiPacsLicenseKeyTextBox.TextChanged += multiPacsLicenseKeyTextBox_TextChanged;
            // 
            // readerServicesSdkLicenseGroupBox
            // 
            readerServicesSdkLicenseGroupBox.Controls.Add(readerServicesClientsLicensedTextBox);
            readerServicesSdkLicenseGroupBox.Controls.Add(readersLicensedLabel);
            readerServicesSdkLicenseGroupBox.Controls.Add(readerServicesLicenseKeyTextBox);
            readerServicesSdkLicenseGroupBox.Controls.Add(readerServicesLicenseKeyLabel);
            readerServicesSdkLicenseGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            readerServicesSdkLicenseGroupBox.Location = new System.Drawing.Point(15, 438);
            readerServicesSdkLicenseGroupBox.MinimumSize = new System.Drawing.Size(0, 49);
            readerServicesSdkLicenseGroupBox.Name = "readerServicesSdkLicenseGroupBox";
            readerServicesSdkLicenseGroupBox.Size = new System.Drawing.Size(596, 49);
            readerServicesSdkLicenseGroupBox.TabIndex = 23;
            readerServicesSdkLicenseGroupBox.TabStop = false;
            readerServicesSdkLicenseGroupBox.Text = "Reader Services SDK license";
            // 
            // readerServicesClientsLicensedTextBox
            // 
            readerServicesClientsLicensedTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            readerServicesClientsLicensedTextBox.BackColor = System.Drawing.SystemColors.Control;
            readerServicesClientsLicensedTextBox.Location = new System.Drawing.Point(425, 18);
            readerServicesClientsLicensedTextBox.Name = "readerServicesClientsLicensedTextBox";
            readerServicesClientsLicensedTextBox.ReadOnly = true;
            readerServicesClientsLicensedTextBox.Size = new System.Drawing.Size(75, 19);
            readerServicesClientsLicensedTextBox.TabIndex = 27;
            readerServicesClientsLicensedTextBox.TabStop = false;
            // 
            // readersLicensedLabel
            // 
            readersLicensedLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            readersLicensedLabel.AutoSize = true;
            readersLicensedLabel.Location = new System.Drawing.Point(369, 21);
            readersLicensedLabel.Name = "readersLicensedLabel";
            readersLicensedLabel.Size = new System.Drawing.Size(50, 13);
            readersLicensedLabel.TabIndex = 26;
            readersLicensedLabel.Text = "Licensed";
            // 
            // readerServicesLicenseKeyTextBox
            // 
            readerServicesLicenseKeyTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            readerServicesLicenseKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            readerServicesLicenseKeyTextBox.Location = new System.Drawing.Point(161, 18);
            readerServicesLicenseKeyTextBox.MaxLength = 16;
            readerServicesLicenseKeyTextBox.Name = "readerServicesLicenseKeyTextBox";
            readerServicesLicenseKeyTextBox.Size = new System.Drawing.Size(202, 20);
            readerServicesLicenseKeyTextBox.TabIndex = 25;
            readerServicesLicenseKeyTextBox.TextChanged += readerServicesLicenseKeyTextBox_TextChanged;
            // 
            // readerServicesLicenseKeyLabel
            // 
            readerServicesLicenseKeyLabel.AutoSize = true;
            readerServicesLicenseKeyLabel.Location = new System.Drawing.Point(34, 21);
            readerServicesLicenseKeyLabel.Margin = new System.Windows.Forms.Padding(3);
            readerServicesLicenseKeyLabel.Name = "readerServicesLicenseKeyLabel";
            readerServicesLicenseKeyLabel.Size = new System.Drawing.Size(85, 13);
            readerServicesLicenseKeyLabel.TabIndex = 24;
            readerServicesLicenseKeyLabel.Text = "SDK license key";
            // 
            // idPublishLicenseGroupBox
            // 
            idPublishLicenseGroupBox.Controls.Add(idPublishRegistrationsLicensedTextBox);
            idPublishLicenseGroupBox.Controls.Add(idPublishRegistrationsLicensedLabel);
            idPublishLicenseGroupBox.Controls.Add(idPublishLicenseKeyTextBox);
            idPublishLicenseGroupBox.Controls.Add(idPublishLicenseKeyLabel);
            idPublishLicenseGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            idPublishLicenseGroupBox.Location = new System.Drawing.Point(15, 493);
            idPublishLicenseGroupBox.MinimumSize = new System.Drawing.Size(0, 49);
            idPublishLicenseGroupBox.Name = "idPublishLicenseGroupBox";
            idPublishLicenseGroupBox.Size = new System.Drawing.Size(596, 49);
            idPublishLicenseGroupBox.TabIndex = 28;
            idPublishLicenseGroupBox.TabStop = false;
            idPublishLicenseGroupBox.Text = "IDPublisher license";
            // 
            // idPublishRegistrationsLicensedTextBox
            // 
            idPublishRegistrationsLicensedTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            idPublishRegistrationsLicensedTextBox.BackColor = System.Drawing.SystemColors.Control;
            idPublishRegistrationsLicensedTextBox.Location = new System.Drawing.Point(425, 18);
            idPublishRegistrationsLicensedTextBox.Name = "idPublishRegistrationsLicensedTextBox";
            idPublishRegistrationsLicensedTextBox.ReadOnly = true;
            idPublishRegistrationsLicensedTextBox.Size = new System.Drawing.Size(75, 19);
            idPublishRegistrationsLicensedTextBox.TabIndex = 32;
            idPublishRegistrationsLicensedTextBox.TabStop = false;
            // 
            // idPublishRegistrationsLicensedLabel
            // 
            idPublishRegistrationsLicensedLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            idPublishRegistrationsLicensedLabel.AutoSize = true;
            idPublishRegistrationsLicensedLabel.Location = new System.Drawing.Point(369, 21);
            idPublishRegistrationsLicensedLabel.Name = "idPublishRegistrationsLicensedLabel";
            idPublishRegistrationsLicensedLabel.Size = new System.Drawing.Size(50, 13);
            idPublishRegistrationsLicensedLabel.TabIndex = 31;
            idPublishRegistrationsLicensedLabel.Text = "Licensed";
            // 
            // idPublishLicenseKeyTextBox
            // 
            idPublishLicenseKeyTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            idPublishLicenseKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            idPublishLicenseKeyTextBox.Location = new System.Drawing.Point(161, 18);
            idPublishLicenseKeyTextBox.MaxLength = 16;
            idPublishLicenseKeyTextBox.Name = "idPublishLicenseKeyTextBox";
            idPublishLicenseKeyTextBox.Size = new System.Drawing.Size(202, 20);
            idPublishLicenseKeyTextBox.TabIndex = 30;
            idPublishLicenseKeyTextBox.TextChanged += idPublishLicenseKeyTextBox_TextChanged;
            // 
            // idPublishLicenseKeyLabel
            // 
            idPublishLicenseKeyLabel.AutoSize = true;
            idPublishLicenseKeyLabel.Location = new System.Drawing.Point(34, 21);
            idPublishLicenseKeyLabel.Name = "idPublishLicenseKeyLabel";
            idPublishLicenseKeyLabel.Size = new System.Drawing.Size(117, 13);
            idPublishLicenseKeyLabel.TabIndex = 29;
            idPublishLicenseKeyLabel.Text = "IDPublisher license key";
            // 
            // tableLayoutPanel
            // 
            tableLayoutPanel.ColumnCount = 1;
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            tableLayoutPanel.Controls.Add(buttonPanel, 0, 5);
            tableLayoutPanel.Controls.Add(pivCheckLicenseGroupBox, 0, 0);
            tableLayoutPanel.Controls.Add(multiPacsLicenseGroupBox, 0, 2);
            tableLayoutPanel.Controls.Add(readerServicesSdkLicenseGroupBox, 0, 3);
            tableLayoutPanel.Controls.Add(idPublishLicenseGroupBox, 0, 4);
            tableLayoutPanel.Controls.Add(identixLicenseGroupBox, 0, 1);
            tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            tableLayoutPanel.Name = "tableLayoutPanel";
            tableLayoutPanel.Padding = new System.Windows.Forms.Padding(12);
            tableLayoutPanel.RowCount = 6;
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.Size = new System.Drawing.Size(626, 586);
            tableLayoutPanel.TabIndex = 36;
            // 
            // buttonPanel
            // 
            buttonPanel.AutoSize = true;
            buttonPanel.Controls.Add(okButton);
            buttonPanel.Controls.Add(downloadButton);
            buttonPanel.Controls.Add(cancelButton);
            buttonPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            buttonPanel.Location = new System.Drawing.Point(12, 545);
            buttonPanel.Margin = new System.Windows.Forms.Padding(0);
            buttonPanel.Name = "buttonPanel";
            buttonPanel.Size = new System.Drawing.Size(602, 29);
            buttonPanel.TabIndex = 18;
            // 
            // LicenseForm
            // 
            AcceptButton = okButton;
            AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            BackColor = System.Drawing.SystemColors.Control;
            CancelButton = cancelButton;
            ClientSize = new System.Drawing.Size(626, 586);
            ControlBox = false;
            Controls.Add(tableLayoutPanel);
            Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F);
            ForeColor = System.Drawing.SystemColors.ControlText;
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            helpProvider.SetHelpKeyword(this, "License-Information-Form.html");
            helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "LicenseForm";
            helpProvider.SetShowHelp(this, true);
            ShowIcon = false;
            ShowInTaskbar = false;
            SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = "License Manager";
            Load += LicenseForm_Load;
            pivCheckLicenseGroupBox.ResumeLayout(false);
            pivCheckLicenseGroupBox.PerformLayout();
            identixLicenseGroupBox.ResumeLayout(false);
            identixLicenseGroupBox.PerformLayout();
            multiPacsLicenseGroupBox.ResumeLayout(false);
            multiPacsLicenseGroupBox.PerformLayout();
            readerServicesSdkLicenseGroupBox.ResumeLayout(false);
            readerServicesSdkLicenseGroupBox.PerformLayout();
            idPublishLicenseGroupBox.ResumeLayout(false);
            idPublishLicenseGroupBox.PerformLayout();
            tableLayoutPanel.ResumeLayout(false);
            tableLayoutPanel.PerformLayout();
            buttonPanel.ResumeLayout(false);
            ResumeLayout(false);
        }

        /// <summary>
        /// DialogResult OK; the click handler saves before closing.
        /// </summary>
        private Button okButton;
        /// <summary>
        /// Also the form's CancelButton, so Escape runs the same restore.
        /// </summary>
        private Button cancelButton;
        private GroupBox pivCheckLicenseGroupBox;
        private Label pivCheckLicenseKeyLabel;
        private Label systemIdLabel;
        private Label licensedComponentsLabel;
        private Label expirationDateLabel;
        private Button copySystemIdButton;
        private ListBox listBoxLicensedComponents;
        private TextBox textBoxExpirationDate;
        /// <summary>
        /// Editing fires textBoxLicenseKey_TextChanged, which installs the key and redoes the
        /// layout.
        /// </summary>
        private TextBox textBoxLicenseKey;
        private TextBox systemIdTextBox;
        /// <summary>
        /// Enabled only for administrators by UpdateControls.
        /// </summary>
        private Button downloadButton;
        private TextBox identixComputerIdTextBox;
        private Label identixComputerIdLabel;
        private Button copyIdentixComputerIdButton;
        private GroupBox identixLicenseGroupBox;
        private Label identixCustomerIdLabel;
        private TextBox identixCustomerIdTextBox;
        private Label identixLicenseKeyLabel;
        private TextBox identixLicenseStringTextBox;
        private GroupBox multiPacsLicenseGroupBox;
        private Label pacsPluginsLicensedLabel;
        /// <summary>
        /// Read-only count of licensed PACS plugins; a zero count turns a non-blank multi-PACS key
        /// red.
        /// </summary>
        private TextBox pacsPluginsLicensedTextBox;
        private Label multiPacsLicenseLeyLabel;
        private TextBox multiPacsLicenseKeyTextBox;
        private GroupBox readerServicesSdkLicenseGroupBox;
        /// <summary>
        /// Read-only, showing the pips and clients counts as "pips / clients".
        /// </summary>
        private TextBox readerServicesClientsLicensedTextBox;
        private Label readersLicensedLabel;
        private TextBox readerServicesLicenseKeyTextBox;
        private Label readerServicesLicenseKeyLabel;
        private GroupBox idPublishLicenseGroupBox;
        /// <summary>
        /// Read-only count of licensed registrations; a zero count turns a non-blank IdPublish key
        /// red.
        /// </summary>
        private TextBox idPublishRegistrationsLicensedTextBox;
        private Label idPublishRegistrationsLicensedLabel;
        private TextBox idPublishLicenseKeyTextBox;
        private Label idPublishLicenseKeyLabel;
        private TableLayoutPanel tableLayoutPanel;
        private Panel buttonPanel;
        /// <summary>
        /// Its HelpNamespace is set in the constructor, after InitializeComponent.
        /// </summary>
        private HelpProvider helpProvider;

        #endregion
    }
}
