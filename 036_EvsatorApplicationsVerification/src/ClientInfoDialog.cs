/*
 * Backs a modal dialog for editing one client: its system ID, description, door-control options,
 * assigned access rights and, on multi-PACS setups, the PACS plugins it belongs to. Callers push
 * the candidate lists and current assignments through the public properties and read them back
 * once the dialog closes. Each setter replaces its private collection and then rebuilds the paired
 * "available" and "assigned" list boxes from those collections. The assign and unassign buttons
 * move items between the boxes and update the same collections. PACS assignments also narrow which
 * access rights are listed, so any change to them also rebuilds the access-rights lists.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Application.Framework.DoorControl;

namespace Evsator.Applications.Verification
{
    public class ClientInfoDialog : Form
    {
        public ClientInfoDialog(IApplicationFramework framework)
        {
            // Builds every control first, because the lines after it use the list boxes,
            // passageConfig and tabControl.
            InitializeComponent();
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
            textBoxSystemID.Select();
            // CreateGraphics forces each list box's window handle to exist before the dialog is
            // shown. The returned Graphics objects are not kept.
            assignedAccessRightsListBox.CreateGraphics();
            assignedPacsPluginsListBox.CreateGraphics();
            availableAccessRightsListBox.CreateGraphics();
            availablePacsPluginsListBox.CreateGraphics();

            passageConfig.ApplicationFramework = framework;
            passageConfig.EnforceLicensing = false;

            // Without multi-PACS, the MultiPACS tab is removed, so PACS assignments can then only
            // come from the AssignedPacsPlugins setter.
            if (!framework.PACSController.IsMultiPACS)
            {
                tabControl.TabPages.Remove(tabPageMultiPacs);
            }
        }

        #region Public

        public string SystemID
        {
            get { return textBoxSystemID.Text; }
            set { textBoxSystemID.Text = value; }
        }

        public string Description
        {
            get { return textBoxDescription.Text; }
            set { textBoxDescription.Text = value; }
        }

        /// <summary>
        /// Enabling the field also gives it focus, so a caller that re-enables it leaves the cursor
        /// ready for input.
        /// </summary>
        public bool EnableSystemID
        {
            get { return textBoxSystemID.Enabled; }
            set
            {
                textBoxSystemID.Enabled = value;
                if (value) textBoxSystemID.Select();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IDoorControlOptions DoorControlOptions
        {
            get { return passageConfig.DoorControlOptions; }
            // Wraps the incoming options in a new SimpleDoorControlOptions before passing them to
            // passageConfig. The getter returns whatever passageConfig holds, which need not be
            // the instance that was set.
            set { passageConfig.DoorControlOptions = new SimpleDoorControlOptions(value); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ICollection<IAccessRight> AssignedAccessRights
        {
            // Returns the assignments limited by the PACS assignments. With no PACS assigned,
            // every assignment is returned. Otherwise only those whose PACS matches an assigned
            // GUID are kept, so with assignments A(PACS "p1") and B(PACS "p2") and PACS
            // assignments {"p1"}, the result is [A].
            get
            {
                IList<IAccessRight> accessRights = new List<IAccessRight>();
                foreach (var ar in accessRightAssignments)
                {
                    if (pacsPluginAssignments.Count == 0)
                        accessRights.Add(ar);
                    foreach (var pacs in pacsPluginAssignments)
                        if (ar.PACS == pacs)
                            accessRights.Add(ar);
                }
                return accessRights;
            }

            // A null or empty value leaves the assignments cleared. Otherwise the field is
            // replaced with a fresh list, and the list boxes are rebuilt to show it.
            set
            {
                accessRightAssignments.Clear();
                if (value != null && value.Count != 0)
                {
                    accessRightAssignments = new List<IAccessRight>(value);
                }
                BuildOutAccessRightsListView();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IAccessRight> AvailableAccessRights
        {
            // Returns a copy, so callers cannot change the dialog's candidate list through the
            // result.
            get { return new List<IAccessRight>(accessRights); }
            set
            {
                accessRights.Clear();
                if (value != null && value.Count != 0)
                {
                    accessRights = new List<IAccessRight>(value);
                }
                BuildOutAccessRightsListView();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ICollection<string> AssignedPacsPlugins
        {
            get { return new List<string>(pacsPluginAssignments); }
            // Stores plugin GUID strings. The access-rights lists are rebuilt after the plugin
            // lists because their PACS filter depends on these GUIDs.
            set
            {
                pacsPluginAssignments.Clear();
                if (value != null && value.Count != 0)
                {
                    pacsPluginAssignments = new List<string>(value);
                }
                BuildOutPacsPluginsListView();
                BuildOutAccessRightsListView();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IPACSPluginConfig> AvailablePacsPlugins
        {
            get { return new List<IPACSPluginConfig>(pacsPlugins); }
            // The access-rights lists are rebuilt too, because display names come from the enabled
            // plugins in this list.
            set
            {
                pacsPlugins.Clear();
                if (value != null && value.Count != 0)
                {
                    pacsPlugins = new List<IPACSPluginConfig>(value);
                }
                BuildOutPacsPluginsListView();
                BuildOutAccessRightsListView();
            }
        }

        #endregion

        #region Designer stuff

        /// <summary>
        /// Current access-right assignments for the client, moved by the assign and unassign
        /// buttons.
        /// </summary>
        private ICollection<IAccessRight> accessRightAssignments = new Collection<IAccessRight>();
        /// <summary>
        /// Every candidate access right. BuildOutAccessRightsListView draws both access-rights
        /// boxes only from this list.
        /// </summary>
        private ICollection<IAccessRight> accessRights = new Collection<IAccessRight>();
        /// <summary>
        /// GUIDs of the PACS plugins assigned to the client. When empty, no PACS filtering is
        /// applied.
        /// </summary>
        private ICollection<string> pacsPluginAssignments = new Collection<string>();
        /// <summary>
        /// Candidate PACS plugins. Also used to turn a PACS GUID into a readable plugin
        /// description.
        /// </summary>
        private IList<IPACSPluginConfig> pacsPlugins = new List<IPACSPluginConfig>();
        private IContainer components;
        private ListBox listBox1;
        private ListBox listBox2;
        private Panel panel1;
        private Button button1;
        private Button button2;
        private Label label1;
        private Label label2;
        private HelpProvider helpProvider;

        #region Event handlers

        /// <summary>
        /// Each keystroke re-runs the full rebuild, which re-applies the filter to the available
        /// box only.
        /// </summary>
        private void accessRightFilterTextBox_TextChanged(object sender, EventArgs e)
        {
            BuildOutAccessRightsListView();
        }

        private void pacsPluginFilterByTextBox_TextChanged(object sender, EventArgs e)
        {
            BuildOutPacsPluginsListView();
        }

        /// <summary>
        /// Copies the selection before moving anything, because removing items from the list box
        /// changes the SelectedItems collection being enumerated. The moved items are not
        /// re-filtered until the next rebuild.
        /// </summary>
        private void assignButton_Click(object sender, EventArgs e)
        {
            IList<IAccessRight> selectedAccessRights = new List<IAccessRight>();
            foreach (IAccessRight accessRight in availableAccessRightsListBox.SelectedItems)
            {
                selectedAccessRights.Add(accessRight);
            }
            foreach (IAccessRight accessRight in selectedAccessRights)
            {
                accessRightAssignments.Add(accessRight);
                assignedAccessRightsListBox.Items.Add(accessRight);
                availableAccessRightsListBox.Items.Remove(accessRight);
            }
        }

        /// <summary>
        /// Mirrors assignButton_Click in the other direction. Removal from accessRightAssignments
        /// matches by the collection's equality test, not by PACS and record ID.
        /// </summary>
        private void unassignButton_Click(object sender, EventArgs e)
        {
            IList<IAccessRight> selectedAccessRights = new List<IAccessRight>();
            foreach (IAccessRight accessRight in assignedAccessRightsListBox.SelectedItems)
            {
                selectedAccessRights.Add(accessRight);
            }
            foreach (IAccessRight accessRight in selectedAccessRights)
            {
                accessRightAssignments.Remove(accessRight);
                assignedAccessRightsListBox.Items.Remove(accessRight);
                availableAccessRightsListBox.Items.Add(accessRight);
            }
        }

        /// <summary>
        /// Clearing the other box's selection fires that box's handler, which disables its button.
        /// This keeps only one direction usable at a time.
        /// </summary>
        private void availableAccessRightsListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            accessRightAssignButton.Enabled = availableAccessRightsListBox.SelectedIndices.Count > 0;
            if (availableAccessRightsListBox.SelectedIndices.Count > 0)
            {
                assignedAccessRightsListBox.ClearSelected();
            }
        }

        private void assignedAccessRightsListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            accessRightUnassignButton.Enabled = assignedAccessRightsListBox.SelectedIndices.Count > 0;
            if (assignedAccessRightsListBox.SelectedIndices.Count > 0)
            {
                availableAccessRightsListBox.ClearSelected();
            }
        }

        /// <summary>
        /// Display text is "plugin description - right description". The raw PACS value is used
        /// when no enabled plugin has that GUID, and the prefix is dropped when that value is null
        /// or empty. For example, PACS "g1" with an enabled plugin g1 described as "Main" shows
        /// "Main - Lobby".
        /// </summary>
        private void availableAccessRightsListBox_Format(object sender, ListControlConvertEventArgs e)
        {
            IAccessRight accessRight = (IAccessRight)e.ListItem;
            string pacsName = accessRight.PACS;
            foreach (IPACSPluginConfig pacsPlugin in pacsPlugins)
            {
                if (pacsPlugin.Enabled && pacsPlugin.GUID == accessRight.PACS)
                {
                    pacsName = pacsPlugin.Description;
                }
            }
            string value = accessRight.Description;
            if (!String.IsNullOrEmpty(pacsName))
            {
                value = pacsName + " - " + value;
            }
            e.Value = value;
        }

        /// <summary>
        /// Same formatting as the available box, so an item looks the same on both sides.
        /// </summary>
        private void assignedAccessRightsListBox_Format(object sender, ListControlConvertEventArgs e)
        {
            IAccessRight accessRight = (IAccessRight)e.ListItem;
            string pacsName = accessRight.PACS;
            foreach (IPACSPluginConfig pacsPlugin in pacsPlugins)
            {
                if (pacsPlugin.Enabled && pacsPlugin.GUID == accessRight.PACS)
                {
                    pacsName = pacsPlugin.Description;
                }
            }
            string value = accessRight.Description;
            if (!String.IsNullOrEmpty(pacsName))
            {
                value = pacsName + " - " + value;
            }
            e.Value = value;
        }

        private void availablePacsPluginsListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            pacsPluginAssignButton.Enabled = availablePacsPluginsListBox.SelectedIndices.Count > 0;
            if (availablePacsPluginsListBox.SelectedIndices.Count > 0)
            {
                assignedPacsPluginsListBox.ClearSelected();
            }
        }

        private void assignedPacsPluginsListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            pacsPluginUnassignButton.Enabled = assignedPacsPluginsListBox.SelectedIndices.Count > 0;
            if (assignedPacsPluginsListBox.SelectedIndices.Count > 0)
            {
                availablePacsPluginsListBox.ClearSelected();
            }
        }

        /// <summary>
        /// Only the GUID is stored in the assignments, while the plugin object goes into the list
        /// box. The access-rights rebuild then applies the new PACS filter.
        /// </summary>
        private void pacsPluginAssignButton_Click(object sender, EventArgs e)
        {
            IList<IPACSPluginConfig> selectedPacsPlugins = new List<IPACSPluginConfig>();
            foreach (IPACSPluginConfig pacsPlugin in availablePacsPluginsListBox.SelectedItems)
            {
                selectedPacsPlugins.Add(pacsPlugin);
            }
            foreach (IPACSPluginConfig pacsPlugin in selectedPacsPlugins)
            {
                pacsPluginAssignments.Add(pacsPlugin.GUID);
                assignedPacsPluginsListBox.Items.Add(pacsPlugin);
                availablePacsPluginsListBox.Items.Remove(pacsPlugin);
            }
            BuildOutAccessRightsListView();
        }

        /// <summary>
        /// Un-assigning a PACS can bring its access rights back into both lists, hence the rebuild.
        /// </summary>
        private void pacsPluginUnassignButton_Click(object sender, EventArgs e)
        {
            IList<IPACSPluginConfig> selectedPacsPlugins = new List<IPACSPluginConfig>();
            foreach (IPACSPluginConfig pacsPlugin in assignedPacsPluginsListBox.SelectedItems)
            {
                selectedPacsPlugins.Add(pacsPlugin);
            }
            foreach (IPACSPluginConfig pacsPlugin in selectedPacsPlugins)
            {
                pacsPluginAssignments.Remove(pacsPlugin.GUID);
                assignedPacsPluginsListBox.Items.Remove(pacsPlugin);
                availablePacsPluginsListBox.Items.Add(pacsPlugin);
            }
            BuildOutAccessRightsListView();
        }

        /// <summary>
        /// Plugins are shown by their description alone.
        /// </summary>
        private void availablePacsPluginsListBox_Format(object sender, ListControlConvertEventArgs e)
        {
            IPACSPluginConfig pacsPlugin = (IPACSPluginConfig)e.ListItem;
            e.Value = pacsPlugin.Description;
        }

        private void assignedPacsPluginsListBox_Format(object sender, ListControlConvertEventArgs e)
        {
            IPACSPluginConfig pacsPlugin = (IPACSPluginConfig)e.ListItem;
            e.Value = pacsPlugin.Description;
        }

        #endregion

        #region Helper methods

        /// <summary>
        /// BeginUpdate and EndUpdate suppress repainting while both boxes are cleared and refilled.
        /// </summary>
        private void BuildOutAccessRightsListView()
        {
            assignedAccessRightsListBox.BeginUpdate();
            availableAccessRightsListBox.BeginUpdate();
            availableAccessRightsListBox.Items.Clear();
            assignedAccessRightsListBox.Items.Clear();
            foreach (IAccessRight accessRight in accessRights)
            {
                // When PACS plugins are assigned, rights from other PACSes go in neither box,
                // though their assignments stay in accessRightAssignments.
                if (pacsPluginAssignments.Count > 0 && !pacsPluginAssignments.Contains(accessRight.PACS))
                {
                    continue;
                }
                bool assigned = false;
                // Assignment is matched by value, meaning equal PACS and PACSRecordID, so an
                // assignment object that is a different instance from the candidate still counts.
                foreach (var item in accessRightAssignments)
                {
                    if (accessRight.PACS == item.PACS && accessRight.PACSRecordID == item.PACSRecordID)
                    {
                        assigned = true;
                    }
                }
                string pacsPluginName = accessRight.PACS;
                // Keeps the description of the last enabled plugin with a matching GUID. If none
                // matches, the raw PACS value stays and takes part in filtering.
                foreach (IPACSPluginConfig pacsPlugin in pacsPlugins)
                {
                    if (pacsPlugin.Enabled && pacsPlugin.GUID == accessRight.PACS)
                    {
                        pacsPluginName = pacsPlugin.Description;
                    }
                }
                // Assigned rights bypass the text filter, so they are always listed regardless of
                // what is typed.
                if (assigned)
                {
                    assignedAccessRightsListBox.Items.Add(accessRight);
                }
                else
                {
                    // The filter is trimmed and case-insensitive. An empty filter matches every
                    // description, because Contains("") is true. Typing "lob" matches "Lobby"
                    // through "LOBBY".Contains("LOB").
                    string timeGroupFilter = accessRightFilterTextBox.Text.Trim().ToUpperInvariant();
                    if (accessRight.Description.ToUpperInvariant().Contains(timeGroupFilter) ||
                        (pacsPluginName != null && pacsPluginName.ToUpperInvariant().Contains(timeGroupFilter)))
                    {
                        availableAccessRightsListBox.Items.Add(accessRight);
                    }
                }
            }
            assignedAccessRightsListBox.EndUpdate();
            availableAccessRightsListBox.EndUpdate();
        }

        /// <summary>
        /// Same pattern as the access-rights rebuild. A plugin is assigned when its GUID is in
        /// pacsPluginAssignments, and only unassigned plugins are filtered by description.
        /// </summary>
        private void BuildOutPacsPluginsListView()
        {
            assignedPacsPluginsListBox.BeginUpdate();
            availablePacsPluginsListBox.BeginUpdate();
            availablePacsPluginsListBox.Items.Clear();
            assignedPacsPluginsListBox.Items.Clear();
            foreach (IPACSPluginConfig pacsPlugin in pacsPlugins)
            {
                if (pacsPluginAssignments.Contains(pacsPlugin.GUID))
                {
                    assignedPacsPluginsListBox.Items.Add(pacsPlugin);
                }
                else
                {
                    string pacsPluginFilter = pacsPluginFilterByTextBox.Text.Trim().ToUpperInvariant();
                    if (pacsPlugin.Description.ToUpperInvariant().Contains(pacsPluginFilter))
                    {
                        availablePacsPluginsListBox.Items.Add(pacsPlugin);
                    }
                }
            }
            assignedPacsPluginsListBox.EndUpdate();
            availablePacsPluginsListBox.EndUpdate();
        }

        #endregion

        /// <summary>
        /// Disposes the designer component container, if one exists, before the base form cleanup.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays out the form: client properties at the top, three tabs, and OK/Cancel buttons whose
        /// DialogResult values close the dialog. The system ID box upper-cases input and accepts at
        /// most seven characters. Each list box wires its Format and SelectedIndexChanged handlers,
        /// and the assign and unassign buttons start disabled until something is selected.
        /// </summary>
        private void InitializeComponent()
        {
            this.buttonOk = new System.Windows.Forms.Button();
            this.systemIdLabel = new System.Windows.Forms.Label();
            this.descriptionLabel = new System.Windows.Forms.Label();
            this.textBoxSystemID = new System.Windows.Forms.TextBox();
            this.textBoxDescription = new System.Windows.Forms.TextBox();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.accessRightAssignmentsGroupBox = new System.Windows.Forms.GroupBox();
            this.accessRightTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.assignedAccessRightsListBox = new System.Windows.Forms.ListBox();
            this.availableAccessRightsListBox = new System.Windows.Forms.ListBox();
            this.accessRightButtonPanel = new System.Windows.Forms.Panel();
            this.accessRightUnassignButton = new System.Windows.Forms.Button();
            this.accessRightAssignButton = new System.Windows.Forms.Button();
            this.assignedAccessRightsLabel = new System.Windows.Forms.Label();
            this.availableAccessRightsLabel = new System.Windows.Forms.Label();
            this.accessRightFilterByLabel = new System.Windows.Forms.Label();
            this.accessRightFilterTextBox = new System.Windows.Forms.TextBox();
            this.tabPageDoorControl = new System.Windows.Forms.TabPage();
            this.passageConfig = new Evsator.Applications.Verification.Config_controls.PassageConfig();
            this.tabPageMultiPacs = new System.Windows.Forms.TabPage();
            this.pacsMembershipGroupBox = new System.Windows.Forms.GroupBox();
            this.pacsPluginTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.assignedPacsPluginsListBox = new System.Windows.Forms.ListBox();
            this.availablePacsPluginsListBox = new System.Windows.Forms.ListBox();
            this.pacsPluginButtonPanel = new System.Windows.Forms.Panel();
            this.pacsPluginUnassignButton = new System.Windows.Forms.Button();
            this.pacsPluginAssignButton = new System.Windows.Forms.Button();
            this.assignedPacsPluginsLabel = new System.Windows.Forms.Label();
            this.availablePacsPluginsLabel = new System.Windows.Forms.Label();
            this.pacsPluginFilterByLabel = new System.Windows.Forms.Label();
            this.pacsPluginFilterByTextBox = new System.Windows.Forms.TextBox();
            this.clientPropertiesGroupBox = new System.Windows.Forms.GroupBox();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tabPageAccessRights = new System.Windows.Forms.TabPage();
            this.listBox1 = new System.Windows.Forms.ListBox();
            this.listBox2 = new System.Windows.Forms.ListBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.button1 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.accessRightAssignmentsGroupBox.SuspendLayout();
            this.accessRightTableLayoutPanel.SuspendLayout();
            this.accessRightButtonPanel.SuspendLayout();
            this.tabPageDoorControl.SuspendLayout();
            this.tabPageMultiPacs.SuspendLayout();
            this.pacsMembershipGroupBox.SuspendLayout();
            this.pacsPluginTableLayoutPanel.SuspendLayout();
            this.pacsPluginButtonPanel.SuspendLayout();
            this.clientPropertiesGroupBox.SuspendLayout();
            this.tabControl.SuspendLayout();
            this.tabPageAccessRights.SuspendLayout();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonOk
            // 
            this.buttonOk.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.buttonOk.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.buttonOk.Location = new System.Drawing.Point(239, 417);
            this.buttonOk.Name = "buttonOk";
            this.buttonOk.Size = new System.Drawing.Size(75, 23);
            this.buttonOk.TabIndex = 20;
            this.buttonOk.Text = "OK";
            this.buttonOk.UseVisualStyleBackColor = true;
            // 
            // systemIdLabel
            // 
            this.systemIdLabel.AutoSize = true;
            this.systemIdLabel.Location = new System.Drawing.Point(44, 22);
            this.systemIdLabel.Name = "systemIdLabel";
            this.systemIdLabel.Size = new System.Drawing.Size(55, 13);
            this.systemIdLabel.TabIndex = 1;
            this.systemIdLabel.Text = "System ID";
            // 
            // descriptionLabel
            // 
            this.descriptionLabel.AutoSize = true;
            this.descriptionLabel.Location = new System.Drawing.Point(44, 48);
            this.descriptionLabel.Name = "descriptionLabel";
            this.descriptionLabel.Size = new System.Drawing.Size(60, 13);
            this.descriptionLabel.TabIndex = 3;
            this.descriptionLabel.Text = "Description";
            // 
            // textBoxSystemID
            // 
            this.textBoxSystemID.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
            this.textBoxSystemID.Location = new System.Drawing.Point(110, 19);
            this.textBoxSystemID.MaxLength = 7;
            this.textBoxSystemID.Name = "textBoxSystemID";
            this.textBoxSystemID.Size = new System.Drawing.Size(101, 20);
            this.textBoxSystemID.TabIndex = 2;
            // 
            // textBoxDescription
            // 
            this.textBoxDescription.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxDescription.Location = new System.Drawing.Point(110, 45);
            this.textBoxDescription.Name = "textBoxDescription";
            this.textBoxDescription.Size = new System.Drawing.Size(450, 20);
            this.textBoxDescription.TabIndex = 4;
            // 
            // buttonCancel
            // 
            this.buttonCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(320, 417);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 23);
            this.buttonCancel.TabIndex = 21;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // accessRightAssignmentsGroupBox
            // 
            this.accessRightAssignmentsGroupBox.AutoSize = true;
            this.accessRightAssignmentsGroupBox.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.accessRightAssignmentsGroupBox.Controls.Add(this.accessRightTableLayoutPanel);
            this.accessRightAssignmentsGroupBox.Controls.Add(this.accessRightFilterByLabel);
            this.accessRightAssignmentsGroupBox.Controls.Add(this.accessRightFilterTextBox);
            this.accessRightAssignmentsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.accessRightAssignmentsGroupBox.Location = new System.Drawing.Point(3, 3);
            this.accessRightAssignmentsGroupBox.Name = "accessRightAssignmentsGroupBox";
            this.accessRightAssignmentsGroupBox.Size = new System.Drawing.Size(596, 290);
            this.accessRightAssignmentsGroupBox.TabIndex = 5;
            this.accessRightAssignmentsGroupBox.TabStop = false;
            this.accessRightAssignmentsGroupBox.Text = "Configured client access rights";
            // 
            // accessRightTableLayoutPanel
            // 
            this.accessRightTableLayoutPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.accessRightTableLayoutPanel.ColumnCount = 3;
            this.accessRightTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.accessRightTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.accessRightTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.accessRightTableLayoutPanel.Controls.Add(this.assignedAccessRightsListBox, 2, 1);
            this.accessRightTableLayoutPanel.Controls.Add(this.availableAccessRightsListBox, 0, 1);
            this.accessRightTableLayoutPanel.Controls.Add(this.accessRightButtonPanel, 1, 1);
            this.accessRightTableLayoutPanel.Controls.Add(this.assignedAccessRightsLabel, 2, 0);
            this.accessRightTableLayoutPanel.Controls.Add(this.availableAccessRightsLabel, 0, 0);
            this.accessRightTableLayoutPanel.Location = new System.Drawing.Point(40, 45);
            this.accessRightTableLayoutPanel.Name = "accessRightTableLayoutPanel";
            this.accessRightTableLayoutPanel.RowCount = 2;
            this.accessRightTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.accessRightTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.accessRightTableLayoutPanel.Size = new System.Drawing.Size(513, 233);
            this.accessRightTableLayoutPanel.TabIndex = 4;
            // 
            // assignedAccessRightsListBox
            // 
            this.assignedAccessRightsListBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assignedAccessRightsListBox.FormattingEnabled = true;
            this.assignedAccessRightsListBox.HorizontalScrollbar = true;
            this.assignedAccessRightsListBox.IntegralHeight = false;
            this.assignedAccessRightsListBox.Location = new System.Drawing.Point(277, 22);
            this.assignedAccessRightsListBox.Name = "assignedAccessRightsListBox";
            this.assignedAccessRightsListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.assignedAccessRightsListBox.Size = new System.Drawing.Size(233, 208);
            this.assignedAccessRightsListBox.Sorted = true;
            this.assignedAccessRightsListBox.TabIndex = 0;
            this.assignedAccessRightsListBox.SelectedIndexChanged += new System.EventHandler(this.assignedAccessRightsListBox_SelectedIndexChanged);
            this.assignedAccessRightsListBox.Format += new System.Windows.Forms.ListControlConvertEventHandler(this.assignedAccessRightsListBox_Format);
            // 
            // availableAccessRightsListBox
            // 
            this.availableAccessRightsListBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.availableAccessRightsListBox.FormattingEnabled = true;
            this.availableAccessRightsListBox.HorizontalScrollbar = true;
            this.availableAccessRightsListBox.IntegralHeight = false;
            this.availableAccessRightsListBox.Location = new System.Drawing.Point(3, 22);
            this.availableAccessRightsListBox.Name = "availableAccessRightsListBox";
            this.availableAccessRightsListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.availableAccessRightsListBox.Size = new System.Drawing.Size(233, 208);
            this.availableAccessRightsListBox.TabIndex = 1;
            this.availableAccessRightsListBox.SelectedIndexChanged += new System.EventHandler(this.availableAccessRightsListBox_SelectedIndexChanged);
            this.availableAccessRightsListBox.Format += new System.Windows.Forms.ListControlConvertEventHandler(this.availableAccessRightsListBox_Format);
            // 
            // accessRightButtonPanel
            // 
            this.accessRightButtonPanel.Controls.Add(this.accessRightUnassignButton);
            this.accessRightButtonPanel.Controls.Add(this.accessRightAssignButton);
            this.accessRightButtonPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.accessRightButtonPanel.Location = new System.Drawing.Point(242, 22);
            this.accessRightButtonPanel.Name = "accessRightButtonPanel";
            this.accessRightButtonPanel.Size = new System.Drawing.Size(29, 208);
            this.accessRightButtonPanel.TabIndex = 2;
            // 
            // accessRightUnassignButton
            // 
            this.accessRightUnassignButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.accessRightUnassignButton.Enabled = false;
            this.accessRightUnassignButton.Location = new System.Drawing.Point(3, 107);
            this.accessRightUnassignButton.Name = "accessRightUnassignButton";
            this.accessRightUnassignButton.Size = new System.Drawing.Size(23, 23);
            this.accessRightUnassignButton.TabIndex = 3;
            this.accessRightUnassignButton.Text = "<";
            this.accessRightUnassignButton.UseVisualStyleBackColor = true;
            this.accessRightUnassignButton.Click += new System.EventHandler(this.unassignButton_Click);
            // 
            // accessRightAssignButton
            // 
            this.accessRightAssignButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.accessRightAssignButton.Enabled = false;
            this.accessRightAssignButton.Location = new System.Drawing.Point(3, 78);
            this.accessRightAssignButton.Name = "accessRightAssignButton";
            this.accessRightAssignButton.Size = new System.Drawing.Size(23, 23);
            this.accessRightAssignButton.TabIndex = 2;
            this.accessRightAssignButton.Text = ">";
            this.accessRightAssignButton.UseVisualStyleBackColor = true;
            this.accessRightAssignButton.Click += new System.EventHandler(this.assignButton_Click);
            // 
            // assignedAccessRightsLabel
            // 
            this.assignedAccessRightsLabel.AutoSize = true;
            this.assignedAccessRightsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assignedAccessRightsLabel.Location = new System.Drawing.Point(277, 3);
            this.assignedAccessRightsLabel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.assignedAccessRightsLabel.Name = "assignedAccessRightsLabel";
            this.assignedAccessRightsLabel.Size = new System.Drawing.Size(233, 13);
            this.assignedAccessRightsLabel.TabIndex = 3;
            this.assignedAccessRightsLabel.Text = "Assigned access rights";
            // 
            // availableAccessRightsLabel
            // 
            this.availableAccessRightsLabel.AutoSize = true;
            this.availableAccessRightsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.availableAccessRightsLabel.Location = new System.Drawing.Point(3, 3);
            this.availableAccessRightsLabel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.availableAccessRightsLabel.Name = "availableAccessRightsLabel";
            this.availableAccessRightsLabel.Size = new System.Drawing.Size(233, 13);
            this.availableAccessRightsLabel.TabIndex = 4;
            this.availableAccessRightsLabel.Text = "Available access rights";
            // 
            // accessRightFilterByLabel
            // 
            this.accessRightFilterByLabel.AutoSize = true;
            this.accessRightFilterByLabel.Location = new System.Drawing.Point(37, 22);
            this.accessRightFilterByLabel.Name = "accessRightFilterByLabel";
            this.accessRightFilterByLabel.Size = new System.Drawing.Size(43, 13);
            this.accessRightFilterByLabel.TabIndex = 1;
            this.accessRightFilterByLabel.Text = "Filter by";
            // 
            // accessRightFilterTextBox
            // 
            this.accessRightFilterTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.accessRightFilterTextBox.Location = new System.Drawing.Point(86, 19);
            this.accessRightFilterTextBox.Name = "accessRightFilterTextBox";
            this.accessRightFilterTextBox.Size = new System.Drawing.Size(467, 20);
            this.accessRightFilterTextBox.TabIndex = 2;
            this.accessRightFilterTextBox.TextChanged += new System.EventHandler(this.accessRightFilterTextBox_TextChanged);
            // 
            // tabPageDoorControl
            // 
            this.tabPageDoorControl.Controls.Add(this.passageConfig);
            this.helpProvider.SetHelpKeyword(this.tabPageDoorControl, "Passage-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageDoorControl, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageDoorControl.Location = new System.Drawing.Point(4, 22);
            this.tabPageDoorControl.Name = "tabPageDoorControl";
            this.helpProvider.SetShowHelp(this.tabPageDoorControl, true);
            this.tabPageDoorControl.Size = new System.Drawing.Size(602, 296);
            this.tabPageDoorControl.TabIndex = 1;
            this.tabPageDoorControl.Text = "Passage";
            this.tabPageDoorControl.UseVisualStyleBackColor = true;
            // 
            // passageConfig
            // 
            this.passageConfig.AutoSize = true;
            this.passageConfig.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.passageConfig.Dock = System.Windows.Forms.DockStyle.Fill;
            this.passageConfig.Location = new System.Drawing.Point(0, 0);
            this.passageConfig.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
            this.passageConfig.Name = "passageConfig";
            this.passageConfig.Padding = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.passageConfig.Size = new System.Drawing.Size(602, 296);
            this.passageConfig.TabIndex = 5;
            // 
            // tabPageMultiPacs
            // 
            this.tabPageMultiPacs.Controls.Add(this.pacsMembershipGroupBox);
            this.helpProvider.SetHelpKeyword(this.tabPageMultiPacs, "MultiPACS-Tab-(MultiPACS-Only).html");
            this.helpProvider.SetHelpNavigator(this.tabPageMultiPacs, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageMultiPacs.Location = new System.Drawing.Point(4, 22);
            this.tabPageMultiPacs.Name = "tabPageMultiPacs";
            this.tabPageMultiPacs.Padding = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.helpProvider.SetShowHelp(this.tabPageMultiPacs, true);
            this.tabPageMultiPacs.Size = new System.Drawing.Size(602, 296);
            this.tabPageMultiPacs.TabIndex = 0;
            this.tabPageMultiPacs.Text = "MultiPACS";
            this.tabPageMultiPacs.UseVisualStyleBackColor = true;
            // 
            // pacsMembershipGroupBox
            // 
            this.pacsMembershipGroupBox.AutoSize = true;
            this.pacsMembershipGroupBox.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.pacsMembershipGroupBox.Controls.Add(this.pacsPluginTableLayoutPanel);
            this.pacsMembershipGroupBox.Controls.Add(this.pacsPluginFilterByLabel);
            this.pacsMembershipGroupBox.Controls.Add(this.pacsPluginFilterByTextBox);
            this.pacsMembershipGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsMembershipGroupBox.Location = new System.Drawing.Point(3, 3);
            this.pacsMembershipGroupBox.Name = "pacsMembershipGroupBox";
            this.pacsMembershipGroupBox.Size = new System.Drawing.Size(596, 290);
            this.pacsMembershipGroupBox.TabIndex = 6;
            this.pacsMembershipGroupBox.TabStop = false;
            this.pacsMembershipGroupBox.Text = "Configured client PACSes";
            // 
            // pacsPluginTableLayoutPanel
            // 
            this.pacsPluginTableLayoutPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pacsPluginTableLayoutPanel.ColumnCount = 3;
            this.pacsPluginTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pacsPluginTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.pacsPluginTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pacsPluginTableLayoutPanel.Controls.Add(this.assignedPacsPluginsListBox, 2, 1);
            this.pacsPluginTableLayoutPanel.Controls.Add(this.availablePacsPluginsListBox, 0, 1);
            this.pacsPluginTableLayoutPanel.Controls.Add(this.pacsPluginButtonPanel, 1, 1);
            this.pacsPluginTableLayoutPanel.Controls.Add(this.assignedPacsPluginsLabel, 2, 0);
            this.pacsPluginTableLayoutPanel.Controls.Add(this.availablePacsPluginsLabel, 0, 0);
            this.pacsPluginTableLayoutPanel.Location = new System.Drawing.Point(40, 45);
            this.pacsPluginTableLayoutPanel.Name = "pacsPluginTableLayoutPanel";
            this.pacsPluginTableLayoutPanel.RowCount = 2;
            this.pacsPluginTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsPluginTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pacsPluginTableLayoutPanel.Size = new System.Drawing.Size(513, 233);
            this.pacsPluginTableLayoutPanel.TabIndex = 5;
            // 
            // assignedPacsPluginsListBox
            // 
            this.assignedPacsPluginsListBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assignedPacsPluginsListBox.FormattingEnabled = true;
            this.assignedPacsPluginsListBox.HorizontalScrollbar = true;
            this.assignedPacsPluginsListBox.IntegralHeight = false;
            this.assignedPacsPluginsListBox.Location = new System.Drawing.Point(277, 22);
            this.assignedPacsPluginsListBox.Name = "assignedPacsPluginsListBox";
            this.assignedPacsPluginsListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.assignedPacsPluginsListBox.Size = new System.Drawing.Size(233, 208);
            this.assignedPacsPluginsListBox.Sorted = true;
            this.assignedPacsPluginsListBox.TabIndex = 0;
            this.assignedPacsPluginsListBox.SelectedIndexChanged += new System.EventHandler(this.assignedPacsPluginsListBox_SelectedIndexChanged);
            this.assignedPacsPluginsListBox.Format += new System.Windows.Forms.ListControlConvertEventHandler(this.assignedPacsPluginsListBox_Format);
            // 
            // availablePacsPluginsListBox
            // 
            this.availablePacsPluginsListBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.availablePacsPluginsListBox.FormattingEnabled = true;
            this.availablePacsPluginsListBox.HorizontalScrollbar = true;
            this.availablePacsPluginsListBox.IntegralHeight = false;
            this.availablePacsPluginsListBox.Location = new System.Drawing.Point(3, 22);
            this.availablePacsPluginsListBox.Name = "availablePacsPluginsListBox";
            this.availablePacsPluginsListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.availablePacsPluginsListBox.Size = new System.Drawing.Size(233, 208);
            this.availablePacsPluginsListBox.TabIndex = 1;
            this.availablePacsPluginsListBox.SelectedIndexChanged += new System.EventHandler(this.availablePacsPluginsListBox_SelectedIndexChanged);
            this.availablePacsPluginsListBox.Format += new System.Windows.Forms.ListControlConvertEventHandler(this.availablePacsPluginsListBox_Format);
            // 
            // pacsPluginButtonPanel
            // 
            this.pacsPluginButtonPanel.Controls.Add(this.pacsPluginUnassignButton);
            this.pacsPluginButtonPanel.Controls.Add(this.pacsPluginAssignButton);
            this.pacsPluginButtonPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pacsPluginButtonPanel.Location = new System.Drawing.Point(242, 22);
            this.pacsPluginButtonPanel.Name = "pacsPluginButtonPanel";
            this.pacsPluginButtonPanel.Size = new System.Drawing.Size(29, 208);
            this.pacsPluginButtonPanel.TabIndex = 2;
            // 
            // pacsPluginUnassignButton
            // 
            this.pacsPluginUnassignButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.pacsPluginUnassignButton.Enabled = false;
            this.pacsPluginUnassignButton.Location = new System.Drawing.Point(3, 107);
            this.pacsPluginUnassignButton.Name = "pacsPluginUnassignButton";
            this.pacsPluginUnassignButton.Size = new System.Drawing.Size(23, 23);
            this.pacsPluginUnassignButton.TabIndex = 3;
            this.pacsPluginUnassignButton.Text = "<";
            this.pacsPluginUnassignButton.UseVisualStyleBackColor = true;
            this.pacsPluginUnassignButton.Click += new System.EventHandler(this.pacsPluginUnassignButton_Click);
            // 
            // pacsPluginAssignButton
            // 
            this.pacsPluginAssignButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.pacsPluginAssignButton.Enabled = false;
            this.pacsPluginAssignButton.Location = new System.Drawing.Point(3, 78);
            this.pacsPluginAssignButton.Name = "pacsPluginAssignButton";
            this.pacsPluginAssignButton.Size = new System.Drawing.Size(23, 23);
            this.pacsPluginAssignButton.TabIndex = 2;
            this.pacsPluginAssignButton.Text = ">";
            this.pacsPluginAssignButton.UseVisualStyleBackColor = true;
            this.pacsPluginAssignButton.Click += new System.EventHandler(this.pacsPluginAssignButton_Click);
            // 
            // assignedPacsPluginsLabel
            // 
            this.assignedPacsPluginsLabel.AutoSize = true;
            this.assignedPacsPluginsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.assignedPacsPluginsLabel.Location = new System.Drawing.Point(277, 3);
            this.assignedPacsPluginsLabel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.assignedPacsPluginsLabel.Name = "assignedPacsPluginsLabel";
            this.assignedPacsPluginsLabel.Size = new System.Drawing.Size(233, 13);
            this.assignedPacsPluginsLabel.TabIndex = 3;
            this.assignedPacsPluginsLabel.Text = "Assigned PACS(s)";
            // 
            // availablePacsPluginsLabel
            // 
            this.availablePacsPluginsLabel.AutoSize = true;
            this.availablePacsPluginsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.availablePacsPluginsLabel.Location = new System.Drawing.Point(3, 3);
            this.availablePacsPluginsLabel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.availablePacsPluginsLabel.Name = "availablePacsPluginsLabel";
            this.availablePacsPluginsLabel.Size = new System.Drawing.Size(233, 13);
            this.availablePacsPluginsLabel.TabIndex = 4;
            this.availablePacsPluginsLabel.Text = "Available PACS(s)";
            // 
            // pacsPluginFilterByLabel
            // 
            this.pacsPluginFilterByLabel.AutoSize = true;
            this.pacsPluginFilterByLabel.Location = new System.Drawing.Point(37, 22);
            this.pacsPluginFilterByLabel.Name = "pacsPluginFilterByLabel";
            this.pacsPluginFilterByLabel.Size = new System.Drawing.Size(43, 13);
            this.pacsPluginFilterByLabel.TabIndex = 2;
            this.pacsPluginFilterByLabel.Text = "Filter by";
            // 
            // pacsPluginFilterByTextBox
            // 
            this.pacsPluginFilterByTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pacsPluginFilterByTextBox.Location = new System.Drawing.Point(86, 19);
            this.pacsPluginFilterByTextBox.Name = "pacsPluginFilterByTextBox";
            this.pacsPluginFilterByTextBox.Size = new System.Drawing.Size(467, 20);
            this.pacsPluginFilterByTextBox.TabIndex = 1;
            this.pacsPluginFilterByTextBox.TextChanged += new System.EventHandler(this.pacsPluginFilterByTextBox_TextChanged);
            // 
            // clientPropertiesGroupBox
            // 
            this.clientPropertiesGroupBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.clientPropertiesGroupBox.Controls.Add(this.systemIdLabel);
            this.clientPropertiesGroupBox.Controls.Add(this.textBoxSystemID);
            this.clientPropertiesGroupBox.Controls.Add(this.textBoxDescription);
            this.clientPropertiesGroupBox.Controls.Add(this.descriptionLabel);
            this.clientPropertiesGroupBox.Location = new System.Drawing.Point(12, 12);
            this.clientPropertiesGroupBox.Name = "clientPropertiesGroupBox";
            this.clientPropertiesGroupBox.Size = new System.Drawing.Size(610, 71);
            this.clientPropertiesGroupBox.TabIndex = 5;
            this.clientPropertiesGroupBox.TabStop = false;
            this.clientPropertiesGroupBox.Text = "Client Properties";
            // 
            // tabControl
            // 
            this.tabControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tabControl.Controls.Add(this.tabPageMultiPacs);
            this.tabControl.Controls.Add(this.tabPageAccessRights);
            this.tabControl.Controls.Add(this.tabPageDoorControl);
            this.tabControl.Location = new System.Drawing.Point(12, 89);
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(610, 322);
            this.tabControl.TabIndex = 23;
            // 
            // tabPageAccessRights
            // 
            this.tabPageAccessRights.Controls.Add(this.accessRightAssignmentsGroupBox);
            this.helpProvider.SetHelpKeyword(this.tabPageAccessRights, "Access-Rights-Tab.html");
            this.helpProvider.SetHelpNavigator(this.tabPageAccessRights, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageAccessRights.Location = new System.Drawing.Point(4, 22);
            this.tabPageAccessRights.Name = "tabPageAccessRights";
            this.tabPageAccessRights.Padding = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.helpProvider.SetShowHelp(this.tabPageAccessRights, true);
            this.tabPageAccessRights.Size = new System.Drawing.Size(602, 296);
            this.tabPageAccessRights.TabIndex = 2;
            this.tabPageAccessRights.Text = "Access Rights";
            this.tabPageAccessRights.UseVisualStyleBackColor = true;
            // 
            // listBox1
            // 
            this.listBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listBox1.FormattingEnabled = true;
            this.listBox1.HorizontalScrollbar = true;
            this.listBox1.IntegralHeight = false;
            this.listBox1.Location = new System.Drawing.Point(277, 28);
            this.listBox1.Name = "listBox1";
            this.listBox1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.listBox1.Size = new System.Drawing.Size(233, 202);
            this.listBox1.Sorted = true;
            this.listBox1.TabIndex = 0;
            // 
            // listBox2
            // 
            this.listBox2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listBox2.FormattingEnabled = true;
            this.listBox2.HorizontalScrollbar = true;
            this.listBox2.IntegralHeight = false;
            this.listBox2.Location = new System.Drawing.Point(3, 28);
            this.listBox2.Name = "listBox2";
            this.listBox2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.listBox2.Size = new System.Drawing.Size(233, 202);
            this.listBox2.TabIndex = 1;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.button1);
            this.panel1.Controls.Add(this.button2);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(242, 28);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(29, 202);
            this.panel1.TabIndex = 2;
            // 
            // button1
            // 
            this.button1.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.button1.Enabled = false;
            this.button1.Location = new System.Drawing.Point(3, 104);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(23, 23);
            this.button1.TabIndex = 3;
            this.button1.Text = "<";
            this.button1.UseVisualStyleBackColor = true;
            // 
            // button2
            // 
            this.button2.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.button2.Enabled = false;
            this.button2.Location = new System.Drawing.Point(3, 75);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(23, 23);
            this.button2.TabIndex = 2;
            this.button2.Text = ">";
            this.button2.UseVisualStyleBackColor = true;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label1.Location = new System.Drawing.Point(277, 3);
            this.label1.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.label1.Name = "label1";
            this.label1.Padding = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.label1.Size = new System.Drawing.Size(233, 19);
            this.label1.TabIndex = 3;
            this.label1.Text = "Assigned access rights";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label2.Location = new System.Drawing.Point(3, 3);
            this.label2.Margin = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.label2.Name = "label2";
            this.label2.Padding = new System.Windows.Forms.Padding(3, 3, 3, 3);
            this.label2.Size = new System.Drawing.Size(233, 19);
            this.label2.TabIndex = 4;
            this.label2.Text = "Available access rights";
            // 
            // ClientInfoDialog
            // 
            this.AcceptButton = this.buttonOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.ClientSize = new System.Drawing.Size(634, 464);
            this.ControlBox = false;
            this.Controls.Add(this.tabControl);
            this.Controls.Add(this.clientPropertiesGroupBox);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOk);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
            this.helpProvider.SetHelpKeyword(this, "Client-Information-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.MinimumSize = new System.Drawing.Size(640, 480);
            this.Name = "ClientInfoDialog";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Client Information";
            this.accessRightAssignmentsGroupBox.ResumeLayout(false);
            this.accessRightAssignmentsGroupBox.PerformLayout();
            this.accessRightTableLayoutPanel.ResumeLayout(false);
            this.accessRightTableLayoutPanel.PerformLayout();
            this.accessRightButtonPanel.ResumeLayout(false);
            this.tabPageDoorControl.ResumeLayout(false);
            this.tabPageDoorControl.PerformLayout();
            this.tabPageMultiPacs.ResumeLayout(false);
            this.tabPageMultiPacs.PerformLayout();
            this.pacsMembershipGroupBox.ResumeLayout(false);
            this.pacsMembershipGroupBox.PerformLayout();
            this.pacsPluginTableLayoutPanel.ResumeLayout(false);
            this.pacsPluginTableLayoutPanel.PerformLayout();
            this.pacsPluginButtonPanel.ResumeLayout(false);
            this.clientPropertiesGroupBox.ResumeLayout(false);
            this.clientPropertiesGroupBox.PerformLayout();
            this.tabControl.ResumeLayout(false);
            this.tabPageAccessRights.ResumeLayout(false);
            this.tabPageAccessRights.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #region Controls

        /// <summary>
        /// Controls created in InitializeComponent. The list boxes, filter boxes and buttons here
        /// are the ones the handlers and rebuild methods read and update.
        /// </summary>
        private Button buttonOk;
        private Label systemIdLabel;
        private Label descriptionLabel;
        private TextBox textBoxSystemID;
        private TextBox textBoxDescription;
        private Button buttonCancel;
        private GroupBox accessRightAssignmentsGroupBox;
        private TabPage tabPageDoorControl;
        private TabPage tabPageMultiPacs;
        private TabControl tabControl;
        private TabPage tabPageAccessRights;
        private Evsator.Applications.Verification.Config_controls.PassageConfig passageConfig;
        private GroupBox clientPropertiesGroupBox;
        private GroupBox pacsMembershipGroupBox;
        private TextBox accessRightFilterTextBox;
        private Label accessRightFilterByLabel;
        private Label pacsPluginFilterByLabel;
        private TextBox pacsPluginFilterByTextBox;
        private TableLayoutPanel accessRightTableLayoutPanel;
        private ListBox assignedAccessRightsListBox;
        private ListBox availableAccessRightsListBox;
        private Panel accessRightButtonPanel;
        private Button accessRightAssignButton;
        private Button accessRightUnassignButton;
        private Label assignedAccessRightsLabel;
        private Label availableAccessRightsLabel;
        private TableLayoutPanel pacsPluginTableLayoutPanel;
        private ListBox assignedPacsPluginsListBox;
        private ListBox availablePacsPluginsListBox;
        private Panel pacsPluginButtonPanel;
        private Button pacsPluginUnassignButton;
        private Button pacsPluginAssignButton;
        private Label assignedPacsPluginsLabel;
        private Label availablePacsPluginsLabel;

        #endregion

        #endregion
    }
}
