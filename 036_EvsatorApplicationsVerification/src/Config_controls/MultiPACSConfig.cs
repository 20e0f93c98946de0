using Evsator.Application.Framework;
using Evsator.Application.Framework.Config;
using Evsator.Applications.Verification.Helpers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Drawing;

namespace Evsator.Applications.Verification.Config_controls
{
    /// <summary>
    /// A control for editing and validating multipacs service connector configuration
    /// </summary>
    public partial class MultiPACSConfig : UserControl
    {

        /// <summary>
        /// A list of available PACS plugins assemblies
        /// </summary>
        private List<IPACSPlugin> mAvailablePACSPlugins = new List<IPACSPlugin>();

        /// <summary>
        /// A list of PACS connectors configurations
        /// </summary>
        private readonly List<IPACSPluginConfig> mPACSConnectors = new List<IPACSPluginConfig>();

        /// <summary>
        /// A hash table of PACS connectors configuration data
        /// </summary>
        private readonly Dictionary<string, IConfigData> mPACSConnectorConfigData = new Dictionary<string, IConfigData>();

        /// <summary>
        /// A hash table of cached PACS connector list view items
        /// </summary>
        private readonly Dictionary<string, ListViewItem> mPACSConnectorListViewItems = new Dictionary<string, ListViewItem>();

        /// <summary>
        /// The lock object for synchronized access to the PACS connectors
        /// </summary>
        private readonly object mPACSConnectorLock = new object();

        /// <summary>
        /// The message box title
        /// </summary>
        string mMessageBoxCaption = "Validate Plug-in Configuration";

        /// <summary>
        /// The message box icon
        /// </summary>
        MessageBoxIcon mMessageBoxIcon = MessageBoxIcon.Asterisk;

        /// <summary>
        /// The default message box text
        /// </summary>
        string mMessageBoxString = "The plug-in settings have been validated.";

        /// <summary>
        /// The current sort column
        /// </summary>
        private int mSortColumn;

        /// <summary>
        /// The current sort order
        /// </summary>
        private System.Windows.Forms.SortOrder mSortOrder;

        /// <summary>
        /// Initializes a new instance of the <see cref="MultiPACSConfig"/> class.
        /// </summary>
        public MultiPACSConfig()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Gets or sets the list of available PACS plugins.
        /// </summary>
        /// <value>
        /// A list of available PACS plugins.
        /// </value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IPACSPlugin> AvailablePlugins
        {
            get
            {
                return mAvailablePACSPlugins;
            }

            set
            {
                // Stores a private copy of the incoming list, so later changes by the caller do
                // not reach the combo box; null becomes an empty list, so later lookups never see
                // a null collection.
                mAvailablePACSPlugins = value != null ? new List<IPACSPlugin>(value) : new List<IPACSPlugin>();
                // The combo box is bound to the same list that GetPACSPlugin searches, so a
                // SelectedItem from the combo box is the same instance the lookup returns.
                pacsPluginTypeComboBox.DataSource = mAvailablePACSPlugins;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the PACS service is running.
        /// </summary>
        /// <value>
        /// <c>true</c> if the PACS service is running; otherwise, <c>false</c>.
        /// </value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsServiceRunning { get; set; }

        /// <summary>
        /// Gets or sets the application framework.
        /// </summary>
        /// <value>
        /// The application framework.
        /// </value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework Framework { get; set; }

        /// <summary>
        /// Gets or sets the buffered PACS connector.
        /// </summary>
        /// <value>
        /// The buffered PACS connector.
        /// </value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        private IPACSPluginConfig PACSConnectorBuffer { get; set; }

        /// <summary>
        /// Gets or sets the collection of PACS connectors.
        /// </summary>
        /// <value>
        /// The collection of PACS connectors.
        /// </value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<IPACSPluginConfig> PACSConnectors
        {
            get
            {
                // Returns a snapshot, so callers cannot add or remove connectors without going
                // through the setter and its cache rebuild.
                return new List<IPACSPluginConfig>(mPACSConnectors);
            }

            set
            {
                // apply changes
                lock (mPACSConnectorLock)
                {
                    // clear current
                    mPACSConnectors.Clear();
                    // Config data and cached list items are keyed by GUID and are dropped with the
                    // connectors, so no entry from the previous set outlives a replacement.
                    mPACSConnectorConfigData.Clear();
                    mPACSConnectorListViewItems.Clear();

                    // add new
                    if (value != null)
                    {
                        mPACSConnectors.AddRange(value);
                    }

                    // prepare property dictionaries
                    foreach (var myPACSConnector in mPACSConnectors)
                    {
                        // The entry is null when no available plug-in matches the connector's
                        // InternalName; GetConfigData and WritePACSConnectorConfigData treat such
                        // entries as missing.
                        var connectorConfigData = ReadPACSConnectorConfigData(myPACSConnector);
                        mPACSConnectorConfigData[myPACSConnector.GUID] = connectorConfigData;
                    }
                }

                // update view
                ApplyPACSConnectorFilter();
            }
        }

        /// <summary>
        /// Gets or sets the current configuration data.
        /// </summary>
        /// <value>
        /// The current configuration data.
        /// </value>
        internal IConfigData PropertyGridConfiguration
        {
            get
            {
                // Expects the grid to hold nothing or a ConfigDataCustomTypeDescriptor, which is
                // what the setter and GetConfigData assign.
                var configurationData = (PropertyGrid.ConfigDataCustomTypeDescriptor)propertyGrid.SelectedObject;
                return configurationData != null ? configurationData.Configuration : null;
            }

            set
            {
                // Wraps the configuration so the property grid can show its keys as properties;
                // null clears the grid.
                propertyGrid.SelectedObject = value != null ? new PropertyGrid.ConfigDataCustomTypeDescriptor(value) : null;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the selected PACS connector has been modified.
        /// </summary>
        /// <value>
        /// <c>true</c> if the selected PACS connector has been modified; otherwise, <c>false</c>.
        /// </value>
        internal bool SelectedPACSConnectorIsModified
        {
            get
            {
                /* NOTE: UI uses a "buffered" pacs connector configuration to manage adding PACS connector
                 * configurations. On load we create a new connector and put it into the buffer. When the create
                 * button is clicked we add the buffered configuration to the list and create another entry in
                 * the buffer. */
                
                // True if no pacs connector is selected.
                if (pacsConnectorsListView.SelectedIndices.Count == 0) return true;

                // False if more than one PACS connector is selected.
                if (pacsConnectorsListView.SelectedIndices.Count > 1) return false;

                // Get the selected PACS connector.
                var selectedConnector = pacsConnectorsListView.Items[pacsConnectorsListView.SelectedIndices[0]].Tag as IPACSPluginConfig;

                // Shouldn't ever see this since the list view should only contain pacs connectors
                if (selectedConnector == null) return false;

                // Check for changes
                if (String.CompareOrdinal(PACSConnectorBuffer.Description, selectedConnector.Description) != 0) return true;
                // Ordinal comparison, so a change in letter case alone counts as a change.
                if (String.CompareOrdinal(PACSConnectorBuffer.TemplateFile, selectedConnector.TemplateFile) != 0) return true;
                // Reads the stored entry for the buffer's GUID with the indexer, so an entry for
                // that GUID must exist before this check runs.
                if (!Object.Equals(PropertyGridConfiguration, mPACSConnectorConfigData[PACSConnectorBuffer.GUID])) return true;

                // If no changes have been made return false
                return false;
            }
        }

        /// <summary>
        /// Gets the current list of selected PACS connectors.
        /// </summary>
        /// <value>
        /// The current list of selected PACS connectors.
        /// </value>
        internal IEnumerable<IPACSPluginConfig> SelectedPACSConnectors
        {
            get
            {
                // Lazy; selection indices are read on enumeration, so a caller that changes the
                // list while iterating must copy first.
                return pacsConnectorsListView.SelectedIndices.Cast<int>().Select(i => pacsConnectorsListView.Items[i].Tag as IPACSPluginConfig);
            }
        }

        /// <summary>
        /// Applies the PACS service connector filter.
        /// </summary>
        internal void ApplyPACSConnectorFilter()
        {
            // apply filter to listing
            lock (mPACSConnectorLock)
            {
                // When one connector is selected, the buffer shares its GUID, so buffered edits
                // are copied back into the list here; a buffer for a new connector matches no
                // entry and changes nothing.
                if (PACSConnectorBuffer != null)
                {
                    for (int i = 0; i < mPACSConnectors.Count; i++)
                    {
                        // Replaces the entry with a fresh PACSPluginConfig built from the buffer
                        // instead of storing the buffer itself, so later buffer rebuilds do not
                        // alias the list entry.
                        if (mPACSConnectors[i].GUID == PACSConnectorBuffer.GUID)
                        {
                            // decache list item since the list view is virtual and decaches these items anyway
                            mPACSConnectorListViewItems.Remove(PACSConnectorBuffer.GUID);
                            // commit buffered connector
                            mPACSConnectors[i] = new PACSPluginConfig(
                                PACSConnectorBuffer.Enabled,
                                PACSConnectorBuffer.Description,
                                PACSConnectorBuffer.GUID,
                                PACSConnectorBuffer.InternalName,
                                PACSConnectorBuffer.TemplateFile,
                                PACSConnectorBuffer.UpdateBadgeStatus);
                        }
                    }
                }
                // update list
                pacsConnectorsListView.VirtualListSize = mPACSConnectors.Count;
            }

            // refresh view
            pacsConnectorsListView.Refresh();
        }

        /// <summary>
        /// Enables or disables the controls.
        /// </summary>
        internal void EnableOrDisableControls()
        {
            // get number of multipacs pacs connectors licensed
            var requiredLicenseCount = Framework != null ? Framework.MpxLicenseController.LicensedPacses : 0;

            // get number of selected pacs connectors
            var selectedPacsConnectorCount = pacsConnectorsListView.SelectedIndices.Count;

            // enable/disable controls (if necessary)
            updateBadgeStatusCheckBox.Enabled = Framework != null && Framework.Configuration.SuspendBadgeInPacs;

            // Setting these controls raises their change handlers; each handler first compares the
            // control value with the buffer and returns early when they match, which stops the
            // refresh from rebuilding the buffer again.
            updateBadgeStatusCheckBox.Checked = PACSConnectorBuffer != null && PACSConnectorBuffer.UpdateBadgeStatus;
            enabledCheckBox.Checked = PACSConnectorBuffer != null && PACSConnectorBuffer.Enabled;
            descriptionTextBox.Text = PACSConnectorBuffer != null ? PACSConnectorBuffer.Description : string.Empty;
            pacsPluginTypeComboBox.SelectedItem = GetPACSPlugin(PACSConnectorBuffer);
            templateFileTextBox.Text = PACSConnectorBuffer != null ? PACSConnectorBuffer.TemplateFile : string.Empty;
            // Through GetConfigData, this may create and store a new empty configuration for the
            // buffer's GUID as a side effect.
            propertyGrid.SelectedObject = GetConfigData(PACSConnectorBuffer);

            // The license limit must be strictly greater than the connector count: with 3 licensed
            // and 3 connectors, Create stays disabled. A null Framework counts as 0 licenses and
            // disables editing.
            createButton.Enabled = (requiredLicenseCount > mPACSConnectors.Count) && selectedPacsConnectorCount == 0 && pacsPluginTypeComboBox.SelectedItem != null && !String.IsNullOrWhiteSpace(descriptionTextBox.Text) && !String.IsNullOrWhiteSpace(templateFileTextBox.Text);
            // Applied as a second step, so SelectedPACSConnectorIsModified is only read after the
            // basic conditions have been set.
            createButton.Enabled = createButton.Enabled && SelectedPACSConnectorIsModified == true;
            createButton.BackColor = createButton.Enabled ? Color.DarkOrange : SystemColors.Control;

            // Single-connector editors stay enabled for zero or one selection and are disabled for
            // several, matching the null buffer used for a multi-selection.
            enabledCheckBox.Enabled = requiredLicenseCount != 0 && selectedPacsConnectorCount < 2;
            descriptionTextBox.Enabled = requiredLicenseCount != 0 && selectedPacsConnectorCount < 2;
            // The plug-in type can only be chosen for a new connector; an existing connector keeps
            // its type.
            pacsPluginTypeComboBox.Enabled = requiredLicenseCount != 0 && selectedPacsConnectorCount == 0;
            pacsConnectorsGroupBox.Enabled = requiredLicenseCount != 0;
            propertyGrid.Enabled = requiredLicenseCount != 0 && selectedPacsConnectorCount < 2;
            // Removal does not depend on licensing, so connectors above the licensed count can
            // still be removed.
            removeToolStripMenuItem.Enabled = selectedPacsConnectorCount != 0;
            templateFileButton.Enabled = pacsPluginTypeComboBox.SelectedItem != null && selectedPacsConnectorCount < 2 && requiredLicenseCount != 0;
            templateFileTextBox.Enabled = pacsPluginTypeComboBox.SelectedItem != null && selectedPacsConnectorCount < 2 && requiredLicenseCount != 0;
            validateConfigurationParametersButton.Enabled = pacsPluginTypeComboBox.SelectedItem != null && selectedPacsConnectorCount < 2 && requiredLicenseCount != 0;
        }

        /// <summary>
        /// Gets the PACS connector configuration data.
        /// </summary>
        /// <param name="connector">The PACS connector configuration.</param>
        /// <returns>
        /// The PACS connector configuration data if found; otherwise, <c>null</c>.
        /// </returns>
        internal PropertyGrid.ConfigDataCustomTypeDescriptor GetConfigData(IPACSPluginConfig connector)
        {
            // Get pacs connector.
            if (connector == null) return null;

            // Get pacs connector type.
            var connectorType = GetPACSPlugin(connector);

            // Check if connector type was found.
            if (connectorType == null) return null;

            // Create configuration data if none exists.
            if (!mPACSConnectorConfigData.ContainsKey(connector.GUID)) mPACSConnectorConfigData[connector.GUID] = connectorType.ConfigurationMetaData.NewConfiguration();

            // Create wrapper class and return.
            return new PropertyGrid.ConfigDataCustomTypeDescriptor(mPACSConnectorConfigData[connector.GUID]);
        }

        /// <summary>
        /// Gets the configuration serializer.
        /// </summary>
        /// <param name="connector">The PACS connector.</param>
        /// <returns>
        /// A configuration serializer.
        /// </returns>
        internal IConfigurationSerializer GetConfigurationSerializer(IPACSPluginConfig connector)
        {
            // Configuration is scoped by connector GUID, so each connector keeps its own settings
            // in the shared serializer. Framework must be set before this is called.
            return new ConfigurationSerializerWrapper(connector.GUID, Framework.ConfigSerializer);
        }

        /// <summary>
        /// Gets the PACS plugin instance associated with the PACS connector.
        /// </summary>
        /// <param name="connector">The PACS connector.</param>
        /// <returns>
        /// The PACS plugin associated with the PACS connector; otherwise, <c>null</c>.
        /// </returns>
        internal IPACSPlugin GetPACSPlugin(IPACSPluginConfig connector)
        {
            // SingleOrDefault throws if two available plug-ins share an InternalName. A null
            // connector matches nothing and gives null.
            return AvailablePlugins.SingleOrDefault(p => connector != null && p.InternalName == connector.InternalName);
        }

        /// <summary>
        /// Creates a new PACS connector using a default PACS plugin if available.
        /// </summary>
        /// <returns>
        /// A new PACS connector.
        /// </returns>
        internal IPACSPluginConfig NewPACSConnector()
        {
            // Get suggested pacs plugin.
            IPACSPlugin plugin = null;

            // Check for available plugins and select one if found.
            if (AvailablePlugins != null)
            {
                // The proxy plug-in is used as the default only when it is the only plug-in
                // available; otherwise the first other plug-in in list order is chosen.
                var multiPacsProxyPlugin = AvailablePlugins.FirstOrDefault(p => p.InternalName == "multipacsproxy");

                var allOtherAvailablePlugins = AvailablePlugins.Where(p => p.InternalName != "multipacsproxy").ToList();

                // Example: plug-ins [multipacsproxy, A, B] give A; [multipacsproxy] gives the
                // proxy; an empty list gives null and empty metadata.
                plugin = allOtherAvailablePlugins.Count == 0 ? multiPacsProxyPlugin : allOtherAvailablePlugins.First();
            }

            // Get metadata.
            var pluginDisplayName = plugin != null ? plugin.DisplayName : string.Empty;
            var pluginInternalName = plugin != null ? plugin.InternalName : string.Empty;
            var pluginTemplateFileName = string.Empty;
            if (!string.IsNullOrWhiteSpace(pluginDisplayName))
            {
                // Example: DisplayName "A" gives <application directory>\templates\A-template.xml.
                // pacsPluginTypeComboBox_SelectedIndexChanged builds the same path to recognize
                // untouched defaults, so both formats must stay in step.
                var directory = Path.Combine(AppFramework.ApplicationDirectory, "templates");
                var fileName = String.Format("{0}-template.xml", pluginDisplayName);
                pluginTemplateFileName = Path.Combine(directory, fileName);
            }
            var pluginPacsConnectorDescription = string.Empty;
            if (!string.IsNullOrWhiteSpace(pluginDisplayName))
            {
                // The same "New {0} Connector" format is used to detect an untouched description
                // when the plug-in type changes.
                pluginPacsConnectorDescription = String.Format("New {0} Connector", pluginDisplayName);
            }

            // Create new connector buffer.
            return new PACSPluginConfig(true, pluginPacsConnectorDescription, Guid.NewGuid().ToString().ToLowerInvariant(), pluginInternalName, pluginTemplateFileName, true);
        }

        /// <summary>
        /// Reads the PACS connector configuration data from the configuration serializer ignoring those keys not belonging to the plugin type.
        /// </summary>
        /// <param name="connector">The PACS connector configuration.</param>
        /// <returns>
        /// The PACS connector configuration data.
        /// </returns>
        internal IConfigData ReadPACSConnectorConfigData(IPACSPluginConfig connector)
        {
            // Get type
            var type = GetPACSPlugin(connector);

            // Get serializer
            var serializer = GetConfigurationSerializer(connector);

            // Check if type was found
            if (type == null) return null;

            // Convert legacy plugin configuration.
            Framework.Configuration.ConvertLegacyPluginConfiguration(serializer, type);

            // Create dictionary from current configuration.
            var dictionary = serializer.Get<IDictionary<string, object>>("Plugin.Config." + type.InternalName);

            // Create new configuration.
            var configuration = type.ConfigurationMetaData.NewConfiguration();

            // Read configuration from current configuration if any.
            if (dictionary != null && dictionary.Count != 0)
            {
                // Using data from the configuration serailizer.
                foreach (var pair in dictionary) configuration.Put(pair.Key, pair.Value);
            }

            // Return configuration.
            return configuration;
        }

        /// <summary>
        /// Writes the stored configuration for the connector under "Plugin.Config." plus the
        /// plug-in's InternalName in that connector's GUID scope. Does nothing when no plug-in
        /// matches.
        /// </summary>
        internal void WritePACSConnectorConfigData(IPACSPluginConfig connector)
        {
            // Get type
            var pluginType = GetPACSPlugin(connector);

            // Get serializer
            var connectorConfigurationSerializer = GetConfigurationSerializer(connector);

            // Check if type was found
            if (pluginType == null) return;

            // Check for, and create if missing, a pacs connector configuration data dictionary
            lock (mPACSConnectorLock)
            {
                // Uses the indexer, so an entry for the GUID must already exist; only an existing
                // null entry is replaced with a new empty configuration.
                if (mPACSConnectorConfigData[connector.GUID] == null)
                {
                    mPACSConnectorConfigData[connector.GUID] = pluginType.ConfigurationMetaData.NewConfiguration();
                }
            }

            // Create config dictionary.
            var configValues = new Dictionary<string, object>();
            // Copies every key into a plain dictionary, the same shape that
            // ReadPACSConnectorConfigData reads back.
            foreach (var key in mPACSConnectorConfigData[connector.GUID].Keys)
            {
                configValues.Add(key, mPACSConnectorConfigData[connector.GUID].Get(key));
            }

            // Write config dictionary.
            connectorConfigurationSerializer.Set("Plugin.Config." + pluginType.InternalName, configValues);
        }

        /// <summary>
        /// Handles the Click event of the clearButton control.
        /// </summary>
        private void clearButton_Click(object sender, EventArgs e)
        {
            // clear selected connector configuration
            if (pacsConnectorsListView.SelectedIndices.Count == 0 && PACSConnectorBuffer != null)
                GetConfigurationSerializer(PACSConnectorBuffer).Clear();

            // deselect all
            pacsConnectorsListView.SelectedIndices.Clear();

            // reset
            PACSConnectorBuffer = NewPACSConnector();

            // refresh user interface
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the Click event of the createButton control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void createButton_Click(object sender, EventArgs e)
        {
            // only create the PACS connector if no list items are selected
            if (pacsConnectorsListView.SelectedIndices.Count == 0)
            {
                // lock collection for update
                lock (mPACSConnectorLock)
                {
                    // commit buffered connector
                    mPACSConnectors.Add(PACSConnectorBuffer);
                    // The grid's current configuration is stored for the new GUID before writing,
                    // because WritePACSConnectorConfigData serializes whatever is stored for that
                    // GUID.
                    mPACSConnectorConfigData[PACSConnectorBuffer.GUID] = PropertyGridConfiguration;
                }

                // commit configuration data
                WritePACSConnectorConfigData(PACSConnectorBuffer);

                // reset buffered connector for addition of next item
                PACSConnectorBuffer = NewPACSConnector();
            }

            // refresh view
            ApplyPACSConnectorFilter();

            // refresh user interface
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the TextChanged event of the descriptionTextBox control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void descriptionTextBox_TextChanged(object sender, EventArgs e)
        {
            // apply changes
            if (PACSConnectorBuffer != null)
            {
                // The guard stops the loop when EnableOrDisableControls writes the same text back
                // into the box.
                if (Object.Equals(descriptionTextBox.Text, PACSConnectorBuffer.Description)) return;
                PACSConnectorBuffer = new PACSPluginConfig(
                    PACSConnectorBuffer.Enabled,
                    descriptionTextBox.Text,
                    PACSConnectorBuffer.GUID,
                    PACSConnectorBuffer.InternalName,
                    PACSConnectorBuffer.TemplateFile,
                    PACSConnectorBuffer.UpdateBadgeStatus);
            }

            // ensure changes are written to the PACS connectors collection
            ApplyPACSConnectorFilter();

            // refresh controls
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the ColumnClick event of the pacsConnectorsListView control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="ColumnClickEventArgs"/> instance containing the event data.</param>
        private void pacsConnectorsListView_ColumnClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
        {
            // update sort via toggle
            if (e.Column == mSortColumn)
            {
                // Clicking the current sort column toggles the order; if no order has been set
                // yet, it starts at Ascending.
                switch (mSortOrder)
                {
                    case System.Windows.Forms.SortOrder.Ascending:
                        mSortOrder = System.Windows.Forms.SortOrder.Descending;
                        break;

                    case System.Windows.Forms.SortOrder.Descending:
                        mSortOrder = System.Windows.Forms.SortOrder.Ascending;
                        break;

                    default:
                        mSortOrder = System.Windows.Forms.SortOrder.Ascending;
                        break;
                }
            }
            else
            {
                // update sort for new column click
                mSortColumn = e.Column;
                // A newly chosen column always starts ascending.
                mSortOrder = System.Windows.Forms.SortOrder.Ascending;
            }

            // update view
            foreach (ColumnHeader myColumnHeader in pacsConnectorsListView.Columns)
            {
                // Remove existing symbols from the column header
                myColumnHeader.Text = Convert.ToString(myColumnHeader.Tag);

                // add new sort symbol to text of sort column
                if (mSortColumn == myColumnHeader.Index && mSortOrder == SortOrder.Ascending) myColumnHeader.Text = myColumnHeader.Text + " ↑";
                // Header Tags hold the plain captions, so the text is rebuilt from the Tag on each
                // click and arrows never pile up.
                if (mSortColumn == myColumnHeader.Index && mSortOrder == SortOrder.Descending) myColumnHeader.Text = myColumnHeader.Text + " ↓";
            }

            // get current pacs connector collection for linq query/sort result
            var connectors = new List<IPACSPluginConfig>(mPACSConnectors).AsEnumerable();
            // Only columns 0 and 1 have sort keys; any other index keeps the current order.
            switch (mSortColumn)
            {
                case 0:
                    // sort by pacs connector descripion
                    switch (mSortOrder)
                    {
                        case System.Windows.Forms.SortOrder.Ascending:
                            connectors = connectors.OrderBy(myPACSConnector => myPACSConnector.Description);
                            break;
                        case SortOrder.Descending:
                            connectors = connectors.OrderByDescending(myPACSConnector => myPACSConnector.Description);
                            break;
                    }
                    break;

                case 1:
                    // sort by pacs connector type (descripion)
                    switch (mSortOrder)
                    {
                        case System.Windows.Forms.SortOrder.Ascending:
                            // Each connector is paired with its plug-in so the lookup runs once
                            // per connector; connectors without a plug-in sort under an empty
                            // name.
                            connectors = connectors
                                .Select(p => new { PlugIn = GetPACSPlugin(p), Connector = p })
                                .OrderBy(p => (p.PlugIn != null ? p.PlugIn.DisplayName : string.Empty))
                                .Select(p => p.Connector);
                            break;
                        case SortOrder.Descending:
                            connectors = connectors
                                .Select(p => new { PlugIn = GetPACSPlugin(p), Connector = p })
                                .OrderByDescending(p => (p.PlugIn != null ? p.PlugIn.DisplayName : string.Empty))
                                .Select(p => p.Connector);
                            break;
                    }
                    break;
            }

            // lock collection for update
            lock (mPACSConnectorLock)
            {
                // update collection
                mPACSConnectors.Clear();
                // The query runs over the copy made above, so clearing mPACSConnectors before
                // enumeration does not empty the result.
                mPACSConnectors.AddRange(connectors);
            }

            // update list items
            ApplyPACSConnectorFilter();

            // refresh user interface
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the CheckedChanged event of the enabledCheckBox control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void enabledCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // apply changes
            if (PACSConnectorBuffer != null)
            {
                // The guard stops the loop when EnableOrDisableControls sets the same checked
                // state.
                if (Object.Equals(enabledCheckBox.Checked, PACSConnectorBuffer.Enabled)) return;
                PACSConnectorBuffer = new PACSPluginConfig(
                    enabledCheckBox.Checked,
                    PACSConnectorBuffer.Description,
                    PACSConnectorBuffer.GUID,
                    PACSConnectorBuffer.InternalName,
                    PACSConnectorBuffer.TemplateFile,
                    PACSConnectorBuffer.UpdateBadgeStatus);
            }

            // ensure changes are written to the PACS connectors collection
            ApplyPACSConnectorFilter();

            // refresh controls
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the RetrieveVirtualItem event of the pacsConnectorsListView control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.RetrieveVirtualItemEventArgs"/> instance containing the event data.</param>
        private void pacsConnectorsListView_RetrieveVirtualItem(object sender, RetrieveVirtualItemEventArgs e)
        {
            // The list view asks for items by index; the lock keeps the index and the connector
            // list consistent while the item is built.
            lock (mPACSConnectorLock)
            {
                // validate pacs connector
                var connector = mPACSConnectors.ElementAtOrDefault(e.ItemIndex);
                // An index past the end gives null, and no item is supplied.
                if (connector == null) return;

                // decache (if possible) or cache list view item
                ListViewItem listViewItem;
                // Items are cached by GUID; ApplyPACSConnectorFilter removes the entry of an
                // edited connector so its row is rebuilt with the new text.
                if (!mPACSConnectorListViewItems.TryGetValue(connector.GUID, out listViewItem))
                {
                    // cache
                    listViewItem = new ListViewItem
                    {
                        Name = connector.GUID,
                        Tag = connector,
                        Text = connector.Description
                    };
                    var plugin = GetPACSPlugin(connector);
                    // The second column is the plug-in display name, or empty when no plug-in
                    // matches.
                    listViewItem.SubItems.Add(plugin != null ? plugin.DisplayName : string.Empty);
                    mPACSConnectorListViewItems.Add(connector.GUID, listViewItem);
                }

                // return PACS connector list view item
                e.Item = listViewItem;
            }
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the pacsConnectorsListView control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void pacsConnectorsListView_SelectedIndexChanged(object sender, EventArgs e)
        {
            switch (pacsConnectorsListView.SelectedIndices.Count)
            {
                // No selection starts a fresh unsaved connector with a new GUID.
                case 0:
                    PACSConnectorBuffer = NewPACSConnector();
                    break;
                case 1:
                    // The selected connector itself becomes the buffer; later edits replace the
                    // buffer with copies that share its GUID and are committed back by
                    // ApplyPACSConnectorFilter.
                    PACSConnectorBuffer = SelectedPACSConnectors.FirstOrDefault();
                    break;
                default:
                    // With several connectors selected there is no buffer, and the single-item
                    // editors are cleared and disabled.
                    PACSConnectorBuffer = null;
                    break;
            }

            // refresh user interface
            EnableOrDisableControls();
        }

        /// <summary>
        /// Provides custom formatting for the pacs plugin type combobox.
        /// </summary>
        public void pacsPluginTypeComboBox_Format(object sender, ListControlConvertEventArgs e)
        {
            var dspName = e.ListItem as IPACSPlugin;
            // Items that are not plug-ins are shown as empty text.
            e.Value = dspName != null ? dspName.DisplayName : string.Empty;
        }

        /// <summary>
        /// Handles the SelectedIndexChanged event of the pacsPluginTypeComboBox control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void pacsPluginTypeComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // apply changes
            if (PACSConnectorBuffer != null)
            {
                var currentSelectedComboItemPlugin = pacsPluginTypeComboBox.SelectedItem as IPACSPlugin;
                var currentLookupPacsPlugin = GetPACSPlugin(PACSConnectorBuffer);

                // Builds the description and template path the old plug-in would have produced by
                // default, to tell untouched defaults from user input.
                var currentAutoGeneratedDescription = (currentLookupPacsPlugin != null) ? String.Format("New {0} Connector", currentLookupPacsPlugin.DisplayName) : string.Empty;
                var currentLookupPlugInDisplayName = (currentLookupPacsPlugin != null) ? currentLookupPacsPlugin.DisplayName : string.Empty;
                var currentAutoGeneratedPlugInTemplateFileDirectory = Path.Combine(Path.Combine(AppFramework.ApplicationDirectory, "templates"), currentLookupPlugInDisplayName + "-template.xml");

                var futureAutoGeneratedPacsConnectorDescription = (currentSelectedComboItemPlugin != null) ? String.Format("New {0} Connector", currentSelectedComboItemPlugin.DisplayName) : string.Empty;
                var futurePlugInDisplayName = (currentSelectedComboItemPlugin != null) ? currentSelectedComboItemPlugin.DisplayName : string.Empty;
                var futureAutoGeneratedPlugInTemplateFileDirectory = Path.Combine(Path.Combine(AppFramework.ApplicationDirectory, "templates"), futurePlugInDisplayName + "-template.xml");

                var futurePacsConnectorTemplateFile = PACSConnectorBuffer.TemplateFile;

                // The template path is replaced only when it is empty or still the old default.
                // Example: "...\templates\A-template.xml" becomes "...\templates\B-template.xml"
                // on switching from A to B; a user-chosen file is kept.
                if (string.IsNullOrWhiteSpace(futurePacsConnectorTemplateFile) || String.CompareOrdinal(futurePacsConnectorTemplateFile, currentAutoGeneratedPlugInTemplateFileDirectory) == 0)
                {
                    futurePacsConnectorTemplateFile = futureAutoGeneratedPlugInTemplateFileDirectory;
                }

                var futurePacsConnectorDescription = PACSConnectorBuffer.Description;
                // The description follows the same rule: "New A Connector" becomes "New B
                // Connector", while custom text is kept.
                if (string.IsNullOrWhiteSpace(futurePacsConnectorDescription) || String.CompareOrdinal(futurePacsConnectorDescription, currentAutoGeneratedDescription) == 0)
                {
                    futurePacsConnectorDescription = futureAutoGeneratedPacsConnectorDescription;
                }

                PACSConnectorBuffer = new PACSPluginConfig(
                    PACSConnectorBuffer.Enabled,
                    futurePacsConnectorDescription,
                    PACSConnectorBuffer.GUID,
                    currentSelectedComboItemPlugin != null ? currentSelectedComboItemPlugin.InternalName : string.Empty,
                    futurePacsConnectorTemplateFile,
                    PACSConnectorBuffer.UpdateBadgeStatus);

                // check if PACS plugin has changed - clear configuration data if so
                if (currentLookupPacsPlugin != currentSelectedComboItemPlugin)
                {
                    // The plug-in reference changed, so the old settings do not fit the new type
                    // and are replaced with an empty configuration, or null when nothing is
                    // selected.
                    mPACSConnectorConfigData[PACSConnectorBuffer.GUID] = currentSelectedComboItemPlugin != null
                        ? currentSelectedComboItemPlugin.ConfigurationMetaData.NewConfiguration()
                        : null;
                }
            }

            // ensure changes are written to the PACS connectors collection
            ApplyPACSConnectorFilter();

            // refresh controls
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the PropertyValueChanged event of the propertyGrid control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.PropertyValueChangedEventArgs"/> instance containing the event data.</param>
        private void propertyGrid_PropertyValueChanged(object sender, PropertyValueChangedEventArgs e)
        {
            // exit if there is no buffered pacs plugin configuration
            if (PACSConnectorBuffer == null) return;

            // retrieve current expanded ConfigDataCustomTypeDescriptor
            var configurationData = propertyGrid.SelectedObject as PropertyGrid.ConfigDataCustomTypeDescriptor;
            // The grid's object can be missing when the buffer's plug-in had no configuration when
            // it was shown.
            var currentConfiguration = configurationData != null
                ? configurationData.Configuration : null;

            // create new configuration if necessary
            if (currentConfiguration == null)
            {
                var pacsPlugin = GetPACSPlugin(PACSConnectorBuffer);

                if (pacsPlugin != null)
                {
                    currentConfiguration = pacsPlugin.ConfigurationMetaData.NewConfiguration();
                }
            }

            // commit assignment and write values immediately
            if (currentConfiguration != null)
            {
                // Property edits are written straight to the serializer, even for a connector that
                // has not been created yet.
                mPACSConnectorConfigData[PACSConnectorBuffer.GUID] = currentConfiguration;
                WritePACSConnectorConfigData(PACSConnectorBuffer);
            }
        }

        /// <summary>
        /// Handles the Click event of the removeToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void removeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // Copied first, because removing connectors changes the list that the selection
            // indices refer to.
            foreach (var myPACSConnector in SelectedPACSConnectors.ToList())
            {
                // checks for connectors that have not yet been saved
                if (Framework.Configuration.PACSPlugins.Count(p => (p.GUID == myPACSConnector.GUID)) == 0)
                {
                    // Settings are cleared only for connectors that are not in the framework's
                    // saved connector list.
                    GetConfigurationSerializer(myPACSConnector).Clear();
                }
                mPACSConnectorConfigData.Remove(myPACSConnector.GUID);
                mPACSConnectorListViewItems.Remove(myPACSConnector.GUID);
                mPACSConnectors.Remove(myPACSConnector);
            }

            // update list items
            ApplyPACSConnectorFilter();
        }

        /// <summary>
        /// Handles the Click event of the templateFileButton control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void templateFileButton_Click(object sender, EventArgs e)
        {
            if (PACSConnectorBuffer == null) return;

            // set starting folder and filename
            openFileDialog.InitialDirectory = Path.Combine(AppFramework.ApplicationDirectory, "templates");
            // Starts from the current text, or from "<plug-in display name>.xml", or from "*.xml"
            // when no plug-in matches.
            openFileDialog.FileName = templateFileTextBox.Text;
            if (string.IsNullOrWhiteSpace(openFileDialog.FileName))
            {
                var connectorPlugin = GetPACSPlugin(PACSConnectorBuffer);
                openFileDialog.FileName = ((connectorPlugin != null ? connectorPlugin.DisplayName : "*") + ".xml");
            }

            // show dialog
            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                // load file via updating the user interface state
                templateFileTextBox.Text = openFileDialog.FileName;
            }

            // ensure changes are written to the PACS connectors collection
            ApplyPACSConnectorFilter();

            // refresh controls
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the TextChanged event of the templateFileTextBox control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void templateFileTextBox_TextChanged(object sender, EventArgs e)
        {
            // apply changes
            if (PACSConnectorBuffer != null)
            {
                // The guard stops the loop when EnableOrDisableControls writes the same path back.
                if (Object.Equals(templateFileTextBox.Text, PACSConnectorBuffer.TemplateFile)) return;
                PACSConnectorBuffer = new PACSPluginConfig(
                    PACSConnectorBuffer.Enabled,
                    PACSConnectorBuffer.Description,
                    PACSConnectorBuffer.GUID,
                    PACSConnectorBuffer.InternalName,
                    templateFileTextBox.Text,
                    PACSConnectorBuffer.UpdateBadgeStatus);
            }

            // ensure changes are written to the PACS connectors collection
            ApplyPACSConnectorFilter();

            // refresh controls
            EnableOrDisableControls();
        }

        /// <summary>
        /// Handles the Click event of the validateConfigurationParametersButton control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void validateConfigurationParametersButton_Click(object sender, EventArgs e)
        {
            // exit if there is no buffered connector
            if (PACSConnectorBuffer == null) return;

            // check if no plugin exists to validate configuration
            if (GetPACSPlugin(PACSConnectorBuffer) == null) return;

            // disable button while async validation is running
            validateConfigurationParametersButton.Enabled = false;

            // kick off async validation
            if (!backgroundWorker.IsBusy)
                backgroundWorker.RunWorkerAsync();
        }

        /// <summary>
        /// Handles the Load event of the MultiPACSConfig control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void MultiPACSConfig_Load(object sender, EventArgs e)
        {
            // reset buffered connector
            PACSConnectorBuffer = NewPACSConnector();

            // refresh user interface
            EnableOrDisableControls();

            // prepare user interface with minor formatting
            propertyGrid.SetPropertyGridHelpLines(3);
            // Puts the grid splitter at 30% of the grid width, so names take about a third and
            // values the rest.
            propertyGrid.SetPropertyGridSplitterPosition(propertyGrid.Width * 30 / 100);
        }

        /// <summary>
        /// Handles the RunWorkerCompleted event of the backgroundWorker control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.ComponentModel.RunWorkerCompletedEventArgs"/> instance containing the event data.</param>
        private void backgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // exit if the window handle is no longer valid
            if (!IsHandleCreated || IsDisposed) return;

            // notify user
            if (!IsServiceRunning)
            {
                // DoWork resets caption and text before each run, so these suffixes are appended
                // once per validation.
                mMessageBoxCaption += " Locally";
                mMessageBoxString += " Note: Validation was performed by PACS Service Administration because the PACS Service is not running.";
            }

            // show validation result
            MessageBox.Show(this, mMessageBoxString, mMessageBoxCaption, MessageBoxButtons.OK, mMessageBoxIcon);

            // enable button now that validation is complete
            validateConfigurationParametersButton.Enabled = true;
        }

        /// <summary>
        /// Handles the DoWork event of the backgroundWorker control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.ComponentModel.DoWorkEventArgs"/> instance containing the event data.</param>
        private void backgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // reset message
            mMessageBoxCaption = "Validate Plug-in Configuration";
            // Runs on a worker thread and reads PACSConnectorBuffer and IsServiceRunning from
            // there; the result is passed back through these fields to RunWorkerCompleted.
            mMessageBoxIcon = MessageBoxIcon.Asterisk;
            mMessageBoxString = "The plug-in settings have been validated.";

            // validate plugin configuration
            try
            {
                // read current connector configuration
                var connectorConfiguration = ReadPACSConnectorConfigData(PACSConnectorBuffer);

                // find plugin
                var plugin = GetPACSPlugin(PACSConnectorBuffer);

                // validate plugin configuration
                if (IsServiceRunning)
                {
                    // The running service receives the plug-in assembly's CodeBase, with settings
                    // read from the serializer and not from the grid.
                    Framework.RemoteCommunications.ValidateConfiguration(plugin != null ? plugin.GetType().Assembly.CodeBase : string.Empty, connectorConfiguration);
                }
                else
                {
                    // Locally the plug-in object validates the same configuration in this process.
                    if (plugin != null) plugin.ValidateConfiguration(connectorConfiguration);
                }
            }
            catch (Exception exc)
            {
                // update notification message
                mMessageBoxIcon = MessageBoxIcon.Exclamation;
                // A failure is reported as the exception message with a warning icon; any
                // exception type ends here.
                mMessageBoxString = exc.Message;
            }
        }

        /// <summary>
        /// Handles the CheckedChanged event of the updateBadgeStatusCheckBox control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void updateBadgeStatusCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // apply changes
            if (PACSConnectorBuffer != null)
            {
                // Unlike the other handlers this one has no equality guard, so it rebuilds the
                // buffer on every change; this does not loop, because setting Checked to its
                // current value raises no event.
                PACSConnectorBuffer = new PACSPluginConfig(
                    PACSConnectorBuffer.Enabled,
                    PACSConnectorBuffer.Description,
                    PACSConnectorBuffer.GUID,
                    PACSConnectorBuffer.InternalName,
                    PACSConnectorBuffer.TemplateFile,
                    updateBadgeStatusCheckBox.Checked);
            }

            // ensure changes are written to the PACS connectors collection
            ApplyPACSConnectorFilter();

            // refresh controls
            EnableOrDisableControls();
        }

    }

}
