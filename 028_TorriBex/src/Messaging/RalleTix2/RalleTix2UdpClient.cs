namespace TorriBex.Messaging.RalleTix2
{
    using System;
    using System.ComponentModel;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Net.Sockets;
    using TorriBex.Net;

    /// <summary>
    /// Handles RalleTix 2 UDP client.
    /// </summary>
    public partial class RalleTix2UdpClient : RalleTix2Client, IProtocolClient
    {
        private IPAddress ipaddress;

        /// <summary>
        /// Initializes a new instance of the RalleTix2UdpClient class.
        /// </summary>
        public RalleTix2UdpClient()
        {
            this.MulticastAddress = System.Net.IPAddress.Parse("224.0.75.0");
            this.Port = 49110;
            ipaddress = IPAddress.Any;
        }

        /// <inheritdoc />
        public override TimeSpan? ConnectTimout { get; set; }

        /// <summary>
        /// Gets or sets local bind IPAddress for sending UDP Packets
        /// Set to any if UDP client should find all available 
        /// remote implementations with a broadcast.
        /// When send to remote, set to identity of MulticastAddress.
        /// This will send to the local network instead of broadcast.
        /// </summary>
        public IPAddress IPAddress
        {
            get
            {
                return ipaddress;
            }
            set {
                ipaddress = value;
            }
        }

        /// <summary>
        /// Gets or sets the UDP port for RalleTix 2
        /// </summary>
        [DefaultValue(49110)]
        public int Port { get; set; }

        /// <summary>
        /// Gets or sets the multicast address for RalleTix 2
        /// </summary>
        public IPAddress MulticastAddress { get; set; }

        /// <summary>
        /// Gets or sets the remote endpoint.
        /// Only used with multicast, in case remote endpoint is omitted when calling ExchangeMessage(msg)
        /// </summary>
        public IPEndPoint RemoteEndPoint { get; set; }

        /// <inheritdoc />
        public override ProtocolMessage ExchangeMessage(ProtocolMessage message)
        {
            return this.ExchangeMessage(message, this.RemoteEndPoint);
        }

        /// <inheritdoc />
        public ProtocolMessage ExchangeMessage(ProtocolMessage message, IPEndPoint remoteEndPoint)
        {
            if (remoteEndPoint == null)
            {
                this.SendMessage(message);
            }
            else
            {
                this.SendMessageDirect(message, remoteEndPoint);
            }

            return null;
        }

        /// <summary>
        /// Write out message to any endpoint on the RalleTix 2 UDP port.
        /// </summary>
        /// <param name="message"></param>
        public void SendMessage(ProtocolMessage message)
        {
            this.SendMessage(message, false);
        }

        /// <summary>
        /// Write out message. Multicast can be used to address a multicast address...
        /// </summary>
        /// <param name="message"></param>
        /// <param name="multicast"></param>
        public void SendMessage(ProtocolMessage message, bool multicast)
        {
            if (multicast)
            {
                this.SendMessageMulticast(message);
            }
            else
            {
                this.SendMessageBroadcast(message);
            }
        }

        /// <summary>
        /// Send message in a broadcast manner
        /// </summary>
        /// <param name="message"></param>
        private void SendMessageBroadcast(ProtocolMessage message)
        {
            message.SenderId = base.SenderId;

            using (MemoryStream ms = new MemoryStream())
            {
                RalleTix2Writer.Write(ms, message);
                byte[] data = ms.ToArray();
                IPEndPoint broadcastEndPoint = new IPEndPoint(IPAddress.Broadcast, this.Port);

                UdpClient client = new UdpClient(new IPEndPoint(IPAddress.Any, 0));
                try
                {
                    client.Send(data, data.Length, broadcastEndPoint);
                }
                catch (Exception)
                {
                    // Just do nothing as the message is probably not important...
                }
                finally
                {
                    client.Close();
                }
            }
        }
        
        /// <summary>
        /// Sends a specific message to a endpoint.
        /// </summary>
        /// <param name="message"></param>
        /// <param name="remoteEndpoint"></param>
        private void SendMessageDirect(ProtocolMessage message, IPEndPoint remoteEndpoint)
        {
            UdpClient client = new UdpClient(new IPEndPoint(ipaddress, 0));
            message.SenderId = this.SenderId;
            using (MemoryStream ms = new MemoryStream())
            {
                RalleTix2Writer.Write(ms, message);
                byte[] data = ms.ToArray();
                try
                {
                    client.Send(data, data.Length, remoteEndpoint);
                }
                catch (Exception)
                {
                    // Just do nothing as the message is probably not important...
                    client.Close();
                    return;
                }
            }

            client.Close();
        }
    }
}
