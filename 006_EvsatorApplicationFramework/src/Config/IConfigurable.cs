using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// Interface that defines the behavior for a configurable object.
	/// </summary>
	public interface IConfigurable
	{
		/// <summary>
		/// The configuration.
		/// </summary>
		IConfigData Configuration { get; set; }

		/// <summary>
		/// The expected configuration data elements that if found
		/// should be detected and converted.
		/// </summary>
		IList<String> LegacyConfigDataKeys { get; }

		/// <summary>
		/// The configuration meta data.
		/// </summary>
		IConfigMetaData ConfigurationMetaData { get; }

		/// <summary>
		/// Converts configuration data.
		/// Does not modify intances passed in.
		/// </summary>
		/// <param name="configuration">The legacy configuration to convert.</param>
		/// <returns>The converted configuration.</returns>
		IConfigData ConvertLegacyConfigData( IConfigData configuration );

		/// <summary>
		/// Validates the configuration.
		/// </summary>
		/// <param name="configuration">The configuration to validate.</param>
		/// <exception cref="Evsator.Application.Framework.Config.InvalidConfigDataException">an excception if validation fails.</exception>
		void ValidateConfiguration( IConfigData configuration );
	}
}
