/*
 * Drives a U.are.U fingerprint reader through the DPUruNet SDK behind the IFingerprintScanner
 * interface. Open must succeed before Capture or IsFingerPresent: it takes the first attached
 * reader, opens it cooperatively and starts streaming. Close or CancelCapture stops a running
 * Capture. Capture polls the reader's status and pulls streamed images until one has usable
 * quality, then copies it out and records it so an identical following image is skipped. Capture
 * and IsFingerPresent share one lock taken without waiting, so overlapping calls throw
 * ScannerLockException instead of blocking.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using DPUruNet;
using TorriBex.Biometric.PACS;

namespace TorriBex.Biometric.DigitalPersona
{
    public class UareUFingerprintScanner : IFingerprintScanner, IDisposable
    {
        /// <summary>
        /// Set by CancelCapture and Close and read on each pass of the capture loop; Capture resets
        /// it on entry, so a cancel made before Capture starts has no effect.
        /// </summary>
        bool cancelCapture;
        Reader scanner;
        bool debugScanner;
        bool disableMainMenuButtons;
        /// <summary>
        /// Copy of the last accepted image, kept across Capture calls for the repeated-image check
        /// and cleared by Open.
        /// </summary>
        byte[] lastCapturedImage = null;
        /// <summary>
        /// Taken with TryEnter by Capture and IsFingerPresent, so those two never run at once.
        /// </summary>
        object captureLock = new Object();
        object connectedLocker = new Object();
        /// <summary>
        /// Serial number recorded by Open; IsConnected compares the reader's current serial against
        /// it.
        /// </summary>
        string latestSerialNumber = string.Empty;

        public UareUFingerprintScanner()
        {
            // Compared against whole elapsed seconds in Capture; zero or less turns the timeout
            // off.
            CaptureTimeout = 30;
            IsOpen = false;
            ScannerInfo = null;
            LiveFingerDetectionEnabled = false;

            ScannerState = ScannerStateEnum.Stopped;

            // The two marker files are only checked here, once per instance: DebugScanner.txt
            // turns on raw-image dumps after each capture, and DisableMainMenuButtons.txt turns
            // off the repeated-image check.
            if (File.Exists(@"\Storage Card\DebugScanner.txt"))
            {
                debugScanner = true;
            }
            if (File.Exists(@"\Storage Card\DisableMainMenuButtons.txt"))
            {
                disableMainMenuButtons = true;
            }
        }

        /// <summary>
        /// Stays null until Capture reads its first image view, then holds that image's size and
        /// resolution.
        /// </summary>
        public FingerprintScannerInfo ScannerInfo { get; private set; }
        public ScannerStateEnum ScannerState { get; private set; }
        public bool IsOpen { get; private set; }        
        public int CaptureTimeout { get; set; }
        public bool SimulateUserTest { get; set; }
        /// <summary>
        /// When set, Capture hands back this array as is without touching the reader, after the
        /// open check and OnPreCapture.
        /// </summary>
        public byte[] RawCaptureImageForTest { get; set; }
        public bool LiveFingerDetectionEnabled { get; set; }
        public Action OnPreCapture { get; set; }
        public Action OnPostCapture { get; set; }

        #region IFingerprintScanner Members

        public void Open()
        {
            try
            {
                // Calling Open on a scanner that is already open does nothing.
                if (!IsOpen)
                {
                    ScannerState = ScannerStateEnum.Opening;
                    ScannerInfo = null;
                    // Takes the first reader the SDK reports; with none attached, a
                    // ScannerException is raised.
                    scanner = (from z in ReaderCollection.GetReaders() select z).FirstOrDefault();

                    if (scanner == null)
                    {
                        throw new ScannerException(Properties.Resource.FingerprintScannerOpenException);
                    }

                    // Cooperative priority shares the device with other applications; on failure
                    // the field is cleared so Close and Dispose skip it.
                    var ret = scanner.Open(Constants.CapturePriority.DP_PRIORITY_COOPERATIVE);

                    if (ret != Constants.ResultCode.DP_SUCCESS)
                    {
                        scanner = null;
                        throw new ScannerException(Properties.Resource.FingerprintScannerOpenException);
                    }

                    // Streaming must be running because Capture reads frames with GetStreamImage
                    // rather than a blocking capture call.
                    var startRet = scanner.StartStreaming();
                    if (startRet != Constants.ResultCode.DP_SUCCESS)
                    {
                        IsOpen = false;
                        cancelCapture = true;
                        ScannerInfo = null;
                        ScannerState = ScannerStateEnum.Stopped;
                        scanner.Dispose();
                        throw new ScannerException(Properties.Resource.FingerprintScannerOpenException);
                    }

                    IsOpen = true;
                    ScannerState = ScannerStateEnum.Running;
                    latestSerialNumber = scanner.Description.SerialNumber;

                    // Clearing the previous image means the first capture after opening is never
                    // rejected as a repeat.
                    lastCapturedImage = null;
                    
                    return;
                }
            }
            catch (Exception e)
            {
                string error = e.Message;
                // A bare throw rethrows with the original stack trace.
                throw;
            }
        }

        public void Close()
        {
            // State is reset before the device is touched, so a Capture loop on another thread
            // stops on its next pass through the cancel or IsOpen check.
            IsOpen = false;
            cancelCapture = true;
            ScannerInfo = null;
            ScannerState = ScannerStateEnum.Stopped;

            if (scanner != null)
            {
                try
                {
                    scanner.StopStreaming();
                    scanner.Dispose();
                }
                catch
                {
                    //ignore errors on close/dispose operations
                }
            }
            scanner = null;
        }


        public void Capture(out byte[] rawImage, FingerCaptureInfo captureInfo, CaptureStatusCallback statusCallback)
        {
            rawImage = null;

            // TryEnter returns at once; if another Capture or IsFingerPresent holds the lock,
            // ScannerLockException is thrown instead of waiting.
            if (Monitor.TryEnter(captureLock))
            {
                try
                {
                    if (!IsOpen)
                    {
                        throw new ScannerException(Properties.Resource.ScannerNotOpenException);
                    }

                    if (OnPreCapture != null)
                    {
                        OnPreCapture();
                    }

                    // This return still passes through the finally blocks, so OnPostCapture runs
                    // and the lock is released.
                    if (RawCaptureImageForTest != null)
                    {
                        rawImage = RawCaptureImageForTest;
                        return;
                    }

                    bool good = false;
                    var start = DateTime.UtcNow;
                    cancelCapture = false;

                    Constants.ResultCode ret;
                    while (!good)
                    {
                        if (cancelCapture)
                        {
                            throw new CaptureCancelledException(Properties.Resource.FingerprintCaptureCancelledException);
                        }
                        // Example: with CaptureTimeout 30 the elapsed seconds are truncated, so
                        // the TimeoutException comes once 31 full seconds have passed.
                        if (CaptureTimeout > 0)
                        {
                            int seconds = (int)(DateTime.UtcNow - start).TotalSeconds;
                            if (seconds > CaptureTimeout)
                            {
                                throw new TimeoutException(Properties.Resource.FingerprintCaptureTimeoutException);
                            }
                        }
                        if (!IsOpen)
                        {
                            throw new ScannerException(Properties.Resource.ScannerNotOpenException);
                        }

                        // Any failing status call aborts the capture with a plain Exception.
                        ret = scanner.GetStatus();
                        if (ret != Constants.ResultCode.DP_SUCCESS)
                        {
                            throw new Exception();
                        }

                        // With no finger yet, the loop polls again every 50 ms until a finger
                        // arrives, or a cancel, close or timeout ends it.
                        if (scanner.Status.FingerDetected == Constants.Capture.FingerState.FALSE)
                        {
                            Thread.Sleep(50);
                            continue;
                        }

                        // A reader that needs calibration is calibrated and the frame is read
                        // anyway; any state other than READY or NONE gets a reset and a fresh
                        // poll.
                        if (scanner.Status.Status != Constants.ReaderStatuses.DP_STATUS_READY)
                        {
                            if (scanner.Status.Status == Constants.ReaderStatuses.DP_STATUS_NEED_CALIBRATION)
                            {
                                scanner.Calibrate();
                            }
                            else if (scanner.Status.Status != Constants.ReaderStatuses.DP_STATUS_NONE)
                            {
                                scanner.Reset();
                                Thread.Sleep(50);
                                continue;
                            }
                        }

                        // Requests an ANSI image, using PIV processing when the reader supports
                        // it, at the first resolution the reader lists.
                        CaptureResult captureResult = scanner.GetStreamImage(Constants.Formats.Fid.ANSI,
                                                                             (scanner.Capabilities.PIVCompliant)
                                                                                 ? Constants.CaptureProcessing.DP_IMG_PROC_PIV
                                                                                 : Constants.CaptureProcessing.DP_IMG_PROC_DEFAULT,
                                                                             scanner.Capabilities.Resolutions[0]);


                        int width, height;
                        Bitmap bmp;
                        Rectangle rect;
                        BitmapData bmpData;
                        byte[] bmpBytes;

                        //Performing image bytes to bitmap conversions on Windows CE devices
                        //causes unacceptable performance
                        if (Environment.OSVersion.Platform != PlatformID.WinCE)
                        {

                            // rawImage is null on the first pass and ScannerInfo is null until an
                            // image has been read. The preview therefore only appears on a later
                            // pass, after a repeated image was skipped, and it shows that earlier
                            // image.
                            if (statusCallback != null && rawImage != null && ScannerInfo != null)
                            {
                                //Create a bitmap using the raw image, then send it to the statusCallback
                                //So that the UI can show the fingerprint being captured
                                width = ScannerInfo.RawImageWidth;
                                height = ScannerInfo.RawImageHeight;
                                bmp = new Bitmap(width, height);
                                rect = new Rectangle(0, 0, width, height);
                                bmpData = bmp.LockBits(rect, ImageLockMode.ReadWrite,
                                                       PixelFormat.Format24bppRgb);
                                // GDI+ rows are padded to a multiple of four bytes, so the buffer
                                // is sized by Stride rather than width times three.
                                bmpBytes = new byte[(bmpData.Stride * height)];

                                // Each 8-bit gray pixel is written to the blue, green and red
                                // bytes. Example: width 3 gives Stride 12, and raw index 5 (x 2, y
                                // 1) fills bytes 18 to 20.
                                for (int y = 0; y < height; y++)
                                {
                                    for (int x = 0; x < width; x++)
                                    {
                                        bmpBytes[(y*bmpData.Stride) + (x*3)] = rawImage[(y*width) + x];
                                        bmpBytes[(y*bmpData.Stride) + (x*3) + 1] = rawImage[(y*width) + x];
                                        bmpBytes[(y*bmpData.Stride) + (x*3) + 2] = rawImage[(y*width) + x];
                                    }
                                }
                                
                                
                                Marshal.Copy(bmpBytes, 0, bmpData.Scan0, bmpBytes.Length);
                                bmp.UnlockBits(bmpData);

                                // Usable quality is reported as good; a timed-out, no-finger or
                                // fake-finger frame asks the user to place the finger.
                                if (captureResult.Quality != Constants.CaptureQuality.DP_QUALITY_TIMED_OUT &&
                                    captureResult.Quality != Constants.CaptureQuality.DP_QUALITY_NO_FINGER &&
                                    captureResult.Quality != Constants.CaptureQuality.DP_QUALITY_FAKE_FINGER)
                                {
                                    statusCallback(new CaptureStatusInfo(Properties.Resource.FingerprintCaptureStatusGood,FingerStatus.CSI_ENROLLMENT, bmp));
                                }
                                else
                                {
                                    statusCallback(new CaptureStatusInfo(Properties.Resource.FingerSensorPlace, FingerStatus.CSI_IMAGE_NOFINGER, bmp));
                                }
                            

                            }

                        }


                        // These three qualities discard the frame and poll again after 50 ms, so
                        // only a usable image can leave the loop.
                        if (captureResult.Quality == Constants.CaptureQuality.DP_QUALITY_TIMED_OUT)
                        {
                            Thread.Sleep(50);
                            continue;
                        }
                        if (captureResult.Quality == Constants.CaptureQuality.DP_QUALITY_FAKE_FINGER)
                        {
                            Thread.Sleep(50);
                            continue;
                        }
                        if (captureResult.Quality == Constants.CaptureQuality.DP_QUALITY_NO_FINGER)
                        {
                            Thread.Sleep(50);
                            continue;
                        }

                        // Only the first view is used. Its size and the capture resolution replace
                        // ScannerInfo, and its pixels are copied into a new array for the caller.
                        var fiv = captureResult.Data.Views.FirstOrDefault();

                        if (fiv != null)
                        {
                            ScannerInfo = new FingerprintScannerInfo()
                                              {
                                                  RawImageWidth = fiv.Width, 
                                                  RawImageHeight = fiv.Height,
                                                  RawImageResolution = captureResult.Data.Resolution,
                                                  ScannerType = FingerprintScannerType.DigitalPersona_UareU
                                              };
                            
                            rawImage = new byte[fiv.RawImage.Length];
                            Array.Copy(fiv.RawImage, rawImage, rawImage.Length);
                        }
                        
                        // check2Images returning 1 means the new image equals the last accepted
                        // one. The frame then becomes the new reference and the loop keeps
                        // scanning until a different image arrives.
                        if (!disableMainMenuButtons)
                        {
                            //Check image difference, if match continue to scan
                            if (lastCapturedImage != null
                                && PACSBiometricNative.check2Images(lastCapturedImage, rawImage, ScannerInfo.RawImageWidth, ScannerInfo.RawImageHeight) == 1)
                            {
                                Array.Copy(rawImage, lastCapturedImage, rawImage.Length);
                                continue;
                            }
                        }

                        // A separate copy is kept, so later changes the caller makes to rawImage
                        // don't alter the reference image.
                        lastCapturedImage = new byte[fiv.RawImage.Length];
                        Array.Copy(fiv.RawImage, lastCapturedImage, lastCapturedImage.Length);
                        good = true;


                        // Dumps the accepted image as a .raw file named by local time to the
                        // second; write errors are swallowed, so the dump never fails a capture.
                        if (debugScanner)
                        {
                            try
                            {
                                string fileName = @"\Storage Card\" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".raw";
                                using (var writer = new BinaryWriter(File.OpenWrite(fileName)))
                                {
                                    writer.Write(rawImage);
                                    writer.Flush();
                                    writer.Close();
                                }
                            }
                            catch {}
                        }
                    }
                }
                finally
                {
                    // OnPostCapture runs whether the capture succeeded or threw, and the nested
                    // finally releases the lock even if OnPostCapture itself throws.
                    try
                    {
                        if (OnPostCapture != null)
                        {
                            OnPostCapture();
                        }
                    }
                    finally
                    {
                        Monitor.Exit(captureLock);
                    }
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }
        /// <summary>
        /// Only sets the flag; a running loop notices it after its current poll or image read.
        /// </summary>
        public void CancelCapture()
        {
            cancelCapture = true;
        }
        /// <summary>
        /// Returns false when the status call fails; throws ScannerLockException if called while a
        /// Capture holds the lock.
        /// </summary>
        public bool IsFingerPresent()
        {
            bool fingerPresent = false;

            if (Monitor.TryEnter(captureLock))
            {
                try
                {
                    if (!IsOpen)
                    {
                        throw new ScannerException(Properties.Resource.ScannerNotOpenException);
                    }

                    var ret = scanner.GetStatus();
                    if (ret == Constants.ResultCode.DP_SUCCESS)
                    {
                        fingerPresent = scanner.Status.FingerDetected != Constants.Capture.FingerState.FALSE;
                    }

                    return fingerPresent;
                }
                finally
                {
                    Monitor.Exit(captureLock);
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }
        /// <summary>
        /// Does nothing when closed or when the reader has no calibration; unlike Capture, it takes
        /// no lock.
        /// </summary>
        public void Calibrate()
        {
            if (IsOpen && scanner != null)
            {
                if (scanner.Capabilities.HasCalibration)
                {
                    scanner.Calibrate();
                }
            }
        }
        /// <summary>
        /// Uses its own lock, so it can run during a Capture. True only while the scanner is open
        /// and the reader's serial still equals the one read at Open.
        /// </summary>
        public bool IsConnected()
        {
            if (Monitor.TryEnter(connectedLocker))
            {
                try
                {
                    return IsOpen && scanner != null && scanner.Description.SerialNumber == latestSerialNumber;
                }
                finally
                {
                    Monitor.Exit(connectedLocker);
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }



        #endregion

        #region IDisposable

        /// <summary>
        /// Only disposes the reader; unlike Close, it doesn't stop streaming, reset IsOpen or clear
        /// the field.
        /// </summary>
        public void Dispose()
        {
            if (scanner != null)
            {
                scanner.Dispose();
            }
        }
        #endregion

    }
}
