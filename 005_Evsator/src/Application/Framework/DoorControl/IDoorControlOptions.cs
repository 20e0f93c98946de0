using System.Collections.Generic;

namespace Evsator.Application.Framework.DoorControl
{
	/// <summary>
	/// Door control settings held in both server and client configurations.
	/// </summary>
	public interface IDoorControlOptions
	{
		/// <summary>
		/// On a valid read, send the Wiegand output for this read to the door controller.
		/// </summary>
		bool UseDoorControl { get; set; }

		/// <summary>
		/// During flows where we are ADDING badges to the system, do not send the valid card read to the door controller.
		/// </summary>
		bool UseDoorControlInRegistrationMode { get; set; }

		/// <summary>
		/// When validating an identity (prior to enrolling the card), display door number and operator options for sending Wiegand output to door controller.
		/// Store choices and request valid read results for output to door controller.
		/// </summary>
		bool PromptOperator { get; set; }

		/// <summary>
		/// Represents a list of software configuration Wiegand Converters
		/// </summary>
		IList<IWiegandConverter> WiegandConverters { get; }
	}
}
