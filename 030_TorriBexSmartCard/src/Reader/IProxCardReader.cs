namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for functions required for Prox Cards
    /// </summary>
    public interface IProxCardReader
    {
        /// <summary>
        /// Reads the numbers stored on the proximity card
        /// </summary>
        string ReadProxData();
    }
}
