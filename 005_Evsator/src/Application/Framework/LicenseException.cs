using System;

namespace Evsator.Application.Framework {
	/// <summary>
	///	Exception type used when there is something wrong with the license.
	/// </summary>
	public class LicenseException : ApplicationException {
		/// <summary>
		///	Initializes a new instance of the LicenseException class.
		/// </summary>
		public LicenseException() {}

		/// <summary>
		///	Initializes a new instance of the LicenseException class
		///	with a specified error message.
		/// </summary>
		/// <param name="message">A message that describes the error.</param>
		public LicenseException(string message) : base(message) {}

		/// <summary>
		///	Initializes a new instance of the LicenseException class
		///	with a specified error message and a reference to the inner
		///	exception that is the cause of this exception.
		/// </summary>
		/// <param name="message">A message that describes the error.</param>
		/// <param name="innerException">The exception that is the cause
		///	of the current exception. If the innerException parameter
		///	is a <see langword="null"/> reference (Nothing in Visual Basic),
		///	the current exception is raised in a catch block that handles
		///	the inner exception.</param>
		public LicenseException(string message, Exception innerException) : base (message, innerException) {}		
	}
}
