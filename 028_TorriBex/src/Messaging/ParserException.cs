/*
 * Exception type that adds no members to Exception; its three constructors pass an optional
 * message and inner exception to the base class.
 */
using System;

namespace TorriBex.Messaging
{
    [Serializable]
    public class ParserException : Exception
    {
        public ParserException()
        {
        }

        public ParserException(string message)
            : base(message)
        {
        }

        public ParserException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
