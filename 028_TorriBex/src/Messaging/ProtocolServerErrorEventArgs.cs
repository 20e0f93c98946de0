/*
 * Event data wrapping an exception, which is set once in the constructor behind a private setter.
 */
using System;
using System.Net.Sockets;
using System.IO.Pipes;

namespace TorriBex.Messaging
{
    public class ProtocolServerErrorEventArgs : EventArgs
    {
        public Exception Exception { get; private set; }
        public ProtocolServerErrorEventArgs(Exception ex)
        {
            Exception = ex;
        }
    }
}
