using System;

namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for using Mifare Standard cards
    /// </summary>
    public interface IMifareStandardReader
    {
        /// <summary>
        /// Authenticates a card with its keys to the card
        /// </summary>
        /// <param name="keyNumber">the key number to load into</param>
        /// <param name="keyType">the key type to load into</param>
        /// <param name="address">address of key</param>
        void Authenticate(byte keyNumber, byte keyType, UInt16 address);

        /// <summary>
        /// Gets the cards unique serial number
        /// </summary>
        /// <returns>Returns the cards serial number</returns>
        byte[] GetCardSerialNumber();

        /// <summary>
        /// puts a key into memory of the mifare card
        /// </summary>
        /// <param name="keyNumber">the number of the key to use</param>
        /// <param name="keyType">the key type to be used</param>
        /// <param name="key">the key to be loaded</param>
        void LoadKey(byte keyNumber, byte keyType, byte[] key);

        /// <summary>
        /// Reads a block from the mifare card
        /// </summary>
        /// <param name="address">address of the block to be read</param>
        /// <returns>16 bytes from the card</returns>
        byte[] ReadBlock(UInt16 address);

        /// <summary>
        ///  Writes a block to the mifare card
        /// </summary>
        /// <param name="address">address of the block to be written</param>
        /// <param name="data">the data to bwritten to the block</param>
        void WriteBlock(UInt16 address, byte[] data);
    }
}
