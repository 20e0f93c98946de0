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
		Error
	}
}
