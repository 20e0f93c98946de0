namespace Evsator.Application.Framework
{
	/// <summary>
	/// An enumeration of results corresponding to the GSA smartcard reader specifications.
	/// </summary>
	public enum PassageResult
	{
		/// <summary>
		/// Represents an action failed because this component is not properly
		/// configured.
		/// </summary>
		NotConfigured,

		/// <summary>
		/// Represents an action completed successfully.
		/// </summary>
		Success,

		/// <summary>
		/// Represents an action was not returned successfully.
		/// </summary>
		Deferred,

		/// <summary>
		/// Represents an action failed because of some unexpected error.
		/// </summary>
		Error,

		/// <summary>
		/// Door control isn't licensed, so passage is left to the site.
		/// </summary>
		GrantedPublic,

		/// <summary>
		/// The card read went to the door (or to a virtual end point).
		/// </summary>
		GrantedBadBio,

		/// <summary>
		/// Sending the card read failed.
		/// </summary>
		Denied,

		/// <summary>
		/// The PACS knows no card identifier for the card.
		/// </summary>
		DeniedNoPacsId,

		/// <summary>
		/// The Wiegand converter couldn't be reached.
		/// </summary>
		CommunicationError
	}
}
