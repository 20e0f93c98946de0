/*
 * Event data carrying the IProtocolServer that was passed to the constructor.
 */
using System;

namespace TorriBex.Messaging
{
    public class ItemAddedEventArgs : EventArgs
    {
        public ItemAddedEventArgs(IProtocolServer item)
        {
            ProtocolServer = item;
        }

        public IProtocolServer ProtocolServer { get; set; }
    }
}
