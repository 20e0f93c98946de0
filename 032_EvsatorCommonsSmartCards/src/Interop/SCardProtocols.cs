/*
 * Bit flags for card protocols; SCARD_PROTOCOL_Tx combines T0 and T1 into 0x3.
 */
using System;

namespace Evsator.Commons.SmartCards.Interop
{
    [Flags]
    internal enum SCardProtocols : uint
    {
        SCARD_PROTOCOL_UNDEFINED = 0x00000000,
        SCARD_PROTOCOL_T0 = 0x00000001,
        SCARD_PROTOCOL_T1 = 0x00000002,
        SCARD_PROTOCOL_RAW = 0x00010000,
        SCARD_PROTOCOL_Tx = (SCARD_PROTOCOL_T0 | SCARD_PROTOCOL_T1),
        SCARD_PROTOCOL_DEFAULT = 0x80000000,
        /// <summary>
        /// OPTIMAL shares the value 0 with UNDEFINED, so the two compare equal.
        /// </summary>
        SCARD_PROTOCOL_OPTIMAL = 0x00000000
    }
}
