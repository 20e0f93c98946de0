/*
 * How a connection shares the card with other applications.
 */
namespace Evsator.Commons.SmartCards
{
    public enum CardShareTypes : uint
    {
        Direct = 3,
        Exclusive = 1,
        Shared = 2
    }
}
