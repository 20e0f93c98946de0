using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using TorriBex.Properties;

namespace TorriBex.Messaging.RalleTix2
{
    public class RalleTix2UdpServer : MessageHandler, IProtocolServer
    {
        #region Public Members

        public const int DefaultPort = 49110;

        public event EventHandler<ProtocolServerErrorEventArgs> OnServerError;

        private bool listening = false;
        private UdpClient client;
        private Thread workerThread;

        public RalleTix2UdpServer()
        {
            // Defaults to a fixed multicast group and the same port for listening and replies;
            // Start never joins the group, so it only matters if IsMulticast is set.
            MulticastAddress = IPAddress.Parse("224.0.75.0");
            Port = DefaultPort;
            ReplyPort = DefaultPort;
        }

        /// <summary>
        /// Raises the on server error.
        /// </summary>
        /// <param name="ex">The ex.</param>
        protected void RaiseOnServerError(Exception ex)
        {
            var handler = OnServerError;
            if (handler != null) handler(this, new ProtocolServerErrorEventArgs(ex));
        }

        private static Random rand = new Random();
        private const int ResponseStaggerMin = 10;
        private const int ResponseStaggerMax = 1000;

        /// <summary>
        /// Gets or sets the message received.
        /// </summary>
        /// <value>The message received.</value>
        public Func<ProtocolMessage, string, ProtocolType, Action, ProtocolMessage> MessageReceived { get; set; }

        /// <summary>
        /// Gets or sets the port.
        /// </summary>
        /// <value>The port.</value>
        [DefaultValue(DefaultPort)]
        public int Port { get; set; }

        /// <summary>
        /// Gets or sets the reply port.
        /// </summary>
        /// <value>The reply port.</value>
        [DefaultValue(DefaultPort)]
        public int ReplyPort { get; set; }

        /// <summary>
        /// Gets or sets the multicast address.
        /// </summary>
        /// <value>The multicast address.</value>
        public IPAddress MulticastAddress { get; set; }

        /// <summary>
        /// Gets a value indicating whether this instance is multicast.
        /// </summary>
        /// <value><c>true</c> if this instance is multicast; otherwise, <c>false</c>.</value>
        public Boolean IsMulticast { get; private set; }

        /// <summary>
        /// Starts this protocol server.
        /// </summary>
        public void Start()
        {
            if (MessageReceived == null)
                throw new InvalidOperationException(Resource.MessageHandlerDelegateMissingException);

            if (Port == 0)
                throw new InvalidOperationException(Resource.MessageHandlerDelegateMissingException);

            // Binding here means a port already in use throws from Start before the listener flag
            // or thread are set.
            client = new UdpClient(Port);
            IsMulticast = false;
            listening = true;
            // Receive blocks, so listening runs on its own thread; Stop unblocks it by closing the
            // client.
            workerThread = new Thread(RunListenerBroadcast);
            workerThread.Name = "UdpServer " + workerThread.ManagedThreadId;
            workerThread.Start();
        }

        /// <summary>
        /// Stops this protocol server.
        /// </summary>
        public void Stop()
        {
            listening = false;
            if (IsMulticast)
                client.DropMulticastGroup(MulticastAddress);
            
            client.Close();
        }
        #endregion

        #region Private Functions
        /// <summary>
        /// Loops until Stop clears listening. Parse failures skip the datagram; a socket
        /// exception ends the thread by being rethrown and any other exception is reported
        /// through OnServerError, unless the server is stopping.
        /// </summary>
        private void RunListenerBroadcast()
        {
            while (listening)
            {
                try
                {
                    // The endpoint is overwritten by Receive with the sender's address, which is
                    // later passed to the handler as the sender string.
                    var ipep = new IPEndPoint(IPAddress.Any, Port);
                    var buffer = client.Receive(ref ipep);

                    var localipep = (IPEndPoint)client.Client.LocalEndPoint;

                    // Discard data which have been sent from the server itself
                    if (ipep.Address.Equals(ActiveSyncAddress))
                        continue;

                    using (var ms = new MemoryStream(buffer))
                    {
                        ProtocolMessage message = null;
                        try
                        {
                            try
                            {
                                // A datagram that fails to parse is dropped silently and the loop
                                // continues; the finally block still runs because message is null.
                                message = RalleTix2Parser.Parse(ms);
                            }
                            catch (Exception)
                            {
                                continue;
                            }

                            // Replaces the parsed message with the handler's reply, so only the
                            // reply is disposed, never the parsed request.
                            message = this.MessageReceived(message, ipep.Address.ToString(),
                                ProtocolType.UDP, null);

                            // Only replies with an id above 1000 are sent; a null reply or a lower
                            // id means no answer.
                            if (message != null && message.MessageId > 1000)
                            {
                                // The random wait of 10 to 999 ms spreads replies from many
                                // servers answering the same broadcast.
                                Thread.Sleep(rand.Next(ResponseStaggerMin, ResponseStaggerMax));
                                // The reply carries this server's sender id, not the one the
                                // handler set.
                                message.SenderId = this.SenderId;
                                var replyClient = new RalleTix2UdpClient
                                {
                                    IPAddress = IPAddress.Any,
                                    Port = this.ReplyPort
                                };

                                replyClient.SendMessage(message);
                            }
                        }
                        finally
                        {
                            if (message != null)
                            {
                                message.Dispose();
                                message = null;
                            }
                        }
                    }
                }
                catch (SocketException ex)
                {
                    // Closing the client in Stop makes Receive throw; with listening already false
                    // this is the normal exit.
                    if (!listening)
                        break;
                    throw ex;
                }
                catch (Exception ex)
                {
                    if (!listening)
                        break;
                    RaiseOnServerError(ex);
                }
            }

            // Cleared on exit so the thread is not referenced after it ends.
            workerThread = null;
        }
        #endregion
    }
}
