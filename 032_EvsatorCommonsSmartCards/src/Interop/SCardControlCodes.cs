/*
 * Lists the uint I/O control codes for smart-card requests such as power, transmit and attribute
 * access.
 */
using System;

namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardControlCodes : uint
    {
        /// <summary>
        /// Codes from 0x0C400004 to 0x0C400040 step by 4, and 0x0C400034 has no entry.
        /// </summary>
        IOCTL_SMARTCARD_POWER = 0x0C400004,
        IOCTL_SMARTCARD_GET_ATTRIBUTE = 0x0C400008,
        IOCTL_SMARTCARD_SET_ATTRIBUTE = 0x0C40000C,
        IOCTL_SMARTCARD_CONFISCATE = 0x0C400010,
        IOCTL_SMARTCARD_TRANSMIT = 0x0C400014,
        IOCTL_SMARTCARD_EJECT = 0x0C400018,
        IOCTL_SMARTCARD_SWALLOW = 0x0C40001C,
        /// <summary>
        /// With [Obsolete], any reference to this member raises a build warning, and the same holds
        /// for IOCTL_SMARTCARD_WRITE.
        /// </summary>
        [Obsolete]
        IOCTL_SMARTCARD_READ = 0x0C400020,
        [Obsolete]
        IOCTL_SMARTCARD_WRITE = 0x0C400024,
        IOCTL_SMARTCARD_IS_PRESENT = 0x0C400028,
        IOCTL_SMARTCARD_IS_ABSENT = 0x0C40002C,
        IOCTL_SMARTCARD_SET_PROTOCOL = 0x0C400030,
        IOCTL_SMARTCARD_GET_STATE = 0x0C400038,
        IOCTL_SMARTCARD_GET_LAST_ERROR = 0x0C40003C,
        IOCTL_SMARTCARD_GET_PERF_CNTR = 0x0C400040,
        IOCTL_GET_FEATURE_REQUEST = 0x313520,
    }
}
