namespace Evsator.Application.Framework.Pacs
{
	/// <summary>
	/// Defines a domain object as it pertains to a PACS connector.
	/// </summary>
	public interface IPacsDomainObject
	{
		/// <summary>
		/// Obtain the activation value for the domain object.
		/// </summary>
		bool GetIsActive();

		/// <summary>
		/// Associate a personalized attribute to the domain object.
		/// </summary>
		/// <param name="token">The identifier for a personalized attribute.</param>
		/// <param name="value">The value of a personalized attribute identified by token.</param>
		void PutAccessRight( string token, string value );

		/// <summary>
		/// Associate a domain object property.
		/// </summary>
		/// <param name="propertyName">The property name.</param>
		/// <param name="value">The property value.</param>
		void PutProperty( string propertyName, object value );

		/// <summary>
		/// Sets the value of a pacs custom field.
		/// </summary>
		/// <param name="fieldName">The pacs custom field name to set.</param>
		/// <param name="value">The pacs custom field value.</param>
		void PutCustomField( string fieldName, string value );

		/// <summary>
		/// Removes a personalized attribute from the domain object.
		/// </summary>
		/// <param name="token">The identifier for a personalized attribute.</param>
		/// <param name="value">The value of a personalized attribute identified by token.</param>
		void RemoveAccessRight( string token, string value );

		/// <summary>
		/// Suspend domain object.
		/// </summary>
		void Suspend();

		/// <summary>
		/// Un-suspend domain object.
		/// </summary>
		void UnSuspend();
	}
}
