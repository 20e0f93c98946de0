/*
 * Card disposition codes 0 to 3; the order they are declared in differs from their numeric order.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardDispositions : uint
    {
        SCARD_EJECT_CARD = 3,
        SCARD_LEAVE_CARD = 0,
        SCARD_RESET_CARD = 1,
        SCARD_UNPOWER_CARD = 2,
    }
}
