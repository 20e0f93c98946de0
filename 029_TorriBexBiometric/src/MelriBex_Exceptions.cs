/*
 * Declares the exception types of the biometric layer and a data holder that describes a
 * fingerprint scanner. Most of the exceptions derive from ApplicationException and offer the usual
 * three constructors (none, message, message with inner exception), each passed straight to the
 * base. BiometricNativeAPIException instead carries an error code and an optional method name.
 * FingerprintScannerInfo is filled by the scanner during capture and read back to size its preview
 * bitmap.
 */
using System;

namespace TorriBex.Biometric
{
    /// <summary>
    /// Raised when calibration of the sensor fails to initialize.
    /// </summary>
    public class CalibrationException : ApplicationException
    {
        /// <summary>
        /// With no message given, Message falls back to the base class's default text.
        /// </summary>
        public CalibrationException()
            : base()
        {
        }
        public CalibrationException(string message)
            : base(message)
        {
        }
        public CalibrationException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Raised when the Capture process has been cancelled by the user.
    /// </summary>
    public class CaptureCancelledException : ApplicationException
    {
        public CaptureCancelledException()
            : base()
        {
        }
        /// <summary>
        /// Capture raises this with a resource message when CancelCapture or Close has set the
        /// cancel flag.
        /// </summary>
        public CaptureCancelledException(string message)
            : base(message)
        {
        }
        public CaptureCancelledException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Raised when the fingerprint capture process mis-firees and needs repeated.
    /// </summary>
    public class CaptureException : ApplicationException
    {
        public CaptureException()
            : base()
        {
        }
        public CaptureException(string message)
            : base(message)
        {
        }
        public CaptureException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Raised when a captured fingerprint is already registered in the databse.
    /// </summary>
    public class DuplicateFingerException : ApplicationException
    {
        public DuplicateFingerException()
            : base()
        {
        }
        public DuplicateFingerException(string message)
            : base(message)
        {
        }
        public DuplicateFingerException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Raised when an error occurs during fingerprint template creation during enrollment.
    /// </summary>
    public class EnrollmentException : ApplicationException
    {
        public EnrollmentException()
            : base()
        {
        }
        public EnrollmentException(string message)
            : base(message)
        {
        }
        public EnrollmentException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Raised when a fingerprint verification fails.
    /// </summary>
    public class MatchFailedException : ApplicationException
    {
        /// <summary>
        /// Unlike the other types, the parameterless constructor supplies the fixed message "Match
        /// Failed".
        /// </summary>
        public MatchFailedException()
            : base("Match Failed")
        {
        }
        public MatchFailedException(string message)
            : base(message)
        {
        }
        public MatchFailedException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Represents errors that occur in the BiometricNativeAPI
    /// </summary>
    public class BiometricNativeAPIException : ApplicationException
    {
        public BiometricNativeAPIException() : base()
        {
        }

        /// <summary>
        /// No message is passed to the base, so Message holds only the default text and the detail
        /// lives in ErrorCode.
        /// </summary>
        public BiometricNativeAPIException(int errorCode)
        {
            ErrorCode = errorCode;
        }

        /// <summary>
        /// Method stays null when only a code is given, and both properties keep their defaults (0
        /// and null) with the parameterless constructor.
        /// </summary>
        public BiometricNativeAPIException(string method, int errorCode)
        {
            Method = method;
            ErrorCode = errorCode;
        }

        public int ErrorCode { get; private set; }
        public string Method { get; private set; }
    }

    /// <summary>
    /// Raised when a fingerprint scanner has been disconnected during operation.
    /// </summary>
    public class ScannerDisconnectedException : ApplicationException
    {
        public ScannerDisconnectedException()
            : base()
        {
        }
        public ScannerDisconnectedException(string message)
            : base(message)
        {
        }
        public ScannerDisconnectedException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Raised when a scanner operation failes unexpectedly.
    /// </summary>
    public class ScannerException : ApplicationException
    {
        public ScannerException()
            : base()
        {
        }
        /// <summary>
        /// The U.are.U scanner raises this with a resource message when no reader opens, streaming
        /// fails to start, or an operation runs while the scanner is closed.
        /// </summary>
        public ScannerException(string message)
            : base(message)
        {
        }
        public ScannerException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Carries nothing beyond a message and an optional inner exception.
    /// </summary>
    public class SearchException : ApplicationException
    {
        public SearchException()
            : base()
        {
        }
        public SearchException(string message)
            : base(message)
        {
        }
        public SearchException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    public class VerificationException : ApplicationException
    {
        public VerificationException()
            : base() { }
        public VerificationException(string message)
            : base(message)
        {
        }
        public VerificationException(string message, System.Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// A settable holder with no validation. The U.are.U scanner sets only the raw-image size, the
    /// resolution and ScannerType, so the other properties stay at 0 or null there.
    /// </summary>
    public class FingerprintScannerInfo
    {
        /// <summary>
        /// Pixels per row of the raw 8-bit image; Capture uses it as the row length when expanding
        /// the image to a bitmap.
        /// </summary>
        public int RawImageWidth { get; set; }
        public int RawImageHeight { get; set; }
        /// <summary>
        /// Copied from the resolution the SDK reports in the capture result.
        /// </summary>
        public int RawImageResolution { get; set; }
        public int PreviewImageWidth { get; set; }
        public int PreviewImageHeight { get; set; }
        public FingerprintScannerType ScannerType { get; set; }
        public int ScannerId { get; set; }
        public string ScannerName { get; set; }
    }

}
