/*
 * A sequential reader status record packed to 4 bytes; rgbAtr is embedded as 36 inline bytes, and
 * cbAtr gives how many of them are used.
 */
using System;
using System.Runtime.InteropServices;

namespace Evsator.Commons.SmartCards.Interop
{
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    internal struct SCardReaderState
    {
        [MarshalAs(UnmanagedType.LPTStr)]
        internal string szReader;
        internal IntPtr pvUserData;
        internal SCardReaderStates dwCurrentState;
        internal SCardReaderStates dwEventState;
        internal uint cbAtr;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
        internal byte[] rgbAtr;
    }
}
