using System;

namespace TorriBex.Net.VoIP
{
    /// <summary>
    /// An exception thrown from an operation in <see cref="VoIPClient"/>
    /// </summary>
    public class VoIPException : ApplicationException
    {
        public VoIPException(string message, int errorCode)
            : base(message)
        {
            // The engine's error code is exposed through HResult.
            this.HResult = errorCode;
        }
    }
}
