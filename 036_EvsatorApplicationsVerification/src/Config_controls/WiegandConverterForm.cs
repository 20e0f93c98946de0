/*
 * Edits one Wiegand converter's settings in a dialog. The WiegandConverter setter loads a
 * converter into the controls, and its getter builds a new SimpleWiegandConverter from whatever
 * the controls hold at that moment. Both format combo boxes are refilled from the framework
 * configuration's door control formats whenever ApplicationFramework or EnforceLicensing is set,
 * so assign those before loading a converter or its format names will find nothing to match.
 * Change handlers keep the encryption controls and the OK button in step, and the Test button
 * sends the current settings to the door controller and reports the outcome.
 */
using Evsator.Application.Framework;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Evsator.Application.Framework.DoorControl;
using log4net;

namespace Evsator.Applications.Verification.Config_controls
{
    /// <summary>
    /// Wiegand converter configuration dialog box.
    /// </summary>
    public class WiegandConverterForm : Form
    {
        /// <summary>
        /// Application framework.
        /// </summary>
        private IApplicationFramework applicationFramework;

        /// <summary>
        /// Get/set application framework.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework
        {
            get { return applicationFramework; }
            set
            {
                applicationFramework = value;
                // Rebuilding clears both combo boxes, which also drops any selected format.
                RebuildReaderFormats();
            }
        }

        /// <summary>
        /// TRUE when Wiegand converter element is selected.
        /// </summary>
        private bool wiegandConverterSelected;

        /// <summary>
        /// TRUE when licensing is enforced.
        /// </summary>
        private bool enforceLicensing;

        /// <summary>
        /// Get/set whether licensing is enforced.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnforceLicensing
        {
            get { return enforceLicensing; }
            set
            {
                enforceLicensing = value;
                // Rebuilds the lists the same way as the ApplicationFramework setter, so current
                // format selections are lost here too.
                RebuildReaderFormats();
            }
        }

        /// <summary>
        /// Get/set Wiegand converter in dialog.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IWiegandConverter WiegandConverter
        {
            get
            {
                // Each read returns a new object built from the controls, so edits to the returned
                // converter never reach the dialog.
                IWiegandConverter converter = new SimpleWiegandConverter();
                converter.Address = networkAddressTextBox.Text.Trim();
                converter.DefaultFormat = SelectedDefaultFormatName;
                // Delay 1 and port 10001 are kept only when the matching text box fails to parse;
                // for example, delay text "abc" leaves Delay at 1 and writes a debug log line.
                converter.Delay = 1;
                converter.Description = descriptionTextBox.Text.Trim();
                converter.Encrypt = encryptConnectionCheckBox.Checked;
                // The key is taken untrimmed from keyTextBox alone; agreement with the verify box
                // is checked only through ValidKey.
                converter.EncryptionKey = keyTextBox.Text;
                converter.FascnFormat = SelectedFascnFormatName;
                converter.LookupPacsCardId = lookupPacsCardIdCheckBox.Checked;
                converter.PortNumber = 10001;
                converter.Selected = wiegandConverterSelected;
                try
                {
                    // Convert.ToInt32 throws on empty text or non-digits, and on overflow such as
                    // "99999999999"; each case is caught. Any text that parses, negative included,
                    // is stored as is.
                    converter.Delay = Convert.ToInt32(delayTextBox.Text);
                }
                catch (Exception)
                {
                    L.Debug("Illegal delay: " + delayTextBox.Text);
                }
                try
                {
                    converter.PortNumber = Convert.ToInt32(portNumberTextBox.Text);
                }
                catch (Exception)
                {
                    L.Debug("Illegal port number: " + portNumberTextBox.Text);
                }
                return converter;
            }
            set
            {
                // Every control is reset first, so a null value leaves an empty dialog and nothing
                // from a previously loaded converter survives.
                fascnFormatComboBox.SelectedItem = null;
                networkAddressTextBox.Text = string.Empty;
                defaultFormatComboBox.SelectedItem = null;
                delayTextBox.Text = string.Empty;
                descriptionTextBox.Text = string.Empty;
                lookupPacsCardIdCheckBox.Checked = false;
                portNumberTextBox.Text = string.Empty;
                encryptConnectionCheckBox.Checked = false;
                keyTextBox.Text = string.Empty;
                verifyKeyTextBox.Text = string.Empty;
                if (value == null)
                {
                    return;
                }
                // Assigning the address runs networkAddressTextBox_TextChanged, which enables the
                // encryption controls only for a non-empty address.
                networkAddressTextBox.Text = value.Address;
                delayTextBox.Text = Convert.ToString(value.Delay);
                descriptionTextBox.Text = value.Description;
                portNumberTextBox.Text = Convert.ToString(value.PortNumber);
                encryptConnectionCheckBox.Checked = value.Encrypt;
                keyTextBox.Text = value.EncryptionKey;
                // Filling both boxes with the same key makes ValidKey true for a loaded converter,
                // unless it encrypts with an empty key.
                verifyKeyTextBox.Text = value.EncryptionKey;
                lookupPacsCardIdCheckBox.Checked = value.LookupPacsCardId;
                wiegandConverterSelected = value.Selected;
                // Matching is by name against the items RebuildReaderFormats created. With no
                // match the box stays unselected and the getter later yields an empty name; with
                // duplicate names the last match wins.
                foreach (IReaderFormat readerFormat in fascnFormatComboBox.Items)
                {
                    if (readerFormat.Name == value.FascnFormat)
                    {
                        fascnFormatComboBox.SelectedItem = readerFormat;
                    }
                }
                foreach (IReaderFormat readerFormat in defaultFormatComboBox.Items)
                {
                    if (readerFormat.Name == value.DefaultFormat)
                    {
                        defaultFormatComboBox.SelectedItem = readerFormat;
                    }
                }
            }
        }

        /// <summary>
        /// TRUE to hide registration options.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool HideRegistrationOptions
        {
            get
            {
                return !lookupPacsCardIdCheckBox.Visible;
            }
            set
            {
                // Hiding the PACS lookup check box does not change its Checked state, which the
                // WiegandConverter getter still copies.
                lookupPacsCardIdCheckBox.Visible = !value;
            }
        }

        /// <summary>
        /// Return TRUE if the key is valid.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ValidKey
        {
            get
            {
                // With encryption off this is always true. With it on, the key must be non-empty
                // and exactly equal to the verify text: "abc" against "abd" gives false and
                // disables OK.
                return (!encryptConnectionCheckBox.Checked || (keyTextBox.Text != string.Empty && keyTextBox.Text == verifyKeyTextBox.Text));
            }
        }

        /// <summary>
        /// Rebuild list of reader formats.
        /// </summary>
        private void RebuildReaderFormats()
        {
            // Clearing first keeps repeated calls from duplicating entries.
            defaultFormatComboBox.Items.Clear();
            fascnFormatComboBox.Items.Clear();
            if (ApplicationFramework != null && ApplicationFramework.Configuration != null
                && ApplicationFramework.Configuration.DoorControlFormats != null)
            {
                foreach (IReaderFormat readerFormat in ApplicationFramework.Configuration.DoorControlFormats)
                {
                    // Each box gets its own SimpleReaderFormat built from the configured format.
                    // Selection is restored by comparing names, never by object identity.
                    defaultFormatComboBox.Items.Add(new SimpleReaderFormat(readerFormat));
                    fascnFormatComboBox.Items.Add(new SimpleReaderFormat(readerFormat));
                }
            }
        }

        /// <summary>
        /// Get/set selected default format name.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string SelectedDefaultFormatName
        {
            get
            {
                // The empty string for "nothing selected" is what the WiegandConverter getter
                // stores as DefaultFormat.
                if (defaultFormatComboBox.SelectedItem == null)
                {
                    return string.Empty;
                }
                else
                {
                    return ((IReaderFormat)defaultFormatComboBox.SelectedItem).Name;
                }
            }
            set
            {
                // Resetting to null first means an unknown or empty name leaves nothing selected.
                defaultFormatComboBox.SelectedItem = null;
                foreach (IReaderFormat readerFormat in defaultFormatComboBox.Items)
                {
                    if (readerFormat.Name == value)
                    {
                        defaultFormatComboBox.SelectedItem = readerFormat;
                    }
                }
            }
        }

        /// <summary>
        /// Get/set selected FASC-N format name.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string SelectedFascnFormatName
        {
            get
            {
                if (fascnFormatComboBox.SelectedItem == null)
                {
                    return string.Empty;
                }
                else
                {
                    return ((IReaderFormat)fascnFormatComboBox.SelectedItem).Name;
                }
            }
            set
            {
                // Same rule as SelectedDefaultFormatName: an unmatched name clears the selection,
                // and the last match wins.
                fascnFormatComboBox.SelectedItem = null;
                foreach (IReaderFormat readerFormat in fascnFormatComboBox.Items)
                {
                    if (readerFormat.Name == value)
                    {
                        fascnFormatComboBox.SelectedItem = readerFormat;
                    }
                }
            }
        }

        /// <summary>
        /// Logger.
        /// </summary>
        private static ILog L = LogManager.GetLogger(typeof(WiegandConverterForm));

        #region Internal Methods

        /// <summary>
        /// Test converter communications.
        /// </summary>
        private void testButton_Click(object sender, EventArgs e)
        {
            // Success is detected later by comparing against this exact literal, so the text here
            // and in the MessageBox call must stay identical.
            string message = "Successfully connected!";
            try
            {
                // The converter is built from the current, unsaved controls, including the
                // fallback delay and port. A null framework or door controller throws inside the
                // try block and is reported as a failed connection.
                ApplicationFramework.DoorController.TestConnection(WiegandConverter);
            }
            catch (Exception ex)
            {
                message = MessageNormalizer.Format("Could not connect to Wiegand converter.  Reason: " + ex.Message);
            }

            // The failure text never equals the success literal, so failures always get the
            // warning icon.
            MessageBox.Show(message, "Test Result", MessageBoxButtons.OK, (message == "Successfully connected!" ? MessageBoxIcon.None : MessageBoxIcon.Warning), MessageBoxDefaultButton.Button1);
        }

        /// <summary>
        /// Handle changes in the key text box.
        /// </summary>
        private void keyTextBox_TextChanged(object sender, EventArgs e)
        {
            // OK is re-evaluated on every keystroke in either key box.
            okButton.Enabled = ValidKey;
        }

        /// <summary>
        /// Handle changes in the verify key text box.
        /// </summary>
        private void verifyKeyTextBox_TextChanged(object sender, EventArgs e)
        {
            okButton.Enabled = ValidKey;
        }

        /// <summary>
        /// Handle changes in the encrypt connection check box.
        /// </summary>
        private void encryptConnectionCheckBox_CheckStateChanged(object sender, EventArgs e)
        {
            // Unchecking disables the key fields but keeps their text. ValidKey then returns true
            // whatever the keys contain.
            keyLabel.Enabled = encryptConnectionCheckBox.Checked;
            keyTextBox.Enabled = encryptConnectionCheckBox.Checked;
            verifyKeyLabel.Enabled = encryptConnectionCheckBox.Checked;
            verifyKeyTextBox.Enabled = encryptConnectionCheckBox.Checked;
            okButton.Enabled = ValidKey;
        }

        /// <summary>
        /// Handle changes in the network address text box.
        /// </summary>
        private void networkAddressTextBox_TextChanged(object sender, EventArgs e)
        {
            // Forcing the check box off raises CheckStateChanged, which re-runs ValidKey and so
            // re-enables OK.
            if (networkAddressTextBox.Text.Length == 0)
            {
                encryptConnectionCheckBox.Checked = false;
            }
            encryptConnectionCheckBox.Enabled = (networkAddressTextBox.Text.Length != 0);
            // Key fields follow the address here and follow the check box in
            // encryptConnectionCheckBox_CheckStateChanged; whichever handler ran last decides
            // their state.
            keyLabel.Enabled = (networkAddressTextBox.Text.Length != 0);
            keyTextBox.Enabled = (networkAddressTextBox.Text.Length != 0);
            verifyKeyLabel.Enabled = (networkAddressTextBox.Text.Length != 0);
            verifyKeyTextBox.Enabled = (networkAddressTextBox.Text.Length != 0);
        }

        #endregion Internal Methods

        #region Construction

        /// <summary>
        /// Construct using default values.
        /// </summary>
        public WiegandConverterForm()
        {
            // Must run before anything else, since every control field is assigned only inside
            // InitializeComponent.
            InitializeComponent();
            // Points F1 help at the online help location; InitializeComponent already chose the
            // topic keyword.
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // InitializeComponent never assigns components, so the null check is what keeps this
            // from throwing.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion Construction

        #region Windows Form Designer generated code

        /// <summary>
        /// Designer-managed controls: the properties and handlers above read and write these
        /// directly, so renaming one means updating InitializeComponent as well.
        /// </summary>
        private IContainer components;
        private GroupBox wiegandConverterParametersGroupBox;
        private Label defaultFormatLabel;
        private ComboBox defaultFormatComboBox;
        private Label verifyKeyLabel;
        private TextBox verifyKeyTextBox;
        private Label keyLabel;
        private TextBox keyTextBox;
        private CheckBox encryptConnectionCheckBox;
        private Label delaySecondsLabel;
        private Label delayLabel;
        private TextBox delayTextBox;
        private Label fascnFormatLabel;
        private ComboBox fascnFormatComboBox;
        private Button testButton;
        private Label portNumberLabel;
        private TextBox portNumberTextBox;
        private Label networkAddressLabel;
        private TextBox networkAddressTextBox;
        private Label descriptionLabel;
        private TextBox descriptionTextBox;
        private Button okButton;
        private Button cancelButton;
        private GroupBox encryptionParametersGroupBox;
        private CheckBox lookupPacsCardIdCheckBox;
        private TableLayoutPanel tableLayoutPanel;
        private HelpProvider helpProvider;

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            wiegandConverterParametersGroupBox = new GroupBox();
            lookupPacsCardIdCheckBox = new CheckBox();
            defaultFormatLabel = new Label();
            defaultFormatComboBox = new ComboBox();
            delaySecondsLabel = new Label();
            delayLabel = new Label();
            delayTextBox = new TextBox();
            fascnFormatLabel = new Label();
            fascnFormatComboBox = new ComboBox();
            testButton = new Button();
            portNumberLabel = new Label();
            portNumberTextBox = new TextBox();
            networkAddressLabel = new Label();
            networkAddressTextBox = new TextBox();
            descriptionLabel = new Label();
            descriptionTextBox = new TextBox();
            verifyKeyLabel = new Label();
            verifyKeyTextBox = new TextBox();
            keyLabel = new Label();
            keyTextBox = new TextBox();
            encryptConnectionCheckBox = new CheckBox();
            okButton = new Button();
            cancelButton = new Button();
            encryptionParametersGroupBox = new GroupBox();
            tableLayoutPanel = new TableLayoutPanel();
            helpProvider = new HelpProvider();
            wiegandConverterParametersGroupBox.SuspendLayout();
            encryptionParametersGroupBox.SuspendLayout();
            tableLayoutPanel.SuspendLayout();
            SuspendLayout();
            // 
            // wiegandConverterParametersGroupBox
            // 
            tableLayoutPanel.SetColumnSpan(wiegandConverterParametersGroupBox, 2);
            wiegandConverterParametersGroupBox.Controls.Add(lookupPacsCardIdCheckBox);
            wiegandConverterParametersGroupBox.Controls.Add(defaultFormatLabel);
            wiegandConverterParametersGroupBox.Controls.Add(defaultFormatComboBox);
            wiegandConverterParametersGroupBox.Controls.Add(delaySecondsLabel);
            wiegandConverterParametersGroupBox.Controls.Add(delayLabel);
            wiegandConverterParametersGroupBox.Controls.Add(delayTextBox);
            wiegandConverterParametersGroupBox.Controls.Add(fascnFormatLabel);
            wiegandConverterParametersGroupBox.Controls.Add(fascnFormatComboBox);
            wiegandConverterParametersGroupBox.Controls.Add(testButton);
            wiegandConverterParametersGroupBox.Controls.Add(portNumberLabel);
            wiegandConverterParametersGroupBox.Controls.Add(portNumberTextBox);
            wiegandConverterParametersGroupBox.Controls.Add(networkAddressLabel);
            wiegandConverterParametersGroupBox.Controls.Add(networkAddressTextBox);
            wiegandConverterParametersGroupBox.Controls.Add(descriptionLabel);
            wiegandConverterParametersGroupBox.Controls.Add(descriptionTextBox);
            wiegandConverterParametersGroupBox.Dock = DockStyle.Fill;
            wiegandConverterParametersGroupBox.Location = new Point(6, 6);
            wiegandConverterParametersGroupBox.Name = "wiegandConverterParametersGroupBox";
            wiegandConverterParametersGroupBox.Size = new Size(462, 208);
            wiegandConverterParametersGroupBox.TabIndex = 0;
            wiegandConverterParametersGroupBox.TabStop = false;
            wiegandConverterParametersGroupBox.Text = "Wiegand converter parameters";
            // 
            // lookupPacsCardIdCheckBox
            // 
            lookupPacsCardIdCheckBox.AutoSize = true;
            lookupPacsCardIdCheckBox.Location = new Point(34, 184);
            lookupPacsCardIdCheckBox.Name = "lookupPacsCardIdCheckBox";
            lookupPacsCardIdCheckBox.Size = new Size(159, 17);
            lookupPacsCardIdCheckBox.TabIndex = 14;
            lookupPacsCardIdCheckBox.Text = "Lookup PACS card identifier";
            lookupPacsCardIdCheckBox.UseVisualStyleBackColor = true;
            // 
            // defaultFormatLabel
            // 
            defaultFormatLabel.AutoSize = true;
            defaultFormatLabel.Location = new Point(31, 130);
            defaultFormatLabel.Name = "defaultFormatLabel";
            defaultFormatLabel.Size = new Size(73, 13);
            defaultFormatLabel.TabIndex = 9;
            defaultFormatLabel.Text = "Default format";
            // 
            // defaultFormatComboBox
            // 
            defaultFormatComboBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            defaultFormatComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            defaultFormatComboBox.FormattingEnabled = true;
            defaultFormatComboBox.Location = new Point(124, 127);
            defaultFormatComboBox.Name = "defaultFormatComboBox";
            defaultFormatComboBox.Size = new Size(298, 21);
            defaultFormatComboBox.TabIndex = 10;
            // 
            // delaySecondsLabel
            // 
            delaySecondsLabel.AutoSize = true;
            delaySecondsLabel.Location = new Point(180, 157);
            delaySecondsLabel.Name = "delaySecondsLabel";
            delaySecondsLabel.Size = new Size(47, 13);
            delaySecondsLabel.TabIndex = 13;
            delaySecondsLabel.Text = "seconds";
            // 
            // delayLabel
            // 
            delayLabel.AutoSize = true;
            delayLabel.Location = new Point(31, 157);
            delayLabel.Name = "delayLabel";
            delayLabel.Size = new Size(34, 13);
            delayLabel.TabIndex = 11;
            delayLabel.Text = "Delay";
            // 
            // delayTextBox
            // 
            delayTextBox.Location = new Point(124, 154);
            delayTextBox.Name = "delayTextBox";
            delayTextBox.Size = new Size(50, 20);
            delayTextBox.TabIndex = 12;
            // 
            // fascnFormatLabel
            // 
            fascnFormatLabel.AutoSize = true;
            fascnFormatLabel.Location = new Point(31, 103);
            fascnFormatLabel.Name = "fascnFormatLabel";
            fascnFormatLabel.Size = new Size(77, 13);
            fascnFormatLabel.TabIndex = 7;
            fascnFormatLabel.Text = "FASC-N format";
            // 
            // fascnFormatComboBox
            // 
            fascnFormatComboBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            fascnFormatComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            fascnFormatComboBox.FormattingEnabled = true;
            fascnFormatComboBox.Location = new Point(124, 100);
            fascnFormatComboBox.Name = "fascnFormatComboBox";
            fascnFormatComboBox.Size = new Size(298, 21);
            fascnFormatComboBox.TabIndex = 8;
            // 
            // testButton
            // 
            testButton.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            testButton.Location = new Point(362, 71);
            testButton.Name = "testButton";
            testButton.Size = new Size(60, 23);
            testButton.TabIndex = 6;
            testButton.Text = "Test";
            testButton.UseVisualStyleBackColor = true;
            testButton.Click += new EventHandler(testButton_Click);
            // 
            // portNumberLabel
            // 
            portNumberLabel.AutoSize = true;
            portNumberLabel.Location = new Point(31, 76);
            portNumberLabel.Name = "portNumberLabel";
            portNumberLabel.Size = new Size(64, 13);
            portNumberLabel.TabIndex = 4;
            portNumberLabel.Text = "Port number";
            // 
            // portNumberTextBox
            // 
            portNumberTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            portNumberTextBox.Location = new Point(124, 73);
            portNumberTextBox.Name = "portNumberTextBox";
            portNumberTextBox.Size = new Size(232, 20);
            portNumberTextBox.TabIndex = 5;
            // 
            // networkAddressLabel
            // 
            networkAddressLabel.AutoSize = true;
            networkAddressLabel.Location = new Point(31, 48);
            networkAddressLabel.Name = "networkAddressLabel";
            networkAddressLabel.Size = new Size(87, 13);
            networkAddressLabel.TabIndex = 2;
            networkAddressLabel.Text = "Network address";
            // 
            // networkAddressTextBox
            // 
            networkAddressTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            networkAddressTextBox.Location = new Point(124, 45);
            networkAddressTextBox.Name = "networkAddressTextBox";
            networkAddressTextBox.Size = new Size(298, 20);
            networkAddressTextBox.TabIndex = 3;
            networkAddressTextBox.TextChanged += new EventHandler(networkAddressTextBox_TextChanged);
            // 
            // descriptionLabel
            // 
            descriptionLabel.AutoSize = true;
            descriptionLabel.Location = new Point(31, 22);
            descriptionLabel.Name = "descriptionLabel";
            descriptionLabel.Size = new Size(60, 13);
            descriptionLabel.TabIndex = 0;
            descriptionLabel.Text = "Description";
            // 
            // descriptionTextBox
            // 
            descriptionTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            descriptionTextBox.Location = new Point(124, 19);
            descriptionTextBox.Name = "descriptionTextBox";
            descriptionTextBox.Size = new Size(298, 20);
            descriptionTextBox.TabIndex = 1;
            // 
            // verifyKeyLabel
            // 
            verifyKeyLabel.AutoSize = true;
            verifyKeyLabel.Enabled = false;
            verifyKeyLabel.Location = new Point(31, 71);
            verifyKeyLabel.Name = "verifyKeyLabel";
            verifyKeyLabel.Size = new Size(53, 13);
            verifyKeyLabel.TabIndex = 3;
            verifyKeyLabel.Text = "Verify key";
            // 
            // verifyKeyTextBox
            // 
            verifyKeyTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            verifyKeyTextBox.Enabled = false;
            verifyKeyTextBox.Location = new Point(124, 68);
            verifyKeyTextBox.Name = "verifyKeyTextBox";
            verifyKeyTextBox.Size = new Size(298, 20);
            verifyKeyTextBox.TabIndex = 4;
            verifyKeyTextBox.UseSystemPasswordChar = true;
            verifyKeyTextBox.TextChanged += new EventHandler(verifyKeyTextBox_TextChanged);
            // 
            // keyLabel
            // 
            keyLabel.AutoSize = true;
            keyLabel.Enabled = false;
            keyLabel.Location = new Point(31, 45);
            keyLabel.Name = "keyLabel";
            keyLabel.Size = new Size(25, 13);
            keyLabel.TabIndex = 1;
            keyLabel.Text = "Key";
            // 
            // keyTextBox
            // 
            keyTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            keyTextBox.Enabled = false;
            keyTextBox.Location = new Point(124, 42);
            keyTextBox.Name = "keyTextBox";
            keyTextBox.Size = new Size(298, 20);
            keyTextBox.TabIndex = 2;
            keyTextBox.UseSystemPasswordChar = true;
            keyTextBox.TextChanged += new EventHandler(keyTextBox_TextChanged);
            // 
            // encryptConnectionCheckBox
            // 
            encryptConnectionCheckBox.AutoSize = true;
            encryptConnectionCheckBox.Enabled = false;
            encryptConnectionCheckBox.Location = new Point(34, 19);
            encryptConnectionCheckBox.Name = "encryptConnectionCheckBox";
            encryptConnectionCheckBox.Size = new Size(118, 17);
            encryptConnectionCheckBox.TabIndex = 0;
            encryptConnectionCheckBox.Text = "Encrypt connection";
            encryptConnectionCheckBox.UseVisualStyleBackColor = true;
            encryptConnectionCheckBox.CheckStateChanged += new EventHandler(encryptConnectionCheckBox_CheckStateChanged);
            // 
            // okButton
            // 
            okButton.DialogResult = DialogResult.OK;
            okButton.Dock = DockStyle.Right;
            okButton.Location = new Point(159, 344);
            okButton.Name = "okButton";
            okButton.Size = new Size(75, 23);
            okButton.TabIndex = 2;
            okButton.Text = "OK";
            okButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            cancelButton.DialogResult = DialogResult.Cancel;
            cancelButton.Dock = DockStyle.Left;
            cancelButton.Location = new Point(240, 344);
            cancelButton.Name = "cancelButton";
            cancelButton.Size = new Size(75, 23);
            cancelButton.TabIndex = 3;
            cancelButton.Text = "Cancel";
            cancelButton.UseVisualStyleBackColor = true;
            // 
            // encryptionParametersGroupBox
            // 
            tableLayoutPanel.SetColumnSpan(encryptionParametersGroupBox, 2);
            encryptionParametersGroupBox.Controls.Add(encryptConnectionCheckBox);
            encryptionParametersGroupBox.Controls.Add(keyTextBox);
            encryptionParametersGroupBox.Controls.Add(verifyKeyLabel);
            encryptionParametersGroupBox.Controls.Add(keyLabel);
            encryptionParametersGroupBox.Controls.Add(verifyKeyTextBox);
            encryptionParametersGroupBox.Dock = DockStyle.Fill;
            encryptionParametersGroupBox.Location = new Point(6, 220);
            encryptionParametersGroupBox.Name = "encryptionParametersGroupBox";
            encryptionParametersGroupBox.Size = new Size(462, 100);
            encryptionParametersGroupBox.TabIndex = 1;
            encryptionParametersGroupBox.TabStop = false;
            encryptionParametersGroupBox.Text = "Encryption parameters";
            // 
            // tableLayoutPanel
            // 
            tableLayoutPanel.ColumnCount = 2;
            tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            tableLayoutPanel.Controls.Add(cancelButton, 1, 3);
            tableLayoutPanel.Controls.Add(wiegandConverterParametersGroupBox, 0, 0);
            tableLayoutPanel.Controls.Add(okButton, 0, 3);
            tableLayoutPanel.Controls.Add(encryptionParametersGroupBox, 0, 1);
            tableLayoutPanel.Dock = DockStyle.Fill;
            tableLayoutPanel.Location = new Point(0, 0);
            tableLayoutPanel.Name = "tableLayoutPanel";
            tableLayoutPanel.Padding = new Padding(3);
            tableLayoutPanel.RowCount = 4;
            tableLayoutPanel.RowStyles.Add(new RowStyle());
            tableLayoutPanel.RowStyles.Add(new RowStyle());
            tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            tableLayoutPanel.RowStyles.Add(new RowStyle());
            tableLayoutPanel.Size = new Size(474, 373);
            tableLayoutPanel.TabIndex = 4;
            // 
            // WiegandConverterForm
            // 
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            ClientSize = new Size(474, 373);
            ControlBox = false;
            Controls.Add(tableLayoutPanel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            helpProvider.SetHelpKeyword(this, "Wiegand-Converter-Form.html");
            helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new Size(480, 379);
            Name = "WiegandConverterForm";
            helpProvider.SetShowHelp(this, true);
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "Wiegand Converter";
            wiegandConverterParametersGroupBox.ResumeLayout(false);
            wiegandConverterParametersGroupBox.PerformLayout();
            encryptionParametersGroupBox.ResumeLayout(false);
            encryptionParametersGroupBox.PerformLayout();
            tableLayoutPanel.ResumeLayout(false);
            ResumeLayout(false);
        }

        #endregion
    }
}
