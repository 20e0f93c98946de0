/*
 * Context scopes. CardContext casts them straight to SCardScopes, so the values must match.
 */
namespace Evsator.Commons.SmartCards
{
    public enum CardScopes : uint
    {
        System = 2,
        Terminal = 1,
        User = 0
    }
}
