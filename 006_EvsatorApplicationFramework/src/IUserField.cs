using System.Collections.Generic;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface that defines the behavior for a user defined field.
	/// </summary>
	public interface IUserField
	{
		/// <summary>
		/// The identifier for a user defined field.
		/// </summary>
		string ID { get; set; }

		/// <summary>
		/// The name for a user defined field.
		/// </summary>
		string Name { get; set; }

		/// <summary>
		/// The description for a user defined field.
		/// </summary>
		string Description { get; set; }

		/// <summary>
		/// The type for a user defined field.
		/// </summary>
		UserFieldType FieldType { get; set; }

		/// <summary>
		/// The assigned value for a user defined field.
		/// </summary>
		string Value { get; set; }

		/// <summary>
		/// The collection of IUserFieldOption which applies to an IUserField.
		/// </summary>
		ICollection<IUserFieldOption> Options { get; }

		/// <summary>
		/// The applicable card field to which this IUserField is associated.
		/// </summary>
		string CardField { get; set; }

		/// <summary>
		/// Identifies the external source from which the credential details should be pulled
		/// </summary>
		string DataSource { get; set; }

		/// <summary>
		/// Identifies the PACS system from which the credential details should be pulled
		/// </summary>
		string PACS { get; set; }

		/// <summary>
		/// Determines whether the values inside this UDF should be combined with the other UDFs with the same CardField
		/// </summary>
		bool Merge { get; set; }
	}
}
