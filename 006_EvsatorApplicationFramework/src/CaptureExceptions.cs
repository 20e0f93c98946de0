using System;

namespace Evsator.PivCheck.Fingerprints
{
    /// <summary>
    /// Raised by a capture plug-in when the operator cancels the fingerprint capture.
    /// </summary>
    public class CaptureCancelledException : ApplicationException
    {
        public CaptureCancelledException() { }
        public CaptureCancelledException(string message) : base(message) { }
        public CaptureCancelledException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>
    /// Raised by a capture plug-in when a capture fails and may be repeated.
    /// </summary>
    public class CaptureException : ApplicationException
    {
        public CaptureException() { }
        public CaptureException(string message) : base(message) { }
        public CaptureException(string message, Exception inner) : base(message, inner) { }
    }
}
