using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface for smartcard acquisition.
	/// </summary>
	public interface ISmartcardReader : IDisposable
	{
		/// <summary>
		/// An event indicating that a card has been inserted.
		/// </summary>
		event EventHandler CardInserted;

		/// <summary>
		/// An event indicating that a card has been removed.
		/// </summary>
		event EventHandler CardRemoved;

		/// <summary>
		/// A unique name for the smartcard reader.
		/// </summary>
		string Name { get; set; }

		/// <summary>
		/// A flag that indicates if the provider requires a pin to be passed in.
		/// </summary>
		bool ProvidesPin { get; }

		/// <summary>
		///  The method used for acquiring a smartcard.
		/// </summary>
		/// <param name="PIN">the pin number used to acquire the smartcard.</param>
		/// <param name="usePin">a flag that indicates whether or not to use the pin.</param>
		/// <param name="useFips140">a flag that indicates whether or not to acquire the card in FIPS 140 mode.</param>
		/// <param name="session">the active registration audit session.</param>
		/// <param name="progress">a monitor used to report progress to the caller.</param>
		/// <returns>cardholder credentials acquired from a smartcard.</returns>
		ICardholderCredentials Acquire( string PIN, bool usePin, bool useFips140, IAuditSession session, ISmartcardProgress progress );
	}
}
