using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// An immutable definition of a configuration meta data.  Clone() performs a deep clone.
	/// </summary>
	public interface IConfigMetaData : ICloneable
	{
		/// <summary>
		/// Retrieve a meta data element by name.
		/// </summary>
		/// <param name="elementName">the name of the element to retrieve.</param>
		/// <returns>the configuration meta data element.</returns>
		IConfigMetaDataElement Get( string elementName );

		/// <summary>
		/// Retrieves the configuration meta data elements
		/// </summary>
		IList<IConfigMetaDataElement> Elements { get; }

		/// <summary>
		/// Creates a new configuration that corresponds to the meta data.
		/// </summary>
		/// <returns>The created configuration.</returns>
		IConfigData NewConfiguration();

		/// <summary>
		/// Pre-validates configuration against configuration meta data.
		/// </summary>
		/// <param name="configuration">The configuration to validate.</param>
		/// <exception cref="Evsator.Application.Framework.Config.InvalidConfigDataException">an excception if validation fails.</exception>
		void PreValidateConfiguration( IConfigData configuration );
	}
}
