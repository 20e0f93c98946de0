/*
 * Exception for reader operations that carries an OKERR code alongside the message; the
 * parameterless constructor leaves ErrorCode at its default value.
 */
using System;

namespace TorriBex.SmartCard.Reader.HID
{
	public class OmnikeyException : ApplicationException
	{
		public OmnikeyException()
			: base()
		{
		}
		public OmnikeyException(string message, OmnikeyContactReader.OKERR code)
			: base(message)
		{
			this.ErrorCode = code;
		}
		public OmnikeyException(string message, OmnikeyContactReader.OKERR code, Exception inner)
			: base(message, inner)
		{
			this.ErrorCode = code;
		}
		public OmnikeyContactReader.OKERR ErrorCode { get; private set; }
	}
}
