using System;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The NotInitializedException class is used to indicate that functions that are being called to interact
    /// with the card, when the card is not initialized.
    /// </summary>
    public class NotInitializedException : ApplicationException
    {
        public NotInitializedException()
        {}

        public NotInitializedException(string message)
            : base(message)
        { }

        public NotInitializedException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
