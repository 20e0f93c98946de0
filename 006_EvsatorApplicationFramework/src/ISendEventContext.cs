using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface for sending a PACS event.
	/// </summary>
	public interface ISendEventContext
	{
		/// <summary>
		/// The audit session.
		/// </summary>
		IAuditSession AuditSession { get; }

		/// <summary>
		/// A description of the device.
		/// </summary>
		string DeviceDescription { get; }

		/// <summary>
		/// The PACS system ID.
		/// </summary>
		string SystemId { get; }

		/// <summary>
		/// This property contains the PIV smart card with the FASC-N used to 
		/// obtain the PACS event.
		/// </summary>
		string PacsCardNumber { get; }

		/// <summary>
		/// An optional description of the PACS event.
		/// </summary>
		string PacsEventDescription { get; }

		/// <summary>
		/// The PACS event.
		/// </summary>
		PACSEvents PacsEvent { get; }

		/// <summary>
		/// The timestamp for the event.
		/// </summary>
		DateTime Timestamp { get; }
	}
}
