/*
 * Flags for a reader's status bits, combined with bitwise OR; for example, 0x120 means PRESENT
 * together with INUSE.
 */
using System;

namespace Evsator.Commons.SmartCards.Interop
{
    [Flags]
    internal enum SCardReaderStates : uint
    {
        /// <summary>
        /// Its value is zero, so HasFlag(SCARD_STATE_UNAWARE) returns true for every value.
        /// </summary>
        SCARD_STATE_UNAWARE = 0x00000000,
        SCARD_STATE_IGNORE = 0x00000001,
        SCARD_STATE_CHANGED = 0x00000002,
        SCARD_STATE_UNKNOWN = 0x00000004,
        SCARD_STATE_UNAVAILABLE = 0x00000008,
        SCARD_STATE_EMPTY = 0x00000010,
        SCARD_STATE_PRESENT = 0x00000020,
        SCARD_STATE_ATRMATCH = 0x00000040,
        SCARD_STATE_EXCLUSIVE = 0x00000080,
        SCARD_STATE_INUSE = 0x00000100,
        SCARD_STATE_MUTE = 0x00000200,
        SCARD_STATE_UNPOWERED = 0x00000400,
    }
}
