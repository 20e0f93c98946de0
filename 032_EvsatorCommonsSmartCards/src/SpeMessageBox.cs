/*
 * Small form that asks the user to enter the PIN on the reader's own keypad. It stays on top of
 * other windows, is centred on screen, has no buttons and hides the control box.
 */
#pragma warning disable
namespace Evsator.Commons.SmartCards
{
    using System.Drawing;
    using System.Windows.Forms;

    public class SpeMessageBox : Form
    {
        private System.ComponentModel.IContainer components;
        private Label label1;
        private MainMenu mainMenu1;

        public SpeMessageBox()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Disposes the designer container, which owns mainMenu1, before the form's own cleanup.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.mainMenu1 = new MainMenu(this.components);
            this.label1 = new Label();
            base.SuspendLayout();
            this.label1.Font = new Font("Arial", 12f, FontStyle.Bold);
            this.label1.Location = new Point(12, 0x20);
            this.label1.Name = "label1";
            this.label1.Size = new Size(0x105, 0x22);
            this.label1.TabIndex = 0;
            this.label1.Text = "Enter PIN on smart card reader";
            this.label1.TextAlign = ContentAlignment.MiddleCenter;
            this.label1.UseCompatibleTextRendering = true;
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.AutoSize = true;
            base.ClientSize = new Size(0x11d, 0x62);
            base.ControlBox = false;
            base.Controls.Add(this.label1);
            base.FormBorderStyle = FormBorderStyle.FixedSingle;
            base.Menu = this.mainMenu1;
            base.Name = "SpeMessageBox";
            base.ShowInTaskbar = false;
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Secure PIN Entry Reader";
            base.TopMost = true;
            base.ResumeLayout(false);
        }
    }
}
