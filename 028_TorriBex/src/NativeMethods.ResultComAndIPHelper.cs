/*
 * Sorts integer result codes by their sign, and declares three IP Helper library entry points that
 * NetworkAdapters calls to list adapters and resolve MAC addresses.
 */
using System;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace TorriBex
{
    internal static partial class NativeMethods
    {
        public partial class ResultCom
        {
            public static bool Succeeded(int result)
            {
                // Any non-negative code, zero included, counts as success; Failed is the exact
                // complement.
                return result >= 0;
            }

            public static bool Failed(int result)
            {
                return result < 0;
            }
        }

        internal static class IPHelper
        {
            [DllImport(IPHelperApi, SetLastError = true)]
            internal static extern int GetIfEntry(byte[] ip, ref int size);

            [DllImport(IPHelperApi)]
            internal static extern int SendARP(uint destIp, uint srcIP, byte[] macAddr, ref uint physicalAddrLen);

            [DllImport(IPHelperApi)]
            internal static extern int GetAdaptersInfo(IntPtr adapterInfoPointer, ref long outputBufferLength);
        }
    }
}
