namespace Evsator.Applications.Verification.Wizard
{
    partial class SmartCardReaderWizardPageControl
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SmartCardReaderWizardPageControl));
            this.scReaderTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.scReaderBlurbLabel = new System.Windows.Forms.Label();
            this.scReaderLabel = new System.Windows.Forms.Label();
            this.scReaderComboBox = new System.Windows.Forms.ComboBox();
            this.scReaderTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // scReaderTableLayoutPanel
            // 
            this.scReaderTableLayoutPanel.ColumnCount = 2;
            this.scReaderTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.scReaderTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.scReaderTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.scReaderTableLayoutPanel.Controls.Add(this.scReaderBlurbLabel, 0, 0);
            this.scReaderTableLayoutPanel.Controls.Add(this.scReaderLabel, 0, 1);
            this.scReaderTableLayoutPanel.Controls.Add(this.scReaderComboBox, 1, 1);
            this.scReaderTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scReaderTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.scReaderTableLayoutPanel.Name = "scReaderTableLayoutPanel";
            this.scReaderTableLayoutPanel.RowCount = 3;
            this.scReaderTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.scReaderTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.scReaderTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.scReaderTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.scReaderTableLayoutPanel.Size = new System.Drawing.Size(400, 320);
            this.scReaderTableLayoutPanel.TabIndex = 0;
            // 
            // scReaderBlurbLabel
            // 
            this.scReaderBlurbLabel.AutoSize = true;
            this.scReaderTableLayoutPanel.SetColumnSpan(this.scReaderBlurbLabel, 2);
            this.scReaderBlurbLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scReaderBlurbLabel.Location = new System.Drawing.Point(3, 3);
            this.scReaderBlurbLabel.Margin = new System.Windows.Forms.Padding(3);
            this.scReaderBlurbLabel.MinimumSize = new System.Drawing.Size(0, 75);
            this.scReaderBlurbLabel.Name = "scReaderBlurbLabel";
            this.scReaderBlurbLabel.Size = new System.Drawing.Size(394, 75);
            this.scReaderBlurbLabel.TabIndex = 0;
            this.scReaderBlurbLabel.Text = resources.GetString("scReaderBlurbLabel.Text");
            this.scReaderBlurbLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // scReaderLabel
            // 
            this.scReaderLabel.AutoSize = true;
            this.scReaderLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scReaderLabel.Location = new System.Drawing.Point(3, 81);
            this.scReaderLabel.Name = "scReaderLabel";
            this.scReaderLabel.Size = new System.Drawing.Size(134, 27);
            this.scReaderLabel.TabIndex = 1;
            this.scReaderLabel.Text = "Smartcard reader";
            this.scReaderLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // scReaderComboBox
            // 
            this.scReaderComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scReaderComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.scReaderComboBox.FormattingEnabled = true;
            this.scReaderComboBox.Location = new System.Drawing.Point(143, 84);
            this.scReaderComboBox.Name = "scReaderComboBox";
            this.scReaderComboBox.Size = new System.Drawing.Size(254, 21);
            this.scReaderComboBox.TabIndex = 3;
            this.scReaderComboBox.Format += new System.Windows.Forms.ListControlConvertEventHandler(this.scReaderComboBox_Format);
            // 
            // SmartCardReaderWizardPageControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.scReaderTableLayoutPanel);
            this.Name = "SmartCardReaderWizardPageControl";
            this.Size = new System.Drawing.Size(400, 320);
            this.scReaderTableLayoutPanel.ResumeLayout(false);
            this.scReaderTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel scReaderTableLayoutPanel;
        private System.Windows.Forms.Label scReaderBlurbLabel;
        private System.Windows.Forms.Label scReaderLabel;
        private System.Windows.Forms.ComboBox scReaderComboBox;
    }
}
