/*
 * Lists the capabilities a PACS connector can report, as thirty members numbered implicitly 0
 * through 29, followed by fourteen aliases that each reuse one of those numbers, so a capability
 * parsed by any of its names compares equal to its primary member.
 */
namespace Evsator.Application.Framework
{
	/// <summary>
	/// The capabilities a PACS connector may support.
	/// </summary>
	public enum PacsCapability
	{
		/// <summary>
		/// Numbering follows declaration order, so adding a member anywhere but after
		/// CanSendReaderMessageEvent shifts every later value and the aliases that point at them.
		/// </summary>
		CanActivateCredential,
		CanAssignAccessRights,
		CanAssignAccessRightsDuringRegistration,
		CanAssignUDFsDuringRegistration,
		CanDeactivateCredential,
		CanDeleteAccessRights,
		CanDeleteCredential,
		CanDeployToPACS,
		CanDeployToRemoteSystem,
		CanImportAccessRights,
		CanImportCredentialAccessRightAssignments,
		CanImportCredentialData,
		CanImportCredentialPhoto,
		CanImportCredentialStatus,
		CanImportCredentialUDFAssignments,
		CanImportIncrementally,
		CanImportLegacyCredentials,
		CanImportPIVICredentials,
		CanLookupCardholderUsingCardID,
		CanLookupCardholderUsingEmployeeID,
		CanLookupCardholderUsingUDF,
		CanRegisterLegacyCredential,
		CanRegisterPIVCredential,
		CanRegisterPIVICredential,
		CanSendCardFailedValidationEvent,
		CanSendCardValidatedEvent,
		CanSendCertificateManagerCardActivatedEvent,
		CanSendCertificateManagerCardRevokedEvent,
		CanSendCertificateManagerErrorEvent,
		CanSendReaderMessageEvent,

		// Other spellings of the capabilities above, as the configuration forms write them. Access
		// granted messages go out as reader messages.
		CanImportCardData = CanImportCredentialData,
		CanImportCardStatus = CanImportCredentialStatus,
		CanReceiveCredentialValidationError = CanSendCertificateManagerErrorEvent,
		CanReceiveCredentialRevoked = CanSendCertificateManagerCardRevokedEvent,
		CanReceiveCredentialActivated = CanSendCertificateManagerCardActivatedEvent,
		/// <summary>
		/// Because CanReceiveCardValidation and SendCardValidationEvent both equal
		/// CanSendCardValidatedEvent (25), ToString on that value may return any of the three
		/// names; compare values rather than strings.
		/// </summary>
		CanReceiveCardValidation = CanSendCardValidatedEvent,
		CanReceiveCardValidationFailed = CanSendCardFailedValidationEvent,
		CanReceiveAccessGrantedMessage = CanSendReaderMessageEvent,
		SendCardValidationEvent = CanSendCardValidatedEvent,
		SendCardValidationFailedEvent = CanSendCardFailedValidationEvent,
		SendCredentialActivatedEvent = CanSendCertificateManagerCardActivatedEvent,
		SendCredentialRevokedEvent = CanSendCertificateManagerCardRevokedEvent,
		SendCredentialValidationErrorEvent = CanSendCertificateManagerErrorEvent,
		/// <summary>
		/// SendReaderMessage and CanReceiveAccessGrantedMessage both resolve to 29, the last
		/// primary value.
		/// </summary>
		SendReaderMessage = CanSendReaderMessageEvent
	}
}
