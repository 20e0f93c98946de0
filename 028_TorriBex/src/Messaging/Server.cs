/*
 * Routes messages from protocol servers to a chain of handlers. Every protocol server added to
 * ProtocolServers gets HandleMessages as its receive callback; each message is offered to the
 * handlers in collection order until one marks it handled, and that handler's response goes back
 * to the protocol server. Start and Stop walk the protocol servers first and then any handler that
 * is itself a portal.
 */
using System;

namespace TorriBex.Messaging
{
    public class Server : IMessagePortal
    {
        public Server()
        {
            MessageHandlers = new MessageHandlerCollection();
            ProtocolServers = new ProtocolServerCollection();
            // Subscribing before any server can be added means every protocol server added later
            // is wired to HandleMessages.
            ProtocolServers.ItemAdded += new EventHandler<ItemAddedEventArgs>(ProtocolServers_ItemAdded);
        }
        
        public MessageHandlerCollection MessageHandlers { get; private set; }
        public ProtocolServerCollection ProtocolServers { get; private set; }
        public Boolean IsRunning { get; private set; }
        public event EventHandler<HandlerEventArgs> BeginHandlingMessage;
        public event EventHandler<HandlerEventArgs> EndHandlingMessage;

        public int ResponseTimeout { get; set; }

        public void Start()
        {
            IsRunning = true;
            foreach (var protocolServer in this.ProtocolServers)
            {
                protocolServer.Start();
            }

            foreach (var handler in MessageHandlers)
            {
                var portal = handler as IMessagePortal;
                if (portal != null)
                    portal.Start();
            }
        }

        public void Stop()
        {
            IsRunning = false;
            foreach (var protocolServer in this.ProtocolServers)
            {
                protocolServer.Stop();
            }

            foreach (var handler in MessageHandlers)
            {
                var portal = handler as IMessagePortal;
                if (portal != null)
                    portal.Stop();
            }
        }

        void ProtocolServers_ItemAdded(object sender, ItemAddedEventArgs e)
        {
            // Overwrites any callback the protocol server already had.
            e.ProtocolServer.MessageReceived = HandleMessages;
        }

        private ProtocolMessage HandleMessages(ProtocolMessage message, string sender, ProtocolType protocolType, Action keepAlive)
        {
            if (BeginHandlingMessage != null)
                BeginHandlingMessage(this, new HandlerEventArgs(message, sender) { Protocol = protocolType });

            foreach (var handler in MessageHandlers)
            {
                // Each handler gets fresh arguments, so a Handled flag or response from an earlier
                // handler never carries over; the first handler to set Handled ends the loop.
                var args = new HandlerEventArgs(message, sender) { Protocol = protocolType, KeepAlive = keepAlive };
                handler.HandleMessage(this, args);
                if (args.Handled)
                {
                    if (EndHandlingMessage != null)
                        EndHandlingMessage(this, args);
                    return args.ResponseMessage;
                }
            }

            if (EndHandlingMessage != null)
                EndHandlingMessage(this, new HandlerEventArgs(message, sender) { Protocol = protocolType });
 
            // When no handler claims the message, the end event fires without a response and the
            // caller gets an unknown-message reply rather than null.
            return MessageBuilder.UnknownMessage();
        }
    }
}
