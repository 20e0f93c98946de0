using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Pacs
{
	/// <summary>
	/// Defines the behavior of a PACS connector, a bridge between PACS and
	/// our Smartcard Registration system.
	/// </summary>
	public interface IPacsConnector : IDisposable
	{
		/// <summary>
		/// Configures the pacs connector.
		/// </summary>
		/// <param name="configuration">The pacs configuration.</param>
		void Configure( IPacsConfiguration configuration );

		/// <summary>
		/// Creates a PACS card instance.
		/// </summary>
		IPacsCard CreateCard();

		/// <summary>
		/// Creates a PACS cardholder instance.
		/// </summary>
		IPacsCardholder CreateCardholder();

		/// <summary>
		/// Deletes a PACS card instance.
		/// </summary>
		/// <param name="id">The identifier for the card instance.</param>
		void DeleteCard( string id );

		/// <summary>
		/// Retrieves a collection of available personalized attributes.
		/// </summary>
		IEnumerable<IAccessRight> GetAccessRights();

		/// <summary>
		/// Retrieves a PACS card instance.
		/// </summary>
		/// <param name="cardNumber">The card number.</param>
		IPacsCard GetCard( string cardNumber );

		/// <summary>
		/// Retrieves a smart card's status.
		/// </summary>
		/// <param name="cardNumber">The smart card number used for the lookup.</param>
		/// <returns>The smart card status.</returns>
		PacsCardStatuses GetCardStatus( string cardNumber );

		/// <summary>
		/// Retrieves a collection of imported cardholder credentials based
		/// upon the modified timestamp.
		/// </summary>
		/// <param name="timestamp">The datetime parameter used for the query of updated smartcards.</param>
		/// <returns>Imported credentials collection.</returns>
		IEnumerable<IImportedCredential> GetCardholderCredentials( DateTime timestamp );

		/// <summary>
		/// Retrieves a PACS cardholder instance.
		/// </summary>
		/// <param name="employeeId">The employee identifier.</param>
		/// <returns>The cardholder instance.</returns>
		IPacsCardholder GetCardholder( string employeeId );

		/// <summary>
		/// Retrieves a PACS cardholder instance by card number.
		/// </summary>
		/// <param name="cardNumber">The card number.</param>
		IPacsCardholder GetCardholderByCardNumber( string cardNumber );

		/// <summary>
		/// Publishes events from our Smartcard Registration system to PACS.
		/// </summary>
		/// <param name="context">The context for publishing an event.</param>
		void PublishEvent( ISendEventContext context );

		/// <summary>
		/// Test the credential database connection.
		/// </summary>
		void TestConnection();

		/// <summary>
		/// Updates an existing PACS card instance.
		/// </summary>
		/// <param name="card">The card instance to update.</param>
		/// <param name="cardholder">The cardholder associated with the card instance.</param>
		void WriteExistingCard( IPacsCard card, IPacsCardholder cardholder );

		/// <summary>
		/// Updates an existing PACS cardholder instance.
		/// </summary>
		/// <param name="cardholder">The cardholder instance to update.</param>
		void WriteExistingCardholder( IPacsCardholder cardholder );

		/// <summary>
		/// Creates a new PACS card instance.
		/// </summary>
		/// <param name="card">The card instance to create.</param>
		/// <param name="cardholder">The cardholder associated with the card instance.</param>
		void WriteNewCard( IPacsCard card, IPacsCardholder cardholder );

		/// <summary>
		/// Creates a new PACS cardholder instance.
		/// </summary>
		/// <param name="cardholder">The cardholder instance to create.</param>
		void WriteNewCardholder( IPacsCardholder cardholder );
	}

	/// <summary>
	/// Result of GetCardStatus. The members carry no explicit values, so each one's number is its
	/// position, starting with Unknown at zero. A new member added anywhere but the end shifts
	/// every later value and breaks any stored or exchanged status numbers. Unknown being first
	/// also makes it the default value of an unassigned field of this type. Suspended is distinct
	/// from the Active states, and DoesNotExist means the card is absent from the access control
	/// system rather than that the lookup failed, which Unknown covers. Callers should treat
	/// Unknown as an inconclusive answer, not as a denial.
	/// </summary>
	public enum PacsCardStatuses
	{
		/// <summary>
		/// This status is returned when the card status cannot be determined.
		/// This value may be returned for a variety of reasons for various peripheral
		/// connectors that communicate via network connections. Please refer to the
		/// documentation for the peripheral you are using for more information.
		/// </summary>
		Unknown,

		/// <summary>
		/// This status is returned when the card is authorized to be in a specified state.
		/// </summary>
		Active,

		/// <summary>
		/// This status is returned when the card is ActiveIn.
		/// </summary>
		ActiveIn,

		/// <summary>
		/// This status is returned when the card is ActiveOut.
		/// </summary>
		ActiveOut,

		/// <summary>
		/// This status is returned when the card is authorized to remain in a state for 
		/// an indefinite period of time.
		/// </summary>
		Suspended,

		/// <summary>
		/// This status is returned by Get Smart Card Status when the smart card you are 
		/// attempting to get the status of is not in AccessControl.
		/// </summary>
		DoesNotExist,

		/// <summary>
		/// PacsPluginBase's name for a card or cardholder that isn't active, which is a suspended one.
		/// </summary>
		Inactive = Suspended
	}
}
