/*
 * A factory for protocol servers, clients and messages; a server takes an address, port, SSL
 * choice, certificate and handler.
 */
namespace Evsator.Protocol.Manager
{
    public interface IProtocolManager
    {
        IProtocolServer CreateServer(System.Net.IPAddress address, int port, bool useSsl, System.Security.Cryptography.X509Certificates.X509Certificate certificate, ProtocolServerHandler handler);
        IProtocolClient CreateClient(string url, int port, System.Security.Cryptography.X509Certificates.X509Certificate certificate);
        IProtocolMessage CreateMessage(string name);
        IProtocolMessage CreateMessage();
    }

    /// <summary>
    /// The send flag gives the direction, with the total byte count and the bytes moved so far.
    /// </summary>
    public delegate void TransferProgress(bool send, int totalBytes, int bytesTransferred);

    public delegate void BytesTransferred(int count);
}
