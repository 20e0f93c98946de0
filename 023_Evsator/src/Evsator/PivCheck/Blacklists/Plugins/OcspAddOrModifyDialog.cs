#region

using System;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework.Controls;
using Evsator.Applications.Verification.Helpers;

#endregion Directive List

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Delcares a new dialog auxiliary to allow the user to select OCSP parameters and to test a particular OCSP configuration.
    /// </summary>
    public partial class OcspAddOrModifyDialog : Form
    {
        /// <summary>
        /// Gets or sets a value specifying whether a nonce should be generated.
        /// </summary>
        public bool GenerateNonce
        {
            get { return _GenerateNonceCheckBox.Checked; }
            set { _GenerateNonceCheckBox.Checked = value; }
        }

        /// <summary>
        /// Constructor for the dialog.
        /// </summary>
        public OcspAddOrModifyDialog()
        {
            InitializeComponent();
            helpProvider.HelpNamespace = Application.Framework.Directories.OnlineHelpPath;
            StartPosition = FormStartPosition.CenterParent;
            this.Width += 150;
            this.ShowInTaskbar = false;
            SetMinimumSize();
        }

        /// <summary>
        /// Sets the minimum dialog size.
        /// </summary>
        private void SetMinimumSize()
        {
            this.MinimumSize = this.Size;
        }

        /// <summary>
        /// Returns a value specifying whether the signature of responses should be validated.
        /// </summary>
        public bool ValidateResponseSignature
        {
            get { return _ValidateResponseCheckBox.Checked; }
            set { _ValidateResponseCheckBox.Checked = value; }
        }

        /// <summary>
        /// Returns the URI of the OCSP resource.
        /// </summary>
        public string RepeaterOrResponderUri
        {
            get { return _UriTextBox.Text; }
            set
            {
                _UriTextBox.Enabled = (value != "Lookup AIA");
                _TestButton.Enabled = (value != "Lookup AIA");
                _UriTextBox.Text = value;
            }
        }

        /// <summary>
        /// Returns a value specifying the timeout for responses.
        /// </summary>
        public int Timeout
        {
            get { return Convert.ToInt32(_TimeoutNumericUpDown.Value); }
            set { _TimeoutNumericUpDown.SetBoundedValue(value); }
        }

        protected override void OnActivated(EventArgs e)
        {
        }

        /// <summary>
        /// Toggles the sensitivity of the UI elements.
        /// </summary>
        /// <param name="enabled"></param>
        private void ToggleSensitivity(bool enabled)
        {
            _CancelButton.Enabled = enabled;
            _GenerateNonceCheckBox.Enabled = enabled;
            _OcspParametersGroupBox.Enabled = enabled;
            _OKButton.Enabled = enabled;
            _TestButton.Enabled = enabled;
            _TimeoutLabel.Enabled = enabled;
            _TimeoutNumericUpDown.Enabled = enabled;
            _TimeoutSecondsLabel.Enabled = enabled;
            _UriLabel.Enabled = enabled;
            _UriTextBox.Enabled = enabled;
            _ValidateResponseCheckBox.Enabled = enabled;
        }

        /// <summary>
        /// Handles the event where the Test Button is clicked.
        /// </summary>
        private void _TestButton_Click(object sender, EventArgs e)
        {
            ToggleSensitivity(false);
            var thread = new Thread(() =>
            {
                var mbIcon = MessageBoxIcon.Asterisk;
                var mbTitle = "OCSP Connectivity";
                var mbMessage = "Connection successful.";
                try
                {
                    WebRequest.Create(_UriTextBox.Text).GetResponse().Close();
                }
                catch (Exception err)
                {
                    mbIcon = MessageBoxIcon.Error;
                    mbTitle = "OCSP Connectivity Error";
                    mbMessage = err.Message;
                }
                try
                {
                Invoke
                (
                    new ThreadStart
                    (
                        () =>
                        {
                            ToggleSensitivity(true);
                            MessageBox.Show(mbMessage, mbTitle, MessageBoxButtons.OK, mbIcon, MessageBoxDefaultButton.Button1);
                        }
                    )
                );
                }
                catch (ObjectDisposedException)
                {
                }
                catch (InvalidOperationException)
                {
                }
            }
            );
            thread.Start();
        }

        /// <summary>
        /// Handles the event where text has been changed on the URI field.
        /// </summary>
        private void _RepeaterOrResponderUriTextBox_TextChanged(object sender, EventArgs e)
        {
            _OKButton.Enabled = (_UriTextBox.Text.StartsWith("http") || !_UriTextBox.Enabled);
        }

    }
}
