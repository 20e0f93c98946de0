/*
 * Context scopes, backed by int because no underlying type is given.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardScopes
    {
        SCARD_SCOPE_SYSTEM = 0x0002,
        SCARD_SCOPE_TERMINAL = 0x0001,
        SCARD_SCOPE_USER = 0x0000,
    }
}
