using System;

using System.Net;

namespace TorriBex.Net
{
    /// <summary>
    /// Extensions methods of IPAddress class
    /// </summary>
    public static class IPAddressExtensions
    {
        /// <summary>
        /// Convert unsigned integer to a IPAddress
        /// </summary>
        public static IPAddress ToIPAddress(this uint iterator)
        {
            // IPAddress(long) takes the first octet from the lowest byte, so the order is
            // reversed: 0xC0A80001 becomes 0x0100A8C0, which is 192.168.0.1.
            return new IPAddress((long)((iterator & 0xFF000000u) >> 24 | (iterator & 0x00FF0000u) >> 8 |
                                        (iterator & 0x0000FF00u) << 8 | (iterator & 0x000000FFu) << 24));
        }

        /// <summary>
        /// Convert a IPAddress to unsigned integer.
        /// </summary>
        public static uint ToInt(this IPAddress address)
        {
            byte[] ipBuffer = address.GetAddressBytes();
            // The first octet goes in the high byte, the inverse of ToIPAddress; an IPv6 address
            // yields only its first four bytes.
            return (uint)ipBuffer[0] << 24 | (uint)ipBuffer[1] << 16 |
                   (uint)ipBuffer[2] << 8 | ipBuffer[3];
        }

    }
}
