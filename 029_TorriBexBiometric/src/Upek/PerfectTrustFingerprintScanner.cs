/*
 * Drives a fingerprint scanner through the PerfectTrust native API behind the IFingerprintScanner
 * interface. Open initializes the library, opens the "usb" device, copies the image dimensions
 * into ScannerInfo and turns off the library's GUI callbacks. Capture then loops on
 * PTSleepThenGrab until one finger is grabbed with zero quality value, or until cancellation or
 * timeout. A native idle callback polls the same cancel flag and timeout while a grab is blocked.
 * Open, Capture and IsFingerPresent try the shared capture lock and throw ScannerLockException if
 * it is held; Close instead waits for it after requesting cancellation.
 */
using System;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Threading;
using TorriBex.Biometric;

namespace TorriBex.Biometric.Upek
{
    public class PerfectTrustFingerprintScanner : IFingerprintScanner, IDisposable
    {
        #region Constructor Destructor
        public PerfectTrustFingerprintScanner()
        {
            // The timeout is in seconds. Zero or a negative value disables the timeout checks in
            // both Capture and onIdle.
            this.CaptureTimeout = 30;
            this.IsOpen = false;
            this.ScannerState = ScannerStateEnum.Stopped;
        }

        /// <summary>
        /// The finalizer releases the native handle through Close if the object was never disposed.
        /// </summary>
        ~PerfectTrustFingerprintScanner()
        {
            this.Close();
        }
        #endregion

        #region Member Variables
        /// <summary>
        /// Filled by Open and set to null by Close. Capture reads its raw width and height to build
        /// the preview bitmap.
        /// </summary>
        public FingerprintScannerInfo ScannerInfo
        {
            get;
            private set;
        }

        public ScannerStateEnum ScannerState
        {
            get;
            private set;
        }

        public bool IsOpen
        {
            get;
            private set;
        }

        public int CaptureTimeout
        {
            get;
            set;
        }

        /// <summary>
        /// Runs after the lock is taken and the open check passes. OnPostCapture runs in Capture's
        /// finally block, so it also runs when capture throws, including the not-open case.
        /// </summary>
        public System.Action OnPreCapture { get; set; }

        public System.Action OnPostCapture { get; set; }
        #endregion

        #region Variables
        /// <summary>
        /// Zero whenever the device is closed.
        /// </summary>
        private uint handle = 0;
        /// <summary>
        /// Cast to a byte and passed to every PTSleepThenGrab call.
        /// </summary>
        private PerfectTrustNative.GrabType grabType = PerfectTrustNative.GrabType.PT_GRAB_TYPE_508_508_8_SCAN508_508_8;
        /// <summary>
        /// Set from other threads by CancelCapture and Close, and cleared at the start of Open and
        /// Capture. The capture loop and onIdle both read it.
        /// </summary>
        private bool cancelCapture;
        /// <summary>
        /// onIdle measures the timeout from this field, while the Capture loop uses its own local
        /// start time set at the same moment.
        /// </summary>
        private DateTime captureStartTime;
        private object captureLock = new object();

        /// <summary>
        /// Signature of the idle callback handed to the native grab. The callback reports through
        /// response whether the grab should go on.
        /// </summary>
        private delegate int IdleDelegate(IntPtr context, ref byte response);
        #endregion

        #region Methods & Functions
        public void Open()
        {
            // TryEnter does not wait. A concurrent Capture or Open makes this call throw
            // ScannerLockException instead of blocking.
            if (Monitor.TryEnter(captureLock))
            {
                try
                {
                    cancelCapture = false;
                    ScannerState = ScannerStateEnum.Opening;
                    ScannerInfo = new FingerprintScannerInfo();

                    PerfectTrustNative.ErrorCode ret = PerfectTrustNative.PTInitialize(IntPtr.Zero);
                    if (ret != PerfectTrustNative.ErrorCode.PT_STATUS_OK)
                        throw new ScannerException(Properties.Resource.FingerprintScannerOpenException);
                    // The ASCII name is copied into a zero-filled 100-byte buffer, so the bytes
                    // after "usb" end the string for the native call.
                    byte[] dev = new byte[100];
                    byte[] usbDevice = System.Text.Encoding.ASCII.GetBytes("usb");
                    Array.Copy(usbDevice, dev, usbDevice.Length);
                    ret = PerfectTrustNative.PTOpen(dev, ref handle);
                    if (ret != PerfectTrustNative.ErrorCode.PT_STATUS_OK)
                        throw new ScannerException(Properties.Resource.FingerprintScannerOpenException);
                    IntPtr ppInfo = IntPtr.Zero;
                    // PTInfo returns a pointer to a native structure. Its fields are copied out
                    // before PTFree releases it.
                    ret = PerfectTrustNative.PTInfo(handle, ref ppInfo);
                    var info = (PerfectTrustNative.PTInfoStruct)Marshal.PtrToStructure(ppInfo, typeof(PerfectTrustNative.PTInfoStruct));
                    if (ret == PerfectTrustNative.ErrorCode.PT_STATUS_OK)
                    {
                        // Preview and raw images both take the sensor's reported dimensions, and
                        // the raw resolution is recorded as 508.
                        ScannerInfo.ScannerType = FingerprintScannerType.UPEK_PTAPI;
                        ScannerInfo.PreviewImageHeight = info.ImageHeight;
                        ScannerInfo.PreviewImageWidth = info.ImageWidth;
                        ScannerInfo.RawImageHeight = info.ImageHeight;
                        ScannerInfo.RawImageWidth = info.ImageWidth;
                        ScannerInfo.RawImageResolution = 508;
                        grabType = PerfectTrustNative.GrabType.PT_GRAB_TYPE_508_508_8_SCAN508_508_8;
                        PerfectTrustNative.PTFree(ppInfo);
                    }
                    else
                    {
                        throw new ScannerException(Properties.Resource.FingerprintScannerOpenException);
                    }

                    // These are set only after every native step has succeeded. A throw above
                    // leaves IsOpen false and the state at Opening.
                    IsOpen = true;
                    ScannerState = ScannerStateEnum.Running;

                    //Turn off GUI
                    PerfectTrustNative.PTSetGUICallbacks(handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
                }
                finally
                {
                    // The lock is released on every path, including the exceptions thrown for
                    // native failures.
                    Monitor.Exit(captureLock);
                }
            }
            else
                throw new ScannerLockException();
        }

        public void Close()
        {
            // Close asks any running capture to stop, then takes the capture lock so the handle is
            // not released while a capture loop on another thread is still using it.
            this.cancelCapture = true;
            // Unlike the other methods this blocks, so it waits for a running capture to notice
            // cancelCapture and exit.
            lock (captureLock)
            {
                if (IsOpen)
                {
                    PerfectTrustNative.PTClose(handle);
                    PerfectTrustNative.PTTerminate();
                    handle = 0;
                    IsOpen = false;
                }
                // These resets run even when the scanner was not open, so calling Close again only
                // clears the info and state.
                this.ScannerInfo = null;
                this.ScannerState = ScannerStateEnum.Stopped;
            }
        }

        public void Capture(out byte[] rawImage, FingerCaptureInfo captureInfo, CaptureStatusCallback statusCallback)
        {
            if (Monitor.TryEnter(captureLock))
            {
                IntPtr pRawImagePx = IntPtr.Zero;
                // The delegate is held in a local and pinned by a GCHandle so it is not collected
                // while native code holds its function pointer.
                IdleDelegate onIdleDel = onIdle;
                GCHandle onIdleDelCB = GCHandle.Alloc(onIdleDel);
                IntPtr onIdleDelFp = Marshal.GetFunctionPointerForDelegate(onIdleDel);
                try
                {
                    if (!IsOpen)
                        throw new ScannerException(Properties.Resource.ScannerNotOpenException);
                    // Call the pre-capture function.
                    if (OnPreCapture != null)
                        OnPreCapture();
                    rawImage = null;
                    this.cancelCapture = false;
                    bool cancelled = false;
                    // The loop checks timeout against capStartTime, and onIdle checks against
                    // captureStartTime.
                    DateTime capStartTime = DateTime.Now;
                    this.captureStartTime = DateTime.Now;
                    PerfectTrustNative.ErrorCode errorCode;
                    uint numDetect;
                    uint qual;
                    // isSleepAndGrab is never changed in the code shown, so the acceptance test
                    // below reduces to qual == 0.
                    bool isSleepAndGrab = true;
                    // Before grabbing, the caller is told to place a finger, with a no-finger
                    // status.
                    if (statusCallback != null)
                        statusCallback(new CaptureStatusInfo(Properties.Resource.FingerSensorPlace, FingerStatus.CSI_IMAGE_NOFINGER));
                    while (cancelled == false)
                    {
                        // Cancellation surfaces as CaptureCancelledException, and the finally
                        // block still runs. For example, with CaptureTimeout 30 and 31 seconds
                        // elapsed, the next check throws TimeoutException.
                        if (cancelCapture)
                            throw new CaptureCancelledException(Properties.Resource.FingerprintCaptureCancelledException);
                        if (CaptureTimeout > 0 && (DateTime.Now - capStartTime) > TimeSpan.FromSeconds(CaptureTimeout))
                            throw new TimeoutException(Properties.Resource.FingerprintCaptureTimeoutException);

                        numDetect = 0;
                        qual = 0;
                        // The buffer from an earlier rejected grab is freed before the next grab
                        // overwrites the pointer.
                        if (pRawImagePx != IntPtr.Zero)
                        {
                            PerfectTrustNative.PTFree(pRawImagePx);
                            pRawImagePx = IntPtr.Zero;
                        }
                        // The call blocks in native code and invokes onIdle while waiting. It
                        // writes back the detection count, the quality value and an image buffer
                        // pointer.
                        errorCode = PerfectTrustNative.PTSleepThenGrab(handle, onIdleDelFp, IntPtr.Zero, (byte)grabType, 2000, isSleepAndGrab, ref numDetect, ref qual, ref pRawImagePx, IntPtr.Zero, IntPtr.Zero);
                        // A grab is accepted only with an OK status, exactly one detection and a
                        // non-null buffer. Anything else loops again.
                        if ((errorCode == PerfectTrustNative.ErrorCode.PT_STATUS_OK)
                            && (numDetect == 1)
                            && (pRawImagePx != IntPtr.Zero))
                        {
                            if (!isSleepAndGrab
                                || (isSleepAndGrab && qual == 0))
                            {
                                FingerStatus fingerStatus = FingerStatus.CSI_ENROLLMENT;
                                string captureStatus = Properties.Resource.FingerprintCaptureStatusGood;
                                // The native buffer begins with a 4-byte length followed by the
                                // pixel bytes, so the copy starts 4 bytes in and takes that many
                                // bytes.
                                var size = Marshal.ReadInt32(pRawImagePx);
                                rawImage = new byte[size];
                                Marshal.Copy(new IntPtr(pRawImagePx.ToInt64() + 4), rawImage, 0, size);
                                // A preview is built when captureInfo requests it, or when no
                                // captureInfo is given on a platform other than WinCE. It is still
                                // sent only if there is a status callback.
                                if ((captureInfo != null && captureInfo.ReturnCapturedImage)
                                    ||
                                    captureInfo == null && Environment.OSVersion.Platform != PlatformID.WinCE)
                                {
                                    if (statusCallback != null)
                                    {
                                        // The raw bytes are treated as one 8-bit gray value per
                                        // pixel in row-major order, width times height in total.
                                        int width = ScannerInfo.RawImageWidth;
                                        int height = ScannerInfo.RawImageHeight;

                                        Bitmap maskedRawBmp = new Bitmap(width, height);
                                        Rectangle rect = new Rectangle(0, 0, width, height);
                                        BitmapData bmpData =
                                            maskedRawBmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
                                        // Rows are addressed by Stride, which can exceed width * 3
                                        // because of padding. For example, width 3 gives 9 bytes
                                        // of pixels in a 12-byte row. Each gray byte is written to
                                        // the blue, green and red bytes.
                                        byte[] pixData = new byte[bmpData.Stride * height];
                                        for (int j = 0; j < height; j++)
                                            for (int i = 0; i < width; i++)
                                            {
                                                pixData[j * bmpData.Stride + i * 3] = rawImage[(j * width) + i];
                                                pixData[j * bmpData.Stride + i * 3 + 1] = rawImage[(j * width) + i];
                                                pixData[j * bmpData.Stride + i * 3 + 2] = rawImage[(j * width) + i];
                                            }
                                        Marshal.Copy(pixData, 0, bmpData.Scan0, pixData.Length);
                                        maskedRawBmp.UnlockBits(bmpData);
                                        statusCallback.Invoke(new CaptureStatusInfo(
                                            captureStatus, fingerStatus, maskedRawBmp));
                                    }
                                }
                                // A successful grab ends the loop, and rawImage keeps the copied
                                // pixels.
                                cancelled = true;
                            }
                        }
                        // Pumps window messages between grabs so the UI thread keeps responding
                        // while Capture runs on it.
                        Application.DoEvents();
                    }
                }
                finally
                {
                    // The GCHandle is freed only after the last native grab has returned, when the
                    // callback can no longer be called.
                    onIdleDelCB.Free();
                    // The inner finally ensures the lock is released even if PTFree or
                    // OnPostCapture throws.
                    try
                    {
                        if (pRawImagePx != IntPtr.Zero)
                        {
                            PerfectTrustNative.PTFree(pRawImagePx);
                            pRawImagePx = IntPtr.Zero;
                        }
                        if (OnPostCapture != null)
                            OnPostCapture();
                    }
                    finally
                    {
                        Monitor.Exit(captureLock);
                    }
                }
            }
            else
                throw new ScannerLockException();
        }

        /// <summary>
        /// Sets response to 0 once cancellation is requested or the timeout has passed, and to 1
        /// otherwise. It always returns 0. The Capture loop then throws on its next check of the
        /// same conditions.
        /// </summary>
        int onIdle(IntPtr context, ref byte response)
        {
            response = 1;
            //cancel capture when the cancel capture is called.
            if (cancelCapture)
                response = 0;
            else if (CaptureTimeout > 0 && (DateTime.Now - captureStartTime) > TimeSpan.FromSeconds(CaptureTimeout))
                response = 0;
            else
            {
                try
                {
                    //This was put in because the preview data would not update
                    Thread.Sleep(10);
                    // Exceptions from the sleep or the message pump are swallowed so they do not
                    // propagate into the native caller.
                    Application.DoEvents();
                }
                catch { }
            }
            return 0;
        }

        /// <summary>
        /// This also fails fast with ScannerLockException while a capture holds the lock. It
        /// returns true only when the native detect call returns PT_STATUS_OK.
        /// </summary>
        public bool IsFingerPresent()
        {
            if (Monitor.TryEnter(captureLock))
            {
                try
                {
                    return PerfectTrustNative.PTDetectFingerEx(handle, 0, PerfectTrustNative.DetectFingerFlags.PT_DETECT_PURPOSE_QUALITY_TOUCH)
                        == PerfectTrustNative.ErrorCode.PT_STATUS_OK;
                }
                finally
                {
                    Monitor.Exit(captureLock);
                }
            }
            else
                throw new ScannerLockException();
        }

        /// <summary>
        /// Performs no action for this scanner.
        /// </summary>
        public void Calibrate()
        {
        }

        /// <summary>
        /// Reports only the flag set by Open and Close; the device itself is not queried.
        /// </summary>
        public bool IsConnected()
        {
            return IsOpen;
        }

        /// <summary>
        /// Explicit interface implementation, reachable only through an IDisposable reference. It
        /// has the same effect as Close.
        /// </summary>
        void IDisposable.Dispose()
        {
            this.Close();
        }

        public void CancelCapture()
        {
            // The flag is set without taking the lock, so a cancel from another thread reaches a
            // running Capture, where the loop and onIdle pick it up.
            cancelCapture = true;
        }
        #endregion
    }
}
