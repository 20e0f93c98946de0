using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using TorriBex.Net.NetworkInformation;

namespace TorriBex.Net
{
    /// <summary>
    /// This class holds informations about a network adapter.
    /// </summary>
    public class AdapterInfo
    {
        /// <summary>
        /// Every list is created here and the setters are private, so callers can Add without null
        /// checks and the instances are never replaced.
        /// </summary>
        public AdapterInfo() 
        {
            IPAddresses = new List<IPAddress>();
            DhcpServers = new List<IPAddress>();
            // Gateways and subnet masks stay as text because they are stored as reported, without
            // parsing, so a blank entry is kept as an empty string.
            Gateways = new List<string>();
            SubnetMasks = new List<string>();
        }

        /// <summary>
        /// Physical Address
        /// </summary>
        public MacAddress Address { get; set; }
        /// <summary>
        /// Adapter Name
        /// </summary>
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// Adapter Index
        /// </summary>
        public int Index { get; set; }

        /// <summary>
        /// A new statistics object is built on each call, keyed by Index widened to ulong.
        /// </summary>
        public IPInterfaceStatistics GetIPInterfaceStatistics()
        {
            return new SystemIPInterfaceStatistics((ulong)this.Index);
        }

        /// <summary>
        /// True if this network adapter has DHCP enabled
        /// </summary>
        public bool DhcpEnabled { get; set; }
        /// <summary>
        /// The type of this network adapter
        /// </summary>
        public AdapterType Type { get; set; }
        /// <summary>
        /// List of the IP addresses
        /// </summary>
        public IList<IPAddress> IPAddresses { get; private set; }
        /// <summary>
        /// List of the DHCP servers, if DHCP is enabled
        /// </summary>
        public IList<IPAddress> DhcpServers { get; private set; }
        /// <summary>
        /// List of the gateways
        /// </summary>
        public IList<string> Gateways { get; private set; }
        /// <summary>
        /// List of the subnetmasks
        /// </summary>
        public IList<string> SubnetMasks { get; private set; }
        /// <summary>
        /// True if a Winds server has been configured.
        /// </summary>
        public bool HasWins { get; set; }
        /// <summary>
        /// Primary WINS server
        /// </summary>
        public IPAddress PrimaryWinsServer { get; set; }
        /// <summary>
        /// Secondary WINS server
        /// </summary>
        public IPAddress SecondaryWinsServer { get; set; }
    }
}
