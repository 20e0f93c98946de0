using System;

namespace Evsator.PivCheck.Fingerprints
{
    /// <summary>
    /// Raised by a capture plug-in when the capture can't be made at all, for example when the
    /// scanner's SDK is missing.
    /// </summary>
    public class CaptureFailedException : ApplicationException
    {
        public CaptureFailedException(string message) : base(message) { }
        public CaptureFailedException(string message, Exception inner) : base(message, inner) { }
    }
}
