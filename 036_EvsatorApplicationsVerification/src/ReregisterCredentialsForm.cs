/*
 * A dialog for choosing which PACS connectors credentials are reregistered from and to. It shows a
 * running registration count, and OK is enabled only while that count is non-zero. When
 * CardIdentifier is set, only destinations are chosen and the source column is hidden. The
 * connector list and the per-connector credential counts come from the framework once and are
 * cached. Both list views are filled in the Load handler. The constructor computes the count
 * before that, so OK starts disabled, and each checkbox change then recomputes the count.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification {
  public class ReregisterCredentialsForm : Form {
    public ReregisterCredentialsForm(IApplicationFramework framework) {
      if (framework == null) {
        throw new ArgumentNullException("framework");
      }

      mFramework = framework;

      InitializeComponent();

      ComputeRegistrationCount();
    }

    private readonly IApplicationFramework mFramework;

    private string mCardIdentifier = string.Empty;
    public string CardIdentifier {
      get { return mCardIdentifier; }
      set {
        // A null value becomes empty. A non-empty identifier hides the source label and list and
        // collapses their column to zero absolute width. The count is not recomputed here, only on
        // the next checkbox change.
        mCardIdentifier = (value ?? string.Empty).Trim();

        sourcePACSConnectorsLabel.Visible = string.IsNullOrEmpty(mCardIdentifier);
        sourcePACSConnectorsListView.Visible = string.IsNullOrEmpty(mCardIdentifier);

        reregistrationParametersTableLayoutPanel.ColumnStyles[0].SizeType = string.IsNullOrEmpty(mCardIdentifier) ? SizeType.Percent : SizeType.Absolute;
        reregistrationParametersTableLayoutPanel.ColumnStyles[0].Width = string.IsNullOrEmpty(mCardIdentifier) ? 50 : 0;

        this.Text = string.IsNullOrEmpty(mCardIdentifier) ? "Reregister Credentials" : "Reregister Credential: " + mCardIdentifier;
      }
    }

    private IDictionary<string, int> mCredentialCounts;
    public IDictionary<string, int> CredentialCounts {
      get {
        try {
          if (mCredentialCounts == null) {
            // The counts are fetched once. If the fetch throws, an empty dictionary is cached and
            // no retry follows, so later lookups by connector fail and the count shows "***".
            mCredentialCounts = mFramework.RemoteCommunications.GetCardRecordCounts();
          }
        } catch (Exception) {
          mCredentialCounts = new Dictionary<string, int>();
        }
        return mCredentialCounts;
      }
    }

    public List<string> DestinationPACSConnectors {
      get {
        List<string> destinationPACSConnectors = new List<string>();
        foreach (ListViewItem i in destinationPACSConnectorsListView.Items) {
          if (i.Checked) {
            // The item Name holds the connector GUID key set in the Load handler.
            destinationPACSConnectors.Add(i.Name);
          }
        }
        return destinationPACSConnectors;
      }
    }

    private Dictionary<string, IPACSPluginConfig> mPACSConnectors;
    public IDictionary<string, IPACSPluginConfig> PACSConnectors {
      get {
        if (mPACSConnectors == null) {
          mPACSConnectors = new Dictionary<string, IPACSPluginConfig>();
          // Connectors are listed only in multi-PACS mode. Otherwise the dictionary stays empty,
          // both lists stay empty, and OK stays disabled.
          if (mFramework.PACSController.IsMultiPACS) {
            foreach (IPACSPluginConfig i in mFramework.Configuration.PACSPlugins) {
              mPACSConnectors.Add(i.GUID, i);
            }
          }
        }
        return mPACSConnectors;
      }
    }

    public IList<string> SourcePACSConnectors {
      get {
        List<string> sourcePACSConnectors = new List<string>();
        foreach (ListViewItem i in sourcePACSConnectorsListView.Items) {
          if (i.Checked) {
            sourcePACSConnectors.Add(i.Name);
          }
        }
        return sourcePACSConnectors;
      }
    }

    /// <summary>
    /// With a card identifier, the count is the number of checked destinations, for example 3.
    /// Otherwise each checked source's credential count is multiplied by the number of checked
    /// destinations. Sources holding 10 and 5 credentials with 2 destinations give (10 + 5) × 2 =
    /// 30. A source missing from CredentialCounts throws, and the box then shows "***" while OK
    /// follows whatever sum was reached before the failure.
    /// </summary>
    private void ComputeRegistrationCount() {
      int registrationCount = 0;
      if (!string.IsNullOrEmpty(CardIdentifier)) {
        registrationCount = DestinationPACSConnectors.Count;
        registrationCountTextBox.Text = Convert.ToString(registrationCount);
      }
      else {
        try {
          int destinationPACSConnectorCount = DestinationPACSConnectors.Count;
          foreach (string i in SourcePACSConnectors) {
            registrationCount += CredentialCounts[i] * destinationPACSConnectorCount;
          }
          registrationCountTextBox.Text = Convert.ToString(registrationCount);
        }
        catch (Exception) {
          registrationCountTextBox.Text = "***";
        }
      }
      okButton.Enabled = registrationCount != 0;
    }

    private void destinationPACSConnectorsListView_ItemChecked(object sender, ItemCheckedEventArgs e) {
      ComputeRegistrationCount();
    }

    private void ReregisterCredentialsForm_Load(object sender, EventArgs e) {
      // Each enabled connector is added to both lists with Name and Tag set to its GUID. Disabled
      // connectors appear in neither. Both lists sort by description.
      foreach (KeyValuePair<string, IPACSPluginConfig> i in PACSConnectors) {
        if (i.Value.Enabled) {
          ListViewItem sourceListViewItem = new ListViewItem();
          sourceListViewItem.Name = i.Key;
          sourceListViewItem.Tag = i.Key;
          sourceListViewItem.Text = i.Value.Description;
          sourcePACSConnectorsListView.Items.Add(sourceListViewItem);

          ListViewItem destinationListViewItem = new ListViewItem();
          destinationListViewItem.Name = i.Key;
          destinationListViewItem.Tag = i.Key;
          destinationListViewItem.Text = i.Value.Description;
          destinationPACSConnectorsListView.Items.Add(destinationListViewItem);
        }
      }
    }

    private void sourcePACSConnectorsListView_ItemChecked(object sender, ItemCheckedEventArgs e) {
      ComputeRegistrationCount();
    }

#region Windows Forms Designer generated code
    private System.ComponentModel.IContainer components = null;

    protected override void Dispose(bool disposing) {
      if (disposing && (components != null)) {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// Hooks both ItemChecked handlers and the Load handler. OK closes with DialogResult.OK, and
    /// Abort closes with DialogResult.Abort.
    /// </summary>
    private void InitializeComponent() {
      this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
      this.ReregistrationParametersGroupBox = new System.Windows.Forms.GroupBox();
      this.reregistrationParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
      this.registrationCountLabel = new System.Windows.Forms.Label();
      this.destinationPACSConnectorsLabel = new System.Windows.Forms.Label();
      this.destinationPACSConnectorsListView = new System.Windows.Forms.ListView();
      this.sourcePACSConnectorsLabel = new System.Windows.Forms.Label();
      this.registrationCountTextBox = new System.Windows.Forms.TextBox();
      this.okButton = new System.Windows.Forms.Button();
      this.abortButton = new System.Windows.Forms.Button();
      this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
      this.sourcePACSConnectorsListView = new System.Windows.Forms.ListView();
      this.tableLayoutPanel.SuspendLayout();
      this.ReregistrationParametersGroupBox.SuspendLayout();
      this.reregistrationParametersTableLayoutPanel.SuspendLayout();
      this.flowLayoutPanel1.SuspendLayout();
      this.SuspendLayout();
      // 
      // tableLayoutPanel
      // 
      this.tableLayoutPanel.ColumnCount = 2;
      this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.tableLayoutPanel.Controls.Add(this.ReregistrationParametersGroupBox, 0, 0);
      this.tableLayoutPanel.Controls.Add(this.okButton, 0, 1);
      this.tableLayoutPanel.Controls.Add(this.abortButton, 1, 1);
      this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
      this.tableLayoutPanel.Name = "tableLayoutPanel";
      this.tableLayoutPanel.Padding = new System.Windows.Forms.Padding(12);
      this.tableLayoutPanel.RowCount = 2;
      this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.tableLayoutPanel.Size = new System.Drawing.Size(474, 292);
      this.tableLayoutPanel.TabIndex = 0;
      // 
      // ReregistrationParametersGroupBox
      // 
      this.tableLayoutPanel.SetColumnSpan(this.ReregistrationParametersGroupBox, 2);
      this.ReregistrationParametersGroupBox.Controls.Add(this.reregistrationParametersTableLayoutPanel);
      this.ReregistrationParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
      this.ReregistrationParametersGroupBox.Location = new System.Drawing.Point(15, 15);
      this.ReregistrationParametersGroupBox.Name = "ReregistrationParametersGroupBox";
      this.ReregistrationParametersGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 3);
      this.ReregistrationParametersGroupBox.Size = new System.Drawing.Size(444, 233);
      this.ReregistrationParametersGroupBox.TabIndex = 0;
      this.ReregistrationParametersGroupBox.TabStop = false;
      this.ReregistrationParametersGroupBox.Text = "Reregistration parameters";
      // 
      // reregistrationParametersTableLayoutPanel
      // 
      this.reregistrationParametersTableLayoutPanel.AutoSize = true;
      this.reregistrationParametersTableLayoutPanel.ColumnCount = 2;
      this.reregistrationParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.reregistrationParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.reregistrationParametersTableLayoutPanel.Controls.Add(this.destinationPACSConnectorsLabel, 1, 0);
      this.reregistrationParametersTableLayoutPanel.Controls.Add(this.destinationPACSConnectorsListView, 1, 1);
      this.reregistrationParametersTableLayoutPanel.Controls.Add(this.sourcePACSConnectorsListView, 0, 1);
      this.reregistrationParametersTableLayoutPanel.Controls.Add(this.sourcePACSConnectorsLabel, 0, 0);
      this.reregistrationParametersTableLayoutPanel.Controls.Add(this.flowLayoutPanel1, 0, 2);
      this.reregistrationParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.reregistrationParametersTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
      this.reregistrationParametersTableLayoutPanel.Name = "reregistrationParametersTableLayoutPanel";
      this.reregistrationParametersTableLayoutPanel.RowCount = 3;
      this.reregistrationParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.reregistrationParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.reregistrationParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.reregistrationParametersTableLayoutPanel.Size = new System.Drawing.Size(384, 214);
      this.reregistrationParametersTableLayoutPanel.TabIndex = 0;
      // 
      // registrationCountLabel
      // 
      this.registrationCountLabel.AutoSize = true;
      this.registrationCountLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.registrationCountLabel.Location = new System.Drawing.Point(226, 0);
      this.registrationCountLabel.Name = "registrationCountLabel";
      this.registrationCountLabel.Size = new System.Drawing.Size(93, 26);
      this.registrationCountLabel.TabIndex = 6;
      this.registrationCountLabel.Text = "Registration count";
      this.registrationCountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
      // 
      // destinationPACSConnectorsLabel
      // 
      this.destinationPACSConnectorsLabel.AutoSize = true;
      this.destinationPACSConnectorsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.destinationPACSConnectorsLabel.Location = new System.Drawing.Point(195, 0);
      this.destinationPACSConnectorsLabel.Name = "destinationPACSConnectorsLabel";
      this.destinationPACSConnectorsLabel.Size = new System.Drawing.Size(186, 13);
      this.destinationPACSConnectorsLabel.TabIndex = 3;
      this.destinationPACSConnectorsLabel.Text = "Destination PACS connectors";
      this.destinationPACSConnectorsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // destinationPACSConnectorsListView
      // 
      this.destinationPACSConnectorsListView.CheckBoxes = true;
      this.destinationPACSConnectorsListView.Dock = System.Windows.Forms.DockStyle.Fill;
      this.destinationPACSConnectorsListView.Location = new System.Drawing.Point(195, 16);
      this.destinationPACSConnectorsListView.MultiSelect = false;
      this.destinationPACSConnectorsListView.Name = "destinationPACSConnectorsListView";
      this.destinationPACSConnectorsListView.Size = new System.Drawing.Size(186, 163);
      this.destinationPACSConnectorsListView.Sorting = System.Windows.Forms.SortOrder.Ascending;
      this.destinationPACSConnectorsListView.TabIndex = 1;
      this.destinationPACSConnectorsListView.UseCompatibleStateImageBehavior = false;
      this.destinationPACSConnectorsListView.View = System.Windows.Forms.View.List;
      this.destinationPACSConnectorsListView.ItemChecked += new System.Windows.Forms.ItemCheckedEventHandler(this.destinationPACSConnectorsListView_ItemChecked);
      // 
      // sourcePACSConnectorsLabel
      // 
      this.sourcePACSConnectorsLabel.AutoSize = true;
      this.sourcePACSConnectorsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.sourcePACSConnectorsLabel.Location = new System.Drawing.Point(3, 0);
      this.sourcePACSConnectorsLabel.Name = "sourcePACSConnectorsLabel";
      this.sourcePACSConnectorsLabel.Size = new System.Drawing.Size(186, 13);
      this.sourcePACSConnectorsLabel.TabIndex = 2;
      this.sourcePACSConnectorsLabel.Text = "Source PACS connectors";
      this.sourcePACSConnectorsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // registrationCountTextBox
      // 
      this.registrationCountTextBox.Location = new System.Drawing.Point(325, 3);
      this.registrationCountTextBox.Name = "registrationCountTextBox";
      this.registrationCountTextBox.ReadOnly = true;
      this.registrationCountTextBox.Size = new System.Drawing.Size(50, 20);
      this.registrationCountTextBox.TabIndex = 7;
      // 
      // okButton
      // 
      this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.okButton.Dock = System.Windows.Forms.DockStyle.Right;
      this.okButton.Location = new System.Drawing.Point(134, 254);
      this.okButton.Name = "okButton";
      this.okButton.Size = new System.Drawing.Size(100, 23);
      this.okButton.TabIndex = 1;
      this.okButton.Text = "OK";
      this.okButton.UseVisualStyleBackColor = true;
      // 
      // abortButton
      // 
      this.abortButton.DialogResult = System.Windows.Forms.DialogResult.Abort;
      this.abortButton.Dock = System.Windows.Forms.DockStyle.Left;
      this.abortButton.Location = new System.Drawing.Point(240, 254);
      this.abortButton.Name = "abortButton";
      this.abortButton.Size = new System.Drawing.Size(100, 23);
      this.abortButton.TabIndex = 2;
      this.abortButton.Text = "Abort";
      this.abortButton.UseVisualStyleBackColor = true;
      // 
      // flowLayoutPanel1
      // 
      this.flowLayoutPanel1.AutoSize = true;
      this.reregistrationParametersTableLayoutPanel.SetColumnSpan(this.flowLayoutPanel1, 2);
      this.flowLayoutPanel1.Controls.Add(this.registrationCountTextBox);
      this.flowLayoutPanel1.Controls.Add(this.registrationCountLabel);
      this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
      this.flowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
      this.flowLayoutPanel1.Location = new System.Drawing.Point(3, 185);
      this.flowLayoutPanel1.Name = "flowLayoutPanel1";
      this.flowLayoutPanel1.Size = new System.Drawing.Size(378, 26);
      this.flowLayoutPanel1.TabIndex = 8;
      // 
      // sourcePACSConnectorsListView
      // 
      this.sourcePACSConnectorsListView.CheckBoxes = true;
      this.sourcePACSConnectorsListView.Dock = System.Windows.Forms.DockStyle.Fill;
      this.sourcePACSConnectorsListView.Location = new System.Drawing.Point(3, 16);
      this.sourcePACSConnectorsListView.MultiSelect = false;
      this.sourcePACSConnectorsListView.Name = "sourcePACSConnectorsListView";
      this.sourcePACSConnectorsListView.Size = new System.Drawing.Size(186, 163);
      this.sourcePACSConnectorsListView.Sorting = System.Windows.Forms.SortOrder.Ascending;
      this.sourcePACSConnectorsListView.TabIndex = 0;
      this.sourcePACSConnectorsListView.UseCompatibleStateImageBehavior = false;
      this.sourcePACSConnectorsListView.View = System.Windows.Forms.View.List;
      this.sourcePACSConnectorsListView.ItemChecked += new System.Windows.Forms.ItemCheckedEventHandler(this.sourcePACSConnectorsListView_ItemChecked);
      // 
      // ReregisterCredentialsForm
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(474, 292);
      this.Controls.Add(this.tableLayoutPanel);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "ReregisterCredentialsForm";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "Reregister Credentials";
      this.Load += new System.EventHandler(this.ReregisterCredentialsForm_Load);
      this.tableLayoutPanel.ResumeLayout(false);
      this.ReregistrationParametersGroupBox.ResumeLayout(false);
      this.ReregistrationParametersGroupBox.PerformLayout();
      this.reregistrationParametersTableLayoutPanel.ResumeLayout(false);
      this.reregistrationParametersTableLayoutPanel.PerformLayout();
      this.flowLayoutPanel1.ResumeLayout(false);
      this.flowLayoutPanel1.PerformLayout();
      this.ResumeLayout(false);

    }
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
    private System.Windows.Forms.GroupBox ReregistrationParametersGroupBox;
    private System.Windows.Forms.TableLayoutPanel reregistrationParametersTableLayoutPanel;
    private System.Windows.Forms.Label destinationPACSConnectorsLabel;
    private System.Windows.Forms.ListView destinationPACSConnectorsListView;
    private System.Windows.Forms.Label sourcePACSConnectorsLabel;
    private System.Windows.Forms.Label registrationCountLabel;
    private System.Windows.Forms.TextBox registrationCountTextBox;
    private System.Windows.Forms.Button okButton;
    private System.Windows.Forms.Button abortButton;
    private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
    private System.Windows.Forms.ListView sourcePACSConnectorsListView;
#endregion
  }
}
