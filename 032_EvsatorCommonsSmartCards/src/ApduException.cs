/*
 * Carries the card's ApduResponse alongside the error message, so code that catches it can read
 * the status words and the mapped return code behind the failure.
 */
#region Using references
using System;
using Evsator.Commons;
#endregion


namespace Evsator.Commons.SmartCards
{
	public class ApduException : ApplicationException
	{
		#region Member variables
		private readonly ApduResponse response;

		#endregion

		#region Properties

		public ApduResponse Response
		{
			get { return response; }
		} // Response
		#endregion

		#region Constructor
		public ApduException(string message, ApduResponse response)
			: base(message)
		{
			this.response = response;
		} // Constructor

		#endregion
	} // ApduException
} // Evsator.Commons.SmartCards
