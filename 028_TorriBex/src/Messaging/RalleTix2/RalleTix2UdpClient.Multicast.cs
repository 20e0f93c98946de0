namespace TorriBex.Messaging.RalleTix2
{
    using System;
    using System.IO;
    using System.Net;
    using System.Net.Sockets;

    public partial class RalleTix2UdpClient
    {
        /// <summary>
        /// Send message to the RalleTix 2 multicast group, from the local bind address.
        /// </summary>
        /// <param name="message"></param>
        private void SendMessageMulticast(ProtocolMessage message)
        {
            message.SenderId = base.SenderId;

            using (MemoryStream ms = new MemoryStream())
            {
                RalleTix2Writer.Write(ms, message);
                byte[] data = ms.ToArray();
                IPEndPoint multicastEndPoint = new IPEndPoint(this.MulticastAddress, this.Port);

                UdpClient client = new UdpClient(new IPEndPoint(this.ipaddress, 0));
                try
                {
                    client.Send(data, data.Length, multicastEndPoint);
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
    }
}
