/*
 * Holds the settings for the reader-services SDK: three API enable flags with their ports, TLS key
 * settings, two extra flags, and a list of SDK clients. The host pushes values in through the
 * public properties and reads them back the same way. The client list view is the only store of
 * clients, and each row keeps its ISdkClient in Tag. The add and modify dialog, CSV import and CSV
 * export all read or write those rows. AssuranceProfiles must be set before clients are loaded,
 * because row text comes from GetProfileName. Framework must be set before Add or Modify is used,
 * since it supplies the PACS mode and the licensed reader count.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Application.Framework.Csv;

namespace Evsator.Applications.Verification.Config_controls
{
    /// <summary>
    /// Every public property is marked non-browsable and hidden from designer serialization, so the
    /// designer never stores these values; they are only set and read at runtime.
    /// </summary>
    public class SDKConfig : UserControl
    {
        /// <summary>
        /// Set only through AssuranceProfiles. AssuranceProfileNames and GetProfileName read it,
        /// and both need it to be non-null, and GetProfileName also needs it to be non-empty.
        /// </summary>
        private IList<IAssuranceProfile> assuranceProfiles;
        /// <summary>
        /// Gives the PACS mode used by UIClientUpdate and the licensed reader count used by
        /// GetAvailableSdkClients.
        /// </summary>
        private IApplicationFramework framework;

        // Exposes the AssuranceProfiles as a string list for GUI list
        private IEnumerable<string> AssuranceProfileNames
        {
            // Builds a new array on every read, in list order. If AssuranceProfiles has not been
            // set, the foreach throws NullReferenceException.
            get
            {
                var names = new List<string>();
                foreach (var profile in assuranceProfiles)
                {
                    names.Add(profile.Name);
                }
                return names.ToArray();
            }
        }

        /// <summary>
        /// Looks up a profile by its ID, not by its position. If no ID matches, it falls back to
        /// ToString() of the first profile, so the list must hold at least one entry.
        /// </summary>
        private string GetProfileName(int profile)
        {
            var ret = assuranceProfiles[0].ToString();

            foreach (var assuranceProfile in assuranceProfiles)
            {
                if (assuranceProfile.ID == profile)
                {
                    ret = assuranceProfile.Name;
                    break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Installed as the list view's sorter in the constructor; listViewClients_ColumnClick
        /// changes its column and order.
        /// </summary>
        private readonly ListViewColumnSorter columnSorter = new ListViewColumnSorter();

        public SDKConfig()
        {
            // Setting the checkbox initial state in the designer raises no TLS handler, so the
            // explicit call below disables the key, password, browse, generate and client-cert
            // controls to match the unchecked TLS box.
            InitializeComponent();

            listViewClients.ListViewItemSorter = columnSorter;
            checkBoxUseSsl_CheckedChanged(null, null);
        }

        [Browsable(false)]
        [DefaultValue(null)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IAssuranceProfile> AssuranceProfiles
        {
            get { return assuranceProfiles; }
            set
            {
                // Replaces the designer's placeholder items in the combo with the supplied names,
                // in list order.
                assuranceProfiles = value;
                comboBoxAssuranceProfile.Items.Clear();

                foreach (var name in AssuranceProfileNames)
                {
                    comboBoxAssuranceProfile.Items.Add(name);
                }

                // Preselects the second entry, so the list must hold at least two profiles, or the
                // ComboBox throws ArgumentOutOfRangeException.
                comboBoxAssuranceProfile.SelectedIndex = 1;
            }
        }

        /// <summary>
        /// Handed to the add/modify dialog as its list of selectable plugins.
        /// </summary>
        private IList<IPACSPluginConfig> pacsPlugins = new List<IPACSPluginConfig>();

        [Browsable(false)]
        [DefaultValue(null)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IPACSPluginConfig> PacsPlugins
        {
            // Returns a copy, so a caller that changes the returned list does not change the
            // plugins offered to the dialog.
            get { return new List<IPACSPluginConfig>(pacsPlugins); }
            set
            {
                // Empties the current list before replacing it, so a null value leaves the control
                // with no plugins rather than keeping the old ones.
                pacsPlugins.Clear();

                if (value != null)
                {
                    pacsPlugins = new List<IPACSPluginConfig>(value);
                }
            }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnableSdk
        {
            get { return checkBoxEnable.Checked; }

            set
            {
                checkBoxEnable.Checked = value;
                // Setting Checked to its current value raises no CheckedChanged, so the handler is
                // called directly to bring the port box, TLS checkbox and client group into line
                // either way.
                checkBoxEnable_CheckedChanged(null, null);
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int Port
        {
            // int.Parse throws FormatException when the box is empty and OverflowException for
            // digit strings beyond int range. RestrictTextBoxToNumbers only strips non-digits, so
            // both cases can still happen.
            get { return int.Parse(textBoxPort.Text); }
            set { textBoxPort.Text = value.ToString(); }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnableBinarySdk
        {
            get { return checkBoxEnableBinary.Checked; }

            set
            {
                checkBoxEnableBinary.Checked = value;
                // Uses the shared handler for the same reason as EnableSdk: dependent controls
                // refresh even when the value does not change.
                checkBoxEnable_CheckedChanged(null, null);
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int BinaryPort
        {
            get { return int.Parse(textBoxBinaryPort.Text); }
            set { textBoxBinaryPort.Text = value.ToString(); }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnableJavelinSdk
        {
            get
            {
                return checkBoxEnableJavelin.Checked;
            }
            set
            {
                checkBoxEnableJavelin.Checked = value;
                checkBoxEnable_CheckedChanged(null, null);
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int JavelinPort
        {
            get { return int.Parse(textBoxJavelinPort.Text); }
            set { textBoxJavelinPort.Text = value.ToString(); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int AssuranceProfile
        {
            // The stored profile is one-based while the combo index is zero-based. For example,
            // index 2 reads as 3, and setting 3 selects index 2. Setting 0 gives index -1, which
            // clears the selection.
            get { return comboBoxAssuranceProfile.SelectedIndex + 1; }
            set { comboBoxAssuranceProfile.SelectedIndex = value - 1; }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool UseSsl
        {
            get { return checkBoxUseTls.Checked; }
            // A change here raises CheckedChanged, which enables or disables the TLS key controls.
            set { checkBoxUseTls.Checked = value; }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ForceBlacklistCheck
        {
            get { return checkBoxForceBlacklistCheck.Checked; }
            set { checkBoxForceBlacklistCheck.Checked = value; }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool SendReaderMessages
        {
            get { return checkBoxSendReaderMessages.Checked; }
            set { checkBoxSendReaderMessages.Checked = value; }
        }

        [Browsable(false)]
        [DefaultValue(null)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<ISdkClient> SdkClients
        {
            get
            {
                IList<ISdkClient> clientList = new List<ISdkClient>();
                foreach (ListViewItem item in listViewClients.Items)
                {
                    // Every row's Tag is set by AddClient, so the cast holds for rows added
                    // through this control.
                    clientList.Add((ISdkClient)item.Tag);
                }

                return clientList;
            }

            set
            {
                // A null value leaves the current rows in place instead of clearing them.
                if (value == null)
                {
                    return;
                }
                listViewClients.Items.Clear();
                foreach (ISdkClient client in value)
                {
                    // Each entry goes through the SdkClient constructor before it is listed, and
                    // AddClient silently drops any entry whose IP address is already in the list.
                    AddClient(new SdkClient(client));
                }
                // Recomputes whether Add stays enabled after the reader totals change.
                RestrictClients();
            }
        }

        [Browsable(false)]
        [DefaultValue(null)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string SdkSslCertificate
        {
            get { return textBoxTlsKey.Text; }
            set { textBoxTlsKey.Text = value; }
        }

        [Browsable(false)]
        [DefaultValue(null)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string SdkSslPassword
        {
            get { return textBoxKeyPassword.Text; }
            set { textBoxKeyPassword.Text = value; }
        }

        [Browsable(false)]
        [DefaultValue(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool SdkRequireClientCert
        {
            get { return checkBoxRequireClientCert.Checked; }
            set { checkBoxRequireClientCert.Checked = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework Framework
        {
            get { return framework; }
            set { framework = value; }
        }

        /// <summary>
        /// Shared by all three API checkboxes. Each port box follows its own checkbox. The TLS
        /// checkbox, the client group, the two extra flags and the profile combo are enabled when
        /// any of the three APIs is on.
        /// </summary>
        private void checkBoxEnable_CheckedChanged(object sender, EventArgs e)
        {
            // Refreshes the Add button and the Remove/Modify buttons first, so they start from the
            // current list and selection.
            RestrictClients();
            listViewClients_SelectedIndexChanged(null, null);

            textBoxPort.Enabled = checkBoxEnable.Checked;
            checkBoxUseTls.Enabled = checkBoxEnable.Checked || checkBoxEnableBinary.Checked || checkBoxEnableJavelin.Checked;
            readerServicesClientsGroupBox.Enabled = checkBoxEnable.Checked || checkBoxEnableBinary.Checked || checkBoxEnableJavelin.Checked;
            textBoxBinaryPort.Enabled = checkBoxEnableBinary.Checked;

            textBoxJavelinPort.Enabled = checkBoxEnableJavelin.Checked;

            // Reads the client group's Enabled value, so that value must be set before this line.
            checkBoxForceBlacklistCheck.Enabled = readerServicesClientsGroupBox.Enabled;
            checkBoxSendReaderMessages.Enabled = readerServicesClientsGroupBox.Enabled;
            comboBoxAssuranceProfile.Enabled = readerServicesClientsGroupBox.Enabled;
        }

        private void textBoxPort_TextChanged(object sender, EventArgs e)
        {
            RestrictTextBoxToNumbers(textBoxPort);
        }

        private void checkBoxEnableBinary_CheckedChanged(object sender, EventArgs e)
        {
            checkBoxEnable_CheckedChanged(sender, e);
        }

        private void textBoxBinaryPort_TextChanged(object sender, EventArgs e)
        {
            RestrictTextBoxToNumbers(textBoxBinaryPort);
        }

        /// <summary>
        /// Removes only the first non-digit and stops. Assigning Text raises TextChanged again,
        /// which calls this method once more, so the next offending character is removed on that
        /// pass. For example, pasting "8a0b" becomes "80b" and then "80". The caret is moved to the
        /// end after each removal.
        /// </summary>
        private static void RestrictTextBoxToNumbers(TextBoxBase textBox)
        {
            string s = textBox.Text;
            for (int i = 0; i < s.Length; i++)
            {
                if (!Char.IsNumber(s, i))
                {
                    textBox.Text = s.Remove(i, 1);
                    textBox.Select(textBox.Text.Length, 0);
                    break;
                }
            }
        }

        /// <summary>
        /// Serves both refresh and insert. A row whose Tag is the same object as client is
        /// rewritten in place. Otherwise a new row is added, unless another row already has the
        /// same IP address, compared case-insensitively.
        /// </summary>
        private void AddClient(ISdkClient client)
        {
            ListViewItem item = null;

            listViewClients.BeginUpdate();

            foreach (ListViewItem listItem in listViewClients.Items)
            {
                // Tag is typed object, so this compares references, not client contents.
                if (client == listItem.Tag)
                {
                    item = listItem;

                    // Pads the row to the five columns so the indexed writes below do not go out
                    // of range.
                    while (item.SubItems.Count < 5)
                    {
                        item.SubItems.Add(string.Empty);
                    }

                    item.Text = client.IPAddress;
                    item.SubItems[1].Text = client.Description;
                    item.SubItems[2].Text = GetProfileName(client.AssuranceProfile);
                    item.SubItems[3].Text = client.IsJavelin ? "Yes" : "No";
                    item.SubItems[4].Text = client.Readers.ToString();

                    break;
                }
            }

            // The duplicate-IP check runs only for new clients. An edited client keeps its row
            // even if its new IP address matches another row.
            if (item == null)
            {
                foreach (ListViewItem listItem in listViewClients.Items)
                {
                    if (listItem.Text.Equals(client.IPAddress, StringComparison.OrdinalIgnoreCase))
                    {
                        // The early return must end the update that was begun above, or the list
                        // view would stop redrawing.
                        listViewClients.EndUpdate();
                        return;
                    }
                }
            }

            if (item == null)
            {
                item = listViewClients.Items.Add(client.IPAddress);
                item.SubItems.Add(client.Description);
                item.SubItems.Add(GetProfileName(client.AssuranceProfile));
                item.SubItems.Add(client.IsJavelin ? "Yes" : "No");
                item.SubItems.Add(client.Readers.ToString());
            }

            item.Tag = client;

            listViewClients.EndUpdate();
        }

        private void buttonAdd_Click(object sender, EventArgs e)
        {
            // A new, unlisted client goes through the same dialog, and AddClient appends it only
            // if the user confirms.
            UIClientUpdate(new SdkClient());
        }

        private void buttonModify_Click(object sender, EventArgs e)
        {
            // Needs a selected row; listViewClients_SelectedIndexChanged keeps Modify disabled
            // when nothing is selected.
            UIClientUpdate((ISdkClient)listViewClients.SelectedItems[0].Tag);
        }

        /// <summary>
        /// Shared by Add and Modify. The dialog is loaded from client, and on OK the edited values
        /// are written back into the same object. AddClient then either refreshes that object's row
        /// or adds a new one. On cancel the client is left unchanged. Framework must be non-null,
        /// because PACSController is read before the dialog opens.
        /// </summary>
        private void UIClientUpdate(ISdkClient client)
        {
            AddSdkClient sdkClientForm = new AddSdkClient(AssuranceProfileNames, true, Framework.PACSController.IsMultiPACS, true);
            sdkClientForm.AvailablePacsPlugins = pacsPlugins;

            // Adds the client's own readers back onto the remaining licence count, because a
            // listed client's readers are already counted as in use. For example, with 10 licensed
            // and rows of 4 and 3, editing the 3-reader client gives 3 + 3 = 6.
            sdkClientForm.ReaderLicenseLimit = GetAvailableSdkClients() + client.Readers;

            sdkClientForm.IPAddress = client.IPAddress;
            sdkClientForm.Description = client.Description;
            sdkClientForm.AssuranceProfile = client.AssuranceProfile;
            sdkClientForm.IsJavelin = client.IsJavelin;
            sdkClientForm.PacsPlugin = client.PACS;
            sdkClientForm.ReaderLicenses = client.Readers;
            sdkClientForm.PivWiegandFormat = client.PivWiegandFormat;

            if (sdkClientForm.ShowDialog(this) == DialogResult.OK)
            {
                client.IPAddress = sdkClientForm.IPAddress;
                client.Description = sdkClientForm.Description;
                client.AssuranceProfile = sdkClientForm.AssuranceProfile;
                client.IsJavelin = sdkClientForm.IsJavelin;
                client.Readers = sdkClientForm.ReaderLicenses;
                client.PivWiegandFormat = sdkClientForm.PivWiegandFormat;

                // The PACS choice is copied back only in multi-PACS mode; otherwise the client
                // keeps its previous PACS value.
                if (Framework.PACSController.IsMultiPACS)
                {
                    client.PACS = sdkClientForm.PacsPlugin;
                }

                AddClient(client);
                RestrictClients();
            }
            // The dialog is disposed whether the user confirmed or cancelled.
            sdkClientForm.Dispose();
        }

        private void buttonRemove_Click(object sender, EventArgs e)
        {
            foreach (ListViewItem item in listViewClients.SelectedItems)
            {
                item.Remove();
            }

            // Removing rows frees reader licences, so the Add button is re-evaluated.
            RestrictClients();
        }

        private void buttonChangeAllProfiles_Click(object sender, EventArgs e)
        {
            foreach (ListViewItem item in listViewClients.Items)
            {
                // Each row gets the combo's one-based value, and both the column text and the
                // client object are updated.
                item.SubItems[2].Text = GetProfileName(comboBoxAssuranceProfile.SelectedIndex + 1);
                ((ISdkClient)item.Tag).AssuranceProfile = comboBoxAssuranceProfile.SelectedIndex + 1;
            }
        }

        private void listViewClients_SelectedIndexChanged(object sender, EventArgs e)
        {
            buttonRemove.Enabled = listViewClients.SelectedIndices.Count > 0;
            buttonModify.Enabled = buttonRemove.Enabled;
        }

        private void listViewClients_ColumnClick(object sender, ColumnClickEventArgs e)
        {
            // Clicking the current sort column reverses the order. Clicking a different column
            // sorts it ascending.
            if (e.Column == columnSorter.SortColumn)
            {
                columnSorter.Order = columnSorter.Order == SortOrder.Ascending ?
                                     SortOrder.Descending : SortOrder.Ascending;
            }
            else
            {
                columnSorter.SortColumn = e.Column;
                columnSorter.Order = SortOrder.Ascending;
            }

            listViewClients.Sort();
        }

        /// <summary>
        /// Returns the licensed reader count minus the readers summed over all rows. With no
        /// Framework or licence controller, the licensed count is 0.
        /// </summary>
        private int GetAvailableSdkClients()
        {
            int maxClients = (Framework == null || Framework.SdkLicenseController == null) ?
                0 : Framework.SdkLicenseController.LicensedClients;

            int clientsInUse = 0;
            foreach (ListViewItem item in listViewClients.Items)
            {
                clientsInUse += ((ISdkClient)item.Tag).Readers;
            }

            // Caps the in-use total at the licensed count, so the result never goes negative. For
            // example, 10 licensed with rows totalling 12 gives 0 rather than -2.
            clientsInUse = clientsInUse > maxClients ? maxClients : clientsInUse;

            return maxClients - clientsInUse;
        }

        private void RestrictClients()
        {
            // Add is enabled only while at least one reader licence is left.
            buttonAdd.Enabled = GetAvailableSdkClients() > 0;
        }

        private void checkBoxUseSsl_CheckedChanged(object sender, EventArgs e)
        {
            textBoxTlsKey.Enabled = checkBoxUseTls.Checked;
            textBoxKeyPassword.Enabled = checkBoxUseTls.Checked;
            buttonBrowse.Enabled = checkBoxUseTls.Checked;
            buttonGenerate.Enabled = checkBoxUseTls.Checked;
            checkBoxRequireClientCert.Enabled = checkBoxUseTls.Checked;
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.Filter = "Key pair bundle (*.pfx,*.p12)|*.pfx;*.p12|Certificate|*.cer;*.crt";
            // A path that already exists preselects that file. Otherwise the dialog opens in the
            // certs folder under the application directory, and that folder is created if missing.
            if (File.Exists(textBoxTlsKey.Text))
            {
                dialog.FileName = textBoxTlsKey.Text;
            }
            else
            {
                dialog.InitialDirectory = Path.Combine(AppFramework.ApplicationDirectory, "certs");

                if (!Directory.Exists(dialog.InitialDirectory))
                {
                    Directory.CreateDirectory(dialog.InitialDirectory);
                }
            }
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                // FilterIndex is one-based, so 2 is the certificate filter. A certificate needs a
                // sibling key with the same base name. For example, server.crt needs server.key in
                // the same folder, and without it the text box is left unchanged.
                if (dialog.FilterIndex == 2 && !File.Exists(Path.ChangeExtension(dialog.FileName, "key")))
                {
                    WindowUtils.ShowInfoMessage("Missing key", "When choosing a certificate, the corresponding private key must exist in the same directory and have the same base file name with a .key file extension.");
                    return;
                }

                textBoxTlsKey.Text = dialog.FileName;
            }
        }

        private void buttonGenerate_Click(object sender, EventArgs e)
        {
            var keyForm = new GenerateKeyForm();
            keyForm.ShowDialog();
            // Closing the generator without producing a file leaves the key path and password
            // untouched.
            if (!String.IsNullOrEmpty(keyForm.KeyFile))
            {
                textBoxTlsKey.Text = keyForm.KeyFile;
                textBoxKeyPassword.Text = keyForm.KeyPassword;
            }
            keyForm.Dispose();
        }

        private void checkBoxEnableJavelin_CheckedChanged(object sender, EventArgs e)
        {
            checkBoxEnable_CheckedChanged(sender, e);
        }

        private void textBoxJavelinPort_TextChanged(object sender, EventArgs e)
        {
            RestrictTextBoxToNumbers(textBoxJavelinPort);
        }

        /// <summary>
        /// Activating a row opens the same editor as the Modify button.
        /// </summary>
        private void listViewClients_ItemActivate(object sender, EventArgs e)
        {
            buttonModify_Click(sender, e);
        }

        private void exportSdkClientsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            using (SaveFileDialog dialog = new SaveFileDialog())
            {
                dialog.Filter = "CSV Files (*.csv)|*.csv";

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    try
                    {
                        // FileMode.Create overwrites an existing file, and any I/O or format error
                        // is shown in a message box.
                        using (FileStream file = new FileStream(dialog.FileName, FileMode.Create))
                        {
                            using (StreamWriter writer = new StreamWriter(file))
                            {
                                // The column order here must match the indices that import reads.
                                writer.WriteLine("AssuranceProfile,Description,IPAddress,IsJavelin,PACS,PivWiegandFormat,Readers");

                                foreach (ListViewItem item in listViewClients.Items)
                                {
                                    ISdkClient client = (ISdkClient)item.Tag;
                                    // Every field is wrapped in double quotes, and null strings
                                    // are written as empty. IsJavelin prints as True or False,
                                    // which bool.Parse accepts on import.
                                    writer.WriteLine(string.Format("\"{0}\",\"{1}\",\"{2}\",\"{3}\",\"{4}\",\"{5}\",\"{6}\"",
                                                                   client.AssuranceProfile,
                                                                   (client.Description == null) ? string.Empty : client.Description,
                                                                   (client.IPAddress == null) ? string.Empty : client.IPAddress,
                                                                   client.IsJavelin,
                                                                   (client.PACS == null) ? string.Empty : client.PACS,
                                                                   (client.PivWiegandFormat == null) ? string.Empty : client.PivWiegandFormat,
                                                                   client.Readers));
                                }
                            }
                        }
                    }
                    catch (Exception exception)
                    {
                        MessageBox.Show(exception.Message, "Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }
        }

        /// <summary>
        /// Reads the file produced by export. All clients are collected first, and the list view is
        /// cleared only after the whole file has parsed. So a bad value in any row leaves the
        /// existing clients as they were, and the error is shown through WindowUtils.
        /// </summary>
        private void importSdkClientsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Filter = "CSV Files (*.csv)|*.csv";

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    try
                    {
                        using (FileStream file = new FileStream(dialog.FileName, FileMode.Open))
                        {
                            IList<ISdkClient> clients = new List<ISdkClient>();

                            using (StreamReader reader = new StreamReader(file))
                            {
                                // An empty file returns at once and keeps the current list.
                                if (reader.ReadLine() == null) // Header row
                                {
                                    return;
                                }
                                var csv = new SimpleCsvParser(reader);
                                string[] lineBroken;
                                // Each row must carry the seven fields in the order the export
                                // writes them. Rows with fewer fields are skipped without a
                                // message. A parse failure in any field aborts the whole import.
                                while ((lineBroken = csv.Read()) != null)
                                {

                                    if (lineBroken.Length >= 7)
                                    {
                                        for (int i = 0; i < lineBroken.Length; i++)
                                        {
                                            // Strips every leading and trailing double quote from
                                            // each field, matching the quoting that export writes.
                                            lineBroken[i] = lineBroken[i].TrimStart('"').TrimEnd('"');
                                        }

                                        ISdkClient client = new SdkClient();
                                        client.AssuranceProfile = int.Parse(lineBroken[0]);
                                        client.Description = lineBroken[1];
                                        client.IPAddress = lineBroken[2];
                                        client.IsJavelin = bool.Parse(lineBroken[3]);
                                        client.PACS = lineBroken[4];
                                        client.PivWiegandFormat = lineBroken[5];
                                        client.Readers = int.Parse(lineBroken[6]);

                                        clients.Add(client);
                                    }
                                }
                            }

                            // From here, AddClient drops rows whose IP address repeats an earlier
                            // row, and the Add button is re-evaluated after each client.
                            listViewClients.Items.Clear();
                            foreach (ISdkClient client in clients)
                            {
                                AddClient(client);
                                RestrictClients();
                            }
                        }
                    }
                    catch (Exception exception)
                    {
                        WindowUtils.ShowInfoMessage("Import Error", exception.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Owns the context menu strip and the tool tip, and Dispose releases them.
        /// </summary>
        private IContainer components;
        private GroupBox readerServicesGroupBox;
        private Label xmlRpcPortLabel;
        private CheckBox checkBoxEnable;
        private TextBox textBoxPort;
        private CheckBox checkBoxUseTls;
        private ListView listViewClients;
        private ColumnHeader ipAddressColumnHeader;
        private ColumnHeader descriptionColumnHeader;
        private GroupBox readerServicesClientsGroupBox;
        private Button buttonRemove;
        private Button buttonAdd;
        private Label tlsKeyPasswordLabel;
        private Button buttonGenerate;
        private Button buttonBrowse;
        private Label tlsKeyLabel;
        private TextBox textBoxKeyPassword;
        private TextBox textBoxTlsKey;
        private TextBox textBoxBinaryPort;
        private Label binaryApiPortLabel;
        private CheckBox checkBoxEnableBinary;
        private CheckBox checkBoxForceBlacklistCheck;
        private CheckBox checkBoxSendReaderMessages;
        private ComboBox comboBoxAssuranceProfile;
        private TextBox textBoxJavelinPort;
        private Label javelinPortLabel;
        private CheckBox checkBoxEnableJavelin;
        private Button buttonModify;
        private ColumnHeader assuranceProfileColumnHeader;
        private Button buttonChangeAllProfiles;
        private CheckBox checkBoxRequireClientCert;
        private ColumnHeader pkiAtTheDoorColumnHeader;
        private ColumnHeader readersColumnHeader;
        private GroupBox readerServicesTlsParametersGroupBox;
        private Label toLabel;
        private GroupBox miscellaneousParametersGroupBox;
        private TableLayoutPanel tableLayoutPanel;
        private ContextMenuStrip readerServicesClientsContextMenuStrip;
        private ToolStripMenuItem exportSdkClientsToolStripMenuItem;
        private ToolStripMenuItem importSdkClientsToolStripMenuItem;
        private ToolTip toolTip;

        protected override void Dispose(bool disposing)
        {
            // Only the component container is disposed here; child controls are released by the
            // base Dispose.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays the control out as a two-column, three-row table. The API ports and the extra flags
        /// share the first row. The TLS settings span the second row. The client list spans the
        /// third row, which takes all remaining height. All event handlers are wired here. The
        /// profile combo's item list is replaced as soon as AssuranceProfiles is set.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.readerServicesGroupBox = new GroupBox();
            this.textBoxJavelinPort = new TextBox();
            this.javelinPortLabel = new Label();
            this.checkBoxEnableJavelin = new CheckBox();
            this.textBoxBinaryPort = new TextBox();
            this.binaryApiPortLabel = new Label();
            this.checkBoxEnableBinary = new CheckBox();
            this.textBoxPort = new TextBox();
            this.xmlRpcPortLabel = new Label();
            this.checkBoxEnable = new CheckBox();
            this.checkBoxForceBlacklistCheck = new CheckBox();
            this.checkBoxSendReaderMessages = new CheckBox();
            this.checkBoxRequireClientCert = new CheckBox();
            this.tlsKeyPasswordLabel = new Label();
            this.buttonGenerate = new Button();
            this.checkBoxUseTls = new CheckBox();
            this.buttonBrowse = new Button();
            this.tlsKeyLabel = new Label();
            this.textBoxKeyPassword = new TextBox();
            this.textBoxTlsKey = new TextBox();
            this.readerServicesClientsGroupBox = new GroupBox();
            this.toLabel = new Label();
            this.buttonChangeAllProfiles = new Button();
            this.buttonModify = new Button();
            this.buttonRemove = new Button();
            this.buttonAdd = new Button();
            this.comboBoxAssuranceProfile = new ComboBox();
            this.listViewClients = new ListView();
            this.ipAddressColumnHeader = new ColumnHeader();
            this.descriptionColumnHeader = new ColumnHeader();
            this.assuranceProfileColumnHeader = new ColumnHeader();
            this.pkiAtTheDoorColumnHeader = new ColumnHeader();
            this.readersColumnHeader = new ColumnHeader();
            this.readerServicesClientsContextMenuStrip = new ContextMenuStrip(this.components);
            this.exportSdkClientsToolStripMenuItem = new ToolStripMenuItem();
            this.importSdkClientsToolStripMenuItem = new ToolStripMenuItem();
            this.readerServicesTlsParametersGroupBox = new GroupBox();
            this.miscellaneousParametersGroupBox = new GroupBox();
            this.tableLayoutPanel = new TableLayoutPanel();
            this.toolTip = new ToolTip(this.components);
            this.readerServicesGroupBox.SuspendLayout();
            this.readerServicesClientsGroupBox.SuspendLayout();
            this.readerServicesClientsContextMenuStrip.SuspendLayout();
            this.readerServicesTlsParametersGroupBox.SuspendLayout();
            this.miscellaneousParametersGroupBox.SuspendLayout();
            this.tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            //
            // readerServicesGroupBox
            //
            this.readerServicesGroupBox.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.readerServicesGroupBox.Controls.Add(this.textBoxJavelinPort);
            this.readerServicesGroupBox.Controls.Add(this.javelinPortLabel);
            this.readerServicesGroupBox.Controls.Add(this.checkBoxEnableJavelin);
            this.readerServicesGroupBox.Controls.Add(this.textBoxBinaryPort);
            this.readerServicesGroupBox.Controls.Add(this.binaryApiPortLabel);
            this.readerServicesGroupBox.Controls.Add(this.checkBoxEnableBinary);
            this.readerServicesGroupBox.Controls.Add(this.textBoxPort);
            this.readerServicesGroupBox.Controls.Add(this.xmlRpcPortLabel);
            this.readerServicesGroupBox.Controls.Add(this.checkBoxEnable);
            this.readerServicesGroupBox.Dock = DockStyle.Fill;
            this.readerServicesGroupBox.Location = new Point(3, 3);
            this.readerServicesGroupBox.MinimumSize = new Size(0, 97);
            this.readerServicesGroupBox.Name = "readerServicesGroupBox";
            this.readerServicesGroupBox.Size = new Size(299, 97);
            this.readerServicesGroupBox.TabIndex = 0;
            this.readerServicesGroupBox.TabStop = false;
            this.readerServicesGroupBox.Text = "Reader Services";
            //
            // textBoxJavelinPort
            //
            this.textBoxJavelinPort.Location = new Point(201, 69);
            this.textBoxJavelinPort.Name = "textBoxJavelinPort";
            this.textBoxJavelinPort.Size = new Size(55, 20);
            this.textBoxJavelinPort.TabIndex = 8;
            this.textBoxJavelinPort.Text = "0";
            this.textBoxJavelinPort.TextChanged += new EventHandler(this.textBoxJavelinPort_TextChanged);
            //
            // javelinPortLabel
            //
            this.javelinPortLabel.AutoSize = true;
            this.javelinPortLabel.Location = new Point(169, 72);
            this.javelinPortLabel.Name = "javelinPortLabel";
            this.javelinPortLabel.Size = new Size(26, 13);
            this.javelinPortLabel.TabIndex = 7;
            this.javelinPortLabel.Text = "Port";
            //
            // checkBoxEnableJavelin
            //
            this.checkBoxEnableJavelin.AutoSize = true;
            this.checkBoxEnableJavelin.Location = new Point(34, 71);
            this.checkBoxEnableJavelin.Name = "checkBoxEnableJavelin";
            this.checkBoxEnableJavelin.Size = new Size(115, 17);
            this.checkBoxEnableJavelin.TabIndex = 6;
            this.checkBoxEnableJavelin.Text = "Enable Javelin API";
            this.checkBoxEnableJavelin.UseVisualStyleBackColor = true;
            this.checkBoxEnableJavelin.CheckedChanged += new EventHandler(this.checkBoxEnableJavelin_CheckedChanged);
            //
            // textBoxBinaryPort
            //
            this.textBoxBinaryPort.Location = new Point(201, 43);
            this.textBoxBinaryPort.Name = "textBoxBinaryPort";
            this.textBoxBinaryPort.Size = new Size(55, 20);
            this.textBoxBinaryPort.TabIndex = 5;
            this.textBoxBinaryPort.Text = "0";
            this.textBoxBinaryPort.TextChanged += new EventHandler(this.textBoxBinaryPort_TextChanged);
            //
            // binaryApiPortLabel
            //
            this.binaryApiPortLabel.AutoSize = true;
            this.binaryApiPortLabel.Location = new Point(169, 46);
            this.binaryApiPortLabel.Name = "binaryApiPortLabel";
            this.binaryApiPortLabel.Size = new Size(26, 13);
            this.binaryApiPortLabel.TabIndex = 4;
            this.binaryApiPortLabel.Text = "Port";
            //
            // checkBoxEnableBinary
            //
            this.checkBoxEnableBinary.AutoSize = true;
            this.checkBoxEnableBinary.Location = new Point(34, 45);
            this.checkBoxEnableBinary.Name = "checkBoxEnableBinary";
            this.checkBoxEnableBinary.Size = new Size(110, 17);
            this.checkBoxEnableBinary.TabIndex = 3;
            this.checkBoxEnableBinary.Text = "Enable binary API";
            this.checkBoxEnableBinary.UseVisualStyleBackColor = true;
            this.checkBoxEnableBinary.CheckedChanged += new EventHandler(this.checkBoxEnableBinary_CheckedChanged);
            //
            // textBoxPort
            //
            this.textBoxPort.Location = new Point(201, 17);
            this.textBoxPort.Name = "textBoxPort";
            this.textBoxPort.Size = new Size(55, 20);
            this.textBoxPort.TabIndex = 2;
            this.textBoxPort.Text = "0";
            this.textBoxPort.TextChanged += new EventHandler(this.textBoxPort_TextChanged);
            //
            // xmlRpcPortLabel
            //
            this.xmlRpcPortLabel.AutoSize = true;
            this.xmlRpcPortLabel.Location = new Point(169, 20);
            this.xmlRpcPortLabel.Name = "xmlRpcPortLabel";
            this.xmlRpcPortLabel.Size = new Size(26, 13);
            this.xmlRpcPortLabel.TabIndex = 1;
            this.xmlRpcPortLabel.Text = "Port";
            //
            // checkBoxEnable
            //
            this.checkBoxEnable.AutoSize = true;
            this.checkBoxEnable.Location = new Point(34, 19);
            this.checkBoxEnable.Name = "checkBoxEnable";
            this.checkBoxEnable.Size = new Size(129, 17);
            this.checkBoxEnable.TabIndex = 0;
            this.checkBoxEnable.Text = "Enable XML-RPC API";
            this.checkBoxEnable.UseVisualStyleBackColor = true;
            this.checkBoxEnable.CheckedChanged += new EventHandler(this.checkBoxEnable_CheckedChanged);
            //
            // checkBoxForceBlacklistCheck
            //
            this.checkBoxForceBlacklistCheck.AutoSize = true;
            this.checkBoxForceBlacklistCheck.Location = new Point(34, 45);
            this.checkBoxForceBlacklistCheck.Name = "checkBoxForceBlacklistCheck";
            this.checkBoxForceBlacklistCheck.Size = new Size(138, 17);
            this.checkBoxForceBlacklistCheck.TabIndex = 1;
            this.checkBoxForceBlacklistCheck.Text = "Always check blacklists";
            this.checkBoxForceBlacklistCheck.UseVisualStyleBackColor = true;
            //
            // checkBoxSendReaderMessages
            //
            this.checkBoxSendReaderMessages.AutoSize = true;
            this.checkBoxSendReaderMessages.Location = new Point(34, 19);
            this.checkBoxSendReaderMessages.Name = "checkBoxSendReaderMessages";
            this.checkBoxSendReaderMessages.Size = new Size(177, 17);
            this.checkBoxSendReaderMessages.TabIndex = 0;
            this.checkBoxSendReaderMessages.Text = "Send reader messages to PACS";
            this.checkBoxSendReaderMessages.UseVisualStyleBackColor = true;
            //
            // checkBoxRequireClientCert
            //
            this.checkBoxRequireClientCert.AutoSize = true;
            this.checkBoxRequireClientCert.Location = new Point(34, 42);
            this.checkBoxRequireClientCert.Name = "checkBoxRequireClientCert";
            this.checkBoxRequireClientCert.Size = new Size(282, 17);
            this.checkBoxRequireClientCert.TabIndex = 1;
            this.checkBoxRequireClientCert.Text = "Require client TLS certificate for mutual authentication";
            this.checkBoxRequireClientCert.UseVisualStyleBackColor = true;
            //
            // tlsKeyPasswordLabel
            //
            this.tlsKeyPasswordLabel.AutoSize = true;
            this.tlsKeyPasswordLabel.Location = new Point(31, 98);
            this.tlsKeyPasswordLabel.Margin = new Padding(3);
            this.tlsKeyPasswordLabel.Name = "tlsKeyPasswordLabel";
            this.tlsKeyPasswordLabel.Size = new Size(95, 13);
            this.tlsKeyPasswordLabel.TabIndex = 6;
            this.tlsKeyPasswordLabel.Text = "TLS key password";
            //
            // buttonGenerate
            //
            this.buttonGenerate.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.buttonGenerate.Location = new Point(489, 67);
            this.buttonGenerate.Name = "buttonGenerate";
            this.buttonGenerate.Size = new Size(75, 23);
            this.buttonGenerate.TabIndex = 5;
            this.buttonGenerate.Text = "Generate...";
            this.buttonGenerate.UseVisualStyleBackColor = true;
            this.buttonGenerate.Click += new EventHandler(this.buttonGenerate_Click);
            //
            // checkBoxUseTls
            //
            this.checkBoxUseTls.AutoSize = true;
            this.checkBoxUseTls.Location = new Point(34, 19);
            this.checkBoxUseTls.Name = "checkBoxUseTls";
            this.checkBoxUseTls.Size = new Size(187, 17);
            this.checkBoxUseTls.TabIndex = 0;
            this.checkBoxUseTls.Text = "Encrypt communication using TLS";
            this.checkBoxUseTls.UseVisualStyleBackColor = true;
            this.checkBoxUseTls.CheckedChanged += new EventHandler(this.checkBoxUseSsl_CheckedChanged);
            //
            // buttonBrowse
            //
            this.buttonBrowse.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.buttonBrowse.Location = new Point(408, 67);
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Size = new Size(75, 23);
            this.buttonBrowse.TabIndex = 4;
            this.buttonBrowse.Text = "Browse...";
            this.buttonBrowse.UseVisualStyleBackColor = true;
            this.buttonBrowse.Click += new EventHandler(this.buttonBrowse_Click);
            //
            // tlsKeyLabel
            //
            this.tlsKeyLabel.AutoSize = true;
            this.tlsKeyLabel.Location = new Point(31, 72);
            this.tlsKeyLabel.Margin = new Padding(3);
            this.tlsKeyLabel.Name = "tlsKeyLabel";
            this.tlsKeyLabel.Size = new Size(47, 13);
            this.tlsKeyLabel.TabIndex = 2;
            this.tlsKeyLabel.Text = "TLS key";
            //
            // textBoxKeyPassword
            //
            this.textBoxKeyPassword.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.textBoxKeyPassword.Location = new Point(134, 95);
            this.textBoxKeyPassword.Name = "textBoxKeyPassword";
            this.textBoxKeyPassword.Size = new Size(268, 20);
            this.textBoxKeyPassword.TabIndex = 7;
            this.textBoxKeyPassword.UseSystemPasswordChar = true;
            //
            // textBoxTlsKey
            //
            this.textBoxTlsKey.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.textBoxTlsKey.Location = new Point(134, 69);
            this.textBoxTlsKey.Name = "textBoxTlsKey";
            this.textBoxTlsKey.Size = new Size(268, 20);
            this.textBoxTlsKey.TabIndex = 3;
            //
            // readerServicesClientsGroupBox
            //
            this.tableLayoutPanel.SetColumnSpan(this.readerServicesClientsGroupBox, 2);
            this.readerServicesClientsGroupBox.Controls.Add(this.toLabel);
            this.readerServicesClientsGroupBox.Controls.Add(this.buttonChangeAllProfiles);
            this.readerServicesClientsGroupBox.Controls.Add(this.buttonModify);
            this.readerServicesClientsGroupBox.Controls.Add(this.buttonRemove);
            this.readerServicesClientsGroupBox.Controls.Add(this.buttonAdd);
            this.readerServicesClientsGroupBox.Controls.Add(this.comboBoxAssuranceProfile);
            this.readerServicesClientsGroupBox.Controls.Add(this.listViewClients);
            this.readerServicesClientsGroupBox.Dock = DockStyle.Fill;
            this.readerServicesClientsGroupBox.Location = new Point(3, 233);
            this.readerServicesClientsGroupBox.MinimumSize = new Size(0, 182);
            this.readerServicesClientsGroupBox.Name = "readerServicesClientsGroupBox";
            this.readerServicesClientsGroupBox.Size = new Size(604, 327);
            this.readerServicesClientsGroupBox.TabIndex = 3;
            this.readerServicesClientsGroupBox.TabStop = false;
            this.readerServicesClientsGroupBox.Text = "Reader Services clients";
            //
            // toLabel
            //
            this.toLabel.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.toLabel.AutoSize = true;
            this.toLabel.Location = new Point(368, 22);
            this.toLabel.Name = "toLabel";
            this.toLabel.Size = new Size(16, 13);
            this.toLabel.TabIndex = 1;
            this.toLabel.Text = "to";
            //
            // buttonChangeAllProfiles
            //
            this.buttonChangeAllProfiles.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.buttonChangeAllProfiles.Location = new Point(254, 17);
            this.buttonChangeAllProfiles.Name = "buttonChangeAllProfiles";
            this.buttonChangeAllProfiles.Size = new Size(108, 23);
            this.buttonChangeAllProfiles.TabIndex = 0;
            this.buttonChangeAllProfiles.Text = "Change all profiles";
            this.buttonChangeAllProfiles.UseVisualStyleBackColor = true;
            this.buttonChangeAllProfiles.Click += new EventHandler(this.buttonChangeAllProfiles_Click);
            //
            // buttonModify
            //
            this.buttonModify.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.buttonModify.Location = new Point(358, 298);
            this.buttonModify.Name = "buttonModify";
            this.buttonModify.Size = new Size(100, 23);
            this.buttonModify.TabIndex = 5;
            this.buttonModify.Text = "Modify...";
            this.buttonModify.UseVisualStyleBackColor = true;
            this.buttonModify.Click += new EventHandler(this.buttonModify_Click);
            //
            // buttonRemove
            //
            this.buttonRemove.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.buttonRemove.Location = new Point(464, 298);
            this.buttonRemove.Name = "buttonRemove";
            this.buttonRemove.Size = new Size(100, 23);
            this.buttonRemove.TabIndex = 6;
            this.buttonRemove.Text = "Remove";
            this.buttonRemove.UseVisualStyleBackColor = true;
            this.buttonRemove.Click += new EventHandler(this.buttonRemove_Click);
            //
            // buttonAdd
            //
            this.buttonAdd.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.buttonAdd.Location = new Point(252, 298);
            this.buttonAdd.Name = "buttonAdd";
            this.buttonAdd.Size = new Size(100, 23);
            this.buttonAdd.TabIndex = 4;
            this.buttonAdd.Text = "Add...";
            this.buttonAdd.UseVisualStyleBackColor = true;
            this.buttonAdd.Click += new EventHandler(this.buttonAdd_Click);
            //
            // comboBoxAssuranceProfile
            //
            this.comboBoxAssuranceProfile.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.comboBoxAssuranceProfile.DropDownStyle = ComboBoxStyle.DropDownList;
            this.comboBoxAssuranceProfile.FormattingEnabled = true;
            this.comboBoxAssuranceProfile.Items.AddRange(new object[] {
                "CHUID Only (TWIC)",
                "CAK (TWIC)",
                "CHUID + BIO (TWIC)",
                "CHUID + CAK + BIO (TWIC)",
                "CHUID (PIV)",
                "CHUID + PKI (PIV)",
                "CHUID + PKI + BIO (PIV)",
                "Card ONLY (no PKI)",
                "Card + PIN (no PKI)",
                "Card + PIN + PACS PIN (no PKI)",
                "Card + PIN + BIO (no PKI)",
                ""});
            this.comboBoxAssuranceProfile.Location = new Point(390, 19);
            this.comboBoxAssuranceProfile.Name = "comboBoxAssuranceProfile";
            this.comboBoxAssuranceProfile.Size = new Size(174, 21);
            this.comboBoxAssuranceProfile.TabIndex = 2;
            //
            // listViewClients
            //
            this.listViewClients.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.listViewClients.Columns.AddRange(new ColumnHeader[] {
                this.ipAddressColumnHeader,
                this.descriptionColumnHeader,
                this.assuranceProfileColumnHeader,
                this.pkiAtTheDoorColumnHeader,
                this.readersColumnHeader});
            this.listViewClients.ContextMenuStrip = this.readerServicesClientsContextMenuStrip;
            this.listViewClients.FullRowSelect = true;
            this.listViewClients.GridLines = true;
            this.listViewClients.Location = new Point(34, 46);
            this.listViewClients.Name = "listViewClients";
            this.listViewClients.Size = new Size(530, 246);
            this.listViewClients.TabIndex = 3;
            this.toolTip.SetToolTip(this.listViewClients, "Right-click for additional options.");
            this.listViewClients.UseCompatibleStateImageBehavior = false;
            this.listViewClients.View = View.Details;
            this.listViewClients.ColumnClick += new ColumnClickEventHandler(this.listViewClients_ColumnClick);
            this.listViewClients.ItemActivate += new EventHandler(this.listViewClients_ItemActivate);
            this.listViewClients.SelectedIndexChanged += new EventHandler(this.listViewClients_SelectedIndexChanged);
            //
            // ipAddressColumnHeader
            //
            this.ipAddressColumnHeader.Text = "IP Address";
            this.ipAddressColumnHeader.Width = 106;
            //
            // descriptionColumnHeader
            //
            this.descriptionColumnHeader.Text = "Description";
            this.descriptionColumnHeader.Width = 145;
            //
            // assuranceProfileColumnHeader
            //
            this.assuranceProfileColumnHeader.Text = "Assurance Profile";
            this.assuranceProfileColumnHeader.Width = 96;
            //
            // pkiAtTheDoorColumnHeader
            //
            this.pkiAtTheDoorColumnHeader.Text = "PKI @ the Door";
            this.pkiAtTheDoorColumnHeader.Width = 90;
            //
            // readersColumnHeader
            //
            this.readersColumnHeader.Text = "Readers";
            //
            // readerServicesClientsContextMenuStrip
            //
            this.readerServicesClientsContextMenuStrip.Items.AddRange(new ToolStripItem[] {
                this.exportSdkClientsToolStripMenuItem,
                this.importSdkClientsToolStripMenuItem});
            this.readerServicesClientsContextMenuStrip.Name = "usersContextMenuStrip";
            this.readerServicesClientsContextMenuStrip.Size = new Size(181, 48);
            //
            // exportSdkClientsToolStripMenuItem
            //
            this.exportSdkClientsToolStripMenuItem.Name = "exportSdkClientsToolStripMenuItem";
            this.exportSdkClientsToolStripMenuItem.Size = new Size(180, 22);
            this.exportSdkClientsToolStripMenuItem.Text = "Export SDK clients...";
            this.exportSdkClientsToolStripMenuItem.Click += new EventHandler(this.exportSdkClientsToolStripMenuItem_Click);
            //
            // importSdkClientsToolStripMenuItem
            //
            this.importSdkClientsToolStripMenuItem.Name = "importSdkClientsToolStripMenuItem";
            this.importSdkClientsToolStripMenuItem.Size = new Size(180, 22);
            this.importSdkClientsToolStripMenuItem.Text = "Import SDK clients...";
            this.importSdkClientsToolStripMenuItem.Click += new EventHandler(this.importSdkClientsToolStripMenuItem_Click);
            //
            // readerServicesTlsParametersGroupBox
            //
            this.tableLayoutPanel.SetColumnSpan(this.readerServicesTlsParametersGroupBox, 2);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.tlsKeyPasswordLabel);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.checkBoxRequireClientCert);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.textBoxKeyPassword);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.tlsKeyLabel);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.buttonBrowse);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.buttonGenerate);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.textBoxTlsKey);
            this.readerServicesTlsParametersGroupBox.Controls.Add(this.checkBoxUseTls);
            this.readerServicesTlsParametersGroupBox.Dock = DockStyle.Fill;
            this.readerServicesTlsParametersGroupBox.Location = new Point(3, 106);
            this.readerServicesTlsParametersGroupBox.MinimumSize = new Size(0, 121);
            this.readerServicesTlsParametersGroupBox.Name = "readerServicesTlsParametersGroupBox";
            this.readerServicesTlsParametersGroupBox.Size = new Size(604, 121);
            this.readerServicesTlsParametersGroupBox.TabIndex = 2;
            this.readerServicesTlsParametersGroupBox.TabStop = false;
            this.readerServicesTlsParametersGroupBox.Text = "Reader Services TLS parameters";
            //
            // miscellaneousParametersGroupBox
            //
            this.miscellaneousParametersGroupBox.Controls.Add(this.checkBoxForceBlacklistCheck);
            this.miscellaneousParametersGroupBox.Controls.Add(this.checkBoxSendReaderMessages);
            this.miscellaneousParametersGroupBox.Dock = DockStyle.Fill;
            this.miscellaneousParametersGroupBox.Location = new Point(308, 3);
            this.miscellaneousParametersGroupBox.Name = "miscellaneousParametersGroupBox";
            this.miscellaneousParametersGroupBox.Size = new Size(299, 97);
            this.miscellaneousParametersGroupBox.TabIndex = 1;
            this.miscellaneousParametersGroupBox.TabStop = false;
            this.miscellaneousParametersGroupBox.Text = "Miscellaneous parameters";
            //
            // tableLayoutPanel
            //
            this.tableLayoutPanel.ColumnCount = 2;
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel.Controls.Add(this.readerServicesClientsGroupBox, 0, 2);
            this.tableLayoutPanel.Controls.Add(this.readerServicesGroupBox, 0, 0);
            this.tableLayoutPanel.Controls.Add(this.readerServicesTlsParametersGroupBox, 0, 1);
            this.tableLayoutPanel.Controls.Add(this.miscellaneousParametersGroupBox, 1, 0);
            this.tableLayoutPanel.Dock = DockStyle.Fill;
            this.tableLayoutPanel.Location = new Point(0, 0);
            this.tableLayoutPanel.Margin = new Padding(0);
            this.tableLayoutPanel.Name = "tableLayoutPanel";
            this.tableLayoutPanel.RowCount = 3;
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel.Size = new Size(610, 563);
            this.tableLayoutPanel.TabIndex = 0;
            //
            // SDKConfig
            //
            this.AutoScaleDimensions = new SizeF(96F, 96F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.Controls.Add(this.tableLayoutPanel);
            this.Margin = new Padding(0);
            this.Name = "SDKConfig";
            this.Size = new Size(610, 563);
            this.readerServicesGroupBox.ResumeLayout(false);
            this.readerServicesGroupBox.PerformLayout();
            this.readerServicesClientsGroupBox.ResumeLayout(false);
            this.readerServicesClientsGroupBox.PerformLayout();
            this.readerServicesClientsContextMenuStrip.ResumeLayout(false);
            this.readerServicesTlsParametersGroupBox.ResumeLayout(false);
            this.readerServicesTlsParametersGroupBox.PerformLayout();
            this.miscellaneousParametersGroupBox.ResumeLayout(false);
            this.miscellaneousParametersGroupBox.PerformLayout();
            this.tableLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
