using System;

namespace Evsator.PIVCheckAPI
{
	public class PIVCheckAPIException : ApplicationException
	{
		internal PIVCheckAPIException(string message) : base(message) { }
	}

	// Thrown by the API when there is a licensing issue
	public class LicenseException : PIVCheckAPIException
	{
		internal LicenseException(string message) : base(message) { }
	}

	// Thrown by the API when there is an exception reading a card
	public class SmartCardException : PIVCheckAPIException
	{
		internal SmartCardException(string message) : base(message) { }
	}

	// Thrown by the API when a card of unknown type is found
	public class UnknownCardTypeException : PIVCheckAPIException
	{
		internal UnknownCardTypeException(string message) : base(message) { }
	}

	// Thrown by the API when an invalid PIN is entered
	public class InvalidPINException : PIVCheckAPIException
	{
		/// <summary>
		/// Number of PIV verification tries remaining until the card locks.
		/// </summary>
		private readonly int retries;
		public int RemainingTries { get { return retries; } }

		internal InvalidPINException(int retries)
			: base("Invalid PIN")
		{
			this.retries = retries;
		}

		public override string ToString()
		{
			return String.Format("Invalid PIN, {0} attempts remaining.", retries);
		}
	}

	// Thrown by the API when a card is found, but it is not authentic
	public class NonAuthenticCardException : PIVCheckAPIException
	{
		internal NonAuthenticCardException(string message) : base(message) { }

		internal NonAuthenticCardException() : base("Failed to authenticate card") { }
	}
	
	// Thrown by the API when an error occurs while capturing a fingerprint
	public class FingerprintCaptureException : PIVCheckAPIException
	{
		internal FingerprintCaptureException(string message) : base(message) { }
	}

	// Thrown by the API when something wrong happens while comparing fingerprints
	public class BiometricException : PIVCheckAPIException
	{
		internal BiometricException(string message) : base(message) { }
	}

	// Thrown by the API when and untrustworthy card is presented
	public class PKIException : PIVCheckAPIException
	{
		internal PKIException(string message) : base(message) { }
	}

	// Thrown by the API when an invalid (e.g. not TWIC) card is presented
	public class BlacklistVerificationFailedException : PIVCheckAPIException
	{
		internal BlacklistVerificationFailedException(string message) : base(message) { }
	}

	// Thrown by the API when there is an exception reading the data out of the card
	public class CardReadException : PIVCheckAPIException
	{
		internal CardReadException(string message) : base(message)	{ }
	}

	// Thrown by the API when one or more input parameters was not valid
	public class InvalidParameterException : PIVCheckAPIException
	{
		internal InvalidParameterException(string message) : base(message) { }
	}

	// Thrown by the API when a card is found, but it has expired
	public class CardExpiredException : PIVCheckAPIException
	{
		internal CardExpiredException(string message) : base(message) { }
	}

	// Thrown by the API when a card registration fails for some reason
	public class RegistrationFailedException : PIVCheckAPIException
	{
		internal RegistrationFailedException(string message) : base(message) { }
	}

	// Thrown by the API when a card suspension fails for some reason
	public class SuspensionFailedException : PIVCheckAPIException
	{
		internal SuspensionFailedException(string message) : base(message) { }
	}

	// Thrown by the API when a challenge verification fails for some reason
	public class ChallengeVerificationFailedException : PIVCheckAPIException {
		internal ChallengeVerificationFailedException(string message) : base(message) { }
	}
}
