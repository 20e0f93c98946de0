using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// The configuration.
	/// </summary>
	public interface IConfigData : ICloneable
	{
		/// <summary>
		/// The number of configuration elements.
		/// </summary>
		int Count { get; }

		/// <summary>
		/// All key names contained in the configuration.
		/// </summary>
		IEnumerable<String> Keys { get; }

		/// <summary>
		/// The configuration's meta data.
		/// </summary>
		IConfigMetaData MetaData { get; }

		/// <summary>
		/// Retrieves a configuration value by name.
		/// </summary>
		/// <param name="name">The name of the configuration element.</param>
		/// <returns>The configuration element's value.</returns>
		object Get( String name );

		/// <summary>
		/// Retrieves a configuration value by name, and if null returns the defaultValue.
		/// </summary>
		/// <param name="name">The name of the configuration element.</param>
		/// <param name="defaultValue">The default value if the element is not set.</param>
		/// <returns>The configuration element's value.</returns>
		object Get( String name, object defaultValue );

		/// <summary>
		/// Retrieves a configuration value by name.
		/// </summary>
		/// <param name="name">The name of the configuration element.</param>
		/// <returns>The configuration element's value.</returns>
		T Get<T>( String name );

		/// <summary>
		/// Retrieves a configuration value by name, and if null returns the defaultValue.
		/// </summary>
		/// <param name="name">The name of the configuration element.</param>
		/// <param name="defaultValue">The default value if the element is not set.</param>
		/// <returns>The configuration element's value.</returns>
		T Get<T>( String name, T defaultValue );

		/// <summary>
		/// Assigns a value for a configuration element by name.
		/// </summary>
		/// <param name="name">The name of the configuration element.</param>
		/// <param name="value">The value of the configuration.</param>
		void Put( String name, object value );
	}
}
