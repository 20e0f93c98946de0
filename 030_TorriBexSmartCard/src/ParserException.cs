using System;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The ParserException is used to indicate that there is at least one error while the framework is parsing.
    /// </summary>
    public class ParserException : Exception
    {
        public ParserException()
        { }

        public ParserException(string message)
            : base(message)
        { }

        public ParserException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
