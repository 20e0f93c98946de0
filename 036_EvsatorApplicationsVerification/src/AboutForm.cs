#region Imports

using System;
using System.Windows.Forms;
using Evsator.Application.Framework;

#endregion

namespace Evsator.Applications.Verification
{
  /// <summary>
  /// pivCLASS Verification Tool About Form
  /// </summary>
  public partial class AboutForm : Form
  {
    #region Locals

    /// <summary>
    /// The default constructor keeps this application title. The other constructor replaces it,
    /// which readonly allows only inside a constructor.
    /// </summary>
    private readonly string title = AppFramework.ApplicationTitle;

    #endregion

    #region C'Tor

    /// <summary>
    /// Default Constructor
    /// </summary>
    public AboutForm()
    {
      InitializeComponent();
    }

    /// <summary>
    /// Constructor with a custom application title.
    /// </summary>
    /// <param name="title">Application title to display.</param>
    public AboutForm(string title)
    {
      InitializeComponent();
      this.title = title;
    }

    /// <summary>
    /// Record Load event to initialize form.
    /// </summary>
    /// <param name="sender">Sender object.</param>
    /// <param name="e">Event Args</param>
    private void AboutForm_Load(object sender, EventArgs e) 
    {
      // Load runs after construction, so these values replace the designer's placeholder texts. A
      // null title leaves the caption as "About ".
      Text = "About " + title;
      pivClassTabPageVersionContentLabel.Text = "Version " + AppFramework.ApplicationVersion;
      pivClassTabPageCopyrightContentLabel.Text = AppFramework.ApplicationCopyright;
      pivClassTabPageApplicationContentLabel.Text = title;
    }

    #endregion

    #region Control Event Handlers

    /// <summary>
    /// Record LinkClicked event for the customer service link label.
    /// </summary>
    /// <param name="sender">Sender object.</param>
    /// <param name="e">LinkLabelLinkClickedEventArgs object.</param>
    private void pivClassTabPageCustomerServiceContentLinkLabel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      // The displayed link text is also the launch target, so editing that label changes where a
      // click goes.
      System.Diagnostics.Process process = new System.Diagnostics.Process { StartInfo = { FileName = pivClassTabPageCustomerServiceContentLinkLabel.Text } };
      process.Start();
    }

    #endregion
  }
}
