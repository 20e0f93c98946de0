using System;
using System.Drawing;
using System.Windows.Forms;
using Evsator.Application.Framework;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;
using log4net;
using System.Drawing.Imaging;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    /// <summary>
    /// Encapsulates a device for scanning fingers and fingerprint images.
    /// </summary>
    public class UPEKCaptureDevice : IFingerprintScannerDevice, IDisposable
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(UPEKCaptureDevice));

        /// <summary>
        /// Gets the name of the fingerprint scanner device.
        /// </summary>
        /// <value>The name of the fingerprint scanner device.</value>
        public string Name { get { return "UPEK Capture Plugin"; } }

        private bool _capturing;
        private Image _capturedImage;
        private bool _done;
        private Exception _exception;
        private FingerprintCaptureForm form;

        /// <summary>
        /// Obtains the specified finger prints from the inserted fingerprint device and returns it
        /// in BMP format.
        /// </summary>
        /// <param name="fingerTypes">The finger types. If multiple <see cref="FingerTypes" /> are passed into the 
        /// method call, the device assumes that all the specified fingers will be  captured in one call.</param>
        /// <param name="showUI">if set to <c>true</c> [show UI].</param>
        /// <returns>Captured image as a BMP byte array.</returns>
        /// <exception cref="CaptureCancelledException">If the operator cancels the operation.</exception>
        public byte[] Acquire(FingerTypes[] fingerTypes, bool showUI)
        {
            // Reset per call because the instance is reused; a stale image or exception from an
            // earlier Acquire would otherwise be returned or rethrown.
            _capturing = false;
            _done = false;
            _capturedImage = null;
            _exception = null;

            // Silent mode runs synchronously on the caller's thread and grabs exactly one frame;
            // the dialog mode instead keeps grabbing on a worker thread until stopped.
            if (!showUI)
            {
                DoCapture();
            }
            else
            {
                // Set up the finger capture form
                using (form = new FingerprintCaptureForm(fingerTypes))
                {
                    // If the operator cancels, the caller is told so through a CaptureCancelledException.
                    form.CaptureButton.Click += ((f, g) =>
                    {
                        // Clearing the flag makes the worker loop exit after its current grab,
                        // which freezes the last frame as the captured image.
                        _capturing = false;
                        form.RedoButton.Enabled = true;
                        form.OkButton.Enabled = true;
                        form.CaptureButton.Enabled = false;
                    });

                    // Redo waits for the worker that Capture stopped to end, then starts a fresh
                    // one.
                    form.RedoButton.Click += ((f, g) =>
                    {
                        StopCapture();
                        form.OkButton.Enabled = false;
                        form.CaptureButton.Enabled = true;
                        form.CloseButton.Enabled = true;
                        form.RedoButton.Enabled = false;
                        StartCapture();
                    });

                    form.CloseButton.Click += ((f, g) =>
                    {
                        // Waits for the worker to finish its finally block so the device is closed
                        // before the dialog goes away. The UI thread blocks until then.
                        StopCapture();
                        // We want to indicate to the parent that the operator has cancelled the operation.
                        _exception = new CaptureCancelledException("The fingerprint capture operation was cancelled by the operator.");
                    });

                    // Closing the window another way stops the worker as Close does, with no cancellation.
                    form.FormClosed += ((f, g) => StopCapture());

                    // Handle form's load event.
                    form.Load += ((f, g) =>
                    {
                        // Capturing starts as soon as the dialog opens, so the operator can swipe
                        // without pressing anything first.
                        form.CaptureButton.Enabled = true;
                        form.CloseButton.Enabled = true;
                        form.RedoButton.Enabled = false;
                        form.OkButton.Enabled = false;
                        StartCapture();
                    });

                    // Show the form and wait for data to be collected
                    form.ShowDialog();
                }
            }

            // Did an exception get thrown?
            if (_exception != null)
                throw _exception;

            // Return the captured image
            byte[] img = null;
            // Null when nothing was grabbed, for example when OK is pressed before any frame; the
            // method then returns null rather than throwing.
            if (_capturedImage != null)
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    // Must be Gif, Png, or Bmp
                    _capturedImage.Save(ms, ImageFormat.Bmp);
                    img = ms.ToArray();
                }
            }

            return img;
        }

        /// <summary>
        /// Stops the capture of fingerprint images from the fingerprint device.
        /// </summary>
        public void Stop()
        {
            // Failures while closing are only logged at debug level, so Stop never throws.
            try
            {
                // Close the device
                UPEKAPI.STClose();
                UPEKAPI.STTerminate();
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }
        }

        #region Threaded Methods

        /// <summary>
        /// Ends the worker's loop after its current grab and blocks until its finally block has
        /// closed the device.
        /// </summary>
        private void StopCapture()
        {
            _capturing = false;
            while (!_done)
            {
                Thread.Sleep(50);
            }
        }

        /// <summary>
        /// Starts a thread to capture a fingerprint image.  The form handles displaying
        /// the image when it is loaded.
        /// </summary>
        private void StartCapture()
        {
            // Is capturing currently running?
            if (_capturing)
            {
                // Capture the image.
                form.CaptureButton.Enabled = true;
                // A loop is already running, so no second thread is started; two threads would
                // both drive the one sensor.
                form.OkButton.Enabled = true;
                return;
            }

            // Start the capture thread
            Thread t = new Thread(new ThreadStart(CaptureThread));
            t.Start();
        }

        /// <summary>
        /// Display the image in the form's image box
        /// </summary>
        private void SetImage(byte[] image, int width, int height)
        {
            #region Set Image (CSD100)
            // Create a new image from the image device
            Bitmap bitmap = new Bitmap(width, height, PixelFormat.Format8bppIndexed);
            
            // Create grayscale palette
            ColorPalette palette = bitmap.Palette;
            // An 8bpp indexed bitmap needs an explicit palette; a linear gray ramp maps pixel
            // value 128 to RGB(128,128,128).
            for (int i = 0; i < 256; i++)
            {
                palette.Entries[i] = Color.FromArgb(i, i, i);
            }

            // Set the palette
            bitmap.Palette = palette;

            // Copy the bits to bitmap
            BitmapData bitmapData = bitmap.LockBits(new Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.WriteOnly, bitmap.PixelFormat);
            // Copies the buffer as one block, which assumes the locked stride equals the width;
            // 256 is a multiple of 4, so 256x360 gives 92,160 bytes with no row padding.
            Marshal.Copy(image, 0, bitmapData.Scan0, image.Length);

            bitmap.UnlockBits(bitmapData);

            // Redrawing into a default-format bitmap gives an image the form and the BMP encoder
            // can use; at 256x360 the size stays the same.
            Bitmap bmScaled = new Bitmap(256, 360);
            using (Graphics g = Graphics.FromImage(bmScaled))
            {
                g.DrawImage(bitmap, 0, 0, bmScaled.Width, bmScaled.Height);
            }

            // Display the finger image.
            FingerprintCaptureForm target = form;
            if (target != null)
            {
                if (target.InvokeRequired)
                {
                    try
                    {
                        target.BeginInvoke(new ThreadStart(() => { target.Picture.Image = bmScaled; }));
                    }
                    catch (InvalidOperationException)
                    {
                    }
                }
                else
                {
                    target.Picture.Image = bmScaled;
                }
            }

            // Save the bitmap so it can be returned
            _capturedImage = bmScaled;
            #endregion
        }

        /// <summary>
        /// Captures a UPEK fingerprint format.
        /// </summary>
        private void CaptureThread()
        {
            // Set on the worker thread; if Capture or Close is handled before the thread reaches
            // this line, the clear is overwritten and the loop keeps running.
            _capturing = true;

            _done = false;
            _exception = null;

            try
            {
                // Capture fingerprint
                UPEKAPI.SENSORINFO sensor   = new UPEKAPI.SENSORINFO();                      
                UPEKAPI.IMAGEBUFFER image   = new UPEKAPI.IMAGEBUFFER();

                // Start UPEK initialize routine
                int ret = UPEKAPI.STInitialize(0, 0);
                // On any non-zero result the library is terminated once and initialized again; a
                // second failure ends the attempt.
                if (ret != UPEKError.STERR_OK)
                {
                    // Terminate first
                    UPEKAPI.STTerminate();

                    // Initialize again
                    ret = UPEKAPI.STInitialize(0, 0);

                    // Return Code of successful return - failed to initialize
                    if (ret != UPEKError.STERR_OK)
                    {
                        log.Error("Failed to initialize UPEK fingerprint sensor.");
                        log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                        UPEKAPI.STTerminate();

                        // Failed to initialize
                        throw new Exception("Failed to initialize UPEK fingerprint sensor.\n"
                            + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                    }
                }

                UPEKAPI.ALGBUFFER algo      = new UPEKAPI.ALGBUFFER();
                // ALGBUFFER marshals exactly 16 chars, so the identifier string must stay 16
                // characters long.
                algo.AlgID          = UPEKAPI.ALGOID.ToCharArray();
                char[] authData     = new char[16];

                ret = UPEKAPI.STAuthentify(algo, authData);

                // Return Code of successful return - authentified
                if (ret == UPEKError.STERR_OK)
                {
                    ret = UPEKAPI.STOpen(sensor);
                    if (ret == UPEKError.STERR_OK)
                    {
                        // Grabs frames back to back, replacing the displayed image each time,
                        // until the flag is cleared by a button or an error.
                        while (_capturing)
                        {
                            // 256 * 360 = 92,160 bytes, matching the marshalled IMAGEBUFFER size.
                            ret = UPEKAPI.STGrabNFD(image, UPEKAPI.XMAX * UPEKAPI.YMAX);

                            if (ret == UPEKError.STERR_OK)
                            {
                                SetImage(image.ImageBuffer, UPEKAPI.XMAX, UPEKAPI.YMAX);
                            }
                            else
                            {
                                log.Error("Failed to capture fingerprint.");
                                log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                                UPEKAPI.STClose();
                                UPEKAPI.STTerminate();

                                throw new Exception("Failed to capture fingerprint.\n"
                                    + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                            }
                        }
                    }
                    else
                    {
                        log.Error("Failed to open UPEK fingerprint capture device.");
                        log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                        UPEKAPI.STClose();
                        UPEKAPI.STTerminate();

                        throw new Exception("Failed to open UPEK fingerprint capture device.\n"
                            + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                    }
                }
                else
                {
                    log.Error("Failed to STAuthentify UPEK fingerprint sensor.");
                    log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                    UPEKAPI.STTerminate();

                    throw new Exception("Failed to STAuthentify UPEK fingerprint sensor.\n"
                        + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                }
            }
            catch (Exception ex)
            {
                // Recorded rather than thrown because nothing catches exceptions on this thread;
                // Acquire rethrows it after the dialog closes.
                _exception = ex;
                log.ErrorFormat("Error while capturing fingerprint: {0}", _exception.Message);
            }
            finally
            {
                _capturing = false;
                // Close the device
                UPEKAPI.STClose();
                UPEKAPI.STTerminate();

                // Marks completion after the device is closed, so a Close or Redo click waiting on
                // this flag proceeds only once STClose has run.
                _done = true;

                // On failure the dialog is closed from its own thread so that ShowDialog returns
                // and Acquire can rethrow the error.
                if (_exception != null)
                {
                    try
                    {
                        // Close the form
                        form.Invoke(new ThreadStart(() =>
                        {
                            form.Close();
                        }));
                    }
                    catch (InvalidOperationException)
                    {
                    }
                }
            }
        }

        public void DoCapture()
        {
            // Reports failure only through the recorded exception, which Acquire rethrows; a
            // direct caller must inspect it itself.
            _exception = null;

            try
            {
                // Capture fingerprint
                UPEKAPI.SENSORINFO sensor = new UPEKAPI.SENSORINFO();
                UPEKAPI.IMAGEBUFFER image = new UPEKAPI.IMAGEBUFFER();

                // Start UPEK initialize routine
                int ret = UPEKAPI.STInitialize(0, 0);
                if (ret != UPEKError.STERR_OK)
                {
                    // Terminate first
                    UPEKAPI.STTerminate();

                    // Initialize again
                    ret = UPEKAPI.STInitialize(0, 0);

                    // Return Code of successful return - failed to initialize
                    if (ret != UPEKError.STERR_OK)
                    {
                        log.Error("Failed to initialize UPEK fingerprint sensor.");
                        log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                        UPEKAPI.STTerminate();

                        // Failed to initialize
                        throw new Exception("Failed to initialize UPEK fingerprint sensor.\n"
                            + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                    }
                }

                UPEKAPI.ALGBUFFER algo = new UPEKAPI.ALGBUFFER();
                algo.AlgID = UPEKAPI.ALGOID.ToCharArray();
                char[] authData = new char[16];

                ret = UPEKAPI.STAuthentify(algo, authData);

                // Return Code of successful return - authenticated
                if (ret == UPEKError.STERR_OK)
                {
                    ret = UPEKAPI.STOpen(sensor);
                    if (ret == UPEKError.STERR_OK)
                    {
                        ret = UPEKAPI.STGrabNFD(image, UPEKAPI.XMAX * UPEKAPI.YMAX);

                        if (ret == UPEKError.STERR_OK)
                        {
                            SetImage(image.ImageBuffer, UPEKAPI.XMAX, UPEKAPI.YMAX);
                        }
                        else
                        {
                            log.Error("Failed to capture fingerprint.");
                            log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                            UPEKAPI.STClose();
                            UPEKAPI.STTerminate();

                            throw new Exception("Failed to capture fingerprint.\n"
                                + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                        }
                    }
                    else
                    {
                        log.Error("Failed to open UPEK fingerprint capture device.");
                        log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                        UPEKAPI.STClose();
                        UPEKAPI.STTerminate();

                        throw new Exception("Failed to open UPEK fingerprint capture device.\n"
                            + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                    }
                }
                else
                {
                    log.Error("Failed to STAuthentify UPEK fingerprint sensor.");
                    log.Error("Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));

                    UPEKAPI.STTerminate();

                    throw new Exception("Failed to STAuthentify UPEK fingerprint sensor.\n"
                        + "Return code: " + ret + " " + UPEKError.GetErrorMessage(ret));
                }
            }
            catch (Exception ex)
            {
                _exception = ex;
                log.ErrorFormat("Error while capturing fingerprint: {0}", _exception.Message);
            }
            finally
            {
                // Close the device
                UPEKAPI.STClose();
                // Runs after the error paths too, so close and terminate are called a second time
                // after a failure.
                UPEKAPI.STTerminate();
            }
        }
        #endregion

        #region IDisposable Members

        /// <summary>
        /// Disposes this instance. Implements the interface method of the IFingerprintScannerDevice.
        /// </summary>
        public void Dispose()
        {
        }

        #endregion
    }
}
