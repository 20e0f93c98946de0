/*
 * Application exception, optionally with a message; the dispatcher raises it for unrecognised
 * tags.
 */
using System;

namespace Evsator.Application.Framework {
	public class PacsException : ApplicationException {
		public PacsException() { }

		public PacsException( string message ) : base( message ) { }
	}
}
