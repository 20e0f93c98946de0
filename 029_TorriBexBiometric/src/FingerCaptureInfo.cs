using System;

namespace TorriBex.Biometric
{
    /// <summary>
    /// Thrown by the scanner when another operation already holds its lock; callers may retry
    /// later.
    /// </summary>
    [Serializable]
    public class ScannerLockException : Exception
    {
        public ScannerLockException() : base() { }
        public ScannerLockException(string message) : base(message) { }
        public ScannerLockException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>
    /// Defaults ask for an unknown finger, normal quality and no returned image.
    /// </summary>
    public class FingerCaptureInfo
    {
        public FingerCaptureInfo()
        {
            FingerNumber = FingerNumber.Unknown;
            HighQualityCapture = false;
            ReturnCapturedImage = false;
        }
        public FingerNumber FingerNumber { get; set; }
        public bool HighQualityCapture { get; set; }
        public bool ReturnCapturedImage { get; set; }
    }

    /// <summary>
    /// Sent to CaptureStatusCallback to report capture progress, with an optional preview bitmap.
    /// </summary>
    public class CaptureStatusInfo
    {
        public CaptureStatusInfo(string message, FingerStatus imageQuality)
        {
            Message = message;
            ImageQuality = imageQuality;
            Image = null;
        }

        public CaptureStatusInfo(string message, FingerStatus imageQuality, System.Drawing.Bitmap image)
        {
            Message = message;
            ImageQuality = imageQuality;
            Image = image;
        }

        /// <summary>
        /// This form leaves ImageQuality at the enum's default value.
        /// </summary>
        public CaptureStatusInfo(string message)
        {
            Message = message;
            Image = null;
        }

        public string Message { get; set; }
        public FingerStatus ImageQuality { get; set; }
        public System.Drawing.Bitmap Image { get; set; }
    }
}
