using System;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The ReaderInUseException is used to indicate that the reader has already been opened.
    /// </summary>
    public class ReaderInUseException : Exception
    {
        public ReaderInUseException()
        { }

        public ReaderInUseException(string message)
            : base(message)
        { }

        public ReaderInUseException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
