using System;

namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// An immutable definitiion of a meta data element's selection value.
	/// Clone() performs a deep clone.
	/// </summary>
	public interface IConfigMetaDataElementSelection : ICloneable
	{
		/// <summary>
		/// The name of a meta data element selection.
		/// </summary>
		string Name { get; }

		/// <summary>
		/// The value of a meta data element selection which must be assignment
		/// compatible with the meta data element's value type.
		/// </summary>
		object Value { get; }
	}
}
