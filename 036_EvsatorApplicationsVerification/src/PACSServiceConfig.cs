using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
    /// <summary>
    /// User interface for configuration of PACS Service IP and SSL options
    /// </summary>
    public partial class PACSServiceConfig : UserControl
    {
        private IApplicationFramework _framework;
        private bool _enableInteractions = true;
        private bool _enableIpConfig = true;
        private bool pacsServiceSslOptionsGroupBoxDisplayed = true;
        private int _ipConfigHeightDelta;

        /// <summary>
        /// Initializes a new instance of the <see cref="PACSServiceConfig"/> class.
        /// </summary>
        public PACSServiceConfig()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Initializes the user interface with applications's framework.
        /// </summary>
        /// <param name="framework">The framework.</param>
        public void Initialize(IApplicationFramework framework)
        {
            _framework = framework;

            // Initialize button test connection
            OnServerDataChanged(null, EventArgs.Empty);

            // Set SSL options enabled state
            checkBoxSsl_CheckedChanged(null, EventArgs.Empty);
        }

        #region Properties
        
        /// <summary>
        /// Gets or sets a value indicating whether [enable interactions].
        /// </summary>
        /// <value>
        /// <c>true</c> if [enable interactions]; otherwise, <c>false</c>.
        /// </value>
        public bool EnableInteractions
        {
            // Setting this property shows or hides only the connection test button.
            get { return _enableInteractions; }
            set
            {
                _enableInteractions = value;
                buttonTestConnection.Visible = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [enable IP configuration].
        /// </summary>
        /// <value>
        /// <c>true</c> if [enable IP configuration]; otherwise, <c>false</c>.
        /// </value>
        public bool EnableIpConfig
        {
            get { return _enableIpConfig; }
            set
            {
                // Without this guard, setting the same value twice would shift the controls and
                // resize the control twice.
                if (_enableIpConfig == value) return;

                // This is the distance between the address row and the port row. With the designer
                // positions (port at 29, address at 5) it is 24, the height the address row takes
                // up.
                int heightDelta = value
                    ? _ipConfigHeightDelta
                    : (_ipConfigHeightDelta = textBoxServerPort.Location.Y - textBoxServerIp.Location.Y);

                // The parent is suspended before this control, and resumed after it below. This
                // keeps either one from laying out a half-moved state.
                if (Parent != null)
                {
                    Parent.SuspendLayout();
                }

                SuspendLayout();

                if (value)
                {
                    // add
                    MinimumSize = new Size(
                        MinimumSize.Width,
                        MinimumSize.Height + heightDelta);
                    // MinimumSize is changed before Size, so the new Size is not clamped by the
                    // old minimum.
                    Size = new Size(
                        Size.Width,
                        Size.Height + heightDelta);

                    // Re-align
                    pacsServiceTlsOptionsGroupBox.Location = new Point(
                        pacsServiceTlsOptionsGroupBox.Location.X,
                        pacsServiceTlsOptionsGroupBox.Location.Y + heightDelta);
                    pacsServiceParametersGroupBox.MinimumSize = new Size(
                        pacsServiceParametersGroupBox.MinimumSize.Width,
                        pacsServiceParametersGroupBox.MinimumSize.Height + heightDelta);
                    pacsServiceParametersGroupBox.Size = new Size(
                        pacsServiceParametersGroupBox.Size.Width,
                        pacsServiceParametersGroupBox.Size.Height + heightDelta);
                    labelServerPortNumber.Location = new Point(
                        labelServerPortNumber.Location.X,
                        labelServerPortNumber.Location.Y + heightDelta);
                    textBoxServerPort.Location = new Point(
                        textBoxServerPort.Location.X,
                        textBoxServerPort.Location.Y + heightDelta);
                }
                else
                {
                    // remove
                    MinimumSize = new Size(
                        MinimumSize.Width,
                        MinimumSize.Height - heightDelta);
                    // MinimumSize is lowered first, so the smaller Size is not held up by the old
                    // minimum.
                    Size = new Size(
                        Size.Width,
                        Size.Height - heightDelta);

                    // Re-align
                    pacsServiceTlsOptionsGroupBox.Location = new Point(
                        pacsServiceTlsOptionsGroupBox.Location.X,
                        pacsServiceTlsOptionsGroupBox.Location.Y - heightDelta);
                    pacsServiceParametersGroupBox.MinimumSize = new Size(
                        pacsServiceParametersGroupBox.MinimumSize.Width,
                        pacsServiceParametersGroupBox.MinimumSize.Height - heightDelta);
                    pacsServiceParametersGroupBox.Size = new Size(
                        pacsServiceParametersGroupBox.Size.Width,
                        pacsServiceParametersGroupBox.Size.Height - heightDelta);
                    labelServerPortNumber.Location = new Point(
                        labelServerPortNumber.Location.X,
                        labelServerPortNumber.Location.Y - heightDelta);
                    textBoxServerPort.Location = new Point(
                        textBoxServerPort.Location.X,
                        textBoxServerPort.Location.Y - heightDelta);
                }

                // Show/Hide
                textBoxServerIp.Visible = value;
                // EnableInteractions also sets this button's visibility, so whichever of the two
                // properties is set last decides it.
                buttonTestConnection.Visible = value;
                labelServerAddress.Visible = value;

                ResumeLayout();

                if (Parent != null)
                {
                    Parent.ResumeLayout();
                }

                // The flag is stored only after every move is done, so the guard above reflects
                // what is on screen.
                _enableIpConfig = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [enable SSL config].
        /// </summary>
        /// <value>
        /// <c>true</c> if [enable SSL config]; otherwise, <c>false</c>.
        /// </value>
        [DefaultValue(true)]
        public bool EnableSslConfig
        {
            get { return pacsServiceTlsOptionsGroupBox.Visible; }
            set
            {
                // Size changes are applied only when the value differs from the last applied
                // state. That state is kept in this field rather than read from Visible, and it
                // starts true to match the group box as laid out in the designer.
                if (pacsServiceSslOptionsGroupBoxDisplayed == value) return;

                // This is the height given back or taken when the TLS group is shown or hidden.
                // For example, a height of 112 with a top margin of 3 and a top padding of 3 gives
                // 118.
                int height = pacsServiceTlsOptionsGroupBox.Height + 
                    pacsServiceTlsOptionsGroupBox.Margin.Top + 
                    pacsServiceTlsOptionsGroupBox.Padding.Top;
                if (value)
                {
                    // add
                    MinimumSize = new Size(
                        MinimumSize.Width,
                        MinimumSize.Height + height);
                    Size = new Size(
                        Size.Width,
                        Size.Height + height);
                }
                else
                {
                    // remove
                    MinimumSize = new Size(
                        MinimumSize.Width,
                        MinimumSize.Height - height);
                    Size = new Size(
                        Size.Width,
                        Size.Height - height);
                }
                pacsServiceTlsOptionsGroupBox.Visible = value;
                pacsServiceSslOptionsGroupBoxDisplayed = value;
            }
        }

        /// <summary>
        /// Gets or sets the server URL.
        /// </summary>
        /// <value>
        /// The server URL.
        /// </value>
        [Browsable(false)]
        public string ServerUrl
        {
            // The address is returned trimmed, but the connection test passes the raw text.
            get { return textBoxServerIp.Text.Trim(); }
            set
            {
                textBoxServerIp.Text = value ?? string.Empty;
            }
        }

        /// <summary>
        /// Gets or sets the server port.
        /// </summary>
        /// <value>
        /// The server port.
        /// </value>
        [Browsable(false)]
        public int ServerPort
        {
            get
            {
                // Text that does not parse gives 0. MaxLength of 5 caps input at 99999, and no
                // port range is checked here.
                int.TryParse(textBoxServerPort.Text, out var port);
                return port;
            }
            set
            {
                textBoxServerPort.Text = value.ToString();
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="PACSServiceConfig"/> uses SSL.
        /// </summary>
        /// <value>
        ///   <c>true</c> if uses SSL; otherwise, <c>false</c>.
        /// </value>
        [Browsable(false)]
        public bool UseSsl
        {
            get { return checkBoxTls.Checked; }
            set
            {
                checkBoxTls.Checked = value;
                // Assigning the value Checked already has raises no CheckedChanged, so the enabled
                // states are refreshed directly. The handler ignores its arguments, so nulls are
                // fine.
                checkBoxSsl_CheckedChanged(null, null);
            }
        }

        /// <summary>
        /// Gets or sets the SSL certificate.
        /// </summary>
        /// <value>
        /// The SSL certificate.
        /// </value>
        [Browsable(false)]
        public string SslCertificate
        {
            get { return textBoxTlsKey.Text; }
            set { textBoxTlsKey.Text = value; }
        }

        /// <summary>
        /// Gets or sets the SSL password.
        /// </summary>
        /// <value>
        /// The SSL password.
        /// </value>
        [Browsable(false)]
        public string SslPassword
        {
            get { return textBoxKeyPassword.Text; }
            set { textBoxKeyPassword.Text = value; }
        }
        #endregion

        #region Events

        /// <summary>
        /// Called when [server data changed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void OnServerDataChanged(object sender, EventArgs e)
        {
            // int.TryParse accepts surrounding whitespace, so " 104" counts as a valid port. The
            // Trim checks reject text that is only blank.
            bool serverPortOk = int.TryParse(textBoxServerPort.Text, out _);
            buttonTestConnection.Enabled =
                textBoxServerIp.Text.Trim().Length > 0 && 
                textBoxServerPort.Text.Trim().Length > 0 && 
                serverPortOk;
        }

        /// <summary>
        /// Handles the Click event of the buttonTestConnection control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void buttonTestConnection_Click(object sender, EventArgs e)
        {
            // The cursor is saved so the finally block restores it even when the connection check
            // throws.
            var cursor = Cursor;
            try
            {
                Cursor = Cursors.WaitCursor;
                _framework.KeyManager.CheckServerConnection(textBoxServerIp.Text, textBoxServerPort.Text);
            }
            finally
            {
                Cursor = cursor;
            }
        }

        /// <summary>
        /// Handles the CheckedChanged event of the checkBoxSsl control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void checkBoxSsl_CheckedChanged(object sender, EventArgs e)
        {
            // Clearing the check box only disables these fields; the path and password text are
            // kept.
            textBoxTlsKey.Enabled = checkBoxTls.Checked;
            textBoxKeyPassword.Enabled = checkBoxTls.Checked;
            buttonBrowse.Enabled = checkBoxTls.Checked;
            buttonGenerate.Enabled = checkBoxTls.Checked;
        }

        /// <summary>
        /// Handles the Click event of the buttonBrowse control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            var dialog = new OpenFileDialog
            {
                Filter = "Key pair bundle (*.pfx,*.p12)|*.pfx;*.p12|Certificate|*.cer;*.crt"
            };
            // If the current path exists, the dialog starts on that file. Otherwise it opens in
            // the application's certs folder, which is created first so the dialog can open there.
            if (File.Exists(textBoxTlsKey.Text))
            {
                dialog.FileName = textBoxTlsKey.Text;
            }
            else
            {
                // This path is used only when the text box does not name an existing file.
                dialog.InitialDirectory = Path.Combine(AppFramework.ApplicationDirectory, "certs");
                if (!Directory.Exists(dialog.InitialDirectory))
                {
                    Directory.CreateDirectory(dialog.InitialDirectory);
                }
            }
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                // This means a certificate file was selected instead of a .p12 bundle
                if (dialog.FilterIndex == 2 && !File.Exists(Path.ChangeExtension(dialog.FileName, "key")))
                {
                    WindowUtils.ShowInfoMessage(
                        "Missing key",
                        "When choosing a certificate, the corresponding private key must exist in the same directory and " +
                        "have the same base file name with a .key file extension.");
                    return;
                }
                textBoxTlsKey.Text = dialog.FileName;
            }
        }

        /// <summary>
        /// Handles the Click event of the buttonGenerate control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void buttonGenerate_Click(object sender, EventArgs e)
        {
            // The form is shown modally, so its results are read only after it closes.
            var form = new GenerateKeyForm();
            form.ShowDialog();

            // An empty KeyFile means no key was produced, so the current path and password are
            // kept.
            if (!string.IsNullOrEmpty(form.KeyFile))
            {
                textBoxTlsKey.Text = form.KeyFile;
                textBoxKeyPassword.Text = form.KeyPassword;
            }
            form.Dispose();
        }
        #endregion
    }
}
