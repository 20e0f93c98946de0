
namespace Evsator.Application.Framework
{
    /// <summary>  Interface for a domain object in a PACS system. 
    /// </summary>
	public interface IPacsDomainObject
	{
		/// <summary>  Attempt to put the value in the named attribute.
		/// </summary>
		/// <param name="attributeName">The name of the attribute</param>
		/// <param name="value">The new value of the attribute</param>
		/// <throws>PACSException if the attribute name is not an attribute of the domain object</throws>
		void PutProperty(string attributeName, System.Object value);			
		
		/// <summary>  Attempt to put the value in a custom field. The mapping of
		/// custom fields to attributes is done in the CHUID Config and then
		/// passed to the appropriate PACS Connector.
		/// </summary>
		/// <param name="fieldName">The name of the field</param>
		/// <param name="value">The new value of the field</param>
		/// <throws>PACSException if the field name is not mapped in the config
		/// </throws>
		void PutCustomField(System.String fieldName, System.String value);

		/// <summary>  Put an access right of the object. The mapping of
		/// access rights to attributes is done in the CHUID Config and then
		/// passed to the appropriate PACS Connector.
		/// </summary>
		/// <param name="token">The token of the access right</param>
		/// <param name="value">The id of the access right</param>
        void PutAccessRight(System.String token, System.String value);

        /// <summary>
        /// Removes the specified accessright from the PACS based on the token to attribute
        /// mapping.
        /// </summary>
        /// <param name="token">The token of the access right</param>
        /// <param name="value">The id of the access right</param>
        void RemoveAccessRight(System.String token, System.String value);

		/// <summary>  Is the object active. 
		/// </summary>
		/// <returns>true if the object is active, false otherwise
		/// </returns>
		bool GetIsActive();
				
		/// <summary>  Suspend a cardholder or card. 
		/// </summary>
        void Suspend();
        
        /// <summary>  Unsuspend a cardholder or card. 
		/// </summary>
		void UnSuspend();
    }
}
