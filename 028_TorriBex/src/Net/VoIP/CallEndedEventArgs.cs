using System;

namespace TorriBex.Net.VoIP
{
    /// <summary>
    /// Arguments provided by a <see cref="VoIPClient.CallEnded"/> event
    /// </summary>
    public class CallEndedEventArgs : EventArgs
    {
        /// <summary>
        /// Reason holds the native engine's uint reason code cast to int.
        /// </summary>
        public int Reason { get; set; }
    }
}
