using System.Collections.Generic;
using System.Linq;
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Applet
{
    /// <summary>
    /// Defines the interface for Applets
    /// </summary>
    public interface IApplet
    {
        /// <summary>
        /// Gets the containers hosted by the card
        /// </summary>
        Dictionary<string, IContainer> Containers { get; }

        /// <summary>
        /// Gets if applet is read only or not
        /// </summary>
        bool ReadOnly { get; }

        /// <summary>
        /// Gets if applet is selected or not
        /// </summary>
        bool Selected { get; }

        /// <summary>
        /// Gets if applet is valid or not
        /// </summary>
        bool Valid { get; }

        /// <summary>
        /// Authenticates the application with its Security domain
        /// </summary>
        /// <param name="reader">Reader object</param>
        /// <param name="pin">PIN object</param>
        void PresentPIN(IReader reader, string pin);

        /// <summary>
        /// Reads the applet from the smart card
        /// </summary>
        /// <param name="reader">smart card reader object</param>
        void Read(IReader reader);

        /// <summary>
        /// Reads the applet from the smart card with a Card Holder Verification PIN
        /// </summary>
        /// <param name="reader">Smart Card reader object</param>
        /// <param name="pin">PIN used in verifying the card holder</param>
        void Read(IReader reader, string pin);

        /// <summary>
        /// Selects all the containers host in the applet
        /// </summary>
        void SelectAll();

        /// <summary>
        /// Unselects all the containers hosted in the applet
        /// </summary>
        void DeSelectAll();

        /// <summary>
        /// Validates if the applet on the card matches data object
        /// </summary>
        /// <param name="reader">Smart Card Reader object</param>
        bool Validate(IReader reader);

        /// <summary>
        /// Writes only the selected aplete objects to card
        /// </summary>
        /// <param name="reader">smart card reader object</param>
        void Write(IReader reader);
    }
}
