/*
 * Shows a modal error dialog for a message and an exception passed in by the caller. The static
 * Show builds the form, runs it as a dialog and disposes it afterward. The Load handler puts the
 * message in one label and the exception's source, message and inner message in another. The copy
 * button puts both labels' text plus the stack trace on the clipboard. Both handlers read the
 * exception saved by the private constructor, so the form can only be opened through Show.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
    public class ExceptionForm : Form
    {
        private readonly string _message;
        private readonly Exception _ex;

        private IContainer components;
        private Label label1;
        private Label labelMessage;
        private Label labelException;
        private Label label3;
        private Button buttonOK;
        private Button buttonCopyToClipboard;
        private HelpProvider helpProvider;

        /// <summary>
        /// Saves both values before the designer setup, so the Load and copy handlers can read them
        /// later.
        /// </summary>
        private ExceptionForm(string message, Exception ex)
        {
            _message = message;
            _ex = ex;
            InitializeComponent();
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        private void ExceptionForm_Load(object sender, EventArgs e)
        {
            var sb = new StringBuilder();
            labelMessage.Text = _message;

            sb.Append("Source: ");
            sb.Append(_ex.Source);
            sb.Append("\n");

            sb.Append("Message: ");
            sb.Append(_ex.Message);
            sb.Append("\n");

            // Only the first inner exception is listed; deeper nesting is not walked.
            if (_ex.InnerException != null) {
                sb.Append("InnerException: ");
                sb.Append(_ex.InnerException.Message);
            }

            labelException.Text = sb.ToString();
        }

        public static void Show(IWin32Window owner, string message, Exception ex)
        {
            var form = new ExceptionForm(message, ex);
            // With no owner, the designer's CenterParent has nothing to centre on, so the screen
            // centre is used instead.
            if (owner == null) {
                form.StartPosition = FormStartPosition.CenterScreen;
                form.ShowDialog();
            } else {
                form.ShowDialog(owner);
            }
            // ShowDialog does not dispose a form when it closes, so it is disposed here.
            form.Dispose();
        }

        /// <summary>
        /// The parts are joined with CRLF, while the exception label itself uses bare LF between
        /// its lines.
        /// </summary>
        private void buttonCopyToClipboard_Click(object sender, EventArgs e)
        {
            Clipboard.SetText(
                labelMessage.Text + "\r\n"
                + labelException.Text + "\r\n"
                + _ex.StackTrace
            );
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.label1 = new Label();
            this.labelMessage = new Label();
            this.labelException = new Label();
            this.label3 = new Label();
            this.buttonOK = new Button();
            this.buttonCopyToClipboard = new Button();
            this.helpProvider = new HelpProvider();
            this.SuspendLayout();
            //
            // label1
            //
            this.label1.AutoSize = true;
            this.label1.Location = new Point(13, 13);
            this.label1.Name = "label1";
            this.label1.Size = new Size(50, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Message";
            //
            // labelMessage
            //
            this.labelMessage.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.labelMessage.BorderStyle = BorderStyle.Fixed3D;
            this.labelMessage.Location = new Point(16, 34);
            this.labelMessage.Name = "labelMessage";
            this.labelMessage.Size = new Size(578, 63);
            this.labelMessage.TabIndex = 1;
            //
            // labelException
            //
            this.labelException.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.labelException.BorderStyle = BorderStyle.Fixed3D;
            this.labelException.Location = new Point(16, 126);
            this.labelException.Name = "labelException";
            this.labelException.Size = new Size(578, 131);
            this.labelException.TabIndex = 3;
            //
            // label3
            //
            this.label3.AutoSize = true;
            this.label3.Location = new Point(13, 106);
            this.label3.Name = "label3";
            this.label3.Size = new Size(54, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "Exception";
            //
            // buttonOK
            //
            this.buttonOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            this.buttonOK.DialogResult = DialogResult.Cancel;
            this.buttonOK.Location = new Point(16, 270);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new Size(75, 26);
            this.buttonOK.TabIndex = 4;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            //
            // buttonCopyToClipboard
            //
            this.buttonCopyToClipboard.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.buttonCopyToClipboard.AutoSize = true;
            this.buttonCopyToClipboard.Location = new Point(466, 269);
            this.buttonCopyToClipboard.Name = "buttonCopyToClipboard";
            this.buttonCopyToClipboard.Size = new Size(128, 27);
            this.buttonCopyToClipboard.TabIndex = 5;
            this.buttonCopyToClipboard.Text = "Copy to clipboard";
            this.buttonCopyToClipboard.UseVisualStyleBackColor = true;
            this.buttonCopyToClipboard.Click += new EventHandler(this.buttonCopyToClipboard_Click);
            //
            // ExceptionForm
            //
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = SystemColors.Control;
            this.CancelButton = this.buttonOK;
            this.ClientSize = new Size(606, 308);
            this.ControlBox = false;
            this.Controls.Add(this.buttonCopyToClipboard);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.labelException);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.labelMessage);
            this.Controls.Add(this.label1);
            this.Font = new Font("Microsoft Sans Serif", 7.8F);
            this.ForeColor = SystemColors.ControlText;
            this.helpProvider.SetHelpKeyword(this, "Incomplete-Device-Configuration-Form.html");
            this.helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
            this.MinimumSize = new Size(614, 316);
            this.Name = "ExceptionForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = SizeGripStyle.Show;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Error";
            this.Load += new EventHandler(this.ExceptionForm_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
