using System;

namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for card readers
    /// </summary>
    public interface IReader : IDisposable
    {
        /// <summary>
        /// indicates if reader is opened
        /// </summary>
        bool IsOpen { get; }

        /// <summary>
        /// The readers friendly name, recommended to be a computer friendly name
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Open a smart card reader
        /// </summary>
        void Open();

        /// <summary>
        /// Close a smart card reader
        /// </summary>
        void Close();

        /// <summary>
        /// Indicates if a card is present in the reader
        /// </summary>
        /// <returns>true if a card is present</returns>
        bool CardPresent();

        /// <summary>
        /// Exchanges APDU with smart card
        /// </summary>
        /// <param name="command">Command to be sent to the card</param>
        byte[] ExchangeAPDU(byte[] command);

        /// <summary>
        /// Power on a smart card
        /// </summary>
        /// <returns>Return the ATR</returns>
        byte[] PowerOnCard();

        /// <summary>
        ///  Power off a smart card
        /// </summary>
        void PowerOffCard();
    }
}
