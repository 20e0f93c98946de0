namespace TorriBex.Net.OCSP
{
    /// <summary>
    /// Which OCSP locations of a certificate may be used.
    /// </summary>
    public enum OCSPUrlType
    {
        All,
        HTTP,
        LDAP,
    }
}
