/*
 * Uses the same values 0 to 2 as SCardDispositions, but has no eject code.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardInitializationTypes : uint
    {
        SCARD_LEAVE_CARD = 0,
        SCARD_RESET_CARD = 1,
        SCARD_UNPOWER_CARD = 2
    }
}
