using System;

namespace TorriBex.Data.Certificates
{
    /// <summary>
    /// Represents the current status of a certificate
    /// from an SCVP status server.
    /// </summary>
    public class ScvpStatus
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ScvpStatus"/> class.
        /// </summary>
        public ScvpStatus()
        {
        }

        /// <summary>
        /// Gets or sets the certificate revocation status.
        /// Values 1-6 follow the s-expression set defined
        /// by RFC 5912. These results are vendor specific and
        /// cannot be taken as a single source to convey
        /// the status of a certificate that has been
        /// checked against an SCVP authority.
        /// </summary>
        public int? CheckStatus { get; set; }

        /// <summary>
        /// Gets or sets an error message related to specific
        /// 'policy_failure' messages that have no offical
        /// SCVP representation. This property will be empty
        /// if the CheckStatus is set.
        /// </summary>
        public string ValidationError { get; set; }

        /// <summary>
        /// Gets or sets the SSL error that has occured while
        /// retrieving certificate information. This property
        /// will be empty if the CheckStatus is set.
        /// </summary>
        public string SslError { get; set; }

        /// <summary>
        /// Gets or sets the server error that can occur while
        /// retrieving certificate information. This property
        /// will be empty if the CheckStatus is set.
        /// </summary>
        public string ServerError { get; set; }

        /// <summary>
        /// Determines whether the specified SCVP status is valid.
        /// </summary>
        /// <param name="status">The SCVP status.</param>
        /// <returns>
        /// True if the SCVP status is valid; otherwise False.
        /// </returns>
        public static bool IsScvpStatusValid(ScvpStatus status)
        {
            // Unlike the other checks here, a null status throws instead of returning false.
            if (status == null)
            {
                throw new ArgumentNullException("status");
            }

            // Any CheckStatus other than 0 is invalid; a missing CheckStatus is not invalid on its
            // own.
            if (status.CheckStatus.HasValue && (status.CheckStatus.Value != 0))
            {
                return false;
            }

            // Valid only when all three error strings are null or empty; one non-empty error makes
            // the status invalid even when CheckStatus is 0.
            if (string.IsNullOrEmpty(status.ServerError)
                    && string.IsNullOrEmpty(status.SslError)
                    && string.IsNullOrEmpty(status.ValidationError))
            {
                return true;
            }

            return false;
        }
    }
}
