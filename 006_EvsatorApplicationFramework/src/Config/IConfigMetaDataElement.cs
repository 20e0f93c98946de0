using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// An immutable definition of the meta data for a configuration element.
	/// Clone() performs a deep clone.
	/// </summary>
	public interface IConfigMetaDataElement : ICloneable
	{
		/// <summary>
		/// The category for a meta data element.
		/// </summary>
		string Category { get; }

		/// <summary>
		/// The specilized default value for the configuration element.
		/// </summary>
		object DefaultValue { get; }

		/// <summary>
		/// The description to be used in the GUI for a meta data element.
		/// </summary>
		string Description { get; }

		/// <summary>
		/// The user friendly name for the meta data element.
		/// </summary>
		string FriendlyName { get; }

		/// <summary>
		/// The identifying name for a meta data element.
		/// </summary>
		string Name { get; }

		/// <summary>
		/// The maximum value for meta data element whose value type is a
		/// numeric type.
		/// </summary>
		decimal NumericMaximum { get; }

		/// <summary>
		/// The minimum value for meta data element whose value type is a
		/// numeric type.
		/// </summary>
		decimal NumericMinimum { get; }

		/// <summary>
		/// True if the meta data element is optional.
		/// </summary>
		bool Optional { get; }

		/// <summary>
		/// A pattern that may be used for validating the value of a meta data element.
		/// </summary>
		string Pattern { get; }

		/// <summary>
		/// The flag that describes if a meta data element is read-only.
		/// </summary>
		bool IsReadOnly { get; }

		/// <summary>
		/// The flag that describes if the meta data element is required.
		/// </summary>
		bool Required { get; }

		/// <summary>
		/// The meta data element selections if the meta data element allows
		/// user selection.
		/// </summary>
		IList<IConfigMetaDataElementSelection> Selections { get; }

		/// <summary>
		/// The value type for a meta data element.
		/// </summary>
		Type ValueType { get; }

		/// <summary>
		/// The specilized hint about a value type to aid with
		/// representation for used in a GUI.
		/// </summary>
		ConfigMetaDataElementHint ValueTypeHint { get; }
	}
}
