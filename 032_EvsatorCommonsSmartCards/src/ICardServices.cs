/*
 * Exposes the single ICard that a service works with.
 */
namespace Evsator.Commons.SmartCards {

    public interface ICardServices {

        ICard Card { get; }
    }
}
