// Stand-in for the Lumidigm capture plug-in ("Lumidigm Capture Plugin.dll", which 005 loads by file name):
// the finger on the stand-in sensor (LumidigmScanner.c) as the ANSI 378 record that LumiInOpAPIWrapper takes.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Evsator.Application.Framework;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    public class LumidigmCaptureDevice : IFingerprintScannerDevice
    {
        [DllImport("LumidigmScanner")]
        private static extern int LumiCapture(byte[] record);

        [DllImport("LumidigmScanner")]
        private static extern void LumiCancel();

        public string Name
        {
            get { return "Lumidigm Capture Plugin"; }
        }

        /// <summary>
        /// Waits for a finger; with the dialog, OK takes it, and Close or Stop cancels (null).
        /// </summary>
        public byte[] Acquire(FingerTypes[] fingerTypes, bool showUI)
        {
            if (!showUI)
                return Capture();

            byte[] record = null;
            Exception error = null;
            using (var form = new FingerprintCaptureForm(fingerTypes))
            {
                form.CaptureButton.Visible = form.RedoButton.Visible = form.OkButton.Enabled = false;
                form.CloseButton.Click += (sender, e) => Stop();
                form.Load += (sender, e) => new Thread(() =>
                {
                    try { record = Capture(); }
                    catch (Exception ex) { error = ex; }
                    try { form.Invoke(new ThreadStart(() => { if (record == null) form.Close(); else form.OkButton.Enabled = true; })); }
                    catch (InvalidOperationException) { } // the dialog is closed already
                }).Start();
                if (form.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                    record = null;
            }
            if (error != null)
                throw error;
            return record;
        }

        private static byte[] Capture()
        {
            var record = new byte[392]; // scanner.h's FMR_MAX
            int length = LumiCapture(record);
            if (length == -1)
                throw new CaptureException("No Lumidigm scanner is connected.");
            if (length == -3)
                throw new CaptureException("No finger was placed on the Lumidigm scanner.");
            return length < 0 ? null : record.Take(length).ToArray();
        }

        public void Stop()
        {
            LumiCancel();
        }

        public void Dispose()
        {
        }
    }
}
