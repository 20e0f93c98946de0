using System.Collections.Generic;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Applet;

namespace TorriBex.SmartCard.Card
{
    /// <summary>
    /// Interface used to describe a card
    /// </summary>
    public interface ICard
    {
        /// <summary>
        /// Gets all the applets on the card
        /// </summary>
        Dictionary<string, IApplet> Applets { get; }

        /// <summary>
        /// Gets if the card is read only or not
        /// </summary>
        bool ReadOnly { get; }

        /// <summary>
        /// Gets if the card applets are selected or not
        /// </summary>
        bool Selected { get; }

        /// <summary>
        /// Gets if the card applets are valid or not
        /// </summary>
        bool Valid { get; }

        /// <summary>
        /// Reads the Card configuration
        /// </summary>
        /// <param name="reader">Reader used in reading the card</param>
        void Read(IReader reader);

        /// <summary>
        /// Reads the card with a Card Holder Verification PIN
        /// </summary>
        /// <param name="reader">Card Reader object</param>
        /// <param name="pin">PIN used in verifying the card holder</param>
        void Read(IReader reader, string pin);

        /// <summary>
        /// Selects all the applets host in the card
        /// </summary>
        void SelectAll();

        /// <summary>
        /// Unselects all the applets hosted in the card
        /// </summary>
        void DeSelectAll();

        /// <summary>
        /// Validates if the applets on the card match the data objects
        /// </summary>
        /// <param name="reader">Smart Card Reader object</param>
        bool Validate(IReader reader);

        /// <summary>
        /// Writes the card configuration
        /// </summary>
        /// <param name="reader">Reader used in writing the card</param>
        void Write(IReader reader);
    }
}
