using System;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The InvalidCardException is used to indicate that the card is invalid.
    /// </summary>
    public class InvalidCardException : ApplicationException
    {
        public InvalidCardException()
        { }

        public InvalidCardException(string message)
            : base(message)
        { }

        public InvalidCardException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
