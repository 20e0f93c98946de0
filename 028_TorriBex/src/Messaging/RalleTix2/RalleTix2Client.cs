namespace TorriBex.Messaging.RalleTix2
{
    using System;

    /// <summary>
    /// Basic protocol client.
    /// </summary>
    public abstract class RalleTix2Client : MessageHandler, IProtocolClient
    {
        /// <inheritdoc />
        public abstract ProtocolMessage ExchangeMessage(ProtocolMessage message);

        /// <summary>
        /// Gets or sets the connect timeout.
        /// </summary>
        public abstract TimeSpan? ConnectTimout { get; set; }
    }
}
