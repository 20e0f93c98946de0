/*
 * Edits a list of assurance profiles in a WinForms user control. The list view's items carry each
 * profile in their Tag, and the AssuranceProfiles property reads and replaces that collection.
 * Selecting a row loads a profile into the editor through the AssuranceProfile property. Changes
 * made in the editor are written back to that row at once. When no row is selected, the editor
 * holds a fresh profile that Create appends as a new row. Every edit handler ends with
 * DoControlSensitivity, which enables controls and shows the security level for the current
 * selection.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification.Properties;

namespace Evsator.Applications.Verification.Config_controls
{
    /// <summary>
    /// Javelin configuration assurance profile management
    /// </summary>
    public partial class AssuranceProfilesControl : UserControl
    {
        /// <summary>
        /// Working profile shown in the editor, or null while several rows are selected; the edit
        /// handlers treat null as "ignore input".
        /// </summary>
        private IAssuranceProfile mAssuranceProfile;

        /// <summary>
        /// Assurance profile management constructor
        /// </summary>
        public AssuranceProfilesControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Used only by the remove handler, to reach the configured panels and their readers; when
        /// it is null, removal does nothing.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework { get; set; }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        internal IAssuranceProfile AssuranceProfile
        {
            // Returns the editor's own object, not the list row's Tag, so changes made through it
            // reach the list only when ApplyAssuranceProfileChanges runs.
            get { return mAssuranceProfile; }
            set
            {
                // Clearing the field first makes the ItemChecked, TextChanged and CheckedChanged
                // handlers raised by the assignments below see a null profile and skip writing
                // back, so loading a profile cannot overwrite it or re-apply it to the list.
                mAssuranceProfile = null;
                assuranceProfileIdTextBox.Text = (value != null) ? Convert.ToString(value.ID) : string.Empty;
                descriptionTextBox.Text = (value != null) ? value.Name : string.Empty;
                // With a null value every feature box is unchecked, because each condition
                // short-circuits to false.
                GetAssuranceProfileFeatureListViewItem("CHECK_TWIC_CANCELED_CARD_LIST").Checked = value != null && value.PerformCCLCheck;
                GetAssuranceProfileFeatureListViewItem("MATCH_FINGERPRINT").Checked = value != null && value.PerformFingerprintMatch;
                GetAssuranceProfileFeatureListViewItem("PERFORM_CAK_AUTHENTICATION").Checked = value != null && value.PerformPkiCak;
                GetAssuranceProfileFeatureListViewItem("PERFORM_PIV_AUTHENTICATION").Checked = value != null && value.PerformPkiAuth;
                GetAssuranceProfileFeatureListViewItem("PERFORM_SM_AUTHENTICATION").Checked = value != null && value.PerformSecureMessagingAuth;
                GetAssuranceProfileFeatureListViewItem("PIN_TO_PACS").Checked = value != null && value.PinToPacs;
                GetAssuranceProfileFeatureListViewItem("REQUIRE_REGISTRATION").Checked = value != null && value.RequireRegisteredCard;
                GetAssuranceProfileFeatureListViewItem("REQUIRE_TWIC").Checked = value != null && value.RequireTwic;
                GetAssuranceProfileFeatureListViewItem("SM_TO_CAK_FALLBACK").Checked = value != null && value.UseSecureMessagingCAKFallback;
                GetAssuranceProfileFeatureListViewItem("VALIDATE_CAK_CERTIFICATE").Checked = value != null && value.ValidateCardAuthCert;
                GetAssuranceProfileFeatureListViewItem("VALIDATE_CHUID_SIGNATURE_CERTIFICATE").Checked = value != null && value.ValidateChuidSigCert;
                GetAssuranceProfileFeatureListViewItem("VALIDATE_FINGERPRINT_TEMPLATE_SIGNATURE_CERTIFICATE").Checked = value != null && value.ValidateFingerprintTemplateSigCert;
                GetAssuranceProfileFeatureListViewItem("VALIDATE_PIV_CERTIFICATE").Checked = value != null && value.ValidatePivAuthCert;
                GetAssuranceProfileFeatureListViewItem("VALIDATE_SM_CERTIFICATE").Checked = value != null && value.ValidateSecureMessagingSigCert;
                GetAssuranceProfileFeatureListViewItem("VERIFY_CHUID").Checked = value != null && value.VerifyChuid;
                GetAssuranceProfileFeatureListViewItem("VERIFY_FINGERPRINT_TEMPLATE").Checked = value != null && value.VerifyFingerprintTemplate;
                GetAssuranceProfileFeatureListViewItem("VERIFY_PIN").Checked = value != null && value.VerifyPin;
                visibleCheckBox.Checked = value != null && value.Visible;
                // The field is assigned last and gets a new AssuranceProfile built from value, not
                // the instance passed in, so edits do not touch the caller's object directly.
                mAssuranceProfile = value != null ? new AssuranceProfile(value) : null;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IAssuranceProfile> AssuranceProfiles
        {
            get
            {
                // Builds a new list on each call, so changing the returned list does not change
                // the view; rows whose Tag is not an IAssuranceProfile are skipped.
                var assuranceProfiles = new List<IAssuranceProfile>();
                foreach (var listViewItem in assuranceProfilesListView.Items)
                {
                    var assuranceProfile = ((ListViewItem)listViewItem).Tag as IAssuranceProfile;
                    if (assuranceProfile != null)
                    {
                        assuranceProfiles.Add(assuranceProfile);
                    }
                }
                return assuranceProfiles;
            }
            set
            {
                // BeginUpdate and Clear run before the try, and EndUpdate sits in the finally, so
                // even the early return for null leaves the view empty and redraw enabled.
                assuranceProfilesListView.BeginUpdate();
                assuranceProfilesListView.Items.Clear();
                try
                {
                    if (value == null)
                    {
                        return;
                    }
                    foreach (var assuranceProfile in value)
                    {
                        // Left-padding to three characters makes the view's ascending text sort
                        // follow numeric order for IDs up to three digits, e.g. 5 becomes "  5"
                        // and sorts before " 50" and "100".
                        var ids = Convert.ToString(assuranceProfile.ID).PadLeft(3);
                        var securityLevel = GetAssuranceProfileSecurityLevel(assuranceProfile);
                        var assuranceProfileItem = new ListViewItem(ids);
                        assuranceProfileItem.SubItems.Add(assuranceProfile.Visible ? "Yes" : "No");
                        assuranceProfileItem.SubItems.Add(securityLevel);
                        assuranceProfileItem.SubItems.Add(assuranceProfile.Name);
                        assuranceProfileItem.Tag = assuranceProfile;
                        // Profiles with no security factors are drawn in the inactive caption
                        // color.
                        assuranceProfileItem.ForeColor = assuranceProfile.FactorCount == 0 ? SystemColors.InactiveCaption : SystemColors.WindowText;
                        assuranceProfilesListView.Items.Add(assuranceProfileItem);
                    }
                }
                finally
                {
                    assuranceProfilesListView.EndUpdate();
                }
            }
        }

        private void assuranceProfileFeaturesListView_ItemChecked(object sender, ItemCheckedEventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            // A null profile means several rows are selected or the setter is loading values, so
            // the check change is not recorded.
            if (AssuranceProfile != null)
            {
                // The tag is trimmed and upper-cased to match the designer's feature tags; any
                // unmatched tag changes nothing, but the apply and refresh below still run.
                switch (Convert.ToString(e.Item.Tag).Trim().ToUpper())
                {
                    case "CHECK_TWIC_CANCELED_CARD_LIST":
                        AssuranceProfile.PerformCCLCheck = e.Item.Checked;
                        break;
                    case "MATCH_FINGERPRINT":
                        AssuranceProfile.PerformFingerprintMatch = e.Item.Checked;
                        break;
                    case "PERFORM_CAK_AUTHENTICATION":
                        AssuranceProfile.PerformPkiCak = e.Item.Checked;
                        break;
                    case "PERFORM_PIV_AUTHENTICATION":
                        AssuranceProfile.PerformPkiAuth = e.Item.Checked;
                        break;
                    case "PERFORM_SM_AUTHENTICATION":
                        AssuranceProfile.PerformSecureMessagingAuth = e.Item.Checked;
                        break;
                    case "PIN_TO_PACS":
                        AssuranceProfile.PinToPacs = e.Item.Checked;
                        break;
                    case "REQUIRE_REGISTRATION":
                        AssuranceProfile.RequireRegisteredCard = e.Item.Checked;
                        break;
                    case "REQUIRE_TWIC":
                        AssuranceProfile.RequireTwic = e.Item.Checked;
                        break;
                    case "SM_TO_CAK_FALLBACK":
                        AssuranceProfile.UseSecureMessagingCAKFallback = e.Item.Checked;
                        break;
                    case "VALIDATE_CAK_CERTIFICATE":
                        AssuranceProfile.ValidateCardAuthCert = e.Item.Checked;
                        break;
                    case "VALIDATE_CHUID_SIGNATURE_CERTIFICATE":
                        AssuranceProfile.ValidateChuidSigCert = e.Item.Checked;
                        break;
                    case "VALIDATE_FINGERPRINT_TEMPLATE_SIGNATURE_CERTIFICATE":
                        AssuranceProfile.ValidateFingerprintTemplateSigCert = e.Item.Checked;
                        break;
                    case "VALIDATE_PIV_CERTIFICATE":
                        AssuranceProfile.ValidatePivAuthCert = e.Item.Checked;
                        break;
                    case "VALIDATE_SM_CERTIFICATE":
                        AssuranceProfile.ValidateSecureMessagingSigCert = e.Item.Checked;
                        break;
                    case "VERIFY_CHUID":
                        AssuranceProfile.VerifyChuid = e.Item.Checked;
                        break;
                    case "VERIFY_FINGERPRINT_TEMPLATE":
                        AssuranceProfile.VerifyFingerprintTemplate = e.Item.Checked;
                        break;
                    case "VERIFY_PIN":
                        AssuranceProfile.VerifyPin = e.Item.Checked;
                        break;
                }
                // With exactly one row selected the edit goes straight into that row; with none
                // selected it stays pending in the editor until Create is pressed.
                if (assuranceProfilesListView.SelectedIndices.Count == 1)
                {
                    ApplyAssuranceProfileChanges();
                }
                DoControlSensitivity();
            }
        }

        private void assuranceProfilesListView_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            // No selection starts a new profile with the next free ID and an unused name; one row
            // loads that row's profile; several rows set null, which clears the editor and
            // disables editing through DoControlSensitivity.
            if (assuranceProfilesListView.SelectedIndices.Count == 0)
            {
                AssuranceProfile = new AssuranceProfile
                                       {
                                           ID = NewAssuranceProfileId,
                                           Name = NewAssuranceProfileName,
                                           Visible = true
                                       };
            }
            else if (assuranceProfilesListView.SelectedIndices.Count == 1)
            {
                AssuranceProfile = (IAssuranceProfile)assuranceProfilesListView.SelectedItems[0].Tag;
            }
            else
            {
                AssuranceProfile = null;
            }
            DoControlSensitivity();
        }

        private void clearButton_Click(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            // The handler is also called directly, because clearing an already empty selection
            // raises no event; this way the editor always resets to a fresh profile.
            assuranceProfilesListView.SelectedIndices.Clear();
            assuranceProfilesListView_SelectedIndexChanged(sender, EventArgs.Empty);
        }

        private void cloneAssuranceProfileToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            // Cloning needs exactly one selected row, which SelectedAssuranceProfile also requires
            // in order to return non-null.
            if (assuranceProfilesListView.SelectedItems.Count != 1)
            {
                return;
            }
            // The ID and name are computed before the clone's row is added, so they are unique
            // against the current rows; the clone is always editable even if its source is
            // read-only.
            var clone = new AssuranceProfile(SelectedAssuranceProfile)
                            {
                                ID = NewAssuranceProfileId,
                                IsReadonly = false,
                                Name = NewAssuranceProfileName
                            };
            assuranceProfilesListView.BeginUpdate();
            // Clearing the selection first leaves the clone's row as the only selected item once
            // it is added.
            assuranceProfilesListView.SelectedIndices.Clear();
            try
            {
                var ids = Convert.ToString(clone.ID).PadLeft(3);
                var securityLevel = GetAssuranceProfileSecurityLevel(clone);
                var assuranceProfileItem = new ListViewItem(ids);
                assuranceProfileItem.SubItems.Add(clone.Visible ? "Yes" : "No");
                assuranceProfileItem.SubItems.Add(securityLevel);
                assuranceProfileItem.SubItems.Add(clone.Name);
                assuranceProfileItem.ForeColor = clone.FactorCount == 0 ? SystemColors.InactiveCaption : SystemColors.WindowText;
                assuranceProfileItem.Selected = true;
                assuranceProfileItem.Tag = clone;
                assuranceProfilesListView.Items.Add(assuranceProfileItem);
            }
            finally
            {
                assuranceProfilesListView.EndUpdate();
            }
        }

        private void createButton_Click(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            // Only when nothing is selected does Apply add a new row; when a row is selected,
            // edits were already applied as they happened.
            if (assuranceProfilesListView.SelectedItems.Count == 0)
            {
                ApplyAssuranceProfileChanges();
            }
            DoControlSensitivity();
        }

        /// <summary>
        /// Apply edited assurance profile changes to the assurance profile list.
        /// </summary>
        internal void ApplyAssuranceProfileChanges()
        {
            // Also returns early when several rows are selected, because the editor profile is
            // then null.
            if (AssuranceProfile == null)
            {
                return;
            }
            // Exactly one selected row is updated in place; otherwise a new, detached ListViewItem
            // is filled and appended below.
            var selectedAssuranceProfileItem = assuranceProfilesListView.SelectedIndices.Count == 1 ? assuranceProfilesListView.SelectedItems[0] : null;
            assuranceProfilesListView.BeginUpdate();
            try
            {
                if (selectedAssuranceProfileItem == null)
                {
                    selectedAssuranceProfileItem = new ListViewItem();
                }
                var ids = Convert.ToString(AssuranceProfile.ID).PadLeft(3);
                var securityLevel = GetAssuranceProfileSecurityLevel(AssuranceProfile);
                selectedAssuranceProfileItem.Selected = true;
                // Subitems are rebuilt in column order: Visible, security level, description; the
                // ID column is written through Text after the rebuild.
                selectedAssuranceProfileItem.SubItems.Clear();
                selectedAssuranceProfileItem.SubItems.Add(AssuranceProfile.Visible ? "Yes" : "No");
                selectedAssuranceProfileItem.SubItems.Add(securityLevel);
                selectedAssuranceProfileItem.SubItems.Add(AssuranceProfile.Name);
                // The row gets a new AssuranceProfile object built from the editor's, rather than
                // the editor's instance itself.
                selectedAssuranceProfileItem.Tag = new AssuranceProfile(AssuranceProfile);
                selectedAssuranceProfileItem.Text = ids;
                // A detached item has no ListView, which marks it as a newly created row that
                // still has to be added.
                if (selectedAssuranceProfileItem.ListView == null)
                {
                    assuranceProfilesListView.Items.Add(selectedAssuranceProfileItem);
                }
            }
            finally
            {
                assuranceProfilesListView.EndUpdate();
            }
        }

        /// <summary>
        /// Assurance profile management sensitivity.
        /// </summary>
        public void DoControlSensitivity()
        {
            // Uses static object.Equals: with nothing selected the left side is null, so any
            // non-null editor profile counts as different; with both null they count as equal.
            var replacementControl = !Equals(SelectedAssuranceProfile, AssuranceProfile);
            // True if any selected profile is read-only; with no selection Count is zero, so this
            // is false.
            var readonlyProfilesSelected = SelectedAssuranceProfiles.Count(p => p.IsReadonly) > 0;
            // Reads createButton.Enabled before it is reassigned on the next line, so the orange
            // highlight follows the enabled state from the previous call.
            createButton.BackColor = createButton.Enabled && replacementControl ? Color.DarkOrange : SystemColors.Control;
            // Create needs no selection, a non-blank description and an editor profile that
            // differs from the selection.
            createButton.Enabled = assuranceProfilesListView.SelectedIndices.Count == 0 && descriptionTextBox.Text.Trim().Length != 0 && replacementControl;
            assuranceProfileIdLabel.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2;
            assuranceProfileIdTextBox.Enabled = false;
            visibleCheckBox.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2;
            descriptionLabel.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2;
            // Description and features are locked for multi-selection and for read-only profiles,
            // while the Visible box is locked only for multi-selection.
            descriptionTextBox.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2 && !readonlyProfilesSelected;
            assuranceProfileFeaturesLabel.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2;
            assuranceProfileFeaturesListView.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2 && !readonlyProfilesSelected;
            cloneAssuranceProfileToolStripMenuItem.Enabled = assuranceProfilesListView.SelectedIndices.Count == 1;
            removeAssuraceProfileToolStripMenuItem.Enabled = !readonlyProfilesSelected;
            securityLevelLabel.Enabled = assuranceProfilesListView.SelectedIndices.Count < 2;
            // With zero or several rows selected, SelectedAssuranceProfile is null and the level
            // comes from the checked feature boxes; after a multi-select the setter has cleared
            // them, so the label shows "Unrestricted" in gray.
            securityLevelValueLabel.BackColor = GetAssuranceProfileSecurityLevelBackColor(SelectedAssuranceProfile);
            securityLevelValueLabel.ForeColor = GetAssuranceProfileSecurityLevelForeColor(SelectedAssuranceProfile);
            securityLevelValueLabel.Text = GetAssuranceProfileSecurityLevel(SelectedAssuranceProfile);
        }

        /// <summary>
        /// Get feature list view item from assurance profile feature tag.
        /// </summary>
        internal ListViewItem GetAssuranceProfileFeatureListViewItem(string tag)
        {
            // Returns the first item whose trimmed Tag matches ignoring case, or null if none
            // does; callers dereference the result directly, so each tag they pass must exist in
            // the designer list.
            foreach (ListViewItem item in assuranceProfileFeaturesListView.Items)
            {
                if (string.Equals(Convert.ToString(item.Tag).Trim().ToUpper(), tag, StringComparison.OrdinalIgnoreCase))
                {
                    return item;
                }
            }
            return null;
        }

        internal string GetAssuranceProfileSecurityLevel(IAssuranceProfile assuranceProfile)
        {
            // A null profile falls back to counting the checked feature boxes. Example: Verify PIN
            // and Perform PIV Authentication checked gives 2, so the result is "Limited"; 0 or any
            // count above 3 gives "Unrestricted".
            switch (assuranceProfile != null ? assuranceProfile.FactorCount : SecurityFactorCount)
            {
                case 1:
                    return "Controlled";
                case 2:
                    return "Limited";
                case 3:
                    return "Exclusion";
                default:
                    return "Unrestricted";
            }
        }

        internal Color GetAssuranceProfileSecurityLevelBackColor(IAssuranceProfile assuranceProfile)
        {
            // Uses the same factor-count selection as GetAssuranceProfileSecurityLevel, so the
            // label's background matches its text: 1 green, 2 orange, 3 red, anything else gray.
            switch (assuranceProfile != null ? assuranceProfile.FactorCount : SecurityFactorCount)
            {
                case 1:
                    return Color.DarkSeaGreen;
                case 2:
                    return Color.Orange;
                case 3:
                    return Color.Red;
                default:
                    return Color.DarkGray;
            }
        }

        internal Color GetAssuranceProfileSecurityLevelForeColor(IAssuranceProfile assuranceProfile)
        {
            // Uses the same factor-count selection for the foreground, giving a darker shade of
            // each background color.
            switch (assuranceProfile != null ? assuranceProfile.FactorCount : SecurityFactorCount)
            {
                case 1:
                    return Color.SeaGreen;
                case 2:
                    return Color.DarkOrange;
                case 3:
                    return Color.DarkRed;
                default:
                    return Color.Gray;
            }
        }

        /// <summary>
        /// Get next available assurance profile ID.
        /// </summary>
        internal int NewAssuranceProfileId
        {
            get
            {
                // Takes the largest ID in the list and never returns less than 50. Example: an
                // empty list gives Max(0, 49) + 1 = 50, and IDs 12 and 72 give 73.
                var maxAssuranceProfileId = 0;
                foreach (var assuranceProfile in AssuranceProfiles)
                {
                    maxAssuranceProfileId = Math.Max(maxAssuranceProfileId, assuranceProfile.ID);
                }
                return Math.Max(maxAssuranceProfileId, 49) + 1;
            }
        }

        /// <summary>
        /// Get new assurance profile name.
        /// </summary>
        internal string NewAssuranceProfileName
        {
            get
            {
                // The case-insensitive keys mean "assurance profile #1" also blocks "Assurance
                // Profile #1".
                var usedNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (var assuranceProfile in AssuranceProfiles)
                {
                    usedNames[assuranceProfile.Name] = assuranceProfile.Name;
                }
                // Returns the first numbered name not in use, e.g. with #1 and #3 taken it returns
                // "Assurance Profile #2"; the loop ends because the list holds finitely many
                // names.
                for (int i = 1; ; i++)
                {
                    var name = "Assurance Profile #" + i;
                    if (!usedNames.ContainsKey(name))
                    {
                        return name;
                    }
                }
            }
        }

        /// <summary>
        /// Selected assurance profile.
        /// </summary>
        internal IAssuranceProfile SelectedAssuranceProfile
        {
            get
            {
                // Returns null for zero or several selected rows, which callers use to tell a
                // single selection from the other cases.
                if (assuranceProfilesListView.SelectedIndices.Count != 1)
                {
                    return null;
                }
                var assuranceProfile = (IAssuranceProfile)assuranceProfilesListView.SelectedItems[0].Tag;
                return assuranceProfile;
            }
        }

        /// <summary>
        /// Selected assurance profiles.
        /// </summary>
        internal IList<IAssuranceProfile> SelectedAssuranceProfiles
        {
            get
            {
                // Holds every selected row's Tag in selection order; the cast throws if a selected
                // row's Tag is not an IAssuranceProfile.
                var assuranceProfiles = new List<IAssuranceProfile>();
                foreach(ListViewItem assuranceProfileItem in assuranceProfilesListView.SelectedItems)
                {
                    assuranceProfiles.Add((IAssuranceProfile)assuranceProfileItem.Tag);
                }
                return assuranceProfiles;
            }
        }

        /// <summary>
        /// Get assurance profile security factor count
        /// </summary>
        internal int SecurityFactorCount
        {
            get
            {
                // Counts up to three factors from the feature boxes: PIN, fingerprint match, and
                // any one of CAK, PIV or SM authentication, which together count once. Example:
                // CAK and SM checked with nothing else gives 1.
                var securityLevelCount = 0;
                if (GetAssuranceProfileFeatureListViewItem("VERIFY_PIN").Checked)
                {
                    securityLevelCount++;
                }
                if (GetAssuranceProfileFeatureListViewItem("MATCH_FINGERPRINT").Checked)
                {
                    securityLevelCount++;
                }
                if (GetAssuranceProfileFeatureListViewItem("PERFORM_CAK_AUTHENTICATION").Checked || GetAssuranceProfileFeatureListViewItem("PERFORM_PIV_AUTHENTICATION").Checked || GetAssuranceProfileFeatureListViewItem("PERFORM_SM_AUTHENTICATION").Checked)
                {
                    securityLevelCount++;
                }
                return securityLevelCount;
            }
        }

        private void descriptionTextBox_TextChanged(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            if (AssuranceProfile != null)
            {
                // The stored name is trimmed, while the text box keeps whatever was typed.
                AssuranceProfile.Name = descriptionTextBox.Text.Trim();
                if (assuranceProfilesListView.SelectedIndices.Count == 1)
                {
                    ApplyAssuranceProfileChanges();
                }
                DoControlSensitivity();
            }
        }

        private void removeAssuraceProfileToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            // Each missing link in the configuration chain cancels the removal silently, and so
            // does an empty selection.
            if (ApplicationFramework == null)
            {
                return;
            }
            if (ApplicationFramework.Configuration == null)
            {
                return;
            }
            if (ApplicationFramework.Configuration.JavelinConfiguration == null)
            {
                return;
            }
            if (SelectedAssuranceProfiles.Count == 0)
            {
                return;
            }
            var selectedAssuranceProfileIds = new List<int>();
            foreach(IAssuranceProfile selectedAssuranceProfile in SelectedAssuranceProfiles)
            {
                selectedAssuranceProfileIds.Add(selectedAssuranceProfile.ID);
            }
            // Counts reader assignments rather than distinct profiles; any count above zero
            // triggers the confirmation prompt.
            var assuranceProfilesAssigned = 0;
            foreach(var panel in ApplicationFramework.Configuration.JavelinConfiguration.Panels)
            {
                foreach(var reader in panel.Readers)
                {
                    if (selectedAssuranceProfileIds.IndexOf(reader.AssuranceProfile) < 0)
                    {
                        continue;
                    }
                    assuranceProfilesAssigned++;
                }
            }
            // The prompt appears only when at least one reader uses a selected profile, and
            // answering No leaves both the readers and the list unchanged.
            if (assuranceProfilesAssigned != 0 && MessageBox.Show(this, "One or more selected assurance profile is presently assigned to a reader.  If you continue, the affected reader(s) will be assigned a default assurance profile.  Continue?", "Selected Assurance Profile(s) Assigned To Readers", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.No)
            {
                return;
            }
            foreach (var panel in ApplicationFramework.Configuration.JavelinConfiguration.Panels)
            {
                foreach (var reader in panel.Readers)
                {
                    if (selectedAssuranceProfileIds.IndexOf(reader.AssuranceProfile) < 0)
                    {
                        continue;
                    }
                    // Every reader that used a removed profile is set to profile 5 before the rows
                    // are removed.
                    reader.AssuranceProfile = 5;
                }
            }
            try
            {
                // BeginUpdate is inside the try, so EndUpdate in the finally always pairs with it.
                assuranceProfilesListView.BeginUpdate();
                foreach (var selectedItem in assuranceProfilesListView.SelectedItems)
                {
                    ((ListViewItem)selectedItem).Remove();
                }
            }
            finally
            {
                assuranceProfilesListView.EndUpdate();
            }
        }

        private void visibleCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            if (AssuranceProfile != null)
            {
                // Follows the same pattern as the other edit handlers: record the change in the
                // editor, push it into a single selected row, then refresh the controls.
                AssuranceProfile.Visible = visibleCheckBox.Checked;
                if (assuranceProfilesListView.SelectedIndices.Count == 1)
                {
                    ApplyAssuranceProfileChanges();
                }
                DoControlSensitivity();
            }
        }

        /// <summary>
        /// Lets ResizeColumns marshal itself onto the UI thread through Invoke.
        /// </summary>
        private delegate void ResizeColumnsDelegate();

        private void ResizeColumns()
        {
            if (DesignMode)
            {
                return;
            }
            // Skips resizing until the window handle exists, and also while the top-level form
            // does not hold focus.
            if (!IsHandleCreated)
            {
                return;
            }
            var parentForm = TopLevelControl as Form;
            if (parentForm != null)
            {
                if (!parentForm.ContainsFocus)
                {
                    return;
                }
            }
            // When called off the UI thread, the method re-runs itself on the UI thread and
            // returns.
            if (InvokeRequired)
            {
                Invoke(new ResizeColumnsDelegate(ResizeColumns));
                return;
            }
            // Gives the description column the space left after the other columns and a 32-pixel
            // margin, with a minimum of 80. Example: width 568 minus 32 minus 50, 50 and 100 gives
            // 336.
            var clientWidth = assuranceProfilesListView.ClientRectangle.Width - 32;
            foreach (ColumnHeader columnHeader in assuranceProfilesListView.Columns)
            {
                if (columnHeader == descriptionColumnHeader)
                {
                    continue;
                }
                clientWidth -= columnHeader.Width;
            }
            descriptionColumnHeader.Width = Math.Max(clientWidth, 80);
        }

        private void AssuranceProfilesControl_Load(object sender, EventArgs e)
        {
            if (DesignMode)
            {
                return;
            }
            var parentForm = TopLevelControl as Form;
            if (parentForm != null)
            {
                // Columns are resized again after each completed resize of the form, not on every
                // intermediate size change.
                parentForm.ResizeEnd += (o, args) => ResizeColumns();
            }
            ResizeColumns();
            // Calling the selection handler with no selection fills the editor with a fresh
            // profile and sets the initial control states.
            assuranceProfilesListView_SelectedIndexChanged(assuranceProfilesListView, EventArgs.Empty);
        }
    }
}
