/*
 * Parameterless application exception; callers can tell it apart only by its type.
 */
using System;

namespace Evsator.Application.Framework {
	public class NonAuthenticCardException : ApplicationException {
		public NonAuthenticCardException() { }
	}
}
