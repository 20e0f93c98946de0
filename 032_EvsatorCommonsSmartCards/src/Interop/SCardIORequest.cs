/*
 * Sequential layout with Pack = 4 places the two 4-byte fields in an 8-byte header.
 */
using System.Runtime.InteropServices;

namespace Evsator.Commons.SmartCards.Interop
{
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    internal struct SCardIORequest
    {
        internal SCardProtocols dwProtocol;
        internal uint cbPciLength;
    }
}
