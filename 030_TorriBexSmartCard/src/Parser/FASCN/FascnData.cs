namespace TorriBex.SmartCard.Parser.FASCN
{
    /// <summary>
    /// Strongly typed FASCN data
    /// </summary>
    public class FascnData
    {
        /// <summary>
        /// Creates a new FascnData instance
        /// </summary>
        public FascnData()
        { }

        /// <summary>
        /// The raw value of the FASCN
        /// </summary>
        public byte[] RawValue { get; set; }

        #region Individual Data
        /// <summary>
        /// Agency code, 4 digits
        /// </summary>
        public string AgencyIdentifier { get; set; }
        /// <summary>
        /// The system code, 4 digits
        /// </summary>
        public string SystemCode { get; set; }
        /// <summary>
        /// The credential Number, 6 digits
        /// </summary>
        public string CredentialNumber { get; set; }
        /// <summary>
        /// Credential number, 1 digits
        /// </summary>
        public string CredentialSeries { get; set; }
        /// <summary>
        /// Individual/Credential issue, 1 digit
        /// </summary>
        public string IndividualCredentialIssue { get; set; }
        /// <summary>
        /// Person Identifier, 10 digits
        /// </summary>
        public string PersonIdentifier { get; set; }
        /// <summary>
        /// Category Code, 1 digit
        /// </summary>
        public OrganizationCategory OrganizationCategory { get; set; }
        /// <summary>
        /// Organization Code, 4 digits
        /// </summary>
        public string OrganizationalIdentifier { get; set; }
        /// <summary>
        /// The POA Code, 1 digit
        /// </summary>
        public POACodes PersonOrgAssociation { get; set; }
        #endregion
    }
}
