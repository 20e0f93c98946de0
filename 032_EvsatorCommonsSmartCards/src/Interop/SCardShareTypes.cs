/*
 * Connection sharing modes as uint codes 1 to 3.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardShareTypes : uint
    {
        SCARD_SHARE_DIRECT = 0x00000003,
        SCARD_SHARE_EXCLUSIVE = 0x00000001,
        SCARD_SHARE_SHARED = 0x00000002,
    }
}
