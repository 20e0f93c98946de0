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
        AccessGranted,

        // Other spellings of the events above, as the configuration forms and the PACS controller
        // write them. An event-log message is a reader message; its successful or granted ones are
        // access-granted messages.
        CredentialRevoked = CertificateManagerRevoked,
        CredentialValidationError = CertificateManagerError,
        CardValidationFailed = FailedValidation,
        CardValidation = PassedValidation,
        CredentialActivated = CertificateManagerActivated,
        AccessGrantedMessage = AccessGranted,
        EventLogMessage = ReaderMessage,
        EventLogNotificationSucces = AccessGranted
    }
}
