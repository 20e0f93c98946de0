/*
 * Minor codes for power requests: power down, cold reset and warm reset.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardIoctlPowerMinorCodes : uint
    {
        SCARD_POWER_DOWN = 0,
        SCARD_COLD_RESET = 1,
        SCARD_WARM_RESET = 2,
    }
}
