/*
 * Edits an SCVP configuration in a modal dialog. The ScvpConfig property copies values out of and
 * into the controls. UpdateUI recomputes which controls are enabled whenever the server URL, the
 * sign-request checkbox or the client TLS checkbox changes. The browse and generate buttons fill
 * the certificate path and password boxes. The Test button disables the form, sends a web request
 * on a worker thread, then goes back to the UI thread through Invoke to re-enable the controls and
 * report the result. The updating flag, read and written under lock(this), stops UpdateUI from
 * re-entering itself when its own Enabled changes raise EnabledChanged.
 */
using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Helpers;
using Evsator.Application.Framework;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    public partial class ScvpAddOrModifyDialog : Form
    {        
        #region Constructors

        public ScvpAddOrModifyDialog()
        {
            // InitializeComponent must come first because UpdateUI reads the controls it creates.
            InitializeComponent();

            helpProvider.HelpNamespace = Directories.OnlineHelpPath;

            // With an empty URL this first pass disables the TLS group, because "" does not start
            // with "https", and disables OK, because new Uri("") throws.
            UpdateUI();
        }

        #endregion

        #region Properties

        internal ScvpConfig ScvpConfig
        {
            get
            {
                // A new object is built on every read, so later edits in the dialog do not change
                // a config that was read earlier. Timeout comes from the up-down box, which runs
                // from 0 to 1000 with no decimal places, so the conversion yields whole seconds.
                return new ScvpConfig
                {
                    ScvpServer = _ScvpServerUrlTextBox.Text,
                    ValidateSslCertificate = _ValidateServerTlsCertCheckBox.Checked,
                    UseNonce = _UseNonceCheckBox.Checked,
                    Sign = _SignScvpRequestCheckBox.Checked,
                    SigningCert = _SigningCertTextBox.Text,
                    SigningCertPassword = _SigningCertPasswordTextBox.Text,
                    UseSslClientCert = _UseClientTlsCertCheckBox.Checked,
                    SslClientCert = _ClientTlsCertTextBox.Text,
                    SslClientCertPassword = _ClientTlsCertPasswordTextBox.Text,
                    ValidateScvpSignature = _ValidateResponseCheckBox.Checked,
                    RequestorText = _RequestorTextTextBox.Text,
                    Timeout = Convert.ToInt32(_TimeoutNumericUpDown.Value)
                };
            }
            set
            {                
                // The URL is set first so that the UpdateUI calls raised by the checkbox
                // assignments below compute TLS enablement from the new URL. A null value throws
                // here, before any control changes.
                _ScvpServerUrlTextBox.Text = value.ScvpServer;
                _ValidateServerTlsCertCheckBox.Checked = value.ValidateSslCertificate;
                _UseNonceCheckBox.Checked = value.UseNonce;
                _SignScvpRequestCheckBox.Checked = value.Sign;
                _SigningCertTextBox.Text = value.SigningCert;
                _SigningCertPasswordTextBox.Text = value.SigningCertPassword;
                _ClientTlsCertTextBox.Text = value.SslClientCert;
                _ClientTlsCertPasswordTextBox.Text = value.SslClientCertPassword;
                // This checkbox is set after its path and password boxes, so its CheckStateChanged
                // runs UpdateUI once the related fields are already filled.
                _UseClientTlsCertCheckBox.Checked = value.UseSslClientCert;
                _ValidateResponseCheckBox.Checked = value.ValidateScvpSignature;
                _RequestorTextTextBox.Text = value.RequestorText;
                _TimeoutNumericUpDown.SetBoundedValue(value.Timeout);
            }
        }

        #endregion

        #region Event Handlers
            
        #region Form Event Handlers
        
        private void _ScvpServerUrlTextBox_TextChanged(object sender, EventArgs e)
        {
            UpdateUI();
        }

        #region Group: SCVP Request

        private void _SignScvpRequestCheckBox_CheckStateChanged(object sender, EventArgs e)
        {
            UpdateUI();
        }

        #endregion

        #region Group: Client TLS cert

        private void _UseClientSslCertCheckBox_CheckStateChanged(object sender, EventArgs e)
        {
            UpdateUI();
        }
        
        private void _UseClientSslCertCheckBox_EnabledChanged(object sender, EventArgs e)
        {
            // This fires when UpdateUI itself switches the checkbox on or off for an https URL.
            // The nested call returns at once because updating is still true, and the outer pass
            // then sets the dependent controls.
            UpdateUI();
        }
        #endregion
        
        #endregion

        #region Button Event Handlers

        private void _SigningCertBrowseButton_Click(object sender, EventArgs e)
        {
            BrowseForCertificate(_SigningCertTextBox);
        }

        private void _ClientCertBrowseButton_Click(object sender, EventArgs e)
        {
            BrowseForCertificate(_ClientTlsCertTextBox);
        }

        /// <summary>
        /// The parameter is a Control, so any control's Text can receive the chosen path. The certs
        /// folder under the data directory is created if needed so the dialog can open there.
        /// Cancelling, or picking a certificate without its key, leaves the text unchanged.
        /// </summary>
        private static void BrowseForCertificate(Control textBox)
        {
            var fd = new OpenFileDialog
            {
                Filter = "Key pair bundle (*.pfx,*.p12)|*.pfx;*.p12|Certificate|*.cer;*.crt",
            };
            var certsPath = Path.Combine(Directories.DataDir, "certs");
            if (!Directory.Exists(certsPath))
            {
                Directory.CreateDirectory(certsPath);
            }
            fd.InitialDirectory = certsPath;
            if (!String.IsNullOrEmpty(textBox.Text))
            {
                fd.FileName = textBox.Text;
            }
            if (fd.ShowDialog() != DialogResult.OK)
                return;
            // FilterIndex is 1-based, so 2 is the Certificate filter. For C:\certs\a.crt the file
            // C:\certs\a.key must exist; .pfx and .p12 picks skip this check because they carry
            // their own key.
            if (fd.FilterIndex == 2 && !File.Exists(Path.ChangeExtension(fd.FileName, "key")))
            {
                WindowUtils.ShowInfoMessage("Missing key", "When choosing a certificate, the corresponding private key must exist " +
                                                           "in the same directory and have the same base file name with a .key file extension.");
            }
            else
            {
                textBox.Text = fd.FileName;
                return;
            }
        }

        private void _GenerateKeyButton_Click( object sender, EventArgs e )
        {
            var s = new GenerateKeyForm();
            s.ShowDialog();
            // The path and password are copied only when the generator reports a key file, so
            // closing it without generating keeps the current values.
            if( !String.IsNullOrEmpty( s.KeyFile ) )
            {
                _SigningCertTextBox.Text = s.KeyFile;
                _SigningCertPasswordTextBox.Text = s.KeyPassword;
            }
            s.Dispose();
        }

        /// <summary>
        /// Setting Enabled to true across the board overrides the conditional rules. The closing
        /// UpdateUI call restores them, so, for example, the TLS group goes back to disabled for an
        /// http URL and OK to disabled for an unparsable URL.
        /// </summary>
        private void ToggleSensitivity(bool enabled)
        {
            _CancelButton.Enabled = enabled;
            _ClientTlsCertBrowseButton.Enabled = enabled;
            _ClientTlsCertPasswordTextBox.Enabled = enabled;
            _ClientTlsCertTextBox.Enabled = enabled;
            _GenerateKeyButton.Enabled = enabled;
            _GenerateTlsKeyButton.Enabled = enabled;
            _OKButton.Enabled = enabled;
            _RequestorTextTextBox.Enabled = enabled;
            _ScvpParametersGroupBox.Enabled = enabled;
            _ScvpServerTestButton.Enabled = enabled;
            _ScvpServerUrlTextBox.Enabled = enabled;
            _SignScvpRequestCheckBox.Enabled = enabled;
            _SigningCertBrowseButton.Enabled = enabled;
            _SigningCertParametersGroupBox.Enabled = enabled;
            _SigningCertPasswordLabel.Enabled = enabled;
            _SigningCertPasswordTextBox.Enabled = enabled;
            _SigningCertLabel.Enabled = enabled;
            _SigningCertTextBox.Enabled = enabled;
            _TlsCertParametersGroupBox.Enabled = enabled;
            _TimeoutLabel.Enabled = enabled;
            _TimeoutNumericUpDown.Enabled = enabled;
            _TimeoutSecondsLabel.Enabled = enabled;
            _UseClientTlsCertCheckBox.Enabled = enabled;
            _UseNonceCheckBox.Enabled = enabled;
            _ValidateResponseCheckBox.Enabled = enabled;
            _ValidateServerTlsCertCheckBox.Enabled = enabled;
            _TimeoutNumericUpDown.Enabled = enabled;
            if (enabled)
            {
                UpdateUI();
            }
        }

        private void _ScvpServerTestButton_Click(object sender, EventArgs e)
        {
            // Controls stay disabled until the worker thread reports back, which blocks edits and
            // a second test while the request runs.
            ToggleSensitivity(false);
            var bw = new Thread(() =>
                {
                    var mbIcon = MessageBoxIcon.Asterisk;
                    var mbTitle = "SCVP Connectivity";
                    // The outcome defaults to success, and the catch block overwrites it. Any
                    // exception counts as failure, including the WebException that GetResponse
                    // throws for HTTP error statuses such as 404.
                    var mbMessage = "Connection successful.";
                    try
                    {
                        var request = WebRequest.Create(_ScvpServerUrlTextBox.Text);
                        var response = request.GetResponse();
                        response.Close();
                    }
                    catch (Exception ex)
                    {
                        mbIcon = MessageBoxIcon.Error;
                        mbTitle = "SCVP Connectivity Error";
                        mbMessage = ex.Message;
                    }
                    try
                    {
                    // Invoke runs the block on the UI thread, which owns the controls and must
                    // show the message box. The controls are re-enabled before the message box
                    // appears.
                    Invoke(new ThreadStart(() =>
                    {
                        ToggleSensitivity(true);
                        MessageBox.Show(mbMessage, mbTitle, MessageBoxButtons.OK, mbIcon, MessageBoxDefaultButton.Button1);
                    }));
                    }
                    catch (ObjectDisposedException)
                    {
                        // The dialog was closed while the test ran; there is nothing left to update.
                    }
                    catch (InvalidOperationException)
                    {
                        // The dialog's window handle is gone; there is nothing left to update.
                    }
                });
            bw.Start();
        }
        #endregion

        #region General Methods
            
        /// <summary>
        /// The check-and-set of updating happens under one lock, so only one pass runs at a time
        /// and nested calls from event handlers return without doing work.
        /// </summary>
        private void UpdateUI()
        {
            lock (this)
            {
                if (updating)
                    return;
                updating = true;
            }

            // Control group enablement

            //_ScvpParametersGroupBox handled by ToggleSensitivity

            if (_ScvpServerUrlTextBox.Text.ToLower().StartsWith("https"))
            {
                _TlsCertParametersGroupBox.Enabled = true;
                _ValidateServerTlsCertCheckBox.Enabled = true;
                _UseClientTlsCertCheckBox.Enabled = true;
            }
            else
            {
                _TlsCertParametersGroupBox.Enabled = false;
                _ValidateServerTlsCertCheckBox.Enabled = false;
                _UseClientTlsCertCheckBox.Enabled = false;
            }

            //_SigningCertParametersGroupBox handled by ToggleSensitivity

            // Control individual enablement

            _SigningCertBrowseButton.Enabled = _SignScvpRequestCheckBox.Checked;
            // The signing-certificate inputs depend only on the sign-request checkbox; the
            // response-validation checkbox stays enabled either way.
            _SigningCertTextBox.Enabled = _SignScvpRequestCheckBox.Checked;
            _SigningCertPasswordTextBox.Enabled = _SignScvpRequestCheckBox.Checked;
            _GenerateKeyButton.Enabled = _SignScvpRequestCheckBox.Checked;

            // These need the checkbox to be both checked and enabled, so switching to an http URL
            // disables them even while the box stays checked. This relies on the checkbox's
            // Enabled having been set just above.
            _ClientTlsCertBrowseButton.Enabled = _UseClientTlsCertCheckBox.Checked && _UseClientTlsCertCheckBox.Enabled;
            _ClientTlsCertLabel.Enabled = _UseClientTlsCertCheckBox.Checked && _UseClientTlsCertCheckBox.Enabled;
            _ClientTlsCertTextBox.Enabled = _UseClientTlsCertCheckBox.Checked && _UseClientTlsCertCheckBox.Enabled;
            _ClientTlsCertPasswordLabel.Enabled = _UseClientTlsCertCheckBox.Checked && _UseClientTlsCertCheckBox.Enabled;
            _ClientTlsCertPasswordTextBox.Enabled = _UseClientTlsCertCheckBox.Checked && _UseClientTlsCertCheckBox.Enabled;
            _GenerateTlsKeyButton.Enabled = _UseClientTlsCertCheckBox.Checked && _UseClientTlsCertCheckBox.Enabled;

            // Control OK button enablement

            try
            {
                new Uri(_ScvpServerUrlTextBox.Text);
                _OKButton.Enabled = true;
            }
            catch
            {
                _OKButton.Enabled = false;
            }

            lock (this)
            {
                // Clearing the flag lets later events run a full pass again.
                updating = false;
            }
        }
        #endregion

        private void _GenerateSslKeyButton_Click( object sender, EventArgs e )
        {
            var s = new GenerateKeyForm();
            s.ShowDialog();
            if( !String.IsNullOrEmpty( s.KeyFile ) )
            {
                // This mirrors the signing-key handler but fills the client TLS certificate path
                // and password instead.
                _ClientTlsCertTextBox.Text = s.KeyFile;
                _ClientTlsCertPasswordTextBox.Text = s.KeyPassword;
            }
            s.Dispose();
        }
        #endregion

    }
}
