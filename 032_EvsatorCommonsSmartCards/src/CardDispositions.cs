/*
 * Actions on the card when a connection or transaction ends, used by ICard.Disconnect and
 * EndTransaction.
 */
namespace Evsator.Commons.SmartCards
{
    public enum CardDispositions : uint
    {
        Eject = 3,
        Leave = 0,
        Reset = 1,
        Unpower = 2
    }
}
