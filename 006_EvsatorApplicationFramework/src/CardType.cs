namespace Evsator.Application.Framework {
    public enum CardType {
        PIV = 0,
        GSC = 1,
        CAC = 2,
        TWIC = 3,
        PIVI = 4,		// PIV Interoperable HSPD-12 Card
        CIV = 5,		// Personal Identity Verification - Interoperable Card
        Undetermined = 6,	// The card's data doesn't tell its type

        // Other spellings of the types above, as the smart-card library and its callers write them
        PivI = PIVI,
        PIV_I = PIVI,
        PIVII = PIVI,
        PUIV = PIVI,
        Twic = TWIC,

        // Card Discovery Bits - PLUS Server will not send these type to the PACS
        // May be usefull to understand card readers features limitations
        CONTACTLESS = int.MaxValue - 4, // = 2147483643
        ICLASS = int.MaxValue - 3, // = 2147483644
        DESFIRE = int.MaxValue - 2, // = 2147483645
        PROX = int.MaxValue - 1, // = 2147483646
        ANY = PROX + 1, // = 2147483647	
    }
}
