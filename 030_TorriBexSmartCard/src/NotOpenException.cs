using System;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The NotOpenException is used to indicate that the hardware token has not been opened.
    /// </summary>
    public class NotOpenException : Exception
    {
        public NotOpenException()
        { }

        public NotOpenException(string message)
            : base(message)
        { }

        public NotOpenException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
