using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.ContactlessCard
{
    /// <summary>
    /// Defines the interface for ContactlessCards
    /// </summary>
    public interface IContactlessCard
    {
        /// <summary>
        /// Gets whether card has been validated
        /// </summary>
        bool Valid { get; }

        /// <summary>
        /// Reads the card data
        /// </summary>
        /// <param name="reader">smart card reader object</param>
        void Read(IReader reader);

        /// <summary>
        /// Reads the card with a Card Holder Verification PIN
        /// </summary>
        /// <param name="reader">Smart Card reader object</param>
        void Read(IReader reader, byte[] pin);

        /// <summary>
        /// Validates if the card data matches data object
        /// </summary>
        /// <param name="reader">Smart Card Reader object</param>
        bool Validate(IReader reader);

        /// <summary>
        /// Writes the card data
        /// </summary>
        /// <param name="reader">smart card reader object</param>
        void Write(IReader reader);



    }
}
