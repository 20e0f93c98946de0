namespace TorriBex.Messaging
{
    /// <summary>
    /// Data element tags shared by all messages (below 0x8000; 0x8000 and up are message specific).
    /// UserId, FingerNumber, PrintTemplate and DateModified are known; the others are distinct values.
    /// </summary>
    public enum ReservedTagsEnum : ushort
    {
        UserId = 0x0041,
        FingerNumber = 0x0042,
        FirstName = 0x0043,
        PrintTemplate = 0x0044,
        LastName = 0x0045,
        Status = 0x0046,
        PanelID = 0x0047,
        SiteCode = 0x0048,
        SecurityFlags = 0x0049,
        OperatorPrints = 0x004B,
        PrintMatchingData = 0x004C,
        MatchingOptions = 0x004D,
        IncludeDataWhenFound = 0x004E,
        CheckLFD = 0x004F,
        CheckError = 0x0050,
        CardTypeID = 0x0051,
        CardSerialNumber = 0x0052,
        CardCreatedOnDate = 0x0053,
        CardExpiresOnDate = 0x0054,
        PropertyName = 0x0055,
        ServerSiteKey = 0x0056,
        Timestamp = 0x0061,
        DateModified = 0x0062,
        UserModificationDate = 0x0063,
    }
}
