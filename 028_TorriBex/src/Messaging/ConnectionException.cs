/*
 * Exception type whose three constructors pass any message and inner exception straight to
 * Exception.
 */
using System;

namespace TorriBex.Messaging
{
    public class ConnectionException : Exception
    {
        public ConnectionException()
        {
        }
        public ConnectionException(string message) : base(message)
        {
        }
        public ConnectionException(string message, Exception inner) : base(message,inner)
        {
        }
    }
}
