namespace TorriBex.Net.RS485
{
    /// <summary>
    /// ASCII control characters that frame RS485 bus messages.
    /// </summary>
    public enum RS485ControlChars : byte
    {
        STX = 0x02,
        ETX = 0x03,
        EOT = 0x04,
        ENQ = 0x05,
        ACK = 0x06,
        DLE = 0x10,
        NAK = 0x15,
    }
}
