namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for using Mifare DESFire Cards
    /// </summary>
    public interface IMifareDESFireReader
    {
        /// <summary>
        /// Gets the cards unique serial number
        /// </summary>
        /// <returns>Returns the cards serial number</returns>
        byte[] GetCardSerialNumber();
    }
}
