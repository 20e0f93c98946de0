namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;
    using Evsator.Application.Framework;
    using log4net;

    /// <summary>
    /// Provides common data model implementation.
    /// </summary>
    public abstract class BaseDataModel : IDataModel
    {
        private ICardOptions cardOptions;
        private readonly ICardServices cardServices;
        private List<Tlv> tlvs;
        private Container container;
        private CardLayout cardLayout;

        /// <summary>
        /// Unlock the card.
        /// </summary>
        /// <param name="key">The key used to unlock the card.</param>
        /// <returns>One if successful, negative one otherwise.</returns>
        public abstract int Unlock(string key);

        /// <summary>
        /// Select the currently-active container.
        /// </summary>
        /// <param name="container">A container.</param>
        protected abstract void SelectContainer(Container container);

        /// <summary>
        /// Gets or sets the currently-active container.
        /// </summary>
        public Container Container
        {
            get
            {
                return this.container;
            }

            set
            {
                // The reference check skips reselecting, and the card traffic that goes with it,
                // when the same container is set again.
                if ((object)this.container != (object)value)
                {
                    this.container = value;
                    // SelectContainer must populate the TLV list; the debug dump below reads Tlvs,
                    // which throws if no list was ever set.
                    this.SelectContainer(container);

                    if (logger.IsDebugEnabled)
                    {
                        logger.DebugFormat("TLVs for {0}:", container.Name);
                        foreach (Tlv tlv in this.Tlvs)
                        {
                            logger.DebugFormat("{0} -> {1}", Utilities.ToHexString(tlv.Tag), Utilities.ToHexString(tlv.Value));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the card options.
        /// </summary>
        public ICardOptions CardOptions
        {
            get
            {
                return this.cardOptions;
            }

            set
            {
                this.cardOptions = value ?? new DefaultCardOptions();
            }
        }

        /// <summary>
        /// Gets the card services in use.
        /// </summary>
        public ICardServices CardServices
        {
            get
            {
                return this.cardServices;
            }
        }

        /// <summary>
        /// Gets the read-only list of TLVs.
        /// </summary>
        public IList<Tlv> Tlvs
        {
            get
            {
                return tlvs.AsReadOnly();
            }
        }

        /// <summary>
        /// Gets the card layout in use.
        /// </summary>
        public CardLayout CardLayout
        {
            get
            {
                return cardLayout;
            }
        }

        /// <summary>
        /// Initializes a new instance of the BaseDataModel class.
        /// </summary>
        /// <param name="cardServices">Some form of card services object.</param>
        /// <param name="cardLayout">The layout of elements on a card.</param>
        protected BaseDataModel(ICardServices cardServices, CardLayout cardLayout)
        {
            this.cardServices = cardServices;
            this.cardLayout = cardLayout;
        }

        /// <summary>
        /// Get the value of a pre-defined piece of data.
        /// </summary>
        /// <param name="element">The element for which to fetch data.</param>
        /// <returns>The requested data.</returns>
        public object GetValue(Element element)
        {
            // The element's container is selected on demand, so reading elements from different
            // containers in turn reselects each time.
            if (this.container == null || (object)this.container != (object)this.cardLayout.GetElementsContainer(element))
            {
                this.Container = this.cardLayout.GetElementsContainer(element);
            }

            foreach (Tlv tlv in this.Tlvs)
            {
                // The first TLV whose tag matches wins; later duplicates are ignored.
                if (tlv.Tag == element.ID)
                {
                    var result = element.DataConverter.Convert(tlv.Value);
                    // The value is redacted before logging, since elements may hold personal data.
                    logger.DebugFormat("{0} -> {1}", element.Name, Redactor.Redact(result));
                    return result;
                }
            }

            logger.DebugFormat("No match for the requested data element: {0}.", element.Name);
            // A missing tag returns null instead of throwing.
            return null;
        }

        /// <summary>
        /// Do card authentication.
        /// </summary>
        public virtual void Authenticate() { }

        public virtual IDictionary<string, byte[]> ExtraCertificates
        {
            get
            {
                // Default implementation returns an empty dictionary.
                return new Dictionary<string, byte[]>();
            }
        }

        /// <summary>
        /// Set the list of TLVs.
        /// </summary>
        /// <param name="newTlvs">A list of TLVs.</param>
        protected void SetTlvs(IList<Tlv> newTlvs)
        {
            // A copy is taken, so later changes to the caller's list do not affect the model.
            this.tlvs = new List<Tlv>(newTlvs);
        }

        /// <summary>
        /// Set/change the card layout.
        /// </summary>
        /// <param name="newCardLayout">The new card layout.</param>
        protected void ChangeCardLayout(CardLayout newCardLayout)
        {
            this.cardLayout = newCardLayout;
        }

        private static readonly ILog logger = LogManager.GetLogger(typeof(BaseDataModel));
    }
}
