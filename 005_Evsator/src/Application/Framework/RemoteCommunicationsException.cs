/*
 * An application exception type that carries only a message.
 */
using System;

namespace Evsator.Application.Framework
{
    public class RemoteCommunicationsException : ApplicationException
    {
        public RemoteCommunicationsException(string message) : base(message)
        {
        }
    }
}
