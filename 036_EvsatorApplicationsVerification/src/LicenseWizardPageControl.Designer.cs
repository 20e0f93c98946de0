namespace Evsator.Applications.Verification
{
  partial class LicenseWizardPageControl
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

    #region Component Designer generated code

    /// <summary> 
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.licenseTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
      this.licenseButton = new System.Windows.Forms.Button();
      this.licenseLabel = new System.Windows.Forms.Label();
      this.warningLabel = new System.Windows.Forms.Label();
      this.licenseTableLayoutPanel.SuspendLayout();
      this.SuspendLayout();
      // 
      // licenseTableLayoutPanel
      // 
      this.licenseTableLayoutPanel.ColumnCount = 1;
      this.licenseTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.licenseTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.licenseTableLayoutPanel.Controls.Add(this.licenseButton, 0, 2);
      this.licenseTableLayoutPanel.Controls.Add(this.licenseLabel, 0, 1);
      this.licenseTableLayoutPanel.Controls.Add(this.warningLabel, 0, 0);
      this.licenseTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.licenseTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
      this.licenseTableLayoutPanel.Name = "licenseTableLayoutPanel";
      this.licenseTableLayoutPanel.RowCount = 4;
      this.licenseTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.licenseTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
      this.licenseTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
      this.licenseTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.licenseTableLayoutPanel.Size = new System.Drawing.Size(400, 320);
      this.licenseTableLayoutPanel.TabIndex = 0;
      // 
      // licenseButton
      // 
      this.licenseButton.AutoSize = true;
      this.licenseButton.Dock = System.Windows.Forms.DockStyle.Fill;
      this.licenseButton.Location = new System.Drawing.Point(3, 87);
      this.licenseButton.Name = "licenseButton";
      this.licenseButton.Size = new System.Drawing.Size(394, 23);
      this.licenseButton.TabIndex = 0;
      this.licenseButton.Text = "Launch license form...";
      this.licenseButton.UseVisualStyleBackColor = true;
      this.licenseButton.Click += new System.EventHandler(this.licenseButton_Click);
      // 
      // licenseLabel
      // 
      this.licenseLabel.AutoSize = true;
      this.licenseLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.licenseLabel.Location = new System.Drawing.Point(3, 20);
      this.licenseLabel.Name = "licenseLabel";
      this.licenseLabel.Padding = new System.Windows.Forms.Padding(0, 6, 0, 6);
      this.licenseLabel.Size = new System.Drawing.Size(394, 64);
      this.licenseLabel.TabIndex = 1;
      this.licenseLabel.Text = "The pivCLASS application has not been licensed. To license it, click the button " +
          "below to launch pivCLASS’s licensing form and follow the instructions.";
      // 
      // warningLabel
      // 
      this.warningLabel.AutoSize = true;
      this.warningLabel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.warningLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.warningLabel.ForeColor = System.Drawing.Color.Red;
      this.warningLabel.Location = new System.Drawing.Point(3, 0);
      this.warningLabel.Name = "warningLabel";
      this.warningLabel.Size = new System.Drawing.Size(394, 20);
      this.warningLabel.TabIndex = 2;
      this.warningLabel.Text = "pivCLASS is not licensed!";
      this.warningLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      // 
      // LicenseWizardPageControl
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.licenseTableLayoutPanel);
      this.Name = "LicenseWizardPageControl";
      this.Size = new System.Drawing.Size(400, 320);
      this.licenseTableLayoutPanel.ResumeLayout(false);
      this.licenseTableLayoutPanel.PerformLayout();
      this.ResumeLayout(false);

    }

    #endregion

    private System.Windows.Forms.TableLayoutPanel licenseTableLayoutPanel;
    private System.Windows.Forms.Button licenseButton;
    private System.Windows.Forms.Label licenseLabel;
    private System.Windows.Forms.Label warningLabel;
  }
}
