namespace TorriBex.SmartCard.Parser
{
    /// <summary>
    /// Event to indicate when a tag is found when parsing tlv data
    /// </summary>
    public delegate void TagFound(byte[] tag, byte[] data);
}
