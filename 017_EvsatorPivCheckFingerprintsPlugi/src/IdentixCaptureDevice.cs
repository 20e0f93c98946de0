/*
 * Captures a fingerprint image through Itf32 in one of two ways: a single unattended frame grab,
 * or a modal dialog that previews frames live from a background thread. Acquire first resets the
 * shared fields. It then either shows the form or calls DoFrameCapture directly. The form's button
 * handlers start and stop the worker by setting or clearing liveCaptureThread, and the worker loop
 * polls that field on each pass. Errors from the worker or the handlers are stored in the
 * exception field, and Acquire throws them once the dialog closes or the grab returns. The result
 * is BMP bytes of the image last shown in the dialog, or of the grabbed frame.
 */
using log4net;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.PivCheck.Fingerprints.Plugins.Identix;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    public class IdentixCaptureDevice : IFingerprintScannerDevice, IDisposable
    {
        private static readonly ILog log = LogManager.GetLogger( typeof( IdentixCaptureDevice ) );

        /// <summary>
        /// Set by the Capture and Redo handlers. SetupButtonStates reads it to enable OK and Redo.
        /// </summary>
        private bool isFingerprintCaptured;
        /// <summary>
        /// True only when the equipment reports FbiPivCompliance. It gates the live loop and the
        /// OK, Capture and Redo buttons.
        /// </summary>
        private bool isForensicMode;
        private byte[] _templateData = null;
        /// <summary>
        /// Non-null means a live preview should run. Clearing it is the only stop signal the worker
        /// sees, and the worker checks it on each pass.
        /// </summary>
        private Thread liveCaptureThread;
        /// <summary>
        /// Written by both the UI thread and the worker, so the last write wins. Acquire throws it
        /// after capture ends.
        /// </summary>
        private Exception exception;
        private FingerprintCaptureForm form;

        public string Name { get { return "Identix Capture Device"; } }

        public byte[] Acquire( FingerTypes[] fingerTypes, bool showUI )
        {
            // Serializes Acquire calls on one instance, so a second call cannot reset the shared
            // fields mid-capture. Stop does not take this lock.
            lock ( this )
            {
                // Clears the previous call's form, image, worker and error so none of them leak
                // into this result.
                form = null;
                _templateData = null;
                liveCaptureThread = null;
                exception = null;
                Image shownImage = null;

                if ( showUI )
                {
                    using ( form = new FingerprintCaptureForm( fingerTypes ) )
                    {
                        form.CaptureButton.Click += ( l, m ) =>
                        {
                            // Clearing the field makes the worker leave its loop after its current
                            // pass, which freezes the last image shown. The buttons are then
                            // recomputed for the captured state.
                            StopLiveCaptureThread();
                            isFingerprintCaptured = true;
                            SetupButtonStates();
                        };
                        form.RedoButton.Click += ( l, m ) =>
                        {
                            isFingerprintCaptured = false;
                            // Redo clears the captured flag and starts a fresh preview worker.
                            StartLiveCaptureThread();
                            SetupButtonStates();
                        };
                        form.CalibrateButton.Click += ( l, m ) =>
                        {
                            // Acts only when no worker runs. That is the case after a worker stops
                            // because the equipment was not compliant, which is also when
                            // Calibrate is enabled.
                            if ( liveCaptureThread == null )
                            {
                                try
                                {
                                    Itf32.PivCalibrate();
                                    StartLiveCaptureThread();
                                }
                                catch ( Exception e )
                                {
                                    // Any failure from calibration or from starting the worker is
                                    // stored as a CaptureFailedException wrapping it. The form is
                                    // closed so ShowDialog returns and Acquire throws that
                                    // exception.
                                    exception = new CaptureFailedException( "The Identix DFR-500 SDK for Fingerprint Capture could not be found.  Please confirm that the DFR-500 SDK is installed and its location is reflected in the Windows PATH variable.", e );
                                    try
                                    {
                                        form.Invoke( new ThreadStart( () =>
                                        {
                                            form.Close();
                                        } ) );
                                    }
                                    catch ( InvalidOperationException ioe )
                                    {
                                        log.Debug( "Ignoring exception: " + e.Message, ioe );
                                    }
                                }
                            }
                        };
                        form.OkButton.Click += ( l, m ) =>
                        {
                            StopLiveCaptureThread();
                        };
                        form.CloseButton.Click += ( l, m ) =>
                        {
                            StopLiveCaptureThread();
                            // Records a cancellation, so Acquire throws instead of returning an
                            // image.
                            exception = new CaptureCancelledException( "The fingerprint capture operation was cancelled by the operator." );
                        };
                        form.FormClosed += ( l, m ) =>
                        {
                            // Stops the worker however the dialog closed, including through the
                            // window's own close box.
                            StopLiveCaptureThread();
                        };
                        form.Load += ( l, m ) =>
                        {
                            // All buttons stay disabled until the worker has read the compliance
                            // value and run SetupButtonStates.
                            form.OkButton.Enabled = false;
                            form.CalibrateButton.Enabled = false;
                            form.CaptureButton.Enabled = false;
                            form.RedoButton.Enabled = false;

                            // Starting the worker on Load means the form's window exists before
                            // the worker calls Invoke on it.
                            StartLiveCaptureThread();
                        };

                        form.CalibrateButton.Visible = true;
                        form.ShowDialog();
                        // Kept before the form is disposed: Mono's PictureBox lets go of its image then.
                        shownImage = form.Picture.Image;
                    }
                }
                else
                {
                    // Without a UI, one frame is grabbed on the calling thread. Its result lands
                    // in _templateData and any error in exception.
                    DoFrameCapture();
                }

                if ( exception != null )
                {
                    // A stored error wins over any image, so a cancelled or failed capture never
                    // returns bytes.
                    throw exception;
                }

                byte[] imageBytes = null;
                // The dialog's image takes precedence. In UI mode _templateData stays null, so a
                // dialog closed with no image returns null.
                if ( shownImage != null )
                {
                    using ( MemoryStream stream = new MemoryStream() )
                    {
                        shownImage.Save( stream, ImageFormat.Bmp );
                        imageBytes = stream.ToArray();

                    }
                }
                else if ( _templateData != null )
                {
                    imageBytes = _templateData;
                }

                return imageBytes;
            }
        }

        /// <summary>
        /// Acts only while a preview worker exists, so in non-UI mode it does nothing. It stops the
        /// native session immediately, clears the field so the worker exits, and records a
        /// cancellation. It takes no lock, so another thread can call it while Acquire waits in
        /// ShowDialog.
        /// </summary>
        public void Stop()
        {
            if ( liveCaptureThread != null )
            {
                Itf32.StopCapture();

                liveCaptureThread = null;
                exception = new CaptureCancelledException( "The fingerprint capture operation was cancelled by the operator." );
            }
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// Runs one grab: Init, SetMode, build the bitmap, read compliance, capture a frame with
        /// both blank-check flags, save the bitmap as BMP into _templateData, then StopCapture and
        /// Done. Nothing is returned or thrown, because results travel through the fields.
        /// </summary>
        private void DoFrameCapture()
        {
            try
            {
                Itf32.Init();
                Itf32.SetMode( ItOperatingMode.ForensicResolution );

                Size size = Itf32.GetImageDimensions();
                Rectangle rect = new Rectangle( 0, 0, size.Width, size.Height );
                // One byte per pixel, matching the buffer the driver writes through Scan0.
                Bitmap bitmap = new Bitmap( rect.Width, rect.Height, PixelFormat.Format8bppIndexed );
                ColorPalette Pal = bitmap.Palette;

                // Grayscale palette: index i maps to RGB(i,i,i). For example, a byte of 200 shows
                // as RGB(200,200,200).
                for ( int i = 0; i < 256; ++i )
                {
                    Pal.Entries[ i ] = Color.FromArgb( i, i, i );
                }

                // The Palette getter returns a copy, so the edited palette must be assigned back
                // to take effect.
                bitmap.Palette = Pal;

                ItOperatingModeCompliance compliance = Itf32.GetCaptureEquipmentCompliance();
                isForensicMode = ( compliance == ItOperatingModeCompliance.FbiPivCompliance );

                // LockBits exposes Scan0, the first pixel in the buffer the native capture writes
                // into. UnlockBits must come before Save.
                BitmapData data = bitmap.LockBits( rect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed );

                try
                {
                    // Frame errors are recorded for the caller; the bitmap is still saved as BMP
                    // whatever the driver wrote into it.
                    Itf32.CaptureFrame( data.Scan0, ItCaptureFrameOptions.EnableBlankCheck | ItCaptureFrameOptions.SelectBlankCheck );
                }
                catch ( ItfException ife )
                {
                    exception = ife;
                }
                finally
                {
                    bitmap.UnlockBits( data );

                    using ( MemoryStream stream = new MemoryStream() )
                    {
                        bitmap.Save( stream, ImageFormat.Bmp );
                        _templateData = stream.ToArray();
                    }

                    // Ends the session and releases the library even when the capture failed.
                    Itf32.StopCapture();
                    Itf32.Done();
                }
            }
            catch ( Exception e )
            {
                // DllNotFoundException arises when itf32.dll cannot be loaded at the first native
                // call. It is replaced with a CaptureFailedException, and other errors are stored
                // unchanged for Acquire to throw.
                if ( e is DllNotFoundException )
                {
                    exception = new CaptureFailedException( "The Identix DFR-500 SDK for Fingerprint Capture could not be found.  Please confirm that the DFR-500 SDK is installed and its location is reflected in the Windows PATH variable.", e );
                }
                else
                {
                    exception = e;
                }
                return;
            }
        }
        /// <summary>
        /// Worker body for the live preview. It runs the same setup as DoFrameCapture, then polls
        /// frames until liveCaptureThread is cleared or the equipment is not compliant. It ends the
        /// native session in a finally block. Setup errors are stored and the dialog is closed so
        /// Acquire can throw them.
        /// </summary>
        private void DoLiveCapture()
        {
            try
            {
                Itf32.Init();

                Itf32.SetMode( ItOperatingMode.ForensicResolution );

                Size size = Itf32.GetImageDimensions();
                Rectangle rect = new Rectangle( 0, 0, size.Width, size.Height );
                Bitmap bitmap = new Bitmap( rect.Width, rect.Height, PixelFormat.Format8bppIndexed );
                ColorPalette Pal = bitmap.Palette;

                for ( int i = 0; i < 256; i++ )
                {
                    Pal.Entries[ i ] = Color.FromArgb( i, i, i );
                }

                bitmap.Palette = Pal;

                ItOperatingModeCompliance compliance = Itf32.GetCaptureEquipmentCompliance();
                isForensicMode = (compliance == ItOperatingModeCompliance.FbiPivCompliance);

                // Controls may only be touched on the UI thread, so the call is marshaled through
                // Invoke. It runs once isForensicMode is known, which enables Calibrate for
                // non-compliant equipment.
                form.Invoke( new ThreadStart( SetupButtonStates ) );

                Itf32.StartCapture();
                try
                {
                    // With non-compliant equipment the loop never runs, and the worker ends at
                    // once. Calibrate can then start a new worker.
                    while ( liveCaptureThread != null && isForensicMode )
                    {
                        Size newSize = Itf32.GetImageDimensions();
                        // Dimensions are re-read on every pass. When they change, a new bitmap is
                        // built with the same grayscale palette so the buffer fits the frame.
                        if ( !size.Equals( newSize ) )
                        {
                            size = newSize;
                            rect = new Rectangle( 0, 0, size.Width, size.Height );
                            bitmap = new Bitmap( rect.Width, rect.Height, PixelFormat.Format8bppIndexed );
                            bitmap.Palette = Pal;
                        }
                        BitmapData data = bitmap.LockBits( rect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed );
                        bool blankFrame = false;
                        try
                        {
                            // True only for OK status; EmptyFrame gives false. Any other
                            // ItfException is swallowed, so one failed frame skips the display but
                            // does not end the preview.
                            blankFrame = Itf32.CaptureFrame( data.Scan0, ItCaptureFrameOptions.SelectBlankCheck );
                        }
                        catch ( ItfException )
                        {
                        }
                        finally
                        {
                            bitmap.UnlockBits( data );
                        }
                        // The field is checked again so no frame is posted after a stop request
                        // arrives during capture.
                        if ( blankFrame && liveCaptureThread != null )
                        {
                            // The lambda captures this local copy of the reference. Cloning on the
                            // UI thread gives the PictureBox its own bitmap, so the next pass
                            // writing into the original does not change what is shown.
                            Bitmap clonedBitmap = bitmap;
                            form.Invoke( new ThreadStart( () =>
                            {
                                form.Picture.Image = (Bitmap) clonedBitmap.Clone();
                            } ) );

                            form.Invoke( new ThreadStart( SetupButtonStates ) );
                        }
                        // The 50 ms pause caps polling at about 20 passes per second, plus capture
                        // time.
                        Thread.Sleep( 50 );
                    }
                }
                catch ( InvalidOperationException e )
                {
                    // Invoke raises InvalidOperationException once the form's window is gone. It
                    // is logged, and the loop ends.
                    log.Debug( "Ignoring exception: " + e.Message, e );
                }
                finally
                {
                    Itf32.StopCapture();
                    Itf32.Done();
                }
            }
            catch ( Exception e )
            {
                if ( e is DllNotFoundException )
                {
                    exception = new CaptureFailedException( "The Identix DFR-500 SDK for Fingerprint Capture could not be found.  Please confirm that the DFR-500 SDK is installed and its location is reflected in the Windows PATH variable.", e );
                }
                else
                {
                    exception = e;
                }
                try
                {
                    // Closes the dialog so Acquire resumes and throws the stored error. If the
                    // form is already gone, the InvalidOperationException is ignored.
                    form.Invoke( new ThreadStart( () =>
                    {
                        form.Close();
                    } ) );
                }
                catch ( InvalidOperationException ) { }
            }
            finally
            {
                // Cleared however the worker ends, so StartLiveCaptureThread can create a new one.
                liveCaptureThread = null;
            }
        }


        private void StartLiveCaptureThread()
        {
            // Ensures at most one worker is started while the field is set.
            if ( liveCaptureThread == null )
            {
                liveCaptureThread = new Thread( DoLiveCapture );
                liveCaptureThread.Start();
            }
        }

        private void StopLiveCaptureThread()
        {
            // Only signals the worker and does not wait. The worker finishes its current pass,
            // then runs StopCapture and Done.
            liveCaptureThread = null;
        }

        /// <summary>
        /// Recomputes the buttons and must run on the UI thread. For example, in a compliant
        /// preview with nothing captured, only Capture is enabled. After Capture is clicked, the
        /// worker field is null and isFingerprintCaptured is true, so OK and Redo turn on and
        /// Capture turns off.
        /// </summary>
        private void SetupButtonStates()
        {
            Boolean isNowEnabled = form.OkButton.Enabled;
            form.OkButton.Enabled = (isForensicMode && isFingerprintCaptured);

            Boolean wasCalibrationButtonEnabled = form.CalibrateButton.Enabled;
            form.CalibrateButton.Enabled = ( !isForensicMode );

            Boolean wasCaptureButtonEnabled = form.CaptureButton.Enabled;
            form.CaptureButton.Enabled = ( isForensicMode && liveCaptureThread != null );

            Boolean wasRedoButtonEnabled = form.RedoButton.Enabled;
            form.RedoButton.Enabled = ( isForensicMode && isFingerprintCaptured && liveCaptureThread == null );

            if ( isNowEnabled != form.OkButton.Enabled
                || wasCalibrationButtonEnabled != form.CalibrateButton.Enabled
                || wasCaptureButtonEnabled != form.CaptureButton.Enabled
                || wasRedoButtonEnabled != form.RedoButton.Enabled )
            {
                // Focus moves only when some state changed. Capture is assigned last, so it takes
                // focus if OK and Capture are both enabled.
                if ( form.OkButton.Enabled )
                {
                    form.ActiveControl = form.OkButton;
                }
                if ( form.CaptureButton.Enabled )
                {
                    form.ActiveControl = form.CaptureButton;
                }
            }
        }
    }
}
