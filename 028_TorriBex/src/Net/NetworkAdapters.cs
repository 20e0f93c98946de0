/*
 * Lists local network adapters and resolves the MAC addresses of remote hosts. On Windows,
 * GetAdapterInfo has the native adapter query fill an unmanaged buffer, copies its linked adapter
 * records into managed structs, then walks each record's address lists and turns the fixed-size
 * ASCII fields into AdapterInfo objects. On Unix or macOS the same objects are built from the
 * framework's interface list instead. Both paths drop adapters whose MAC address is all zeros. The
 * string overload of FindMacAddress resolves DNS at once, but it sends one ARP request per IPv4
 * address only as the returned sequence is enumerated.
 */
using System.Collections.Generic;
using System.Net;
using System.Runtime.InteropServices;
using TorriBex.Properties;
using System;
using System.Linq;
using System.Text;

namespace TorriBex.Net
{
    /// <summary>
    /// This class will retrieve information about the local network adapters
    /// </summary>
    public class NetworkAdapters
    {
        [StructLayout(LayoutKind.Sequential)]
        private struct IP_ADDRESS_STRING
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] Address;
        }

        /// <summary>
        /// This is one node of a native singly linked list. Next holds the address of the following
        /// node, or zero at the end.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct IP_ADDR_STRING
        {
            public IntPtr Next;
            public IP_ADDRESS_STRING IpAddress;
            public IP_ADDRESS_STRING IpMask;
            public int Context;
        }

        /// <summary>
        /// The sequential layout follows the native adapter record field by field, so
        /// Marshal.PtrToStructure can copy it. The name array is 260 bytes, that is
        /// MaxAdapterNameLength + 4, and the description array is 132 bytes, that is
        /// MaxAdapterDescriptionLength + 4.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct IP_ADAPTER_INFO
        {
            public IntPtr Next;
            public int ComboIndex;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 260)]
            public byte[] AdapterName;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 132)]
            public byte[] AdapterDescription;
            public uint AddressLength;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] Address;
            public int Index;
            public uint Type;
            public uint DhcpEnabled;
            public IntPtr CurrentIpAddress;
            public IP_ADDR_STRING IpAddressList;
            public IP_ADDR_STRING GatewayList;
            public IP_ADDR_STRING DhcpServer;
            public bool HaveWins;
            public IP_ADDR_STRING PrimaryWinsServer;
            public IP_ADDR_STRING SecondaryWinsServer;
            public int LeaseObtained;
            public int LeaseExpires;
        }

        private struct MibIfType
        {
            public const int OTHER = 1;
            public const int ETHERNET = 6;
            public const int TOKENRING = 9;
            public const int FDDI = 15;
            public const int PPP = 23;
            public const int LOOPBACK = 24;
            public const int SLIP = 28;
        }

        const int MaxAdapterDescriptionLength = 128; // arb.
        const int ErrorBufferOverflow = 111; // winerror.h / The data area passed to a system call is too small.
        const int ErrorSuccess = 0;  //  The operation completed successfully.
        const int MaxAdapterNameLength = 256; // arb.
        const int MaxAdapterAddressLength = 8; // arb.

        const string DefaultAdapterName = "DM9CE1";
        const string DefaultMACAddress = "000000000000";

        /// <summary>
        /// Get MAC-Addresses of a destination host
        /// </summary>
        /// <param name="destination">Host name or address of the destination.</param>
        /// <returns>The MAC address for each address of the destination.</returns>
        public static IEnumerable<MacAddress> FindMacAddress(string destination)
        {
            // Get target host IP Address
            IPHostEntry hostEntry = Dns.GetHostEntry(destination);

            // Get IP Address from each answer
            return from a in hostEntry.AddressList
                   where a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork
                   select FindMacAddress(a);
        }

        /// <summary>
        /// Get MAC-Address of a destination address
        /// </summary>
        /// <param name="destination">IPv4 address of the destination.</param>
        /// <returns>The MAC address of the destination.</returns>
        public static MacAddress FindMacAddress(IPAddress destination)
        {
            // Address have to be 4 bytes
            byte[] addressBytes = destination.GetAddressBytes();
            // IPv6 addresses yield 16 bytes and are rejected here. IPv4 addresses always yield 4
            // bytes.
            if (addressBytes.Length > 4) // Are we checking for IPv6?
                throw new NotSupportedException(Resource.DestinationNotForIPv4Exception);

            uint IPAddr = (uint)BitConverter.ToInt32(addressBytes, 0);
            byte[] byteMacAddr = new byte[6];
            // The length starts at the buffer capacity of 6 and is passed by reference, so the
            // call can write back how many bytes it filled.
            uint uiAddrLength = (uint)byteMacAddr.Length;

            // Nothing but a zero return code counts as success here.
            int returnCode = NativeMethods.IPHelper.SendARP(IPAddr, 0, byteMacAddr, ref uiAddrLength);
            if (returnCode != 0)
            {
                // The known codes are checked one by one and each matches at most one branch. Any
                // other code, such as 5, keeps the generic reason, and the reason text is placed
                // into the exception message.
                string reason = Resource.FailureReasonOther;
                if (returnCode == 67) reason = Resource.FailureReasonBadNetName;
                if (returnCode == 111) reason = Resource.FailureReasonBufferOverflow;
                if (returnCode == 31) reason = Resource.FailureReasonGenFailure;
                if (returnCode == 87) reason = Resource.FailureReasonInvalidParameter;
                if (returnCode == 1784) reason = Resource.FailureReasonInvalidUserBuffer;
                if (returnCode == 8470) reason = Resource.FailureReasonNotFound;
                if (returnCode == 8584) reason = Resource.FailureReasonNotSupported;
                throw new Exception(string.Format(Resource.SendARPFailedException,reason));
            }

            // The explicit operator builds the MacAddress from the first six bytes of the buffer.
            return (MacAddress)byteMacAddr;
        }

        /// <summary>
        /// Gets a collection of all local network adapters
        /// </summary>
        /// <returns>The local network adapters that have a MAC address.</returns>
        public static IEnumerable<AdapterInfo> GetAdapterInfo()
        {
            // iphlpapi exists on Windows only; elsewhere the framework's interface list serves.
            if (Environment.OSVersion.Platform == PlatformID.Unix || Environment.OSVersion.Platform == PlatformID.MacOSX)
                return GetManagedAdapterInfo();
            // Only Windows reaches this point. A failed native query throws
            // InvalidOperationException from the private overload called below.
            List<AdapterInfo> result = new List<AdapterInfo>();
            List<IP_ADAPTER_INFO> adaptersInfo;
            GetAdapterInfo(out adaptersInfo);
            foreach (IP_ADAPTER_INFO adapterInfo in adaptersInfo)
            {
                IP_ADAPTER_INFO info = adapterInfo;
                AdapterInfo a = new AdapterInfo();
                // The name is a fixed 260-byte field. NUL bytes become spaces so that Trim removes
                // the padding; the same cleanup is used for every text field below.
                string stringBuffer = Encoding.ASCII.GetString(info.AdapterName, 0, info.AdapterName.Length);
                stringBuffer = stringBuffer.Replace('\0', ' ');
                stringBuffer = stringBuffer.Trim();
                a.Name = stringBuffer;
                a.Index = info.Index;
                // The native type number is cast unchanged into AdapterType.
                a.Type = (AdapterType)(info.Type);
                a.Address = (MacAddress)info.Address;
                // An all-zero address formats as "00:00:00:00:00:00", which is the same text as
                // Empty, so such an adapter is skipped entirely. The MacAddress takes only the
                // first 6 of the 8 address bytes.
                if ((string)a.Address != MacAddress.Empty)
                {
                    // IP Addresses
                    // Get the ip address list and add all of them to the address collection
                    IList<IP_ADDR_STRING> ifss = GeIP_ADDR_STRINGs(info.IpAddressList);
                    // The list holds the embedded head entry first, then every entry reached
                    // through Next.
                    foreach (IP_ADDR_STRING x in ifss)
                    {
                        stringBuffer = Encoding.ASCII.GetString(x.IpAddress.Address, 0, x.IpAddress.Address.Length);
                        stringBuffer = stringBuffer.Replace('\0', ' ');
                        stringBuffer = stringBuffer.Trim();
                        // An entry that IPAddress.Parse rejects, such as a blank one, is dropped
                        // silently. Its mask is still added, so IPAddresses and SubnetMasks can
                        // end up with different counts and shifted index pairs.
                        try
                        {
                            a.IPAddresses.Add(IPAddress.Parse(stringBuffer));
                        }
                        catch { }
                        // The mask is stored as trimmed text and is not parsed.
                        stringBuffer = Encoding.ASCII.GetString(x.IpMask.Address, 0, x.IpMask.Address.Length);
                        stringBuffer = stringBuffer.Replace('\0', ' ');
                        stringBuffer = stringBuffer.Trim();
                        try
                        {
                            a.SubnetMasks.Add(stringBuffer);
                        }
                        catch { }
                    }
                    // DHCP
                    a.DhcpEnabled = !(info.DhcpEnabled == 0);
                    // Any nonzero native flag means DHCP is on. The DHCP server list is read only
                    // in that case, so DhcpServers stays empty otherwise.
                    if (a.DhcpEnabled == true)
                    {
                        ifss = GeIP_ADDR_STRINGs(info.DhcpServer);
                        foreach (IP_ADDR_STRING x in ifss)
                        {
                            stringBuffer = Encoding.ASCII.GetString(x.IpAddress.Address, 0, x.IpAddress.Address.Length);
                            stringBuffer = stringBuffer.Replace('\0', ' ');
                            stringBuffer = stringBuffer.Trim();
                            try
                            {
                                a.DhcpServers.Add(IPAddress.Parse(stringBuffer));
                            }
                            catch { }
                        }
                    }
                    // Gateway
                    ifss = GeIP_ADDR_STRINGs(info.GatewayList);
                    // Gateways are stored as text without parsing. The head entry is always read,
                    // so an adapter with a blank first entry contributes an empty string.
                    foreach (IP_ADDR_STRING x in ifss)
                    {
                        stringBuffer = Encoding.ASCII.GetString(x.IpAddress.Address, 0, x.IpAddress.Address.Length);
                        stringBuffer = stringBuffer.Replace('\0', ' ');
                        stringBuffer = stringBuffer.Trim();
                        a.Gateways.Add(stringBuffer);
                    }
                    // WINS
                    a.HasWins = info.HaveWins;
                    // Only the head entry of each WINS list is read; their Next pointers are not
                    // followed.
                    if (a.HasWins == true)
                    {
                        stringBuffer = Encoding.ASCII.GetString(info.PrimaryWinsServer.IpAddress.Address, 0, info.PrimaryWinsServer.IpAddress.Address.Length);
                        stringBuffer = stringBuffer.Replace('\0', ' ');
                        stringBuffer = stringBuffer.Trim();
                        try
                        {
                            // If parsing fails, PrimaryWinsServer stays null.
                            a.PrimaryWinsServer = IPAddress.Parse(stringBuffer);
                        }
                        catch { }
                        stringBuffer = Encoding.ASCII.GetString(info.SecondaryWinsServer.IpAddress.Address, 0, info.SecondaryWinsServer.IpAddress.Address.Length);
                        stringBuffer = stringBuffer.Replace('\0', ' ');
                        stringBuffer = stringBuffer.Trim();
                        try
                        {
                            // If parsing fails, SecondaryWinsServer stays null.
                            a.SecondaryWinsServer = IPAddress.Parse(stringBuffer);
                        }
                        catch { }
                    }
                    // Description
                    stringBuffer = Encoding.ASCII.GetString(info.AdapterDescription, 0, info.AdapterDescription.Length);
                    stringBuffer = stringBuffer.Replace('\0', ' ');
                    stringBuffer = stringBuffer.Trim();
                    a.Description = stringBuffer;
                    // Only adapters with a nonzero MAC address reach this point.
                    result.Add(a);
                }
            }
            return result;
        }

        /// <summary>
        /// The adapters with a MAC address from System.Net.NetworkInformation, those that are up
        /// first. Interface types share iphlpapi's numbers.
        /// </summary>
        private static IEnumerable<AdapterInfo> GetManagedAdapterInfo()
        {
            List<AdapterInfo> result = new List<AdapterInfo>();
            // OrderBy is stable, so interfaces that are up keep their relative order ahead of the
            // rest. MacAddress.Default takes the first Ethernet entry, so it prefers an interface
            // that is up.
            var interfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                .OrderBy(x => x.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up ? 0 : 1);
            foreach (var nic in interfaces)
            {
                byte[] mac = nic.GetPhysicalAddress().GetAddressBytes();
                // Addresses that are not 6 bytes long, such as an empty loopback address, are
                // skipped, and so are all-zero ones, as on the native path.
                if (mac.Length != 6 || mac.All(x => x == 0))
                    continue;

                AdapterInfo a = new AdapterInfo();
                a.Name = nic.Name;
                a.Description = nic.Description;
                // Index, DhcpEnabled, DhcpServers and the WINS fields are not filled on this path,
                // so Index stays 0 for GetIPInterfaceStatistics.
                a.Type = (AdapterType)(int)nic.NetworkInterfaceType;
                a.Address = new MacAddress(mac);
                var properties = nic.GetIPProperties();
                // Only IPv4 unicast addresses are kept.
                foreach (var unicast in properties.UnicastAddresses.Where(x => x.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork))
                {
                    a.IPAddresses.Add(unicast.Address);
                    // An empty string stands in when IPv4Mask is null, so each address keeps a
                    // mask at the same index.
                    a.SubnetMasks.Add(unicast.IPv4Mask != null ? unicast.IPv4Mask.ToString() : string.Empty);
                }
                foreach (var gateway in properties.GatewayAddresses)
                {
                    // No address-family filter applies here, so IPv6 gateways appear as text as
                    // well.
                    a.Gateways.Add(gateway.Address.ToString());
                }
                result.Add(a);
            }
            return result;
        }

        /// <summary>
        /// The head entry is a struct held inline rather than a pointer, so it is put in front of
        /// the nodes collected from its Next chain.
        /// </summary>
        private static IList<IP_ADDR_STRING> GeIP_ADDR_STRINGs(IP_ADDR_STRING item)
        {
            IList<IP_ADDR_STRING> result = GeIP_ADDR_STRINGs(item.Next);
            result.Insert(0, item);
            return result;
        }

        /// <summary>
        /// Node addresses are followed until a zero Next. A zero start gives an empty list.
        /// </summary>
        private static IList<IP_ADDR_STRING> GeIP_ADDR_STRINGs(IntPtr address)
        {
            List<IP_ADDR_STRING> ifss = new List<IP_ADDR_STRING>();
            while (address != IntPtr.Zero)
            {
                IP_ADDR_STRING ifs = GetIP_ADDR_STRING(address);
                address = ifs.Next;
                ifss.Add(ifs);
            }
            return ifss;
        }

        private static IP_ADDR_STRING GetIP_ADDR_STRING(IntPtr address)
        {
            IP_ADDR_STRING result = new IP_ADDR_STRING();
            Int32 length = Marshal.SizeOf(typeof(IP_ADDR_STRING));
            // PtrToStructure copies the native bytes into a new managed struct, Next pointer
            // included.
            result = (IP_ADDR_STRING)Marshal.PtrToStructure(address, typeof(IP_ADDR_STRING));
            return result;
        }

        /// <summary>
        /// The native query is made at most twice: first with a buffer for one record, then, if
        /// that call fails for any reason, with a buffer of the size it reported.
        /// </summary>
        private static bool GetAdapterInfo(out List<IP_ADAPTER_INFO> adaptersInfo)
        {
            bool result = false;
            // The first try fits exactly one record. With three adapters this call reports the
            // larger length needed, and the second call fills that space.
            long outBufferLen = Marshal.SizeOf(typeof(IP_ADAPTER_INFO));
            IntPtr pAdapterInfo = Marshal.AllocHGlobal((int)outBufferLen);
            adaptersInfo = new List<IP_ADAPTER_INFO>();
            int rerult = NativeMethods.IPHelper.GetAdaptersInfo(pAdapterInfo, ref outBufferLen);
            if (rerult != NetworkAdapters.ErrorSuccess)
            {
                // ReAllocHGlobal can move the block, so the returned pointer replaces the old one.
                pAdapterInfo = Marshal.ReAllocHGlobal(pAdapterInfo, new IntPtr(outBufferLen));
                rerult = NativeMethods.IPHelper.GetAdaptersInfo(pAdapterInfo, ref outBufferLen);
            }
            if (rerult == NetworkAdapters.ErrorSuccess)
            {
                IntPtr pEntry = pAdapterInfo;
                // After a successful call the first record is always read. Records follow their
                // Next links until zero, in the order the native list gives them.
                do
                {
                    IP_ADAPTER_INFO ai = (IP_ADAPTER_INFO)Marshal.PtrToStructure(pEntry, typeof(IP_ADAPTER_INFO));
                    adaptersInfo.Add(ai);
                    pEntry = ai.Next;

                } while (pEntry != IntPtr.Zero);

                // The unmanaged buffer is freed on success as well as on failure.
                Marshal.FreeHGlobal(pAdapterInfo);
            }
            else
            {
                Marshal.FreeHGlobal(pAdapterInfo);
                // The exception message includes the native return code.
                throw new InvalidOperationException(string.Format(Resource.AdaptersInfoGetFailedException, rerult));
            }
            return result;
        }
    }
}
