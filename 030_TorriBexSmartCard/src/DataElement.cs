namespace TorriBex.SmartCard
{
    /// <summary>
    /// Data Element Enumuration Used for testing for smart card data
    /// </summary>
    public enum DataElement
    {
        /// <summary>
        /// Values follow declaration order; inserting or reordering members shifts every later
        /// value.
        /// </summary>
        FASCN, 
        OrganizationalIdentifier, 
        DUNS, 
        GUID, 
        ExpirationDate, 
        AuthenticationKeyMap, 
        IssuerAsymmetricSignature, 
        ErrorDetectionCode
    }
}
