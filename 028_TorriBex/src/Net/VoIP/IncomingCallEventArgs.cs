using System;

namespace TorriBex.Net.VoIP
{
    /// <summary>
    /// Arguments provided by a <see cref="VoIPClient.IncomingCall"/> event
    /// </summary>
    public class IncomingCallEventArgs : EventArgs
    {
        /// <summary>
        /// Gets or sets the identifer of the caller
        /// </summary>
        public string Caller { get; set; }
    }
}
