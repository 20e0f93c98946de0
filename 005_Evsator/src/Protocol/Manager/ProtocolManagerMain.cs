using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;

namespace Evsator.Protocol.Manager
{
    /// <summary>
    /// Entry point of the protocol: creates the manager that builds messages, clients and servers.
    /// </summary>
    public static class ProtocolManagerMain
    {
        public static IProtocolManager Create(string systemId)
        {
            return new ProtocolManager(systemId);
        }

        /// <summary>
        /// The folder where received file fields are written.
        /// </summary>
        public static void SetDataDir(string dir)
        {
            ProtocolMessage.DataDir = dir;
        }
    }

    internal class ProtocolManager : IProtocolManager
    {
        private readonly string _systemId;

        public ProtocolManager(string systemId)
        {
            _systemId = systemId;
        }

        public IProtocolServer CreateServer(IPAddress address, int port, bool useSsl, X509Certificate certificate, ProtocolServerHandler handler)
        {
            return new ProtocolServer(address, port, useSsl, certificate, handler);
        }

        public IProtocolClient CreateClient(string url, int port, X509Certificate certificate)
        {
            return new ProtocolClient(url, port, certificate, _systemId);
        }

        public IProtocolMessage CreateMessage(string name)
        {
            return new ProtocolMessage(name);
        }

        public IProtocolMessage CreateMessage()
        {
            return new ProtocolMessage();
        }
    }

    /// <summary>
    /// Sends one message per connection to a ProtocolServer and reads its response. The server's
    /// first byte says whether SSL follows; the server certificate must equal the given one, or,
    /// when none is given, any certificate is taken (the service uses a self-signed one).
    /// Messages without a SystemID field carry the client's system ID.
    /// </summary>
    internal class ProtocolClient : IProtocolClient
    {
        private readonly string _host;
        private readonly int _port;
        private readonly X509Certificate _certificate;
        private readonly string _systemId;

        public ProtocolClient(string host, int port, X509Certificate certificate, string systemId)
        {
            _host = host;
            _port = port;
            _certificate = certificate;
            _systemId = systemId;
        }

        public IProtocolMessage Send(IProtocolMessage msg)
        {
            return Send(msg, null);
        }

        public IProtocolMessage Send(IProtocolMessage msg, TransferProgress progress)
        {
            var message = (ProtocolMessage)msg;
            if (!string.IsNullOrEmpty(_systemId) && System.Array.IndexOf(message.Fields, "SystemID") < 0)
                message.Add("SystemID", _systemId);

            using (var client = new TcpClient(_host, _port))
            using (NetworkStream network = client.GetStream())
            {
                int useSsl = network.ReadByte();
                if (useSsl < 0)
                    throw new SocketException((int)SocketError.ConnectionReset);
                System.IO.Stream stream = network;
                if (useSsl == 1)
                {
                    var ssl = new SslStream(network, true, (sender, cert, chain, errors) => _certificate == null || _certificate.Equals(cert));
                    ssl.AuthenticateAsClient(_host);
                    stream = ssl;
                }
                var events = new EventStream(stream, progress);
                message.Send(events);
                stream.Flush();
                return ProtocolMessage.FromStream(new EventStream(stream, progress));
            }
        }
    }
}
