/*
 * Drives a Futronic scanner through the native ftrScanAPI calls. Open gets a device handle, sets
 * image inversion and the fake-replica option, then reads the frame size and the serial number.
 * Capture then polls frames until one is accepted, and reports progress through the status
 * callback. Open, Capture and IsFingerPresent take captureLock with TryEnter and throw
 * ScannerLockException instead of waiting. Close waits up to 3 seconds for that lock. Close and
 * CancelCapture set a flag that the capture loop checks on each pass, and two marker files on the
 * storage card, read once at construction, change how frames are accepted and saved.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using TorriBex.Biometric.PACS;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using TorriBex.Biometric.PIV;
using TorriBex.Biometric.Properties;

namespace TorriBex.Biometric.Futronic
{
    public class FutronicFingerprintScanner : IFingerprintScanner, IDisposable, ICaptureEvents
    {
        /// <summary>
        /// Zero means no device is open; Open and Close set it back to zero after
        /// ftrScanCloseDevice.
        /// </summary>
        private IntPtr deviceHandle = IntPtr.Zero;
        /// <summary>
        /// Written without the lock by CancelCapture and Close, and read at the top of each capture
        /// pass. Capture clears it when it starts, so a cancel issued before Capture begins is
        /// lost.
        /// </summary>
        private bool cancelCapture = false;
        /// <summary>
        /// Used only by IsConnected, so a connection check can run while a capture holds
        /// captureLock.
        /// </summary>
        private Object connectedLocker = new Object();
        /// <summary>
        /// Eight bytes read at Open; IsConnected compares a fresh read against them.
        /// </summary>
        private byte []serialNumber = null;
        private bool debugScanner = false;
        /// <summary>
        /// The previous frame, allocated at width times height in Open. Capture compares each new
        /// frame with it. Simulation mode sets it to null, which turns comparison off until the
        /// next Open allocates it again.
        /// </summary>
        private byte[] lastCapturedImage = null;
        /// <summary>
        /// When true, consecutive frames are never compared, so the first frame the device returns
        /// is accepted.
        /// </summary>
        private bool disableMainMenuButtons = false;
        /// <summary>
        /// Guards the device handle and ScannerInfo for Open, Capture, IsFingerPresent and Close.
        /// </summary>
        private Object captureLock = new Object();

        /// <summary>
        /// The marker files are checked only here, so creating or deleting them later has no effect
        /// on an existing instance.
        /// </summary>
        public FutronicFingerprintScanner()
        {   // Optional debug command to write images locally 
            CaptureTimeout = 30;    // Set Default Timeout
            IsOpen = false;
            ScannerInfo = null;
            LiveFingerDetectionEnabled = false;
            if (File.Exists("\\Storage Card\\DebugScanner.txt"))
            {
                debugScanner = true;
            }
            if (File.Exists("\\Storage Card\\DisableMainMenuButtons.txt"))
            {
                disableMainMenuButtons = true;
            }
        }

        public FingerprintScannerInfo ScannerInfo
        {
            get;
            private set;
        }

        public bool IsOpen
        {
            get;
            private set;
        }


        public ScannerStateEnum ScannerState
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets and Sets the time, in seconds, entering capture mode until the capture is cancelled
        /// automatically.
        /// </summary>
        public int CaptureTimeout
        {
            // Capture compares this value with the elapsed seconds at the start of every pass.
            // Zero or a negative value turns the timeout off. With 30, the first pass that starts
            // more than 30 seconds after Capture began throws TimeoutException.
            get;
            set;
        }

        /// <summary>
        /// When true, every frame read counts as acquired and lastCapturedImage is set to null. The
        /// first pass is then accepted with whatever the buffer holds.
        /// </summary>
        public bool SimulateUserTest
        {
            get;
            set;
        }

        /// <summary>
        /// When set, Capture returns this same array without touching the device. OnPreCapture has
        /// already run by then, and OnPostCapture still runs.
        /// </summary>
        public byte[] RawCaptureImageForTest
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the result of one ftrScanGetFrame into a throwaway buffer. It needs Open first,
        /// and it throws ScannerLockException, without waiting, while a capture holds the lock.
        /// </summary>
        public bool IsFingerPresent()
        {
            if (Monitor.TryEnter(this.captureLock))
            {
                try
                {
                    if (IsOpen == false)
                    {
                        throw new ScannerException(Resource.ScannerNotOpenException);
                    }

                    byte[] buffer = new byte[ScannerInfo.RawImageWidth * ScannerInfo.RawImageHeight];
                    bool frameAcquired;
                    frameAcquired = FutronicNative.ftrScanGetFrame(deviceHandle, buffer, IntPtr.Zero);
                    return frameAcquired;
                }
                finally
                {
                    Monitor.Exit(this.captureLock);
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }

        /// <summary>
        /// Enables/Disables live finger detection
        /// </summary>
        public bool LiveFingerDetectionEnabled
        {
            // Read only in Open, so a change takes effect on the next Open.
            get;
            set;
        }

        /// <summary>
        /// Invoked inside the lock, after the open check and before the test-image shortcut.
        /// </summary>
        public Action OnPreCapture
        {
            get;
            set;
        }
        /// <summary>
        /// Runs in Capture's finally whenever the lock was taken, including after exceptions. The
        /// lock is still released if this handler throws.
        /// </summary>
        public Action OnPostCapture
        {
            get;
            set;
        }    

        #region IFingerprintScanner Members

        /// <summary>
        /// A second Open closes the existing handle first. If any step throws, ScannerState stays
        /// Opening and ScannerInfo stays null.
        /// </summary>
        public void Open()
        {
            if (Monitor.TryEnter(this.captureLock))
            {
                try
                {
                    ScannerState = TorriBex.Biometric.ScannerStateEnum.Opening;
                    ScannerInfo = null;

                    if (deviceHandle != IntPtr.Zero)
                    {
                        FutronicNative.ftrScanCloseDevice(deviceHandle);
                        deviceHandle = IntPtr.Zero;
                    }

                    deviceHandle = FutronicNative.ftrScanOpenDevice();

                    if (deviceHandle == IntPtr.Zero)
                    {
                        throw new ScannerException(Resource.FingerprintScannerOpenException);
                    }

                    // The second argument picks which option bits change and the third gives their
                    // values; passing the inversion bit as both turns inversion on.
                    FutronicNative.ftrScanSetOptions(deviceHandle,
                        FutronicNative.ScannerOptions.FTR_OPTIONS_INVERT_IMAGE,
                        FutronicNative.ScannerOptions.FTR_OPTIONS_INVERT_IMAGE);

                    // Check Live Finger Method Option
                    FutronicNative.ScannerOptions detectFakeFingerOption = 0;
                    if (LiveFingerDetectionEnabled)
                    {
                        detectFakeFingerOption |= FutronicNative.ScannerOptions.FTR_OPTIONS_CHECK_FAKE_REPLICA;
                    }
                    // The mask holds only the fake-replica bit and the flags are either 0 or that
                    // bit, so this sets or clears it without touching inversion.
                    FutronicNative.ftrScanSetOptions(deviceHandle,
                        FutronicNative.ScannerOptions.FTR_OPTIONS_CHECK_FAKE_REPLICA,
                        detectFakeFingerOption);

                    FutronicNative.FtrScanImageSize imageSize = new FutronicNative.FtrScanImageSize();
                    bool imageSizeAcquired;
                    imageSizeAcquired = FutronicNative.ftrScanGetImageSize(deviceHandle, ref imageSize);

                    if (imageSizeAcquired == false)
                    {
                        throw new ScannerException(Resource.FingerprintScannerOpenException);
                    }

                    // The resolution is fixed at 500 here and is not read from the device.
                    ScannerInfo = new FingerprintScannerInfo()
                    {
                        RawImageWidth = imageSize.nWidth,
                        RawImageHeight = imageSize.nHeight,
                        RawImageResolution = 500,
                        ScannerType = FingerprintScannerType.Futronic_FS,
                    };

                    // Serial number can be used to tie biometric data to a particular device.
                    serialNumber = new byte[8];
                    if (FutronicNative.ftrScanGetSerialNumber(deviceHandle, serialNumber) == false)
                    {
                        throw new ScannerException(Resource.FingerprintScannerOpenException);
                    }

                    // This buffer starts as all zeros, so the first frame after Open is compared
                    // against an empty image. IsOpen becomes true only after every earlier step
                    // has succeeded.
                    lastCapturedImage = new byte[ScannerInfo.RawImageWidth * ScannerInfo.RawImageHeight];
                    ScannerState = TorriBex.Biometric.ScannerStateEnum.Running;
                    IsOpen = true;
                }
                finally
                {
                    Monitor.Exit(this.captureLock);
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }

        /// <summary>
        /// Boolean returns whether scanner is open/connected
        /// </summary>
        /// <returns></returns>
        public bool IsConnected()
        {
            // Returns false when the scanner is not open, when the serial read fails, or when the
            // serial differs from the one read at Open.
            if (Monitor.TryEnter(this.connectedLocker))
            {
                try
                {
                    if (IsOpen == false) return false;

                    byte[] scanSerialNumber = new byte[8];
                    if (FutronicNative.ftrScanGetSerialNumber(deviceHandle, scanSerialNumber) == false)
                    {
                        return false;
                    }
                    // serial number has to exist initially
                    if (this.serialNumber != null && serialNumber.SequenceEqual(scanSerialNumber))
                    {
                        // Good, Serial Number's served are the same
                        return true;
                    }
                    return false;
                }
                finally
                {
                    Monitor.Exit(this.connectedLocker);
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }

        public void Close()
        {
            // These are set before waiting for the lock, so a running capture loop leaves at its
            // next pass and releases captureLock.
            IsOpen = false;
            cancelCapture = true;
            // If the lock is not free within 3 s the handle is left open, ScannerInfo is kept and
            // nothing is thrown; IsOpen is still false, so the object cannot capture.
            if (WaitForLock(this.captureLock, 3000, 500))
            {
                try
                {
                    // Cleared under the lock, so a running capture loop never reads it as null.
                    ScannerInfo = null;
                    if (deviceHandle != IntPtr.Zero)
                    {
                        FutronicNative.ftrScanCloseDevice(deviceHandle);
                        deviceHandle = IntPtr.Zero;
                    }
                }
                finally
                {
                    Monitor.Exit(this.captureLock);
                }
            }
        }

        /// <summary>
        /// Retries TryEnter every sleep milliseconds and pumps the message queue between tries, so
        /// a UI thread that calls this stays responsive. On true the caller holds the lock and must
        /// release it. With 3000 and 500 there are about six retries.
        /// </summary>
        public static bool WaitForLock(Object locker, int timeout, int sleep)
        {
            DateTime start = DateTime.UtcNow;
            while (Monitor.TryEnter(locker) == false)
            {
                if (start.AddMilliseconds(timeout) > DateTime.UtcNow)
                {
                    Thread.Sleep(sleep);
                    Application.DoEvents();
                }
                else
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Loops until a frame is accepted, throwing on cancel, timeout or a closed scanner. The
        /// accepted pixels are returned in rawImage at width times height bytes.
        /// </summary>
        public void Capture(out byte[] rawImage, FingerCaptureInfo captureInfo, CaptureStatusCallback statusCallback)
        {
            if (Monitor.TryEnter(this.captureLock))
            {
                try
                {
                    if (IsOpen == false)
                    {
                        throw new ScannerException(Resource.ScannerNotOpenException);
                    }

                    if (OnPreCapture != null) OnPreCapture();

                    cancelCapture = false;
                    // Each call gets a fresh buffer, except on the test path, which hands back the
                    // test array itself.
                    rawImage = new byte[ScannerInfo.RawImageWidth * ScannerInfo.RawImageHeight];
                    FingerStatus? lastStatus = null;
                    if (this.RawCaptureImageForTest != null)
                    {   // Unit Test : Simulate Capture
                        rawImage = this.RawCaptureImageForTest;
                        return;
                    }
                    bool bGood = false;
                    DateTime start = DateTime.UtcNow;
                    int loopCount = 0;
                    FingerStatus? status = null;
                    while (bGood == false)
                    {   // Capture Loop
                        if (cancelCapture)
                        {
                            throw new CaptureCancelledException(Resource.FingerprintCaptureCancelledException);
                        }
                        if (CaptureTimeout > 0)
                        {
                            if ((DateTime.UtcNow - start).TotalSeconds > CaptureTimeout)
                            {
                                throw new TimeoutException(Resource.FingerprintCaptureTimeoutException);
                            }
                        }
                        if (IsOpen == false)
                        {
                            throw new ScannerException(Resource.ScannerNotOpenException);
                        }

                        // The counter only drives the every-tenth-pass reporting, and it is reset
                        // before it can overflow.
                        ++loopCount;
                        if (loopCount == int.MaxValue) loopCount = 0; // You never know how long this could live

                        bool r = FutronicNative.ftrScanGetFrame(deviceHandle, rawImage, IntPtr.Zero);
                        if (SimulateUserTest)
                        {
                            lastCapturedImage = null;
                            r = true;
                        }

                        if (r == false)
                        {
                            // ftrScanGetFrame is imported with SetLastError, so this reads the
                            // error code from that call.
                            int lastError = Marshal.GetLastWin32Error();

                            // No reason to get raw data unless they want capture feedback
                            if ((captureInfo != null && captureInfo.ReturnCapturedImage) ||
                                (captureInfo == null && System.Environment.OSVersion.Platform != PlatformID.WinCE))
                            {   // Return a rough bitmap of what's on the sensor like it is on other devices
                                // This is expensive though.
                                if (FutronicNative.ftrScanGetImage2(deviceHandle, 3, rawImage))
                                {
                                    // ftrScanGetImage2 with dose 3 fills rawImage even when no
                                    // frame was acquired, and that image is shown as a preview.
                                    if (statusCallback != null)
                                    {
                                        int iWidth = ScannerInfo.RawImageWidth;
                                        int iHeight = ScannerInfo.RawImageHeight;

                                        // Each gray byte is copied into all three channels of a
                                        // 24bpp pixel; a 320 by 480 frame gives 460,800 bytes.
                                        byte[] pBits32 = new byte[iWidth * iHeight * 3];
                                        for (uint ix = 0; ix < iWidth * iHeight; ++ix)
                                        {
                                            pBits32[ix * 3] = rawImage[ix];
                                            pBits32[ix * 3 + 1] = rawImage[ix];
                                            pBits32[ix * 3 + 2] = rawImage[ix];
                                        }

                                        System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(iWidth, iHeight);

                                        Rectangle rect = new Rectangle(0, 0, iWidth, iHeight);
                                        System.Drawing.Imaging.BitmapData bmpData = bmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
                                        Marshal.Copy(pBits32, 0, bmpData.Scan0, pBits32.Length);
                                        bmp.UnlockBits(bmpData);

                                        statusCallback(new CaptureStatusInfo(Resource.FingerSensorPlace, FingerStatus.CSI_IMAGE_NOFINGER, bmp));
                                    }
                                }
                            }
                            else if (statusCallback != null && status == null)
                            {
                                // Keep the UI up to date with the THREAD being busy loop capture. 
                                status = FingerStatus.CSI_IMAGE_NOFINGER;
                                // This branch fires only while status is still null, so the first
                                // failure is reported once. Later failures fall through to the
                                // error-code mapping below.
                                statusCallback(new CaptureStatusInfo(Resource.FingerSensorPlace, status.Value));
                            }
                            else
                            {
                                // if we "no finger" or "Not enough feature", don't raise "still processing" 
                                if (lastError == unchecked((int)FutronicNative.FutronicLibraryReturnCodes.FTR_ERROR_CANCELED_BY_USER))
                                {
                                    // Any error code not matched here leaves status at its
                                    // previous value.
                                    status = FingerStatus.CSI_IMAGE_NOFINGER;
                                }
                                else if (lastError == unchecked((int)FutronicNative.FutronicLibraryReturnCodes.FTR_ERROR_EMPTY_FRAME))
                                {
                                    status = FingerStatus.CSI_IMAGE_NOOBJECT; 
                                }
                                else if (lastError == unchecked((int)FutronicNative.FutronicLibraryReturnCodes.FTR_ERROR_MOVABLE_FINGER))
                                {
                                    status = FingerStatus.CSI_ERROR;
                                }

                                if (statusCallback != null && status != null)
                                {
                                    // A report goes out on the first status, on any change, or on
                                    // every tenth pass. For example, at loopCount 20 with an
                                    // unchanged status the same message is sent again.
                                    if (!lastStatus.HasValue || status.Value != lastStatus.Value || loopCount % 10 == 0)
                                    {   // Avoid every return message up.  Otherwise the dll returns an error every 
                                        // single polling frame, which would be a LOT of refreshing.
                                        statusCallback(new CaptureStatusInfo(Resource.FingerSensorPlace, status.Value));
                                    }
                                }
                            }

                            // Pumps UI messages between polls, because this loop may run on the UI
                            // thread.
                            Application.DoEvents();
                        }
                        else
                        {
                            // If we get 2 of the same images, process the fingerprint

                            if (disableMainMenuButtons == false && lastCapturedImage != null)
                            {
                                // A return of 1 stores the frame and polls again. Any other value
                                // accepts the frame.
                                int check = PACSBiometricNative.check2Images(lastCapturedImage, rawImage,
                                    ScannerInfo.RawImageWidth, ScannerInfo.RawImageHeight);
                                if (check == 1)
                                {   // zero means not enough data, > 0 means mismatch
                                    // Continue reading scanner
                                    Array.Copy(rawImage, lastCapturedImage, rawImage.Length);
                                    // Continuing here skips the lastStatus update at the end of
                                    // the pass.
                                    continue;
                                }
                            }

                            bGood = true;

                            if ((captureInfo != null && captureInfo.ReturnCapturedImage) ||
                                (captureInfo == null && System.Environment.OSVersion.Platform != PlatformID.WinCE))
                            {   // Return a rough bitmap of what's on the sensor like it is on other devices
                                // This is expensive though
                                if (statusCallback != null)
                                {
                                    int iWidth = ScannerInfo.RawImageWidth;
                                    int iHeight = ScannerInfo.RawImageHeight;

                                    byte[] pBits32 = new byte[iWidth * iHeight * 3];
                                    for (uint ix = 0; ix < iWidth * iHeight; ++ix)
                                    {
                                        pBits32[ix * 3] = rawImage[ix];
                                        pBits32[ix * 3 + 1] = rawImage[ix];
                                        pBits32[ix * 3 + 2] = rawImage[ix];
                                    }

                                    System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(iWidth, iHeight);

                                    Rectangle rect = new Rectangle(0, 0, iWidth, iHeight);
                                    System.Drawing.Imaging.BitmapData bmpData = bmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
                                    Marshal.Copy(pBits32, 0, bmpData.Scan0, pBits32.Length);
                                    bmp.UnlockBits(bmpData);

                                    // The accepted frame is reported with CSI_ENROLLMENT and the
                                    // bitmap.
                                    statusCallback(new CaptureStatusInfo(Resource.FingerprintCaptureStatusGood, FingerStatus.CSI_ENROLLMENT, bmp));
                                }
                            }

                            if (debugScanner)
                            {
                                // Any error while writing the debug file is swallowed, so the dump
                                // never fails a capture.
                                try
                                {
                                    string fileName = "\\Storage Card\\" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".raw";
                                    using (BinaryWriter w = new BinaryWriter(File.OpenWrite(fileName)))
                                    {
                                        w.Write(rawImage);
                                        w.Flush();
                                        w.Close();
                                    }
                                }
                                catch { }
                            }

                        }

                        // The frame just read becomes the comparison frame for the next pass. This
                        // includes buffers from failed reads.
                        if (disableMainMenuButtons == false && lastCapturedImage != null)
                        {
                            Array.Copy(rawImage, lastCapturedImage, rawImage.Length);
                        }

                        lastStatus = status;

                    } // End Waiting Loop

                }
                finally
                {
                    try
                    {
                        // Nested try so that a throwing post-capture handler cannot leave
                        // captureLock held.
                        if (OnPostCapture != null) OnPostCapture();
                    }
                    finally
                    {
                        Monitor.Exit(this.captureLock);
                    }
                }
            }
            else
            {
                throw new ScannerLockException();
            }
        }
        #endregion

        /// <summary>
        /// No calibration is done for this device.
        /// </summary>
        public void Calibrate()
        {
        }

        /// <summary>
        /// Explicit implementation, so callers reach it through IDisposable or a using block; it
        /// does the same as Close.
        /// </summary>
        void IDisposable.Dispose()
        {
            Close();
        }

        public void CancelCapture()
        {
            // Only sets the flag, so the capture stops at the start of its next pass, after the
            // current frame call returns.
            cancelCapture = true;
        }
    }
}
