namespace TorriBex.Data.Certificates
{
    /// <summary>
    /// Result of a certificate validation that a server sends to a device.
    /// </summary>
    public enum CertificateValidationResult
    {
        Unknown = 0,
        None = 1,
        ValidCertificate = 2,
        InvalidCertificate = 3,
        ServerProcessingMessage = 4,
    }

    /// <summary>
    /// Store a certificate belongs to.
    /// </summary>
    public enum CertStore
    {
        Root,
        Personal,
        Intermediate,
    }

    /// <summary>
    /// Revocation reasons (RFC 5280 CRLReason), plus Unknown when the responder gives none.
    /// </summary>
    public enum CrlReason
    {
        Unspecified = 0,
        KeyCompromise = 1,
        CACompromise = 2,
        AffiliationChanged = 3,
        Superseded = 4,
        CessationOfOperation = 5,
        CertificateHold = 6,
        RemoveFromCrl = 8,
        PrivilegeWithdrawn = 9,
        AACompromise = 10,
        Unknown = -1,
    }

    /// <summary>
    /// Revocation status of a certificate reported by an OCSP responder.
    /// </summary>
    public enum OcspCertificateStatus
    {
        Good = 0,
        Revoked = 1,
        Unknown = 2,
    }

    /// <summary>
    /// OCSP response status (RFC 6960), plus Unknown when no response was had.
    /// </summary>
    public enum OcspResponseStatus
    {
        Successful = 0,
        MalformedRequest = 1,
        InternalError = 2,
        TryLater = 3,
        SignatureRequired = 5,
        Unauthorized = 6,
        Unknown = -1,
    }
}
