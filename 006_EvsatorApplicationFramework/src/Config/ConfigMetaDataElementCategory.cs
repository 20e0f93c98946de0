namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// Defines the allowed meta data categories.
	/// </summary>
	public enum ConfigMetaDataElementCategory
	{
		/// <summary>
		/// The category for credential information.
		/// </summary>
		Credentials,

		/// <summary>
		/// The category for database information.
		/// </summary>
		Database,

		/// <summary>
		/// The category for general configuration information.
		/// </summary>
		General,

		/// <summary>
		/// The category for server system information.
		/// </summary>
		Server
	}
}
