namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for IClass Card  functions
    /// </summary>
    public interface IIClassReader
    {
        /// <summary>
        /// Gets the cards unique serial number
        /// </summary>
        /// <returns>Returns the cards serial number</returns>
        byte[] GetCardSerialNumber();

        /// <summary>
        /// Selects an active book and page that the next ReadBlock and WriteBlock call will use
        /// </summary>
        /// <param name="bookNumber">book number to select</param>
        /// <param name="pageNumber">page number to select</param>
        void Select(byte bookNumber, byte pageNumber);

        /// <summary>
        /// Reads a block from an IClass card
        /// </summary>
        /// <param name="blockNumber">Block number to read</param>
        byte[] ReadBlock(byte blockNumber);

        /// <summary>
        /// Writes a block to an IClass card
        /// </summary>
        /// <param name="blockNumber">block number to write</param>
        /// <param name="data">data to write</param>
        void WriteBlock(byte blockNumber, byte[] data);

        /// <summary>
        /// Authenticate to an IClass Card
        /// </summary>
        /// <param name="keyType">type of key to use</param>
        /// <param name="keyNumber">the number of the key to use</param>
        void Authenticate(byte keyType, byte keyNumber);

    }
}
