/*
 * Serializable exception type whose three constructors pass any message and inner exception
 * straight to Exception.
 */
using System;

namespace TorriBex.Messaging
{
    [Serializable]
    public class ConnectionTimedOutException : Exception
    {
        public ConnectionTimedOutException()
        {
        }
        public ConnectionTimedOutException(string message) : base(message)
        {
        }
        public ConnectionTimedOutException(string message, Exception inner) : base(message,inner)
        {
        }
    }
}
