/*
 * Edits the settings of an ID publishing listener: an enable flag, a port, TLS key, password and
 * client-certificate options, and a list of allowed clients, each with an IP address, description
 * and PACS plugin. Callers load and save settings through the public properties, which read and
 * write the child controls directly. The only other state is the sorter and the PACS plugin list.
 * Each client row keeps its ISdkClient object in the row's Tag, and AddClient keeps that Tag and
 * the row text in step. The Add and Modify dialogs, the Clients property and CSV export and import
 * all work through those Tags. The Enable box gates the port and both group boxes, and the TLS box
 * gates the TLS fields inside their group.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Resources;

using Evsator.Application.Framework;
using Evsator.Application.Framework.Csv;

namespace Evsator.Applications.Verification.Config_controls
{
    public partial class IdPublishConfig : UserControl
    {
        /// <summary>
        /// The constructor installs this sorter on the list, and ColumnClick changes its column and
        /// order before each Sort.
        /// </summary>
        readonly ListViewColumnSorter columnSorter = new ListViewColumnSorter();
        /// <summary>
        /// The plugin list handed to the client dialog as its choices; it is replaced only through
        /// the PacsPlugins setter.
        /// </summary>
        IList<IPACSPluginConfig> pacsPlugins = new List<IPACSPluginConfig>();

        public IdPublishConfig()
        {
            InitializeComponent();
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
            listViewClients.ListViewItemSorter = columnSorter;

            // CheckedChanged fires only when the value changes, so this call is what first
            // disables the TLS fields to match the unchecked TLS box.
            checkBoxUseSsl_CheckedChanged(null, null);
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(null)]
        public IList<IPACSPluginConfig> PacsPlugins
        {
            // The getter returns a new list, so callers that change it do not change the choices
            // the dialog sees.
            get { return new List<IPACSPluginConfig>(pacsPlugins); }

            set
            {
                // A null value leaves the list cleared and empty; anything else replaces it with a
                // new list holding the same items.
                pacsPlugins.Clear();

                if (value != null)
                {
                    pacsPlugins = new List<IPACSPluginConfig>(value);
                }
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(false)]
        public bool EnableIdPublish
        {
            get { return checkBoxEnable.Checked; }
            // The handler is called directly because assigning the value the box already has
            // raises no CheckedChanged, so this keeps the enabled states in step either way.
            set { checkBoxEnable.Checked = value; checkBoxEnable_CheckedChanged(null, null); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int Port
        {
            // Empty text, which the digit filter still allows, and values too large for int
            // read as 0, as the PACS Service port does.
            get { int port; int.TryParse(textBoxPort.Text, out port); return port; }
            set { textBoxPort.Text = value.ToString(); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(false)]
        public bool UseSsl
        {
            get { return checkBoxTls.Checked; }
            // Unlike EnableIdPublish, this relies on CheckedChanged, so the TLS fields update only
            // when the value actually changes.
            set { checkBoxTls.Checked = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(null)]
        public IList<ISdkClient> Clients
        {
            get
            {
                // Clients come out in the list's current display order, so sorting by a column
                // also reorders this list and the CSV export.
                IList<ISdkClient> clients = new List<ISdkClient>();

                foreach (ListViewItem lvi in listViewClients.Items)
                {
                    clients.Add((ISdkClient)lvi.Tag);
                }
                return clients;
            }
            set
            {
                // A null value leaves the current rows untouched rather than clearing them.
                if(value == null)
                {
                    return;
                }
                listViewClients.Items.Clear();
                foreach (ISdkClient c in value)
                {
                    // Each client is wrapped in a new SdkClient built from it, and AddClient drops
                    // any later client whose IP address matches an earlier one.
                    AddClient(new SdkClient(c));
                }
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(null)]
        public string SslCertificate
        {
            get { return textBoxTlsKey.Text; }
            set { textBoxTlsKey.Text = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(null)]
        public string SslPassword
        {
            get { return textBoxKeyPassword.Text; }
            set { textBoxKeyPassword.Text = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(false)]
        public bool RequireClientCert
        {
            get { return checkBoxRequireClientCert.Checked; }
            set { checkBoxRequireClientCert.Checked = value; }
        }

        /// <summary>
        /// Disabling a group box also disables every control inside it, whatever their own Enabled
        /// values are.
        /// </summary>
        private void checkBoxEnable_CheckedChanged(object sender, EventArgs e)
        {
            // Refreshes Modify and Remove from the current selection before the groups are
            // switched.
            listViewClients_SelectedIndexChanged(null, null);

            textBoxPort.Enabled = checkBoxEnable.Checked;
            idPublishTlsOptionsGroupBox.Enabled = checkBoxEnable.Checked;
            idPublishClientsGroupBox.Enabled = checkBoxEnable.Checked;
        }
        /// <summary>
        /// Removes the first non-digit it finds. Setting Text raises this handler again, so the
        /// remaining non-digits go one per pass: "8a0b" becomes "80b" and then "80". The caret is
        /// then moved to the end of the text.
        /// </summary>
        private void textBoxPort_TextChanged(object sender, EventArgs e)
        {
            string s = textBoxPort.Text;

            for (int i=0; i<s.Length; i++)
            {
                if (!Char.IsNumber(s, i))
                {
                    textBoxPort.Text = s.Remove(i, 1);
                    textBoxPort.Select(textBoxPort.Text.Length, 0);
                    return;
                }
            }
        }

        /// <summary>
        /// Used both to add new rows and to refresh edited ones, because an edited client is the
        /// same object as its row's Tag.
        /// </summary>
        private void AddClient(ISdkClient client)
        {
            ListViewItem lvi = null;
            foreach (ListViewItem item in listViewClients.Items)
            {
                // This is a reference comparison, so it finds only the very object stored in a
                // row, never a different client with equal values.
                if (client == item.Tag)
                {
                    lvi = item;
                    lvi.Text = client.IPAddress;
                    lvi.SubItems[1].Text = client.Description;

                    break;
                }
            }

            if (lvi == null)
            {
                // The case-insensitive IP check runs only for clients that are not already listed,
                // so an edit that gives a row the same IP as another row is not refused here.
                foreach (ListViewItem item in listViewClients.Items)
                {
                    if (item.Text.Equals(client.IPAddress, StringComparison.OrdinalIgnoreCase))
                    {
                        // Ignore duplicate.
                        return;
                    }
                }
            }

            if (lvi == null)
            {
                lvi = listViewClients.Items.Add(client.IPAddress);
                lvi.SubItems.Add(client.Description);
            }
            // Set on both paths so that the Tag always refers to the client shown in the row.
            lvi.Tag = client;
        }
        private void buttonAdd_Click(object sender, EventArgs e)
        {
            AddUpdateClient(new SdkClient());
        }

        /// <summary>
        /// The dialog is filled from the client and, on OK only, its values are written back into
        /// that same object, which AddClient then adds or refreshes. On cancel the client is left
        /// unchanged. A new client whose IP is already listed is dropped without a message.
        /// </summary>
        private void AddUpdateClient(ISdkClient client)
        {
            AddSdkClient dlg = new AddSdkClient(new string[] { "" }, false, false, false);

            dlg.AvailablePacsPlugins = pacsPlugins;
            dlg.IPAddress = client.IPAddress;
            dlg.Description = client.Description;
            dlg.PacsPlugin = client.PACS;

            if (dlg.ShowDialog(this) == DialogResult.OK)
            {
                client.IPAddress = dlg.IPAddress;
                client.Description = dlg.Description;
                client.PACS = dlg.PacsPlugin;
                AddClient(client);
            }
            dlg.Dispose();
        }
        private void buttonRemove_Click(object sender, EventArgs e)
        {
            // Clients reads rows directly, so removing a row removes that client from the saved
            // settings.
            foreach (ListViewItem lvi in listViewClients.SelectedItems)
            {
                lvi.Remove();
            }
        }

        private void listViewClients_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Modify acts on the first selected row, so both buttons need at least one selected
            // row.
            buttonRemove.Enabled = listViewClients.SelectedIndices.Count > 0;
            buttonModify.Enabled = buttonRemove.Enabled;
        }

        private void listViewClients_ColumnClick(object sender, ColumnClickEventArgs e)
        {
            // Clicking the sorted column again flips the order. Clicking another column sorts it
            // ascending, so two clicks on "IP Address" give ascending and then descending order.
            if (e.Column == columnSorter.SortColumn)
            {
                columnSorter.Order = columnSorter.Order == SortOrder.Ascending ? SortOrder.Descending : SortOrder.Ascending;
            }
            else
            {
                columnSorter.SortColumn = e.Column;
                columnSorter.Order = SortOrder.Ascending;
            }

            listViewClients.Sort();
        }

        /// <summary>
        /// These controls sit inside the TLS group, which checkBoxEnable can disable as a whole,
        /// whatever this box says.
        /// </summary>
        private void checkBoxUseSsl_CheckedChanged(object sender, EventArgs e)
        {
            textBoxTlsKey.Enabled = checkBoxTls.Checked;
            textBoxKeyPassword.Enabled = checkBoxTls.Checked;
            buttonBrowse.Enabled = checkBoxTls.Checked;
            buttonGenerate.Enabled = checkBoxTls.Checked;
            checkBoxRequireClientCert.Enabled = checkBoxTls.Checked;
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.Filter = @"Key pair bundle (*.pfx,*.p12)|*.pfx;*.p12|Certificate|*.cer;*.crt";

            // An existing path opens the dialog on that file; any other text opens it in the certs
            // folder under the application directory, which is created if missing.
            if (File.Exists(textBoxTlsKey.Text))
            {
                fileDialog.FileName = textBoxTlsKey.Text;
            }
            else
            {
                fileDialog.InitialDirectory = Path.Combine(AppFramework.ApplicationDirectory, "certs");
                if (!Directory.Exists(fileDialog.InitialDirectory))
                {
                    Directory.CreateDirectory(fileDialog.InitialDirectory);
                }
            }

            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                // Check if a certificate is selected and the private key is in a separate file
                if (fileDialog.FilterIndex == 2)
                {
                    // For example, C:\certs\server.crt needs C:\certs\server.key; if it is
                    // missing, a message is shown and the key path is left as it was.
                    if (!File.Exists(Path.ChangeExtension(fileDialog.FileName, @"key")))
                    {
                        WindowUtils.ShowInfoMessage("Missing key", "When choosing a certificate, the corresponding private key must exist in the same directory and have the same base file name with a .key file extension.");
                        return;
                    }
                }
                textBoxTlsKey.Text = fileDialog.FileName;
            }
        }

        private void buttonGenerate_Click(object sender, EventArgs e)
        {
            GenerateKeyForm form = new GenerateKeyForm();
            form.ShowDialog();
            // An empty KeyFile, as when the form is closed without a key, leaves both the key path
            // and the password unchanged.
            if (!string.IsNullOrEmpty(form.KeyFile))
            {
                textBoxTlsKey.Text = form.KeyFile;
                textBoxKeyPassword.Text = form.KeyPassword;
            }
            form.Dispose();
        }

        private void buttonModify_Click(object sender, EventArgs e)
        {
            // SelectedItems[0] is the first selected row; listViewClients_SelectedIndexChanged
            // enables this button only when at least one row is selected.
            AddUpdateClient((ISdkClient)listViewClients.SelectedItems[0].Tag);
        }

        private void listViewClients_ItemActivate(object sender, EventArgs e)
        {
            // Activating a row (double-click or Enter) opens it for editing just like the Modify
            // button.
            buttonModify_Click(sender, e);
        }

        private void exportIdPublishClientsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            SaveFileDialog fileDialog = new SaveFileDialog();
            fileDialog.Filter = @"CSV Files (*.csv)|*.csv";
            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    // FileMode.Create replaces any file already at that path.
                    using (FileStream stream = new FileStream(fileDialog.FileName, FileMode.Create))
                    {
                        using (StreamWriter writer = new StreamWriter(stream))
                        {
                            // The columns are written in the same order that the import reads
                            // them: description, IP address, then PACS.
                            writer.WriteLine("Description,IPAddress,PACS");
                            foreach (ListViewItem item in listViewClients.Items)
                            {
                                ISdkClient client = (ISdkClient)item.Tag;
                                // Every value is wrapped in double quotes, and null values become
                                // empty strings, so each row has three fields.
                                writer.WriteLine("\"{0}\",\"{1}\",\"{2}\"",
                                    client.Description ?? String.Empty,
                                    client.IPAddress ?? String.Empty,
                                    client.PACS ?? String.Empty);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while opening or writing the file is shown in a message box
                    // instead of being thrown.
                    MessageBox.Show(ex.Message, "Export Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        private void importIdPublishClientsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.Filter = @"CSV Files (*.csv)|*.csv";
            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    using (FileStream stream = new FileStream(fileDialog.FileName, FileMode.Open))
                    {
                        IList<ISdkClient> clients = new List<ISdkClient>();
                        using (StreamReader reader = new StreamReader(stream))
                        {
                            // Ignore the header
                            if (reader.ReadLine() == null)
                            {
                                // An empty file ends the import and leaves the current client list
                                // unchanged.
                                return; 
                            }

                            var csv = new SimpleCsvParser(reader);
                            string[] glassFields;
                            while((glassFields = csv.Read()) != null)
                            {
                                // Lines are split on commas outside quotes, and quotes are then trimmed from
                                // each end of each field. Lines with fewer than three fields are
                                // skipped, and fields after the third are ignored.
                                if (glassFields.Length >= 3)
                                {
                                    for (int i = 0; i < glassFields.Length; ++i)
                                    {
                                        glassFields[i] = glassFields[i].TrimStart('"').TrimEnd('"');
                                    }

                                    ISdkClient client = new SdkClient();

                                    client.Description = glassFields[0];
                                    client.IPAddress = glassFields[1];
                                    client.PACS = glassFields[2];

                                    clients.Add(client);
                                }
                            }
                        }
                        // The list is cleared only after the whole file has been parsed, so a read
                        // error leaves the old clients in place. A row whose IP matches an earlier
                        // row, ignoring case, is dropped by AddClient.
                        listViewClients.Items.Clear();
                        foreach (ISdkClient client in clients)
                        {
                            AddClient(client);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Import errors are reported with WindowUtils rather than with the MessageBox
                    // that export uses.
                    WindowUtils.ShowInfoMessage("Import Error", ex.Message);
                }
            }
        }

        /// <summary>
        /// While the menu is open, F1 on this control shows the context-menu help page under the
        /// HelpNamespace set in the constructor.
        /// </summary>
        private void idPublishClientsContextMenuStrip_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            helpProvider.SetHelpKeyword(this, "Form-Server-Configuration-IDPublisher-Tab-Context-Menu.html");
            helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            helpProvider.SetShowHelp(this, true);
        }

        private void idPublishClientsContextMenuStrip_Closing(object sender, ToolStripDropDownClosingEventArgs e)
        {
            // Once the menu closes, F1 goes back to the general IDPublisher tab page.
            helpProvider.SetHelpKeyword(this, "IDPublisher-Tab.html");
            helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            helpProvider.SetShowHelp(this, true);
        }
    }
}
