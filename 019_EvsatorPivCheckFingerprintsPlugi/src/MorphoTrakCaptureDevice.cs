/*
 * Captures a fingerprint template through a native library, either synchronously on the calling
 * thread or, when a dialog is shown, on a background thread started when the form loads or Redo is
 * clicked. During capture the native code reports preview images through Callback, which turns
 * each raw buffer into a grayscale bitmap and hands it to the form's thread. On success
 * PerformCapture copies the native template into a managed array and frees the native buffer.
 * Results and failures travel back to Acquire through the shared fields _templateData and _ex,
 * which Acquire resets before each capture and reads after the synchronous call returns or the
 * dialog closes.
 */
using System;
using System.Linq;
using Evsator.Application.Framework;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Threading;
using System.Drawing.Imaging;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    public class MorphoTrakCaptureDevice : IFingerprintScannerDevice, IDisposable
    {
        /// <summary>
        /// Holds an exception raised on the capture thread so that Acquire can rethrow it on the
        /// caller's thread once ShowDialog returns.
        /// </summary>
        private Exception _ex;
        /// <summary>
        /// Managed copy of the last captured template; it stays null when capture is aborted or
        /// fails.
        /// </summary>
        private byte[] _templateData;
        /// <summary>
        /// Set only while the dialog is shown; in the no-UI path it is null, so Start, Stop,
        /// PerformCapture and Callback skip every form update.
        /// </summary>
        private FingerprintCaptureForm form;
        /// <summary>
        /// Static, so the size computed from the first preview is reused by every later dialog in
        /// the process, and the shrink in Callback runs only once.
        /// </summary>
        private static Size? defaultSize = null;

        /// <summary>
        /// Blocks until capture ends, calling the callback for each preview image, and on success
        /// returns a native template pointer and length that must be released with FreeTemplate.
        /// </summary>
        [DllImport("MorphoTrakFingerprint.dll", EntryPoint = "CaptureTemplateCallback", CallingConvention = CallingConvention.StdCall)]
        static extern Int32 CaptureTemplateCallback(out IntPtr templateData, out UInt32 templateLength, ImageCallback callback);

        [DllImport("msvcrt.dll", EntryPoint = "memcpy", CallingConvention = CallingConvention.Cdecl, SetLastError = false)]
        static extern void memcpy(IntPtr pDest, IntPtr pSrc, Int32 length);

        [DllImport("MorphoTrakFingerprint.dll", EntryPoint = "FreeTemplate", CallingConvention = CallingConvention.StdCall)]
        static extern Int32 FreeTemplate(IntPtr templateData);

        [DllImport("MorphoTrakFingerprint.dll", EntryPoint = "CancelCapture", CallingConvention = CallingConvention.StdCall)]
        static extern void CancelCapture();

        /// <summary>
        /// Native image callback: imagePtr points to width × height bytes of 8-bit pixels.
        /// </summary>
        private delegate void ImageCallback(IntPtr imagePtr, UInt16 width, UInt16 height);

        public string Name
        {
            get
            {
                return "MorphoTrak Capture Plugin";
            }
        }

        /// <summary>
        /// fingerTypes is used only by the dialog; the result is null when capture was aborted with
        /// code -26.
        /// </summary>
        public byte[] Acquire(FingerTypes[] fingerTypes, Boolean showUI)
        {
            _ex = null;
            _templateData = null;
            this.form = null;

            if (!showUI)
            {
                PerformCapture();
            }
            else
            {
                // Assigning this.form lets the worker thread and callbacks reach the dialog, and
                // the using disposes it after ShowDialog returns.
                using (FingerprintCaptureForm form = this.form = new FingerprintCaptureForm(fingerTypes))
                {
                    form.CaptureButton.Visible = false;
                    form.RedoButton.Click += (Object sender, EventArgs e) => { Start(); };
                    form.CloseButton.Click += (Object sender, EventArgs e) => { Stop(); };
                    form.FormClosed += (sender, e) => { CancelCapture(); };
                    if (defaultSize.HasValue)
                        form.Size = defaultSize.Value;
                    // Starting on Load means the form already exists before the worker thread
                    // calls Invoke on it.
                    form.Load += (Object sender, EventArgs e) => { Start(); };

                    form.ShowDialog();
                }
            }

            // Moves a failure from the worker thread to the caller.
            if (_ex != null)
                throw _ex;

            return _templateData;
        }

        /// <summary>
        /// Disables OK and Redo while capture runs, then runs PerformCapture on a new thread so the
        /// dialog stays responsive.
        /// </summary>
        private void Start()
        {
            if (this.form != null)
            {
                this.form.OkButton.Enabled = false;
                this.form.RedoButton.Enabled = false;
            }

            new Thread(new ThreadStart(PerformCapture)).Start();
        }

        /// <summary>
        /// The aborted native call returns -26, which PerformCapture ignores.
        /// </summary>
        public void Stop()
        {
            CancelCapture();
            if (this.form != null)
            {
                this.form.OkButton.Enabled = true;
                this.form.RedoButton.Enabled = true;
            }
        }

        public void Dispose()
        {
        }

        private void PerformCapture()
        {
            try
            {
                IntPtr templateData;
                UInt32 templateLength;

                Int32 error = CaptureTemplateCallback(out templateData, out templateLength, Callback);

                if (error == 0)
                {
                    // The copy must happen before FreeTemplate releases the native buffer.
                    _templateData = new Byte[templateLength];
                    Marshal.Copy(templateData, _templateData, 0, _templateData.Length);
                    FreeTemplate(templateData);



                    // Runs on the worker thread, so button changes go through Invoke.
                    if (this.form != null)
                        this.form.Invoke(new ThreadStart(() =>
                            {
                                this.form.OkButton.Enabled = true;
                                this.form.RedoButton.Enabled = true;
                                this.form.OkButton.Focus();
                            }));
                }
                else if (error != -26)  // 'command abort' from 'cancellation'
                    throw new Exception("Error capturing fingerprint: " + MorphoTrakErrors.GetErrorMessage(error));
            }
            catch (Exception ex)
            {
                // In UI mode the form is then closed so that ShowDialog returns and Acquire can
                // rethrow this.
                _ex = ex;

                if (this.form != null)
                {
                    try
                    {
                        this.form.Invoke(new ThreadStart(() => 
                            {
                                this.form.Close();
                            }));
                    }
                    catch (InvalidOperationException e)
                    {
                        // invalid operation occurs when user cancels (closes the window), which is to be expected
                    }
                }
            }
        }

        /// <summary>
        /// Called from the native capture for each preview image; it shows each one in the dialog's
        /// picture box.
        /// </summary>
        private void Callback(IntPtr imagePtr, UInt16 width, UInt16 height)
        {
            if (this.form != null && width == 128) // Initial small picture
            {
                if (!defaultSize.HasValue)
                {
                    try
                    {
                        this.form.Invoke(new ThreadStart(() =>
                        {
                            this.form.Height -= 16; // to adjust for window chrome around picture
                            this.form.Width -= 160;
                            defaultSize = this.form.Size;

                            // Centres over the owner when the dialog has one.
                            if (this.form.Owner != null)
                                this.form.Location = new Point(
                                    this.form.Owner.Location.X + (this.form.Owner.Width - this.form.Width) / 2,
                                    this.form.Owner.Location.Y + (this.form.Owner.Height - this.form.Height) / 2);
                        }));
                    }
                    catch (InvalidOperationException e)
                    {
                        // invalid operation occurs when user cancels (closes the window), which is to be expected
                    }
                }
            }

            // With the palette mapping index i to the grey (i, i, i), each pixel byte becomes a
            // grey level: 0 is black and 255 is white.
            Bitmap bitmap = new Bitmap(width, height, PixelFormat.Format8bppIndexed);
            ColorPalette colorPalette = bitmap.Palette;
            for (int i = 0; i < 256; i++)
            {
                colorPalette.Entries[i] = Color.FromArgb(i, i, i);
            }
            bitmap.Palette = colorPalette;

            BitmapData bitmapData = bitmap.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, bitmap.PixelFormat);
            // A single block copy of width × height bytes; for example, a 128 × 160 image is 20480
            // bytes.
            memcpy(bitmapData.Scan0, imagePtr, width * height);
            bitmap.UnlockBits(bitmapData);

            if (this.form != null)
            {
                try
                {
                    this.form.Invoke(new ThreadStart(() => 
                        {
                            this.form.Picture.Image = bitmap;
                        }));
                }
                catch (InvalidOperationException e)
                {
                    // invalid operation occurs when user cancels (closes the window), which is to be expected
                }
            }
        }
    }
}
