using System;

namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for reading and using memory cards
    /// </summary>
    public interface IMemoryCardReader
    {
        /// <summary>
        /// Reads data from a memory card
        /// </summary>
        /// <param name="zone">Address zone of the card</param>
        /// <param name="offset">offset to start reading from</param>
        /// <param name="bytes">number of bytes to read</param>
        byte[] ReadMemory(int zone, int offset, int bytes);

        /// <summary>
        /// Writes data to a Memory Card
        /// </summary>
        /// <param name="zone">Address zone of the card</param>
        /// <param name="offset">offset to write to</param>
        /// <param name="data">data to write to the smart card</param>
        /// <param name="dataOffset">offset to begin reading from data src</param>
        /// <param name="dataLength">amount of data to write</param>
        void WriteMemory(int zone, int offset, byte[] data, int dataOffset, int dataLength);
    }
}
