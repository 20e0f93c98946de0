using System;
using System.Security;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The PinException is used to indicate that a Get PIN attempt
    /// failed, which means either the card was not available or
    /// the PIN value did not match
    /// </summary>
    [global::System.Serializable]
    public class PinException : SecurityException
    {
        public PinException() { }
        public PinException(string message) : base(message) { }
        public PinException(string message, Exception inner) : base(message, inner) { }

        public PinException(int triesRemaining)
        {
            TriesRemaining = triesRemaining;
        }
        public PinException(int triesRemaining, string message)
            : base(message)
        {
            TriesRemaining = triesRemaining;
        }

        public PinException(int triesRemaining, string message, Exception inner)
            : base(message, inner)
        {
            TriesRemaining = triesRemaining;
        }

        public int TriesRemaining
        {
            get;
            set;
        }
    }
}
