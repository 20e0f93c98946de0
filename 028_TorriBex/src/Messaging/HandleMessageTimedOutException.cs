/*
 * Serializable exception type whose three constructors pass any message and inner exception
 * straight to Exception.
 */
using System;

namespace TorriBex.Messaging
{
    [Serializable]
    public class HandleMessageTimedOutException : Exception
    {
        public HandleMessageTimedOutException()
        {
        }
        public HandleMessageTimedOutException(string message) : base(message)
        {
        }
        public HandleMessageTimedOutException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
