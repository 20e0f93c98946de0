namespace TorriBex.SmartCard.Parser.CBEFF
{
    /// <summary>
    /// Enumuation that is used by TWIC for image and record types for biometric data
    /// </summary>
    public enum FormatType : ushort
    {
        /// <summary>
        /// Values are explicit, so reordering members is harmless, but editing a number changes
        /// which record code it matches.
        /// </summary>
        FINGERPRINT_IMAGE = 0x401,
        FINGERPRINT_DETAIL = 0x201,
        FACE_IMAGE = 0x501
    }

    /// <summary>
    /// Enumeration defining the format of the biometric image data
    /// </summary>
    public enum ImageDataType : byte
    {
        /// <summary>
        /// Unknown uses 0xFF, the largest byte value, apart from real formats.
        /// </summary>
        Other = 0,
        Jpeg2000 = 1,
        Unknown = 0xFF
    }
}
