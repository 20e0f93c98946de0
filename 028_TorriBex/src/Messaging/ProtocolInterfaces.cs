using System;
using System.Net;
using TorriBex.Messaging.RalleTix2;

namespace TorriBex.Messaging
{
    /// <summary>
    /// Transport a message came in on.
    /// </summary>
    public enum ProtocolType
    {
        TCP,
        UDP,
    }

    /// <summary>
    /// A server that receives messages and answers with the reply of MessageReceived.
    /// </summary>
    public interface IProtocolServer
    {
        Func<ProtocolMessage, string, ProtocolType, Action, ProtocolMessage> MessageReceived { get; set; }
        void Start();
        void Stop();
    }

    public interface ITcpProtocolServer : IProtocolServer
    {
        int Port { get; set; }
        IPAddress LocalAddress { get; set; }
    }

    public interface IProtocolClient
    {
        ProtocolMessage ExchangeMessage(ProtocolMessage message);
    }

    public interface ITcpProtocolClient : IProtocolClient
    {
        IPEndPoint RemoteEndPoint { get; set; }
        ProtocolMessage ExchangeMessage(ProtocolMessage message, IPEndPoint remoteEndPoint);
    }

    /// <summary>
    /// Handles a message; sets Handled and ResponseMessage when it takes it.
    /// </summary>
    public interface IMessageHandler
    {
        void HandleMessage(object sender, HandlerEventArgs e);
    }

    public interface IMessagePortal
    {
        void Start();
        void Stop();
    }

    public interface IGetUserMetadataRequest
    {
        System.Collections.Generic.IDictionary<Guid, System.Collections.Generic.IEnumerable<string>> UserSpecificMeta { get; set; }
        System.Collections.Generic.ICollection<string> MetaForAllUsers { get; set; }
    }

    public interface ISendUserMetadataRequest
    {
        System.Collections.Generic.IEnumerable<IMetadata> UserMetadata { get; set; }
    }

    public interface IMetadata
    {
        Guid UserId { get; set; }
        string Value { get; set; }
        string MetadataName { get; set; }
        Guid UserMetaId { get; set; }
        DateTime CreatedOn { get; set; }
        DateTime ModifiedOn { get; set; }
    }

    public delegate void StatusCallback(RalleTix2ParserStatus status);

    public delegate ProtocolMessage ProtocolHandler(ProtocolMessage message);
}
