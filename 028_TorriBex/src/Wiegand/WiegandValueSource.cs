namespace TorriBex.Wiegand {
    /// <summary>
    /// Keys that a field section's ValueSource matches against. The string values, not the constant
    /// names, are what get compared, so PanelID still maps to "PanelId" and renaming a value breaks
    /// stored templates.
    /// </summary>
    public static class WiegandValueSource {
        /// <summary>
        /// An 8-byte HEX string suitable for encoding
        /// </summary>
        public const string UserId = "UserId";
        /// <summary>
        /// The ID of the SEC-1000 or M5 that received the credential.
        /// </summary>
        public const string PanelID = "PanelId";       
        /// <summary>
        /// The ID of the person's organzation in FASC-N. (In combination with a SystemCode, this specifies a unique organization.)
        /// </summary>
        public const string AgencyCode = "AgencyCode";
        /// <summary>
        /// Represents the card holder's facility code, which can be organization or installation based
        /// </summary>
        public const string FacilityCode = "FacilityCode";
        /// <summary>
        /// Physical format: A uint32 HEX string of the physical chip serial number.    
        /// FASC-N and UPkI: Use FASCN/UPKI.CredentialNumber, even if serial number is on card.
        /// </summary>
        public const string CardSerialNumber = "CSN";

        /// <summary>
        /// The card's expiration date in YYMMDD format. (i.e. 130521 = May 21, 2013) FASCN, UPKI and templates only.
        /// </summary>
        public const string CardExpiration = "CardExpiration";

        /// <summary>
        /// No description is given for this key; its value format is defined wherever form data is
        /// filled.
        /// </summary>
        public const string EventId = "EventId";

        /// <summary>
        /// FASC-N keys are prefixed with "FASCN_" so they never collide with the top-level keys,
        /// such as AgencyCode, that share a name. Raw selects the whole undecoded FASC-N rather
        /// than a single decoded field.
        /// </summary>
        public static class FASCN {
            public const string Raw = "FASCN";
            /// <summary>
            /// A (usually) single digit number representing the Agency that issued the credential.
            /// </summary>
            public const string OrganizationCategory = "FASCN_OrganizationCategory";
            /// <summary>
            /// Indicates if the individual is an employee, volunteer, essential personal, contractor or affiliate.
            /// </summary>
            public const string PersonOrgAssociation = "FASCN_PersonOrgAssociation";
            /// <summary>
            /// A decoded FASC-N string containing an ID number for the individual's Agency
            /// </summary>
            public const string AgencyCode = "FASCN_AgencyCode";
            /// <summary>
            /// A decoded FASC-N string containing an ID number for the individual's subagency
            /// </summary>
            public const string SystemCode = "FASCN_SystemCode";
            /// <summary>
            /// A decoded FASC-N string containing an ID number for the individual's card
            /// </summary>
            public const string CredentialNumber = "FASCN_CredentialNumber";
            /// <summary>
            /// A decoded FASC-N string used to differentiate credential numbers in the same agency/subagency
            /// </summary>
            public const string CredentialSeries = "FASCN_CredentialSeries";
            /// <summary>
            /// A decoded FASC-N string used to differentiate credential numbers in the same agency/subagency/series.
            /// </summary>
            public const string IndividualCredentialIssue = "FASCN_IndividualCredentialIssue";
            /// <summary>
            /// A decoded FASC-N string representing a unique individual.
            /// </summary>
            public const string PersonIdentifier = "FASCN_PersonIdentifier";
            /// <summary>
            /// A decoded FASC-N string representing an agency.
            /// </summary>
            public const string OrganizationalIdentifier = "FASCN_OrganizationalIdentifier";
        }
    }
}
