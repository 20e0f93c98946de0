/*
 * Sends a message and returns the reply, optionally reporting transfer progress.
 */
namespace Evsator.Protocol.Manager
{
    public interface IProtocolClient
    {
        IProtocolMessage Send(IProtocolMessage msg);
        IProtocolMessage Send(IProtocolMessage msg, TransferProgress progress);
    }
}
