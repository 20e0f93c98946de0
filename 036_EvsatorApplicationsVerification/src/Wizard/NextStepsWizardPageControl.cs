/*
 * A wizard page listing optional follow-up setup steps, each as an icon and label pair in one
 * AutoSize row of a two-column table. Every Show property toggles both controls of its pair at
 * once, and reads true when either of them is visible. This lets the hosting code hide steps that
 * do not apply. The attributes on each property keep it out of the designer's property grid and
 * out of the generated InitializeComponent code.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Wizard
{
    public partial class NextStepsWizardPageControl : UserControl
    {
        /// <summary>
        /// InitializeComponent creates every label and picture box, so it must run before any Show
        /// property is used; until then the fields are null.
        /// </summary>
        public NextStepsWizardPageControl()
        {
            InitializeComponent();
        }

        #region Properties

        /// <summary>
        /// Hidden from the property grid and from designer serialization, so visibility is set only
        /// at run time by the host, not stored in the designer code.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigureCredentialValidation
        {
            // Control.Visible reads false while any parent is hidden, so this can return false
            // before the page is shown, even after being set to true.
            get { return this.configureCredentialValidationLabel.Visible || this.configureCredentialValidationPictureBox.Visible; }
            // The chained assignment gives the picture box and the label the same value, so the
            // pair never ends up half shown.
            set { this.configureCredentialValidationLabel.Visible = this.configureCredentialValidationPictureBox.Visible = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigureClientProfile
        {
            get { return this.configureClientProfileLabel.Visible || this.configureClientProfilePictureBox.Visible; }
            set { this.configureClientProfileLabel.Visible = this.configureClientProfilePictureBox.Visible = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigureCredentialDatabase
        {
            get { return this.configureCredentialDatabaseLabel.Visible || this.configureCredentialDatabasePictureBox.Visible; }
            set { this.configureCredentialDatabaseLabel.Visible = this.configureCredentialDatabasePictureBox.Visible = value; }
        }        

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigureFingerprintCaptureSensor
        {
            get { return this.configureFingerprintSensorLabel.Visible || this.configureFingerprintSensorPictureBox.Visible; }
            set { this.configureFingerprintSensorLabel.Visible = this.configureFingerprintSensorPictureBox.Visible = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigureIdPublisher
        {
            get { return this.configureIdPublisherLabel.Visible || this.configureIdPublisherPictureBox.Visible; }
            set { this.configureIdPublisherLabel.Visible = this.configureIdPublisherPictureBox.Visible = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigurePacsConnectors
        {
            get { return this.configurePacsConnectorsLabel.Visible || this.configurePacsConnectorsPictureBox.Visible; }
            set { this.configurePacsConnectorsLabel.Visible = this.configurePacsConnectorsPictureBox.Visible = value; }
        }
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowConfigurePamCommunication
        {
            get { return this.configurePamCommunicationLabel.Visible || this.configurePamCommunicationPictureBox.Visible; }
            set { this.configurePamCommunicationLabel.Visible = this.configurePamCommunicationPictureBox.Visible = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowCreateNewUsers
        {
            // Hiding both controls leaves no visible control in row 8, so its AutoSize row can
            // collapse rather than leave a gap.
            get { return this.createNewUsersLabel.Visible || this.createNewUsersPictureBox.Visible; }
            set { this.createNewUsersLabel.Visible = this.createNewUsersPictureBox.Visible = value; }
        }

        #endregion
    }
}
