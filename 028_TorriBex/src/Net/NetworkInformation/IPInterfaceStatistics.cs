using System.Net.NetworkInformation;

namespace TorriBex.Net.NetworkInformation
{
    /// <summary>
    /// Provides Internet Protocol (IP) statistical data.
    /// </summary>
    public abstract class IPInterfaceStatistics
    {
        /// <summary>
        /// Protected constructor.
        /// </summary>
        protected IPInterfaceStatistics() {}
        /// <summary>
        /// Gets the number of bytes received by the interface.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of bytes received per second on the interface.</returns>
        public abstract long BytesReceived { get; }
        /// <summary>
        /// Gets the number of bytes sent from the interface.
        /// </summary>
        /// <returns>An <see langword="long"></see> value that specifies the number of bytes sent per second on the interface.</returns>
        public abstract long BytesSent { get; }
        /// <summary>
        /// Gets the number of inbound packets that were chosen to be discarded even though no errors were detected to prevent the packets from being transmitted to a higher-layer protocol.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of inbound packets per second that were discarded.</returns>
        public abstract long IncomingPacketsDiscarded { get; }
        /// <summary>
        /// Gets the number of inbound packets that could not be processed because errors were detected.
        /// </summary>
        /// <returns>An <see langword="long"></see> value that specifies the number of inbound packets per second that contained errors preventing them from being processed.</returns>
        public abstract long IncomingPacketsWithErrors { get; }
        /// <summary>
        /// Gets the number of inbound packets that were discarded because they contained an unrecognized protocol.
        /// </summary>
        /// <returns>An <see langword="long"></see> value that specifies the incoming unknown protocol packets.</returns>
        public abstract long IncomingUnknownProtocolPackets { get; }
        /// <summary>
        /// Gets the number of non-unicast packets (multicast and broadcast) that have been received.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of non-unicast packets per second that have been received from the interface.</returns>
        public abstract long NonUnicastPacketsReceived { get; }
        /// <summary>
        /// Gets the number of non-unicast packets (multicast and broadcast) that have been sent.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of non-unicast packets per second that are being transmitted through this interface.</returns>
        public abstract long NonUnicastPacketsSent { get; }
        /// <summary>
        /// Gets the number of outbound packets that were chosen to be discarded even though no errors were detected to prevent the packets from being transmitted.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of outbound packets discarded each second from this interface.</returns>
        public abstract long OutgoingPacketsDiscarded { get; }
        /// <summary>
        /// Gets the number of outbound packets that could not be transmitted because errors were detected.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of outbound packets per second that contained errors preventing them from being transmitted from this interface.</returns>
        public abstract long OutgoingPacketsWithErrors { get; }
        /// <summary>
        /// Gets the length of the packet queue from this interface.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of packets in queue for this interface.</returns>
        public abstract long OutputQueueLength { get; }
        /// <summary>
        /// Gets the number of unicast packets that have been received.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the current number of unicast packets per second that have been received from the interface.</returns>
        public abstract long UnicastPacketsReceived { get; }
        /// <summary>
        /// Gets the number of unicast packets that have been requested.
        /// </summary>
        /// <returns>An <see cref="T:System.Int64"></see> value that specifies the number of packets per second that are being transmitted through this interface.</returns>
        public abstract long UnicastPacketsSent { get; }
        /// <summary>
        /// Gets the operational status of the interface.
        /// </summary>
        /// <returns>An <see cref="OperationalStatus"></see> enumeration.</returns>
        public abstract OperationalStatus OperationalStatus { get; }
    }
}
