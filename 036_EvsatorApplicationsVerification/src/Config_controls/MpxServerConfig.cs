using System;
using System.Windows.Forms;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Config_controls
{
    /// <summary>
    /// This control contains controls that allow for a MultiPACS server to be specified, and
    /// connection information verified.
    /// </summary>
    public partial class MpxServerConfig : UserControl
    {
        private IApplicationFramework framework;

        /// <summary>
        /// Create a new instance of the <see cref="MpxServerConfig"/> class.
        /// </summary>
        public MpxServerConfig()
        {
            // Sensitivity must run after InitializeComponent, since it reads the checkbox and text
            // boxes it creates.
            InitializeComponent();

            // Do initial sensitivity on GUI.
            DoControlSensitivity();
        }

        /// <summary>
        /// Get or set the value of the EnableMultiPacsConnection property.
        /// </summary>
        public bool EnableMultiPacsConnection
        {
            get { return this.enableMultiPacsConnectionCheckBox.Checked; }
            // Setting Checked raises CheckedChanged, which refreshes control sensitivity.
            set { this.enableMultiPacsConnectionCheckBox.Checked = value; }
        }

        /// <summary>
        /// Get or set the value of the Framework property.
        /// </summary>
        public IApplicationFramework Framework
        {
            get { return this.framework; }
            set { this.framework = value; }
        }

        /// <summary>
        /// Get or set the value of the MultiPacsServerAddress property.
        /// </summary>
        public string MultiPacsServerAddress
        {
            get { return this.multiPacsServerAddressTextBox.Text; }
            set { this.multiPacsServerAddressTextBox.Text = value; }
        }

        /// <summary>
        /// Get or set the value of the MultiPacsServerPortNumber property.
        /// </summary>
        public int MultiPacsServerPortNumber
        {
            get {
                ushort portNumber;
                // TryParse leaves 0 when the text is empty, non-numeric or above 65535, so an
                // unusable port reads as 0 rather than throwing.
                ushort.TryParse(this.multiPacsServerPortNumberTextBox.Text, out portNumber);
                return portNumber; 
            }
            set { this.multiPacsServerPortNumberTextBox.Text = value.ToString(); }
        }

        private void DoControlSensitivity()
        {
            // Sensitize certain controls.
            this.multiPacsServerAddressLabel.Enabled = this.enableMultiPacsConnectionCheckBox.Checked;
            this.multiPacsServerAddressTextBox.Enabled = this.enableMultiPacsConnectionCheckBox.Checked;
            this.multiPacsServerPortNumberLabel.Enabled = this.enableMultiPacsConnectionCheckBox.Checked;
            this.multiPacsServerPortNumberTextBox.Enabled = this.enableMultiPacsConnectionCheckBox.Checked;
            // The test button needs the connection enabled plus non-empty address and port text;
            // content is not validated here, only emptiness.
            this.testConnectivityButton.Enabled = this.enableMultiPacsConnectionCheckBox.Checked && 
                this.multiPacsServerAddressTextBox.Text != string.Empty && 
                this.multiPacsServerPortNumberTextBox.Text != string.Empty;
        }

        private void enableMpxConnectionCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // Each handler re-runs the whole sensitivity pass so the button state follows every
            // edit of either field.
            DoControlSensitivity();
        }

        private void testMpxConnectionButton_Click(object sender, EventArgs e)
        {
            Cursor oldCursor = this.Cursor;
            try
            {
                // The wait cursor is shown while the check runs on the UI thread; the finally
                // block restores the previous cursor even if the check throws.
                this.Cursor = Cursors.WaitCursor;
                // The raw port text is passed, not MultiPacsServerPortNumber, so the check sees
                // exactly what was typed; Framework must be set before this runs, as only the
                // button path uses it.
                this.framework.KeyManager.CheckServerConnection(
                    this.multiPacsServerAddressTextBox.Text, this.multiPacsServerPortNumberTextBox.Text);
            }
            finally
            {
                this.Cursor = oldCursor;
            }
        }

        private void mpxServerAddressTextBox_TextChanged(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }

        private void mpxServerPortNumberTextBox_TextChanged(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }
    }
}
