namespace Evsator.Application.Framework
{
	/// <summary>
	/// An enumeration for PACS events.
	/// </summary>
    public enum PACSEvents
    {
        /// <summary>
        /// Values follow declaration order, starting with CertificateManagerRevoked at zero. Append
        /// new events at the end to keep existing numbers stable.
        /// </summary>
        CertificateManagerRevoked,
        CertificateManagerError,
        ReaderMessage,
        FailedValidation,
        PassedValidation,
        CertificateManagerActivated,
        AccessGranted
    }
}
