/*
 * Declares card handling options: a list of per-card-type disabled flags, Lenel DESFire key
 * segments, and card number rewriting rules for FASC-N and default cards.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Evsator.Application.Framework
{
    public interface ICardOptions
    {
        ICollection<ICardOptionsElement> Elements { get; set; }

        ILenelDESFireOptions LenelDESFireOptions { get; set; }

        IManipulateCardNumberOptions FascNManipulateCardNumberOptions { get; set; }
        
        IManipulateCardNumberOptions DefaultManipulateCardNumberOptions { get; set; }
    }

    public interface ICardOptionsElement
    {
        string CardType { get; set; }
        bool IsDisabled { get; set; }
    }

}
