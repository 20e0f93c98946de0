namespace TorriBex.Messaging
{
    /// <summary>
    /// Fixed values of the message formats.
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// A Guid element is its 16 bytes.
        /// </summary>
        public const int GuidByteArraySize = 16;

        /// <summary>
        /// Control field value telling the matcher to skip that check.
        /// </summary>
        public const byte SkipControlField = 0;
    }
}
