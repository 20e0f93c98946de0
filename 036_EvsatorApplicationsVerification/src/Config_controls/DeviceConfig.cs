/*
 * A WinForms user control for choosing a smart card reader and a fingerprint capture device, and
 * for setting fingerprint match threshold and retry options. Assigning ApplicationFramework fills
 * both combo boxes, each starting with one shared placeholder device; ConfiguredReader and
 * ConfiguredScanner translate between that placeholder and null, and find devices by display name.
 * Threshold and retry values are kept only as text in their text boxes and are parsed each time
 * they are read. Checkbox handlers enable or disable the dependent controls, picking a scanner
 * fills in a name-based default threshold, and Test loads the scanner plugin and captures one
 * finger. A host should set ApplicationFramework first, then ConfiguredScanner, then
 * FingerprintMatchThreshold, because the device setters search the current items and a scanner
 * selection overwrites the threshold text.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Text.RegularExpressions;
using System.Security.Cryptography;

using Evsator.Applications.Verification.Config_controls;
using Evsator.Application.Framework;
using Evsator.PivCheck.Fingerprints;

using Encoding = System.Text.Encoding;
using Exception = System.Exception;

namespace Evsator.Applications.Verification.Config_controls
{
	/// <summary>
	/// A user control that permits editing of a device configuration.
	/// </summary>
	public class DeviceConfig : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Set through the ApplicationFramework property. It supplies the device lists, and the
		/// Test handler uses its PluginLoader to load the selected scanner.
		/// </summary>
		private IApplicationFramework   applicationFramework;
        /// <summary>
        /// Changed only through EnableInteractions and false by default, so the Test button does
        /// nothing until a host turns it on.
        /// </summary>
        private bool                    enableInteractions;
        /// <summary>
        /// This field and the two below are normalized to an empty string by their properties, so
        /// their getters never return null.
        /// </summary>
        private string                  computerId;
        private string                  customerId;
        private string                  licenseString;
        private System.ComponentModel.IContainer components;
        private GroupBox                deviceParametersGroupBox;
        private TableLayoutPanel        tableLayoutPanel1;
        private ComboBox                smartcardReaderComboBox;
        private Label                   smartcardReaderLabel;
        private CheckBox                enableFingerprintVerificationCheckBox;
        private Label                   fingerprintCaptureDeviceLabel;
        private ComboBox                fingerprintCaptureDeviceComboBox;
        private Button                  testButton;
        private TextBox                 fingerprintMatchThresholdTextBox;
        private Label                   fingerprintMatchThresholdLabel;
        private CheckBox                limitFingerprintMatchRetriesCheckBox;
        private Label                   fingerprintMatchRetriesLabel;
        private TextBox                 fingerprintMatchRetriesTextBox;
        /// <summary>
        /// Placeholder inserted first into both combo boxes and compared by reference to mean "no
        /// device"; the Format handlers show prompt text for it instead of a name.
        /// </summary>
        private readonly IConfiguredDevice nullDevice = new ConfiguredDevice();

		#region Constructors

		/// <summary>
		/// Constructor for DeviceConfig.
		/// </summary>
		public DeviceConfig()
		{
			// This call is required by the Windows Form Designer.
			InitializeComponent();

			//add any initialization after the InitializeComponent() call
            this.EnableFingerprintVerification = true;   
		    // The line before checks the verification box while the limit box is still unchecked,
		    // so the retries controls stay disabled. Checking the limit box on the next line then
		    // fires its handler, which sees both boxes checked and enables them; reversing the two
		    // would give the same end state only because each handler reads both boxes.
		    this.FingerprintMatchRetries = 4;
            this.LimitFingerprintMatchRetries = true;
		}
        #endregion
        #region Public Properties

        /// <summary>
        /// Sets the IApplicationFramework that should be used by the control.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework
        {
            get
            {
                return applicationFramework;
            }
            set
            {
                applicationFramework = value;
                // A null framework or a null device collection becomes an empty list, so the combo
                // box then holds only the placeholder.
                ICollection<IFingerprintScannerConfiguration> fingerprintScanners = ((value != null) ? value.Configuration.CaptureDevices : null) ?? new List<IFingerprintScannerConfiguration>();
                ICollection<ISmartcardReaderConfiguration> smartcardReaders = ((value != null) ? value.Configuration.CardReaderDevices : null) ?? new List<ISmartcardReaderConfiguration>();

                // Load the device combo boxes.
                this.fingerprintCaptureDeviceComboBox.BeginUpdate();
                // Clearing drops any earlier selection, so ConfiguredScanner and ConfiguredReader
                // must be assigned again after the framework is replaced. The placeholder is added
                // first so it exists even when the device list is empty.
                this.fingerprintCaptureDeviceComboBox.Items.Clear();
                this.fingerprintCaptureDeviceComboBox.Items.Add(this.nullDevice);
                foreach(IFingerprintScannerConfiguration device in fingerprintScanners)
                {
                    this.fingerprintCaptureDeviceComboBox.Items.Add(device);
                }
                this.fingerprintCaptureDeviceComboBox.EndUpdate();

                this.smartcardReaderComboBox.BeginUpdate();
                this.smartcardReaderComboBox.Items.Clear();
                // Same rebuild as for the scanner list: the shared placeholder followed by every
                // configured reader.
                this.smartcardReaderComboBox.Items.Add(this.nullDevice);
                foreach(ISmartcardReaderConfiguration device in smartcardReaders)
                {
                    this.smartcardReaderComboBox.Items.Add(device);
                }
                this.smartcardReaderComboBox.EndUpdate();
            }
        }

        /// <summary>
        /// Gets or sets the ID of the computer on which the sensor is running.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string ComputerID
        {
            get
            {
                return this.computerId ?? String.Empty;
            }
            set
            {
                this.computerId = value ?? String.Empty;
            }
        }

        /// <summary>
        /// Gets or sets the ISmartcardReaderConfiguration to be used by the application.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ISmartcardReaderConfiguration ConfiguredReader
        {
            get
            {
                ISmartcardReaderConfiguration configuredSmartcardReader = null;
                // A null selection, which occurs before the framework is set or after the list is
                // rebuilt, and the placeholder both come back as null.
                if(this.smartcardReaderComboBox.SelectedItem != null && this.smartcardReaderComboBox.SelectedItem != this.nullDevice)
                {
                    configuredSmartcardReader = (ISmartcardReaderConfiguration)this.smartcardReaderComboBox.SelectedItem;
                }
                return configuredSmartcardReader;
            }
            set
            {
                // Skipped at design time, where no devices are loaded.
                if(this.DesignMode)
                {
                    return;
                }

                // Resets to the placeholder first so that a null value or a name that is not in
                // the list leaves "no device" selected instead of the previous choice. The Count
                // guard covers the case where the framework has not been set and the list is
                // empty.
                if(this.smartcardReaderComboBox.Items.Count > 0)
                {
                    this.smartcardReaderComboBox.SelectedItem = this.nullDevice;
                }
                if(value != null)
                {
                    // FindStringExact compares against the displayed text, which the Format
                    // handler makes the device Name, and ignores case. If value.Name is "Reader A"
                    // and no item shows that text, index is -1 and the placeholder stays selected.
                    // On a match the combo box's own item is selected, so the getter returns that
                    // list object and not the value passed in.
                    int index = this.smartcardReaderComboBox.FindStringExact(value.Name);
                    if(index >= 0)
                    {
                        this.smartcardReaderComboBox.SelectedIndex = index;
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the IFingerprintScannerConfiguration to be used by the application.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IFingerprintScannerConfiguration ConfiguredScanner
        {
            get
            {
                IFingerprintScannerConfiguration configuredFingerprintScanner = null;
                if(this.fingerprintCaptureDeviceComboBox.SelectedItem != null && this.fingerprintCaptureDeviceComboBox.SelectedItem != this.nullDevice)
                {
                    configuredFingerprintScanner = (IFingerprintScannerConfiguration)this.fingerprintCaptureDeviceComboBox.SelectedItem;
                }
                return configuredFingerprintScanner;
            }
            set
            {
                if(this.DesignMode)
                {
                    return;
                }

                // The reset and the later SelectedIndex change each fire SelectedIndexChanged, and
                // a real device overwrites the threshold text with its name-based default. Set
                // FingerprintMatchThreshold after this property, or the stored threshold is
                // replaced.
                if(this.fingerprintCaptureDeviceComboBox.Items.Count > 0)
                {
                    this.fingerprintCaptureDeviceComboBox.SelectedItem = this.nullDevice;
                }
                if(value != null)
                {
                    // Matched by displayed name, ignoring case. An unknown name leaves the
                    // placeholder selected and the threshold text unchanged.
                    int index = this.fingerprintCaptureDeviceComboBox.FindStringExact(value.Name);
                    if(index >= 0)
                    {
                        this.fingerprintCaptureDeviceComboBox.SelectedIndex = index;
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the ID of the customer using the verification server.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string CustomerID
        {
            get
            {
                return this.customerId ?? String.Empty;
            }
            set
            {
                this.customerId = value ?? String.Empty;
            }
        }

        /// <summary>
        /// Gets or sets the license to be used by the application.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string LicenseString
        {
            get
            {
                return this.licenseString ?? String.Empty;
            }
            set
            {
                this.licenseString = value ?? String.Empty;
            }
        }

        /// <summary>
        /// Gets or sets whether or not to enable fingerprint verification.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnableFingerprintVerification
        {
            get
            {
                return this.enableFingerprintVerificationCheckBox.Checked;
            }
            set
            {
                this.enableFingerprintVerificationCheckBox.Checked = value;
            }
        }

        /// <summary>
        /// Gets or sets whether or not the control should allow interactions
        /// such as capturing.
        /// </summary>
        public bool EnableInteractions
        {
            get
            {
                return this.enableInteractions;
            }
            set
            {
                this.enableInteractions = value;
            }
        }

        /// <summary>
        /// Gets or sets the FingerprintMatchRetries property.
        /// </summary>
        public int FingerprintMatchRetries
        {
            get
            {
                int retries;
                try
                {
                    // An empty box or text that is not a valid integer, for example pasted letters
                    // that the key filter does not block, makes this return 0. MaxLength 6 keeps
                    // digits-only input within int range.
                    retries = int.Parse(this.fingerprintMatchRetriesTextBox.Text);
                }
                catch(Exception)
                {
                    retries = 0;
                }
                return retries;
            }
            set
            {
                // Negative values are written as "-4", which the key filter would not let a user
                // type, but the getter still parses it back.
                this.fingerprintMatchRetriesTextBox.Text = Convert.ToString(value);
            }
        }    

        /// <summary>
        /// Gets or sets the FingerprintMatchThreshold property.
        /// </summary>
        public float FingerprintMatchThreshold
        {
            get
            {
                float threshold;
                try
                {
                    // Parsing uses the current culture, and only FormatException is caught, so an
                    // empty or non-numeric box reads as 0. This box has no key filter, unlike the
                    // retries box.
                    threshold = float.Parse(this.fingerprintMatchThresholdTextBox.Text);
                }
                catch(FormatException)
                {
                    threshold = 0;
                }
                return threshold;
            }
            set
            {
                // Written in the current culture, so "55.5" may appear as "55,5" and still
                // round-trips through the getter on the same machine.
                this.fingerprintMatchThresholdTextBox.Text = Convert.ToString(value);
            }
        }
        
        /// <summary>
        /// Gets or sets the LimitFingerprintMatchRetries property.
        /// </summary>
        public bool LimitFingerprintMatchRetries
        {
            get
            {
                return this.limitFingerprintMatchRetriesCheckBox.Checked;
            }
            set
            {
                this.limitFingerprintMatchRetriesCheckBox.Checked = value;
            }
        }

        /// <summary>
        /// Gets or sets whether or not to show the fingerprint capture device selector.
        /// </summary>
        public bool ShowFingerprintCaptureDevice
        {
            get
            {
                // True only when all three controls are visible. Control.Visible also reads false
                // while any parent is hidden, so before the form is shown this can return false
                // even after being set to true.
                return this.fingerprintCaptureDeviceLabel.Visible && this.fingerprintCaptureDeviceComboBox.Visible && this.testButton.Visible;
            }
            set
            {
                this.fingerprintCaptureDeviceLabel.Visible = value;
                this.fingerprintCaptureDeviceComboBox.Visible = value;
                this.testButton.Visible = value;
            }
        }

        /// <summary>
        /// Gets or sets whether or not to show the fingerprint match threshold selector.
        /// </summary>
        public bool ShowFingerprintMatchThreshold
        {
            get
            {
                return this.fingerprintMatchThresholdLabel.Visible && this.fingerprintMatchThresholdTextBox.Visible;
            }
            set
            {
                this.fingerprintMatchThresholdLabel.Visible = value;
                this.fingerprintMatchThresholdTextBox.Visible = value;
            }
        }

        /// <summary>
        /// Gets or sets whether or not to show the smart card reader selector.
        /// </summary>
        public bool ShowSmartcardReader
        {
            get
            {
                return this.smartcardReaderLabel.Visible && this.smartcardReaderComboBox.Visible;
            }
            set
            {
                this.smartcardReaderLabel.Visible = value;
                this.smartcardReaderComboBox.Visible = value;
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Updates certain controls when the Enable fingerprint verification checkbox is checked.
        /// </summary>
        private void enableFingerprintVerificationCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // Each fingerprint control follows the verification checkbox. The retries label and
            // box also need the limit checkbox, matching the rule in
            // limitFingerprintMatchRetriesCheckBox_CheckedChanged.
            this.fingerprintCaptureDeviceLabel.Enabled = enableFingerprintVerificationCheckBox.Checked;
            this.fingerprintCaptureDeviceComboBox.Enabled = enableFingerprintVerificationCheckBox.Checked;
            // This enables Test even while the placeholder is selected; in that case the click
            // handler returns at its guard.
            this.testButton.Enabled = enableFingerprintVerificationCheckBox.Checked;
            this.fingerprintMatchThresholdLabel.Enabled = enableFingerprintVerificationCheckBox.Checked;
            this.fingerprintMatchThresholdTextBox.Enabled = enableFingerprintVerificationCheckBox.Checked;
            this.fingerprintMatchRetriesLabel.Enabled = enableFingerprintVerificationCheckBox.Checked && this.limitFingerprintMatchRetriesCheckBox.Checked;
            this.fingerprintMatchRetriesTextBox.Enabled = enableFingerprintVerificationCheckBox.Checked && this.limitFingerprintMatchRetriesCheckBox.Checked;
            this.limitFingerprintMatchRetriesCheckBox.Enabled = enableFingerprintVerificationCheckBox.Checked;
        }

        /// <summary>
        /// Allows only digits and the backspace key to be entered.
        /// </summary>
        private void fingerprintMatchRetriesTextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Blocks any typed character other than a digit or backspace. Backspace is let through
            // so the user can still edit the box. Text pasted in is not filtered, which is why the
            // getter falls back to 0.
            if(!Char.IsDigit(e.KeyChar) && e.KeyChar != (char)Keys.Back)
            {
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// Updates certain controls when the Limit fingerprint match retries checkbox is checked.
        /// </summary>
        private void limitFingerprintMatchRetriesCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // Uses the same two-box rule as the verification handler, so the retries controls are
            // enabled only when both boxes are checked.
            this.fingerprintMatchRetriesLabel.Enabled = enableFingerprintVerificationCheckBox.Checked && this.limitFingerprintMatchRetriesCheckBox.Checked;
            this.fingerprintMatchRetriesTextBox.Enabled = enableFingerprintVerificationCheckBox.Checked && this.limitFingerprintMatchRetriesCheckBox.Checked;
        }

        /// <summary>
        /// Changes the fingerprint match threshold based on which scanner is selected.
        /// </summary>
        private void fingerprintCaptureDeviceComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Test is enabled only when verification is on and a real device, not the placeholder,
            // is selected.
            this.testButton.Enabled = enableFingerprintVerificationCheckBox.Checked && this.fingerprintCaptureDeviceComboBox.SelectedItem != null && this.fingerprintCaptureDeviceComboBox.SelectedItem != this.nullDevice;

            IConfiguredDevice configuredDevice = (IConfiguredDevice)this.fingerprintCaptureDeviceComboBox.SelectedItem;
            // No selection, which happens while the list is cleared, or the placeholder leaves the
            // threshold text as it was.
            if(configuredDevice == null || configuredDevice == this.nullDevice)
            {
                return;
            }

            // Case-sensitive substring checks are tried in order and the first match wins; a name
            // with no listed substring gets "20". For example, a device named "SecuGen Hamster"
            // sets the box to "55".
            if(configuredDevice.Name.Contains("MorphoTrak"))
            {
                this.fingerprintMatchThresholdTextBox.Text = "4000";
            }
            else if(configuredDevice.Name.Contains("SecuGen"))
            {
                this.fingerprintMatchThresholdTextBox.Text = "55";
            }
            else if(configuredDevice.Name.Contains("AuthenTec"))
            {
                this.fingerprintMatchThresholdTextBox.Text = "0";
            }
            else if(configuredDevice.Name.Contains("Lumidigm"))
            {
                this.fingerprintMatchThresholdTextBox.Text = "20000";
            }
            else
            {
                this.fingerprintMatchThresholdTextBox.Text = "20";
            }
        }

        /// <summary>
        /// Opens the test fingerprint capture dialog.
        /// </summary>
        private void testButton_Click(object sender, EventArgs e)
        {
            // Returns without feedback when interactions are disabled or no real device is
            // selected.
            if(!this.enableInteractions || this.fingerprintCaptureDeviceComboBox.SelectedItem == null || this.fingerprintCaptureDeviceComboBox.SelectedItem == this.nullDevice)
            {
                return;
            }

            try
            {
                IConfiguredDevice configuredDevice = (IConfiguredDevice)this.fingerprintCaptureDeviceComboBox.SelectedItem;
                // The scanner is loaded from the configured assembly path each time Test is
                // clicked. The using block disposes it even when Acquire throws.
                using(IFingerprintScannerDevice device = applicationFramework.PluginLoader.Load<IFingerprintScannerDevice>(configuredDevice.AssemblyPath))
                {
                    // Only the right thumb is requested for the test capture.
                    FingerTypes[] fingers = new FingerTypes[] { FingerTypes.RightThumb };
                    device.Acquire(fingers, true);
                }
            }
            catch(CaptureCancelledException)
            {
                // Do nothing if the user cancelled this operation.
            }
            catch(CaptureException x)
            {
                // Capture failures are reported through the framework's message helper.
                // Cancellation is ignored, and any other error, including a failure to load the
                // plugin, goes to the exception form.
                WindowUtils.ShowMessage("Fingerprint Capture Failed", x.Message, x, applicationFramework);
            }
            catch(Exception x)
            {
                ExceptionForm.Show(this, "An unexpected exception was encountered while attempting to test the specified device.", x);
            }
        }

        /// <summary>
        /// Returns the text to display for each item in the fingerprint capture device combo box.
        /// </summary>
        private void fingerprintCaptureDeviceComboBox_Format(object sender, ListControlConvertEventArgs e)
        {
            IConfiguredDevice configuredDevice = (IConfiguredDevice)e.ListItem;
            // The Format handler overrides DisplayMember, so the placeholder shows a prompt and
            // devices show their Name. FindStringExact in the setters matches this same text.
            e.Value = (configuredDevice != this.nullDevice) ? configuredDevice.Name : "<Select a fingerprint capture device>";
        }

        /// <summary>
        /// Returns the text to display for each item in the card reader device combo box.
        /// </summary>
        private void smartcardReaderComboBox_Format(object sender, ListControlConvertEventArgs e)
        {
            IConfiguredDevice configuredDevice = (IConfiguredDevice)e.ListItem;
            // Same display rule as the scanner list, with a reader prompt for the placeholder.
            e.Value = (configuredDevice != this.nullDevice) ? configuredDevice.Name : "<Select a smart card reader>";
        }

        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only the designer container is released when disposing; the base class then disposes
            // the child controls.
            if(disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            this.deviceParametersGroupBox = new GroupBox();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.smartcardReaderComboBox = new ComboBox();
            this.smartcardReaderLabel = new Label();
            this.enableFingerprintVerificationCheckBox = new CheckBox();
            this.fingerprintCaptureDeviceLabel = new Label();
            this.fingerprintCaptureDeviceComboBox = new ComboBox();
            this.testButton = new Button();
            this.fingerprintMatchThresholdTextBox = new TextBox();
            this.fingerprintMatchThresholdLabel = new Label();
            this.limitFingerprintMatchRetriesCheckBox = new CheckBox();
            this.fingerprintMatchRetriesLabel = new Label();
            this.fingerprintMatchRetriesTextBox = new TextBox();
            this.deviceParametersGroupBox.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // deviceParametersGroupBox
            // 
            this.deviceParametersGroupBox.AutoSize = true;
            this.deviceParametersGroupBox.Controls.Add(this.tableLayoutPanel1);
            this.deviceParametersGroupBox.Dock = DockStyle.Fill;
            this.deviceParametersGroupBox.Location = new Point(3, 3);
            this.deviceParametersGroupBox.Margin = new Padding(0);
            this.deviceParametersGroupBox.Name = "deviceParametersGroupBox";
            this.deviceParametersGroupBox.Size = new Size(474, 181);
            this.deviceParametersGroupBox.TabIndex = 0;
            this.deviceParametersGroupBox.TabStop = false;
            this.deviceParametersGroupBox.Text = "Device parameters";
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.ColumnCount = 4;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 140F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.Controls.Add(this.smartcardReaderComboBox, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.smartcardReaderLabel, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.enableFingerprintVerificationCheckBox, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.fingerprintCaptureDeviceLabel, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.fingerprintCaptureDeviceComboBox, 1, 2);
            this.tableLayoutPanel1.Controls.Add(this.testButton, 3, 2);
            this.tableLayoutPanel1.Controls.Add(this.fingerprintMatchThresholdTextBox, 1, 3);
            this.tableLayoutPanel1.Controls.Add(this.fingerprintMatchThresholdLabel, 0, 3);
            this.tableLayoutPanel1.Controls.Add(this.limitFingerprintMatchRetriesCheckBox, 0, 4);
            this.tableLayoutPanel1.Controls.Add(this.fingerprintMatchRetriesLabel, 0, 5);
            this.tableLayoutPanel1.Controls.Add(this.fingerprintMatchRetriesTextBox, 1, 5);
            this.tableLayoutPanel1.Dock = DockStyle.Fill;
            this.tableLayoutPanel1.Location = new Point(3, 16);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.Padding = new Padding(30, 3, 30, 3);
            this.tableLayoutPanel1.RowCount = 7;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new Size(468, 162);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // smartcardReaderComboBox
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.smartcardReaderComboBox, 2);
            this.smartcardReaderComboBox.DisplayMember = "Name";
            this.smartcardReaderComboBox.Dock = DockStyle.Fill;
            this.smartcardReaderComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            this.smartcardReaderComboBox.FormattingEnabled = true;
            this.smartcardReaderComboBox.Location = new Point(173, 6);
            this.smartcardReaderComboBox.Name = "smartcardReaderComboBox";
            this.smartcardReaderComboBox.Size = new Size(181, 21);
            this.smartcardReaderComboBox.Sorted = true;
            this.smartcardReaderComboBox.TabIndex = 1;
            this.smartcardReaderComboBox.Format += new ListControlConvertEventHandler(this.smartcardReaderComboBox_Format);
            // 
            // smartcardReaderLabel
            // 
            this.smartcardReaderLabel.AutoSize = true;
            this.smartcardReaderLabel.Dock = DockStyle.Fill;
            this.smartcardReaderLabel.Location = new Point(30, 3);
            this.smartcardReaderLabel.Margin = new Padding(0);
            this.smartcardReaderLabel.Name = "smartcardReaderLabel";
            this.smartcardReaderLabel.Size = new Size(140, 27);
            this.smartcardReaderLabel.TabIndex = 0;
            this.smartcardReaderLabel.Text = "Smart card reader";
            this.smartcardReaderLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // enableFingerprintVerificationCheckBox
            // 
            this.enableFingerprintVerificationCheckBox.AutoSize = true;
            this.tableLayoutPanel1.SetColumnSpan(this.enableFingerprintVerificationCheckBox, 4);
            this.enableFingerprintVerificationCheckBox.Dock = DockStyle.Fill;
            this.enableFingerprintVerificationCheckBox.Location = new Point(33, 33);
            this.enableFingerprintVerificationCheckBox.MinimumSize = new Size(0, 20);
            this.enableFingerprintVerificationCheckBox.Name = "enableFingerprintVerificationCheckBox";
            this.enableFingerprintVerificationCheckBox.Size = new Size(402, 20);
            this.enableFingerprintVerificationCheckBox.TabIndex = 2;
            this.enableFingerprintVerificationCheckBox.Text = "Enable fingerprint verification";
            this.enableFingerprintVerificationCheckBox.UseVisualStyleBackColor = true;
            this.enableFingerprintVerificationCheckBox.CheckedChanged += new EventHandler(this.enableFingerprintVerificationCheckBox_CheckedChanged);
            // 
            // fingerprintCaptureDeviceLabel
            // 
            this.fingerprintCaptureDeviceLabel.AutoSize = true;
            this.fingerprintCaptureDeviceLabel.Dock = DockStyle.Fill;
            this.fingerprintCaptureDeviceLabel.Location = new Point(30, 56);
            this.fingerprintCaptureDeviceLabel.Margin = new Padding(0);
            this.fingerprintCaptureDeviceLabel.Name = "fingerprintCaptureDeviceLabel";
            this.fingerprintCaptureDeviceLabel.Size = new Size(140, 27);
            this.fingerprintCaptureDeviceLabel.TabIndex = 3;
            this.fingerprintCaptureDeviceLabel.Text = "Fingerprint capture device";
            this.fingerprintCaptureDeviceLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // fingerprintCaptureDeviceComboBox
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.fingerprintCaptureDeviceComboBox, 2);
            this.fingerprintCaptureDeviceComboBox.DisplayMember = "Name";
            this.fingerprintCaptureDeviceComboBox.Dock = DockStyle.Fill;
            this.fingerprintCaptureDeviceComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            this.fingerprintCaptureDeviceComboBox.FormattingEnabled = true;
            this.fingerprintCaptureDeviceComboBox.Location = new Point(173, 59);
            this.fingerprintCaptureDeviceComboBox.Name = "fingerprintCaptureDeviceComboBox";
            this.fingerprintCaptureDeviceComboBox.Size = new Size(181, 21);
            this.fingerprintCaptureDeviceComboBox.Sorted = true;
            this.fingerprintCaptureDeviceComboBox.TabIndex = 4;
            this.fingerprintCaptureDeviceComboBox.SelectedIndexChanged += new EventHandler(this.fingerprintCaptureDeviceComboBox_SelectedIndexChanged);
            this.fingerprintCaptureDeviceComboBox.Format += new ListControlConvertEventHandler(this.fingerprintCaptureDeviceComboBox_Format);
            // 
            // testButton
            // 
            this.testButton.Dock = DockStyle.Fill;
            this.testButton.Location = new Point(360, 59);
            this.testButton.Name = "testButton";
            this.testButton.Size = new Size(75, 21);
            this.testButton.TabIndex = 5;
            this.testButton.Text = "Test";
            this.testButton.UseVisualStyleBackColor = true;
            this.testButton.Click += new EventHandler(this.testButton_Click);
            // 
            // fingerprintMatchThresholdTextBox
            // 
            this.fingerprintMatchThresholdTextBox.Dock = DockStyle.Fill;
            this.fingerprintMatchThresholdTextBox.Location = new Point(173, 86);
            this.fingerprintMatchThresholdTextBox.MaxLength = 6;
            this.fingerprintMatchThresholdTextBox.Name = "fingerprintMatchThresholdTextBox";
            this.fingerprintMatchThresholdTextBox.Size = new Size(50, 20);
            this.fingerprintMatchThresholdTextBox.TabIndex = 7;
            // 
            // fingerprintMatchThresholdLabel
            // 
            this.fingerprintMatchThresholdLabel.AutoSize = true;
            this.fingerprintMatchThresholdLabel.Dock = DockStyle.Fill;
            this.fingerprintMatchThresholdLabel.Location = new Point(30, 83);
            this.fingerprintMatchThresholdLabel.Margin = new Padding(0);
            this.fingerprintMatchThresholdLabel.Name = "fingerprintMatchThresholdLabel";
            this.fingerprintMatchThresholdLabel.Size = new Size(140, 26);
            this.fingerprintMatchThresholdLabel.TabIndex = 6;
            this.fingerprintMatchThresholdLabel.Text = "Fingerprint match threshold";
            this.fingerprintMatchThresholdLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // limitFingerprintMatchRetriesCheckBox
            // 
            this.limitFingerprintMatchRetriesCheckBox.AutoSize = true;
            this.tableLayoutPanel1.SetColumnSpan(this.limitFingerprintMatchRetriesCheckBox, 4);
            this.limitFingerprintMatchRetriesCheckBox.Dock = DockStyle.Fill;
            this.limitFingerprintMatchRetriesCheckBox.Location = new Point(33, 112);
            this.limitFingerprintMatchRetriesCheckBox.MinimumSize = new Size(0, 20);
            this.limitFingerprintMatchRetriesCheckBox.Name = "limitFingerprintMatchRetriesCheckBox";
            this.limitFingerprintMatchRetriesCheckBox.Size = new Size(402, 20);
            this.limitFingerprintMatchRetriesCheckBox.TabIndex = 8;
            this.limitFingerprintMatchRetriesCheckBox.Text = "Limit the number of fingerprint match retries";
            this.limitFingerprintMatchRetriesCheckBox.UseVisualStyleBackColor = true;
            this.limitFingerprintMatchRetriesCheckBox.CheckedChanged += new EventHandler(this.limitFingerprintMatchRetriesCheckBox_CheckedChanged);
            // 
            // fingerprintMatchRetriesLabel
            // 
            this.fingerprintMatchRetriesLabel.AutoSize = true;
            this.fingerprintMatchRetriesLabel.Dock = DockStyle.Fill;
            this.fingerprintMatchRetriesLabel.Location = new Point(30, 135);
            this.fingerprintMatchRetriesLabel.Margin = new Padding(0);
            this.fingerprintMatchRetriesLabel.Name = "fingerprintMatchRetriesLabel";
            this.fingerprintMatchRetriesLabel.Size = new Size(140, 26);
            this.fingerprintMatchRetriesLabel.TabIndex = 9;
            this.fingerprintMatchRetriesLabel.Text = "Fingerprint match retries";
            this.fingerprintMatchRetriesLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // fingerprintMatchRetriesTextBox
            // 
            this.fingerprintMatchRetriesTextBox.Dock = DockStyle.Fill;
            this.fingerprintMatchRetriesTextBox.Location = new Point(173, 138);
            this.fingerprintMatchRetriesTextBox.MaxLength = 6;
            this.fingerprintMatchRetriesTextBox.Name = "fingerprintMatchRetriesTextBox";
            this.fingerprintMatchRetriesTextBox.Size = new Size(50, 20);
            this.fingerprintMatchRetriesTextBox.TabIndex = 10;
            this.fingerprintMatchRetriesTextBox.KeyPress += new KeyPressEventHandler(this.fingerprintMatchRetriesTextBox_KeyPress);
            // 
            // DeviceConfig
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.deviceParametersGroupBox);
            this.Margin = new Padding(0);
            this.Name = "DeviceConfig";
            this.Padding = new Padding(3);
            this.Size = new Size(480, 187);
            this.deviceParametersGroupBox.ResumeLayout(false);
            this.deviceParametersGroupBox.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
