/*
 * Lets the user edit a PACS plug-in's configuration in a PropertyGrid and validate it on a
 * background thread. The configuration is held only as the grid's SelectedObject, wrapped in
 * ConfigDataCustomTypeDescriptor; PacsPluginConfigData wraps and unwraps it. Assigning
 * PacsPluginType builds a fresh configuration from the plug-in's metadata and carries over
 * previous values whose name and type still match. The validate button starts a BackgroundWorker
 * whose DoWork validates either remotely or through the plug-in, depending on
 * IsPacsServiceRunning, and stores the outcome in the message box properties; RunWorkerCompleted
 * then shows that outcome. Grid edits and plug-in changes clear IsPacsPluginConfigDataValidated.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using Evsator.Application.Framework;
using Evsator.Application.Framework.Config;
using Evsator.Applications.Verification.Helpers;
using Evsator.Applications.Verification.PropertyGrid;

namespace Evsator.Applications.Verification.Wizard
{
    public class PacsWizardPageControl : UserControl
    {
        private IContainer components = null;
        private TableLayoutPanel pacsTableLayoutPanel;
        private System.Windows.Forms.PropertyGrid pluginParametersPropertyGrid;
        private Button validateButton;
        private BackgroundWorker backgroundWorker;
        private Label pluginParametersBlurbLabel;

        /// <summary>
        /// The three message box properties pass the result from DoWork to RunWorkerCompleted.
        /// DoWork resets them at the start of each run, so text from an earlier run, including the
        /// appended " Locally" suffix, does not pile up.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        private string MessageBoxCaption { get; set; } = "Validate Plug-in Configuration";

        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        private MessageBoxIcon MessageBoxIcon { get; set; } = MessageBoxIcon.Asterisk;

        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        private string MessageBoxString { get; set; } = "The plug-in settings have been validated.";

        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework { get; set; }

        /// <summary>
        /// Set to true only in DoWork after validation returns without an exception. It is cleared
        /// by any grid edit and by assigning PacsPluginType.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public bool IsPacsPluginConfigDataValidated { get; private set; }

        /// <summary>
        /// Set by the host. It chooses remote or local validation in DoWork and decides whether
        /// RunWorkerCompleted adds the local-validation note.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public bool IsPacsServiceRunning { get; set; }

        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public IConfigData PacsPluginConfigData
        {
            get
            {
                // The as cast gives null when the grid holds nothing or holds a different object,
                // and the null-conditional then returns null instead of throwing.
                var cdct = pluginParametersPropertyGrid.SelectedObject as ConfigDataCustomTypeDescriptor;

                return cdct?.Configuration;
            }
            // Each assignment creates a new wrapper for the grid to display; assigning null clears
            // the grid.
            set { pluginParametersPropertyGrid.SelectedObject = value != null ? new ConfigDataCustomTypeDescriptor (value) : null; }
        }

        /// <summary>
        /// Force assignment via Property. Handle IPACSPlugin.ConfigurationMetaData.NewConfiguration();
        /// <see cref="PacsPluginConfigData"/>.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public IPACSPlugin PacsPluginType
        {
            get { return PacsPluginTypeInternal; }
            set
            {
                // A null plug-in, or one whose metadata is null, leaves the new configuration
                // null. The copy loop is then skipped and the grid is cleared.
                var pacsPluginConfigData = value?.ConfigurationMetaData?.NewConfiguration();

                // Assign new value to IConfigData by name
                if (PacsPluginConfigData != null && pacsPluginConfigData != null)
                    foreach (var configData in PacsPluginConfigData.MetaData.Elements)
                        if (pacsPluginConfigData.MetaData.Get (configData.Name) != null)
                            if (pacsPluginConfigData.MetaData.Get (configData.Name).ValueType == configData.ValueType &&
                                pacsPluginConfigData.MetaData.Get (configData.Name).ValueTypeHint == configData.ValueTypeHint)
                            {
                                // A value is copied only for an element name that exists in both
                                // configurations with the same ValueType and ValueTypeHint. For
                                // example, an old "Port" of type int carries over to a new int
                                // "Port", but keeps the new default if the new "Port" is a string;
                                // names found only in the old configuration are dropped.
                                var cellValue = PacsPluginConfigData.Get (configData.Name);

                                pacsPluginConfigData.Put (configData.Name, cellValue);
                            }

                // This order matters: the loop above reads the old configuration through the
                // getter, so the grid must not be replaced before the copy finishes. The new
                // configuration has not been validated, so the flag is cleared.
                IsPacsPluginConfigDataValidated = false;
                PacsPluginConfigData = pacsPluginConfigData;
                PacsPluginTypeInternal = value;
            }
        }

        /// <summary>
        /// This internal property doesnt clone <see cref="PacsPluginConfigData"/> ever.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        internal IPACSPlugin PacsPluginTypeInternal { get; set; }

        public PacsWizardPageControl ()
        {
            InitializeComponent ();
        }

        /// <summary>
        /// On thread-worker thread. Dont alter message box properties otherwise.
        /// </summary>
        private void backgroundWorker_DoWork (object sender, DoWorkEventArgs e)
        {
            // Starts each run from the success caption, icon and text, which the catch block
            // overwrites on failure.
            MessageBoxCaption = "Validate Plug-in Configuration";
            MessageBoxIcon = MessageBoxIcon.Asterisk;
            MessageBoxString = "The plug-in settings have been validated.";

            try
            {
                // When the service is running, the configuration goes to RemoteCommunications with
                // the plug-in assembly's CodeBase, or an empty string if no plug-in type is set.
                // Otherwise the plug-in validates it locally, and with no plug-in type nothing is
                // called.
                if (IsPacsServiceRunning)
                    ApplicationFramework.RemoteCommunications.ValidateConfiguration (PacsPluginType?.GetType ().Assembly.CodeBase ?? string.Empty, PacsPluginConfigData);
                else
                    PacsPluginType?.ValidateConfiguration (PacsPluginConfigData);

                // Reached only when neither call throws. With no plug-in type and the service not
                // running, this is still reached.
                IsPacsPluginConfigDataValidated = true;
            }
            catch (Exception ex)
            {
                // On failure only the icon and text change; the caption stays, and the validated
                // flag keeps the value it had before the run.
                MessageBoxIcon = MessageBoxIcon.Exclamation;
                MessageBoxString = ex.Message;
            }
        }

        /// <summary>
        /// On Main UI thread. Can alter message box properties and show GUI.
        /// </summary>
        private void backgroundWorker_RunWorkerCompleted (object sender, RunWorkerCompletedEventArgs e)
        {
            // When the handle is gone or the control is disposed, no message is shown and the
            // button stays disabled.
            if (!this.IsHandleCreated || this.IsDisposed)
                // Cannot Invoke - MainForm is probably closing.
                return;

            if (!IsPacsServiceRunning)
            {
                // Appended after DoWork has finished, on the UI thread, so the suffix is added
                // once per run because DoWork reset the text.
                MessageBoxCaption += " Locally";
                MessageBoxString += " Note: Validation was performed by PACS Service Administration because the PACS Service is not running.";
            }

            // Show user
            MessageBox.Show (this, MessageBoxString, MessageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon);

            // MessageBox.Show is modal, so the button comes back only after the user closes the
            // message.
            validateButton.Enabled = true;
        }

        private void pluginParametersPropertyGrid_PropertyValueChanged (object s, PropertyValueChangedEventArgs e)
        {
            // Signal a good configuration needs to be re-validated
            IsPacsPluginConfigDataValidated = false;
        }

        /// <summary>
        /// Validates the PacsPluginConfigData.
        /// </summary>
        private void validateButton_Click (object sender, EventArgs e)
        {
            // Disabling first prevents a second click while the worker runs.
            validateButton.Enabled = false;

            // The IsBusy check avoids calling RunWorkerAsync on a busy worker, which
            // BackgroundWorker rejects with an InvalidOperationException.
            if (!backgroundWorker.IsBusy)
                backgroundWorker.RunWorkerAsync ();
        }

        /// <summary>
        /// Called when the control is loaded.
        /// </summary>
        private void PacsWizardPageControl_Load (object sender, EventArgs e)
        {
            // Shows three lines of help text and puts the name/value splitter at 30% of the grid
            // width; with integer math, a width of 394 gives 394 * 30 / 100 = 118 pixels.
            PropertyGridExt.SetPropertyGridHelpLines (pluginParametersPropertyGrid, 3);
            PropertyGridExt.SetPropertyGridSplitterPosition (pluginParametersPropertyGrid, pluginParametersPropertyGrid.Width * 30 / 100); // 30%

            // Fills the grid with a fresh default configuration on load only when none is set,
            // keeping any values carried over by the PacsPluginType setter.
            if (PacsPluginType != null && PacsPluginConfigData == null)
                PacsPluginConfigData = PacsPluginType.ConfigurationMetaData.NewConfiguration ();
        }

        protected override void Dispose (bool disposing)
        {
            // Disposes the designer container only when one exists, and then lets the base class
            // release the control.
            if (disposing && components != null)
                components.Dispose ();

            base.Dispose (disposing);
        }

        private void InitializeComponent ()
        {
            var resources = new ComponentResourceManager (typeof (PacsWizardPageControl));
            pacsTableLayoutPanel = new TableLayoutPanel ();
            pluginParametersBlurbLabel = new Label ();
            pluginParametersPropertyGrid = new System.Windows.Forms.PropertyGrid ();
            validateButton = new Button ();
            // The worker is used only through DoWork and RunWorkerCompleted; no progress or
            // cancellation is set up.
            backgroundWorker = new BackgroundWorker ();
            pacsTableLayoutPanel.SuspendLayout ();
            SuspendLayout ();
            //
            // pacsTableLayoutPanel
            //
            pacsTableLayoutPanel.ColumnCount = 3;
            // Column 0 is fixed at 140 pixels, column 1 takes the remaining width and column 2
            // sizes to its content; every child spans all three columns.
            pacsTableLayoutPanel.ColumnStyles.Add (new ColumnStyle (SizeType.Absolute, 140F));
            pacsTableLayoutPanel.ColumnStyles.Add (new ColumnStyle (SizeType.Percent, 100F));
            pacsTableLayoutPanel.ColumnStyles.Add (new ColumnStyle ());
            pacsTableLayoutPanel.Controls.Add (pluginParametersBlurbLabel, 0, 0);
            pacsTableLayoutPanel.Controls.Add (pluginParametersPropertyGrid, 0, 1);
            pacsTableLayoutPanel.Controls.Add (validateButton, 0, 2);
            pacsTableLayoutPanel.Dock = DockStyle.Fill;
            pacsTableLayoutPanel.Location = new Point (0, 0);
            pacsTableLayoutPanel.Name = "pacsTableLayoutPanel";
            pacsTableLayoutPanel.RowCount = 3;
            pacsTableLayoutPanel.RowStyles.Add (new RowStyle ());
            // Row 1, which holds the grid, takes all spare height, while the blurb row above and
            // the button row below size to their content.
            pacsTableLayoutPanel.RowStyles.Add (new RowStyle (SizeType.Percent, 100F));
            pacsTableLayoutPanel.RowStyles.Add (new RowStyle ());
            pacsTableLayoutPanel.RowStyles.Add (new RowStyle (SizeType.Absolute, 20F));
            pacsTableLayoutPanel.RowStyles.Add (new RowStyle (SizeType.Absolute, 20F));
            pacsTableLayoutPanel.Size = new Size (400, 320);
            pacsTableLayoutPanel.TabIndex = 0;
            //
            // pluginParametersBlurbLabel
            //
            pluginParametersBlurbLabel.AutoSize = true;
            pacsTableLayoutPanel.SetColumnSpan (pluginParametersBlurbLabel, 3);
            pluginParametersBlurbLabel.Dock = DockStyle.Fill;
            pluginParametersBlurbLabel.Location = new Point (3, 0);
            pluginParametersBlurbLabel.Name = "pluginParametersBlurbLabel";
            pluginParametersBlurbLabel.Padding = new Padding (0, 6, 0, 6);
            pluginParametersBlurbLabel.Size = new Size (394, 77);
            pluginParametersBlurbLabel.TabIndex = 25;
            pluginParametersBlurbLabel.Text = resources.GetString ("pluginParametersBlurbLabel.Text");
            //
            // pluginParametersPropertyGrid
            //
            pacsTableLayoutPanel.SetColumnSpan (pluginParametersPropertyGrid, 3);
            pluginParametersPropertyGrid.Dock = DockStyle.Fill;
            pluginParametersPropertyGrid.LineColor = SystemColors.ControlDark;
            pluginParametersPropertyGrid.Location = new Point (3, 80);
            pluginParametersPropertyGrid.Name = "pluginParametersPropertyGrid";
            // Sorting by category and hiding the toolbar leave the user only the grouped property
            // list.
            pluginParametersPropertyGrid.PropertySort = PropertySort.Categorized;
            pluginParametersPropertyGrid.Size = new Size (394, 208);
            pluginParametersPropertyGrid.TabIndex = 22;
            pluginParametersPropertyGrid.ToolbarVisible = false;
            // PropertyValueChanged fires after a user edit commits in the grid, and its handler
            // clears the validated flag.
            pluginParametersPropertyGrid.PropertyValueChanged += new PropertyValueChangedEventHandler (pluginParametersPropertyGrid_PropertyValueChanged);
            //
            // validateButton
            //
            pacsTableLayoutPanel.SetColumnSpan (validateButton, 3);
            validateButton.Dock = DockStyle.Fill;
            validateButton.Location = new Point (3, 294);
            validateButton.Name = "validateButton";
            validateButton.Size = new Size (394, 23);
            validateButton.TabIndex = 23;
            validateButton.Text = "Validate configuration parameters...";
            validateButton.UseVisualStyleBackColor = true;
            validateButton.Click += new EventHandler (validateButton_Click);
            //
            // backgroundWorker
            //
            backgroundWorker.DoWork += new DoWorkEventHandler (backgroundWorker_DoWork);
            // RunWorkerCompleted is raised through the synchronization context captured when
            // RunWorkerAsync was called from the button click, so its handler can show the message
            // box.
            backgroundWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler (backgroundWorker_RunWorkerCompleted);
            //
            // PacsWizardPageControl
            //
            AutoScaleDimensions = new SizeF (6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add (pacsTableLayoutPanel);
            Name = "PacsWizardPageControl";
            Size = new Size (400, 320);
            // Load runs once, when the control is first shown, after the host may already have set
            // PacsPluginType.
            Load += new EventHandler (PacsWizardPageControl_Load);
            pacsTableLayoutPanel.ResumeLayout (false);
            pacsTableLayoutPanel.PerformLayout ();
            ResumeLayout (false);
        }
    }
}
