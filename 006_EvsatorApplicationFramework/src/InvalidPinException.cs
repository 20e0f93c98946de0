using System;

namespace Evsator.Application.Framework {
	/// <summary>
	/// Exception signifying that a PIN provided for a device isn't valid.
	/// </summary>
	public class InvalidPinException : ApplicationException {
		/// <summary>
		/// Tries left on the device when the PIN was refused; the value is kept exactly as the
		/// caller passed it.
		/// </summary>
		private readonly int remainingTries;

		/// <summary>
		/// Number of tries the device has to authenticate.
		/// </summary>
		public int RemainingTries => remainingTries;

		/// <summary>
		/// Constructs a new <see cref="InvalidPinException"/>.
		/// </summary>
		public InvalidPinException( int remainingTries ) => this.remainingTries = remainingTries;
	}

}
