namespace Evsator.Protocol.Manager
{
    /// <summary>
    /// The server handler for remote clients
    /// </summary>
    /// <param name="msg">The received message</param>
    /// <param name="response">The response to send back</param>
    /// <param name="remoteAddress">The address of the remote client</param>
    public delegate void ProtocolServerHandler(IProtocolMessage msg, IProtocolMessage response, System.Net.IPAddress remoteAddress);

    /// <summary>
    /// Basic server api for remote command clients
    /// </summary>
    public interface IProtocolServer
    {
        void Start();
        void Stop();
        /// <summary>
        /// Stopped and Running are two separate properties, so callers may check either.
        /// </summary>
        bool Stopped { get; }
        bool Running { get; }
    }
}
