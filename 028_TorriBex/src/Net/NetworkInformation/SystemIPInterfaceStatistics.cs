using System;
using System.Net.NetworkInformation;

namespace TorriBex.Net.NetworkInformation
{
    /// <summary>
    /// IP statistics of one interface, read once through iphlpapi GetIfEntry (a MIB_IFROW).
    /// </summary>
    public class SystemIPInterfaceStatistics : IPInterfaceStatistics
    {
        private const int RowSize = 860;
        private const int IndexOffset = 512;
        private const int OperStatusOffset = 544;
        private const int InOctetsOffset = 552;
        private readonly byte[] row = new byte[RowSize];

        public SystemIPInterfaceStatistics(ulong index)
        {
            BitConverter.GetBytes((uint)index).CopyTo(row, IndexOffset);
            int size = RowSize;
            int result = NativeMethods.IPHelper.GetIfEntry(row, ref size);
            if (result != 0)
                throw new NetworkInformationException(result);
        }

        private long Counter(int field)
        {
            return BitConverter.ToUInt32(row, InOctetsOffset + (field * 4));
        }

        public override long BytesReceived { get { return Counter(0); } }
        public override long UnicastPacketsReceived { get { return Counter(1); } }
        public override long NonUnicastPacketsReceived { get { return Counter(2); } }
        public override long IncomingPacketsDiscarded { get { return Counter(3); } }
        public override long IncomingPacketsWithErrors { get { return Counter(4); } }
        public override long IncomingUnknownProtocolPackets { get { return Counter(5); } }
        public override long BytesSent { get { return Counter(6); } }
        public override long UnicastPacketsSent { get { return Counter(7); } }
        public override long NonUnicastPacketsSent { get { return Counter(8); } }
        public override long OutgoingPacketsDiscarded { get { return Counter(9); } }
        public override long OutgoingPacketsWithErrors { get { return Counter(10); } }
        public override long OutputQueueLength { get { return Counter(11); } }

        /// <summary>
        /// MIB_IF_OPER_STATUS: 4 connected and 5 operational are up; 0 to 2 are down.
        /// </summary>
        public override OperationalStatus OperationalStatus
        {
            get
            {
                uint status = BitConverter.ToUInt32(row, OperStatusOffset);
                if (status >= 4) return OperationalStatus.Up;
                if (status == 3) return OperationalStatus.Dormant;
                return OperationalStatus.Down;
            }
        }
    }
}
