/*
 * Creates an RSA key pair from what the user enters and saves it in one of two forms: a
 * password-protected PKCS#12 file holding a self-signed certificate (plus a DER .cer copy), or a
 * PEM certificate signing request with an AES-encrypted PEM private key beside it. Load picks the
 * defaults and runs the validation handler. Each edit re-checks the inputs, turns failing labels
 * red and enables OK only when all checks pass. OK asks for a path under a "certs" folder in the
 * application directory, builds the subject name from the non-empty fields, writes the files and,
 * on success, ends the modal dialog with DialogResult.OK so the caller can read KeyFile and
 * KeyPassword.
 */
namespace Evsator.Applications.Verification
{
    #region Imports

    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using Org.BouncyCastle.Asn1;
    using Org.BouncyCastle.Asn1.X509;
    using Org.BouncyCastle.Crypto;
    using Org.BouncyCastle.Crypto.Operators;
    using Org.BouncyCastle.Math;
    using Org.BouncyCastle.OpenSsl;
    using Org.BouncyCastle.Pkcs;
    using Org.BouncyCastle.Security;
    using Org.BouncyCastle.X509;
    using Evsator.Application.Framework;

    #endregion

    public class GenerateKeyForm : Form
    {
        #region Private Components

        private IContainer components;
        private Button okButton;
        private Button cancelButton;

        private HelpProvider helpProvider;

        private TextBox friendlyNameTextBox;
        private Label friendlyNameLabel;
        private Label keyLengthLabel;
        private ComboBox keyLengthComboBox;
        private ComboBox typeComboBox;
        private Label typeLabel;
        private TextBox lifetimeTextBox;
        private Label lifetimeLabel;
        private TextBox countryTextBox;
        private Label countryLabel;
        private TextBox cityTextBox;
        private Label cityLabel;
        private TextBox stateTextBox;
        private Label stateLabel;
        private TextBox organizationTextBox;
        private Label organizationLabel;
        private TextBox emailTextBox;
        private Label emailLabel;
        private TextBox commonNameTextBox;
        private Label commonNameLabel;
        private TextBox confirmPasswordTextBox;
        private Label confirmPasswordLabel;
        private TextBox passwordTextBox;
        private Label passwordLabel;
        private TableLayoutPanel formTableLayoutPanel;
        private GroupBox keyParametersGroupBox;
        private TableLayoutPanel keyParametersTableLayoutPanel;
        private Label keyLengthBitsLabel;
        private Label lifetimeDaysLabel;

        #endregion

        /// <summary>
        /// Gets the generated key file.
        /// </summary>
        public string KeyFile { get; private set; }
        /// <summary>
        /// Reads the password box each time it is accessed, so it returns whatever the box holds at
        /// that moment, not a value captured during generation.
        /// </summary>
        public string KeyPassword { get { return passwordTextBox.Text; } }

        public GenerateKeyForm()
        {
            InitializeComponent();
            // KeyFile is set only in the self-signed branch of okButton_Click, so after a
            // certificate request it stays empty even on success.
            KeyFile = string.Empty;
        }

        /// <summary>
        /// Index 0 is "Self-signed certificate" and index 1 is "Certificate request", matching the
        /// order of the items added in InitializeComponent.
        /// </summary>
        private bool IsSelfSigned { get { return typeComboBox.SelectedIndex == 0; } }

        #region Event Handlers

        private void typeComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Lifetime is used only for self-signed certificates, and its validity rule depends on
            // the type, so validation is re-run after every type change.
            lifetimeTextBox.Enabled = IsSelfSigned;
            textBox_TextChanged(null, null);
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            SaveFileDialog fileDialog = new SaveFileDialog()
            {
                Filter = IsSelfSigned ? "*.pfx|*.pfx" : "*.csr|*.csr",
                InitialDirectory = Path.Combine(AppFramework.ApplicationDirectory, "certs")
            };

            // Creating the folder first makes sure the dialog can open in it.
            if (!Directory.Exists(fileDialog.InitialDirectory))
                Directory.CreateDirectory(fileDialog.InitialDirectory);

            // The default file name is the common name plus the extension for the chosen type, for
            // example "host" gives certs\host.pfx.
            fileDialog.FileName = Path.Combine(fileDialog.InitialDirectory, commonNameTextBox.Text + (IsSelfSigned ? ".pfx" : ".csr"));

            if (fileDialog.ShowDialog() != DialogResult.OK)
                return;

            // Cleared before any work so that a failure partway through leaves KeyFile empty
            // rather than stale.
            KeyFile = string.Empty;

            try
            {
                // key generation parameters
                var random = new SecureRandom();
                // SelectedItem is one of the strings "512" to "4096", and Convert.ToInt32 parses
                // it into the key size in bits.
                int keySize = Convert.ToInt32(keyLengthComboBox.SelectedItem);

                // key generator
                var keyGenerator = GeneratorUtilities.GetKeyPairGenerator("RSA");
                keyGenerator.Init(new KeyGenerationParameters(random, keySize));

                // generate key
                var keyPair = keyGenerator.GenerateKeyPair();

                // create new certificate subject name
                var attributes = new System.Collections.Hashtable();
                // The hashtable holds each value and the list fixes the RDN order, C, ST, L, O,
                // CN, E. Empty fields are left out, so country "US" and common name "host" alone
                // give C=US, CN=host.
                var order = new System.Collections.ArrayList();

                if (!string.IsNullOrEmpty(countryTextBox.Text))
                {
                    attributes[X509Name.C] = countryTextBox.Text;
                    order.Add(X509Name.C);
                }

                if (!string.IsNullOrEmpty(stateTextBox.Text))
                {
                    attributes[X509Name.ST] = stateTextBox.Text;
                    order.Add(X509Name.ST);
                }

                if (!string.IsNullOrEmpty(cityTextBox.Text))
                {
                    attributes[X509Name.L] = cityTextBox.Text;
                    order.Add(X509Name.L);
                }

                if (!string.IsNullOrEmpty(organizationTextBox.Text))
                {
                    attributes[X509Name.O] = organizationTextBox.Text;
                    order.Add(X509Name.O);
                }

                if (!string.IsNullOrEmpty(commonNameTextBox.Text))
                {
                    attributes[X509Name.CN] = commonNameTextBox.Text;
                    order.Add(X509Name.CN);
                }

                if (!string.IsNullOrEmpty(emailTextBox.Text))
                {
                    attributes[X509Name.EmailAddress] = emailTextBox.Text;
                    order.Add(X509Name.EmailAddress);
                }

                var subjectName = new X509Name(order, attributes);
                var password = passwordTextBox.Text.ToCharArray();

                if (IsSelfSigned)
                {
                    // create new X509v3 self-signed certificate
                    var certificateGenerator = new X509V3CertificateGenerator();
                    // Validation allows only a positive integer of at most seven characters, and
                    // MaxLength limits the box to 5, so the lifetime is 1 to 99999 days.
                    int lifetime = Convert.ToInt32(lifetimeTextBox.Text);

                    // A random non-negative integer of up to 128 bits, drawn from the same
                    // SecureRandom as the key.
                    var serialNumber = new BigInteger(128, random);
                    certificateGenerator.SetSerialNumber(serialNumber);
                    // Issuer and subject are the same name and the certificate is signed with its
                    // own private key below, which is what makes it self-signed.
                    certificateGenerator.SetIssuerDN(subjectName);
                    certificateGenerator.SetNotBefore(DateTime.Now);
                    certificateGenerator.SetNotAfter(DateTime.Now.AddDays(lifetime));
                    certificateGenerator.SetSubjectDN(subjectName);
                    certificateGenerator.SetPublicKey(keyPair.Public);

                    var signatureFactory = new Asn1SignatureFactory("SHA256WITHRSA", keyPair.Private);
                    var certificate = certificateGenerator.Generate(signatureFactory);

                    var certificateEntry = new X509CertificateEntry(certificate);

                    // create store with certificate and key
                    var store = new Pkcs12Store();
                    // The friendly name becomes the store alias, and the key is stored with a
                    // chain of just this one certificate.
                    store.SetKeyEntry(friendlyNameTextBox.Text, new AsymmetricKeyEntry(keyPair.Private), new[] { certificateEntry });

                    // save
                    using (var stream = File.Create(fileDialog.FileName))
                        store.Save(stream, password, random);

                    // Set once the .pfx is written but before the .cer. If the .cer write throws,
                    // KeyFile keeps this path while the dialog stays open with an error.
                    KeyFile = fileDialog.FileName;

                    // also save public key
                    File.WriteAllBytes(Path.ChangeExtension(fileDialog.FileName, "cer"), certificate.GetEncoded());
                }
                else
                {
                    // ca-signed, save signing request
                    var signatureFactory = new Asn1SignatureFactory("SHA256WITHRSA", keyPair.Private);
                    // No extra request attributes are passed. The request is signed with the new
                    // private key.
                    var certificateRequest = new Pkcs10CertificationRequest(signatureFactory, subjectName, keyPair.Public, null, keyPair.Private);

                    using (var stream = new StreamWriter(fileDialog.FileName))
                    {
                        // save CSR
                        var writer = new PemWriter(stream);
                        writer.WriteObject(certificateRequest);
                    }

                    // also save private key
                    using (var stream = new StreamWriter(Path.ChangeExtension(fileDialog.FileName, "key")))
                    {
                        var writer = new PemWriter(stream);
                        // The private key is encrypted with AES-256-CBC under the same password as
                        // the form, so both output types are protected by one password.
                        writer.WriteObject(keyPair.Private, "AES-256-CBC", password, random);
                    }
                }

                // Reached only if nothing above threw. Setting DialogResult on the modal form
                // closes it.
                DialogResult = DialogResult.OK;
            }
            catch (Exception ex)
            {
                // On any failure the dialog stays open so the user can change inputs and retry.
                MessageBox.Show("Failed to generate key: " + ex.Message, "Key Generation Error");
            }
        }

        private void textBox_TextChanged(object sender, EventArgs e)
        {
            // The text box's fore color serves as the reference "valid" color, and every label is
            // compared against it to decide whether OK is enabled.
            var normalColor = friendlyNameTextBox.ForeColor;
            bool validLifetime = false;

            // sanity check for lifetime entry
            if (lifetimeTextBox.TextLength > 0 && lifetimeTextBox.TextLength < 8)
            {
                int lifetime;
                validLifetime = int.TryParse(lifetimeTextBox.Text, out lifetime) && lifetime > 0;
            }

            if (IsSelfSigned && !validLifetime)
                lifetimeLabel.ForeColor = Color.Red;

            friendlyNameLabel.ForeColor = !string.IsNullOrEmpty(friendlyNameTextBox.Text) ? normalColor : Color.Red;
            // For a certificate request the lifetime is ignored, so its label is always shown as
            // valid. For self-signed it must parse as a positive number.
            lifetimeLabel.ForeColor = IsSelfSigned && validLifetime || !IsSelfSigned ? normalColor : Color.Red;
            commonNameLabel.ForeColor = !string.IsNullOrEmpty(commonNameTextBox.Text) ? normalColor : Color.Red;
            // Only equality is checked, so two empty password boxes count as valid.
            passwordLabel.ForeColor = passwordTextBox.Text == confirmPasswordTextBox.Text ? normalColor : Color.Red;
            confirmPasswordLabel.ForeColor = passwordLabel.ForeColor;
            // The enabled state is derived from the label colors set just above, so any new check
            // must also colour a label that is included here.
            okButton.Enabled = friendlyNameLabel.ForeColor == normalColor && lifetimeLabel.ForeColor == normalColor && commonNameLabel.ForeColor == normalColor && passwordLabel.ForeColor == normalColor;
        }

        private void GenerateKeyForm_Load(object sender, EventArgs e)
        {
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
            // Index 1 selects "1024" bits. Setting the type to index 0 raises
            // SelectedIndexChanged, which enables the lifetime box.
            keyLengthComboBox.SelectedIndex = 1;
            typeComboBox.SelectedIndex = 0;
            textBox_TextChanged(null, null);
        }

        #endregion

        #region Designer Code

        /// <summary>
        /// Disposes the designer container, if one exists, before the base form cleans up its
        /// controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays out the field rows 0 to 11 of a three-column table inside the group box, with a
        /// last row that takes the spare height. OK and Cancel sit in the outer table. Cancel
        /// closes the dialog through its DialogResult, and the control box is hidden so those two
        /// buttons are the way out.
        /// </summary>
        private void InitializeComponent()
        {
            this.confirmPasswordTextBox = new System.Windows.Forms.TextBox();
            this.confirmPasswordLabel = new System.Windows.Forms.Label();
            this.passwordTextBox = new System.Windows.Forms.TextBox();
            this.passwordLabel = new System.Windows.Forms.Label();
            this.emailTextBox = new System.Windows.Forms.TextBox();
            this.emailLabel = new System.Windows.Forms.Label();
            this.commonNameTextBox = new System.Windows.Forms.TextBox();
            this.commonNameLabel = new System.Windows.Forms.Label();
            this.organizationTextBox = new System.Windows.Forms.TextBox();
            this.organizationLabel = new System.Windows.Forms.Label();
            this.cityTextBox = new System.Windows.Forms.TextBox();
            this.cityLabel = new System.Windows.Forms.Label();
            this.stateTextBox = new System.Windows.Forms.TextBox();
            this.stateLabel = new System.Windows.Forms.Label();
            this.countryTextBox = new System.Windows.Forms.TextBox();
            this.countryLabel = new System.Windows.Forms.Label();
            this.lifetimeTextBox = new System.Windows.Forms.TextBox();
            this.lifetimeLabel = new System.Windows.Forms.Label();
            this.typeComboBox = new System.Windows.Forms.ComboBox();
            this.typeLabel = new System.Windows.Forms.Label();
            this.keyLengthComboBox = new System.Windows.Forms.ComboBox();
            this.keyLengthLabel = new System.Windows.Forms.Label();
            this.friendlyNameTextBox = new System.Windows.Forms.TextBox();
            this.friendlyNameLabel = new System.Windows.Forms.Label();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.formTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.keyParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.keyParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.keyLengthBitsLabel = new System.Windows.Forms.Label();
            this.lifetimeDaysLabel = new System.Windows.Forms.Label();
            this.formTableLayoutPanel.SuspendLayout();
            this.keyParametersGroupBox.SuspendLayout();
            this.keyParametersTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // confirmPasswordTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.confirmPasswordTextBox, 2);
            this.confirmPasswordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.confirmPasswordTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.confirmPasswordTextBox.Location = new System.Drawing.Point(123, 300);
            this.confirmPasswordTextBox.Name = "confirmPasswordTextBox";
            this.confirmPasswordTextBox.PasswordChar = '*';
            this.confirmPasswordTextBox.Size = new System.Drawing.Size(272, 20);
            this.confirmPasswordTextBox.TabIndex = 45;
            this.confirmPasswordTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // confirmPasswordLabel
            // 
            this.confirmPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.confirmPasswordLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.confirmPasswordLabel.Location = new System.Drawing.Point(3, 297);
            this.confirmPasswordLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.confirmPasswordLabel.Name = "confirmPasswordLabel";
            this.confirmPasswordLabel.Size = new System.Drawing.Size(114, 27);
            this.confirmPasswordLabel.TabIndex = 46;
            this.confirmPasswordLabel.Text = "Confirm password";
            this.confirmPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // passwordTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.passwordTextBox, 2);
            this.passwordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.passwordTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.passwordTextBox.Location = new System.Drawing.Point(123, 273);
            this.passwordTextBox.Name = "passwordTextBox";
            this.passwordTextBox.PasswordChar = '*';
            this.passwordTextBox.Size = new System.Drawing.Size(272, 20);
            this.passwordTextBox.TabIndex = 42;
            this.passwordTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // passwordLabel
            // 
            this.passwordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.passwordLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.passwordLabel.Location = new System.Drawing.Point(3, 270);
            this.passwordLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.passwordLabel.Name = "passwordLabel";
            this.passwordLabel.Size = new System.Drawing.Size(114, 27);
            this.passwordLabel.TabIndex = 47;
            this.passwordLabel.Text = "Password";
            this.passwordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // emailTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.emailTextBox, 2);
            this.emailTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.emailTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.emailTextBox.Location = new System.Drawing.Point(123, 246);
            this.emailTextBox.Name = "emailTextBox";
            this.emailTextBox.Size = new System.Drawing.Size(272, 20);
            this.emailTextBox.TabIndex = 39;
            // 
            // emailLabel
            // 
            this.emailLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.emailLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.emailLabel.Location = new System.Drawing.Point(3, 243);
            this.emailLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.emailLabel.Name = "emailLabel";
            this.emailLabel.Size = new System.Drawing.Size(114, 27);
            this.emailLabel.TabIndex = 48;
            this.emailLabel.Text = "Email";
            this.emailLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // commonNameTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.commonNameTextBox, 2);
            this.commonNameTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.commonNameTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.commonNameTextBox.Location = new System.Drawing.Point(123, 219);
            this.commonNameTextBox.Name = "commonNameTextBox";
            this.commonNameTextBox.Size = new System.Drawing.Size(272, 20);
            this.commonNameTextBox.TabIndex = 36;
            this.commonNameTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // commonNameLabel
            // 
            this.commonNameLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.commonNameLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.commonNameLabel.Location = new System.Drawing.Point(3, 216);
            this.commonNameLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.commonNameLabel.Name = "commonNameLabel";
            this.commonNameLabel.Size = new System.Drawing.Size(114, 27);
            this.commonNameLabel.TabIndex = 49;
            this.commonNameLabel.Text = "Common name";
            this.commonNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // organizationTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.organizationTextBox, 2);
            this.organizationTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.organizationTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.organizationTextBox.Location = new System.Drawing.Point(123, 192);
            this.organizationTextBox.Name = "organizationTextBox";
            this.organizationTextBox.Size = new System.Drawing.Size(272, 20);
            this.organizationTextBox.TabIndex = 33;
            // 
            // organizationLabel
            // 
            this.organizationLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.organizationLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.organizationLabel.Location = new System.Drawing.Point(3, 189);
            this.organizationLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.organizationLabel.Name = "organizationLabel";
            this.organizationLabel.Size = new System.Drawing.Size(114, 27);
            this.organizationLabel.TabIndex = 50;
            this.organizationLabel.Text = "Organization";
            this.organizationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // cityTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.cityTextBox, 2);
            this.cityTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cityTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.cityTextBox.Location = new System.Drawing.Point(123, 165);
            this.cityTextBox.Name = "cityTextBox";
            this.cityTextBox.Size = new System.Drawing.Size(272, 20);
            this.cityTextBox.TabIndex = 24;
            // 
            // cityLabel
            // 
            this.cityLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cityLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.cityLabel.Location = new System.Drawing.Point(3, 162);
            this.cityLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.cityLabel.Name = "cityLabel";
            this.cityLabel.Size = new System.Drawing.Size(114, 27);
            this.cityLabel.TabIndex = 51;
            this.cityLabel.Text = "City";
            this.cityLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // stateTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.stateTextBox, 2);
            this.stateTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.stateTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.stateTextBox.Location = new System.Drawing.Point(123, 138);
            this.stateTextBox.Name = "stateTextBox";
            this.stateTextBox.Size = new System.Drawing.Size(272, 20);
            this.stateTextBox.TabIndex = 21;
            // 
            // stateLabel
            // 
            this.stateLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.stateLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.stateLabel.Location = new System.Drawing.Point(3, 135);
            this.stateLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.stateLabel.Name = "stateLabel";
            this.stateLabel.Size = new System.Drawing.Size(114, 27);
            this.stateLabel.TabIndex = 52;
            this.stateLabel.Text = "State";
            this.stateLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // countryTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.countryTextBox, 2);
            this.countryTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.countryTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.countryTextBox.Location = new System.Drawing.Point(123, 111);
            this.countryTextBox.Name = "countryTextBox";
            this.countryTextBox.Size = new System.Drawing.Size(272, 20);
            this.countryTextBox.TabIndex = 14;
            // 
            // countryLabel
            // 
            this.countryLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.countryLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.countryLabel.Location = new System.Drawing.Point(3, 108);
            this.countryLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.countryLabel.Name = "countryLabel";
            this.countryLabel.Size = new System.Drawing.Size(114, 27);
            this.countryLabel.TabIndex = 53;
            this.countryLabel.Text = "Country";
            this.countryLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lifetimeTextBox
            // 
            this.lifetimeTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lifetimeTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.lifetimeTextBox.Location = new System.Drawing.Point(123, 84);
            this.lifetimeTextBox.MaxLength = 5;
            this.lifetimeTextBox.Name = "lifetimeTextBox";
            this.lifetimeTextBox.Size = new System.Drawing.Size(50, 20);
            this.lifetimeTextBox.TabIndex = 11;
            this.lifetimeTextBox.Text = "3650";
            this.lifetimeTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // lifetimeLabel
            // 
            this.lifetimeLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lifetimeLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.lifetimeLabel.Location = new System.Drawing.Point(3, 81);
            this.lifetimeLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.lifetimeLabel.Name = "lifetimeLabel";
            this.lifetimeLabel.Size = new System.Drawing.Size(114, 27);
            this.lifetimeLabel.TabIndex = 54;
            this.lifetimeLabel.Text = "Lifetime";
            this.lifetimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // typeComboBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.typeComboBox, 2);
            this.typeComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.typeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.typeComboBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.typeComboBox.Items.AddRange(new object[] {
            "Self-signed certificate",
            "Certificate request"});
            this.typeComboBox.Location = new System.Drawing.Point(123, 57);
            this.typeComboBox.Name = "typeComboBox";
            this.typeComboBox.Size = new System.Drawing.Size(272, 21);
            this.typeComboBox.TabIndex = 8;
            this.typeComboBox.SelectedIndexChanged += new System.EventHandler(this.typeComboBox_SelectedIndexChanged);
            // 
            // typeLabel
            // 
            this.typeLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.typeLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.typeLabel.Location = new System.Drawing.Point(3, 54);
            this.typeLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.typeLabel.Name = "typeLabel";
            this.typeLabel.Size = new System.Drawing.Size(114, 27);
            this.typeLabel.TabIndex = 55;
            this.typeLabel.Text = "Type";
            this.typeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // keyLengthComboBox
            // 
            this.keyLengthComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.keyLengthComboBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.keyLengthComboBox.Items.AddRange(new object[] {
            "512",
            "1024",
            "2048",
            "4096"});
            this.keyLengthComboBox.Location = new System.Drawing.Point(123, 30);
            this.keyLengthComboBox.Name = "keyLengthComboBox";
            this.keyLengthComboBox.Size = new System.Drawing.Size(50, 21);
            this.keyLengthComboBox.TabIndex = 6;
            // 
            // keyLengthLabel
            // 
            this.keyLengthLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.keyLengthLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.keyLengthLabel.Location = new System.Drawing.Point(3, 27);
            this.keyLengthLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.keyLengthLabel.Name = "keyLengthLabel";
            this.keyLengthLabel.Size = new System.Drawing.Size(114, 27);
            this.keyLengthLabel.TabIndex = 56;
            this.keyLengthLabel.Text = "Key length";
            this.keyLengthLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // friendlyNameTextBox
            // 
            this.keyParametersTableLayoutPanel.SetColumnSpan(this.friendlyNameTextBox, 2);
            this.friendlyNameTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.friendlyNameTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this.friendlyNameTextBox.Location = new System.Drawing.Point(123, 3);
            this.friendlyNameTextBox.Name = "friendlyNameTextBox";
            this.friendlyNameTextBox.Size = new System.Drawing.Size(272, 20);
            this.friendlyNameTextBox.TabIndex = 1;
            this.friendlyNameTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // friendlyNameLabel
            // 
            this.friendlyNameLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.friendlyNameLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this.friendlyNameLabel.Location = new System.Drawing.Point(3, 0);
            this.friendlyNameLabel.MinimumSize = new System.Drawing.Size(0, 27);
            this.friendlyNameLabel.Name = "friendlyNameLabel";
            this.friendlyNameLabel.Size = new System.Drawing.Size(114, 27);
            this.friendlyNameLabel.TabIndex = 57;
            this.friendlyNameLabel.Text = "Friendly name";
            this.friendlyNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // okButton
            // 
            this.okButton.Dock = System.Windows.Forms.DockStyle.Right;
            this.okButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this.okButton.Location = new System.Drawing.Point(129, 365);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(100, 23);
            this.okButton.TabIndex = 1;
            this.okButton.Text = "OK";
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.cancelButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this.cancelButton.Location = new System.Drawing.Point(235, 365);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(100, 23);
            this.cancelButton.TabIndex = 2;
            this.cancelButton.Text = "Cancel";
            // 
            // formTableLayoutPanel
            // 
            this.formTableLayoutPanel.ColumnCount = 2;
            this.formTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.formTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.formTableLayoutPanel.Controls.Add(this.cancelButton, 1, 1);
            this.formTableLayoutPanel.Controls.Add(this.okButton, 0, 1);
            this.formTableLayoutPanel.Controls.Add(this.keyParametersGroupBox, 0, 0);
            this.formTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.formTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.formTableLayoutPanel.Name = "formTableLayoutPanel";
            this.formTableLayoutPanel.RowCount = 2;
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.formTableLayoutPanel.Size = new System.Drawing.Size(464, 391);
            this.formTableLayoutPanel.TabIndex = 4;
            // 
            // keyParametersGroupBox
            // 
            this.formTableLayoutPanel.SetColumnSpan(this.keyParametersGroupBox, 2);
            this.keyParametersGroupBox.Controls.Add(this.keyParametersTableLayoutPanel);
            this.keyParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.keyParametersGroupBox.Location = new System.Drawing.Point(3, 3);
            this.keyParametersGroupBox.Name = "keyParametersGroupBox";
            this.keyParametersGroupBox.Padding = new System.Windows.Forms.Padding(30, 6, 30, 12);
            this.keyParametersGroupBox.Size = new System.Drawing.Size(458, 356);
            this.keyParametersGroupBox.TabIndex = 3;
            this.keyParametersGroupBox.TabStop = false;
            this.keyParametersGroupBox.Text = "Key parameters";
            // 
            // keyParametersTableLayoutPanel
            // 
            this.keyParametersTableLayoutPanel.ColumnCount = 3;
            this.keyParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
            this.keyParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.keyParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.keyParametersTableLayoutPanel.Controls.Add(this.confirmPasswordTextBox, 1, 11);
            this.keyParametersTableLayoutPanel.Controls.Add(this.friendlyNameLabel, 0, 0);
            this.keyParametersTableLayoutPanel.Controls.Add(this.confirmPasswordLabel, 0, 11);
            this.keyParametersTableLayoutPanel.Controls.Add(this.friendlyNameTextBox, 1, 0);
            this.keyParametersTableLayoutPanel.Controls.Add(this.passwordTextBox, 1, 10);
            this.keyParametersTableLayoutPanel.Controls.Add(this.keyLengthLabel, 0, 1);
            this.keyParametersTableLayoutPanel.Controls.Add(this.passwordLabel, 0, 10);
            this.keyParametersTableLayoutPanel.Controls.Add(this.keyLengthComboBox, 1, 1);
            this.keyParametersTableLayoutPanel.Controls.Add(this.emailTextBox, 1, 9);
            this.keyParametersTableLayoutPanel.Controls.Add(this.typeLabel, 0, 2);
            this.keyParametersTableLayoutPanel.Controls.Add(this.emailLabel, 0, 9);
            this.keyParametersTableLayoutPanel.Controls.Add(this.typeComboBox, 1, 2);
            this.keyParametersTableLayoutPanel.Controls.Add(this.commonNameTextBox, 1, 8);
            this.keyParametersTableLayoutPanel.Controls.Add(this.lifetimeLabel, 0, 3);
            this.keyParametersTableLayoutPanel.Controls.Add(this.commonNameLabel, 0, 8);
            this.keyParametersTableLayoutPanel.Controls.Add(this.lifetimeTextBox, 1, 3);
            this.keyParametersTableLayoutPanel.Controls.Add(this.organizationTextBox, 1, 7);
            this.keyParametersTableLayoutPanel.Controls.Add(this.countryLabel, 0, 4);
            this.keyParametersTableLayoutPanel.Controls.Add(this.organizationLabel, 0, 7);
            this.keyParametersTableLayoutPanel.Controls.Add(this.countryTextBox, 1, 4);
            this.keyParametersTableLayoutPanel.Controls.Add(this.cityTextBox, 1, 6);
            this.keyParametersTableLayoutPanel.Controls.Add(this.stateLabel, 0, 5);
            this.keyParametersTableLayoutPanel.Controls.Add(this.cityLabel, 0, 6);
            this.keyParametersTableLayoutPanel.Controls.Add(this.stateTextBox, 1, 5);
            this.keyParametersTableLayoutPanel.Controls.Add(this.keyLengthBitsLabel, 2, 1);
            this.keyParametersTableLayoutPanel.Controls.Add(this.lifetimeDaysLabel, 2, 3);
            this.keyParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.keyParametersTableLayoutPanel.Location = new System.Drawing.Point(30, 19);
            this.keyParametersTableLayoutPanel.Name = "keyParametersTableLayoutPanel";
            this.keyParametersTableLayoutPanel.RowCount = 13;
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.keyParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.keyParametersTableLayoutPanel.Size = new System.Drawing.Size(398, 325);
            this.keyParametersTableLayoutPanel.TabIndex = 0;
            // 
            // keyLengthBitsLabel
            // 
            this.keyLengthBitsLabel.AutoSize = true;
            this.keyLengthBitsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.keyLengthBitsLabel.Location = new System.Drawing.Point(179, 27);
            this.keyLengthBitsLabel.Name = "keyLengthBitsLabel";
            this.keyLengthBitsLabel.Size = new System.Drawing.Size(216, 27);
            this.keyLengthBitsLabel.TabIndex = 58;
            this.keyLengthBitsLabel.Text = "bits";
            this.keyLengthBitsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lifetimeDaysLabel
            // 
            this.lifetimeDaysLabel.AutoSize = true;
            this.lifetimeDaysLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lifetimeDaysLabel.Location = new System.Drawing.Point(179, 81);
            this.lifetimeDaysLabel.Name = "lifetimeDaysLabel";
            this.lifetimeDaysLabel.Size = new System.Drawing.Size(216, 27);
            this.lifetimeDaysLabel.TabIndex = 59;
            this.lifetimeDaysLabel.Text = "days";
            this.lifetimeDaysLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // GenerateKeyForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(464, 391);
            this.ControlBox = false;
            this.Controls.Add(this.formTableLayoutPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, "Generate-Key-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "GenerateKeyForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Generate Key";
            this.Load += new System.EventHandler(this.GenerateKeyForm_Load);
            this.formTableLayoutPanel.ResumeLayout(false);
            this.keyParametersGroupBox.ResumeLayout(false);
            this.keyParametersTableLayoutPanel.ResumeLayout(false);
            this.keyParametersTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion
    }
}
