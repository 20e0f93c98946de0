/*
 * Captures one fingerprint image from a SecuGen FDU04 reader through the SDK's
 * SGFingerPrintManager and returns its raw pixel bytes. Acquire either reads once on the calling
 * thread through DoCapture, or shows a FingerprintCaptureForm whose Load event starts a background
 * worker. The worker polls the reader every 100 ms, keeps the latest good image and posts a
 * grayscale preview to the form. The form's buttons and closing call StopCapture, which clears
 * _capturing and waits for the worker to set _done. Errors from either path are stored in
 * _exception and rethrown by Acquire once it returns.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Threading;
using log4net;
using SecuGen.FDxSDKPro.Windows;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.PivCheck.Fingerprints;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    public class SecuGenCaptureDevice : IFingerprintScannerDevice, IDisposable
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public string Name
        {
            get { return "SecuGen Capture Plugin"; }
        }
        /// <summary>
        /// _capturing keeps the worker loop polling, and clearing it asks the loop to end. _done is
        /// set in the worker's finally block, and StopCapture waits on it.
        /// </summary>
        private bool _capturing;
        private bool _done;
        private SGFingerPrintManager fpm;
        private Exception _exception;
        private byte[] _templateData;
        private FingerprintCaptureForm form;

        /// <summary>
        /// Resets all per-call state first, so an image or error from an earlier call never leaks
        /// into this one. fingerTypes is only passed to the form. Returns null when no good image
        /// was read, for example when DoCapture gets ERROR_WRONG_IMAGE.
        /// </summary>
        public byte[] Acquire(FingerTypes[] fingerTypes, bool showUI)
        {
            _capturing = false;
            _done = false;
            fpm = null;
            _exception = null;
            _templateData = null;
            form = null;

            if (!showUI)
            {
                DoCapture();
            }
            else
            {
                using (form = new FingerprintCaptureForm(fingerTypes))
                {
                    // Capture starts by itself on Load and repeats until stopped, so the manual
                    // capture and redo buttons are hidden.
                    form.CaptureButton.Visible = false;
                    form.RedoButton.Visible = false;

                    form.OkButton.Click += delegate(object sender, EventArgs e)
                    {
                        StopCapture();
                    };
                    // StopCapture waits for the worker to finish before the cancellation is
                    // stored, so this exception replaces any device error the worker recorded.
                    form.CloseButton.Click += delegate(object sender, EventArgs e)
                    {
                        StopCapture();

                        _exception = new CaptureCancelledException("The fingerprint capture operation was cancelled by the operator.");
                    };
                    // When the worker itself closes the form after an error, _capturing is already
                    // false, so this StopCapture returns at once.
                    form.FormClosed += delegate(object sender, FormClosedEventArgs e)
                    {
                        StopCapture();
                    };
                    form.Load += delegate(object sender, EventArgs e)
                    {
                        StartCapture();
                    };

                    form.ShowDialog();
                }
            }

            // An error caught on the worker thread surfaces here, on the caller's thread, after
            // the dialog has closed.
            if (_exception != null)
            {
                throw _exception;
            }

            return _templateData;
        }
        /// <summary>
        /// Closes whichever manager the last capture created, if any.
        /// </summary>
        public void Stop()
        {
            if (fpm != null)
            {
                fpm.CloseDevice();
            }
        }
        public void Dispose()
        {
        }

        /// <summary>
        /// Returns early when a worker loop is already running. Note that _capturing is only set
        /// once the new thread starts running.
        /// </summary>
        private void StartCapture()
        {
            if (_capturing)
            {
                return;
            }

            // OK stays disabled until the first good image is shown.
            form.OkButton.Enabled = false;

            new Thread(delegate()
            {
                _capturing = true;
                _done = false;
                _exception = null;
                fpm = null;

                try
                {
                    fpm = new SGFingerPrintManager();
                    // Each SDK call returns an int error code. Any value other than ERROR_NONE is
                    // thrown with its enum name, which the catch block below logs and stores.
                    int err = fpm.Init(SGFPMDeviceName.DEV_FDU04);
                    if (err != (int)SGFPMError.ERROR_NONE)
                    {
                        throw new Exception("Could not initialize finger print manager: " + (SGFPMError)err);
                    }
                    err = fpm.OpenDevice((int)SGFPMPortAddr.USB_AUTO_DETECT);
                    if (err != (int)SGFPMError.ERROR_NONE)
                    {
                        throw new Exception("Could not open device: " + (SGFPMError)err);
                    }
                    SGFPMDeviceInfoParam info = new SGFPMDeviceInfoParam();
                    err = fpm.GetDeviceInfo(info);
                    if (err != (int)SGFPMError.ERROR_NONE)
                    {
                        throw new Exception("Could not get device info: " + (SGFPMError)err);
                    }
                    while (_capturing)
                    {
                        System.Threading.Thread.Sleep(100);
                        // The buffer holds one byte per pixel, so a 300 x 400 image needs 120,000
                        // bytes. A fresh buffer each pass keeps the array already stored in
                        // _templateData unchanged.
                        byte[] tmplData = new byte[info.ImageWidth * info.ImageHeight];
                        err = fpm.GetImage(tmplData);
                        switch ((SGFPMError)err)
                        {
                            case SGFPMError.ERROR_NONE:
                                _templateData = tmplData;

                                Bitmap bmp = new Bitmap(info.ImageWidth, info.ImageHeight);
                                for (int x = 0; x < bmp.Width; x++)
                                {
                                    for (int y = 0; y < bmp.Height; y++)
                                    {
                                        // Pixels are stored row by row, so with a width of 300,
                                        // pixel (x=2, y=1) is byte 302. The same value is used for
                                        // red, green and blue, which gives a gray pixel.
                                        int c = tmplData[y * info.ImageWidth + x];
                                        bmp.SetPixel(x, y, Color.FromArgb(c, c, c));
                                    }
                                }
                                try
                                {
                                    // No preview is posted after a stop has been requested.
                                    // BeginInvoke runs the update on the UI thread without making
                                    // the worker wait for it.
                                    if (_capturing)
                                    {
                                        form.BeginInvoke(new ThreadStart(delegate()
                                        {
                                            form.Picture.Image = bmp;
                                            form.OkButton.Enabled = true;
                                            form.OkButton.Focus();
                                        }));
                                    }
                                }
                                catch (ObjectDisposedException)
                                {
                                    // window was closed
                                }
                                break;
                            // This code skips the frame and polling continues.
                            case SGFPMError.ERROR_WRONG_IMAGE:
                                break;
                            default:
                                // Any other code ends the loop through the catch block below.
                                throw new Exception("Could not get image: " + (SGFPMError)err);
                        }
                    }
                }
                catch (Exception e)
                {
                    _exception = e;

                    log.ErrorFormat("Error while capturing fingerprint: {0}", _exception.Message);
                }
                finally
                {
                    // _done is set before the Invoke below. A UI thread spinning in StopCapture is
                    // therefore released before the worker blocks waiting for that UI thread.
                    _capturing = false;
                    _done = true;
                    if (fpm != null)
                    {
                        fpm.CloseDevice();
                    }

                    // After an error, closing the form ends ShowDialog, so Acquire can rethrow the
                    // error. The InvalidOperationException is caught for the case where the form
                    // is already gone.
                    if (_exception != null)
                    {
                        try
                        {
                            form.Invoke(new ThreadStart(delegate()
                            {
                                form.Close();
                            }));
                        }
                        catch (InvalidOperationException)
                        {
                            // window was closed
                        }
                    }
                }
            }).Start();
        }
        /// <summary>
        /// Blocks the calling thread, normally the UI thread, in 50 ms steps until the worker
        /// reaches its finally block. The worker's preview posts are asynchronous and its closing
        /// Invoke comes after _done is set, so this wait does not stall the worker.
        /// </summary>
        private void StopCapture()
        {
            if (_capturing)
            {
                _capturing = false;

                while (!_done)
                {
                    System.Threading.Thread.Sleep(50);
                }
            }
        }
        /// <summary>
        /// Makes a single synchronous attempt with no polling and no preview. ERROR_WRONG_IMAGE
        /// leaves _templateData null.
        /// </summary>
        private void DoCapture()
        {
            fpm = null;
            try
            {
                fpm = new SGFingerPrintManager();
                int err = fpm.Init(SGFPMDeviceName.DEV_FDU04);
                if (err != (int)SGFPMError.ERROR_NONE)
                {
                    throw new Exception("Could not initialize finger print manager: " + (SGFPMError)err);
                }
                err = fpm.OpenDevice((int)SGFPMPortAddr.USB_AUTO_DETECT);
                if (err != (int)SGFPMError.ERROR_NONE)
                {
                    throw new Exception("Could not open device: " + (SGFPMError)err);
                }
                SGFPMDeviceInfoParam info = new SGFPMDeviceInfoParam();
                err = fpm.GetDeviceInfo(info);
                if (err != (int)SGFPMError.ERROR_NONE)
                {
                    throw new Exception("Could not get device info: " + (SGFPMError)err);
                }
                byte[] tmplData = new byte[info.ImageWidth * info.ImageHeight];
                err = fpm.GetImage(tmplData);
                switch ((SGFPMError)err)
                {
                    case SGFPMError.ERROR_NONE:
                        _templateData = tmplData;

                        Bitmap bmp = new Bitmap(info.ImageWidth, info.ImageHeight);
                        for (int x = 0; x < bmp.Width; x++)
                        {
                            for (int y = 0; y < bmp.Height; y++)
                            {
                                int c = tmplData[y * info.ImageWidth + x];
                                bmp.SetPixel(x, y, Color.FromArgb(c, c, c));
                            }
                        }
                        break;
                    case SGFPMError.ERROR_WRONG_IMAGE:
                        break;
                    default:
                        throw new Exception("Could not get image: " + (SGFPMError)err);
                }
            }
            catch (Exception e)
            {
                // The error is kept for Acquire to rethrow rather than thrown from here.
                _exception = e;

                log.ErrorFormat("Error while capturing fingerprint: {0}", _exception.Message);
            }
            finally
            {
                // Closes the device after both success and failure, including when Init or
                // OpenDevice failed.
                if (fpm != null)
                {
                    fpm.CloseDevice();
                }
            }
        }
    }
}
