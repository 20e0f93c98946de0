/*
 * Drives a fingerprint camera through the Mi3CameraNative calls and exposes it as an
 * IFingerprintScanner. Open reads the raw image size and opens the camera, and ScannerInfo, which
 * holds that size, is set only when the open succeeds. IsFingerPresent and Capture size their
 * buffers from ScannerInfo, so both need a successful Open first. Capture polls the camera until a
 * frame arrives, the timeout passes or CancelCapture sets the shared cancel flag. Close releases
 * the camera and clears ScannerInfo, and Dispose calls Close. A nested file logger writes messages
 * and exception chains to timestamped files.
 */
using System;
using System.IO;
using System.Diagnostics;
using TorriBex.Biometric;
using TorriBex.Biometric.Properties;

namespace TorriBex.Biometric
{
    public class Mi3FingerprintScanner : IFingerprintScanner, IDisposable
    {
        #region Private Fields
        /// <summary>
        /// Set by CancelCapture and checked once per retry in Capture. Capture resets it on entry,
        /// so a cancel issued before Capture starts has no effect.
        /// </summary>
        private bool cancelCapture;
        #endregion
        #region Constructor
        public Mi3FingerprintScanner()
        {
            // The timeout is in seconds; zero or less means Capture waits with no limit.
            this.CaptureTimeout = 30;
            this.IsOpen = false;
            // A zero ParentWindow makes Open pass a handle value of 1 to the camera instead.
            this.ParentWindow = IntPtr.Zero;
        }
        #endregion

        

        #region IFingerprintScanner Properties

        public FingerprintScannerInfo ScannerInfo { get; private set; }

        public bool IsOpen { get; private set; }

        public ScannerStateEnum ScannerState { get; private set; }

        public int CaptureTimeout { get; set; }

        public IntPtr ParentWindow { get; set; }

        public Action OnPreOpen { get; set; }

        public Action OnPostClose { get; set; }

        #endregion

        #region IFingerprintScanner Methods

        /// <summary>
        /// Checks the capture area to see if a Finger is present on the unit.  
        /// Attempts a single capture from the fingerprint camera.
        /// </summary>
        /// <returns></returns>
        public bool IsFingerPresent()
        {
            // ScannerInfo is null until Open succeeds, so calling this earlier throws. The result
            // is whether one capture attempt into a throwaway buffer succeeded.
            byte[] dummyBuffer = new byte[this.ScannerInfo.RawImageWidth * this.ScannerInfo.RawImageHeight];
            bool bRst = Mi3CameraNative.CAM_Capture(dummyBuffer, dummyBuffer.Length);
            return bRst; 
        }

        /// <summary>
        /// Opens the fingerprint device.  This must be called before as much as any other method.
        /// </summary>
        public virtual void Open()
        {
            // Repeated Open calls return at once while the scanner is open.
            if (this.IsOpen)
                return;
            // IsOpen is set before the hook and the native calls, and it is reset below if
            // CAM_OpenCamera reports failure.
            this.IsOpen = true;
            if (this.OnPreOpen != null)
                this.OnPreOpen();
            this.ScannerInfo = null;
            Mi3CameraNative.CameraSizeInfo sizeinfo = new Mi3CameraNative.CameraSizeInfo();
            // The raw size is read before the camera is opened, but it is used only once the open
            // succeeds.
            Mi3CameraNative.CAM_GetSizeInfo(Mi3CameraNative.CameraType.CAMERA_FINGER, ref sizeinfo);
            Mi3CameraNative.RECT dummyrect = new Mi3CameraNative.RECT()
            {
                Top = 0,
                Left = 0,
                Bottom = 0,
                Right = 0
            };
            if (!Mi3CameraNative.CAM_OpenCamera(Mi3CameraNative.CameraType.CAMERA_FINGER, 
                    this.ParentWindow != IntPtr.Zero ? this.ParentWindow : new IntPtr(1),
                    ref dummyrect, 0))
            {
                this.IsOpen = false;
                throw new ScannerException(Resource.FingerprintScannerOpenException);
            }
            // Resolution is set to the constant 500; width and height come from the size info read
            // above.
            this.ScannerInfo = new FingerprintScannerInfo()
            {
                RawImageWidth = sizeinfo.RawWidth,
                RawImageHeight = sizeinfo.RawHeight,
                RawImageResolution = 500,
            };
        }
        /// <summary>
        /// Closes the fingerprint camera that was previously opened with the Open method.
        /// </summary>
        public virtual void Close()
        {
            // Closing an unopened scanner does nothing, so Close can run twice, for example
            // through Dispose after an explicit Close.
            if (!IsOpen)
                return;
            IsOpen = false;
            this.ScannerInfo = null;
            // The camera is closed before the library exit call, and OnPostClose runs only after
            // both.
            Mi3CameraNative.CAM_CloseCamera();
            Mi3CameraNative.CAM_CameraExit();
            if (this.OnPostClose != null)
                this.OnPostClose();
        }

        /// <summary>
        /// Capture a fingerprint.
        /// </summary>
        /// <param name="rawImage">The captured raw image.</param>
        /// <param name="captureInfo">Not used by this device.</param>
        /// <param name="statusCallback"></param>
        public virtual void Capture(out byte[] rawImage, FingerCaptureInfo captureInfo, CaptureStatusCallback statusCallback)
        {
            // Clears any earlier cancel, so each capture starts fresh.
            this.cancelCapture = false;
            rawImage = null;
            if (statusCallback != null)
                statusCallback(new CaptureStatusInfo(Resource.FingerSensorPlace, FingerStatus.CSI_IMAGE_NOFINGER));
            // The buffer is raw width times height bytes, so ScannerInfo must have been set by
            // Open.
            rawImage = new byte[this.ScannerInfo.RawImageWidth * this.ScannerInfo.RawImageHeight];
            
            // Obtain Image.
            bool captured = false;
            var startCapture = DateTime.UtcNow;
            var lastChec = DateTime.UtcNow;
            while (!captured)
            {
                if (this.cancelCapture)
                    throw new CaptureCancelledException(Resource.FingerprintCaptureCancelledException);
                if (this.CaptureTimeout > 0)
                {
                    // Elapsed time is updated only after failed attempts. With a 30-second timeout
                    // and 200 ms sleeps, the loop gives up after at most about 150 retries.
                    if ((lastChec - startCapture).TotalSeconds > this.CaptureTimeout)
                        throw new TimeoutException(Resource.FingerprintCaptureTimeoutException);
                }
                // A true result ends the loop with the frame left in rawImage.
                if(Mi3CameraNative.CAM_Capture(rawImage, rawImage.Length))
                    captured = true;
                else
                {
                    GC.Collect();
                    // Each failed attempt waits 200 ms before the cancel and timeout checks run
                    // again.
                    System.Threading.Thread.Sleep(200);
                    lastChec = DateTime.UtcNow;
                }
            }
        }
        public void CancelCapture()
        {
            this.cancelCapture = true;
        }

        public virtual void Calibrate()
        {
        }

        public virtual bool IsConnected()
        {
            // Reports only that Open succeeded and Close has not been called since; the device
            // itself is not queried.
            return this.IsOpen;
        }

        void IDisposable.Dispose()
        {
            // Disposing only closes the device, so the object can be opened again afterward.
            Close();
        }
        #endregion
        
        // internal class to handle log writing and exceptions.
        private class FileLogger
        {
            public FileLogger(string logPath)
            {
                this.LogPath = logPath;
            }
            public string LogPath { get; set; }

            public void LogMessage(string message)
            {
                if (message == null)
                    throw new ArgumentNullException("message");
                // File names carry the UTC time to the second, and FileMode.Create replaces an
                // existing file, so two messages logged in the same second leave only the later
                // one.
                var file = Path.Combine(this.LogPath, "Message_" + DateTime.UtcNow.ToString("yyyyMMddHHmmss") + ".log");
                using (var logWriter = new StreamWriter(new FileStream(file, FileMode.Create)))
                {
                    logWriter.WriteLine(message);
                    logWriter.Flush();
                    logWriter.Close();
                }
            }

            public void LogException(Exception ex, bool logInnerExceptons)
            {
                // A null message is allowed here and becomes an empty prefix.
                this.LogException(null, ex, logInnerExceptons);
            }

            public void LogException(string message, Exception ex, bool logInnerExceptons)
            {
                if (ex == null)
                    throw new ArgumentNullException("ex");
                string message2 = message ??
                                 String.Empty;
                string stackTrace = "Exception StackTrace: ";
                message2 += " Exception Message: ";
                if (ex.StackTrace != null)
                    stackTrace += ex.StackTrace;
                if (ex.Message != null)
                    message2 += ex.Message;
                // The outer exception's message and stack trace go first, into a new file named in
                // the same way as the message log.
                var file = Path.Combine(this.LogPath, "Exception_" + DateTime.UtcNow.ToString("yyyyMMddHHmmss") + ".log");
                using (var logWriter = new StreamWriter(new FileStream(file, FileMode.Create)))
                {
                    logWriter.WriteLine(message2);
                    logWriter.Flush();
                    logWriter.WriteLine(stackTrace);
                    logWriter.Flush();
                    logWriter.Close();
                }
                // Walks the InnerException chain, appending each inner exception's message and
                // stack trace to the same file in order until an exception has no inner exception.
                if (logInnerExceptons)
                {
                    bool done = false;
                    while (!done)
                    {
                        if (ex.InnerException != null)
                        {
                            ex = ex.InnerException;
                            message2 = "Exception Message: ";
                            stackTrace = "Exception StackTrace: ";
                            if (ex.StackTrace != null)
                                stackTrace += ex.StackTrace;
                            if (ex.Message != null)
                                message2 += ex.Message;
                            using (var innerWriter = new StreamWriter(new FileStream(file, FileMode.Append)))
                            {
                                innerWriter.WriteLine(message2);
                                innerWriter.Flush();
                                innerWriter.WriteLine(stackTrace);
                                innerWriter.Flush();
                                innerWriter.Close();
                            }
                        }
                        else
                            done = true;
                    }
                }
            }
        }
    }
}
