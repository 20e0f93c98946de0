/*
 * Holds card-reading options: which card types are enabled, plus nested number-manipulation and
 * key-segment option objects. The Elements getter reconciles the stored list against ten default
 * card types, dropping unknown types and appending missing defaults, so every known type appears
 * at least once. The nested option properties replace null with fresh default objects.
 * DefaultCardOptionsElement is the card-type and disabled-flag pair used for defaults and copies.
 */
using System.Collections.Generic;

namespace Evsator.Application.Framework
{
    public class DefaultCardOptions : ICardOptions
    {
        /// <summary>
        /// Builds a new list of new, enabled elements on every access, so callers may change the
        /// result without altering the defaults.
        /// </summary>
        public static IList<ICardOptionsElement> DefaultCardElements
        {
            get
            {
                return new List<ICardOptionsElement>(new ICardOptionsElement[]
                {
                    new DefaultCardOptionsElement("PIV", false),
                    new DefaultCardOptionsElement("CAC", false),
                    new DefaultCardOptionsElement("DESFIRE.LENEL", false),
                    new DefaultCardOptionsElement("DESFIRE.AMAG.HSE", false),
                    new DefaultCardOptionsElement("DESFIRE.AMAG.PRO", false),
                    new DefaultCardOptionsElement("GSCIS.VM", false),
                    new DefaultCardOptionsElement("GSCIS.FILESYSTEM", false),
                    new DefaultCardOptionsElement("ICLASS", false),
                    new DefaultCardOptionsElement("PROX", false),
                    new DefaultCardOptionsElement("CONTACTLESS-CSN", false)
                });
            }
        }


        public DefaultCardOptions()
        {
            // copy list of default elements
            foreach (ICardOptionsElement cardOptionsElement in DefaultCardElements)
            {
                _Elements.Add(cardOptionsElement);
            }
        }

        /// <summary>
        /// Copies through the setters, so Elements arrives reconciled and the nested options are
        /// shared by reference with other rather than cloned. A null other leaves the field
        /// initialisers, which the Elements getter turns into the full default list.
        /// </summary>
        public DefaultCardOptions(ICardOptions other)
        {
            if (other == null) return;
            this.DefaultManipulateCardNumberOptions = other.DefaultManipulateCardNumberOptions;
            this.Elements = other.Elements;
            this.FascNManipulateCardNumberOptions = other.FascNManipulateCardNumberOptions;
            this.LenelDESFireOptions = other.LenelDESFireOptions;
        }

        /// <summary>
        /// Holds the list exactly as set, possibly with unknown or repeated card types; only the
        /// getter filters it.
        /// </summary>
        ICollection<ICardOptionsElement> _Elements = new List<ICardOptionsElement>();

        /// <summary>
        /// Each read returns fresh elements: first the stored ones whose CardType exactly matches a
        /// default (case-sensitive, stored order, IsDisabled kept), then each missing default in
        /// default order. Stored [PROX disabled, FOO] reads as PROX disabled followed by the other
        /// nine defaults enabled. Editing a returned element does not change this object; assign
        /// Elements to keep changes.
        /// </summary>
        public ICollection<ICardOptionsElement> Elements
        {
            get
            {
                // returns the default elements with valid values overriden
                var elements = new List<ICardOptionsElement>();

                // use providied elements, but only keep the known ones
                foreach (ICardOptionsElement cardElement in this._Elements)
                {
                    bool found = false;
                    foreach (ICardOptionsElement ce in DefaultCardElements)
                    {
                        if (cardElement.CardType == ce.CardType) // found a valid card name
                        {
                            found = true;
                            break;
                        }
                    }
                    
                    if ( found )
                    {
                        // add a copy of the element
                        elements.Add(new DefaultCardOptionsElement(cardElement.CardType, cardElement.IsDisabled));
                    }
                }
                // add back any defaults removed
                foreach (ICardOptionsElement cardElement in DefaultCardElements)
                {
                    bool found = false;
                    foreach (ICardOptionsElement ce in elements)
                    {
                        if (cardElement.CardType == ce.CardType) // found a valid card name
                        {
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        // add a copy of the element
                        elements.Add(new DefaultCardOptionsElement(cardElement.CardType, cardElement.IsDisabled));
                    }
                }

                return elements;
            }
            // Null clears the stored list; otherwise the collection is copied while its elements
            // are kept by reference.
            set
            {
                this._Elements = new List<ICardOptionsElement>();
                if (value != null)
                {
                    this._Elements = new List<ICardOptionsElement>(value);
                }
            }
        }

        ILenelDESFireOptions _LenelDESFireOptions = new DefaultLenelDESFireOptions();

        /// <summary>
        /// Null becomes a new DefaultLenelDESFireOptions, and the two manipulation properties below
        /// likewise turn null into a new ManipulateCardNumberOptions.
        /// </summary>
        public ILenelDESFireOptions LenelDESFireOptions
        {
            get { return _LenelDESFireOptions; }
            set
            {
                if (value == null)
                {
                    value = new DefaultLenelDESFireOptions();
                }

                _LenelDESFireOptions = value;
            }
        }

        IManipulateCardNumberOptions _manipulateCardNumberOptions = new ManipulateCardNumberOptions();
        public IManipulateCardNumberOptions FascNManipulateCardNumberOptions
        {
            get { return _manipulateCardNumberOptions; }
            set { _manipulateCardNumberOptions = value ?? new ManipulateCardNumberOptions(); }
        }

        IManipulateCardNumberOptions _defaultManipulateCardNumberOptions = new ManipulateCardNumberOptions();
        public IManipulateCardNumberOptions DefaultManipulateCardNumberOptions
        {
            get { return _defaultManipulateCardNumberOptions; }
            set { _defaultManipulateCardNumberOptions = value ?? new ManipulateCardNumberOptions(); }
        }
    }

    /// <summary>
    /// The parameterless constructor leaves CardType null and IsDisabled false.
    /// </summary>
    public class DefaultCardOptionsElement : ICardOptionsElement
    {
        public DefaultCardOptionsElement()
        {
        }

        public DefaultCardOptionsElement(string cardType, bool isDisabled)
        {
            _CardType = cardType;
            _IsDisabled = isDisabled;
        }

        string _CardType;
        public string CardType
        {
            get { return _CardType; }
            set { _CardType = value; }
        }

        bool _IsDisabled;
        public bool IsDisabled
        {
            get { return _IsDisabled; }
            set { _IsDisabled = value; }
        }
    }
}
