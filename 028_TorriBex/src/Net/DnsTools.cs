/*
 * Resolves the local host's own name through DNS and returns only its IPv4 addresses.
 */
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Net
{
    public static class DnsTools
    {
        #region Public static methods
        public static IEnumerable<IPAddress> GetIPAddresses()
        {
            IPAddress[] host = Dns.GetHostEntry(Dns.GetHostName()).AddressList;
            // Enum names are compared as text, and the filter runs lazily over the resolved array.
            IEnumerable<IPAddress> ipAddresses = from ad in host
			        where ad.AddressFamily.ToString() == ProtocolFamily.InterNetwork.ToString()
			        select ad;
            return ipAddresses;
        }

        #endregion
    }
}
