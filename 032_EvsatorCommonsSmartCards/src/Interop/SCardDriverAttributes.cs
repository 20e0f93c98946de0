/*
 * Bit flags for reader abilities; for example, 0x3 means the reader both swallows and ejects.
 */
using System;

namespace Evsator.Commons.SmartCards.Interop
{
    [Flags]
    internal enum SCardDriverAttributes : uint
    {
        SCARD_READER_SWALLOWS = 0x00000001,
        SCARD_READER_EJECTS = 0x00000002,
        SCARD_READER_CONFISCATES = 0x00000004
    }
}
