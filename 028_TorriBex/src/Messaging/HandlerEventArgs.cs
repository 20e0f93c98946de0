/*
 * Event data carrying a protocol message and its sender name, plus slots for a response, a Handled
 * flag, the protocol and a keep-alive callback.
 */
using System;

namespace TorriBex.Messaging
{
    [Serializable]
    public class HandlerEventArgs : EventArgs
    {
        public HandlerEventArgs(ProtocolMessage message, string sender)
        {
            Message = message;
            Handled = false;
            Sender = sender;
        }
        /// <summary>
        /// Leaves every property at its default: null references, false Handled and the enum's zero
        /// value.
        /// </summary>
        public HandlerEventArgs() { }

        public string Sender { get; set; }

        public ProtocolMessage Message { get; set; }

        public ProtocolMessage ResponseMessage { get; set; }

        public bool Handled { get; set; }

        public ProtocolType Protocol { get; set; }

        public Action KeepAlive { get; set; }
    }
}
