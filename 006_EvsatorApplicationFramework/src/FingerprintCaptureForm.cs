using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.PivCheck.Fingerprints
{
    /// <summary>
    /// The modal dialog the capture plug-ins show: the preview in Picture, and the buttons each
    /// plug-in wires to its scanner. OK closes the dialog, Close closes it as a cancel; Capture,
    /// Redo and Calibrate (hidden unless a plug-in shows it) leave it open.
    /// </summary>
    public class FingerprintCaptureForm : Form
    {
        public PictureBox Picture { get; private set; }
        public Button CaptureButton { get; private set; }
        public Button RedoButton { get; private set; }
        public Button CalibrateButton { get; private set; }
        public Button OkButton { get; private set; }
        public Button CloseButton { get; private set; }

        public FingerprintCaptureForm(FingerTypes[] fingerTypes)
        {
            Text = "Fingerprint Capture";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(400, 420);

            var prompt = new Label { Location = new Point(8, 8), Size = new Size(384, 20) };
            prompt.Text = "Place finger: " + (fingerTypes == null || fingerTypes.Length == 0 ? FingerTypes.Any.ToString() : string.Join(", ", fingerTypes.Select(f => f.ToString())));
            Picture = new PictureBox { Location = new Point(8, 32), Size = new Size(256, 360), SizeMode = PictureBoxSizeMode.Zoom, BorderStyle = BorderStyle.FixedSingle };
            CaptureButton = AddButton("&Capture", 32);
            RedoButton = AddButton("&Redo", 64);
            CalibrateButton = AddButton("C&alibrate", 96);
            CalibrateButton.Visible = false;
            OkButton = AddButton("&OK", 328);
            OkButton.DialogResult = DialogResult.OK;
            CloseButton = AddButton("C&lose", 360);
            CloseButton.DialogResult = DialogResult.Cancel;
            CancelButton = CloseButton;
            Controls.Add(prompt);
            Controls.Add(Picture);
        }

        private Button AddButton(string text, int top)
        {
            var button = new Button { Text = text, Location = new Point(280, top), Size = new Size(112, 26) };
            Controls.Add(button);
            return button;
        }
    }
}
