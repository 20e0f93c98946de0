namespace TorriBex.Wiegand {
    /// <summary>
    /// Values are protocol codes. None means no checksum is computed.
    /// </summary>
    public enum WiegandAlgorithms : int {
        None = 0x00,
        /// <summary>
        /// CRC-16/CCITT
        /// </summary>
        CRC_A = 0x01,
        /// <summary>
        /// CRC16/X25
        /// </summary>
        CRC_B = 0x02
    }
}
