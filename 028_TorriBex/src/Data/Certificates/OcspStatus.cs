using System;

namespace TorriBex.Data.Certificates
{
    /// <summary>
    /// Represents the current status of an certificate from an OCSP status provider.
    /// </summary>
    public class OcspStatus
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="OcspStatus"/> class.
        /// </summary>
        public OcspStatus()
        {
            // Both statuses start as Unknown until a responder result is filled in.
            this.ResponseStatus = OcspResponseStatus.Unknown;
            this.CertificateStatus = OcspCertificateStatus.Unknown;
            this.RevocationReason = null;
            this.RevocationTime = null;
        }

        /// <summary>
        /// Gets or sets the certificate revocation status.
        /// </summary>
        /// <value>
        /// An <see cref="OcspCertificateStatus"/> that determines the revocation status for the given certificate.
        /// </value>
        public OcspCertificateStatus CertificateStatus { get; set; }

        /// <summary>
        /// Determines the current response status as reported by the OCSP responder.
        /// </summary>
        /// <value>
        /// The <see cref="OcspResponseStatus"/> that represents the operational status of the OCSP responder.
        /// </value>
        public OcspResponseStatus ResponseStatus { get; set; }

        /// <summary>
        /// Gets or sets the reason a certificate was revoked, null if not revoked.
        /// </summary>
        public CrlReason? RevocationReason { get; set; }

        /// <summary>
        /// Gets or sets the time the certificate was revoked, null if not revoked.
        /// </summary>
        public DateTime? RevocationTime { get; set; }
    }
}
