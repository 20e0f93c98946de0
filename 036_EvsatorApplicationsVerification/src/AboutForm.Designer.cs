namespace Evsator.Applications.Verification
{
  partial class AboutForm
  {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.buttonOk = new System.Windows.Forms.Button();
      this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
      this.pivClassTabPageTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
      this.pivClassTabPageCustomerServiceLabel = new System.Windows.Forms.Label();
      this.pivClassTabPageVersionLabel = new System.Windows.Forms.Label();
      this.pivClassTabPageApplicationLabel = new System.Windows.Forms.Label();
      this.pivClassTabPageApplicationContentLabel = new System.Windows.Forms.Label();
      this.pivClassTabPageCopyrightLabel = new System.Windows.Forms.Label();
      this.pivClassTabPageCustomerServiceContentLinkLabel = new System.Windows.Forms.LinkLabel();
      this.pivClassTabPageCopyrightContentLabel = new System.Windows.Forms.Label();
      this.pivClassTabPageVersionContentLabel = new System.Windows.Forms.Label();
      this.tableLayoutPanel.SuspendLayout();
      this.pivClassTabPageTableLayoutPanel.SuspendLayout();
      this.SuspendLayout();
      // 
      // buttonOk
      // 
      this.buttonOk.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.buttonOk.Dock = System.Windows.Forms.DockStyle.Right;
      this.buttonOk.Location = new System.Drawing.Point(323, 301);
      this.buttonOk.Name = "buttonOk";
      this.buttonOk.Size = new System.Drawing.Size(100, 24);
      this.buttonOk.TabIndex = 0;
      this.buttonOk.Text = "OK";
      this.buttonOk.UseVisualStyleBackColor = true;
      // 
      // tableLayoutPanel
      // 
      this.tableLayoutPanel.ColumnCount = 1;
      this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel.Controls.Add(this.pivClassTabPageTableLayoutPanel, 0, 0);
      this.tableLayoutPanel.Controls.Add(this.buttonOk, 1, 1);
      this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
      this.tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
      this.tableLayoutPanel.Name = "tableLayoutPanel";
      this.tableLayoutPanel.Padding = new System.Windows.Forms.Padding(3);
      this.tableLayoutPanel.RowCount = 2;
      this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.tableLayoutPanel.Size = new System.Drawing.Size(429, 331);
      this.tableLayoutPanel.TabIndex = 3;
      // 
      // pivClassTabPageTableLayoutPanel
      // 
      this.pivClassTabPageTableLayoutPanel.ColumnCount = 3;
      this.pivClassTabPageTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.pivClassTabPageTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
      this.pivClassTabPageTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F)); this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageCustomerServiceLabel, 0, 6);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageVersionLabel, 0, 4);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageApplicationLabel, 0, 0);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageApplicationContentLabel, 1, 1);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageCopyrightLabel, 0, 2);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageCustomerServiceContentLinkLabel, 1, 7);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageCopyrightContentLabel, 1, 3);
      this.pivClassTabPageTableLayoutPanel.Controls.Add(this.pivClassTabPageVersionContentLabel, 1, 5);
      this.pivClassTabPageTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageTableLayoutPanel.Location = new System.Drawing.Point(6, 6);
      this.pivClassTabPageTableLayoutPanel.Name = "pivClassTabPageTableLayoutPanel";
      this.pivClassTabPageTableLayoutPanel.Padding = new System.Windows.Forms.Padding(30, 45, 30, 45);
      this.pivClassTabPageTableLayoutPanel.RowCount = 9;
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.pivClassTabPageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.pivClassTabPageTableLayoutPanel.Size = new System.Drawing.Size(417, 289);
      this.pivClassTabPageTableLayoutPanel.TabIndex = 0;
      // 
      // pivClassTabPageCustomerServiceLabel
      // 
      this.pivClassTabPageCustomerServiceLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageCustomerServiceLabel, 3);
      this.pivClassTabPageCustomerServiceLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageCustomerServiceLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.pivClassTabPageCustomerServiceLabel.Location = new System.Drawing.Point(33, 188);
      this.pivClassTabPageCustomerServiceLabel.Name = "pivClassTabPageCustomerServiceLabel";
      this.pivClassTabPageCustomerServiceLabel.Padding = new System.Windows.Forms.Padding(0, 20, 0, 0);
      this.pivClassTabPageCustomerServiceLabel.Size = new System.Drawing.Size(351, 35);
      this.pivClassTabPageCustomerServiceLabel.TabIndex = 4;
      this.pivClassTabPageCustomerServiceLabel.Text = "Customer Service";
      this.pivClassTabPageCustomerServiceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // pivClassTabPageVersionLabel
      // 
      this.pivClassTabPageVersionLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageVersionLabel, 3);
      this.pivClassTabPageVersionLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageVersionLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.pivClassTabPageVersionLabel.Location = new System.Drawing.Point(33, 133);
      this.pivClassTabPageVersionLabel.Name = "pivClassTabPageVersionLabel";
      this.pivClassTabPageVersionLabel.Padding = new System.Windows.Forms.Padding(0, 20, 0, 0);
      this.pivClassTabPageVersionLabel.Size = new System.Drawing.Size(351, 35);
      this.pivClassTabPageVersionLabel.TabIndex = 3;
      this.pivClassTabPageVersionLabel.Text = "Version";
      this.pivClassTabPageVersionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // pivClassTabPageApplicationLabel
      // 
      this.pivClassTabPageApplicationLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageApplicationLabel, 3);
      this.pivClassTabPageApplicationLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageApplicationLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.pivClassTabPageApplicationLabel.Location = new System.Drawing.Point(33, 45);
      this.pivClassTabPageApplicationLabel.Name = "pivClassTabPageApplicationLabel";
      this.pivClassTabPageApplicationLabel.Size = new System.Drawing.Size(351, 15);
      this.pivClassTabPageApplicationLabel.TabIndex = 0;
      this.pivClassTabPageApplicationLabel.Text = "Application";
      this.pivClassTabPageApplicationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // pivClassTabPageApplicationContentLabel
      // 
      this.pivClassTabPageApplicationContentLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageApplicationContentLabel, 2);
      this.pivClassTabPageApplicationContentLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageApplicationContentLabel.Location = new System.Drawing.Point(53, 63);
      this.pivClassTabPageApplicationContentLabel.Margin = new System.Windows.Forms.Padding(3);
      this.pivClassTabPageApplicationContentLabel.Name = "pivClassTabPageApplicationContentLabel";
      this.pivClassTabPageApplicationContentLabel.Size = new System.Drawing.Size(331, 13);
      this.pivClassTabPageApplicationContentLabel.TabIndex = 1;
      this.pivClassTabPageApplicationContentLabel.Text = "Vendor pivCLASS Workstation";
      this.pivClassTabPageApplicationContentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // pivClassTabPageCopyrightLabel
      // 
      this.pivClassTabPageCopyrightLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageCopyrightLabel, 3);
      this.pivClassTabPageCopyrightLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageCopyrightLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.pivClassTabPageCopyrightLabel.Location = new System.Drawing.Point(33, 79);
      this.pivClassTabPageCopyrightLabel.Name = "pivClassTabPageCopyrightLabel";
      this.pivClassTabPageCopyrightLabel.Padding = new System.Windows.Forms.Padding(0, 20, 0, 0);
      this.pivClassTabPageCopyrightLabel.Size = new System.Drawing.Size(351, 35);
      this.pivClassTabPageCopyrightLabel.TabIndex = 2;
      this.pivClassTabPageCopyrightLabel.Text = "Copyright";
      this.pivClassTabPageCopyrightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // pivClassTabPageCustomerServiceContentLinkLabel
      // 
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageCustomerServiceContentLinkLabel, 2);
      this.pivClassTabPageCustomerServiceContentLinkLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageCustomerServiceContentLinkLabel.Location = new System.Drawing.Point(53, 226);
      this.pivClassTabPageCustomerServiceContentLinkLabel.Margin = new System.Windows.Forms.Padding(3);
      this.pivClassTabPageCustomerServiceContentLinkLabel.Name = "pivClassTabPageCustomerServiceContentLinkLabel";
      this.pivClassTabPageCustomerServiceContentLinkLabel.Size = new System.Drawing.Size(331, 13);
      this.pivClassTabPageCustomerServiceContentLinkLabel.TabIndex = 11;
      this.pivClassTabPageCustomerServiceContentLinkLabel.TabStop = true;
      this.pivClassTabPageCustomerServiceContentLinkLabel.Text = "www.vendor.example";
      this.pivClassTabPageCustomerServiceContentLinkLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      this.pivClassTabPageCustomerServiceContentLinkLabel.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.pivClassTabPageCustomerServiceContentLinkLabel_LinkClicked);
      // 
      // pivClassTabPageCopyrightContentLabel
      // 
      this.pivClassTabPageCopyrightContentLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageCopyrightContentLabel, 2);
      this.pivClassTabPageCopyrightContentLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageCopyrightContentLabel.Location = new System.Drawing.Point(53, 117);
      this.pivClassTabPageCopyrightContentLabel.Margin = new System.Windows.Forms.Padding(3);
      this.pivClassTabPageCopyrightContentLabel.Name = "pivClassTabPageCopyrightContentLabel";
      this.pivClassTabPageCopyrightContentLabel.Size = new System.Drawing.Size(331, 13);
      this.pivClassTabPageCopyrightContentLabel.TabIndex = 12;
      this.pivClassTabPageCopyrightContentLabel.Text = "(C) 2012, Evsator, Inc. All Rights Reserved.";
      this.pivClassTabPageCopyrightContentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // pivClassTabPageVersionContentLabel
      // 
      this.pivClassTabPageVersionContentLabel.AutoSize = true;
      this.pivClassTabPageTableLayoutPanel.SetColumnSpan(this.pivClassTabPageVersionContentLabel, 2);
      this.pivClassTabPageVersionContentLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pivClassTabPageVersionContentLabel.Location = new System.Drawing.Point(53, 171);
      this.pivClassTabPageVersionContentLabel.Margin = new System.Windows.Forms.Padding(3);
      this.pivClassTabPageVersionContentLabel.Name = "pivClassTabPageVersionContentLabel";
      this.pivClassTabPageVersionContentLabel.Size = new System.Drawing.Size(331, 14);
      this.pivClassTabPageVersionContentLabel.TabIndex = 13;
      this.pivClassTabPageVersionContentLabel.Text = "Version 1.0";
      this.pivClassTabPageVersionContentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // AboutForm
      // 
      this.AcceptButton = this.buttonOk;
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BackColor = System.Drawing.SystemColors.Control;
      this.CancelButton = this.buttonOk;
      this.ClientSize = new System.Drawing.Size(429, 331);
      this.ControlBox = false;
      this.Controls.Add(this.tableLayoutPanel);
      this.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F);
      this.ForeColor = System.Drawing.SystemColors.ControlText;
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
      this.Name = "AboutForm";
      this.ShowInTaskbar = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "About Evsator PIVCheck";
      this.Load += new System.EventHandler(this.AboutForm_Load);
      this.tableLayoutPanel.ResumeLayout(false);
      this.pivClassTabPageTableLayoutPanel.ResumeLayout(false);
      this.pivClassTabPageTableLayoutPanel.PerformLayout();
      this.ResumeLayout(false);

    }

    #endregion

    private System.Windows.Forms.Button buttonOk;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
    private System.Windows.Forms.TableLayoutPanel pivClassTabPageTableLayoutPanel;
    private System.Windows.Forms.Label pivClassTabPageApplicationLabel;
    private System.Windows.Forms.Label pivClassTabPageApplicationContentLabel;
    private System.Windows.Forms.Label pivClassTabPageCustomerServiceLabel;
    private System.Windows.Forms.Label pivClassTabPageVersionLabel;
    private System.Windows.Forms.Label pivClassTabPageCopyrightLabel;
    private System.Windows.Forms.LinkLabel pivClassTabPageCustomerServiceContentLinkLabel;
    private System.Windows.Forms.Label pivClassTabPageCopyrightContentLabel;
    private System.Windows.Forms.Label pivClassTabPageVersionContentLabel;
  }
}
