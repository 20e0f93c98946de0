/*
 * Edits door-control options: one checkbox turns the feature on, one turns it on after
 * registration, one prompts the operator, and a list holds Wiegand converters. The
 * DoorControlOptions setter resets every control and fills them from an options object, and the
 * getter builds a new options object from whatever the controls show. Add and Modify open a
 * WiegandConverterForm dialog with this control's framework, licensing and hide-registration
 * settings, and store a SimpleWiegandConverter built from the dialog's result in the row's Tag.
 * Every user change ends in DoControlSensitivity, which enables or disables the other controls
 * from the main checkbox and the selection count.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Application.Framework.DoorControl;

namespace Evsator.Applications.Verification.Config_controls {
    /// <summary>
    /// Configuration tab for the pivCLASS Verification application
    /// </summary>
    public partial class PassageConfig : UserControl {

        /// <summary>
        /// Only handed on to each converter dialog; nothing in this control reads it otherwise.
        /// </summary>
        private IApplicationFramework applicationFramework;
        /// <summary>
        /// Only forwarded to the converter dialogs opened by Add and Modify.
        /// </summary>
        private bool enforceLicensing;

        /// <summary>
        /// Gets or sets a reference to the application framework
        /// </summary>
        /// <value>An instance of one of the ApplicationFramework classes</value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework {
            get {
                return applicationFramework;
            }
            set {
                applicationFramework = value;
            }
        }

        /// <summary>
        /// Gets or sets the Passage configuration object
        /// </summary>
        /// <value>An instance of an IDoorControlOptions implementation</value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IDoorControlOptions DoorControlOptions {
            // Builds a new object on every read. The registration flag is true only when the main
            // checkbox is checked too, so a checked registration box under an unchecked main box
            // gives false.
            get {
                IDoorControlOptions doorControlOptions = new SimpleDoorControlOptions();

                doorControlOptions.PromptOperator = this.promptOperatorCheckBox.Checked;
                doorControlOptions.UseDoorControl = this.usePassageOptionCheckBox.Checked;
                doorControlOptions.UseDoorControlInRegistrationMode =
                    this.usePassageOptionCheckBox.Checked && this.usePassageAfterRegistrationCheckBox.Checked;

                foreach (ListViewItem listItem in this.listView.Items) {
                     // Every row gets a converter in its Tag from the setter, Add or Modify, so
                     // the cast holds. The list sorts ascending by row text, so converters come
                     // out in Description order.
                     doorControlOptions.WiegandConverters.Add((IWiegandConverter) listItem.Tag);
                }

                return doorControlOptions;
            }
            set {

                // Resetting first means a null value leaves the control unchecked and empty rather
                // than holding the previous options.
                this.promptOperatorCheckBox.Checked = false;
                this.usePassageAfterRegistrationCheckBox.Checked = false;
                this.usePassageOptionCheckBox.Checked = false;
                this.listView.Items.Clear();

                if (value == null) {
                    return;
                }

                this.promptOperatorCheckBox.Checked = value.PromptOperator;
                this.usePassageOptionCheckBox.Checked = value.UseDoorControl;
                // Mirrors the getter: the registration box is shown checked only when door control
                // itself is on.
                this.usePassageAfterRegistrationCheckBox.Checked = value.UseDoorControl && value.UseDoorControlInRegistrationMode;

                // Each row gets six cells in column-header order: description, address, port,
                // FASC-N format, default format, and "Yes"/"No" for encryption.
                foreach (IWiegandConverter converter in value.WiegandConverters) {
                    ListViewItem listItem = new ListViewItem();

                    listItem.Checked = converter.Selected;
                    listItem.Text = converter.Description;
                    listItem.SubItems.Add(converter.Address);
                    listItem.SubItems.Add(converter.PortNumber.ToString());
                    listItem.SubItems.Add(converter.FascnFormat);
                    listItem.SubItems.Add(converter.DefaultFormat);
                    listItem.SubItems.Add(converter.Encrypt ? "Yes" : "No");
                    listItem.Tag = converter;

                    this.listView.Items.Add(listItem);
                }

                // The checkbox handlers also call this, but they run only when a state really
                // changes; the direct call covers a load where none did.
                DoControlSensitivity();
            }
        }

        /// <summary>
        /// Use to hide the "Use Passage after registration" option
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool HideRegistrationOptions {
            get {
                return !usePassageAfterRegistrationCheckBox.Visible;
            }
            set {
                usePassageAfterRegistrationCheckBox.Visible = !value;
            }
        }

        /// <summary>
        /// Gets or sets whether applets should enforce license checks
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnforceLicensing {
            get {
                return enforceLicensing;
            }
            set {
                enforceLicensing = value;
            }
        }

        /// <summary>
        /// The F1 topic keyword for the inner layout panel is set in InitializeComponent, so help
        /// needs only this namespace to resolve.
        /// </summary>
        public PassageConfig() {
            InitializeComponent();

            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        private void addButton_Click(object sender, EventArgs e) {

            // Defaults for a new converter: port 10001, delay 1, selected, no encryption, and
            // empty address, description and key.
            IWiegandConverter converter = new SimpleWiegandConverter();
            converter.Address = string.Empty;
            converter.Delay = 1;
            converter.Description = string.Empty;
            converter.PortNumber = 10001;
            converter.Selected = true;
            converter.Encrypt = false;
            converter.EncryptionKey = string.Empty;

            WiegandConverterForm form = new WiegandConverterForm();
            form.ApplicationFramework = this.applicationFramework;
            form.EnforceLicensing = enforceLicensing;
            form.HideRegistrationOptions = HideRegistrationOptions;
            
            form.WiegandConverter = converter;
            // On any result other than OK nothing is added; the dialog is disposed either way.
            if (form.ShowDialog() == DialogResult.OK) {

                converter = form.WiegandConverter;

                ListViewItem listItem = new ListViewItem();
                listItem.Checked = converter.Selected;
                // The new row starts checked if the converter is selected, and selected so Modify
                // and Delete apply to it at once.
                listItem.Selected = true;

                listItem.Text = converter.Description;
                listItem.SubItems.Add(converter.Address);
                listItem.SubItems.Add(converter.PortNumber.ToString());
                listItem.SubItems.Add(converter.FascnFormat);
                listItem.SubItems.Add(converter.DefaultFormat);
                listItem.SubItems.Add(converter.Encrypt ? "Yes" : "No");
                listItem.Tag = new SimpleWiegandConverter(converter);

                this.listView.Items.Add(listItem);
            }
            form.Dispose();

            this.DoControlSensitivity();
        }

        private void modifyButton_Click(object sender, EventArgs e) {
            if (listView.SelectedIndices.Count != 1) {
                return;
            }

            ListViewItem listItem = listView.Items[listView.SelectedIndices[0]];

            WiegandConverterForm form = new WiegandConverterForm();
            form.ApplicationFramework = this.applicationFramework;
            form.EnforceLicensing = enforceLicensing;
            form.HideRegistrationOptions = HideRegistrationOptions;
            
            // The dialog gets the row's own Tag object; on OK the Tag is replaced with a
            // SimpleWiegandConverter built from the dialog's result.
            form.WiegandConverter = (IWiegandConverter) listItem.Tag;
            if (form.ShowDialog() == DialogResult.OK) {
                IWiegandConverter converter = form.WiegandConverter;

                // Clearing first keeps the row at six cells; without it the five Adds would append
                // after the old cells.
                listItem.SubItems.Clear();
                listItem.Checked = converter.Selected;
                listItem.Text = converter.Description;
                listItem.SubItems.Add(converter.Address);
                listItem.SubItems.Add(converter.PortNumber.ToString());
                listItem.SubItems.Add(converter.FascnFormat);
                listItem.SubItems.Add(converter.DefaultFormat);
                listItem.SubItems.Add(converter.Encrypt ? "Yes" : "No");
                listItem.Tag = new SimpleWiegandConverter(converter);
            }
            form.Dispose();

            this.DoControlSensitivity();
        }

        private void deleteButton_Click(object sender, EventArgs e) {
            // Rows are gathered first and removed afterwards, because removing during the loop
            // would shift the SelectedIndices being enumerated.
            IList<ListViewItem> itemsToDelete = new List<ListViewItem>();

            foreach (int selectedIndex in this.listView.SelectedIndices) {
                itemsToDelete.Add(this.listView.Items[selectedIndex]);
            }

            foreach (ListViewItem itemToDelete in itemsToDelete) {
                this.listView.Items.Remove(itemToDelete);
            }

            this.DoControlSensitivity();
        }

        private void usePassageOptionCheckBox_CheckStateChanged(object sender, EventArgs e) {
            DoControlSensitivity();
        }

        private void usePassageAfterRegistrationCheckBox_CheckStateChanged(object sender, EventArgs e) {
            DoControlSensitivity();
        }

        /// <summary>
        /// Keeps at most one row checked and each Tag's Selected flag in step with its checkbox.
        /// Example: A is checked and the user checks B; B.Selected becomes true, then unchecking A
        /// raises this event for A with Unchecked, which sets A.Selected false and goes no further.
        /// </summary>
        private void listView_ItemCheck(object sender, ItemCheckEventArgs e) {
            ((IWiegandConverter)this.listView.Items[e.Index].Tag).Selected = e.NewValue == CheckState.Checked;

            if (e.NewValue == CheckState.Checked) {
                foreach (ListViewItem listItem in this.listView.Items) {
                    if (listItem.Index != e.Index && listItem.Checked) {
                        listItem.Checked = false;
                    }
                }
            }
        }

        private void listView_SelectedIndexChanged(object sender, EventArgs e) {
            DoControlSensitivity();
        }

        /// <summary>
        /// With the main checkbox unchecked, everything below it is disabled. When it is checked,
        /// Delete needs at least one selected row and Modify exactly one: with two rows selected,
        /// Add and Delete are enabled and Modify is not.
        /// </summary>
        private void DoControlSensitivity() {
            this.addButton.Enabled = this.usePassageOptionCheckBox.Checked;
            this.deleteButton.Enabled = this.usePassageOptionCheckBox.Checked && this.listView.SelectedIndices.Count != 0;
            this.modifyButton.Enabled = this.usePassageOptionCheckBox.Checked && this.listView.SelectedIndices.Count == 1;
            this.promptOperatorCheckBox.Enabled = this.usePassageOptionCheckBox.Checked;
            this.usePassageAfterRegistrationCheckBox.Enabled = this.usePassageOptionCheckBox.Checked;
            this.listView.Enabled = this.usePassageOptionCheckBox.Checked;
        }
    }
}
