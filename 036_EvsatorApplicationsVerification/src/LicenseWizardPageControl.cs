/*
 * Wizard page that adapts its license button and red warning to the assigned application
 * framework, and opens a license form on click. Button state and warning are recomputed only when
 * ApplicationFramework is set.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
  public partial class LicenseWizardPageControl : UserControl
  {
    #region C'Tor

    public LicenseWizardPageControl()
    {
      InitializeComponent();
    }

    #endregion

    #region Properties

    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public IApplicationFramework ApplicationFramework
    {
      get { return ApplicationFrameworkInternal; }
      set
      {
        ApplicationFrameworkInternal = value;
        // License status is read only here, so a later licensing change shows only after the
        // property is set again.
        DoControlSensitivity();
      }
    }

    /// <summary>
    /// Assigning this directly skips the refresh of button and warning.
    /// </summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public IApplicationFramework ApplicationFrameworkInternal { get; set; }
    #endregion

    #region Control Sensitivity

    private void DoControlSensitivity()
    {
      licenseButton.Enabled = ApplicationFramework != null;
      // Warning stays hidden when the framework or its LicenseController is null.
      warningLabel.Visible = (ApplicationFramework != null &&
                              ApplicationFramework.LicenseController != null && !ApplicationFramework.LicenseController.IsLicensed);
    }

    #endregion

    #region Handlers

    private void licenseButton_Click(object sender, EventArgs e)
    {
      // Modeless with this control as owner, so each click opens another form.
      new LicenseForm(ApplicationFramework).Show(this);
    }

    #endregion
  }
}
