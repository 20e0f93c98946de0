/*
 * A user control for editing a PACS plug-in's settings in a property grid, choosing an XML
 * template file, and validating the settings on a background thread. The host should set
 * PACSPlugin before Configuration, because a null Configuration is replaced by the plug-in's
 * default only when a plug-in is already set. Validation runs in DoWork, and RunWorkerCompleted
 * shows the result. They pass the outcome through three shared message fields, which DoWork resets
 * at the start of each run. IsServiceRunning decides whether the settings are validated remotely
 * or by loading the plug-in assembly in this process.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using Evsator.Application.Framework;
using Evsator.Application.Framework.Config;

using Evsator.Applications.Verification.PropertyGrid;
using Evsator.Applications.Verification.Helpers;
using System.ComponentModel;

namespace Evsator.Applications.Verification
{
    public class PACSConfig : UserControl
    {
        private IContainer components = null;
        private GroupBox pacsConfigurationGroupBox;
        private Label templateFileLabel;
        private Label labelPACSName;
        private TextBox textBoxTemplateFile;
        private Button buttonBrowseTemplateFile;
        private OpenFileDialog openFileDialog;
        private Label pacsPluginLabel;
        private TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.PropertyGrid propertyGrid;
        private Button validateConfigurationParametersButton;
        private Label propertiesLabel;
        private BackgroundWorker backgroundWorker;

        /// <summary>
        /// Default caption, icon and text for the result box. DoWork restores these values before
        /// each run because the completion handler appends to them.
        /// </summary>
        private string mMessageBoxCaption = "Validate Plug-in Configuration";
        private MessageBoxIcon mMessageBoxIcon = MessageBoxIcon.Asterisk;
        private string mMessageBoxString = "The plug-in settings have been validated.";

        public PACSConfig()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The getter casts the grid's selected object. It fails until the setter has been called
        /// at least once.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IConfigData Configuration
        {
            get
            {
                return ((ConfigDataCustomTypeDescriptor)propertyGrid.SelectedObject).Configuration;
            }
            set
            {
                // A null value is replaced with a new configuration from the plug-in's metadata
                // only when a plug-in is set. With no plug-in, the grid wraps null.
                if (value == null && _plugin != null)
                {
                    value = _plugin.ConfigurationMetaData.NewConfiguration();
                }
                propertyGrid.SelectedObject = new ConfigDataCustomTypeDescriptor(value);
            }
        }

        /// <summary>
        /// When true, validation goes through remote communications. When false, the plug-in is
        /// loaded and validated here, and the result message says so.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsServiceRunning { get; set; }

        private IApplicationFramework _applicationFramework;
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework
        {
            get
            {
                return _applicationFramework;
            }
            set
            {
                _applicationFramework = value;
            }
        }

        private IPACSPlugin _plugin;
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IPACSPlugin PACSPlugin
        {
            get
            {
                return _plugin;
            }
            set
            {
                _plugin = value;
                // Shows "None" when no plug-in is set, so setting null also clears the label.
                labelPACSName.Text = _plugin != null ? _plugin.DisplayName : "None";
            }
        }

        [Browsable(false)]
        public string TemplateFile
        {
            get
            {
                return textBoxTemplateFile.Text;
            }
            set
            {
                textBoxTemplateFile.Text = value;
            }
        }

        private void buttonBrowseTemplateFile_Click(object sender, EventArgs e)
        {
            string fileName = textBoxTemplateFile.Text;
            // The dialog gets only the file name. The starting folder comes from the current path
            // only if that file still exists.
            openFileDialog.FileName = Path.GetFileName(fileName);

            if (!String.IsNullOrWhiteSpace(fileName) && File.Exists(fileName))
            {
                openFileDialog.InitialDirectory = Path.GetDirectoryName(fileName);
            }

            if (openFileDialog.ShowDialog(this) == DialogResult.OK)
            {
                textBoxTemplateFile.Text = openFileDialog.FileName;
            }
        }

        private void validateConfigurationParametersButton_Click(object sender, EventArgs e)
        {
            // Stays disabled until RunWorkerCompleted re-enables it. If the worker is already
            // busy, no new run starts and the running one re-enables the button.
            validateConfigurationParametersButton.Enabled = false;

            // Validation initialization can take a while.  Run this on a different thread.
            if (!backgroundWorker.IsBusy)
            {
                backgroundWorker.RunWorkerAsync();
            }
        }

        private void backgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // BackgroundWorker raises this on the UI thread, but the control may have been closed
            // meanwhile. In that case nothing is shown and the button is not re-enabled.
            if (this.IsHandleCreated && !this.IsDisposed)
            {
                if (!this.IsServiceRunning)
                {
                    // Appending is safe only because DoWork resets these fields each run. Without
                    // that reset, the suffix would pile up across runs.
                    mMessageBoxCaption += " Locally";
                    mMessageBoxString += " Note: Validation was performed by PACS Service Administration because the PACS Service is not running.";
                }
                MessageBox.Show(this, mMessageBoxString, mMessageBoxCaption, MessageBoxButtons.OK, mMessageBoxIcon);
                // enable your buttons back 
                validateConfigurationParametersButton.Enabled = true;
            }
        }

        private void backgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // Resets the shared message fields before any work. Success leaves these values as
            // they are, and a failure overwrites only the icon and text.
            mMessageBoxCaption = "Validate Plug-in Configuration";
            mMessageBoxIcon = MessageBoxIcon.Asterisk;
            mMessageBoxString = "The plug-in settings have been validated.";
            try
            {
                // Uses the assembly location of the framework's current plug-in, or an empty
                // string when any link in the chain is null.
                string pluginAssemblyFullPath = ApplicationFramework != null && ApplicationFramework.Configuration != null && ApplicationFramework.Configuration.PACSPlugin != null ?
                    ApplicationFramework.Configuration.PACSPlugin.GetType().Assembly.CodeBase : String.Empty;

                if (IsServiceRunning)
                {
                    _applicationFramework.RemoteCommunications.ValidateConfiguration(pluginAssemblyFullPath, Configuration);
                }
                else
                {
                    // The locally loaded instance is disposed in the finally block whether or not
                    // validation throws.
                    IConfigurable plugin = DynamicLoader.Load<IConfigurable>(pluginAssemblyFullPath);
                    try
                    {
                        plugin.ValidateConfiguration(Configuration);
                    }
                    finally
                    {
                        // making sure we clean up unmanaged resources if the plug-in implemented IDisposable
                        IDisposable plugin_disposable = plugin as IDisposable;
                        if (plugin_disposable != null)
                        {
                            plugin_disposable.Dispose();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                mMessageBoxIcon = MessageBoxIcon.Exclamation;
                mMessageBoxString = exception.Message;
            }
        }

        private void PACSConfig_Load(object sender, EventArgs e)
        {
            propertyGrid.SetPropertyGridHelpLines(3);
            // Integer arithmetic. For example, a grid 568 pixels wide gives 568 * 30 / 100 = 170
            // pixels for the name column.
            propertyGrid.SetPropertyGridSplitterPosition(propertyGrid.Width * 30 / 100);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.pacsConfigurationGroupBox = new GroupBox();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.pacsPluginLabel = new Label();
            this.buttonBrowseTemplateFile = new Button();
            this.labelPACSName = new Label();
            this.templateFileLabel = new Label();
            this.textBoxTemplateFile = new TextBox();
            this.validateConfigurationParametersButton = new Button();
            this.propertiesLabel = new Label();
            this.propertyGrid = new System.Windows.Forms.PropertyGrid();
            this.openFileDialog = new OpenFileDialog();
            this.backgroundWorker = new BackgroundWorker();
            this.pacsConfigurationGroupBox.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // pacsConfigurationGroupBox
            // 
            this.pacsConfigurationGroupBox.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.pacsConfigurationGroupBox.Controls.Add(this.tableLayoutPanel1);
            this.pacsConfigurationGroupBox.Dock = DockStyle.Fill;
            this.pacsConfigurationGroupBox.Location = new Point(3, 3);
            this.pacsConfigurationGroupBox.Margin = new Padding(0);
            this.pacsConfigurationGroupBox.Name = "pacsConfigurationGroupBox";
            this.pacsConfigurationGroupBox.Padding = new Padding(30, 3, 30, 3);
            this.pacsConfigurationGroupBox.Size = new Size(634, 314);
            this.pacsConfigurationGroupBox.TabIndex = 0;
            this.pacsConfigurationGroupBox.TabStop = false;
            this.pacsConfigurationGroupBox.Text = "PACS plug-in parameters";
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.ColumnCount = 3;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 120F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.Controls.Add(this.pacsPluginLabel, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonBrowseTemplateFile, 2, 1);
            this.tableLayoutPanel1.Controls.Add(this.labelPACSName, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.templateFileLabel, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.textBoxTemplateFile, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.validateConfigurationParametersButton, 0, 4);
            this.tableLayoutPanel1.Controls.Add(this.propertiesLabel, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.propertyGrid, 0, 3);
            this.tableLayoutPanel1.Dock = DockStyle.Fill;
            this.tableLayoutPanel1.Location = new Point(30, 16);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 5;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.tableLayoutPanel1.Size = new Size(574, 295);
            this.tableLayoutPanel1.TabIndex = 6;
            // 
            // pacsPluginLabel
            // 
            this.pacsPluginLabel.Dock = DockStyle.Fill;
            this.pacsPluginLabel.Location = new Point(3, 0);
            this.pacsPluginLabel.Name = "pacsPluginLabel";
            this.pacsPluginLabel.Size = new Size(114, 27);
            this.pacsPluginLabel.TabIndex = 0;
            this.pacsPluginLabel.Text = "PACS";
            this.pacsPluginLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // buttonBrowseTemplateFile
            // 
            this.buttonBrowseTemplateFile.AutoSize = true;
            this.buttonBrowseTemplateFile.Dock = DockStyle.Fill;
            this.buttonBrowseTemplateFile.Location = new Point(471, 29);
            this.buttonBrowseTemplateFile.Margin = new Padding(3, 2, 3, 2);
            this.buttonBrowseTemplateFile.Name = "buttonBrowseTemplateFile";
            this.buttonBrowseTemplateFile.Size = new Size(100, 23);
            this.buttonBrowseTemplateFile.TabIndex = 4;
            this.buttonBrowseTemplateFile.Text = "Browse...";
            this.buttonBrowseTemplateFile.UseVisualStyleBackColor = true;
            this.buttonBrowseTemplateFile.Click += new EventHandler(this.buttonBrowseTemplateFile_Click);
            // 
            // labelPACSName
            // 
            this.labelPACSName.AutoSize = true;
            this.labelPACSName.BorderStyle = BorderStyle.Fixed3D;
            this.tableLayoutPanel1.SetColumnSpan(this.labelPACSName, 2);
            this.labelPACSName.Dock = DockStyle.Fill;
            this.labelPACSName.Font = new Font("Microsoft Sans Serif", 10.2F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.labelPACSName.Location = new Point(123, 0);
            this.labelPACSName.Name = "labelPACSName";
            this.labelPACSName.Size = new Size(448, 27);
            this.labelPACSName.TabIndex = 1;
            this.labelPACSName.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // templateFileLabel
            // 
            this.templateFileLabel.AutoSize = true;
            this.templateFileLabel.Dock = DockStyle.Fill;
            this.templateFileLabel.Location = new Point(3, 27);
            this.templateFileLabel.Name = "templateFileLabel";
            this.templateFileLabel.Size = new Size(114, 27);
            this.templateFileLabel.TabIndex = 2;
            this.templateFileLabel.Text = "Template file";
            this.templateFileLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // textBoxTemplateFile
            // 
            this.textBoxTemplateFile.Dock = DockStyle.Fill;
            this.textBoxTemplateFile.Location = new Point(123, 30);
            this.textBoxTemplateFile.Name = "textBoxTemplateFile";
            this.textBoxTemplateFile.Size = new Size(342, 20);
            this.textBoxTemplateFile.TabIndex = 3;
            // 
            // validateConfigurationParametersButton
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.validateConfigurationParametersButton, 3);
            this.validateConfigurationParametersButton.Dock = DockStyle.Fill;
            this.validateConfigurationParametersButton.Location = new Point(3, 269);
            this.validateConfigurationParametersButton.Name = "validateConfigurationParametersButton";
            this.validateConfigurationParametersButton.Size = new Size(568, 23);
            this.validateConfigurationParametersButton.TabIndex = 6;
            this.validateConfigurationParametersButton.Text = "Validate configuration parameters...";
            this.validateConfigurationParametersButton.UseVisualStyleBackColor = true;
            this.validateConfigurationParametersButton.Click += new EventHandler(this.validateConfigurationParametersButton_Click);
            // 
            // propertiesLabel
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.propertiesLabel, 3);
            this.propertiesLabel.Dock = DockStyle.Fill;
            this.propertiesLabel.Location = new Point(3, 54);
            this.propertiesLabel.Name = "propertiesLabel";
            this.propertiesLabel.Size = new Size(568, 27);
            this.propertiesLabel.TabIndex = 7;
            this.propertiesLabel.Text = "Properties";
            this.propertiesLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // propertyGrid
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.propertyGrid, 3);
            this.propertyGrid.Dock = DockStyle.Fill;
            this.propertyGrid.Location = new Point(3, 84);
            this.propertyGrid.Name = "propertyGrid";
            this.propertyGrid.PropertySort = PropertySort.Categorized;
            this.propertyGrid.Size = new Size(568, 179);
            this.propertyGrid.TabIndex = 5;
            this.propertyGrid.ToolbarVisible = false;
            // 
            // openFileDialog
            // 
            this.openFileDialog.Filter = "Template Files|*.xml";
            // 
            // backgroundWorker
            // 
            this.backgroundWorker.DoWork += new DoWorkEventHandler(this.backgroundWorker_DoWork);
            this.backgroundWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.backgroundWorker_RunWorkerCompleted);
            // 
            // PACSConfig
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.pacsConfigurationGroupBox);
            this.Margin = new Padding(0);
            this.Name = "PACSConfig";
            this.Padding = new Padding(3);
            this.Size = new Size(640, 320);
            this.Load += new EventHandler(this.PACSConfig_Load);
            this.pacsConfigurationGroupBox.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
