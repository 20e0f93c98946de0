/*
 * Backs a modal dialog that collects a client's IP address, description, optional PACS plugin,
 * assurance profile, Wiegand format and reader licence count. The constructor fills the assurance
 * profile list and removes unwanted rows by hiding them, moving the lower rows up and shrinking
 * the form. Callers then set AvailablePacsPlugins before PacsPlugin, because PacsPlugin maps
 * between plugin descriptions shown in the list and plugin GUIDs through that list. Results are
 * read back through the properties after the dialog closes with OK or Cancel.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Config_controls {
    /// <summary>
    ///     Dialog that is used to add or modify clients in the SDK server's configuration
    /// </summary>
    public partial class AddSdkClient : Form {
        /// <summary>
        /// Copy of the plugins the caller supplied, disabled ones included; PacsPlugin searches it
        /// in both directions.
        /// </summary>
        private List<IPACSPluginConfig> availablePacsPlugins = new List<IPACSPluginConfig>();
        private IContainer components;
        private GroupBox clientDetailsGroupBox;
        private Button addButton;
        private Button cancelButton;
        private TextBox descriptionTextBox;
        private Label descriptionLabel;
        private Label ipAddressLabel;
        private TextBox ipAddressTextBox;
        private Label assuranceProfileLabel;
        private ComboBox assuranceProfileComboBox;
        private CheckBox javelinCheckBox;
        private NumericUpDown readerLicensesSpinBox;
        private Label readerLicensesLabel;
        private Label pacsPluginLabel;
        private ComboBox pacsPluginComboBox;
        private Label wiegandFormatLabel;
        private ComboBox wiegandFormatComboBox;
        private HelpProvider helpProvider;

        public AddSdkClient(IEnumerable<string> assuranceProfileNames, bool showAssuranceProfile, bool showPacsPlugin, bool showWiegandFormat) {
            InitializeComponent();
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
            foreach (string name in assuranceProfileNames) {
                assuranceProfileComboBox.Items.Add(name);
            }
            // With the designer sizes the offset is 21 + 3 + 3 = 27 pixels under default margins,
            // so every row below the PACS row moves up by that much and the form loses that much
            // height.
            if (!showPacsPlugin) {
                SuspendLayout();
                int shrinkOffset = pacsPluginComboBox.Height + clientDetailsGroupBox.Margin.Bottom + clientDetailsGroupBox.Margin.Top;
                Height -= shrinkOffset;
                assuranceProfileComboBox.Location = new System.Drawing.Point(assuranceProfileComboBox.Location.X, assuranceProfileComboBox.Location.Y - shrinkOffset);
                assuranceProfileLabel.Location = new System.Drawing.Point(assuranceProfileLabel.Location.X, assuranceProfileLabel.Location.Y - shrinkOffset);
                javelinCheckBox.Location = new System.Drawing.Point(javelinCheckBox.Location.X, javelinCheckBox.Location.Y - shrinkOffset);
                readerLicensesLabel.Location = new System.Drawing.Point(readerLicensesLabel.Location.X, readerLicensesLabel.Location.Y - shrinkOffset);
                readerLicensesSpinBox.Location = new System.Drawing.Point(readerLicensesSpinBox.Location.X, readerLicensesSpinBox.Location.Y - shrinkOffset);
                wiegandFormatComboBox.Location = new System.Drawing.Point(wiegandFormatComboBox.Location.X, wiegandFormatComboBox.Location.Y - shrinkOffset);
                wiegandFormatLabel.Location = new System.Drawing.Point(wiegandFormatLabel.Location.X, wiegandFormatLabel.Location.Y - shrinkOffset);
                pacsPluginComboBox.Visible = false;
                pacsPluginLabel.Visible = false;
                ResumeLayout();
            }
            // Either flag being false hides the whole block from the assurance profile row down to
            // reader licences. The offset spans from above the assurance combo to below the spin
            // box, e.g. 3 + 175 + 20 - 98 + 3 = 103 pixels; it is the same whether or not the PACS
            // row was removed first, since both Y values moved by the same amount.
            if (!showAssuranceProfile || !showWiegandFormat) {
                SuspendLayout();
                int shrinkOffset = readerLicensesSpinBox.Margin.Bottom + readerLicensesSpinBox.Location.Y + readerLicensesSpinBox.Height - assuranceProfileComboBox.Location.Y +
                                   assuranceProfileComboBox.Margin.Top;
                Height -= shrinkOffset;
                assuranceProfileLabel.Visible = false;
                assuranceProfileComboBox.Visible = false;
                wiegandFormatComboBox.Visible = false;
                wiegandFormatLabel.Visible = false;
                javelinCheckBox.Visible = false;
                readerLicensesLabel.Visible = false;
                readerLicensesSpinBox.Visible = false;
                ResumeLayout();
            }
        }

        /// <summary>
        /// Exposed as a one-based number: no selection reads as 0, and setting 0 clears the
        /// selection.
        /// </summary>
        public int AssuranceProfile {
            get { return assuranceProfileComboBox.SelectedIndex + 1; }
            set { assuranceProfileComboBox.SelectedIndex = value - 1; }
        }

        public string PivWiegandFormat {
            get { return wiegandFormatComboBox.SelectedItem as string; }
            set { wiegandFormatComboBox.SelectedItem = value; }
        }

        /// <summary>
        /// The getter hands out a copy, so changing the returned list does not change the dialog.
        /// </summary>
        public IList<IPACSPluginConfig> AvailablePacsPlugins {
            get { return new List<IPACSPluginConfig>(availablePacsPlugins); }
            set {
                availablePacsPlugins.Clear();
                if ((value != null) && (value.Count != 0)) {
                    availablePacsPlugins = new List<IPACSPluginConfig>(value);
                }
                pacsPluginComboBox.Items.Clear();
                // The leading blank entry lets the user pick no plugin, which PacsPlugin reads
                // back as null.
                pacsPluginComboBox.Items.Add(string.Empty);
                foreach (IPACSPluginConfig plugin in availablePacsPlugins) {
                    if (plugin.Enabled) {
                        pacsPluginComboBox.Items.Add(plugin.Description);
                    }
                }
            }
        }

        public string Description {
            get { return descriptionTextBox.Text; }
            set { descriptionTextBox.Text = value; }
        }

        public string IPAddress {
            get { return ipAddressTextBox.Text.Trim(); }
            set { ipAddressTextBox.Text = value; }
        }

        public bool IsJavelin {
            get { return javelinCheckBox.Checked; }
            set { javelinCheckBox.Checked = value; }
        }

        /// <summary>
        /// The getter turns the selected description back into a GUID by taking the first plugin
        /// with that description, so two plugins with the same description cannot be told apart.
        /// </summary>
        public string PacsPlugin {
            get {
                if ((pacsPluginComboBox.SelectedItem == null) || (pacsPluginComboBox.SelectedItem.ToString().Trim().Length == 0)) {
                    return null;
                }
                foreach (IPACSPluginConfig plugin in availablePacsPlugins) {
                    if (plugin.Description == pacsPluginComboBox.SelectedItem.ToString().Trim()) {
                        return plugin.GUID;
                    }
                }
                return null;
            }
            // Clears the selection first so an unknown GUID leaves nothing selected; if several
            // plugins share the GUID, the last one wins.
            set {
                pacsPluginComboBox.SelectedItem = null;
                foreach (IPACSPluginConfig plugin in availablePacsPlugins) {
                    if (plugin.GUID == value) {
                        pacsPluginComboBox.SelectedItem = plugin.Description;
                    }
                }
            }
        }

        public int ReaderLicenseLimit {
            get { return (int)readerLicensesSpinBox.Maximum; }
            set { readerLicensesSpinBox.Maximum = value; }
        }

        public int ReaderLicenses {
            // Without PKI at the door the count is fixed at 1, whatever the spin box shows.
            get { return IsJavelin ? System.Convert.ToInt32(readerLicensesSpinBox.Value) : 1; }
            set {
                // The maximum grows by the value rather than to it, e.g. maximum 100000 and value
                // 150000 gives 250000. A value below the minimum of 1 still throws when assigned.
                if (readerLicensesSpinBox.Maximum < value) {
                    readerLicensesSpinBox.Maximum += value;
                }
                readerLicensesSpinBox.Value = value;
            }
        }

        /// <summary>
        /// Reader licences and Wiegand format are mutually exclusive inputs: checking the box
        /// enables one and disables the other.
        /// </summary>
        private void checkBoxJavelin_CheckedChanged(object sender, System.EventArgs e) {
            readerLicensesSpinBox.Enabled = javelinCheckBox.Checked;
            wiegandFormatComboBox.Enabled = !javelinCheckBox.Checked;
        }

        private void AddSdkClient_Load(object sender, System.EventArgs e) {
            // Runs after the constructor has shrunk the form, so the user cannot resize it below
            // the reduced layout.
            MinimumSize = Size;
        }

        #region Member: Dispose

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">
        ///     true if managed resources should be disposed; otherwise, false.
        /// </param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion
    }
}
